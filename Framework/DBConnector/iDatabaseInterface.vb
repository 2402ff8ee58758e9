Namespace DBConnector
    ''' <summary>
    ''' The database connection that every class of the module reads and writes through.
    ''' </summary>
    Public Interface iDatabaseInterface
        ''' <summary>
        ''' Returns the rows of sSQL as a DataSet with no parameter values bound to the statement.
        ''' </summary>
        Function GetDataSet(ByVal sSQL As String) As DataSet
        ''' <summary>
        ''' ParamArray lets a caller pass any number of parameter values, including none.
        ''' </summary>
        Function GetDataSet(ByVal sSQL As String, ByVal ParamArray oParameters() As Object) As DataSet
        Function GetDataView(ByVal sSQL As String) As DataView
        Function GetDataTable(ByVal sSQL As String) As DataTable
        Function ExecSQL(ByVal sSQL As String) As Boolean
        Function ExecTransaction(ByVal sSQL As String) As Boolean
        Function BeginTransaction() As Boolean
        ''' <summary>
        ''' Belongs with BeginTransaction and RollbackTransaction, which start the transaction and
        ''' end it without keeping the work.
        ''' </summary>
        Function CommitTransaction() As Boolean
        Function RollbackTransaction() As Boolean
        Function Date2SQL(ByVal dDate As Date) As String
        Function Str2SQL(ByVal oValue As Object) As String
        Function DatasetIsEmpty(ByVal dsData As DataSet) As TrueFalseErrorType
        Function GetErrorException() As Exception
        Sub ClearErrorException()
        ''' <summary>
        ''' SaveConsignmentCost reads this straight after a successful insert, before it runs any
        ''' other statement, and stores it as the new record's ID.
        ''' </summary>
        ReadOnly Property Identity As Long
    End Interface
End Namespace
