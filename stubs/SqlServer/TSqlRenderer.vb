' Stands in for the SQL Server database server: writes one statement or expression of T-SQL (parsed by
' ScriptDom) as the SQLite SQL that does the same, so that SQLite can run it.

Imports Microsoft.SqlServer.TransactSql.ScriptDom

Namespace SqlServer

    ''' <summary>
    ''' Renders a T-SQL fragment as SQLite SQL. The fragment's own tokens are kept, except for the
    ''' constructs SQLite lacks (TOP, ISNULL, CONVERT, DATEADD, string +, APPLY, UPDATE ... FROM, ...),
    ''' which are written anew. T-SQL variables become SQLite parameters (collected in Parameters).
    ''' </summary>
    Friend Class TSqlRenderer

        Private ReadOnly _tssSession As TSqlSession
        Private ReadOnly _tscScope As TSqlScope
        ' Parameters of an inlined function: @name -> SQL text of the argument.
        Private ReadOnly _dicInline As Dictionary(Of String, String)
        ' The SQLite parameters that the rendered text uses, with their values.
        Friend ReadOnly Parameters As Dictionary(Of String, Object)

        Friend Sub New(ByVal tssSession As TSqlSession, ByVal tscScope As TSqlScope, Optional ByVal dicInline As Dictionary(Of String, String) = Nothing,
                       Optional ByVal dicParameters As Dictionary(Of String, Object) = Nothing)
            _tssSession = tssSession
            _tscScope = tscScope
            _dicInline = dicInline
            Parameters = If(dicParameters, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
        End Sub

#Region "Token emission"

        Private Class Collector
            Inherits TSqlFragmentVisitor
            Friend ReadOnly Owner As TSqlRenderer
            Friend ReadOnly Found As New List(Of TSqlFragment)
            Friend Sub New(ByVal rnd As TSqlRenderer)
                Owner = rnd
            End Sub
            Public Overrides Sub Visit(ByVal node As TSqlFragment)
                If node.FirstTokenIndex >= 0 AndAlso Owner.NeedsRewrite(node) Then Found.Add(node)
            End Sub
        End Class

        ''' <summary>SQLite text of a fragment.</summary>
        Friend Function Render(ByVal f As TSqlFragment) As String
            If f Is Nothing Then Return ""
            If NeedsRewrite(f) Then Return Rewrite(f)
            Return Emit(f, Nothing)
        End Function

        ''' <summary>
        ''' The tokens of f, where each descendant that needs rewriting is replaced by its rewrite and
        ''' each extra (first token, last token, text) range by its text.
        ''' </summary>
        Private Function Emit(ByVal f As TSqlFragment, ByVal lstExtra As List(Of Tuple(Of Integer, Integer, String))) As String
            Dim colFind As New Collector(Me)
            f.AcceptChildren(colFind)
            ' The extra ranges come first, so that they win over a fragment of the same range.
            Dim lstRepl As New List(Of Tuple(Of Integer, Integer, Object))
            If lstExtra IsNot Nothing Then
                For Each ext In lstExtra
                    lstRepl.Add(Tuple.Create(Of Integer, Integer, Object)(ext.Item1, ext.Item2, ext.Item3))
                Next
            End If
            For Each frg In colFind.Found
                lstRepl.Add(Tuple.Create(Of Integer, Integer, Object)(frg.FirstTokenIndex, frg.LastTokenIndex, frg))
            Next
            lstRepl = lstRepl.OrderBy(Function(r) r.Item1).ThenByDescending(Function(r) r.Item2).ToList
            Dim sbOut As New System.Text.StringBuilder
            Dim iRepl As Integer = 0
            Dim i As Integer = f.FirstTokenIndex
            While i <= f.LastTokenIndex
                While iRepl < lstRepl.Count AndAlso lstRepl(iRepl).Item1 < i
                    iRepl += 1
                End While
                If iRepl < lstRepl.Count AndAlso lstRepl(iRepl).Item1 = i Then
                    Dim objRepl = lstRepl(iRepl).Item3
                    Append(sbOut, If(TypeOf objRepl Is String, CStr(objRepl), Rewrite(CType(objRepl, TSqlFragment))))
                    i = lstRepl(iRepl).Item2 + 1
                Else
                    Append(sbOut, f.ScriptTokenStream(i).Text)
                    i += 1
                End If
            End While
            Return sbOut.ToString
        End Function

        ' Adds a piece of text; a word glued to a word (T-SQL reads "123AND" as 123 AND) gets a space.
        Private Shared Sub Append(ByVal sbOut As System.Text.StringBuilder, ByVal sText As String)
            If sText.Length = 0 Then Exit Sub
            If sbOut.Length > 0 AndAlso IsWordChar(sbOut(sbOut.Length - 1)) AndAlso IsWordChar(sText(0)) Then sbOut.Append(" ")
            sbOut.Append(sText)
        End Sub

        Private Shared Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c
        End Function

#End Region

#Region "What is rewritten"

        Friend Function NeedsRewrite(ByVal f As TSqlFragment) As Boolean
            Select Case True
                Case TypeOf f Is FunctionCall
                    Dim fnc = CType(f, FunctionCall)
                    Return fnc.CallTarget IsNot Nothing OrElse fnc.OverClause Is Nothing AndAlso
                        ("|ISNULL|GETDATE|DATEADD|DATEDIFF|LEN|".Contains("|" & fnc.FunctionName.Value.ToUpperInvariant & "|") OrElse
                         _tssSession.GetRoutine(fnc.FunctionName.Value) IsNot Nothing)
                Case TypeOf f Is ConvertCall, TypeOf f Is CastCall, TypeOf f Is VariableReference, TypeOf f Is GlobalVariableExpression,
                     TypeOf f Is DeleteSpecification, TypeOf f Is UpdateSpecification, TypeOf f Is SchemaObjectFunctionTableReference,
                     TypeOf f Is VariableTableReference, TypeOf f Is WithCtesAndXmlNamespaces, TypeOf f Is SelectSetVariable
                    Return True
                Case TypeOf f Is QuerySpecification
                    Return CType(f, QuerySpecification).TopRowFilter IsNot Nothing
                Case TypeOf f Is BinaryQueryExpression
                    Dim bqe = CType(f, BinaryQueryExpression)
                    Return HasTop(bqe.FirstQueryExpression) OrElse HasTop(bqe.SecondQueryExpression)
                Case TypeOf f Is BinaryExpression
                    Dim bex = CType(f, BinaryExpression)
                    Return bex.BinaryExpressionType = BinaryExpressionType.Add AndAlso (IsString(bex.FirstExpression) OrElse IsString(bex.SecondExpression))
                Case TypeOf f Is UnqualifiedJoin
                    Return CType(f, UnqualifiedJoin).UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin
                Case TypeOf f Is StringLiteral
                    Return CType(f, StringLiteral).IsNational
                Case TypeOf f Is SchemaObjectName
                    Return CType(f, SchemaObjectName).SchemaIdentifier IsNot Nothing
            End Select
            Return False
        End Function

        Private Shared Function HasTop(ByVal qex As QueryExpression) As Boolean
            Return TypeOf qex Is QuerySpecification AndAlso CType(qex, QuerySpecification).TopRowFilter IsNot Nothing
        End Function

        ''' <summary>Whether T-SQL takes the expression as text (so that + joins strings).</summary>
        Private Function IsString(ByVal sex As ScalarExpression) As Boolean
            Select Case True
                Case TypeOf sex Is StringLiteral
                    Return True
                Case TypeOf sex Is ConvertCall
                    Return IsCharType(CType(sex, ConvertCall).DataType)
                Case TypeOf sex Is CastCall
                    Return IsCharType(CType(sex, CastCall).DataType)
                Case TypeOf sex Is ParenthesisExpression
                    Return IsString(CType(sex, ParenthesisExpression).Expression)
                Case TypeOf sex Is BinaryExpression
                    Dim bex = CType(sex, BinaryExpression)
                    Return bex.BinaryExpressionType = BinaryExpressionType.Add AndAlso (IsString(bex.FirstExpression) OrElse IsString(bex.SecondExpression))
                Case TypeOf sex Is FunctionCall
                    Dim fnc = CType(sex, FunctionCall)
                    Dim sName = fnc.FunctionName.Value.ToUpperInvariant
                    If "|CHAR|NCHAR|REPLACE|RTRIM|LTRIM|LEFT|RIGHT|SUBSTRING|UPPER|LOWER|STR|".Contains("|" & sName & "|") Then Return True
                    Return (sName = "ISNULL" OrElse sName = "COALESCE") AndAlso fnc.Parameters.Any(Function(p) IsString(p))
                Case TypeOf sex Is SearchedCaseExpression
                    Dim sce = CType(sex, SearchedCaseExpression)
                    Return sce.WhenClauses.Any(Function(w) IsString(w.ThenExpression)) OrElse (sce.ElseExpression IsNot Nothing AndAlso IsString(sce.ElseExpression))
                Case TypeOf sex Is SimpleCaseExpression
                    Dim sce = CType(sex, SimpleCaseExpression)
                    Return sce.WhenClauses.Any(Function(w) IsString(w.ThenExpression)) OrElse (sce.ElseExpression IsNot Nothing AndAlso IsString(sce.ElseExpression))
                Case TypeOf sex Is VariableReference
                    Dim tsv As TSqlVariable = Nothing
                    ' A command parameter has no declared type: its value tells.
                    Return _tscScope.Variables.TryGetValue(CType(sex, VariableReference).Name, tsv) AndAlso
                        (TSqlSession.IsCharTypeName(tsv.TypeName) OrElse tsv.TypeName = "SQL_VARIANT" AndAlso TypeOf tsv.Value Is String)
            End Select
            Return False
        End Function

        Friend Shared Function TypeName(ByVal dtr As DataTypeReference) As String
            Return dtr.Name.BaseIdentifier.Value.ToUpperInvariant
        End Function

        Private Shared Function IsCharType(ByVal dtr As DataTypeReference) As Boolean
            Return TSqlSession.IsCharTypeName(TypeName(dtr))
        End Function

        ' The scale of DECIMAL(p, s), or -1.
        Private Shared Function DecimalScale(ByVal dtr As DataTypeReference) As Integer
            Dim sdt = TryCast(dtr, SqlDataTypeReference)
            If sdt Is Nothing OrElse Not "|DECIMAL|NUMERIC|MONEY|".Contains("|" & TypeName(dtr) & "|") Then Return -1
            If TypeName(dtr) = "MONEY" Then Return 4
            Return If(sdt.Parameters.Count > 1, CInt(sdt.Parameters(1).Value), 0)
        End Function

#End Region

#Region "Rewrites"

        Private Function Rewrite(ByVal f As TSqlFragment) As String
            Select Case True
                Case TypeOf f Is FunctionCall : Return RewriteFunction(CType(f, FunctionCall))
                Case TypeOf f Is ConvertCall
                    Dim cvc = CType(f, ConvertCall)
                    Return RewriteConvert(cvc.DataType, cvc.Parameter, cvc.Style)
                Case TypeOf f Is CastCall
                    Dim csc = CType(f, CastCall)
                    Return RewriteConvert(csc.DataType, csc.Parameter, Nothing)
                Case TypeOf f Is VariableReference : Return RewriteVariable(CType(f, VariableReference).Name)
                Case TypeOf f Is GlobalVariableExpression
                    Select Case CType(f, GlobalVariableExpression).Name.ToUpperInvariant
                        Case "@@IDENTITY" : Return "last_insert_rowid()"
                        Case "@@ROWCOUNT" : Return AddParameter("@__rowcount", _tssSession.RowCount)
                        Case "@@FETCH_STATUS" : Return AddParameter("@__fetch_status", _tssSession.FetchStatus)
                    End Select
                    ' Only @@IDENTITY, @@ROWCOUNT and @@FETCH_STATUS are known; other global
                    ' variables that SQL Server provides, such as @@ERROR or @@TRANCOUNT, throw
                    ' here.
                    Throw New NotSupportedException(CType(f, GlobalVariableExpression).Name & " is not known to the SQL Server stand-in.")
                Case TypeOf f Is DeleteSpecification : Return RewriteDelete(CType(f, DeleteSpecification))
                Case TypeOf f Is UpdateSpecification : Return RewriteUpdate(CType(f, UpdateSpecification))
                Case TypeOf f Is SchemaObjectFunctionTableReference : Return RewriteTableFunction(CType(f, SchemaObjectFunctionTableReference))
                Case TypeOf f Is VariableTableReference
                    Dim vtr = CType(f, VariableTableReference)
                    Return _tscScope.GetTableVariable(vtr.Variable.Name) & If(vtr.Alias IsNot Nothing, " AS " & Render(vtr.Alias), "")
                Case TypeOf f Is WithCtesAndXmlNamespaces
                    ' T-SQL finds recursion by itself; SQLite wants it said.
                    Return "WITH RECURSIVE " & String.Join(", ", CType(f, WithCtesAndXmlNamespaces).CommonTableExpressions.Select(Function(c) Render(c)))
                Case TypeOf f Is QuerySpecification
                    Dim qsp = CType(f, QuerySpecification)
                    Dim top = qsp.TopRowFilter
                    ' WITH TIES is not looked at: the TOP clause is dropped and LIMIT n added, so
                    ' rows tying with the last one are cut off, whereas SQL Server returns them
                    ' too.
                    Dim sText = Emit(qsp, New List(Of Tuple(Of Integer, Integer, String)) From {Tuple.Create(top.FirstTokenIndex, top.LastTokenIndex, "")})
                    If top.Percent Then
                        ' Only TOP 100 PERCENT passes, and then no limit is set; SQL Server also
                        ' takes lower percentages, which throw here.
                        If Val(Render(top.Expression).Trim("("c, ")"c, " "c)) <> 100 Then Throw New NotSupportedException("TOP n PERCENT below 100 is not supported by the SQL Server stand-in.")
                        Return sText
                    End If
                    Return sText & " LIMIT " & Render(top.Expression)
                Case TypeOf f Is BinaryQueryExpression
                    ' A UNION branch with its own TOP becomes a sub-query: SQLite's LIMIT ends the whole UNION.
                    Dim bqe = CType(f, BinaryQueryExpression)
                    Dim lstExtra As New List(Of Tuple(Of Integer, Integer, String))
                    For Each qex In {bqe.FirstQueryExpression, bqe.SecondQueryExpression}
                        If HasTop(qex) Then lstExtra.Add(Tuple.Create(qex.FirstTokenIndex, qex.LastTokenIndex, "SELECT * FROM (" & Render(qex) & ")"))
                    Next
                    Return Emit(bqe, lstExtra)
                Case TypeOf f Is BinaryExpression
                    Dim bex = CType(f, BinaryExpression)
                    ' When one side is a number, SQL Server converts the text to a number ('1' + 1
                    ' gives 2, and 'a' + 1 fails); here both sides are joined as text, giving '11'
                    ' and 'a1'.
                    Return Render(bex.FirstExpression) & " || " & Render(bex.SecondExpression)
                Case TypeOf f Is UnqualifiedJoin : Return RewriteApply(CType(f, UnqualifiedJoin))
                Case TypeOf f Is SelectSetVariable : Return Render(CType(f, SelectSetVariable).Expression)
                Case TypeOf f Is StringLiteral : Return "'" & CType(f, StringLiteral).Value.Replace("'", "''") & "'"
                Case TypeOf f Is SchemaObjectName : Return Render(CType(f, SchemaObjectName).BaseIdentifier)
            End Select
            Return Emit(f, Nothing)
        End Function

        Private Function RewriteVariable(ByVal sName As String) As String
            Dim sText As String = Nothing
            If _dicInline IsNot Nothing AndAlso _dicInline.TryGetValue(sName, sText) Then Return sText
            Dim tsv As TSqlVariable = Nothing
            If Not _tscScope.Variables.TryGetValue(sName, tsv) Then Throw New InvalidOperationException("Must declare the scalar variable """ & sName & """.")
            Return AddParameter(sName, tsv.Value)
        End Function

        Private Function AddParameter(ByVal sName As String, ByVal objValue As Object) As String
            Dim sParam = "@" & sName.TrimStart("@"c).ToLowerInvariant
            Parameters(sParam) = objValue
            Return sParam
        End Function

        Private Function RewriteFunction(ByVal fnc As FunctionCall) As String
            Dim sName = fnc.FunctionName.Value
            Dim lstArgs = fnc.Parameters.Select(Function(p) Render(p)).ToList
            Dim sdRoutine = TryCast(_tssSession.GetRoutine(sName), CreateFunctionStatement)
            If sdRoutine IsNot Nothing Then
                ' A scalar function of the database: its RETURN expression, with the arguments put in.
                Dim stmt = sdRoutine.StatementList.Statements(0)
                Dim bes = TryCast(stmt, BeginEndBlockStatement)
                If bes IsNot Nothing Then stmt = bes.StatementList.Statements(0)
                ' SQL Server also runs scalar functions whose body has several statements
                ' (DECLARE, IF, SET, then RETURN); here only a body of one RETURN, optionally
                ' inside BEGIN ... END, is inlined, and any other body throws.
                If Not TypeOf stmt Is ReturnStatement Then Throw New NotSupportedException("The SQL Server stand-in runs scalar functions whose body is one RETURN: " & sName)
                Return "(" & InlineRenderer(sdRoutine.Parameters, lstArgs).Render(CType(stmt, ReturnStatement).Expression) & ")"
            End If
            Select Case sName.ToUpperInvariant
                Case "ISNULL" : Return "IFNULL(" & String.Join(", ", lstArgs) & ")"
                Case "LEN" : Return "LENGTH(RTRIM(" & lstArgs(0) & "))"
                Case "GETDATE" : Return TSqlSession.NowSql
                Case "DATEADD"
                    Dim sUnit = DateUnit(fnc.Parameters(0))
                    If sUnit = "week" Then Return "datetime(" & lstArgs(2) & ", ((" & lstArgs(1) & ") * 7) || ' days')"
                    ' SQLite lets an overflowing day spill into the next month, so DATEADD(month,
                    ' 1, '2001-01-31') gives 2001-03-03 here, whereas SQL Server gives 2001-02-28;
                    ' the result is also datetime() text rather than a datetime value.
                    Return "datetime(" & lstArgs(2) & ", (" & lstArgs(1) & ") || ' " & sUnit & "s')"
                Case "DATEDIFF"
                    Dim sFrom = lstArgs(1), sTo = lstArgs(2)
                    Select Case DateUnit(fnc.Parameters(0))
                        Case "day" : Return "CAST(julianday(date(" & sTo & ")) - julianday(date(" & sFrom & ")) AS INTEGER)"
                        Case "month" : Return "((CAST(strftime('%Y', " & sTo & ") AS INTEGER) - CAST(strftime('%Y', " & sFrom & ") AS INTEGER)) * 12 + CAST(strftime('%m', " & sTo & ") AS INTEGER) - CAST(strftime('%m', " & sFrom & ") AS INTEGER))"
                        Case "year" : Return "(CAST(strftime('%Y', " & sTo & ") AS INTEGER) - CAST(strftime('%Y', " & sFrom & ") AS INTEGER))"
                    End Select
                    ' Only day, month and year are counted; DATEDIFF by week, hour, minute or
                    ' second, which SQL Server supports, throws here.
                    Throw New NotSupportedException("DATEDIFF by " & fnc.Parameters(0).ToString & " is not supported by the SQL Server stand-in.")
            End Select
            ' A built-in called with a schema (dbo.X): the name alone.
            Return sName & "(" & If(fnc.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "") & String.Join(", ", lstArgs) & ")"
        End Function

        Private Shared Function DateUnit(ByVal sexPart As ScalarExpression) As String
            Dim sPart = sexPart.ScriptTokenStream(sexPart.FirstTokenIndex).Text.ToUpperInvariant
            Select Case sPart
                Case "D", "DD", "DAY", "DY", "Y", "DAYOFYEAR" : Return "day"
                Case "M", "MM", "MONTH" : Return "month"
                Case "YY", "YYYY", "YEAR" : Return "year"
                Case "WK", "WW", "WEEK" : Return "week"
                Case "HH", "HOUR" : Return "hour"
                Case "MI", "N", "MINUTE" : Return "minute"
                Case "SS", "S", "SECOND" : Return "second"
            End Select
            ' Quarter, weekday, millisecond and the other date parts SQL Server accepts are not
            ' mapped and throw.
            Throw New NotSupportedException("Date part " & sPart & " is not supported by the SQL Server stand-in.")
        End Function

        Private Function RewriteConvert(ByVal dtr As DataTypeReference, ByVal sexValue As ScalarExpression, ByVal sexStyle As ScalarExpression) As String
            Dim sType = TypeName(dtr)
            If IsCharType(dtr) Then
                If sexStyle IsNot Nothing Then
                    Dim sFormat As String = Nothing
                    ' Only the listed style codes are formatted; any other style, for example 0 or
                    ' 121, falls through to the plain conversion below and is ignored, whereas SQL
                    ' Server formats each style code it defines.
                    Select Case CInt(Val(Render(sexStyle)))
                        Case 101 : sFormat = "%m/%d/%Y"
                        Case 103 : sFormat = "%d/%m/%Y"
                        Case 104 : sFormat = "%d.%m.%Y"
                        Case 105 : sFormat = "%d-%m-%Y"
                        Case 112 : sFormat = "%Y%m%d"
                        Case 23 : sFormat = "%Y-%m-%d"
                        Case 108 : sFormat = "%H:%M:%S"
                        Case 120 : sFormat = "%Y-%m-%d %H:%M:%S"
                    End Select
                    If sFormat IsNot Nothing Then Return "strftime('" & sFormat & "', " & Render(sexValue) & ")"
                End If
                ' A DECIMAL(p, s) shows s decimals as text.
                Dim iScale As Integer = -1
                Dim sexInner As ScalarExpression = Nothing
                If TypeOf sexValue Is CastCall Then
                    iScale = DecimalScale(CType(sexValue, CastCall).DataType) : sexInner = CType(sexValue, CastCall).Parameter
                ElseIf TypeOf sexValue Is ConvertCall Then
                    iScale = DecimalScale(CType(sexValue, ConvertCall).DataType) : sexInner = CType(sexValue, ConvertCall).Parameter
                End If
                If iScale >= 0 Then Return "printf('%." & iScale & "f', " & Render(sexInner) & ")"
                ' The length of the target type is not applied: CAST('abcdef' AS VARCHAR(3)) stays
                ' 'abcdef' here, whereas SQL Server cuts it to 'abc'.
                Return "CAST(" & Render(sexValue) & " AS TEXT)"
            End If
            Dim sValue = Render(sexValue)
            Select Case sType
                ' BIT is cast like an integer, so CONVERT(BIT, 5) gives 5 here; SQL Server turns
                ' every nonzero value into 1.
                Case "INT", "BIGINT", "SMALLINT", "TINYINT", "BIT" : Return "CAST(" & sValue & " AS INTEGER)"
                Case "DECIMAL", "NUMERIC", "MONEY", "SMALLMONEY" : Return "ROUND(CAST(" & sValue & " AS NUMERIC), " & DecimalScale(dtr) & ")"
                Case "FLOAT", "REAL" : Return "CAST(" & sValue & " AS REAL)"
                ' The result keeps a 00:00:00 time in its text, whereas SQL Server's DATE has no
                ' time part.
                Case "DATE" : Return "strftime('%Y-%m-%d 00:00:00', " & sValue & ")"
                Case "DATETIME", "SMALLDATETIME", "DATETIME2" : Return "datetime(" & sValue & ")"
            End Select
            Throw New NotSupportedException("Conversion to " & sType & " is not supported by the SQL Server stand-in.")
        End Function

        Private Function RewriteDelete(ByVal dsp As DeleteSpecification) As String
            If dsp.FromClause Is Nothing Then
                Return "DELETE FROM " & Render(dsp.Target) & If(dsp.WhereClause IsNot Nothing, " " & Render(dsp.WhereClause), "")
            End If
            ' DELETE alias FROM ... JOIN ...: the rows of the target that the join finds.
            Dim sRef = TargetRef(dsp.FromClause, Render(dsp.Target))
            Return "DELETE FROM " & FindTable(dsp.FromClause, sRef) & " WHERE rowid IN (SELECT " & sRef & ".rowid " & Render(dsp.FromClause) &
                If(dsp.WhereClause IsNot Nothing, " " & Render(dsp.WhereClause), "") & ")"
        End Function

        Private Function RewriteUpdate(ByVal usp As UpdateSpecification) As String
            Dim lstSet As New List(Of String)
            For Each scl In usp.SetClauses
                Dim asc = TryCast(scl, AssignmentSetClause)
                ' Compound assignments (SET x += 1) and assignments to a variable in an UPDATE's
                ' SET, both valid in SQL Server, throw here.
                If asc Is Nothing OrElse asc.Column Is Nothing OrElse asc.AssignmentKind <> AssignmentKind.Equals Then Throw New NotSupportedException("This SET of an UPDATE is not supported by the SQL Server stand-in.")
                ' SQLite names the column alone.
                lstSet.Add(Render(asc.Column.MultiPartIdentifier.Identifiers.Last) & " = " & Render(asc.NewValue))
            Next
            If usp.FromClause Is Nothing Then
                Return "UPDATE " & Render(usp.Target) & " SET " & String.Join(", ", lstSet) & If(usp.WhereClause IsNot Nothing, " " & Render(usp.WhereClause), "")
            End If
            ' UPDATE x SET ... FROM <joins with x>: the target is joined to the FROM's own copy of it by rowid.
            Dim sRef = TargetRef(usp.FromClause, Render(usp.Target))
            Return "UPDATE " & FindTable(usp.FromClause, sRef) & " AS __upd SET " & String.Join(", ", lstSet) & " " & Render(usp.FromClause) &
                " WHERE __upd.ID = " & sRef & ".ID" & If(usp.WhereClause IsNot Nothing, " AND (" & Render(usp.WhereClause.SearchCondition) & ")", "")
        End Function

        ' The target of UPDATE/DELETE ... FROM as the FROM names it: a target named by its table stands for that
        ' table's aliased instance in the FROM (UPDATE T SET ... FROM T AS A ...).
        Private Function TargetRef(ByVal frc As FromClause, ByVal sRef As String) As String
            Dim sWanted = sRef.Trim("["c, "]"c)
            Dim lstTables = AllTables(frc)
            If lstTables.Any(Function(ntr) String.Equals(If(ntr.Alias IsNot Nothing, ntr.Alias.Value, ntr.SchemaObject.BaseIdentifier.Value), sWanted, StringComparison.OrdinalIgnoreCase)) Then Return sRef
            Dim ntrAliased = lstTables.FirstOrDefault(Function(ntr) ntr.Alias IsNot Nothing AndAlso String.Equals(ntr.SchemaObject.BaseIdentifier.Value, sWanted, StringComparison.OrdinalIgnoreCase))
            Return If(ntrAliased Is Nothing, sRef, "[" & ntrAliased.Alias.Value & "]")
        End Function

        ' The table that a name (alias or table) in a FROM clause stands for.
        Private Function FindTable(ByVal frc As FromClause, ByVal sRef As String) As String
            Dim sWanted = sRef.Trim("["c, "]"c)
            For Each ntr In AllTables(frc)
                Dim sName = ntr.SchemaObject.BaseIdentifier.Value
                If String.Equals(If(ntr.Alias IsNot Nothing, ntr.Alias.Value, sName), sWanted, StringComparison.OrdinalIgnoreCase) Then Return "[" & sName & "]"
            Next
            Return sRef
        End Function

        Private Shared Function AllTables(ByVal frg As TSqlFragment) As List(Of NamedTableReference)
            Dim tvc As New TableCollector
            frg.Accept(tvc)
            Return tvc.Tables
        End Function

        Private Class TableCollector
            Inherits TSqlFragmentVisitor
            Friend ReadOnly Tables As New List(Of NamedTableReference)
            Friend ReadOnly Aliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Public Overrides Sub Visit(ByVal node As NamedTableReference)
                Tables.Add(node)
                Aliases.Add(If(node.Alias IsNot Nothing, node.Alias.Value, node.SchemaObject.BaseIdentifier.Value))
            End Sub
            Public Overrides Sub Visit(ByVal node As TableReferenceWithAlias)
                If node.Alias IsNot Nothing Then Aliases.Add(node.Alias.Value)
            End Sub
        End Class

        Private Class ColumnCollector
            Inherits TSqlFragmentVisitor
            Friend ReadOnly Qualifiers As New List(Of String)
            Public Overrides Sub Visit(ByVal node As ColumnReferenceExpression)
                If node.MultiPartIdentifier IsNot Nothing AndAlso node.MultiPartIdentifier.Count > 1 Then
                    Qualifiers.Add(node.MultiPartIdentifier.Identifiers(node.MultiPartIdentifier.Count - 2).Value)
                Else
                    Qualifiers.Add("")
                End If
            End Sub
        End Class

        ''' <summary>
        ''' OUTER/CROSS APPLY (SELECT ... WHERE inner.x = outer.y ...) AS a, which SQLite lacks, becomes a
        ''' LEFT/INNER JOIN of the sub-query without its correlation, the inner side of each correlated
        ''' equality given out as a key column (__k1 ...) and joined ON the outer side; a TOP n keeps the
        ''' first n rows per key (ROW_NUMBER).
        ''' </summary>
        Private Function RewriteApply(ByVal ujn As UnqualifiedJoin) As String
            Dim qdt = TryCast(ujn.SecondTableReference, QueryDerivedTable)
            Dim qsp = If(qdt Is Nothing, Nothing, TryCast(qdt.QueryExpression, QuerySpecification))
            ' APPLY of a table-valued function, or of a query that is not a single SELECT (a
            ' UNION, say), throws here, though SQL Server allows both.
            If qsp Is Nothing Then Throw New NotSupportedException("APPLY of anything but a SELECT is not supported by the SQL Server stand-in.")
            Dim tbc As New TableCollector
            qsp.FromClause.Accept(tbc)
            Dim lstKeep As New List(Of String), lstInner As New List(Of String), lstOuter As New List(Of String)
            For Each bex In Conjuncts(If(qsp.WhereClause Is Nothing, Nothing, qsp.WhereClause.SearchCondition))
                Dim bce = TryCast(bex, BooleanComparisonExpression)
                If bce IsNot Nothing AndAlso bce.ComparisonType = BooleanComparisonType.Equals Then
                    Dim iFirst = Side(bce.FirstExpression, tbc.Aliases), iSecond = Side(bce.SecondExpression, tbc.Aliases)
                    If iFirst * iSecond = -1 Then
                        lstInner.Add(Render(If(iFirst = 1, bce.FirstExpression, bce.SecondExpression)))
                        lstOuter.Add(Render(If(iFirst = 1, bce.SecondExpression, bce.FirstExpression)))
                        Continue For
                    End If
                End If
                lstKeep.Add(Render(bex))
            Next
            Dim sAlias = Render(qdt.Alias)
            Dim sbSub As New System.Text.StringBuilder("SELECT ")
            If qsp.UniqueRowFilter = UniqueRowFilter.Distinct Then sbSub.Append("DISTINCT ")
            sbSub.Append(String.Join(", ", qsp.SelectElements.Select(Function(e) Render(e))))
            For i = 0 To lstInner.Count - 1
                sbSub.Append(", " & lstInner(i) & " AS __k" & (i + 1))
            Next
            If qsp.TopRowFilter IsNot Nothing Then
                sbSub.Append(", ROW_NUMBER() OVER (" & If(lstInner.Count > 0, "PARTITION BY " & String.Join(", ", lstInner) & " ", "") &
                             If(qsp.OrderByClause IsNot Nothing, Render(qsp.OrderByClause), "") & ") AS __rn")
            End If
            sbSub.Append(" " & Render(qsp.FromClause))
            If lstKeep.Count > 0 Then sbSub.Append(" WHERE " & String.Join(" AND ", lstKeep))
            If qsp.GroupByClause IsNot Nothing Then sbSub.Append(" " & Render(qsp.GroupByClause) & String.Concat(lstInner.Select(Function(s) ", " & s)))
            If qsp.HavingClause IsNot Nothing Then sbSub.Append(" " & Render(qsp.HavingClause))
            Dim lstOn As New List(Of String)
            For i = 0 To lstOuter.Count - 1
                lstOn.Add(sAlias & ".__k" & (i + 1) & " = " & lstOuter(i))
            Next
            If qsp.TopRowFilter IsNot Nothing Then lstOn.Add(sAlias & ".__rn <= " & Render(qsp.TopRowFilter.Expression))
            If lstOn.Count = 0 Then lstOn.Add("1 = 1")
            Return Render(ujn.FirstTableReference) & If(ujn.UnqualifiedJoinType = UnqualifiedJoinType.OuterApply, " LEFT JOIN (", " INNER JOIN (") &
                sbSub.ToString & ") AS " & sAlias & " ON " & String.Join(" AND ", lstOn)
        End Function

        Private Shared Iterator Function Conjuncts(ByVal bex As BooleanExpression) As IEnumerable(Of BooleanExpression)
            If bex Is Nothing Then Return
            Dim bbe = TryCast(bex, BooleanBinaryExpression)
            If bbe IsNot Nothing AndAlso bbe.BinaryExpressionType = BooleanBinaryExpressionType.And Then
                For Each b In Conjuncts(bbe.FirstExpression) : Yield b : Next
                For Each b In Conjuncts(bbe.SecondExpression) : Yield b : Next
            Else
                Yield bex
            End If
        End Function

        ' 1 = the expression names inner tables only, -1 = outer ones only, 0 = mixed or none.
        Private Shared Function Side(ByVal sex As ScalarExpression, ByVal hsInner As HashSet(Of String)) As Integer
            Dim clc As New ColumnCollector
            sex.Accept(clc)
            If clc.Qualifiers.Count = 0 Then Return 0
            If clc.Qualifiers.All(Function(q) q = "" OrElse hsInner.Contains(q)) Then Return 1
            If clc.Qualifiers.All(Function(q) q <> "" AndAlso Not hsInner.Contains(q)) Then Return -1
            Return 0
        End Function

        ''' <summary>A table-valued function of the database: its SELECT, with the arguments put in.</summary>
        Private Function RewriteTableFunction(ByVal sft As SchemaObjectFunctionTableReference) As String
            Dim sName = sft.SchemaObject.BaseIdentifier.Value
            Dim cfs = TryCast(_tssSession.GetRoutine(sName), CreateFunctionStatement)
            Dim sfr = If(cfs Is Nothing, Nothing, TryCast(cfs.ReturnType, SelectFunctionReturnType))
            ' A multi-statement table-valued function (RETURNS @t TABLE ...) has no SELECT return
            ' type and is reported as an invalid object, though SQL Server runs it.
            If sfr Is Nothing Then Throw New InvalidOperationException("Invalid object name '" & sName & "'.")
            Dim lstArgs = sft.Parameters.Select(Function(p) Render(p)).ToList
            Return "(" & InlineRenderer(cfs.Parameters, lstArgs).Render(sfr.SelectStatement) & ") AS " & If(sft.Alias IsNot Nothing, Render(sft.Alias), "[" & sName & "]")
        End Function

        Private Function InlineRenderer(ByVal lstParams As IList(Of ProcedureParameter), ByVal lstArgs As List(Of String)) As TSqlRenderer
            Dim dicArgs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To lstParams.Count - 1
                ' A left-out argument takes the parameter's default and surplus arguments are
                ' dropped; SQL Server instead requires exactly one argument per parameter in a
                ' function call, with DEFAULT written where the default is wanted.
                dicArgs(lstParams(i).VariableName.Value) = "(" & If(i < lstArgs.Count, lstArgs(i), Render(lstParams(i).Value)) & ")"
            Next
            Return New TSqlRenderer(_tssSession, _tscScope, dicArgs, Parameters)
        End Function

#End Region

    End Class
End Namespace
