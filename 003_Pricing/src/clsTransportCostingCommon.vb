' Keeps transport costing data for sales orders and consignments: it writes one cost figure onto a
' consignment's cost record, builds a partial consignment with a single line from a sales order,
' and adds, updates or removes extra charges in a sales order's charge array. The shared fields
' cache the freight extra charge ID, the sales order defaults and the tax rates between calls, and
' nothing in the class clears them. IsFreightExtraChargeOverride depends on
' GetExtraChargeForFreightCosts, and AddChargeToSalesOrder reads its tax rates through the cached
' table. GetCubicConversionUnit runs a pricing search and stores the result on the sales order it
' was given. Each public function catches its own exceptions, reports them through the
' connection's error handler and returns its default or partial result instead of throwing.
Imports DBConnector
Imports DBStructure
Imports ManageParameters
Imports CentralHandlerLibrary


Namespace Pricing

Public Class clsTransportCostingCommon
    ''' <summary>
    ''' SALES_ORDER defaults, created on first use by AddChargeToSalesOrder and kept for the life of
    ''' the process, so later changes to TAX_DECIMALS are not picked up by this class.
    ''' </summary>
    Private Shared _typSalesOrderDef As clsDefaultValueVar
    ''' <summary>
    ''' Cached result of GetExtraChargeForFreightCosts. Zero means "not looked up yet", so if the
    ''' lookup itself yields 0 the parameters are read again on every call.
    ''' </summary>
    Private Shared _lSOExtraChargeID As Long = 0
    ''' <summary>
    ''' Tax rate percentages keyed by the tax ID taken from a charge's NumField1, filled on demand
    ''' so each tax ID hits the parameters only once.
    ''' </summary>
    Private Shared _hstTaxRates As New Hashtable

    ''' <summary>
    ''' Bundles the sales order, consignment, subcontractor and subcontractor zone together with the
    ''' carrier cost belonging to them, so they can be passed around as one object.
    ''' </summary>
    Public Class clsContractorCostDetail
        Public Index As Integer
        Public SalesOrder As cls_SalesOrder
        Public Consignment As cls_TMS_Consignment
        Public Subcontractor As cls_TMS_Subcontractor
        Public SubcontractorZone As cls_TMS_SubcontractorZone
        Public CarrierCost As Decimal
    End Class

    ''' <summary>
    ''' Writes decNewValue into the one cost column chosen by eType. Returns True when done, False
    ''' when the database save fails, and Error for an unknown eType or an exception. typNewCost is
    ''' only assigned on the True path; otherwise the caller's value is left as it was.
    ''' </summary>
    Public Shared Function SaveCostingResult(ByVal typConsignment As cls_TMS_Consignment, ByVal decNewValue As Decimal, ByVal eType As clsConsignmentCost.CostDetail, ByVal bSaveToDatabase As Boolean, ByVal typConnection As clsConnectionVars, Optional ByRef typNewCost As cls_TMS_ConsignmentCost = Nothing) As TrueFalseErrorType
        Dim eReturn As TrueFalseErrorType = TrueFalseErrorType.True
        Try
            Dim typNewConsignmentCost As cls_TMS_ConsignmentCost
            Dim bIsQuote As Boolean

            ' IsQuote decides below whether the record is keyed by QuoteID or by ConsignmentID.
            If typConsignment IsNot Nothing Then bIsQuote = typConsignment.IsQuote

            ' Costs that are not saved are kept on the consignment only, so its own record holds the earlier ones.
            typNewConsignmentCost = If(bSaveToDatabase OrElse typConsignment.ConsignmentCosts Is Nothing, clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, bIsQuote, typConnection), typConsignment.ConsignmentCosts.Clone)

            ' Each CostDetail value maps to exactly one column; any value without a case here
            ' returns Error before the record is keyed or saved.
            Select Case eType
                Case clsConsignmentCost.CostDetail.CostExtraCharge
                    typNewConsignmentCost.ExtraCost = decNewValue
                Case clsConsignmentCost.CostDetail.CostLinehaul
                    typNewConsignmentCost.LinehaulCost = decNewValue
                Case clsConsignmentCost.CostDetail.CostLocal
                    typNewConsignmentCost.LocalCost = decNewValue
                Case clsConsignmentCost.CostDetail.CostOnforward
                    typNewConsignmentCost.OnforwardCost = decNewValue
                Case clsConsignmentCost.CostDetail.CostPreforward
                    typNewConsignmentCost.PreForwardCost = decNewValue
                Case clsConsignmentCost.CostDetail.CostShipping
                    typNewConsignmentCost.ShippingCost = decNewValue
                Case clsConsignmentCost.CostDetail.CostSubcontractor
                    typNewConsignmentCost.SubContractorCost = decNewValue
                Case Else
                    eReturn = TrueFalseErrorType.Error
                    Exit Try
            End Select

            ' A cost record belongs either to a quote or to a consignment, never both, so the
            ' unused ID is forced to 0 even on a record that was loaded or cloned with one set.
            If bIsQuote Then
                typNewConsignmentCost.QuoteID = typConsignment.ID
                typNewConsignmentCost.ConsignmentID = 0
            Else
                typNewConsignmentCost.ConsignmentID = typConsignment.ID
                typNewConsignmentCost.QuoteID = 0
            End If

            ' Without a save, the change exists only in the clone handed back through typNewCost.
            If bSaveToDatabase Then
                If clsConsignmentCost.SaveConsignmentCost(typNewConsignmentCost, bIsQuote, typConnection) = False Then
                    eReturn = TrueFalseErrorType.False
                    Exit Try
                End If
            End If

            ' A clone is handed out so that the caller's later edits do not alter the object that
            ' was loaded or cloned above.
            typNewCost = typNewConsignmentCost.Clone
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            eReturn = TrueFalseErrorType.Error
        End Try
        Return eReturn
    End Function

    ''' <summary>
    ''' Returns False when the order has no usable first line, when the single-commodity parameter
    ''' is missing or when an exception occurs. Once past the default lookups, typNewConsignment has
    ''' already been replaced, so on a later failure the caller receives a partly filled consignment
    ''' without lines.
    ''' </summary>
    Public Shared Function CreateConsignmentFromSalesOrder(ByVal typSalesOrder As cls_SalesOrder, ByRef typNewConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' PURPOSE/DESCRIPTION: This routine will create a partially completed Consignment record 
            '                      from the current Sales Order record
            ' PARAMETERS: cls_SalesOrder (ByVal) - inputs the Sales Order record
            '             cls_TMS_Consignment (ByRef) - returns the partially completed Consignment record
            ' RETURNS: True if Consignment record has been succesfully created, false if not
            Dim typConsignmentLines As List(Of cls_TMS_ConsignmentLine)
            Dim typSalesOrderLines As New List(Of cls_SalesOrderLine)
            Dim typConsignmentCommodity As cls_Param
            Dim typConsignmentDef As clsDefaultValueVar
            Dim typSalesOrderDef As clsDefaultValueVar
            Dim typWarehouse As cls_WMS_Warehouse
            Dim typSenderArea As cls_PickupDeliveryArea
            Dim typReceiverArea As cls_PickupDeliveryArea
            Dim typChargeZone As cls_ChargeZone
            Dim eStatus As eConsignOperStatus
            Dim lChargeZoneID As Long
            Dim bUseWarehouseArea As Boolean

            ' The first line must exist because its warehouse becomes the sender for the whole
            ' consignment.
            If typSalesOrder.SalesOrderLines Is Nothing Then Exit Try
            If typSalesOrder.SalesOrderLines.Count = 0 Then Exit Try
            If typSalesOrder.SalesOrderLines(0) Is Nothing Then Exit Try

            typConsignmentDef = New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            typSalesOrderDef = New clsDefaultValueVar(typConnection, "SALES_ORDER")
            'first, check what type of PDA is the warehouse area
            typReceiverArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typSalesOrder.DestinationAreaID, typConnection)

            ' When DESP_WAREHOUSE_AREA equals the Yes ID, the sender area is found from the
            ' warehouse's suburb and postcode through the customer's postcode mapping. Otherwise
            ' the area flagged as the warehouse depot's own area is used.
            bUseWarehouseArea = (typSalesOrderDef.GetValue_DefaultValue("DESP_WAREHOUSE_AREA") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID))

            ' Only the first line's warehouse is read, so lines from other warehouses do not
            ' change the sender.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, typSalesOrder.SalesOrderLines(0).WarehouseID, True, False)

            typNewConsignment = New cls_TMS_Consignment
            'fnction assumes a warehouse as a sender
            clsAddress.GetAddress(typConnection, typWarehouse.AddressID, typWarehouse.Address)

            If bUseWarehouseArea Then
                typSenderArea = clsPickupDeliveryArea.GetPickupDeliveryArea(clsPostcodeToDeliveryArea.GetPostCodeToDeliveryArea_Customer(typWarehouse.Address.Suburb, typWarehouse.Address.Postcode, typSalesOrder.CustomerID, typSalesOrder.Customer.CustomGroupID, typConnection, False).PickupDeliveryAreaID, typConnection)
            Else
                typSenderArea = clsPickupDeliveryArea.GetPickupDeliveryArea("WHERE DepotID = " & typWarehouse.DepotID & " AND DepotFlag = " & YesNoType.Yes, typConnection)
            End If

            ' The charge zone is looked up from the sender depot to the receiver depot.
            typChargeZone = clsChargeZone.GetChargeZoneByDepot(typSenderArea.DepotID, typReceiverArea.DepotID, typConnection)

            ' ID 0 means no zone exists for that depot pair, so the CN_CHARGE_ZONE default is
            ' tried instead. If that default is also 0, the zone stays empty: ChargeZoneID is
            ' saved as 0 and TransitDays comes from the empty zone.
            If typChargeZone.ID = 0 Then
                lChargeZoneID = Val(typConsignmentDef.GetValue("CN_CHARGE_ZONE", clsDefaultValueVar.EnumReturnValue.ID))
                If lChargeZoneID > 0 Then typChargeZone = clsChargeZone.GetChargeZone(lChargeZoneID, typConnection)
            End If

            With typNewConsignment
                ' For example, order 1045 with back order 2 gives the reference "1045-2".
                .Consignment_Reference = typSalesOrder.OrderNo & "-" & typSalesOrder.BackOrderNo
                .Consignment_Date = Today
                .DebtorID = typSalesOrder.CustomerID
                .CustomerReference = typSalesOrder.CustomerReference

                'get info for Sender
                .SenderAddressID = typWarehouse.AddressID
                .SenderAddress = typWarehouse.Address
                .SenderManAddress = YesNoType.Yes
                .SenderName = typWarehouse.Description
                .SenderContactName = typWarehouse.ContactPerson
                .SenderAreaID = typSenderArea.ID
                clsConsignment.PopulateSenderArea(typNewConsignment, typConnection)

                'set Receiver fields
                .ReceiverID = typSalesOrder.DestinationID
                .ReceiverAddressID = typSalesOrder.DestinationAddressID
                .ReceiverManAddress = typSalesOrder.DestinationManAddress
                .ReceiverAddress = typSalesOrder.DestinationAddress
                .ReceiverName = typSalesOrder.DestinationName
                .ReceiverContactName = typSalesOrder.DestinationContactName
                .ReceiverTelephoneNo = typSalesOrder.DestinationTelephoneNo
                .ReceiverAreaID = typSalesOrder.DestinationAreaID
                clsConsignment.PopulateReceiverArea(typNewConsignment, typConnection)

                .FinancialStatusID = Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Uninvoiced, ReturnTypes.ID, typConnection))
                .Instructions = typSalesOrder.Instructions

                .ChargeZoneID = typChargeZone.ID
                .EnteredByID = typConnection.chlHandler.UserID
                .LastUpdated = Now
                .LastUserID = typConnection.chlHandler.UserID
                .User = typConnection.chlHandler.UserName
                .DateEntered = Now
                .AutoPickup = YesNoType.Yes
                .CustomerOrderID = typSalesOrder.ID   '// Need Link to Sales Order
                .PricedOK = YesNoType.Yes

                .PickupDate = Today

                ' Example: pickup today on the 10th with 3 transit days gives the 13th. If the
                ' order asked for the 12th, the requested date cannot be met, so the date is
                ' recalculated by GetDeliveryDate. If the order asked for the 14th, that date is
                ' kept.
                If .PickupDate.AddDays(typChargeZone.TransitDays) > typSalesOrder.DeliveryDate Then
                    'set pickup date to today date but delivery date should be calculated using Today's date as pickup date
                    'for delivery date calculation. Remember to get the Delivery Date before you set the pickup
                    'if target delivery less than the calculated, then it should be set to the calculated date
                    .DeliveryDate = clsConsignment.GetDeliveryDate(typNewConsignment, typConnection, Date.MinValue)
                Else
                    .DeliveryDate = typSalesOrder.DeliveryDate
                End If

                .DeliveryTimeFrom = typSalesOrder.DeliveryTimeFrom
                .DeliveryTimeTo = typSalesOrder.DeliveryTimeTo
                .TransportModeID = typSalesOrder.TransportModeID
                .FreightTypeID = Val(typConsignmentDef.GetValue("FREIGHT_TYPE", clsDefaultValueVar.EnumReturnValue.ID))
                .SubcontractorID = typSalesOrder.SubcontractorID
                'calculate status

                If .TransportModeID = 0 Or .FreightTypeID = 0 Then
                    eStatus = eConsignOperStatus.eConsignEntered
                Else
                    eStatus = eConsignOperStatus.eBooked
                End If

                .PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eStatus, ReturnTypes.ID, typConnection))
                ._PhysicalStatusValue = eStatus
            End With
            ' These run after the With block so that they see the SubcontractorID and
            ' ReceiverAddressID just assigned.
            clsConsignment.PopulateSubcontractorCalcMethod(typNewConsignment, typNewConsignment.SubcontractorID, typConnection)
            clsConsignment.PopulateSubcontractorZone(typNewConsignment, typNewConsignment.SubcontractorID, typNewConsignment.ReceiverAddressID, typConnection)
            'create consignment line if there are some lines
            'cls_Consignment class consists of 2 parts: Consignment and its lines

            typConsignmentLines = New List(Of cls_TMS_ConsignmentLine)
            'set 1 line only since it is assumed that item requires only 1 line
            typConsignmentCommodity = GetSalesOrderConsignmentCommodity(typConnection)
            ' Without a commodity parameter no line can be built, so False is returned with the
            ' consignment header already filled.
            If typConsignmentCommodity Is Nothing Then
                bReturn = False
                Exit Try
            End If

            If typConsignmentCommodity.ID < 1 Then
                bReturn = False
                Exit Try
            End If

            ' The single line carries the whole order's total volume and weight, with an item
            ' count of 1.
            Dim typConsignmentLine As New cls_TMS_ConsignmentLine

            With typConsignmentLine
                ._CommodityCode = typConsignmentCommodity.Code
                ._CommodityDescription = typConsignmentCommodity.Description
                .CommodityID = typConsignmentCommodity.ID
                .Cubic = typSalesOrder.GetTotalVolume(typConnection)
                .Weight = typSalesOrder.GetTotalWeight(typConnection)
                .Metrics.Items = 1
            End With

            typConsignmentLines.Add(typConsignmentLine)
            typNewConsignment.ConsignmentLines = typConsignmentLines.ToArray
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the first row of the SALES_ORDER_SINGLE_COMMODITY parameter, or Nothing when the
    ''' dataset is empty, cannot be read or an exception occurs. The Error case is reported here, so
    ''' callers only need to test for Nothing.
    ''' </summary>
    Public Shared Function GetSalesOrderConsignmentCommodity(ByVal typConnection As clsConnectionVars) As cls_Param
        Dim typParam As cls_Param = Nothing
        Try
            Dim dstParam As DataSet = clsParamVar.GetDataset(typConnection, "SALES_ORDER_SINGLE_COMMODITY", True, True, False)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstParam)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                Case TrueFalseErrorType.False
                    ' DatasetIsEmpty returning False means there is at least one row, so row 0 is
                    ' safe to read.
                    typParam = typConnection.prmParameters.PopulateParam(dstParam, 0)
                Case TrueFalseErrorType.True
                    'do nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typParam
    End Function

    ''' <summary>
    ''' True only when the order holds the freight extra charge and that charge is marked
    ''' ManualOverride Yes. If the charge ID appears more than once, SingleOrDefault throws, which
    ''' is reported and results in False.
    ''' </summary>
    Public Shared Function IsFreightExtraChargeOverride(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' The charge ID is resolved before the order is checked, so the parameter cache is
            ' filled even for an empty order.
            Dim lChargeID As Long = GetExtraChargeForFreightCosts(typConnection)
            Dim lstSalesOrderCharges As New List(Of cls_SalesOrderExtraCharge)
            Dim typSalesOrderCharges As cls_SalesOrderExtraCharge

            If typSalesOrder Is Nothing Then Exit Try
            If typSalesOrder.SalesOrderExtraCharges Is Nothing Then Exit Try
            If lChargeID < 1 Then Exit Try

            lstSalesOrderCharges.AddRange(typSalesOrder.SalesOrderExtraCharges.ToList)
            If lstSalesOrderCharges.Count = 0 Then Exit Try

            typSalesOrderCharges = lstSalesOrderCharges.SingleOrDefault(Function(X) X.ChargeID = lChargeID)

            If typSalesOrderCharges Is Nothing Then Exit Try

            bReturn = (typSalesOrderCharges.ManualOverride = YesNoType.Yes)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Resolves the sales extra charge used for freight costs in two lookups: the code of
    ''' CHARGE_OR_COST_TYPE at ID "1" is used as the ID into SALES_EXTRA_CHARGES, and the code found
    ''' there is converted with Val. The result is cached in _lSOExtraChargeID, and 0 is returned
    ''' when nothing resolves.
    ''' </summary>
    Public Shared Function GetExtraChargeForFreightCosts(ByVal typConnection As clsConnectionVars) As Long
        Try
            If _lSOExtraChargeID = 0 Then
                Dim strCostCode As String = String.Empty
                'check type
                strCostCode = clsParamVar.GetValue(typConnection, "CHARGE_OR_COST_TYPE", ReturnTypes.Code, "1", ReturnTypes.ID, False, False)
                'check id
                strCostCode = clsParamVar.GetValue(typConnection, "SALES_EXTRA_CHARGES", ReturnTypes.Code, strCostCode, ReturnTypes.ID, False, False)
                _lSOExtraChargeID = Val(strCostCode)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return _lSOExtraChargeID
    End Function

    ''' <summary>
    ''' Removes every charge with lChargeID and writes a new array back through the ByRef order. It
    ''' returns True even when no charge matched, and False only for a missing order or charge array
    ''' or an exception.
    ''' </summary>
    Public Shared Function RemoveChargeFromSalesOrder(ByRef typSalesOrder As cls_SalesOrder, ByVal lChargeID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim lstSalesOrderCharges As New List(Of cls_SalesOrderExtraCharge)

            If typSalesOrder Is Nothing Then Exit Try
            If typSalesOrder.SalesOrderExtraCharges Is Nothing Then Exit Try

            lstSalesOrderCharges.AddRange(typSalesOrder.SalesOrderExtraCharges.ToList)

            lstSalesOrderCharges.RemoveAll(Function(X) X.ChargeID = lChargeID)

            typSalesOrder.SalesOrderExtraCharges = lstSalesOrderCharges.ToArray()
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' With bAddExtraCharge True, the charge with lChargeID is updated in place or appended. With
    ''' it False, the first matching charge is removed. The amount is rounded first, and tax is
    ''' (ChargeTotal - DiscAmount) * rate / 100 rounded to TAX_DECIMALS. Example: a total of 150 at
    ''' a rate of 10 with 2 decimals gives Tax 15.00. A missing charge array throws here, which is
    ''' reported and gives False.
    ''' </summary>
    Public Shared Function AddChargeToSalesOrder(ByRef typSalesOrder As cls_SalesOrder, lChargeID As Long, bAddExtraCharge As Boolean, decChargeCostAmount As Decimal, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim bExists As Boolean = False
            Dim iIndex As Integer = 0
            Dim lstSalesOrderCharges As New List(Of cls_SalesOrderExtraCharge)
            Dim typNewExtraCharge As New cls_SalesOrderExtraCharge
            Dim decTotalCostAmount = gcmlFunction.RoundNumber(decChargeCostAmount, -1)
            lstSalesOrderCharges.AddRange(typSalesOrder.SalesOrderExtraCharges.ToList)

            ' The loop variable is typNewExtraCharge itself, so after Exit For it refers to the
            ' existing charge in the list, and the update branch below changes that object
            ' directly. iIndex is then its position and is used by the removal branch.
            For Each typNewExtraCharge In lstSalesOrderCharges
                If typNewExtraCharge.ChargeID = lChargeID Then
                    bExists = True
                    Exit For
                End If
                iIndex += 1
            Next

            If bAddExtraCharge Then
                Dim typExtraCharge As cls_Param
                Dim nSODecimals As Integer

                typExtraCharge = clsParamVar.GetClass(typConnection, "SALES_EXTRA_CHARGES", lChargeID, False)
                If _typSalesOrderDef Is Nothing Then _typSalesOrderDef = New clsDefaultValueVar(typConnection, "SALES_ORDER")
                nSODecimals = Val(_typSalesOrderDef.GetValue("TAX_DECIMALS", clsDefaultValueVar.EnumReturnValue.Value))
                ' A TAX_DECIMALS value of 0 or a missing value falls back to 2 decimals.
                If nSODecimals = 0 Then nSODecimals = 2
                'for performance, store rates in a Hashtable.
                Dim decTaxRate As Decimal
                Dim decTaxAmount As Decimal
                ' The charge parameter's NumField1 holds its tax ID. A positive ID is looked up
                ' once in the TAX parameter's NumField1 and then served from _hstTaxRates, while 0
                ' or less means no tax.
                If typExtraCharge.NumField1 > 0 Then
                    If _hstTaxRates(typExtraCharge.NumField1) Is Nothing Then
                        decTaxRate = Val(clsParamVar.GetValue(typConnection, "TAX", ReturnTypes.ID, typExtraCharge.NumField1, ReturnTypes.NumField1, False, False))
                        _hstTaxRates(typExtraCharge.NumField1) = decTaxRate
                    Else
                        decTaxRate = _hstTaxRates(typExtraCharge.NumField1)
                    End If

                Else
                    decTaxRate = 0
                End If

                ' An existing charge keeps its code, description, discount percent and sales order
                ' ID, but its discount amount is reset to 0 before the tax is worked out.
                If bExists Then
                    With typNewExtraCharge
                        .OnCostTotal = decTotalCostAmount
                        .ChargeTotal = decTotalCostAmount
                        ._IsCost = True
                        ._IsFreight = True
                        .ChargeTaxID = typExtraCharge.NumField1
                        .DiscAmount = 0
                        decTaxAmount = gcmlFunction.RoundNumber((.ChargeTotal - .DiscAmount) * (decTaxRate / 100), nSODecimals)
                        .Tax = decTaxAmount
                    End With
                Else
                    ' A new charge starts with no discount and takes its code and description from
                    ' the SALES_EXTRA_CHARGES parameter. ChargeTaxID is first set to 0 and then
                    ' overwritten below with the charge's own tax ID.
                    Dim typTempExtraCharge As New cls_SalesOrderExtraCharge
                    With typTempExtraCharge
                        .ChargeID = lChargeID
                        .OnCostTotal = decTotalCostAmount
                        ._ChargeCode = typExtraCharge.Code
                        ._ChargeDesc = typExtraCharge.Description
                        .SalesOrderID = typSalesOrder.ID
                        .DiscPercent = 0
                        .DiscAmount = 0
                        .ChargeTaxID = 0
                        .Tax = 0
                        .ChargeTotal = decTotalCostAmount  'To set the total without Tax
                        ._IsCost = YesNoType.Yes
                        ._IsFreight = YesNoType.Yes
                        .ChargeTaxID = typExtraCharge.NumField1
                        decTaxAmount = gcmlFunction.RoundNumber((.ChargeTotal - .DiscAmount) * (decTaxRate / 100), nSODecimals)
                        .Tax = decTaxAmount
                    End With
                    lstSalesOrderCharges.Add(typTempExtraCharge)
                End If

            Else
                ' Only the first match found by the loop is removed, so a later duplicate with the
                ' same ID stays in the list.
                If bExists Then lstSalesOrderCharges.RemoveAt(iIndex)

            End If

            ' A new array replaces the old one, which the caller sees through the ByRef order.
            typSalesOrder.SalesOrderExtraCharges = lstSalesOrderCharges.ToArray()
            bReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' This to be used in the costing window
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetCubicConversionUnit(ByRef typSalesOrder As cls_SalesOrder, typConnection As clsConnectionVars) As Decimal
        ' Runs the cubic metre conversion pricing search for the order, stores FixedValue in
        ' _decCubicConversionUnit and returns it. If the pricing variables report a different
        ' internal code, no search runs and FixedValue is read from an empty search object. An
        ' exception before the assignment returns 0 and leaves the order's value untouched.
        Dim decCONVERSION As Decimal = 0
        Try
            Dim typPricingSearch As New cls_PricingSearch

            Dim eInternalCode = enumInternalPricingCode.Transport_Cost_CubicMetreConversion
            Dim typPricingVariables As New clsNewPricingCodeVariables(eInternalCode, typConnection.chlHandler, typConnection.prmParameters)
            Select Case typPricingVariables.eInternalPricingEnum
                Case enumInternalPricingCode.Transport_Cost_CubicMetreConversion
                    ' The search is built from the order's values with 0 as the second argument,
                    ' and then filled in by the pricing variables before the lookup runs.
                    typPricingSearch = typPricingVariables.AssignValuesToPricingCode(typSalesOrder, 0)
                    typPricingVariables.AssignToPricingSearch(typPricingSearch)
                    typPricingVariables.SearchPricingValues(typPricingSearch, True, True, False)
            End Select
            decCONVERSION = typPricingSearch.FixedValue

            typSalesOrder._decCubicConversionUnit = decCONVERSION
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decCONVERSION
    End Function
End Class
End Namespace
