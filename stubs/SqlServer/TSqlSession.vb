' Stands in for the SQL Server database server: runs T-SQL batches (parsed by ScriptDom) on a SQLite
' database - statements one by one, variables, IF/WHILE, cursors, table variables, EXEC of procedures
' and of strings, and the CREATE TABLE/PROCEDURE/FUNCTION of the database's scripts.

Imports Microsoft.SqlServer.TransactSql.ScriptDom

Namespace SqlServer

    Friend Class TSqlVariable
        Friend TypeName As String
        Friend Value As Object
    End Class

    Friend Class TSqlCursor
        Friend Query As SelectStatement
        Friend Rows As DataTable
        Friend Position As Integer
    End Class

    ''' <summary>The variables, table variables and cursors of one batch or procedure call.</summary>
    Friend Class TSqlScope
        Friend ReadOnly Variables As New Dictionary(Of String, TSqlVariable)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly TableVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Cursors As New Dictionary(Of String, TSqlCursor)(StringComparer.OrdinalIgnoreCase)

        Friend Function GetTableVariable(ByVal sName As String) As String
            Dim sTable As String = Nothing
            If Not TableVariables.TryGetValue(sName, sTable) Then Throw New InvalidOperationException("Must declare the table variable """ & sName & """.")
            Return sTable
        End Function
    End Class

    ''' <summary>
    ''' One connection's session: runs batches, keeps @@ROWCOUNT and @@FETCH_STATUS, and knows the
    ''' database's procedures and functions (kept as their CREATE text in the table __Routines, as SQL
    ''' Server keeps them in its catalog).
    ''' </summary>
    Friend Class TSqlSession

        Friend Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%S','now','localtime')"
        Friend ReadOnly Connection As SqliteConnection
        Friend RowCount As Long
        Friend FetchStatus As Integer = -1
        Private ReadOnly _dicRoutines As New Dictionary(Of String, TSqlStatement)(StringComparer.OrdinalIgnoreCase)
        Private _iTableVariables As Integer
        ' Result sets and affected rows of the running command.
        Private _lstResults As List(Of DataTable)
        Private _iRecordsAffected As Integer

        Friend Sub New(ByVal sqlConnection As SqliteConnection)
            Connection = sqlConnection
            NonQuery("CREATE TABLE IF NOT EXISTS __Routines (Name TEXT COLLATE NOCASE PRIMARY KEY, Definition TEXT)", Nothing)
            For Each row As DataRow In Query("SELECT Name, Definition FROM __Routines", Nothing).Rows
                _dicRoutines(CStr(row(0))) = Nothing
            Next
        End Sub

        Friend Shared Function IsCharTypeName(ByVal sType As String) As Boolean
            Return "|CHAR|VARCHAR|NCHAR|NVARCHAR|TEXT|NTEXT|SYSNAME|".Contains("|" & sType.ToUpperInvariant & "|")
        End Function

        ''' <summary>
        ''' Runs a command text (one or more batches); the command's parameters are variables of the batch.
        ''' Returns the result sets of its SELECTs in order and the number of rows its statements changed.
        ''' </summary>
        Friend Function Execute(ByVal sSQL As String, ByVal dicParameters As IDictionary(Of String, Object), ByRef iRecordsAffected As Integer) As List(Of DataTable)
            _lstResults = New List(Of DataTable)
            _iRecordsAffected = 0
            Dim tscScope As New TSqlScope
            If dicParameters IsNot Nothing Then
                For Each kvp In dicParameters
                    ' Each command parameter becomes a SQL_VARIANT variable whatever its .NET
                    ' type, so later assignments to it are never coerced; SQL Server instead gives
                    ' each parameter the type the client declares.
                    tscScope.Variables("@" & kvp.Key.TrimStart("@"c)) = New TSqlVariable With {.TypeName = "SQL_VARIANT", .Value = kvp.Value}
                Next
            End If
            RunBatches(sSQL, tscScope)
            iRecordsAffected = _iRecordsAffected
            Return _lstResults
        End Function

        Private Sub RunBatches(ByVal sSQL As String, ByVal tscScope As TSqlScope)
            Dim lstErrors As IList(Of ParseError) = Nothing
            Dim tsc = CType(New TSql160Parser(True).Parse(New StringReader(sSQL), lstErrors), TSqlScript)
            If lstErrors.Count > 0 Then
                Throw New InvalidOperationException(String.Join(Environment.NewLine, lstErrors.Select(Function(e) "Line " & e.Line & ": " & e.Message)))
            End If
            Try
                For Each tsb In tsc.Batches
                    RunStatements(tsb.Statements, tscScope)
                Next
            Finally
                For Each sTable In tscScope.TableVariables.Values
                    NonQuery("DROP TABLE IF EXISTS " & sTable, Nothing)
                Next
            End Try
        End Sub

        ' Returns True when a RETURN ended the statements.
        Private Function RunStatements(ByVal lstStatements As IList(Of TSqlStatement), ByVal tscScope As TSqlScope) As Boolean
            For Each tss In lstStatements
                If RunStatement(tss, tscScope) Then Return True
            Next
            Return False
        End Function

        Private Function RunStatement(ByVal tss As TSqlStatement, ByVal tscScope As TSqlScope) As Boolean
            Select Case True
                Case TypeOf tss Is BeginEndBlockStatement
                    Return RunStatements(CType(tss, BeginEndBlockStatement).StatementList.Statements, tscScope)
                Case TypeOf tss Is IfStatement
                    Dim ifs = CType(tss, IfStatement)
                    If Test(ifs.Predicate, tscScope) Then Return RunStatement(ifs.ThenStatement, tscScope)
                    If ifs.ElseStatement IsNot Nothing Then Return RunStatement(ifs.ElseStatement, tscScope)
                Case TypeOf tss Is WhileStatement
                    Dim whs = CType(tss, WhileStatement)
                    While Test(whs.Predicate, tscScope)
                        If RunStatement(whs.Statement, tscScope) Then Return True
                    End While
                Case TypeOf tss Is ReturnStatement
                    ' The expression after RETURN is never evaluated, so a procedure gives its
                    ' caller no return status here; in SQL Server, RETURN n sets a status that
                    ' EXEC @r = ... can read.
                    Return True
                Case TypeOf tss Is DeclareVariableStatement
                    For Each dve In CType(tss, DeclareVariableStatement).Declarations
                        Dim tsv As New TSqlVariable With {.TypeName = TSqlRenderer.TypeName(dve.DataType), .Value = DBNull.Value}
                        tscScope.Variables(dve.VariableName.Value) = tsv
                        If dve.Value IsNot Nothing Then tsv.Value = Coerce(Eval(dve.Value, tscScope), tsv.TypeName)
                    Next
                Case TypeOf tss Is DeclareTableVariableStatement
                    Dim dtb = CType(tss, DeclareTableVariableStatement).Body
                    _iTableVariables += 1
                    Dim sTable = "temp.[__tv" & _iTableVariables & "]"
                    NonQuery("CREATE TEMP TABLE [__tv" & _iTableVariables & "] (" & ColumnsSql(dtb.Definition, tscScope) & ")", Nothing)
                    tscScope.TableVariables(dtb.VariableName.Value) = sTable
                Case TypeOf tss Is SetVariableStatement
                    Dim svs = CType(tss, SetVariableStatement)
                    ' Compound assignments such as SET @i += 1 throw here, though SQL Server
                    ' accepts them.
                    If svs.Expression Is Nothing OrElse svs.AssignmentKind <> AssignmentKind.Equals Then Throw New NotSupportedException("This SET is not supported by the SQL Server stand-in.")
                    Assign(svs.Variable.Name, Eval(svs.Expression, tscScope), tscScope)
                Case TypeOf tss Is SelectStatement
                    RunSelect(CType(tss, SelectStatement), tscScope)
                Case TypeOf tss Is InsertStatement, TypeOf tss Is UpdateStatement, TypeOf tss Is DeleteStatement
                    Dim rnd As New TSqlRenderer(Me, tscScope)
                    Dim sSQL = rnd.Render(tss)
                    RowCount = NonQuery(sSQL, rnd.Parameters)
                    _iRecordsAffected += CInt(RowCount)
                Case TypeOf tss Is ExecuteStatement
                    RunExecute(CType(tss, ExecuteStatement).ExecuteSpecification, tscScope)
                Case TypeOf tss Is DeclareCursorStatement
                    Dim dcs = CType(tss, DeclareCursorStatement)
                    tscScope.Cursors(dcs.Name.Value) = New TSqlCursor With {.Query = dcs.CursorDefinition.Select}
                Case TypeOf tss Is OpenCursorStatement
                    Dim csr = GetCursor(CType(tss, OpenCursorStatement).Cursor, tscScope)
                    Dim rnd As New TSqlRenderer(Me, tscScope)
                    csr.Rows = Query(rnd.Render(csr.Query), rnd.Parameters)
                    csr.Position = 0
                Case TypeOf tss Is FetchCursorStatement
                    Dim fcs = CType(tss, FetchCursorStatement)
                    Dim csr = GetCursor(fcs.Cursor, tscScope)
                    ' SQL Server also has PRIOR, FIRST, LAST, ABSOLUTE and RELATIVE for scroll
                    ' cursors; here any of them throws.
                    If fcs.FetchType IsNot Nothing AndAlso fcs.FetchType.Orientation <> FetchOrientation.Next AndAlso fcs.FetchType.Orientation <> FetchOrientation.None Then
                        Throw New NotSupportedException("Only FETCH NEXT is supported by the SQL Server stand-in.")
                    End If
                    If csr.Rows Is Nothing OrElse csr.Position >= csr.Rows.Rows.Count Then
                        FetchStatus = -1
                    Else
                        For i = 0 To fcs.IntoVariables.Count - 1
                            Assign(fcs.IntoVariables(i).Name, csr.Rows.Rows(csr.Position)(i), tscScope)
                        Next
                        csr.Position += 1
                        FetchStatus = 0
                    End If
                Case TypeOf tss Is CloseCursorStatement
                    GetCursor(CType(tss, CloseCursorStatement).Cursor, tscScope).Rows = Nothing
                Case TypeOf tss Is DeallocateCursorStatement
                    tscScope.Cursors.Remove(CType(tss, DeallocateCursorStatement).Cursor.Name.Value.ToString)
                Case TypeOf tss Is CreateTableStatement
                    Dim cts = CType(tss, CreateTableStatement)
                    Dim sTable = cts.SchemaObjectName.BaseIdentifier.Value
                    NonQuery("CREATE TABLE [" & sTable & "] (" & ColumnsSql(cts.Definition, tscScope) & ")", Nothing)
                    ' A date given as text ('2024-01-01') is kept as the date it means, in full, so that it compares as a date.
                    For Each sColumn In cts.Definition.ColumnDefinitions.Where(Function(c) {"DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"}.Contains(TSqlRenderer.TypeName(c.DataType))).Select(Function(c) c.ColumnIdentifier.Value)
                        For Each sEvent In {"INSERT", "UPDATE"}
                            NonQuery("CREATE TRIGGER [__" & sTable & "_" & sColumn & "_" & sEvent & "] AFTER " & sEvent & " ON [" & sTable & "] WHEN length(NEW.[" & sColumn & "]) = 10 BEGIN UPDATE [" &
                                     sTable & "] SET [" & sColumn & "] = NEW.[" & sColumn & "] || ' 00:00:00' WHERE rowid = NEW.rowid; END", Nothing)
                        Next
                    Next
                Case TypeOf tss Is CreateIndexStatement
                    Dim cis = CType(tss, CreateIndexStatement)
                    ' Only the column names are kept: ASC/DESC, INCLUDE columns, a filter and the
                    ' clustered choice, all of which SQL Server honours, are dropped.
                    NonQuery("CREATE " & If(cis.Unique, "UNIQUE ", "") & "INDEX [" & cis.Name.Value & "] ON [" & cis.OnName.BaseIdentifier.Value & "] (" &
                             String.Join(", ", cis.Columns.Select(Function(c) "[" & c.Column.MultiPartIdentifier.Identifiers.Last.Value & "]")) & ")", Nothing)
                Case TypeOf tss Is CreateProcedureStatement, TypeOf tss Is CreateFunctionStatement
                    Dim sName = If(TypeOf tss Is CreateProcedureStatement, CType(tss, CreateProcedureStatement).ProcedureReference.Name, CType(tss, CreateFunctionStatement).Name).BaseIdentifier.Value
                    Dim sText = String.Concat(Enumerable.Range(tss.FirstTokenIndex, tss.LastTokenIndex - tss.FirstTokenIndex + 1).Select(Function(i) tss.ScriptTokenStream(i).Text))
                    NonQuery("INSERT INTO __Routines (Name, Definition) VALUES (@name, @definition)",
                             New Dictionary(Of String, Object) From {{"@name", sName}, {"@definition", sText}})
                    _dicRoutines(sName) = tss
                Case TypeOf tss Is PredicateSetStatement
                    ' SET NOCOUNT and the like only change what SQL Server reports, not what it does.
                Case Else
                    Throw New NotSupportedException(tss.GetType.Name & " is not supported by the SQL Server stand-in.")
            End Select
            Return False
        End Function

        Private Sub RunSelect(ByVal sst As SelectStatement, ByVal tscScope As TSqlScope)
            Dim qsp = TryCast(sst.QueryExpression, QuerySpecification)
            Dim rnd As New TSqlRenderer(Me, tscScope)
            If qsp IsNot Nothing AndAlso qsp.SelectElements.Any(Function(e) TypeOf e Is SelectSetVariable) Then
                ' SELECT @v = x, ... FROM ...: the variables take the values of the last row, if any.
                Dim lstSets = qsp.SelectElements.Cast(Of SelectSetVariable).ToList
                Dim dtbRows = Query(rnd.Render(sst), rnd.Parameters)
                RowCount = dtbRows.Rows.Count
                If dtbRows.Rows.Count > 0 Then
                    For i = 0 To lstSets.Count - 1
                        Assign(lstSets(i).Variable.Name, dtbRows.Rows(dtbRows.Rows.Count - 1)(i), tscScope)
                    Next
                End If
                Exit Sub
            End If
            Dim dtbResult = Query(rnd.Render(sst), rnd.Parameters)
            RowCount = dtbResult.Rows.Count
            _lstResults.Add(dtbResult)
        End Sub

        Private Sub RunExecute(ByVal esp As ExecuteSpecification, ByVal tscScope As TSqlScope)
            If TypeOf esp.ExecutableEntity Is ExecutableStringList Then
                ' EXEC(@sql): the string runs as a batch of its own, with its own variables.
                Dim sSQL = String.Concat(CType(esp.ExecutableEntity, ExecutableStringList).Strings.Select(Function(s) Convert.ToString(Eval(s, tscScope), CultureInfo.InvariantCulture)))
                RunBatches(sSQL, New TSqlScope)
                Exit Sub
            End If
            Dim epr = CType(esp.ExecutableEntity, ExecutableProcedureReference)
            Dim sName = epr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value
            Dim cps = TryCast(GetRoutine(sName), CreateProcedureStatement)
            If cps Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & sName & "'.")
            Dim tscCall As New TSqlScope
            For i = 0 To cps.Parameters.Count - 1
                Dim prm = cps.Parameters(i)
                Dim epa = epr.Parameters.FirstOrDefault(Function(p) p.Variable IsNot Nothing AndAlso String.Equals(p.Variable.Name, prm.VariableName.Value, StringComparison.OrdinalIgnoreCase))
                If epa Is Nothing AndAlso i < epr.Parameters.Count AndAlso epr.Parameters(i).Variable Is Nothing Then epa = epr.Parameters(i)
                If epa Is Nothing AndAlso prm.Value Is Nothing Then Throw New InvalidOperationException("Procedure '" & sName & "' expects parameter '" & prm.VariableName.Value & "', which was not supplied.")
                Dim sType = TSqlRenderer.TypeName(prm.DataType)
                tscCall.Variables(prm.VariableName.Value) = New TSqlVariable With {.TypeName = sType, .Value = Coerce(Eval(If(epa IsNot Nothing, epa.ParameterValue, prm.Value), tscScope), sType)}
            Next
            Try
                ' OUTPUT parameters are never copied back to the caller's variables when the body
                ' ends, because tscCall is simply discarded; SQL Server writes them back.
                RunStatements(cps.StatementList.Statements, tscCall)
            Finally
                For Each sTable In tscCall.TableVariables.Values
                    NonQuery("DROP TABLE IF EXISTS " & sTable, Nothing)
                Next
            End Try
        End Sub

        Private Shared Function GetCursor(ByVal cid As CursorId, ByVal tscScope As TSqlScope) As TSqlCursor
            Dim csr As TSqlCursor = Nothing
            Dim sName = cid.Name.Value.ToString
            If Not tscScope.Cursors.TryGetValue(sName, csr) Then Throw New InvalidOperationException("A cursor with the name '" & sName & "' does not exist.")
            Return csr
        End Function

        ''' <summary>The procedure or function of that name, or Nothing.</summary>
        Friend Function GetRoutine(ByVal sName As String) As TSqlStatement
            If Not _dicRoutines.ContainsKey(sName) Then Return Nothing
            If _dicRoutines(sName) Is Nothing Then
                Dim dtb = Query("SELECT Definition FROM __Routines WHERE Name = @name", New Dictionary(Of String, Object) From {{"@name", sName}})
                Dim lstErrors As IList(Of ParseError) = Nothing
                Dim tsc = CType(New TSql160Parser(True).Parse(New StringReader(CStr(dtb.Rows(0)(0))), lstErrors), TSqlScript)
                _dicRoutines(sName) = tsc.Batches(0).Statements(0)
            End If
            Return _dicRoutines(sName)
        End Function

#Region "Values"

        Private Function Eval(ByVal sex As ScalarExpression, ByVal tscScope As TSqlScope) As Object
            Dim rnd As New TSqlRenderer(Me, tscScope)
            Dim dtb = Query("SELECT " & rnd.Render(sex), rnd.Parameters)
            Return If(dtb.Rows.Count = 0, DBNull.Value, dtb.Rows(0)(0))
        End Function

        Private Function Test(ByVal bex As BooleanExpression, ByVal tscScope As TSqlScope) As Boolean
            Dim rnd As New TSqlRenderer(Me, tscScope)
            Dim dtb = Query("SELECT CASE WHEN " & rnd.Render(bex) & " THEN 1 ELSE 0 END", rnd.Parameters)
            Return CLng(dtb.Rows(0)(0)) = 1
        End Function

        Private Shared Sub Assign(ByVal sName As String, ByVal objValue As Object, ByVal tscScope As TSqlScope)
            Dim tsv As TSqlVariable = Nothing
            If Not tscScope.Variables.TryGetValue(sName, tsv) Then Throw New InvalidOperationException("Must declare the scalar variable """ & sName & """.")
            tsv.Value = Coerce(objValue, tsv.TypeName)
        End Sub

        ''' <summary>A value as a variable of that T-SQL type holds it (dates as SQLite date text).</summary>
        Private Shared Function Coerce(ByVal objValue As Object, ByVal sType As String) As Object
            If objValue Is Nothing OrElse IsDBNull(objValue) Then Return DBNull.Value
            Select Case sType.ToUpperInvariant
                ' There is no range check per type: a value too large for TINYINT or INT is kept
                ' as a 64-bit integer, where SQL Server raises an arithmetic overflow.
                Case "INT", "BIGINT", "SMALLINT", "TINYINT", "BIT" : Return Convert.ToInt64(objValue, CultureInfo.InvariantCulture)
                ' Only the type name is used, so precision and scale are not applied; SQL Server
                ' rounds a decimal to its declared scale on assignment.
                Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return Convert.ToDecimal(objValue, CultureInfo.InvariantCulture)
                Case "FLOAT", "REAL" : Return Convert.ToDouble(objValue, CultureInfo.InvariantCulture)
                Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2"
                    Dim dValue = If(TypeOf objValue Is Date, CDate(objValue), Date.Parse(CStr(objValue), CultureInfo.InvariantCulture))
                    ' Times keep only whole seconds, and a DATE still carries 00:00:00, whereas
                    ' SQL Server's DATE has no time part and DATETIME keeps fractions of a second.
                    Return dValue.ToString(If(sType.ToUpperInvariant = "DATE", "yyyy-MM-dd 00:00:00", "yyyy-MM-dd HH:mm:ss"), CultureInfo.InvariantCulture)
            End Select
            If IsCharTypeName(sType) Then
                If TypeOf objValue Is Date Then Return CDate(objValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                ' No declared length is applied, so a VARCHAR(3) variable keeps a longer string
                ' whole; SQL Server truncates it on assignment.
                Return Convert.ToString(objValue, CultureInfo.InvariantCulture)
            End If
            Return objValue
        End Function

        ' The SQLite column list of a CREATE TABLE or a table variable.
        Private Function ColumnsSql(ByVal tdf As TableDefinition, ByVal tscScope As TSqlScope) As String
            Dim lstColumns As New List(Of String)
            For Each cdf In tdf.ColumnDefinitions
                Dim sType = TSqlRenderer.TypeName(cdf.DataType)
                Dim sColumn = "[" & cdf.ColumnIdentifier.Value & "] "
                Select Case sType
                    Case "INT", "BIGINT", "SMALLINT", "TINYINT", "BIT" : sColumn &= "INTEGER"
                    Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : sColumn &= "DECIMAL"
                    Case "FLOAT", "REAL" : sColumn &= "FLOAT"
                    Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : sColumn &= "DATETIME"
                    Case "VARBINARY", "BINARY", "IMAGE" : sColumn &= "BLOB"
                    Case Else
                        If Not IsCharTypeName(sType) Then Throw New NotSupportedException("Column type " & sType & " is not supported by the SQL Server stand-in.")
                        ' SQL Server's default collation ignores case.
                        sColumn &= "TEXT COLLATE NOCASE"
                End Select
                If cdf.IdentityOptions IsNot Nothing Then
                    ' Any IDENTITY column is made the table's primary key, and its seed and
                    ' increment are ignored, so numbering starts at 1 and steps by 1 whatever the
                    ' declaration says.
                    sColumn &= " PRIMARY KEY AUTOINCREMENT"
                ElseIf cdf.Constraints.OfType(Of UniqueConstraintDefinition).Any(Function(u) u.IsPrimaryKey) Then
                    sColumn &= " PRIMARY KEY"
                ElseIf cdf.Constraints.OfType(Of UniqueConstraintDefinition).Any Then
                    sColumn &= " UNIQUE"
                End If
                If cdf.Constraints.OfType(Of NullableConstraintDefinition).Any(Function(n) Not n.Nullable) Then sColumn &= " NOT NULL"
                If cdf.DefaultConstraint IsNot Nothing Then sColumn &= " DEFAULT (" & New TSqlRenderer(Me, tscScope).Render(cdf.DefaultConstraint.Expression) & ")"
                lstColumns.Add(sColumn)
            Next
            Return String.Join(", ", lstColumns)
        End Function

#End Region

#Region "SQLite"

        Private Function NewCommand(ByVal sSQL As String, ByVal dicParameters As Dictionary(Of String, Object)) As SqliteCommand
            Dim cmd As New SqliteCommand(sSQL, Connection)
            If dicParameters IsNot Nothing Then
                For Each kvp In dicParameters
                    Dim objValue = kvp.Value
                    ' Dates as the text the tables hold; decimals as numbers.
                    If TypeOf objValue Is Date Then objValue = CDate(objValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                    ' Decimals reach SQLite as doubles, so they lose the exact decimal arithmetic
                    ' that SQL Server keeps.
                    If TypeOf objValue Is Decimal Then objValue = CDbl(objValue)
                    cmd.Parameters.Add(New SqliteParameter(kvp.Key, If(objValue, DBNull.Value)))
                Next
            End If
            Return cmd
        End Function

        Private Function NonQuery(ByVal sSQL As String, ByVal dicParameters As Dictionary(Of String, Object)) As Integer
            Using cmd = NewCommand(sSQL, dicParameters)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The rows of a query. A column takes the type of its values; a computed column whose values are
        ''' all date texts is a date column, as SQL Server returns dates.
        ''' </summary>
        Private Function Query(ByVal sSQL As String, ByVal dicParameters As Dictionary(Of String, Object)) As DataTable
            Dim dtbResult As New DataTable
            Dim lstRows As New List(Of Object())
            Using cmd = NewCommand(sSQL, dicParameters), rdr = cmd.ExecuteReader()
                Dim arrTypes(rdr.FieldCount - 1) As Type
                Dim arrDeclared(rdr.FieldCount - 1) As Boolean
                For i = 0 To rdr.FieldCount - 1
                    arrDeclared(i) = rdr.GetDataTypeName(i) <> ""
                    arrTypes(i) = If(arrDeclared(i), rdr.GetFieldType(i), Nothing)
                Next
                While rdr.Read()
                    Dim arrValues(rdr.FieldCount - 1) As Object
                    For i = 0 To rdr.FieldCount - 1
                        arrValues(i) = rdr.GetValue(i)
                        If Not arrDeclared(i) AndAlso Not IsDBNull(arrValues(i)) Then
                            Dim typValue = arrValues(i).GetType
                            If arrTypes(i) Is Nothing Then
                                arrTypes(i) = typValue
                            ElseIf arrTypes(i) IsNot typValue Then
                                arrTypes(i) = If((arrTypes(i) Is GetType(Long) OrElse arrTypes(i) Is GetType(Double)) AndAlso (typValue Is GetType(Long) OrElse typValue Is GetType(Double)), GetType(Double), GetType(Object))
                            End If
                        End If
                    Next
                    lstRows.Add(arrValues)
                End While
                For i = 0 To rdr.FieldCount - 1
                    Dim typColumn = If(arrTypes(i), If(arrDeclared(i), rdr.GetFieldType(i), GetType(String)))
                    Dim iColumn = i
                    If Not arrDeclared(i) AndAlso arrTypes(i) Is GetType(String) AndAlso
                       lstRows.All(Function(r) IsDBNull(r(iColumn)) OrElse IsDateText(CStr(r(iColumn)))) Then
                        typColumn = GetType(Date)
                        For Each arrRow In lstRows
                            If Not IsDBNull(arrRow(i)) Then arrRow(i) = Date.ParseExact(CStr(arrRow(i)), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                        Next
                    End If
                    ' Like SQL Server's clients, a repeated column name gets a number.
                    Dim sName = rdr.GetName(i), sUnique = sName
                    Dim iNumber = 0
                    While dtbResult.Columns.Contains(sUnique)
                        iNumber += 1 : sUnique = sName & iNumber
                    End While
                    dtbResult.Columns.Add(sUnique, typColumn)
                Next
            End Using
            For Each arrRow In lstRows
                dtbResult.Rows.Add(arrRow)
            Next
            dtbResult.AcceptChanges()
            Return dtbResult
        End Function

        Private Shared Function IsDateText(ByVal sText As String) As Boolean
            Dim dValue As Date
            Return sText.Length = 19 AndAlso Date.TryParseExact(sText, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dValue)
        End Function

#End Region

    End Class
End Namespace
