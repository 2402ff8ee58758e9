Namespace DBStructure
    ''' <summary>
    ''' Looks a master record up by ID, code or description for a search text box (its DetailsObject).
    ''' A lookup by ID ignores Active; by code or description only active rows match, and only a
    ''' single match counts. sSearch1/sSearch2 narrow the rows by the columns the class names
    ''' ("" or -1 = any).
    ''' </summary>
    Public MustInherit Class clsMasterDetails
        Implements AdvancedTextBox.iGetDetails

        ''' <summary>
        ''' Holds the FROM text as given, which may be a join (the subcontractor and principal
        ''' classes pass one), so the column names below may need a table prefix such as
        ''' "Debtor.Code".
        ''' </summary>
        Private ReadOnly _sFrom As String
        ''' <summary>
        ''' Each column name here is placed directly into the SQL text that GetDetails builds, and
        ''' GetDetails renames the ID, code and description columns so that every derived class
        ''' returns the same three names.
        ''' </summary>
        Private ReadOnly _sIDColumn As String
        Private ReadOnly _sCodeColumn As String
        Private ReadOnly _sDescColumn As String
        Private ReadOnly _sActiveColumn As String
        ''' <summary>
        ''' An empty search column turns its filter off, whatever sSearch1 or sSearch2 holds when
        ''' the lookup runs.
        ''' </summary>
        Private ReadOnly _sSearch1Column As String
        Private ReadOnly _sSearch2Column As String

        ''' <summary>
        ''' Derived classes pass their table and column names here; clsProduct, for example, names
        ''' PrincipalID as the first search column, so a product lookup with sSearch1 "5" adds
        ''' "PrincipalID = 5".
        ''' </summary>
        Protected Sub New(ByVal sFrom As String, ByVal sIDColumn As String, ByVal sCodeColumn As String, ByVal sDescColumn As String, ByVal sActiveColumn As String, Optional ByVal sSearch1Column As String = "", Optional ByVal sSearch2Column As String = "")
            _sFrom = sFrom
            _sIDColumn = sIDColumn
            _sCodeColumn = sCodeColumn
            _sDescColumn = sDescColumn
            _sActiveColumn = sActiveColumn
            _sSearch1Column = sSearch1Column
            _sSearch2Column = sSearch2Column
        End Sub

        ''' <summary>A further condition every lookup keeps ("" = none).</summary>
        Protected Overridable ReadOnly Property FixedCondition As String
            Get
                ' The base class adds no condition; clsCreditorInvoice overrides this to keep
                ' invoices apart from credit claims.
                Return ""
            End Get
        End Property

        ''' <summary>
        ''' Builds one SELECT, runs it, and on exactly one row overwrites the three ByRef values and
        ''' returns True; on no rows, several rows or an error it returns False and leaves lID,
        ''' sCode and sDescription as they came in.
        ''' </summary>
        Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
            Try
                Dim dbcConnector As DBConnector.iDatabaseInterface = chlHandler.DatabaseObject
                Dim strSQL As New System.Text.StringBuilder
                ' The aliases let the reading of the row below work alike for every class, so the
                ' debtor's DebtorNo column, for example, comes back as Code.
                strSQL.Append("SELECT " & _sIDColumn & " AS ID, " & _sCodeColumn & " AS Code, " & _sDescColumn & " AS Description FROM " & _sFrom & " WHERE ")
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.ID
                        ' The ID search puts the number into the text and has no Active test, so a
                        ' record that is now inactive can still be shown when a form loads it by
                        ' ID.
                        strSQL.Append(_sIDColumn & " = " & lID)
                    Case AdvancedTextBox.eSearchField.Code
                        ' Code and description searches bind the typed text to @p0 and match only
                        ' active rows.
                        strSQL.Append(_sCodeColumn & " = @p0 AND " & _sActiveColumn & " = 1")
                    ' Any search field other than ID or Code searches the description column.
                    Case Else
                        strSQL.Append(_sDescColumn & " = @p0 AND " & _sActiveColumn & " = 1")
                End Select
                ' The override is read on every call and is joined with AND after the search
                ' clause.
                If FixedCondition <> "" Then strSQL.Append(" AND " & FixedCondition)
                ' A filter is added only when the class names the column and IsSearchValue accepts
                ' the text, so "" or "-1" leaves the rows unfiltered, while "0" filters to column
                ' = 0.
                If _sSearch1Column <> "" AndAlso IsSearchValue(sSearch1) Then strSQL.Append(" AND " & _sSearch1Column & " = " & clsParamVar.SqlNumber(sSearch1))
                If _sSearch2Column <> "" AndAlso IsSearchValue(sSearch2) Then strSQL.Append(" AND " & _sSearch2Column & " = " & clsParamVar.SqlNumber(sSearch2))

                ' The value bound to @p0 is sCode for a code search and sDescription for every
                ' other search.
                Dim dstData As DataSet = dbcConnector.GetDataSet(strSQL.ToString, If(eSearch = AdvancedTextBox.eSearchField.Code, sCode, sDescription))
                ' The first branch reports the connector's error and the second reads the rows; an
                ' empty result matches no branch and ends in False with nothing reported.
                Select Case dbcConnector.DatasetIsEmpty(dstData)
                    Case DBConnector.TrueFalseErrorType.Error
                        chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, dbcConnector.GetErrorException)
                    Case DBConnector.TrueFalseErrorType.False
                        ' Two active rows with the same code or description give False, so a
                        ' duplicate is never resolved to one of them.
                        If dstData.Tables(0).Rows.Count = 1 Then
                            With dstData.Tables(0).Rows(0)
                                lID = CLng(.Item("ID"))
                                sCode = .Item("Code").ToString
                                sDescription = .Item("Description").ToString
                            End With
                            Return True
                        End If
                End Select
            Catch ex As Exception
                ' Any exception, including a failed CLng on the ID, is reported and the lookup
                ' returns False.
                chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Nothing, blank text and any text whose Val is -1 mean "no filter"; for example "-1"
        ''' gives False and "12" gives True.
        ''' </summary>
        Private Shared Function IsSearchValue(ByVal sValue As String) As Boolean
            Return sValue IsNot Nothing AndAlso sValue.Trim <> "" AndAlso Val(sValue) <> -1
        End Function

        ''' <summary>The first row of a query, or Nothing (an error goes to the handler).</summary>
        Friend Shared Function GetFirstRow(ByVal sSQL As String, ByVal typConnection As clsConnectionVars, ByVal sCaller As String, Optional ByVal bShowError As Boolean = False, Optional ByVal oValues As Object() = Nothing) As DataRow
            ' When a query has no parameters, an empty array is passed, so GetDataSet always
            ' receives an array.
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, If(oValues, New Object() {}))
            ' Rows give the first row; an empty result is reported only when bShowError is set,
            ' with the SQL in the message; a connector error is always reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is used, so callers that need one row among several
                    ' choose it with ORDER BY; the loaders sort DebtorID, CustomerID and the like
                    ' descending so a specific row comes before the general row with 0.
                    Return dstData.Tables(0).Rows(0)
                Case DBConnector.TrueFalseErrorType.True
                    If bShowError Then typConnection.chlHandler.Err_Handler(sCaller, New ApplicationException("No record found: " & sSQL))
                Case Else
                    typConnection.chlHandler.Err_Handler(sCaller, typConnection.dbcConnector.GetErrorException)
            End Select
            ' Reached on an empty result or an error, so callers must test for Nothing.
            Return Nothing
        End Function

        ''' <summary>A new T filled from the first row of a query (left empty, ID 0, when there is none).</summary>
        Friend Shared Function Load(Of T As New)(ByVal sSQL As String, ByVal typConnection As clsConnectionVars, ByVal sCaller As String, Optional ByVal bShowError As Boolean = False, Optional ByVal oValues As Object() = Nothing) As T
            ' The object is created before the query runs, so a caller receives an instance even
            ' when GetFirstRow returns Nothing.
            Dim objReturn As New T
            clsDocumentFunctions.PopulateFromRow(objReturn, GetFirstRow(sSQL, typConnection, sCaller, bShowError, oValues))
            Return objReturn
        End Function
    End Class

    ''' <summary>Inventory products (table Product).</summary>
    Public Class clsProduct
        Inherits clsMasterDetails

        Public Sub New()
            ' Product lookups show LongDescription as the description, and the first search column
            ' narrows them to one principal's products.
            MyBase.New("Product", "ID", "Code", "LongDescription", "Active", "PrincipalID")
        End Sub

        ''' <summary>The product with this ID (only an active one when bActiveOnly); an empty one (ID 0) when there is none (no product asked for is no error).</summary>
        Public Shared Function GetProduct(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, Optional ByVal bActiveOnly As Boolean = False, Optional ByVal bShowError As Boolean = False) As cls_Product
            Try
                ' With lProductID 0, bShowError becomes False, so GetProduct(conn, 0, , True)
                ' returns the empty product without a report.
                Return Load(Of cls_Product)("SELECT * FROM Product WHERE ID = " & lProductID & If(bActiveOnly, " AND Active = 1", ""), typConnection, "GetProduct", bShowError AndAlso lProductID <> 0)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            ' Reached only when Load throws; the caller then gets Nothing rather than an empty
            ' product.
            Return Nothing
        End Function

        ''' <summary>
        ''' Like GetProductSOH_UOMID, this returns 0 when the product is missing, the column is NULL
        ''' or the query fails.
        ''' </summary>
        Public Shared Function GetProductSales_UOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
            Return GetProductColumn(lProductID, "Sales_UOMID", typConnection)
        End Function

        Public Shared Function GetProductSOH_UOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
            Return GetProductColumn(lProductID, "SOH_UOMID", typConnection)
        End Function

        ''' <summary>
        ''' sColumn is inserted as the column name, so only a real Product column may be passed.
        ''' </summary>
        Private Shared Function GetProductColumn(ByVal lProductID As Long, ByVal sColumn As String, ByVal typConnection As clsConnectionVars) As Long
            Try
                ' Both unit helpers report under the caller name "GetProduct".
                Dim dtrRow As DataRow = GetFirstRow("SELECT " & sColumn & " FROM Product WHERE ID = " & lProductID, typConnection, "GetProduct")
                If dtrRow IsNot Nothing AndAlso Not IsDBNull(dtrRow(0)) Then Return CLng(dtrRow(0))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function
    End Class

    ''' <summary>Customers (table Debtor).</summary>
    Public Class clsDebtor
        Inherits clsMasterDetails

        Public Sub New()
            ' Debtor lookups match the code against DebtorNo and the description against
            ' DebtorName.
            MyBase.New("Debtor", "ID", "DebtorNo", "DebtorName", "Active")
        End Sub

        Public Shared Function GetDebtor(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bActiveOnly As Boolean = False, Optional ByVal bShowError As Boolean = False) As cls_Debtor
            Try
                ' Unlike GetProduct, bShowError is passed through unchanged, so asking for debtor
                ' 0 with bShowError set reports that no record was found.
                Return Load(Of cls_Debtor)("SELECT * FROM Debtor WHERE ID = " & lDebtorID & If(bActiveOnly, " AND Active = 1", ""), typConnection, "GetDebtor", bShowError)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            ' Reached only after an exception, so the caller gets Nothing instead of an empty
            ' debtor.
            Return Nothing
        End Function
    End Class

    ''' <summary>Suppliers and carriers (table Creditor).</summary>
    Public Class clsCreditor
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("Creditor", "ID", "Code", "Name", "Active")
        End Sub
    End Class

    ''' <summary>Supplier invoices, or supplier credit claims (table CreditorInvoice, IsCreditClaim 0/1).</summary>
    Public Class clsCreditorInvoice
        Inherits clsMasterDetails

        ''' <summary>
        ''' Set once in the constructor and read by FixedCondition on every lookup, so one instance
        ''' serves either invoices or credit claims, never both.
        ''' </summary>
        Private ReadOnly _bInvoices As Boolean

        ''' <param name="bInvoices">True: the invoices; False: the credit claims.</param>
        Public Sub New(ByVal bInvoices As Boolean, ByVal typConnection As clsConnectionVars)
            ' The first search column narrows the lookup to one supplier's documents.
            MyBase.New("CreditorInvoice", "ID", "InvoiceNo", "Description", "Active", "CreditorID")
            _bInvoices = bInvoices
        End Sub

        Protected Overrides ReadOnly Property FixedCondition As String
            Get
                ' With bInvoices True this gives "IsCreditClaim = 0", so a number that belongs
                ' only to a credit claim is not found by an invoice lookup.
                Return "IsCreditClaim = " & If(_bInvoices, 0, 1)
            End Get
        End Property
    End Class

    ''' <summary>Delivery runs (table DeliveryRun).</summary>
    Public Class clsDeliveryRun
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("DeliveryRun", "ID", "Code", "Description", "Active")
        End Sub
    End Class

    ''' <summary>Product styles (table ProductStyle).</summary>
    Public Class clsProductStyle
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("ProductStyle", "ID", "Code", "Description", "Active")
        End Sub

        ''' <summary>The sales unit of measure of a product style (0 when it has none).</summary>
        Public Shared Function GetProductStyleSalesUOM(ByVal lProductStyleID As Long, ByVal typConnection As clsConnectionVars) As Long
            Try
                ' Returns 0 when the style is missing, its Sales_UOMID is NULL or the query fails.
                Dim dtrRow As DataRow = GetFirstRow("SELECT Sales_UOMID FROM ProductStyle WHERE ID = " & lProductStyleID, typConnection, "GetProductStyleSalesUOM")
                If dtrRow IsNot Nothing AndAlso Not IsDBNull(dtrRow(0)) Then Return CLng(dtrRow(0))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function
    End Class

    ''' <summary>Vehicle types (table TMS_VehicleType).</summary>
    Public Class clsVehicleType
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("TMS_VehicleType", "ID", "Code", "Description", "Active")
        End Sub
    End Class

    ''' <summary>Delivery routes (table RouteHeader).</summary>
    Public Class clsRouteHeader
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("RouteHeader", "ID", "Code", "Description", "Active")
        End Sub

        Public Shared Function GetRouteHeader(ByVal lRouteHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_RouteHeader
            Try
                ' As with the other getters here, Nothing comes back only when Load throws; a
                ' missing route gives an empty record.
                Return Load(Of cls_RouteHeader)("SELECT * FROM RouteHeader WHERE ID = " & lRouteHeaderID, typConnection, "GetRouteHeader")
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return Nothing
        End Function
    End Class

    ''' <summary>Senders and receivers of freight (table SenderReceiver).</summary>
    Public Class clsSenderReceiver
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("SenderReceiver", "ID", "Code", "Name", "Active")
        End Sub

        Public Shared Function GetSenderReceiver(ByVal lSenderReceiverID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiver
            Try
                Return Load(Of cls_SenderReceiver)("SELECT * FROM SenderReceiver WHERE ID = " & lSenderReceiverID, typConnection, "GetSenderReceiver")
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return Nothing
        End Function
    End Class

    ''' <summary>Transport depots (table TMS_Depot).</summary>
    Public Class clsTMS_Depot
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("TMS_Depot", "ID", "Code", "Name", "Active")
        End Sub

        ''' <summary>The depot with this ID (only an active one when bActiveOnly); an empty one (ID 0) when there is none.</summary>
        Public Shared Function GetTMS_Depot(ByVal lDepotID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bActiveOnly As Boolean = False) As cls_TMS_Depot
            Try
                Return Load(Of cls_TMS_Depot)("SELECT * FROM TMS_Depot WHERE ID = " & lDepotID & If(bActiveOnly, " AND Active = 1", ""), typConnection, "GetTMS_Depot")
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return Nothing
        End Function
    End Class

    ''' <summary>Drivers (table TMS_Driver).</summary>
    Public Class clsDriver
        Inherits clsMasterDetails

        Public Sub New()
            ' Drivers are matched by EmployeeNo as their code.
            MyBase.New("TMS_Driver", "ID", "EmployeeNo", "Name", "Active")
        End Sub

        Public Shared Function GetTMS_Driver(ByVal lDriverID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_Driver
            Try
                Return Load(Of cls_TMS_Driver)("SELECT * FROM TMS_Driver WHERE ID = " & lDriverID, typConnection, "GetTMS_Driver")
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return Nothing
        End Function
    End Class

    ''' <summary>Warehouses (table WMS_Warehouse).</summary>
    Public Class clsWarehouse
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("WMS_Warehouse", "ID", "Code", "Description", "Active")
        End Sub

        Public Shared Function GetWarehouse(ByVal typConnection As clsConnectionVars, ByVal lWarehouseID As Long, Optional ByVal bActiveOnly As Boolean = False, Optional ByVal bShowError As Boolean = False) As cls_WMS_Warehouse
            Try
                Return Load(Of cls_WMS_Warehouse)("SELECT * FROM WMS_Warehouse WHERE ID = " & lWarehouseID & If(bActiveOnly, " AND Active = 1", ""), typConnection, "GetWarehouse", bShowError)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return Nothing
        End Function
    End Class

    ''' <summary>Warehouse principals: customers whose stock is kept (table WMS_Principal, code and name from Debtor).</summary>
    Public Class clsPrincipal
        Inherits clsMasterDetails

        Public Sub New()
            ' The ID is the principal's own ID, while code, name and Active come from the joined
            ' debtor, so a principal whose debtor is inactive cannot be found by code or name.
            MyBase.New("WMS_Principal INNER JOIN Debtor ON Debtor.ID = WMS_Principal.CustomerID", "WMS_Principal.ID", "Debtor.DebtorNo", "Debtor.DebtorName", "Debtor.Active")
        End Sub

        ''' <summary>The principal of a customer (0 when the customer is none).</summary>
        Public Shared Function GetPrincipalID(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As Long
            ' Returns 0 when no principal row has this customer.
            Return GetID("SELECT ID FROM WMS_Principal WHERE CustomerID = " & lDebtorID, typConnection)
        End Function

        ''' <summary>The customer of a principal (0 when there is no such principal).</summary>
        Public Shared Function GetDebtorID(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Long
            Return GetID("SELECT CustomerID FROM WMS_Principal WHERE ID = " & lPrincipalID, typConnection)
        End Function

        ''' <summary>
        ''' Shared by both ID lookups; it reports under "clsPrincipal" and returns 0 when there is
        ''' no row, the value is NULL or the query fails.
        ''' </summary>
        Private Shared Function GetID(ByVal sSQL As String, ByVal typConnection As clsConnectionVars) As Long
            Try
                Dim dtrRow As DataRow = GetFirstRow(sSQL, typConnection, "clsPrincipal")
                If dtrRow IsNot Nothing AndAlso Not IsDBNull(dtrRow(0)) Then Return CLng(dtrRow(0))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function
    End Class
End Namespace
