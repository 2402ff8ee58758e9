Namespace DBConnector

    ''' <summary>
    ''' The database connection behind iDatabaseInterface, through any ADO.NET provider: the provider's
    ''' invariant name (a Common.DbProviderFactories entry, e.g. in App.config) or its factory, and a connection
    ''' string. The connection stays open; a failed call keeps its exception (GetErrorException) and
    ''' returns Nothing or False.
    ''' </summary>
    Public Class clsDBConnector
        Implements iDatabaseInterface

        Private ReadOnly _dpfFactory As Common.DbProviderFactory
        Private ReadOnly _conConnection As Common.DbConnection
        Private _trnTransaction As Common.DbTransaction
        Private _excError As Exception

        Public Sub New(ByVal sProviderInvariantName As String, ByVal sConnectionString As String)
            Me.New(Common.DbProviderFactories.GetFactory(sProviderInvariantName), sConnectionString)
        End Sub

        Public Sub New(ByVal dpfFactory As Common.DbProviderFactory, ByVal sConnectionString As String)
            _dpfFactory = dpfFactory
            _conConnection = dpfFactory.CreateConnection()
            _conConnection.ConnectionString = sConnectionString
            _conConnection.Open()
        End Sub

#Region "Running SQL"

        Private Function NewCommand(ByVal sSQL As String, ByVal oParameters() As Object) As Common.DbCommand
            Dim cmd = _conConnection.CreateCommand()
            cmd.CommandText = sSQL
            cmd.Transaction = _trnTransaction
            If oParameters IsNot Nothing Then
                For i = 0 To oParameters.Length - 1
                    Dim prm = cmd.CreateParameter()
                    prm.ParameterName = "@p" & i
                    prm.Value = If(oParameters(i), DBNull.Value)
                    cmd.Parameters.Add(prm)
                Next
            End If
            Return cmd
        End Function

        Public Function GetDataSet(ByVal sSQL As String) As DataSet Implements iDatabaseInterface.GetDataSet
            Return GetDataSet(sSQL, Nothing)
        End Function

        ''' <summary>The result sets of the SQL; its values oParameters(i) are named @p0, @p1 ... in it.</summary>
        Public Function GetDataSet(ByVal sSQL As String, ByVal ParamArray oParameters() As Object) As DataSet Implements iDatabaseInterface.GetDataSet
            Try
                Using cmd = NewCommand(sSQL, oParameters), dadAdapter = _dpfFactory.CreateDataAdapter()
                    Dim dsData As New DataSet
                    dadAdapter.SelectCommand = cmd
                    dadAdapter.Fill(dsData)
                    Return dsData
                End Using
            Catch ex As Exception
                _excError = ex
                Return Nothing
            End Try
        End Function

        Public Function GetDataTable(ByVal sSQL As String) As DataTable Implements iDatabaseInterface.GetDataTable
            Dim dsData = GetDataSet(sSQL)
            If dsData Is Nothing Then Return Nothing
            Return If(dsData.Tables.Count > 0, dsData.Tables(0), New DataTable)
        End Function

        Public Function GetDataView(ByVal sSQL As String) As DataView Implements iDatabaseInterface.GetDataView
            Dim dtbData = GetDataTable(sSQL)
            Return If(dtbData Is Nothing, Nothing, dtbData.DefaultView)
        End Function

        ''' <summary>Runs SQL (one statement or a batch), inside the open transaction if there is one.</summary>
        Public Function ExecSQL(ByVal sSQL As String) As Boolean Implements iDatabaseInterface.ExecSQL
            Try
                Using cmd = NewCommand(sSQL, Nothing)
                    cmd.ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                _excError = ex
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs SQL inside the transaction that BeginTransaction opened; without one, inside a transaction
        ''' of its own, committed when the SQL ran and rolled back when it failed.
        ''' </summary>
        Public Function ExecTransaction(ByVal sSQL As String) As Boolean Implements iDatabaseInterface.ExecTransaction
            If _trnTransaction IsNot Nothing Then Return ExecSQL(sSQL)
            If Not BeginTransaction() Then Return False
            If ExecSQL(sSQL) Then Return CommitTransaction()
            Dim excFailed = _excError
            RollbackTransaction()
            _excError = excFailed
            Return False
        End Function

        Public Function BeginTransaction() As Boolean Implements iDatabaseInterface.BeginTransaction
            Try
                If _trnTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open on this connection.")
                _trnTransaction = _conConnection.BeginTransaction()
                Return True
            Catch ex As Exception
                _excError = ex
                Return False
            End Try
        End Function

        Public Function CommitTransaction() As Boolean Implements iDatabaseInterface.CommitTransaction
            Return EndTransaction(True)
        End Function

        Public Function RollbackTransaction() As Boolean Implements iDatabaseInterface.RollbackTransaction
            Return EndTransaction(False)
        End Function

        Private Function EndTransaction(ByVal bCommit As Boolean) As Boolean
            If _trnTransaction Is Nothing Then Return False
            Try
                If bCommit Then _trnTransaction.Commit() Else _trnTransaction.Rollback()
                Return True
            Catch ex As Exception
                _excError = ex
                Return False
            Finally
                _trnTransaction.Dispose()
                _trnTransaction = Nothing
            End Try
        End Function

        ''' <summary>The identity (ID) of the row that the last INSERT on this connection added.</summary>
        Public ReadOnly Property Identity As Long Implements iDatabaseInterface.Identity
            Get
                Try
                    Using cmd = NewCommand("SELECT @@IDENTITY", Nothing)
                        Dim oValue = cmd.ExecuteScalar()
                        Return If(oValue Is Nothing OrElse IsDBNull(oValue), 0, Convert.ToInt64(oValue))
                    End Using
                Catch ex As Exception
                    _excError = ex
                    Return 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Builds a database: runs the *.sql scripts of a folder in name order, each cut into batches at
        ''' its GO lines, in one transaction. False (error kept) when a batch failed.
        ''' </summary>
        Public Function RunScriptFolder(ByVal sFolder As String) As Boolean
            If Not BeginTransaction() Then Return False
            Try
                For Each sFile In IO.Directory.GetFiles(sFolder, "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal)
                    For Each sBatch In Text.RegularExpressions.Regex.Split(IO.File.ReadAllText(sFile), "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline Or Text.RegularExpressions.RegexOptions.IgnoreCase)
                        If sBatch.Trim.Length > 0 AndAlso Not ExecSQL(sBatch) Then
                            _excError = New Exception(IO.Path.GetFileName(sFile) & ": " & _excError.Message, _excError)
                            Dim excFailed = _excError
                            RollbackTransaction()
                            _excError = excFailed
                            Return False
                        End If
                    Next
                Next
            Catch ex As Exception
                _excError = ex
                RollbackTransaction()
                Return False
            End Try
            Return CommitTransaction()
        End Function

#End Region

#Region "Values and results"

        ''' <summary>A date as a quoted SQL literal 'yyyy-MM-dd HH:mm:ss' (the time kept); NULL for no date.</summary>
        Public Function Date2SQL(ByVal dDate As Date) As String Implements iDatabaseInterface.Date2SQL
            If dDate = Date.MinValue Then Return "NULL"
            Return "'" & dDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A value as a quoted SQL text literal, quotes doubled; NULL for DBNull.</summary>
        Public Function Str2SQL(ByVal oValue As Object) As String Implements iDatabaseInterface.Str2SQL
            If oValue IsNot Nothing AndAlso IsDBNull(oValue) Then Return "NULL"
            If TypeOf oValue Is Date Then Return Date2SQL(CDate(oValue))
            Return "'" & Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture).Replace("'", "''") & "'"
        End Function

        ''' <summary>True for a data set without rows, False for one with rows, Error when there is none (the query failed).</summary>
        Public Function DatasetIsEmpty(ByVal dsData As DataSet) As TrueFalseErrorType Implements iDatabaseInterface.DatasetIsEmpty
            If dsData Is Nothing Then Return TrueFalseErrorType.Error
            If dsData.Tables.Count = 0 OrElse dsData.Tables(0).Rows.Count = 0 Then Return TrueFalseErrorType.True
            Return TrueFalseErrorType.False
        End Function

        Public Function GetErrorException() As Exception Implements iDatabaseInterface.GetErrorException
            Return _excError
        End Function

        Public Sub ClearErrorException() Implements iDatabaseInterface.ClearErrorException
            _excError = Nothing
        End Sub

#End Region

    End Class
End Namespace
