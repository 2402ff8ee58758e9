' Prices a warehouse customer order by filling in each line's rate and total, the order's extra
' charges, and then the subtotal, tax and grand total. Calculate drives the whole run. It prices
' each line, or each component of a kit pick, through one pricing code and applies per-line or
' document-wide minimums. It then rebuilds the auto-populated extra charges: charge-type service
' codes, the EPG charge and finally the fuel levy, which is priced from the charges already
' totalled. Settings are read once in the constructor and shared by every method through the class
' fields, while the order object is changed in place.
Imports DBConnector
Imports DBStructure
Imports ManageParameters
Imports CommonLibrary

Namespace Pricing
''' <summary>
''' this class calculates pricing for datatype CustomerOrder
''' </summary>
Public Class clsWarehousePricing_CustomerOrder
    Implements ICustomerOrderPricingInterface
#Region "Class Variables"
    ''' <summary>
    ''' Pricing code used for the order's lines and extra charges. When it is 0, Calculate changes
    ''' nothing and returns False.
    ''' </summary>
    Private _lPricingCodeID As Int64 = 0
    Private _typConnection As DBStructure.clsConnectionVars
    ''' <summary>
    ''' Percentage rate used in Calculate. For example, 15 taxes a pre-tax total of 200 at 30.
    ''' </summary>
    Private _decTaxRate As Decimal = 0
    Private _typPricingDefaults As clsDefaultValueVar
    Private _typCustomerOrderDefaults As clsDefaultValueVar
    ''' <summary>
    ''' When set, line minimums are not applied line by line. The largest minimum any line fell
    ''' short of is instead enforced once against the whole line subtotal.
    ''' </summary>
    Private _bApplyMinToWhole As Boolean = False
    Private _bUseBatchCharging As Boolean = False ' not batch receipt charging; charging from batches assigned to lines.
    ''' <summary>
    ''' Read from the pricing defaults on each Calculate call rather than in the constructor. It is
    ''' only ever switched on there.
    ''' </summary>
    Private _bPriceKitPicksOnComponent As Boolean = False
    Private _bApplyFuelLevyToSubtotal As Boolean = False
    ''' <summary>
    ''' Separate pricing code used only by AddFuelLevyExtraCharge to look up the levy percentage.
    ''' </summary>
    Private _lWMSFuelLevyPricingCodeID As Int64 = 0
    ''' <summary>
    ''' Service code of the automatic fuel levy charge. When it is 0, no levy is added or replaced.
    ''' </summary>
    Private _lFuelLevyChargeID As Int64
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Loads the tax rate and every pricing and customer-order setting once. The methods below rely
    ''' on these values. If any lookup throws, the error handler reports it and the fields not yet
    ''' set keep their declared defaults.
    ''' </summary>
    Public Sub New(ByVal lPricingCodeID As Int64, ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            _typConnection = typConnection
            _lPricingCodeID = lPricingCodeID
            _decTaxRate = clsTax.GetDefaultTaxRate(_typConnection)
            _typPricingDefaults = New clsDefaultValueVar(typConnection, "PRICING")
            _typCustomerOrderDefaults = New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
            ' Each Yes/No setting is compared with the Yes value for this connection, so any other
            ' stored value counts as No.
            _bApplyMinToWhole = _typPricingDefaults.GetValue_DefaultValue("WMS_APPLY_MIN_TO_DOC") = clsYesNoVar.Yes(typConnection)
            _bUseBatchCharging = _typCustomerOrderDefaults.GetValue_DefaultValue("USE_BATCH_CHARGE") = clsYesNoVar.Yes(typConnection)
            _bApplyFuelLevyToSubtotal = _typPricingDefaults.GetValue_DefaultValue("APPLY_WMS_FUEL_LEVY_TO_CUSTOMERORDER_SUBTOTAL") = clsYesNoVar.Yes(typConnection)
            _lWMSFuelLevyPricingCodeID = _typPricingDefaults.GetValue_DefaultValue("WMS_FUEL_LEVY_PRICING")
            _lFuelLevyChargeID = clsClientPreferences.GetClientPrefDefaultID("FUEL_LEVY_CHARGE", typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Writes rates and totals onto the order's lines, extra charges and header, and returns
    ''' whether pricing fully succeeded. The result is False when the order has no live lines, when
    ''' a line search fails without being exempt, when a required extra-charge rate is missing, or
    ''' when an exception occurs. A partly priced order can therefore still come back False.
    ''' </summary>
    Public Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean Implements ICustomerOrderPricingInterface.Calculate
        Dim bSuccessful As Boolean = False
        Try
            If _lPricingCodeID <> 0 AndAlso typCustomerOrder IsNot Nothing Then
                ' With document pricing disabled, the order is left exactly as passed in and the
                ' call still reports success.
                If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING")) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                    Return True
                End If
                If Val(_typPricingDefaults.GetValue("PRICE_KIT_PICKS_ON_COMPONENT_LINE")) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                    _bPriceKitPicksOnComponent = True
                End If
                Dim typPricing As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters)
                ' Exit Function here returns the function's default value, False, before any line
                ' has been touched.
                If typPricing Is Nothing Then Exit Function

                ' With batch charging on, pricing is handed entirely to CalculateBatches, and none
                ' of the line, extra-charge or total steps below run.
                If _bUseBatchCharging Then
                    Return CalculateBatches()
                End If

                Dim typPricingSearch As cls_PricingSearch
                Dim eTrueFalseError As TrueFalseErrorType = TrueFalseErrorType.False
                Dim typCurrencyDefault As cls_PrincipalDefault
                Dim decLineTotal As Decimal = 0
                Dim decTotalExtraCharges As Decimal = 0
                Dim decTaxTotal As Decimal = 0
                Dim aryPricingSearchSettings() As clsPricingEffectiveDate.EnumSearchSettings = {}
                Dim decMinChargeTotal As Decimal = 0
                Dim iMinChargeIndex As Int32 = -1
                Dim lstPriceKitComponentLines As List(Of cls_CustomerOrderLine) = Nothing
                Dim decCoalescedQty As Decimal = 0
                Dim bTypePricing As Boolean = False
                ' Charge-type pricing for the whole order is only considered when the pricing code
                ' has a charge-type table and the order's charge type carries the feature flag.
                If typPricing.Contains(enumPricingTableType.ChargeType) Then
                    bTypePricing = clsParamVar.GetFlag(_typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.NumField1, typCustomerOrder.ChargeTypeID, ReturnTypes.FlagField1)
                End If
                Dim dctProducts As New Dictionary(Of Int64, cls_Product)
                Dim typKitPick As cls_Product
                Dim lstExtraCharges As List(Of cls_CustomerOrderExtraCharges)
                If bTypePricing Then
                    Dim lstTypePricedChargeTypes As New List(Of Int64)
                    typPricing.GetAllMatchedCriteria(typCustomerOrder, enumPricingTableType.ChargeType, enumPricingTableType.ProductGroup, lstTypePricedChargeTypes)
                    ' Any product-group rule matched under the order's charge type cancels
                    ' whole-order charge-type pricing. Lines are then searched individually, and
                    ' the charge-type extra charges are later removed instead of added.
                    If lstTypePricedChargeTypes.Where(Function(x) x > 0).Count > 0 Then bTypePricing = False
                End If

                ' Deleted lines are dropped from the order itself, not just skipped, so the
                ' indexes used below and in AssignValuesToPricingCode refer to the filtered list.
                If typCustomerOrder.CustomerOrderLines Is Nothing Then typCustomerOrder.CustomerOrderLines = New List(Of cls_CustomerOrderLine) Else typCustomerOrder.CustomerOrderLines = typCustomerOrder.CustomerOrderLines.Where(Function(x) x._IsDeleted = False).ToList
                ' An order with no remaining lines is reported as unsuccessful, although its extra
                ' charges and totals are still recalculated below.
                bSuccessful = typCustomerOrder.CustomerOrderLines.Count > 0

                For iCounter As Int32 = 0 To typCustomerOrder.CustomerOrderLines.Count - 1 Step 1
                    Dim typLine As cls_CustomerOrderLine = typCustomerOrder.CustomerOrderLines.Item(iCounter)
                    ' A kit line that is picked as a kit is expanded into one temporary line per
                    ' batch detail. These temporary lines carry only the component's product,
                    ' group and UOMs. Quantities still come from the kit line itself.
                    If typLine._IsKitProduct And typLine._IsKitPick Then
                        Dim typKitLine As cls_CustomerOrderLine = typCustomerOrder.CustomerOrderLines.Item(iCounter)
                        lstPriceKitComponentLines = New List(Of cls_CustomerOrderLine)
                        For Each typKitComponent As cls_CustomerOrderBatchDetail In typKitLine.BatchDetailLines
                            ' Products are cached in dctProducts, so a component product repeated
                            ' across batch details or kit lines is fetched once per call.
                            If Not dctProducts.ContainsKey(typKitComponent.ProductID) Then
                                typKitPick = clsProduct.GetProduct(_typConnection, typKitComponent.ProductID)
                                dctProducts.Add(typKitPick.ID, typKitPick)
                            End If
                            typKitPick = dctProducts(typKitComponent.ProductID)
                            typKitLine = New cls_CustomerOrderLine
                            typKitLine.ProductID = typKitComponent.ProductID
                            typKitLine._ProductGroupID = typKitPick.ProductGroupID
                            typKitLine.ChargingUOMID = typKitComponent.ChargingUOMID
                            typKitLine.ProductUOMID = typKitComponent.ProductUOMID
                            lstPriceKitComponentLines.Add(typKitLine)
                        Next
                    Else
                        lstPriceKitComponentLines = Nothing
                    End If
                    ' Manually overridden lines are not repriced, but their existing LineTotal is
                    ' still added to the subtotal at the end of the loop.
                    If typLine.ManualOverride <> YesNoType.Yes Then
                        ' This path is used only when kit picks are priced on components and the
                        ' kit line produced at least one component. Otherwise the kit line is
                        ' priced as an ordinary line.
                        If _bPriceKitPicksOnComponent AndAlso lstPriceKitComponentLines IsNot Nothing AndAlso lstPriceKitComponentLines.Count > 0 Then
                            'If bTypePricing is set to True we are going to assume that the kit line conversion rules have been applied. Only the component pick's are being used to price with Charge Type pricing.

                            typLine.LineTotal = 0
                            ' Each component starts from the kit line's own charge quantity, so a
                            ' volume worked out for one component is not taken for the next.
                            Dim decKitChargeQuantity As Decimal = typLine.ChargeQuantity
                            For Each typKitComponent As cls_CustomerOrderLine In lstPriceKitComponentLines
                                typLine.ChargeQuantity = decKitChargeQuantity
                                typLine._ChargeUOMType = clsCommonFunctions.GetUOMType(_typConnection, typKitComponent.ChargingUOMID)
                                ' With whole-order charge-type pricing, no search is run. The rate
                                ' and minimum come from a fresh search object, and the charge is
                                ' expected to arrive through the charge-type extra charges.
                                If bTypePricing Then
                                    typPricingSearch = New cls_PricingSearch
                                Else
                                    typCurrencyDefault = clsPrincipalDefault.GetPrincipalDefault(typCustomerOrder.PrincipalID, typCustomerOrder.WarehouseID, typKitComponent._ProductGroupID, _typConnection)
                                    ' A component without its own charging UOM falls back to the
                                    ' principal default for its product group, and the UOM type is
                                    ' recalculated to match.
                                    If typKitComponent.ChargingUOMID = 0 And typCurrencyDefault.ID > 0 AndAlso typCurrencyDefault.CustOrderChargingUOM > 0 Then
                                        typKitComponent.ChargingUOMID = typCurrencyDefault.CustOrderChargingUOM
                                        typLine._ChargeUOMType = clsCommonFunctions.GetUOMType(_typConnection, typKitComponent.ChargingUOMID)
                                    End If
                                    Select Case typLine._ChargeUOMType
                                        Case eUOMType.Volume
                                            ' Any status quantity other than "QtyOrdered" prices
                                            ' on shipped quantity.
                                            If typCustomerOrder.StatusQuantity(_typConnection) = "QtyOrdered" Then
                                                ' Volume is recalculated only when the charge
                                                ' quantity still equals the raw quantity or is zero,
                                                ' so a quantity already converted to volume is kept.
                                                ' For example, 10 ordered at 0.02 volume each gives
                                                ' 0.2.
                                                If typLine.ChargeQuantity = typLine.QtyOrdered Or typLine.ChargeQuantity = 0 Then
                                                    Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typKitComponent.ProductUOMID, _typConnection)
                                                    typLine.ChargeQuantity = typLine.QtyOrdered * typProdAltUOM.GetVolume
                                                End If
                                            Else
                                                If typLine.ChargeQuantity = typLine.QtyShipped Or typLine.ChargeQuantity = 0 Then
                                                    Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typKitComponent.ProductUOMID, _typConnection)
                                                    typLine.ChargeQuantity = typLine.QtyShipped * typProdAltUOM.GetVolume
                                                End If
                                            End If
                                        Case eUOMType.PerLine
                                            ' On this kit path, any stock-on-hand, ordered or
                                            ' shipped quantity makes the component a single charge
                                            ' unit, whatever the order status.
                                            If typLine.SOHQuantity > 0 Or typLine.QtyOrdered > 0 Or typLine.QtyShipped > 0 Then
                                                typLine.ChargeQuantity = 1
                                            Else
                                                typLine.ChargeQuantity = 0
                                            End If
                                        Case Else
                                            If typCustomerOrder.StatusQuantity(_typConnection) = "QtyOrdered" Then
                                                typLine.ChargeQuantity = typLine.QtyOrdered
                                            Else
                                                typLine.ChargeQuantity = typLine.QtyShipped
                                            End If
                                    End Select
                                    ' The line at iCounter supplies the search values. The
                                    ' product, group and UOM table IDs are then replaced with the
                                    ' component's values before AssignToPricingSearch, so the rate
                                    ' found is the component's rate.
                                    typPricingSearch = typPricing.AssignValuesToPricingCode(typCustomerOrder, iCounter)
                                    typPricing.SetPricingTableID(enumPricingTableType.Product, typKitComponent.productid)
                                    typPricing.SetPricingTableID(enumPricingTableType.ProductGroup, typKitComponent._ProductGroupID)
                                    typPricing.SetPricingTableID(enumPricingTableType.UnitOfMeasure, typKitComponent.ChargingUOMID)
                                    typPricingSearch.SearchQuantity = typLine.ChargeQuantity
                                    typPricing.AssignToPricingSearch(typPricingSearch, typCustomerOrder.OrderDate)
                                    eTrueFalseError = typPricing.SearchPricingValues(typPricingSearch)
                                    If eTrueFalseError <> TrueFalseErrorType.True Then bSuccessful = False
                                End If
                                ' UnitCost and ChargeRate end up holding the last component's
                                ' rate. For example, components at 3 and 4 with charge quantity 2
                                ' leave LineTotal 14 and ChargeRate 4.
                                typLine.Tax = 0
                                typLine.UnitCost = typPricingSearch.VariableValue
                                typLine.ChargeRate = typPricingSearch.VariableValue
                                ' Each component's charge is added onto the kit line, which is
                                ' zeroed before the loop. The document-wide minimum check below
                                ' compares the running total after every component; the line's
                                ' own minimum is applied only after the last one.
                                typLine.LineTotal += typLine.ChargeQuantity * typPricingSearch.VariableValue
                                If typLine.LineTotal < typPricingSearch.MinimumValue And _bApplyMinToWhole Then
                                    If decMinChargeTotal < typPricingSearch.MinimumValue Then
                                        decMinChargeTotal = typPricingSearch.MinimumValue
                                        iMinChargeIndex = iCounter
                                    End If
                                ElseIf typLine.LineTotal < typPricingSearch.MinimumValue And Not _bApplyMinToWhole AndAlso typKitComponent Is lstPriceKitComponentLines(lstPriceKitComponentLines.Count - 1) Then
                                    typLine.LineTotal = typPricingSearch.MinimumValue
                                End If
                                ' Rounding to currency happens after every component, so each
                                ' later component is added to an already rounded running total.
                                typLine.LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typLine.LineTotal, "Currency"))
                            Next
                        Else
                            ' Ordinary lines, and kit lines without components, are priced on
                            ' their own UOM type, with the same principal default fallback as
                            ' components.
                            typLine._ChargeUOMType = clsCommonFunctions.GetUOMType(_typConnection, typLine.ChargingUOMID)
                            If bTypePricing Then
                                typPricingSearch = New cls_PricingSearch
                            Else
                                typCurrencyDefault = clsPrincipalDefault.GetPrincipalDefault(typCustomerOrder.PrincipalID, typCustomerOrder.WarehouseID, typLine._ProductGroupID, _typConnection)
                                If typLine.ChargingUOMID = 0 And typCurrencyDefault.ID > 0 AndAlso typCurrencyDefault.CustOrderChargingUOM > 0 Then
                                    typLine.ChargingUOMID = typCurrencyDefault.CustOrderChargingUOM
                                    typLine._ChargeUOMType = clsCommonFunctions.GetUOMType(_typConnection, typLine.ChargingUOMID)
                                End If

                                Select Case typLine._ChargeUOMType
                                    Case eUOMType.Volume
                                        If typCustomerOrder.StatusQuantity(_typConnection) = "QtyOrdered" Then
                                            If typLine.ChargeQuantity = typLine.QtyOrdered Or typLine.ChargeQuantity = 0 Then
                                                Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                                                typLine.ChargeQuantity = typLine.QtyOrdered * typProdAltUOM.GetVolume
                                            End If
                                        Else
                                            If typLine.ChargeQuantity = typLine.QtyShipped Or typLine.ChargeQuantity = 0 Then
                                                Dim typProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                                                typLine.ChargeQuantity = typLine.QtyShipped * typProdAltUOM.GetVolume
                                            End If
                                        End If
                                    Case eUOMType.PerLine
                                        ' A per-line charge counts as one unit when the quantity
                                        ' that matters is non-zero. At shipped status only
                                        ' QtyShipped counts, and at any other status either the
                                        ' ordered or the shipped quantity does.
                                        If typCustomerOrder.StatusQuantity(_typConnection) = "QtyShipped" Then
                                            If typLine.QtyShipped > 0 Then
                                                typLine.ChargeQuantity = 1
                                            Else
                                                typLine.ChargeQuantity = 0
                                            End If
                                        Else
                                            If typLine.QtyOrdered > 0 Or typLine.QtyShipped > 0 Then
                                                typLine.ChargeQuantity = 1
                                            Else
                                                typLine.ChargeQuantity = 0
                                            End If
                                        End If
                                    Case Else
                                        decCoalescedQty = 0
                                        ' A charge quantity already set in a charging UOM that
                                        ' differs from the product's own UOM is kept instead of
                                        ' being replaced by the raw quantity. For example, 12
                                        ' units ordered, charged as 1 carton, stays at 1.
                                        If typLine.ChargeQuantity > 0 And typLine.ChargingUOMID > 0 Then
                                            Dim typProdLineAlt As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                                            If typLine.ChargingUOMID <> typProdLineAlt.UOMID Then decCoalescedQty = typLine.ChargeQuantity
                                        End If
                                        If typCustomerOrder.StatusQuantity(_typConnection) = "QtyOrdered" Then
                                            typLine.ChargeQuantity = typLine.QtyOrdered
                                            If decCoalescedQty > 0 Then typLine.ChargeQuantity = decCoalescedQty
                                        Else
                                            typLine.ChargeQuantity = typLine.QtyShipped
                                            ' At shipped status, the kept quantity applies only
                                            ' once something has shipped. Otherwise the charge
                                            ' quantity becomes the shipped quantity.
                                            If decCoalescedQty > 0 And typLine.QtyShipped > 0 Then typLine.ChargeQuantity = decCoalescedQty
                                        End If
                                End Select
                                ' Unlike the kit path, no table IDs are overridden here, so the
                                ' search uses whatever AssignValuesToPricingCode takes from the
                                ' line at iCounter.
                                typPricingSearch = typPricing.AssignValuesToPricingCode(typCustomerOrder, iCounter)
                                typPricingSearch.SearchQuantity = typLine.ChargeQuantity
                                typPricing.AssignToPricingSearch(typPricingSearch, typCustomerOrder.OrderDate)
                                eTrueFalseError = typPricing.SearchPricingValues(typPricingSearch)
                                If eTrueFalseError <> TrueFalseErrorType.True Then
                                    ' With DO_NOT_REQUIRE_LINES_CALC set, a line with no charging
                                    ' method does not fail the order. A failed search on such a
                                    ' line leaves the result as earlier lines set it.
                                    If Not (_typCustomerOrderDefaults.GetValue_DefaultValue("DO_NOT_REQUIRE_LINES_CALC") = clsYesNoVar.Yes(_typConnection) AndAlso typLine.ChargingMethodID = 0) Then
                                        bSuccessful = False
                                    End If
                                End If
                            End If
                            typLine.Tax = 0
                            typLine.UnitCost = typPricingSearch.VariableValue
                            typLine.ChargeRate = typPricingSearch.VariableValue
                            typLine.LineTotal = typLine.ChargeQuantity * typPricingSearch.VariableValue
                            ' With document-wide minimums, a short line keeps its own total and
                            ' only records the largest shortfall minimum and its line index, which
                            ' are used after the loop.
                            If typLine.LineTotal < typPricingSearch.MinimumValue And _bApplyMinToWhole Then
                                If decMinChargeTotal < typPricingSearch.MinimumValue Then
                                    decMinChargeTotal = typPricingSearch.MinimumValue
                                    iMinChargeIndex = iCounter
                                End If
                            ElseIf typLine.LineTotal < typPricingSearch.MinimumValue And Not _bApplyMinToWhole Then
                                typLine.LineTotal = typPricingSearch.MinimumValue
                            End If
                            ' Line totals are rounded by formatting them as currency and reading
                            ' the text back as a number.
                            typLine.LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typLine.LineTotal, "Currency"))
                        End If
                    End If
                    ' The subtotal is the sum of the rounded line totals, including overridden
                    ' lines and lines whose search failed.
                    decLineTotal += typLine.LineTotal
                    typLine = Nothing
                Next
                If _bApplyMinToWhole And decMinChargeTotal > 0 Then
                    Dim decDifference As Decimal = 0
                    If decLineTotal < decMinChargeTotal Then
                        decDifference = decMinChargeTotal - decLineTotal
                        decLineTotal = decMinChargeTotal
                    End If
                    Dim typLine As cls_CustomerOrderLine = typCustomerOrder.CustomerOrderLines.Item(iMinChargeIndex)
                    typLine.LineTotal += decDifference
                    typLine.LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typLine.LineTotal, "Currency"))
                    typLine = Nothing
                End If
                ' A missing extra-charge array becomes empty, so every later step can enumerate it
                ' safely.
                If typCustomerOrder.CustomerOrderExtraCharges Is Nothing Then typCustomerOrder.CustomerOrderExtraCharges = {}
                lstExtraCharges = typCustomerOrder.CustomerOrderExtraCharges.ToList
                ' The list is walked backwards so that RemoveAt does not shift entries still to be
                ' visited.
                For iCounter As Int32 = lstExtraCharges.Count - 1 To 0 Step -1
                    Dim typExtraCharge As cls_CustomerOrderExtraCharges = lstExtraCharges.Item(iCounter)
                    If typExtraCharge.AutoPopulated = YesNoType.Yes AndAlso typExtraCharge.AutoPopulatedByContext = enumWMSExtraChargePopulatedByContext.ChargeType Then
                        ' An auto charge-type charge is removed when it was linked to a different
                        ' charge type. For example, it was added for type 5 and the order is now
                        ' type 7. It is also removed when the order has a charge type that is no
                        ' longer priced for the whole order.
                        If (typExtraCharge.AutoPopulatedLinkID <> typCustomerOrder.ChargeTypeID) Or (typCustomerOrder.ChargeTypeID > 0 And bTypePricing = False) Then
                            lstExtraCharges.RemoveAt(iCounter)
                        End If
                    End If
                    typExtraCharge = Nothing
                Next
                typCustomerOrder.CustomerOrderExtraCharges = lstExtraCharges.ToArray

                ' Charge-type charges are re-added only after the stale ones are removed, so a
                ' matching charge that survived is found and not duplicated.
                AddAutoExtraChargesFromChargeType(typCustomerOrder, typPricing, bTypePricing)

                ' Add EPG extra charge
                AddEPGExtraCharge(typCustomerOrder)

                ' One search object is shared by every extra charge. Only the group, UOM, service
                ' code and quantity are changed before each search.
                typPricingSearch = typPricing.AssignValuesToPricingCode(typCustomerOrder)
                Dim blnAppliesToTotalMustHaveBeenSet As Boolean = True
                For iCounter As Int32 = 0 To typCustomerOrder.CustomerOrderExtraCharges.Count - 1 Step 1
                    Dim typExtraCharge As cls_CustomerOrderExtraCharges = typCustomerOrder.CustomerOrderExtraCharges(iCounter)
                    If typExtraCharge.ManualOverride <> YesNoType.Yes Then
                        typPricing.SetPricingTableID(enumPricingTableType.ProductGroup, typExtraCharge.ProductGroupID)
                        typPricing.SetPricingTableID(enumPricingTableType.UnitOfMeasure, typExtraCharge.ChargeUOMID)
                        typPricing.SetPricingTableID(enumPricingTableType.ServiceCode, typExtraCharge.ChargeID)
                        typPricingSearch.SearchQuantity = gcmlFunction.GetValue(typExtraCharge.ChargeQuantity)
                        typPricing.AssignToPricingSearch(typPricingSearch, typCustomerOrder.OrderDate)
                        ' Only the first extra charge that is not overridden is searched with the
                        ' UOM table omitted. The full settings are saved first and restored at the
                        ' end of that charge's handling.
                        If blnAppliesToTotalMustHaveBeenSet Then
                            aryPricingSearchSettings = typPricing.TableSearchSettings.ToArray
                            typPricing.SetPricingTableSearchSetting(enumPricingTableType.UnitOfMeasure, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                        End If
                        eTrueFalseError = typPricing.SearchPricingValues(typPricingSearch, False, False)
                        If eTrueFalseError <> TrueFalseErrorType.True Then
                            ' A failed extra-charge search fails the order only when the
                            ' customer-order default requires an extra-charge rate. Otherwise the
                            ' charge is still totalled from the search values.
                            If _typCustomerOrderDefaults.GetValue_DefaultValue("CUST_REQUIRE_EXTRA_CHARGE_RATE") = clsYesNoVar.Yes(_typConnection) Then
                                bSuccessful = False
                            End If
                        End If

                        If blnAppliesToTotalMustHaveBeenSet Then
                            If eTrueFalseError = TrueFalseErrorType.True Then
                                ' the service code must have a total uom set on the pricing. This means the charge uom record attached to the extra charge must be a total uom.
                                ' This also means the type of charging it is, is based on qty ordered or shipped not weight or m3 of end customer order as a whole (summary lines)
                                Dim lMatchedUOMID As Long = 0
                                ' The UOM that actually matched is written onto the charge and
                                ' decides which quantity to charge: order weight, order cubic, or
                                ' the charge's own quantity. For example, 250 weight at 0.10 gives
                                ' 25.
                                If typPricing.GetMatchedTableID(enumPricingTableType.UnitOfMeasure, typPricingSearch, lMatchedUOMID) AndAlso lMatchedUOMID > 0 Then
                                    typExtraCharge.ChargeUOMID = lMatchedUOMID
                                    'set the correct qty from the top of the customer order i.e. m3 or weight.
                                    Select Case clsCommonFunctions.GetUOMType(_typConnection, lMatchedUOMID)
                                        Case eUOMType.Weight
                                            typPricingSearch.SearchQuantity = typCustomerOrder.GetTotalWeight(_typConnection)
                                            typPricingSearch.SearchChangedQty(_typConnection)
                                            typPricing.LastPricingSearch = typPricingSearch.Clone
                                        Case eUOMType.Volume
                                            typPricingSearch.SearchQuantity = typCustomerOrder.GetTotalCubic(_typConnection)
                                            typPricingSearch.SearchChangedQty(_typConnection)
                                            typPricing.LastPricingSearch = typPricingSearch.Clone
                                        Case eUOMType.Quantity
                                            ' get qty
                                            typPricingSearch.SearchQuantity = typExtraCharge.ChargeQuantity
                                            typPricingSearch.SearchChangedQty(_typConnection)
                                            typPricing.LastPricingSearch = typPricingSearch.Clone
                                    End Select
                                End If
                                ' When the first charge's search fails, this branch is skipped, so
                                ' its ChargeTotal keeps the value it already had.
                                typExtraCharge.ChargeTotal = typPricingSearch.SearchQuantity * typPricingSearch.VariableValue
                                typExtraCharge.ChargeRate = typPricingSearch.VariableValue
                            End If
                            typPricing.SetPricingTableSearchSetting(aryPricingSearchSettings)
                            ' Clearing the flag means every later extra charge is searched with
                            ' its own UOM and the normal settings.
                            blnAppliesToTotalMustHaveBeenSet = False
                        Else
                            typExtraCharge.ChargeTotal = typPricingSearch.SearchQuantity * typPricingSearch.VariableValue
                            typExtraCharge.ChargeRate = typPricingSearch.VariableValue
                        End If
                        typExtraCharge.ChargeTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typExtraCharge.ChargeTotal, "Currency"))
                    End If
                    ' Overridden extra charges are summed at their stored ChargeTotal.
                    decTotalExtraCharges += typExtraCharge.ChargeTotal
                    typExtraCharge = Nothing
                Next
                ' The fuel levy is added after the other charges have been priced, and the extra
                ' charges are summed again so it counts in TotalExtraCharges and the tax below.
                typCustomerOrder.SubTotal = decLineTotal
                AddFuelLevyExtraCharge(typCustomerOrder)
                ' The running total from the pricing loop is discarded and rebuilt from the final
                ' array, which now includes any fuel levy.
                decTotalExtraCharges = 0
                For Each typExtraCharge As cls_CustomerOrderExtraCharges In typCustomerOrder.CustomerOrderExtraCharges
                    decTotalExtraCharges += typExtraCharge.ChargeTotal
                Next

                ' This is the same order object under a second name, so the assignments below
                ' update the caller's order.
                Dim typCustomerOrderToSet As cls_CustomerOrder = typCustomerOrder
                decTaxTotal = (decLineTotal + decTotalExtraCharges) * (_decTaxRate / 100)
                typCustomerOrderToSet.SubTotal = decLineTotal
                typCustomerOrderToSet.TotalExtraCharges = decTotalExtraCharges
                typCustomerOrderToSet.Tax = decTaxTotal
                typCustomerOrderToSet.SubTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typCustomerOrderToSet.SubTotal, "Currency"))
                typCustomerOrderToSet.TotalExtraCharges = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typCustomerOrderToSet.TotalExtraCharges, "Currency"))
                typCustomerOrderToSet.Tax = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typCustomerOrderToSet.Tax, "Currency"))
                typCustomerOrderToSet.TotalAmount = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typCustomerOrderToSet.SubTotal + typCustomerOrderToSet.TotalExtraCharges + typCustomerOrderToSet.Tax, "Currency"))
                typCustomerOrderToSet = Nothing
            End If
        Catch ex As Exception
            ' An exception is reported through the connection's handler and the order is left as
            ' far as it had got.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccessful = False
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Replaces the automatic Fuel Levy charge, priced on the charges that carry the fuel levy (and the subtotal when set).
    ''' </summary>
    Private Sub AddFuelLevyExtraCharge(ByVal typCustomerOrder As cls_CustomerOrder)
        Try
            Dim lstExtraCharges As List(Of cls_CustomerOrderExtraCharges)
            Dim dtePricingDate As Date = Today
            Dim decTotalCharges As Decimal
            Dim lstTypePricedChargeTypes As New List(Of Int64)
            ' The levy percentage comes from its own pricing code. Nothing is changed when that
            ' code is missing or no levy service code is configured.
            Dim typPricing As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lWMSFuelLevyPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters)
            If typPricing Is Nothing Or _lFuelLevyChargeID = 0 Then Return
            lstExtraCharges = typCustomerOrder.CustomerOrderExtraCharges.ToList
            ' Every extra charge is tagged with its service code's levy flag, and only the flagged
            ' charges' totals form the levy base.
            For Each typExtraCharge As cls_CustomerOrderExtraCharges In lstExtraCharges.ToList
                typExtraCharge._ApplyFuelLevy = clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, typExtraCharge.ChargeID, ReturnTypes.FlagField2)
                If typExtraCharge._ApplyFuelLevy Then decTotalCharges += typExtraCharge.ChargeTotal
            Next
            ' The pricing date is the delivery date, then the entry date, then today. A year of 1
            ' marks a date that was never set.
            If typCustomerOrder.DeliveryDate.Year > 1 Then
                dtePricingDate = typCustomerOrder.DeliveryDate
            ElseIf typCustomerOrder.DateEntered.Year > 1 Then
                dtePricingDate = typCustomerOrder.DateEntered
            Else
                dtePricingDate = Today
            End If
            Dim typPricingSearch As New cls_PricingSearch
            typPricingSearch = typPricing.AssignValuesToPricingCode(typCustomerOrder)
            typPricing.AssignToPricingSearch(typPricingSearch, dtePricingDate)
            typPricingSearch.SearchQuantity = decTotalCharges
            ' Example: flagged charges of 150 plus a subtotal of 50 make a base of 200. A returned
            ' value of 5 is treated as a percentage, giving a levy of 10.
            If _bApplyFuelLevyToSubtotal Then typPricingSearch.SearchQuantity += typCustomerOrder.SubTotal
            Dim eTrueFalseError As TrueFalseErrorType = typPricing.SearchPricingValues(typPricingSearch)
            Dim typCharge As cls_CustomerOrderExtraCharges
            If eTrueFalseError = TrueFalseErrorType.True Then
                typCharge = New cls_CustomerOrderExtraCharges
                With typCharge
                    Dim typParam = clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.ID, _lFuelLevyChargeID)
                    .ChargeID = _lFuelLevyChargeID
                    ' ChargeRate holds the unrounded levy amount itself, with ChargeQuantity 1, so
                    ' rate times quantity matches the total.
                    .ChargeRate = typPricingSearch.SearchQuantity * (typPricingSearch.VariableValue / 100)
                    .ChargeTotal = gcmlFunction.RoundNumber(typPricingSearch.SearchQuantity * (typPricingSearch.VariableValue / 100), -1)
                    .Description = typParam.Description
                    ._ChargeCode = typParam.Code
                    ._ChargeDesc = typParam.Description
                    .ChargeQuantity = 1
                    ._PricingCodeEnumValue = typPricing.eInternalPricingEnum
                    ._ServiceCodeTypeID = typParam.NumField2
                    ' Only automatic levy charges are removed before the new one is considered.
                    ' Manually overridden ones always stay.
                    lstExtraCharges.RemoveAll(Function(f) f.ChargeID = typCharge.ChargeID And
                                              f.ManualOverride = YesNoType.No)
                End With
                'Stops the addition of Fuel Luevy which has a 0 value, and also does not add it if one already exists which has been manually added or overridden. 
                If typCharge.ChargeTotal > 0 Then
                    ' The new levy is added only when it is above zero and no overridden levy
                    ' charge exists. When the search fails, the list is written back unchanged, so
                    ' an earlier automatic levy remains.
                    If lstExtraCharges.Where(Function(f) f.ChargeID = typCharge.ChargeID And
                                              f.ManualOverride = YesNoType.Yes).Count = 0 Then lstExtraCharges.Add(typCharge)
                End If
            End If
            typCustomerOrder.CustomerOrderExtraCharges = lstExtraCharges.ToArray
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when the order is priced by charge type as a whole. Each service code matched
    ''' against the order's charge type is added as an auto-populated extra charge, linked to that
    ''' charge type so Calculate can later remove it if the charge type changes.
    ''' </summary>
    Private Sub AddAutoExtraChargesFromChargeType(ByRef typCustomerOrder As cls_CustomerOrder, ByVal typPricing As clsNewPricingCodeVariables, ByVal bApplyChargeTypeToWholeOrder As Boolean)
        Try
            Dim lstServiceCodes As New List(Of Int64)
            If bApplyChargeTypeToWholeOrder = False Then Exit Sub

            If typPricing.GetAllMatchedCriteria(typCustomerOrder, enumPricingTableType.ChargeType, enumPricingTableType.ServiceCode, lstServiceCodes) Then
                For Each lServiceCodeID As Int64 In lstServiceCodes
                    AddRemoveOutwardsExtraCharge(typCustomerOrder, True, lServiceCodeID, enumWMSExtraChargePopulatedByContext.ChargeType, typCustomerOrder.ChargeTypeID)
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an extra charge for a service code only when that code has the flag checked first and
    ''' no charge with the same service code already exists, whether manual or automatic. The new
    ''' charge has quantity 1 and no UOM, so its rate and total come from the extra-charge pricing
    ''' loop in Calculate.
    ''' </summary>
    Private Function AddRemoveOutwardsExtraCharge(ByRef typCustomerOrder As cls_CustomerOrder, ByVal bAdd As Boolean, ByVal lServiceCodeID As Int64, ByVal eContext As enumWMSExtraChargePopulatedByContext, ByVal lContextLinkID As Int64) As Boolean
        Dim bSuccessful As Boolean = False
        Try
            Dim bFound As Boolean = False
            If Not clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.FlagField4) Then Exit Function
            If bAdd Then
                ' check it doesn't already exist
                For Each typOutwardsExtraCharge As cls_CustomerOrderExtraCharges In typCustomerOrder.CustomerOrderExtraCharges
                    If typOutwardsExtraCharge.ChargeID = lServiceCodeID Then
                        bFound = True
                        Exit For
                    End If
                Next
                If Not bFound Then
                    Dim typNewExtraCharge As New cls_CustomerOrderExtraCharges
                    With typNewExtraCharge
                        .ChargeID = lServiceCodeID
                        ._ChargeCode = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Code)
                        ._ChargeDesc = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Description)
                        .ChargeQuantity = 1
                        .AutoPopulated = YesNoType.Yes
                        .AutoPopulatedByContext = eContext
                        .AutoPopulatedLinkID = lContextLinkID
                        ' The order holds an array, so it is copied to a list, extended and
                        ' written back as a new array.
                        Dim lstCharges As List(Of cls_CustomerOrderExtraCharges) = typCustomerOrder.CustomerOrderExtraCharges.ToList
                        lstCharges.Add(typNewExtraCharge)
                        typCustomerOrder.CustomerOrderExtraCharges = lstCharges.ToArray
                    End With

                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccessful
    End Function

    ''' <summary>
    ''' Adds the configured EPG charge once, and only for customers that require it. Nothing happens
    ''' when no charge is configured or the order already has a charge with that service code. The
    ''' result is False only when an exception occurs.
    ''' </summary>
    Private Function AddEPGExtraCharge(ByVal typCustomerOrder As cls_CustomerOrder) As Boolean
        Try
            If typCustomerOrder.Customer.RequireEPGFlag <> YesNoType.Yes Then Return True
            Dim bFound As Boolean = False
            Dim lEPGExtrachargeID As Long = _typCustomerOrderDefaults.GetValue_DefaultValue("EPG_EXTRA_CHARGE")
            Dim lFirstUOM As Long = CLng(clsParamVar.GetNumericValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, CStr(lEPGExtrachargeID), ReturnTypes.NumField2, False, False))
            If lEPGExtrachargeID = 0 Then Return True
            For Each typExtraCharge As cls_CustomerOrderExtraCharges In typCustomerOrder.CustomerOrderExtraCharges
                If typExtraCharge.ChargeID = lEPGExtrachargeID Then
                    bFound = True
                    Exit For
                End If
            Next

            If bFound Then Return True
            Dim typNew As New cls_CustomerOrderExtraCharges
            typNew.ChargeID = lEPGExtrachargeID
            ' The UOM is taken from the service code's second numeric field, so the pricing loop
            ' searches with that UOM.
            typNew.ChargeUOMID = lFirstUOM ' Get the 1st uom for the charge
            typNew._ChargeCode = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lEPGExtrachargeID, ReturnTypes.Code)
            typNew._ChargeDesc = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lEPGExtrachargeID, ReturnTypes.Description)
            typNew.ChargeQuantity = 1
            typNew.AutoPopulated = YesNoType.Yes

            ' ReDim Preserve grows the array by one and keeps the existing charges, and the new
            ' charge goes into the added last slot.
            ReDim Preserve typCustomerOrder.CustomerOrderExtraCharges(typCustomerOrder.CustomerOrderExtraCharges.Length)
            typCustomerOrder.CustomerOrderExtraCharges(typCustomerOrder.CustomerOrderExtraCharges.Length - 1) = typNew
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reached from Calculate only when batch charging is enabled, in place of all the line and
    ''' extra-charge pricing.
    ''' </summary>
    Private Function CalculateBatches() As Boolean
        Dim bSuccessful As Boolean = False
        Return bSuccessful
    End Function

#End Region

End Class
End Namespace
