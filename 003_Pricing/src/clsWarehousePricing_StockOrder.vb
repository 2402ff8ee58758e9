' Prices a warehouse stock order in place. The constructor reads the tax rate, the pricing and
' stock-order defaults and the fuel-levy settings once. Calculate then prices each order line,
' applies minimum charges, refreshes the auto-populated extra charges, prices every extra charge,
' adds a fuel levy and rolls up the subtotal, extra charges, tax and total. The private helpers
' run in a fixed order inside Calculate: stale charge-type charges are removed,
' AddAutoExtraChargesFromChargeType adds current ones through AddRemoveInwardsExtraCharge, all
' extra charges are priced, and AddFuelLevyExtraCharge works last from the priced subtotal and
' charges. The order's extra-charge array is replaced with a new array each time it changes, not
' resized. A plain rate holder for consignment lines sits alongside.
#Region "Imports"
Imports CentralHandlerLibrary
Imports DBConnector
Imports DBStructure
Imports ICS_Enums
Imports ManageParameters
Imports Mod_Common
#End Region

Namespace Pricing
''' <summary>
''' One instance is bound to one pricing code and one connection, and all settings it reads in the
''' constructor are reused by every Calculate call on it.
''' </summary>
Public Class clsWarehousePricing_StockOrder
    Implements IStockOrderPricingInterface

#Region "Variables / Properties"
    ''' <summary>
    ''' Pricing code searched for the order's lines and extra charges; when it is zero, Calculate
    ''' returns False without pricing anything.
    ''' </summary>
    Private _lPricingCodeID As Long = 0
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Tax rate held as a percentage; Calculate divides it by 100, so a value of 10 gives tax of
    ''' 0.10 times the subtotal plus the extra charges.
    ''' </summary>
    Private _decTaxRate As Decimal = 0

    ''' <summary>
    ''' Defaults from the pricing group, read for the whole-document minimum flag, the fuel-levy
    ''' settings and the document-pricing switch.
    ''' </summary>
    Private _typPricingDefaults As DBStructure.clsDefaultValueVar
    ''' <summary>
    ''' Defaults from the stock-order group, read to decide whether missing line or extra-charge
    ''' rates fail the calculation.
    ''' </summary>
    Private _typStockOrderDefault As DBStructure.clsDefaultValueVar
    ''' <summary>
    ''' When True, a line below its minimum is not raised on its own; instead the largest unmet line
    ''' minimum is applied once, against the whole subtotal.
    ''' </summary>
    Private _bApplyMinToWhole As Boolean = False
    ''' <summary>
    ''' When True, the fuel levy base also includes the order subtotal, not only the extra charges
    ''' flagged for the levy.
    ''' </summary>
    Private _bApplyFuelLevyToSubtotal As Boolean = False
    ''' <summary>
    ''' Pricing code searched to find the fuel levy percentage.
    ''' </summary>
    Private _lWMSFuelLevyPricingCodeID As Long = 0
    ''' <summary>
    ''' Service code used for the fuel levy extra charge; zero turns the levy off.
    ''' </summary>
    Private _lFuelLevyChargeID As Long

#End Region


    ''' <summary>
    ''' Any failure while reading settings goes to the error handler, and fields not yet reached
    ''' keep their declared starting values.
    ''' </summary>
    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _lPricingCodeID = lPricingCodeID

            _decTaxRate = clsTax.GetDefaultTaxRate(_typConnection)

            _typPricingDefaults = New clsDefaultValueVar(typConnection, "PRICING")
            _typStockOrderDefault = New clsDefaultValueVar(typConnection, "STOCK_ORDER")
            ' Yes/no settings are stored as values and compared with this connection's yes value
            ' rather than parsed as Booleans.
            _bApplyMinToWhole = _typPricingDefaults.GetValue_DefaultValue("WMS_APPLY_MIN_TO_DOC") = clsYesNoVar.Yes(typConnection)
            _bApplyFuelLevyToSubtotal = _typPricingDefaults.GetValue_DefaultValue("APPLY_WMS_FUEL_LEVY_TO_STOCKORDER_SUBTOTAL") = clsYesNoVar.Yes(typConnection)
            _lWMSFuelLevyPricingCodeID = _typPricingDefaults.GetValue_DefaultValue("WMS_FUEL_LEVY_PRICING")
            _lFuelLevyChargeID = clsClientPreferences.GetClientPrefDefaultID("FUEL_LEVY_CHARGE", typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

#Region "Calculation Methods"

#Region "Calculate"

    ''' <summary>
    ''' Returns True when pricing finished acceptably. Returns False for orders in the refused
    ''' financial statuses, for a zero pricing code, a null order, a pricing code that cannot be
    ''' loaded, an order with no lines, a required rate that was not found, or an exception. When
    ''' document pricing is disabled, returns True and changes nothing.
    ''' </summary>
    Public Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean Implements IStockOrderPricingInterface.Calculate

        Dim bRecalculateOk As Boolean = False

        Try
            ' An order whose financial status matches any of these five status parameter entries
            ' is refused: the message is logged with the current stack trace and nothing is
            ' priced.
            If (New List(Of Long) From {
                clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 6, ReturnTypes.NumField1, False),
                clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 5, ReturnTypes.NumField1, False),
                clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 3, ReturnTypes.NumField1, False),
                clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 4, ReturnTypes.NumField1, False),
                clsParamVar.GetID(_typConnection, "STOCK_ORDER_FIN_STATUS", 7, ReturnTypes.NumField1, False)
                }.Contains(typStockOrder.FinancialStatusID)) Then

                Dim strError As String = _typConnection.chlHandler.GetMLMessage("clsWarehousePricing_StockOrder_1", {})
                _typConnection.chlHandler.LogError(Reflection.MethodBase.GetCurrentMethod().Name, strError & Environment.NewLine & Environment.NewLine & Environment.StackTrace.ToString)
                Return False
            End If

            If _lPricingCodeID = 0 Then Exit Try
            If typStockOrder Is Nothing Then Exit Try

            ' Both sides go through Val, so the two IDs compare as numbers; with document pricing
            ' disabled the order is left untouched but reported as successful.
            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", clsDefaultValueVar.EnumReturnValue.ID)) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                bRecalculateOk = True
                Exit Try
            End If

            Dim typNewPricing As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)

            If typNewPricing Is Nothing Then Exit Try

            Dim enumReturn As TrueFalseErrorType = TrueFalseErrorType.False
            Dim decSubTotal As Decimal = 0
            Dim decTotalExtraCharges As Decimal = 0
            Dim decTotalTax As Decimal = 0
            Dim typPricingSearch As cls_PricingSearch
            Dim enumPricingEffectiveSearchSettings As clsPricingEffectiveDate.EnumSearchSettings() = {}

            Dim decAggregateMiniTotal As Decimal = 0
            Dim lAggregateMiniChargeLineNo As Integer = -1
            Dim bApplyChargeTypeToWholeOrder As Boolean = False

            ' Whole-order charge-type pricing is only considered when the pricing code uses a
            ' charge-type table and the order's charge type has the feature flag set.
            If typNewPricing(enumPricingTableType.ChargeType) = True Then
                bApplyChargeTypeToWholeOrder = clsParamVar.GetFlag(_typConnection, "CHARGE_TYPE_FEATURES", ReturnTypes.NumField1, typStockOrder.ChargeTypeID, ReturnTypes.FlagField1, False)
            End If

            If bApplyChargeTypeToWholeOrder Then
                'Charge type specified, but Customer specific pricing is good to go. 
                Dim lMatchedProductGroups As New List(Of Long)
                ' If any product group is matched together with the charge type, the
                ' customer-specific product-group pricing takes over and the lines are priced
                ' normally.
                typNewPricing.GetAllMatchedCriteria(typStockOrder, enumPricingTableType.ChargeType, enumPricingTableType.ProductGroup, lMatchedProductGroups)

                If lMatchedProductGroups.Where(Function(x) x > 0).Count > 0 Then
                    bApplyChargeTypeToWholeOrder = False
                End If
            End If

            'Check for lines and determine if they need recalc to just proceed with successful calc
            If typStockOrder.StockOrderLines Is Nothing Then
                ' An empty array lets the line loop run zero times instead of failing on Nothing;
                ' with no lines the result starts as False, but extra charges and totals are still
                ' priced.
                ReDim typStockOrder.StockOrderLines(-1)
            End If
            'Proceed if lines are present
            bRecalculateOk = typStockOrder.StockOrderLines.Count > 0

            ' Lines not manually overridden are repriced; overridden lines keep their LineTotal
            ' but still count in the subtotal.
            For i As Integer = 0 To typStockOrder.StockOrderLines.Count - 1
                Dim typLine As cls_StockOrderLine = typStockOrder.StockOrderLines(i)

                If typLine.ManualOverride <> YesNoType.Yes Then

                    typLine._ServiceUOMType = clsCommonFunctions.GetUOMType(_typConnection, typLine.ServiceUOMID)

                    '1959
                    If bApplyChargeTypeToWholeOrder Then
                        ' In whole-order charge-type mode, no rate search is made for a line; it
                        ' is priced from a new empty search object, and the charges come from the
                        ' charge type's extra charges instead.
                        typPricingSearch = New cls_PricingSearch
                    Else
                        ' When a line has no service UOM, the principal's default charging UOM for
                        ' this warehouse and product group is used if one is set; if there is no
                        ' principal default, the product UOM's alternate UOM is used.
                        Dim typPrincipalDefault As cls_PrincipalDefault = clsPrincipalDefault.GetPrincipalDefault(typStockOrder.PrincipalID, typStockOrder.WarehouseID, typLine._ProductGroupID, _typConnection)
                        If typLine.ServiceUOMID = 0 And typPrincipalDefault.ID > 0 Then
                            If typPrincipalDefault.StockOrderChargingUOM > 0 Then
                                typLine.ServiceUOMID = typPrincipalDefault.StockOrderChargingUOM
                                typLine._ServiceUOMType = clsCommonFunctions.GetUOMType(_typConnection, typLine.ServiceUOMID)
                            End If
                        ElseIf typLine.ServiceUOMID = 0 Then
                            Dim objProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                            typLine.ServiceUOMID = objProdAltUOM.UOMID
                            typLine._ServiceUOMType = clsCommonFunctions.GetUOMType(_typConnection, typLine.ServiceUOMID)
                        End If

                        'Update Quantities 
                        Select Case typLine._ServiceUOMType
                            Case eUOMType.Volume
                                ' Volume lines start from the ordered or the received quantity,
                                ' depending on the order's status. A service quantity already set
                                ' to some other non-zero value is kept. Example: 4 ordered items
                                ' whose UOM gives a GetVolume of 0.5 produce a service quantity of
                                ' 2.
                                If typStockOrder.StatusQuantity(_typConnection, -1) = "QtyOrdered" Then
                                    If typLine.ServiceQuantity = typLine.QtyOrdered Or typLine.ServiceQuantity = 0 Then
                                        Dim objProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                                        typLine.ServiceQuantity = typLine.QtyOrdered * objProdAltUOM.GetVolume
                                    End If
                                Else
                                    If typLine.ServiceQuantity = typLine.QtyReceived Or typLine.ServiceQuantity = 0 Then
                                        Dim objProdAltUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                                        typLine.ServiceQuantity = typLine.QtyReceived * objProdAltUOM.GetVolume
                                    End If
                                End If
                            Case Else
                                ' Other UOM types convert the base quantity from the product UOM
                                ' into service UOM units and round up to whole service units.
                                Dim typLineUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(typLine.ProductUOMID, _typConnection)
                                Dim typServiceUOM As cls_ProdAltUOM = clsProdAltUOM.GetProdAltUOM(_typConnection, typStockOrder.PrincipalID, typLine.ProductID, typLine.ServiceUOMID)

                                If typStockOrder.StatusQuantity(_typConnection, -1) = "QtyOrdered" Then
                                    typLine.ServiceQuantity = typLine.QtyOrdered
                                Else
                                    typLine.ServiceQuantity = typLine.QtyReceived
                                End If

                                If typServiceUOM.ConversionQty > 0 Then
                                    ' Example: 25 units with a product UOM conversion of 1 and a
                                    ' service UOM conversion of 12 give 25 × 1 / 12 = 2.083,
                                    ' rounded up to 3. A service UOM without a positive conversion
                                    ' keeps the unconverted quantity.
                                    Dim decMultiplier As Decimal = (CDec(typLine.ServiceQuantity) * typLineUOM.ConversionQty) / typServiceUOM.ConversionQty
                                    decMultiplier = System.Math.Ceiling(decMultiplier)
                                    typLine.ServiceQuantity = decMultiplier
                                End If
                        End Select

                        ' A service code that carries its own pricing code is priced from that
                        ' code; otherwise this line is searched in the order's pricing code.
                        Dim lServicePriceCode As Long = Val(clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, typLine.ServiceID, ReturnTypes.NumField1, False, False))

                        If lServicePriceCode > 0 Then
                            Dim typServicePricingVars As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lServicePriceCode, _typConnection.chlHandler, _typConnection.prmParameters, False)
                            typPricingSearch = typServicePricingVars.AssignValuesToPricingCode(typStockOrder, i)
                            typPricingSearch.SearchQuantity = typLine.ServiceQuantity
                            typServicePricingVars.AssignToPricingSearch(typPricingSearch, typStockOrder.OrderDate, enumPricingTableType.None)
                            enumReturn = typServicePricingVars.SearchPricingValues(typPricingSearch, True, True, False)
                        Else
                            typPricingSearch = typNewPricing.AssignValuesToPricingCode(typStockOrder, i)
                            typPricingSearch.SearchQuantity = typLine.ServiceQuantity
                            typNewPricing.AssignToPricingSearch(typPricingSearch, typStockOrder.OrderDate, enumPricingTableType.None)
                            enumReturn = typNewPricing.SearchPricingValues(typPricingSearch, True, True, False)
                        End If

                        ' A failed line search fails the calculation unless the stock-order
                        ' setting allows orders without line rates.
                        If enumReturn <> TrueFalseErrorType.[True] Then
                            If _typStockOrderDefault.GetValue_DefaultValue("SO_DO_NOT_REQUIRE_LINES_CALC") = clsYesNoVar.Yes(_typConnection) Then
                                bRecalculateOk = True
                            Else
                                bRecalculateOk = False
                            End If
                        End If
                    End If

                    ' Tax is not kept per line; it is worked out once, on the order totals.
                    typLine.Tax = 0
                    typLine.UnitCost = typPricingSearch.VariableValue
                    typLine.ServiceRate = typPricingSearch.VariableValue
                    typLine.LineTotal = typLine.ServiceQuantity * typPricingSearch.VariableValue

                    ' Example with whole-document minimums on: lines of 5 and 8 against minimums
                    ' of 20 and 15 record only the 20, on the first line. With them off, each line
                    ' is raised to its own minimum, giving 20 and 15.
                    If typLine.LineTotal < typPricingSearch.MinimumValue And _bApplyMinToWhole = True Then
                        If decAggregateMiniTotal < typPricingSearch.MinimumValue Then
                            decAggregateMiniTotal = typPricingSearch.MinimumValue
                            lAggregateMiniChargeLineNo = i
                        End If
                    ElseIf typLine.LineTotal < typPricingSearch.MinimumValue And _bApplyMinToWhole = False Then
                        typLine.LineTotal = typPricingSearch.MinimumValue
                    End If
                    ' The value passes through the currency formatter and back, so each line total
                    ' is at currency precision before it is added to the subtotal.
                    typLine.LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber((typLine.LineTotal), "Currency"), -1)
                End If
                decSubTotal += typLine.LineTotal

                typLine = Nothing
            Next

            ' The single highest unmet minimum is compared with the whole subtotal, and any
            ' shortfall is added to the line that carried it. Example: a subtotal of 13 against a
            ' minimum of 20 adds 7 to that line and makes the subtotal 20; a subtotal of 25 adds
            ' nothing.
            If _bApplyMinToWhole = True And decAggregateMiniTotal > 0 Then
                Dim decMinDifference As Decimal = 0
                If decSubTotal < decAggregateMiniTotal Then
                    decMinDifference = decAggregateMiniTotal - decSubTotal
                    decSubTotal = decAggregateMiniTotal
                End If
                With typStockOrder.StockOrderLines(lAggregateMiniChargeLineNo)
                    .LineTotal += decMinDifference
                    .LineTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber((.LineTotal), "Currency"), -1)
                End With
            End If

            'We'll check extra charges that need delete them.
            If typStockOrder.StockOrderExtraCharges Is Nothing Then ReDim typStockOrder.StockOrderExtraCharges(-1)
            ' A list copy lets entries be removed while walking backwards, so the indexes still to
            ' be visited stay valid; the array is replaced afterwards.
            Dim lstOrderExtraCharges As List(Of cls_StockOrderExtraCharges) = typStockOrder.StockOrderExtraCharges.ToList

            For i As Integer = lstOrderExtraCharges.Count - 1 To 0 Step -1

                Dim typExtraCharges As cls_StockOrderExtraCharges = lstOrderExtraCharges(i)

                If typExtraCharges.AutoPopulated = YesNoType.Yes Then
                    ' An auto-populated charge-type charge is dropped when it is linked to a
                    ' different charge type, or when the order has a charge type but whole-order
                    ' charge-type pricing is off; manual charges and charges added in other
                    ' contexts stay.
                    If typExtraCharges.AutoPopulatedByContext = enumWMSExtraChargePopulatedByContext.ChargeType AndAlso (typExtraCharges.AutoPopulatedLinkID <> typStockOrder.ChargeTypeID Or typStockOrder.ChargeTypeID > 0 And bApplyChargeTypeToWholeOrder = False) Then
                        lstOrderExtraCharges.RemoveAt(i)
                    End If
                End If
                typExtraCharges = Nothing
            Next

            typStockOrder.StockOrderExtraCharges = lstOrderExtraCharges.ToArray

            'Auto charge for specified charge type
            AddAutoExtraChargesFromChargeType(typStockOrder, typNewPricing, bApplyChargeTypeToWholeOrder)
            ' One search object, built from the order with index 0, is reused for every extra
            ' charge; each charge sets its own quantity and lookup keys before its search.
            typPricingSearch = typNewPricing.AssignValuesToPricingCode(typStockOrder, 0)
            'Just account for all Extra Charges which will include manually added charges
            Dim bIsFirstCharge As Boolean = True

            ' Manually overridden charges keep their totals and are only added to the sum.
            For i As Integer = 0 To typStockOrder.StockOrderExtraCharges.Count - 1
                Dim typExtraCharges As cls_StockOrderExtraCharges = typStockOrder.StockOrderExtraCharges(i)
                If typExtraCharges.ManualOverride <> YesNoType.Yes Then
                    '1959
                    Dim lExtraChargesPriceCode As Long = Val(clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, typExtraCharges.ChargeID, ReturnTypes.NumField1, False, False))
                    Dim typNextPricing As clsNewPricingCodeVariables
                    If lExtraChargesPriceCode > 0 Then
                        Dim typServicePricingVars As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lExtraChargesPriceCode, _typConnection.chlHandler, _typConnection.prmParameters, False)
                        typServicePricingVars.AssignValuesToPricingCode(typStockOrder, 0)
                        typNextPricing = typServicePricingVars
                    Else
                        typNextPricing = typNewPricing
                    End If

                    ' The charge's product group, UOM and service code become the search keys, so
                    ' each charge is matched against its own rate row.
                    typNextPricing.SetPricingTableID(enumPricingTableType.ProductGroup, typExtraCharges.ProductGroupID)
                    typNextPricing.SetPricingTableID(enumPricingTableType.UnitOfMeasure, typExtraCharges.ChargeUOMID)
                    typNextPricing.SetPricingTableID(enumPricingTableType.ServiceCode, typExtraCharges.ChargeID)

                    ' ChargeQuantity goes through gcmlFunction.GetValue with the same -1 argument
                    ' used elsewhere in this code before it becomes the search quantity.
                    typPricingSearch.SearchQuantity = gcmlFunction.GetValue(typExtraCharges.ChargeQuantity, -1)

                    typNextPricing.AssignToPricingSearch(typPricingSearch, typStockOrder.OrderDate, enumPricingTableType.None)

                    If bIsFirstCharge Then
                        ' For the first priced charge only, the current search settings are saved
                        ' and the UOM key is left out of the search, so a rate row is found
                        ' whatever UOM it is defined in; the saved settings are restored once that
                        ' charge is priced.
                        enumPricingEffectiveSearchSettings = typNextPricing.TableSearchSettings.ToArray
                        typNextPricing.SetPricingTableSearchSetting(enumPricingTableType.UnitOfMeasure, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                    End If

                    enumReturn = typNextPricing.SearchPricingValues(typPricingSearch, False, False, False)

                    If enumReturn <> TrueFalseErrorType.[True] Then
                        ' A missing extra-charge rate fails the calculation only when the
                        ' stock-order setting requires one.
                        If _typStockOrderDefault.GetValue_DefaultValue("REQUIRE_EXTRA_CHARGE_RATE") = clsYesNoVar.Yes(_typConnection) Then bRecalculateOk = False
                    End If

                    'Price the extra charge based upon the time UOM.
                    If bIsFirstCharge Then

                        'Get the calculated matched value
                        If enumReturn = TrueFalseErrorType.[True] Then
                            Dim lTimeUOMMatchID As Long = 0
                            ' The UOM of the matched rate row becomes the charge's UOM and decides
                            ' the quantity: weight and volume take the whole order's totals,
                            ' quantity takes the charge's own quantity. SearchChangedQty is called
                            ' with the new quantity, and a copy of the search is kept as the
                            ' pricing code's last search.
                            If typNextPricing.GetMatchedTableID(enumPricingTableType.UnitOfMeasure, typPricingSearch, lTimeUOMMatchID) Then
                                If lTimeUOMMatchID > 0 Then

                                    typExtraCharges.ChargeUOMID = lTimeUOMMatchID

                                    Select Case clsCommonFunctions.GetUOMType(_typConnection, lTimeUOMMatchID)
                                        Case eUOMType.Weight
                                            typPricingSearch.SearchQuantity = typStockOrder.GetTotalWeight(_typConnection)
                                            typPricingSearch.SearchChangedQty(_typConnection)
                                            typNextPricing.LastPricingSearch = typPricingSearch.Clone

                                        Case eUOMType.Volume
                                            'We're basing the search on total cubic from the stock order itself.
                                            typPricingSearch.SearchQuantity = typStockOrder.GetTotalCubic(_typConnection)
                                            typPricingSearch.SearchChangedQty(_typConnection)
                                            typNextPricing.LastPricingSearch = typPricingSearch.Clone

                                        Case eUOMType.Quantity
                                            'Pick up quantity available.
                                            typPricingSearch.SearchQuantity = typExtraCharges.ChargeQuantity
                                            typPricingSearch.SearchChangedQty(_typConnection)
                                            typNextPricing.LastPricingSearch = typPricingSearch.Clone
                                    End Select
                                End If
                            End If

                            ' Example: a total order weight of 250 at a rate of 0.40 gives a
                            ' charge of 100.
                            typExtraCharges.ChargeTotal = typPricingSearch.SearchQuantity * typPricingSearch.VariableValue
                            typExtraCharges.ChargeRate = typPricingSearch.VariableValue

                        End If
                        ' Restores the settings saved before the UOM key was left out, so later
                        ' charges search on their UOM as well.
                        typNextPricing.SetPricingTableSearchSetting(enumPricingEffectiveSearchSettings)
                        bIsFirstCharge = False

                        'Calc other charge line.
                    Else

                        ' Later charges are priced as their own charge quantity times the rate
                        ' found for them.
                        typExtraCharges.ChargeTotal = typPricingSearch.SearchQuantity * typPricingSearch.VariableValue
                        typExtraCharges.ChargeRate = typPricingSearch.VariableValue

                    End If
                    ' Each priced charge total is brought to currency precision before it is
                    ' summed.
                    typExtraCharges.ChargeTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber((typExtraCharges.ChargeTotal), "Currency"), -1)

                End If
                ' Overridden and priced charges alike count toward the running extra-charge sum.
                decTotalExtraCharges += typExtraCharges.ChargeTotal

                typExtraCharges = Nothing

            Next

            ' The fuel levy is added after the other extra charges have been priced, and the extra
            ' charges are summed again so it counts in TotalExtraCharges and the tax worked out below.
            typStockOrder.SubTotal = decSubTotal
            ' SubTotal is written before this call because AddFuelLevyExtraCharge reads it when
            ' the levy also applies to the subtotal.
            AddFuelLevyExtraCharge(typStockOrder)
            decTotalExtraCharges = 0
            For Each typExtraCharges As cls_StockOrderExtraCharges In typStockOrder.StockOrderExtraCharges
                decTotalExtraCharges += typExtraCharges.ChargeTotal
            Next

            With typStockOrder
                ' Tax uses the summed subtotal and extra charges before they are brought to
                ' currency precision. Example: 200 plus 50 at a rate of 10 gives tax of 25.
                decTotalTax = (decSubTotal + decTotalExtraCharges) * (_decTaxRate / 100)

                .SubTotal = decSubTotal
                .TotalExtraCharges = decTotalExtraCharges
                .Tax = decTotalTax
                .SubTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"), -1)
                .TotalExtraCharges = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"), -1)
                .Tax = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"), -1)
                ' The total is built from the parts already at currency precision, so it matches
                ' their sum as shown.
                .TotalAmount = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.SubTotal + .TotalExtraCharges + .Tax, "Currency"), -1)
            End With

        Catch ex As Exception
            ' Any exception is passed to the error handler and the calculation reports failure,
            ' though changes made to the order so far stay.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            bRecalculateOk = False
        End Try
        Return bRecalculateOk

    End Function

#End Region

#Region "AddAutoExtraChargesFromChargeType"
    ''' <summary>
    ''' Does nothing unless whole-order charge-type pricing is on. Otherwise every service code
    ''' matched with the order's charge type is offered as an auto-populated extra charge linked to
    ''' that charge type, so Calculate can remove it later if the charge type changes.
    ''' </summary>
    Private Sub AddAutoExtraChargesFromChargeType(ByRef typStockOrder As cls_StockOrder,
                                                  ByVal typPricing As clsNewPricingCodeVariables,
                                                  ByVal bApplyChargeTypeToWholeOrder As Boolean)
        Try
            Dim lList As New List(Of Long)
            If bApplyChargeTypeToWholeOrder = False Then Exit Sub

            If typPricing.GetAllMatchedCriteria(typStockOrder, enumPricingTableType.ChargeType, enumPricingTableType.ServiceCode, lList) = True Then
                For Each lServiceCodeID In lList
                    AddRemoveInwardsExtraCharge(typStockOrder, True, lServiceCodeID, enumWMSExtraChargePopulatedByContext.ChargeType, typStockOrder.ChargeTypeID)
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub
#End Region

#Region "AddRemoveInwardsExtraCharge"
    ''' <summary>
    ''' Adds a charge only when the service code's first flag is set and no charge with that service
    ''' code is already on the order, so repeated calculations do not add duplicates; with bAdd
    ''' False nothing is changed.
    ''' </summary>
    Private Function AddRemoveInwardsExtraCharge(ByRef typStockOrder As cls_StockOrder,
                                                 ByVal bAdd As Boolean,
                                                 ByVal lServiceCodeID As Long,
                                                 ByVal eContext As enumWMSExtraChargePopulatedByContext,
                                                 ByVal lContextLinkID As Long) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim bFound As Boolean = False
            If clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.FlagField1, False) = False Then Exit Try

            If bAdd = True Then

                For Each orderExtraCharge In typStockOrder.StockOrderExtraCharges
                    If orderExtraCharge.ChargeID = lServiceCodeID Then
                        bFound = True : Exit For
                    End If
                Next

                If bFound = False Then
                    Dim inwardsExtraCharge As New cls_StockOrderExtraCharges
                    inwardsExtraCharge.ChargeID = lServiceCodeID
                    inwardsExtraCharge._ChargeCode = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Code, False, False)
                    inwardsExtraCharge._ChargeDesc = clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Description, False, False)
                    ' New auto charges start at quantity 1 and carry their context and link ID,
                    ' which Calculate checks when deciding whether to drop them.
                    inwardsExtraCharge.ChargeQuantity = 1D
                    inwardsExtraCharge.AutoPopulated = YesNoType.Yes
                    inwardsExtraCharge.AutoPopulatedByContext = eContext
                    inwardsExtraCharge.AutoPopulatedLinkID = lContextLinkID
                    ' The array is rebuilt with the new charge at the end, so it is priced in the
                    ' extra-charge loop that follows.
                    Dim lstReturn As List(Of cls_StockOrderExtraCharges) = typStockOrder.StockOrderExtraCharges.ToList
                    lstReturn.Add(inwardsExtraCharge)
                    typStockOrder.StockOrderExtraCharges = lstReturn.ToArray
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bResult
    End Function
#End Region

#Region "AddFuelLevyExtraCharge"
    ''' <summary>
    ''' Works out the fuel levy as a percentage of the extra charges flagged for the levy, plus the
    ''' subtotal when that setting is on, and keeps at most one automatic levy line on the order.
    ''' Errors go to the error handler.
    ''' </summary>
    Private Sub AddFuelLevyExtraCharge(typStockOrder As cls_StockOrder)
        Try
            Dim dtmCurrentDate As Date = Today
            Dim decTotalForFuelLevy As Decimal
            Dim lStockOrderPrincipals As New List(Of Long)

            Dim lstReturn As List(Of cls_StockOrderExtraCharges)

            Dim typPricingCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lWMSFuelLevyPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)

            ' Without a levy pricing code or a levy service code, no levy line is added or
            ' removed.
            If typPricingCode Is Nothing Or _lFuelLevyChargeID = 0 Then Exit Sub

            lstReturn = typStockOrder.StockOrderExtraCharges.ToList

            For Each orderExtraCharge In lstReturn
                ' The service code's second flag marks charges that attract the levy; the flag is
                ' stored on each charge as it is read.
                orderExtraCharge._ApplyFuelLevy = clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, orderExtraCharge.ChargeID, ReturnTypes.FlagField2, False)
                If orderExtraCharge._ApplyFuelLevy Then
                    decTotalForFuelLevy += orderExtraCharge.ChargeTotal
                End If
            Next

            Dim typPS As New cls_PricingSearch
            typPS = typPricingCode.AssignValuesToPricingCode(typStockOrder, 0)
            typPricingCode.AssignToPricingSearch(typPS, typStockOrder.OrderDate, enumPricingTableType.None)
            typPS.SearchQuantity = decTotalForFuelLevy
            ' Example: flagged charges of 40 plus a subtotal of 160 at a levy rate of 5 give 200 ×
            ' 5 / 100 = 10.
            If _bApplyFuelLevyToSubtotal = True Then typPS.SearchQuantity += typStockOrder.SubTotal

            ' When the levy rate search fails, any existing levy lines are left as they are.
            If typPricingCode.SearchPricingValues(typPS, True, True, False) = TrueFalseErrorType.[True] Then

                Dim typFuelLevyCharge As New cls_StockOrderExtraCharges
                Dim typParam As cls_Param = clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.ID, _lFuelLevyChargeID, False)
                typFuelLevyCharge.ChargeID = _lFuelLevyChargeID
                ' ChargeRate holds the levy amount before rounding and ChargeTotal the rounded
                ' amount, on a quantity of 1.
                typFuelLevyCharge.ChargeRate = typPS.SearchQuantity * (typPS.VariableValue / 100)
                typFuelLevyCharge.ChargeTotal = gcmlFunction.RoundNumber(typPS.SearchQuantity * (typPS.VariableValue / 100), -1)
                typFuelLevyCharge._ChargeCode = typParam.Code
                typFuelLevyCharge._ChargeDesc = typParam.Description
                typFuelLevyCharge.ChargeQuantity = 1D
                'Clear any existing Fuel Levy lines.
                lstReturn.RemoveAll(Function(typExtraCharge) typExtraCharge.ChargeID = typFuelLevyCharge.ChargeID And typExtraCharge.ManualOverride = YesNoType.No)
                'Add FLOC 
                If typFuelLevyCharge.ChargeTotal > 0 Then
                    ' A manually overridden levy line is kept and blocks the new one. A levy of
                    ' zero or less leaves the order with no automatic levy line, because the old
                    ' automatic lines were already removed.
                    If (From z In lstReturn Where z.ChargeID = typFuelLevyCharge.ChargeID And z.ManualOverride = YesNoType.Yes).Count = 0 Then
                        lstReturn.Add(typFuelLevyCharge)
                    End If

                End If
            End If

            ' The order receives the rebuilt list whether or not a levy line was added.
            typStockOrder.StockOrderExtraCharges = lstReturn.ToArray

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Sub

#End Region

#End Region

End Class

#Region "cls_ConsignmentLineRate"
''' <summary>
''' Holds a consignment line's weight, weight limit and rate as plain public fields.
''' </summary>
Public Class cls_ConsignmentLineRate
    Public ConsignmentLineID As Long
    Public LineNumber As String
    Public Weight As Decimal
    Public WeightLimit As Decimal
    Public Rate As Decimal
End Class
#End Region
End Namespace
