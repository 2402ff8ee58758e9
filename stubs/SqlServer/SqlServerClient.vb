' Stands in for the SQL Server database server as its programs reach it: an ADO.NET provider
' (factory, connection, command, transaction, data adapter) whose commands carry T-SQL, run by
' TSqlSession on the SQLite file that the connection string names ("Data Source=/path/pricing.db").

Namespace SqlServer

    ''' <summary>The provider's factory, as App.config's DbProviderFactories entry names it.</summary>
    Public NotInheritable Class SqlServerFactory
        Inherits DbProviderFactory

        Public Shared ReadOnly Instance As New SqlServerFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New SqlServerConnection
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New SqlServerCommand
        End Function

        Public Overrides Function CreateParameter() As DbParameter
            Return New SqliteParameter
        End Function

        Public Overrides Function CreateDataAdapter() As DbDataAdapter
            Return New SqlServerDataAdapter
        End Function
    End Class

    Public Class SqlServerDataAdapter
        Inherits DbDataAdapter
    End Class

    Public Class SqlServerConnection
        Inherits DbConnection

        Private _sConnectionString As String = ""
        Private _sqlConnection As SqliteConnection
        Friend Session As TSqlSession

        Public Sub New()
        End Sub

        Public Sub New(ByVal sConnectionString As String)
            _sConnectionString = sConnectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _sConnectionString
            End Get
            Set(value As String)
                _sConnectionString = value
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return IO.Path.GetFileNameWithoutExtension(DataSource)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Dim csb As New DbConnectionStringBuilder With {.ConnectionString = _sConnectionString}
                Return CStr(csb("Data Source"))
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return "SQLite " & SqliteConnection.SQLiteVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return If(_sqlConnection Is Nothing, ConnectionState.Closed, _sqlConnection.State)
            End Get
        End Property

        Public Overrides Sub Open()
            _sqlConnection = New SqliteConnection("Data Source=" & DataSource)
            _sqlConnection.Open()
            Session = New TSqlSession(_sqlConnection)
        End Sub

        Public Overrides Sub Close()
            If _sqlConnection IsNot Nothing Then _sqlConnection.Close()
            _sqlConnection = Nothing
            Session = Nothing
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException("The SQL Server stand-in holds one database per connection string.")
        End Sub

        ''' <summary>
        ''' The isolationLevel argument is ignored: the SQLite transaction starts at its own default
        ''' level, whereas SqlConnection.BeginTransaction starts at the level asked for.
        ''' </summary>
        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Return New SqlServerTransaction(Me, _sqlConnection.BeginTransaction())
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New SqlServerCommand With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlServerTransaction
        Inherits DbTransaction

        Private ReadOnly _conConnection As SqlServerConnection
        Private ReadOnly _sqlTransaction As SqliteTransaction

        Friend Sub New(ByVal conConnection As SqlServerConnection, ByVal sqlTransaction As SqliteTransaction)
            _conConnection = conConnection
            _sqlTransaction = sqlTransaction
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return _conConnection
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return _sqlTransaction.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            _sqlTransaction.Commit()
        End Sub

        Public Overrides Sub Rollback()
            _sqlTransaction.Rollback()
        End Sub
    End Class

    ''' <summary>A T-SQL command; its parameters are variables of the batch (@name).</summary>
    Public Class SqlServerCommand
        Inherits DbCommand

        Private _conConnection As SqlServerConnection
        Private ReadOnly _sqlParameters As New SqliteCommand

        Public Overrides Property CommandText As String = ""
        ''' <summary>
        ''' Only stored: no command is stopped after this many seconds, unlike SqlCommand.
        ''' </summary>
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        ''' <summary>
        ''' The transaction set here is stored but never checked against the connection, whereas
        ''' SqlCommand throws when its connection has a pending transaction that the command does
        ''' not carry.
        ''' </summary>
        Protected Overrides Property DbTransaction As DbTransaction

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _conConnection
            End Get
            Set(value As DbConnection)
                _conConnection = CType(value, SqlServerConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _sqlParameters.Parameters
            End Get
        End Property

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqliteParameter
        End Function

        ''' <summary>
        ''' Does nothing, unlike SqlCommand.Cancel, which asks the server to stop a running command.
        ''' </summary>
        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        ' Runs the text; the result sets of its SELECTs in order.
        Private Function Run(ByRef iRecordsAffected As Integer) As List(Of DataTable)
            ' Only text runs here; SqlCommand also runs stored procedures through
            ' CommandType.StoredProcedure.
            If CommandType <> CommandType.Text Then Throw New NotSupportedException("The SQL Server stand-in runs command text.")
            If _conConnection Is Nothing OrElse _conConnection.Session Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Dim dicParameters As New Dictionary(Of String, Object)
            For Each prm As DbParameter In _sqlParameters.Parameters
                dicParameters(prm.ParameterName) = prm.Value
            Next
            Return _conConnection.Session.Execute(CommandText, dicParameters, iRecordsAffected)
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim iRecordsAffected As Integer
            Run(iRecordsAffected)
            Return iRecordsAffected
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Dim lstResults = Run(0)
            If lstResults.Count = 0 OrElse lstResults(0).Rows.Count = 0 Then Return Nothing
            Return lstResults(0).Rows(0)(0)
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Dim lstResults = Run(0)
            If lstResults.Count = 0 Then lstResults.Add(New DataTable)
            Return New DataTableReader(lstResults.ToArray)
        End Function
    End Class
End Namespace
