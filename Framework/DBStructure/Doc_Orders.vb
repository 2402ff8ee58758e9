Imports DBConnector

Namespace DBStructure

#Region " Sales order "
    ''' <summary>A sales order (SalesOrder) with its lines and extra charges, as transport costing takes it.</summary>
    Public Class cls_SalesOrder
        Public ID As Long
        Public OrderNo As String = ""
        Public BackOrderNo As String = ""
        Public OrderDate As Date
        Public DeliveryDate As Date
        Public DeliveryTimeFrom As Date
        Public DeliveryTimeTo As Date
        Public DateEntered As Date
        Public CustomerID As Long
        Public CustomerReference As String = ""
        Public DestinationID As Long
        Public DestinationAreaID As Long
        Public DestinationAddressID As Long
        ''' <summary>
        ''' Starts as Nothing, unlike cls_CustomerOrder.DestinationAddress, so code reading its
        ''' members must check for Nothing first. Clone copies only the reference, so an order and
        ''' its clone share one address object.
        ''' </summary>
        Public DestinationAddress As cls_Address
        Public DestinationManAddress As YesNoType
        Public DestinationName As String = ""
        Public DestinationContactName As String = ""
        Public DestinationTelephoneNo As String = ""
        Public Instructions As String = ""
        Public IncotermID As Long
        Public TransportModeID As Long
        Public SubcontractorID As Long
        Public ChargeZoneID As Long
        Public WarehouseID As Long
        Public OperationalStatusID As Long
        Public _SubcontractorZoneID As Long
        Public _decCubicConversionUnit As Decimal
        ''' <summary>
        ''' Starts as an empty list, so GetTotalWeight and GetTotalVolume give 0 on a new order.
        ''' Clone gives the copy a new list of copied lines.
        ''' </summary>
        Public SalesOrderLines As New List(Of cls_SalesOrderLine)
        ''' <summary>
        ''' An empty array by default. Clone still checks for Nothing because this public field can
        ''' be set to Nothing, and in that case the clone keeps Nothing too.
        ''' </summary>
        Public SalesOrderExtraCharges As cls_SalesOrderExtraCharge() = New cls_SalesOrderExtraCharge() {}

        ''' <summary>
        ''' GetTotalWeight, GetTotalVolume and Clone set this to the connection they were given.
        ''' Customer uses it, or clsDocumentFunctions.DefaultConnection while it is Nothing.
        ''' </summary>
        Friend _typConnection As clsConnectionVars
        Private _typCustomer As cls_Debtor
        ''' <summary>
        ''' Holds the CustomerID that _typCustomer was loaded for, and is -1 before any load.
        ''' </summary>
        Private _lCustomerLoadedFor As Long = -1

        ''' <summary>The debtor of CustomerID, loaded when first asked for.</summary>
        Public ReadOnly Property Customer As cls_Debtor
            Get
                ' The cached debtor is reused only while it was loaded for the current CustomerID.
                ' For example, after loading for 5, setting CustomerID to 7 makes the next read
                ' query debtor 7.
                If _typCustomer Is Nothing OrElse _lCustomerLoadedFor <> CustomerID Then
                    Dim typConnection As clsConnectionVars = If(_typConnection, clsDocumentFunctions.DefaultConnection)
                    ' Cleared first so that a skipped or empty load can't leave the debtor of the
                    ' previous CustomerID in place.
                    _typCustomer = Nothing
                    ' No query runs when CustomerID is 0 or neither connection is available. A
                    ' missing debtor is replaced by an empty cls_Debtor on the next line, so
                    ' Customer never returns Nothing.
                    If CustomerID <> 0 AndAlso typConnection IsNot Nothing Then _typCustomer = clsDebtor.GetDebtor(CustomerID, typConnection, True, False)
                    If _typCustomer Is Nothing Then _typCustomer = New cls_Debtor
                    ' The loaded-for ID is recorded only when a connection existed, so an empty
                    ' debtor made for lack of a connection is looked up again on the next read.
                    ' With a connection and CustomerID 0, the empty debtor stays cached.
                    If typConnection IsNot Nothing Then _lCustomerLoadedFor = CustomerID
                End If
                Return _typCustomer
            End Get
        End Property

        ''' <summary>Total weight of the lines: quantity times the weight of each line's unit (ProdAltUOM).</summary>
        Public Function GetTotalWeight(ByVal typConnection As clsConnectionVars) As Decimal
            ' Remembering the connection lets a later read of Customer use the same database as
            ' this total.
            _typConnection = typConnection
            ' Each line queries ProdAltUOM once for its unit's weight, and a line whose
            ' ProductUOMID is 0 or has no stored weight adds 0. Example: Qty 3 at 1.5 plus Qty 2
            ' with no unit gives 4.5.
            Return SalesOrderLines.Sum(Function(l) l.Qty * clsOrderFunctions.GetUOMMeasure(l.ProductUOMID, "Weight", typConnection))
        End Function

        ''' <summary>Total volume of the lines: quantity times the volume of each line's unit (ProdAltUOM).</summary>
        Public Function GetTotalVolume(ByVal typConnection As clsConnectionVars) As Decimal
            _typConnection = typConnection
            ' Works like GetTotalWeight but reads the Volume column; an empty line list gives 0.
            Return SalesOrderLines.Sum(Function(l) l.Qty * clsOrderFunctions.GetUOMMeasure(l.ProductUOMID, "Volume", typConnection))
        End Function

        ''' <summary>The active zone of the order's subcontractor holding the destination address.</summary>
        Public Function GetSubcontractorZone(ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
            ' Matches on DestinationAddressID alone; the DestinationAddress object is not
            ' consulted.
            Return clsOrderFunctions.GetSubcontractorZoneByAddress(SubcontractorID, DestinationAddressID, typConnection)
        End Function

        ''' <summary>A copy with copies of the lines and extra charges.</summary>
        Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_SalesOrder
            ' MemberwiseClone is shallow, so DestinationAddress and the cached Customer debtor
            ' with its loaded-for ID are shared with the original. Lines and charges are replaced
            ' below, so edits to the clone's lines and charges don't reach the original.
            Dim typClone As cls_SalesOrder = DirectCast(MemberwiseClone(), cls_SalesOrder)
            ' The clone reads Customer through this connection once its copied cache no longer
            ' matches CustomerID.
            typClone._typConnection = typConnection
            ' Each copied line is pointed at the clone rather than at this order.
            typClone.SalesOrderLines = SalesOrderLines.Select(Function(l) l.Clone(typClone)).ToList
            ' The charge's Clone returns Object, hence the DirectCast. ToArray gives the clone its
            ' own array of the same length.
            If SalesOrderExtraCharges IsNot Nothing Then typClone.SalesOrderExtraCharges = SalesOrderExtraCharges.Select(Function(c) DirectCast(c.Clone, cls_SalesOrderExtraCharge)).ToArray
            Return typClone
        End Function
    End Class

    ''' <summary>
    ''' Each line's back-reference to its order lives in _SalesOrder, and cls_SalesOrder.Clone
    ''' re-points it on every copied line.
    ''' </summary>
    Public Class cls_SalesOrderLine
        Public ID As Long
        Public SalesOrderID As Long
        Public ProductID As Long
        Public ProductUOMID As Long
        Public PackageTypeID As Long
        Public WarehouseID As Long
        ''' <summary>
        ''' Multiplied by the ProdAltUOM measure of ProductUOMID in the order's weight and volume
        ''' totals.
        ''' </summary>
        Public Qty As Decimal
        Public UnitPrice As Decimal
        Public UnitCost As Decimal
        Public DeliveryUnitCost As Decimal
        Public RebateUnitCost As Decimal
        Public _ParamUOMID As Long
        Public _SalesOrder As cls_SalesOrder

        ''' <summary>
        ''' MemberwiseClone copies every field, then the back-reference is replaced with
        ''' typSalesOrder. That lets the copy belong to an order other than the one it came from.
        ''' </summary>
        Public Function Clone(ByVal typSalesOrder As cls_SalesOrder) As cls_SalesOrderLine
            Dim typClone As cls_SalesOrderLine = DirectCast(MemberwiseClone(), cls_SalesOrderLine)
            typClone._SalesOrder = typSalesOrder
            Return typClone
        End Function
    End Class

    Public Class cls_SalesOrderExtraCharge
        Public ID As Long
        Public SalesOrderID As Long
        Public ChargeID As Long
        Public ChargeTaxID As Long
        Public ChargeTotal As Decimal
        Public OnCostTotal As Decimal
        Public DiscAmount As Decimal
        Public DiscPercent As Decimal
        Public Tax As Decimal
        Public ManualOverride As YesNoType
        Public _IsCost As YesNoType
        Public _IsFreight As YesNoType
        Public _ChargeCode As String = ""
        Public _ChargeDesc As String = ""

        ''' <summary>
        ''' Returns Object, so callers must cast. The copy is shallow, but assigning a field on it
        ''' never changes the original.
        ''' </summary>
        Public Function Clone() As Object
            Return MemberwiseClone()
        End Function
    End Class
#End Region

#Region " Customer order (warehouse outwards) "
    Public Class cls_CustomerOrder
        Public ID As Long
        Public OrderDate As Date
        Public DeliveryDate As Date
        Public DateEntered As Date
        Public CustomerID As Long
        Public PrincipalID As Long
        Public WarehouseID As Long
        Public _ParentWarehouseID As Long
        Public ChargeTypeID As Long
        Public ChargeZoneID As Long
        Public OperationalStatusID As Long
        Public DestinationID As Long
        Public DestinationAddressID As Long
        ''' <summary>
        ''' Starts as a new cls_Address, so reading this field gives Nothing only after it is
        ''' reassigned.
        ''' </summary>
        Public DestinationAddress As New cls_Address
        Public SubcontractorID As Long
        Public SubcontractorChargeAccountID As Long
        Public SubcontractorCalcAccountID As Long
        Public SubTotal As Decimal
        Public TotalExtraCharges As Decimal
        Public Tax As Decimal
        Public TotalAmount As Decimal
        Public _Subcontractor As cls_TMS_Subcontractor
        Public _SubcontractorZoneID As Long
        Public _Receiver As cls_SenderReceiver
        Public CustomerOrderLines As New List(Of cls_CustomerOrderLine)
        Public CustomerOrderExtraCharges As cls_CustomerOrderExtraCharges() = New cls_CustomerOrderExtraCharges() {}
        ''' <summary>
        ''' Nothing until clsCustomerOrder.GetOrderShipmentDetails fills it; unlike the line and
        ''' charge collections, it has no default.
        ''' </summary>
        Public CustomerOrderShipmentDetails As List(Of cls_CustomerOrderShipmentDetail)

        ''' <summary>
        ''' StatusQuantity, and through it every total, sets this. Customer and Principal fall back
        ''' to clsDocumentFunctions.DefaultConnection while it is Nothing.
        ''' </summary>
        Friend _typConnection As clsConnectionVars
        Private _typCustomer As cls_Debtor
        Private _lCustomerLoadedFor As Long = -1
        Private _typPrincipal As cls_Principal

        Public ReadOnly Property Customer As cls_Debtor
            Get
                ' Caches like cls_SalesOrder.Customer: it reloads when CustomerID differs from the
                ' ID last loaded with a connection, and gives an empty cls_Debtor for CustomerID 0
                ' or no connection.
                If _typCustomer Is Nothing OrElse _lCustomerLoadedFor <> CustomerID Then
                    Dim typConnection As clsConnectionVars = If(_typConnection, clsDocumentFunctions.DefaultConnection)
                    _typCustomer = Nothing
                    If CustomerID <> 0 AndAlso typConnection IsNot Nothing Then _typCustomer = clsDebtor.GetDebtor(CustomerID, typConnection, True, False)
                    If _typCustomer Is Nothing Then _typCustomer = New cls_Debtor
                    If typConnection IsNot Nothing Then _lCustomerLoadedFor = CustomerID
                End If
                Return _typCustomer
            End Get
        End Property

        ''' <summary>The warehouse principal of PrincipalID (WMS_Principal), loaded when first asked for.</summary>
        Public ReadOnly Property Principal As cls_Principal
            Get
                ' The cache is checked against the loaded principal's own ID rather than a
                ' separate loaded-for field. If GetPrincipal returns an object whose ID doesn't
                ' equal PrincipalID, every later read calls it again.
                If _typPrincipal Is Nothing OrElse _typPrincipal.ID <> PrincipalID Then
                    _typPrincipal = clsOrderFunctions.GetPrincipal(PrincipalID, If(_typConnection, clsDocumentFunctions.DefaultConnection))
                End If
                Return _typPrincipal
            End Get
        End Property

        ''' <summary>
        ''' The quantity column that is charged: "QtyShipped" when the order's status (Param row
        ''' OperationalStatusID) is flagged as shipped (FlagField1), else "QtyOrdered". An order without a
        ''' status counts as shipped once any line has shipped.
        ''' </summary>
        Public Function StatusQuantity(ByVal typConnection As clsConnectionVars) As String
            ' Stored so that later Customer and Principal reads use this connection.
            _typConnection = typConnection
            Dim bShipped As Boolean
            ' A status of 0 means none is set, so the lines decide. Shipped quantities 0 and 4
            ' give "QtyShipped", while all zero or no lines give "QtyOrdered"; any non-zero value
            ' counts, negatives included.
            If OperationalStatusID = 0 Then
                bShipped = CustomerOrderLines IsNot Nothing AndAlso CustomerOrderLines.Any(Function(l) l.QtyShipped <> 0)
            Else
                ' A status row that is missing, NULL or unflagged makes the order count as not
                ' shipped.
                bShipped = clsOrderFunctions.IsStatusFlagged(OperationalStatusID, typConnection)
            End If
            Return If(bShipped, "QtyShipped", "QtyOrdered")
        End Function

        ''' <summary>The charged quantity of each line times its unit's measure (sColumn of ProdAltUOM; "" = 1).</summary>
        Private Function GetTotal(ByVal sColumn As String, ByVal typConnection As clsConnectionVars) As Decimal
            ' The choice is made once per total rather than per line, by comparing
            ' StatusQuantity's text, so both functions must use the same column names.
            Dim bShipped As Boolean = (StatusQuantity(typConnection) = "QtyShipped")
            ' With sColumn "" each unit counts as 1 and no ProdAltUOM query runs. Example: not
            ' shipped, QtyOrdered 10 and 5, weights 2 and 0.5 per unit: items 15, weight 22.5.
            Return CustomerOrderLines.Sum(Function(l) If(bShipped, l.QtyShipped, l.QtyOrdered) * If(sColumn = "", 1D, clsOrderFunctions.GetUOMMeasure(l.ProductUOMID, sColumn, typConnection)))
        End Function

        Public Function GetTotalItems(ByVal typConnection As clsConnectionVars) As Decimal
            Return GetTotal("", typConnection)
        End Function

        Public Function GetTotalWeight(ByVal typConnection As clsConnectionVars) As Decimal
            Return GetTotal("Weight", typConnection)
        End Function

        ''' <summary>
        ''' Cubic totals come from the ProdAltUOM Volume column.
        ''' </summary>
        Public Function GetTotalCubic(ByVal typConnection As clsConnectionVars) As Decimal
            Return GetTotal("Volume", typConnection)
        End Function
    End Class

    Public Class cls_CustomerOrderLine
        Public ID As Long
        Public CustomerOrderID As Long
        Public ProductID As Long
        Public ProductUOMID As Long
        Public QtyOrdered As Decimal
        ''' <summary>
        ''' GetTotal charges this instead of QtyOrdered once StatusQuantity returns "QtyShipped". It
        ''' also decides that for an order with no status.
        ''' </summary>
        Public QtyShipped As Decimal
        Public SOHQuantity As Decimal
        Public ChargingMethodID As Long
        Public ChargingUOMID As Long
        Public ChargeQuantity As Decimal
        Public ChargeRate As Decimal
        Public UnitCost As Decimal
        Public Tax As Decimal
        Public LineTotal As Decimal
        Public ManualOverride As YesNoType
        Public _ProductGroupID As Long
        Public _ChargeUOMType As eUOMType
        Public _IsKitProduct As Boolean
        Public _IsKitPick As Boolean
        Public _IsDeleted As Boolean
        Public BatchDetailLines As New List(Of cls_CustomerOrderBatchDetail)
    End Class

    Public Class cls_CustomerOrderBatchDetail
        Public ID As Long
        Public CustomerOrderLineID As Long
        Public ProductID As Long
        Public ChargingUOMID As Long
        Public ProductUOMID As Long
        Public Qty As Decimal
    End Class

    Public Class cls_CustomerOrderExtraCharges
        Public ID As Long
        Public CustomerOrderID As Long
        Public ChargeID As Long
        Public ChargeUOMID As Long
        Public ProductGroupID As Long
        Public Description As String = ""
        Public ChargeQuantity As Decimal
        Public ChargeRate As Decimal
        Public ChargeTotal As Decimal
        Public ManualOverride As YesNoType
        Public AutoPopulated As YesNoType
        Public AutoPopulatedByContext As enumWMSExtraChargePopulatedByContext
        Public AutoPopulatedLinkID As Long
        Public _ChargeCode As String = ""
        Public _ChargeDesc As String = ""
        Public _ServiceCodeTypeID As Long
        Public _PricingCodeEnumValue As Integer
        Public _ApplyFuelLevy As Boolean
    End Class

    ''' <summary>A shipped package line of a customer order, by commodity.</summary>
    Public Class cls_CustomerOrderShipmentDetail
        Public ID As Long
        Public CustomerOrderID As Long
        Public CommodityID As Long
        Public Qty As Decimal
        Public PackageWeight As Decimal
        Public TotalWeight As Decimal
        ''' <summary>
        ''' GetOrderShipmentDetails fills this from its S.CommodityID alias, so it holds the same
        ''' value as CommodityID.
        ''' </summary>
        Public _CommodityID As Long
        ''' <summary>
        ''' The Code of the Param row for CommodityID, read through the LEFT JOIN.
        ''' </summary>
        Public _CommodityCode As String = ""
    End Class

    ''' <summary>Reads the details of customer orders.</summary>
    Public Class clsCustomerOrder
        ''' <summary>Loads the shipment details (CustomerOrderShipmentDetail) of the order, with each commodity's code.</summary>
        Public Shared Function GetOrderShipmentDetails(ByVal typCustomerOrder As cls_CustomerOrder, ByVal typConnection As clsConnectionVars) As List(Of cls_CustomerOrderShipmentDetail)
            ' Errors are reported and turned into an empty list instead of being thrown to the
            ' caller.
            Try
                ' The LEFT JOIN keeps detail rows whose CommodityID has no Param row, giving them
                ' a NULL code. The aliases give those columns the names of the underscore fields,
                ' and ORDER BY S.ID returns rows in ID order.
                Dim sSQL As String = "SELECT S.*, S.CommodityID AS _CommodityID, P.Code AS _CommodityCode FROM [CustomerOrderShipmentDetail] S " &
                    " LEFT JOIN [Param] P ON P.ID = S.CommodityID WHERE S.CustomerOrderID = @p0 ORDER BY S.ID"
                ' The order's ID goes in as parameter @p0 rather than being built into the query
                ' text.
                Dim dstData As DataSet = clsDocumentFunctions.GetData(sSQL, typConnection, "GetOrderShipmentDetails", typCustomerOrder.ID)
                ' Replaces any list the order already held, and the same list is returned.
                typCustomerOrder.CustomerOrderShipmentDetails = clsDocumentFunctions.PopulateList(Of cls_CustomerOrderShipmentDetail)(dstData)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' After an error the order holds an empty list, so callers never get a stale list
                ' from an earlier call.
                typCustomerOrder.CustomerOrderShipmentDetails = New List(Of cls_CustomerOrderShipmentDetail)
            End Try
            Return typCustomerOrder.CustomerOrderShipmentDetails
        End Function
    End Class
#End Region

#Region " Stock order (warehouse inwards) "
    Public Class cls_StockOrder
        Public ID As Long
        Public OrderDate As Date
        Public PrincipalID As Long
        Public _DebtorID As Long
        Public WarehouseID As Long
        Public _ParentWarehouseID As Long
        Public ChargeTypeID As Long
        Public ChargeZoneID As Long
        Public FinancialStatusID As Long
        Public OperationalStatusID As Long
        Public SubTotal As Decimal
        Public TotalExtraCharges As Decimal
        Public Tax As Decimal
        Public TotalAmount As Decimal
        ''' <summary>
        ''' Both arrays start empty, so totals on a new order are 0.
        ''' </summary>
        Public StockOrderLines As cls_StockOrderLine() = New cls_StockOrderLine() {}
        Public StockOrderExtraCharges As cls_StockOrderExtraCharges() = New cls_StockOrderExtraCharges() {}

        ''' <summary>
        ''' The quantity column that is charged: "QtyReceived" when the status lStatusID (-1 = the order's
        ''' OperationalStatusID; a Param row) is flagged as received (FlagField1), else "QtyOrdered". An
        ''' order without a status counts as received once any line has been received.
        ''' </summary>
        Public Function StatusQuantity(ByVal typConnection As clsConnectionVars, Optional ByVal lStatusID As Long = -1) As String
            ' -1 means "use this order's own status"; passing another status ID asks which column
            ' that status would charge. Unlike the customer order, this class stores no
            ' connection.
            If lStatusID = -1 Then lStatusID = OperationalStatusID
            Dim bReceived As Boolean
            ' 0 means no status, so the order counts as received once any line's QtyReceived is
            ' non-zero. For example, received quantities 0 and 12 give "QtyReceived".
            If lStatusID = 0 Then
                bReceived = StockOrderLines IsNot Nothing AndAlso StockOrderLines.Any(Function(l) l.QtyReceived <> 0)
            Else
                ' A status row that is missing, NULL or unflagged gives "QtyOrdered".
                bReceived = clsOrderFunctions.IsStatusFlagged(lStatusID, typConnection)
            End If
            Return If(bReceived, "QtyReceived", "QtyOrdered")
        End Function

        Private Function GetTotal(ByVal sColumn As String, ByVal typConnection As clsConnectionVars) As Decimal
            ' Always uses the order's own OperationalStatusID, since no status ID is passed.
            Dim bReceived As Boolean = (StatusQuantity(typConnection) = "QtyReceived")
            ' Example: received, QtyReceived 4 and 6, volumes 0.25 and 0 per unit: items 10, cubic
            ' 1. Weight and cubic totals cost one ProdAltUOM query per line.
            Return StockOrderLines.Sum(Function(l) If(bReceived, l.QtyReceived, l.QtyOrdered) * If(sColumn = "", 1D, clsOrderFunctions.GetUOMMeasure(l.ProductUOMID, sColumn, typConnection)))
        End Function

        Public Function GetTotalItems(ByVal typConnection As clsConnectionVars) As Decimal
            Return GetTotal("", typConnection)
        End Function

        Public Function GetTotalWeight(ByVal typConnection As clsConnectionVars) As Decimal
            Return GetTotal("Weight", typConnection)
        End Function

        Public Function GetTotalCubic(ByVal typConnection As clsConnectionVars) As Decimal
            Return GetTotal("Volume", typConnection)
        End Function
    End Class

    Public Class cls_StockOrderLine
        Public ID As Long
        Public StockOrderID As Long
        Public ProductID As Long
        Public ProductUOMID As Long
        Public QtyOrdered As Decimal
        ''' <summary>
        ''' Charged instead of QtyOrdered once the order counts as received.
        ''' </summary>
        Public QtyReceived As Decimal
        Public ServiceID As Long
        Public ServiceUOMID As Long
        Public ServiceQuantity As Decimal
        Public ServiceRate As Decimal
        Public UnitCost As Decimal
        Public Tax As Decimal
        Public LineTotal As Decimal
        Public ManualOverride As YesNoType
        Public _ProductGroupID As Long
        Public _ServiceUOMType As eUOMType
    End Class

    Public Class cls_StockOrderExtraCharges
        Public ID As Long
        Public StockOrderID As Long
        Public ChargeID As Long
        Public ChargeUOMID As Long
        Public ProductGroupID As Long
        Public ChargeQuantity As Decimal
        Public ChargeRate As Decimal
        Public ChargeTotal As Decimal
        Public ManualOverride As YesNoType
        Public AutoPopulated As YesNoType
        Public AutoPopulatedByContext As enumWMSExtraChargePopulatedByContext
        Public AutoPopulatedLinkID As Long
        Public _ChargeCode As String = ""
        Public _ChargeDesc As String = ""
        Public _ApplyFuelLevy As Boolean
    End Class
#End Region

#Region " Warehouse service charge "
    Public Class cls_WMS_ServiceCharge
        Public ID As Long
        Public ChargeDate As Date
        Public DebtorID As Long
        Public PrincipalID As Long
        Public WarehouseID As Long
        Public _ParentWarehouseID As Long
        Public ServiceChargeLines As cls_WMS_ServiceChargeLine() = New cls_WMS_ServiceChargeLine() {}
    End Class

    Public Class cls_WMS_ServiceChargeLine
        Public ID As Long
        Public ServiceChargeID As Long
        Public ChargeTypeID As Long
        Public ChargeZoneID As Long
        Public ProductGroupID As Long
        Public UOMID As Long
        Public ChargeQuantity As Decimal
        Public ChargeRate As Decimal
        Public LineTotal As Decimal
        Public _ChargeTypeCode As String = ""
        Public _ChargeTypeDesc As String = ""
        Public _UOMCode As String = ""
        Public _ApplyFuelLevy As Boolean
    End Class
#End Region

    ''' <summary>Look-ups shared by the order documents.</summary>
    Friend Class clsOrderFunctions
        ''' <summary>A measure (Weight or Volume) of one unit of a product's unit of measure (ProdAltUOM).</summary>
        Friend Shared Function GetUOMMeasure(ByVal lProdAltUOMID As Long, ByVal sColumn As String, ByVal typConnection As clsConnectionVars) As Decimal
            ' 0 means no unit, so 0 is returned without a query.
            If lProdAltUOMID = 0 Then Return 0
            ' A column name can't be a query parameter, so sColumn goes into the text in brackets;
            ' the callers here pass only "Weight" or "Volume". The ID is parameter @p0.
            Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT [" & sColumn & "] FROM [ProdAltUOM] WHERE [ID] = @p0", typConnection, "GetUOMMeasure", lProdAltUOMID))
            ' A missing ProdAltUOM row or a NULL measure gives 0, so such lines add nothing to
            ' weight or volume totals.
            If drRow Is Nothing OrElse IsDBNull(drRow(0)) Then Return 0
            Return Convert.ToDecimal(drRow(0))
        End Function

        ''' <summary>The active zone of the subcontractor holding the postcode and suburb of the address.</summary>
        Friend Shared Function GetSubcontractorZoneByAddress(ByVal lSubcontractorID As Long, ByVal lAddressID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
            ' An address matches a postcode row only when both Postcode and Suburb are equal, and
            ' only active zones of the given subcontractor count. With no ORDER BY, the query
            ' doesn't fix which of several matching zones FirstRow gets.
            Dim sSQL As String = "SELECT SZ.* FROM [Address] A " &
                " INNER JOIN [Postcode] PC ON PC.Postcode = A.Postcode AND PC.Suburb = A.Suburb " &
                " INNER JOIN [TMS_SubcontractorZoneLine] SZL ON SZL.PostCodeID = PC.ID " &
                " INNER JOIN [TMS_SubcontractorZone] SZ ON SZ.ID = SZL.SubcontractorZoneID " &
                " WHERE A.ID = @p0 AND SZ.SubcontractorID = @p1 AND SZ.Active = 1"
            Dim typZone As New cls_TMS_SubcontractorZone
            ' Arguments follow parameter order: address as @p0, then subcontractor as @p1, the
            ' reverse of this function's own parameters.
            clsDocumentFunctions.PopulateFromRow(typZone, clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData(sSQL, typConnection, "GetSubcontractorZone", lAddressID, lSubcontractorID)))
            ' Returns the object created before the query, never Nothing.
            Return typZone
        End Function

        ''' <summary>Whether the status (a Param row) has FlagField1 set.</summary>
        Friend Shared Function IsStatusFlagged(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As Boolean
            ' Both order kinds' StatusQuantity call this; a flagged status means the shipped or
            ' received quantity is charged.
            Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT FlagField1 FROM [Param] WHERE [ID] = @p0", typConnection, "IsStatusFlagged", lStatusID))
            ' True only when the row exists, the flag isn't NULL and its value equals
            ' YesNoType.Yes; any other value, or no row, gives False.
            Return drRow IsNot Nothing AndAlso Not IsDBNull(drRow(0)) AndAlso Convert.ToInt64(drRow(0)) = YesNoType.Yes
        End Function

        Friend Shared Function GetPrincipal(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As cls_Principal
            Dim typPrincipal As New cls_Principal
            ' PrincipalID 0 or no connection gives an empty cls_Principal without a query, so
            ' Principal never returns Nothing.
            If lPrincipalID = 0 OrElse typConnection Is Nothing Then Return typPrincipal
            clsDocumentFunctions.PopulateFromRow(typPrincipal, clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT * FROM [WMS_Principal] WHERE [ID] = @p0", typConnection, "GetPrincipal", lPrincipalID)))
            Return typPrincipal
        End Function
    End Class

End Namespace
