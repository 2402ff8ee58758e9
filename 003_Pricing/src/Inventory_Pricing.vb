' Works out sale prices for inventory lines by trying pricing rules in the priority order loaded
' at construction. Each rule fills a cls_PricingSearch with customer, product, unit, date and
' quantity and asks the pricing tables for a fixed or variable value. GetPrice runs the rules
' through ProcessPriceRule until one finds a unit price, then applies any group percentage
' discount gathered on the way. GetBestSalesOrderPricing prices a whole order, caching each rule's
' price per product, and compares the cheapest normal total with the total under available sales
' promotions. Errors go to the connection's handler, and the partly filled result is returned.
Imports DBConnector
Imports DBStructure
Imports Pricing
Imports CustomerProductCosting
Imports PromoPrice
Imports ManageParameters

Namespace Pricing
''' <summary>
''' Each instance is bound to one connection and caches the rule order, pricing settings and result
''' precision at construction, so the constructor must succeed before any pricing call gives
''' meaningful results.
''' </summary>
Public Class Inventory_Pricing

    Private _lPriceLevelID_ListPrice As Long
    ''' <summary>
    ''' Product price level engine used for the ProductPriceLevel and ListPrice rules, and by volume
    ''' pricing to get the base price that its percentage discounts.
    ''' </summary>
    Private _typProductPricing As Pricing.ProductPricing

    Private Const _sOrderByField As String = "###ORDERBYFIELD###"
    ''' <summary>
    ''' Rule order read once in the constructor. GetPrice stops at the first rule in this array that
    ''' reports a price, while GetBestSalesOrderPricing evaluates every rule in it. Because the
    ''' field is public, callers can replace or reorder it between calls.
    ''' </summary>
    Public _typPricingPriority() As cls_PricingMethodPriority

    ''' <summary>
    ''' Shared by all instances. It is created through the connection of the first instance built
    ''' and then reused, so later instances read price-level settings through that first connection.
    ''' </summary>
    Private Shared _typDefaultVar_ProdPriceLevel As clsDefaultValueVar
    Private _typDefaultVar_Pricing As clsDefaultValueVar

    ''' <summary>
    ''' Number of decimal places used when rounding computed unit prices. It stays -1 if the
    ''' constructor fails before reading the setting, and Val turns a non-numeric setting into 0.
    ''' </summary>
    Private _iNoOfDecimal_ProdPriceLevel As Integer = -1

    Private _typConnection As clsConnectionVars
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

            ' Per-instance settings group that holds flags such as USE_PARENTS_UNIT_PRICE and
            ' MAIN_INVENTORY_PRICING, read later by the cost-plus, minimum quantity and sales
            ' order line lookups.
            _typDefaultVar_Pricing = New clsDefaultValueVar(_typConnection, "PRICING")

            ' The shared settings object is built only when no earlier instance has created it.
            If _typDefaultVar_ProdPriceLevel Is Nothing Then
                _typDefaultVar_ProdPriceLevel = New clsDefaultValueVar(_typConnection, "PRODUCT_PRICE_LEVELS")
            End If

            _typProductPricing = New Pricing.ProductPricing(_typConnection)

            _lPriceLevelID_ListPrice = clsPriceLevel.GetListPrice(_typConnection).ID

            ' The order of this array decides which rule wins in GetPrice, so a change to the
            ' priority table changes prices without any code change here.
            _typPricingPriority = clsPricingMethodPriority.GetPricingMethodPrioritys(_typConnection)

            ' The precision setting is read from the shared price-level settings as a value and
            ' converted with Val before it is used as a rounding digit count.
            _iNoOfDecimal_ProdPriceLevel = Val(_typDefaultVar_ProdPriceLevel.GetValue("PRECISIONS_FOR_RESULT", clsDefaultValueVar.EnumReturnValue.Value))

        Catch ex As Exception
            ' Failures are reported and not rethrown, so the object can exist half built. For
            ' example, if the priority load fails, _typPricingPriority stays Nothing and
            ' GetPrice's loop then fails into its own handler.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up a customer contract price under the customer pricing code, keyed by customer,
    ''' product and unit for the pricing day and quantity. GetDebtorPricing falls back to an entry
    ''' with no customer when the customer-specific search reports Error. A match uses FixedValue as
    ''' the unit price; otherwise the result asks for a manual price.
    ''' </summary>
    Private Function GetPrice_CustomerPricing(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult()

        Try
            Dim typDebtorSearch As New cls_PricingSearch()
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.IMS_Customer_Pricing, _typConnection)
                ' A missing pricing code ends the lookup with only the message set, and
                ' UnitPriceFound keeps its initial value.
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    GoTo lblExit
                End If
                .PricingTableID_1 = typPriceDetail.CustomerID
                .PricingTableID_2 = typPriceDetail.ProductID
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID

                ' Rebuilding the date from year, month and day drops the time of day, so a line
                ' priced late in the day matches the same effective-date rows as one priced at
                ' midnight.
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty
            End With
            ' GetDebtorPricing takes the search ByRef and may reset PricingTableID_1 to 0 while
            ' falling back, so after this call the search object no longer shows which customer
            ' was used.
            Dim lUnitPrice_Debtor As Long = GetDebtorPricing(typDebtorSearch)

            Dim sExtraMessage As String = ""
            With typReturn
                ' The lookup result is held as a Long, so this branch runs whenever its numeric
                ' value is nonzero.
                If lUnitPrice_Debtor Then 'get debtor first
                    .TaxAmount = 0
                    .TaxRate = 0
                    ' The total is quantity times the contract price, for example 5 units at 3.20
                    ' giving 16.00 before rounding.
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typDebtorSearch.FixedValue, -1)
                    .UnitPrice = typDebtorSearch.FixedValue
                    .PricingEffectiveID = typDebtorSearch.PricingEffectiveID
                    sExtraMessage = FormatCurrency(typDebtorSearch.FixedValue, -1)
                    ' The unit description is appended only when it is not blank, giving text such
                    ' as "Customer Contract - $3.20 per Box".
                    If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                        sExtraMessage = sExtraMessage & " per " & typPriceDetail._UnitOfMeasureDesc
                    End If

                    .Message = "Customer Contract - " & sExtraMessage
                    .UnitPriceFound = True
                    GoTo lblExit
                End If
                ' With no contract match, the amounts are still filled from whatever FixedValue
                ' the failed search left, and UnitPriceFound is False so GetPrice moves on to the
                ' next rule.
                .Message = "Manual Price Required!"
                .TaxAmount = 0
                .TaxRate = 0
                .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typDebtorSearch.FixedValue, -1)
                .UnitPrice = typDebtorSearch.FixedValue
                .UnitPriceFound = False

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return typReturn
    End Function
    ''' <summary>
    ''' Applies a volume discount percentage to the product price level price. The volume pricing
    ''' entry for the customer, or for any customer through GetDebtorPricing's fallback, supplies
    ''' VariableValue as a percentage, and ProductPricing supplies the base unit price for the same
    ''' product, unit, date and quantity.
    ''' </summary>
    Private Function GetPrice_VolumePricing(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult

        Try
            Dim typDebtorSearch As New cls_PricingSearch()
            Dim decOriginalPrice As Decimal
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.IMS_Volume_Pricing, _typConnection)
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    GoTo lblExit
                End If
                .PricingTableID_1 = typPriceDetail.CustomerID
                .PricingTableID_2 = typPriceDetail.ProductID
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID

                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty
            End With
            ' The search result is kept as a Long and tested for nonzero below, in the same way as
            ' the customer contract lookup.
            Dim lUnitPriceLevel_Debtor As Long = GetDebtorPricing(typDebtorSearch)

            Dim sExtraMessage As String = ""
            With typReturn
                If lUnitPriceLevel_Debtor Then 'get debtor first

                    ' Builds the same detail the ProductPriceLevel rule uses, including the
                    ' customer, so the base price is the customer's price level price and not the
                    ' plain list price.
                    Dim typPricingDetail As New ProductPriceDetail()
                    With typPricingDetail
                        .CustomerID = typPriceDetail.CustomerID
                        .PricingDate = typPriceDetail.PricingDate
                        .ProductID = typPriceDetail.ProductID
                        .ProductGroupID = typPriceDetail.ProductGroupID
                        .Qty = typPriceDetail.Qty
                        .UOMID = typPriceDetail.UnitOfMeasureID
                    End With
                    Dim typResult_ListPrice As Pricing.ProductPriceResult = _typProductPricing.GetPrice(typPricingDetail)

                    If typResult_ListPrice.PriceFound Then
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = gcmlFunction.RoundNumber(typDebtorSearch.VariableValue, -1)
                        ' UnitPrice keeps the undiscounted level price. The discounted price
                        ' appears only in TotalAmount and the message. For example, level price 50
                        ' with a 10 percent volume value gives 50 - 50*10*0.01 = 45, and 4 units
                        ' give a total of 180.
                        .UnitPrice = gcmlFunction.RoundNumber(typResult_ListPrice.UnitPrice, _iNoOfDecimal_ProdPriceLevel)
                        decOriginalPrice = gcmlFunction.RoundNumber(.UnitPrice - (.UnitPrice * .DiscountPerc * 0.01), _iNoOfDecimal_ProdPriceLevel)
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * decOriginalPrice, -1)
                        sExtraMessage = "Price Level Price: " & FormatCurrency(typResult_ListPrice.UnitPrice, -1)

                        Dim sType As String = ""
                        ' PricingTableID_1 is still above zero only when the customer-specific
                        ' entry matched, because GetDebtorPricing sets it to 0 before the
                        ' all-customers retry. The message therefore says "Customer" only for
                        ' customer entries.
                        If typDebtorSearch.PricingTableID_1 > 0 Then
                            sType = "  Customer"
                        Else
                            sType = " "
                        End If
                        ' The discount and discounted price text is added only when the volume
                        ' percentage is nonzero, so a zero-percent entry shows just the level
                        ' price.
                        If typDebtorSearch.VariableValue <> 0 Then
                            sExtraMessage = sExtraMessage & sType & " Volume Disc.: " & _typConnection.mlpProcessor.FormatNumber(.DiscountPerc, "Percentage") & "%"
                            sExtraMessage = sExtraMessage & "  Disc. Price: " & FormatCurrency(decOriginalPrice, _iNoOfDecimal_ProdPriceLevel)
                        End If

                        .Message = sExtraMessage
                        .UnitPriceFound = True
                        GoTo lblExit
                    End If
                    ' A volume entry was found but the product has no price level price: the
                    ' percentage value itself is put into UnitPrice and the line is flagged for a
                    ' manual price.
                    .Message = "Manual Price Required!"
                    .TaxAmount = 0
                    .TaxRate = 0
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typDebtorSearch.VariableValue, -1)
                    .UnitPrice = typDebtorSearch.VariableValue
                    .UnitPriceFound = False
                    GoTo lblExit
                End If
                ' No volume entry was found at all, so the same manual-price result is built from
                ' the empty search's VariableValue.
                .Message = "Manual Price Required!"
                .TaxAmount = 0
                .TaxRate = 0
                .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typDebtorSearch.VariableValue, -1)
                .UnitPrice = typDebtorSearch.VariableValue
                .UnitPriceFound = False

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return typReturn
    End Function
    ''' <summary>
    ''' Prices a line as the customer's product cost plus a cost-plus margin. Both are expressed per
    ''' stock-on-hand unit and scaled by the unit conversion for the ordered unit. When the customer
    ''' has no cost record, the parent's cost and cost-plus entry can be used if the
    ''' USE_PARENTS_UNIT_PRICE setting is Yes.
    ''' </summary>
    Private Function GetPrice_CostPlusPricing(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult

        Try
            Dim blnExtraMsg As Boolean = False
            Dim lProdAltUOMID As Long = -1
            Dim typDebtorSearch As New cls_PricingSearch()
            Dim typCustomerProductCost As cls_CustomerProductCost
            Dim typConver As DBStructure.cls_ProdAltUOM_Conversion
            Dim decProductCost As Decimal
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.IMS_CostPlus_Pricing, _typConnection)
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    GoTo lblExit
                End If
                With typPriceDetail
                    ' Converts the ordered quantity and unit into stock-on-hand terms. The
                    ' conversion supplies the stock unit ID, the converted quantity and the factor
                    ' used to scale both the cost and the margin.
                    typConver = clsProdAltUOM_Conversion.GetProdAltUOM_Conversion(typPriceDetail.Qty, lProdAltUOMID, .ProductID, .UnitOfMeasureID, _typConnection)
                    typCustomerProductCost = Pricing.clsCustomerProductCost.GetCustomerProductCost(.PricingDate, .CustomerID, .ProductID, _typConnection)
                    ' The parent fallback needs three things: no customer cost record (ID below
                    ' 1), a parent on the line, and the setting's stored ID equal to the ID of the
                    ' Yes value.
                    If typCustomerProductCost.ID < 1 AndAlso .ParentID > 0 _
                        AndAlso CLng(_typDefaultVar_Pricing.GetValue("USE_PARENTS_UNIT_PRICE", clsDefaultValueVar.EnumReturnValue.ID)) = CDbl(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                        typCustomerProductCost = Pricing.clsCustomerProductCost.GetCustomerProductCost(.PricingDate, .ParentID, .ProductID, _typConnection)
                        If typCustomerProductCost.ID > 0 Then
                            ' blnExtraMsg marks that the parent's cost is in use. It also switches
                            ' the pricing search to the parent's ID and adds the parent's debtor
                            ' number to the message.
                            blnExtraMsg = True
                        End If
                    End If
                    ' Cost per stock unit is material plus packaging plus external processing
                    ' cost, then multiplied by the conversion factor to give cost per ordered
                    ' unit. For example, 2.00 + 0.50 + 0.50 = 3.00, and a factor of 12 gives
                    ' 36.00.
                    decProductCost = typCustomerProductCost.MaterialCost + typCustomerProductCost.PackagingCost + typCustomerProductCost.ExternalProcCost
                    decProductCost = decProductCost * CDec(typConver.SOH_ConversionValue)

                End With

                If blnExtraMsg Then
                    .PricingTableID_1 = typPriceDetail.ParentID
                Else
                    .PricingTableID_1 = typPriceDetail.CustomerID
                End If

                .PricingTableID_2 = typPriceDetail.ProductID
                ' The cost-plus entry is searched in the stock unit with the converted quantity,
                ' so quantity breaks are matched against stock quantities and not ordered
                ' quantities.
                .PricingTableID_3 = typConver.SOH_UOMID

                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typConver.SOH_Quantity
            End With
            Dim lCostPlusValue_Debtor As Long = GetDebtorPricing(typDebtorSearch)

            Dim sExtraMessage As String = ""

            Dim dblVariablePrice As Double
            Dim dblNewPrice As Double
            With typReturn

                If lCostPlusValue_Debtor Then 'get debtor first
                    ' The margin is per stock unit as well and is scaled by the same factor. For
                    ' example, 0.25 times 12 gives 3.00.
                    dblVariablePrice = typDebtorSearch.VariableValue * typConver.SOH_ConversionValue
                    If typCustomerProductCost.ID > 0 Then
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0
                        ' The unit price is cost plus margin, rounded to the price-level
                        ' precision. With the figures above, 36.00 + 3.00 = 39.00, and 2 units
                        ' give a total of 78.00 computed from the unrounded price.
                        dblNewPrice = decProductCost + dblVariablePrice
                        .UnitPrice = gcmlFunction.RoundNumber(dblNewPrice, _iNoOfDecimal_ProdPriceLevel)
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * dblNewPrice, -1)
                        If blnExtraMsg Then
                            sExtraMessage = "Cost Price: " & FormatCurrency(decProductCost, -1) & _
                                "  Plus: " & FormatCurrency(dblVariablePrice, -1) & "  (from Parent: " & clsDebtor.GetDebtor(typPriceDetail.ParentID, _typConnection, False, False).DebtorNo & ")"
                        Else
                            sExtraMessage = "Cost Price: " & FormatCurrency(decProductCost, -1) & _
                                "  Plus: " & FormatCurrency(dblVariablePrice, -1)
                        End If
                        .Message = sExtraMessage
                        .UnitPriceFound = True
                        GoTo lblExit
                    End If
                    ' A cost-plus entry exists but no product cost was found for the customer or
                    ' the parent, so the price is zeroed and a manual price is required.
                    .Message = "Manual Price Required! Product Cost not found."
                    .TaxAmount = 0
                    .TaxRate = 0
                    .TotalAmount = 0
                    .UnitPrice = 0
                    .UnitPriceFound = False
                    GoTo lblExit
                End If
                ' With no cost-plus entry, the price and total are zeroed only when a cost record
                ' exists. Otherwise they keep the values the new result started with.
                .Message = "Manual Price Required! Cost Plus value not found."
                .TaxAmount = 0
                .TaxRate = 0
                If typCustomerProductCost.ID > 0 Then
                    .TotalAmount = 0
                    .UnitPrice = 0
                End If
                .UnitPriceFound = False
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return typReturn
    End Function
    ''' <summary>
    ''' Returns the smallest QtyFrom among the cost-plus quantity breaks for a debtor and product on
    ''' a date, searched in the product's stock unit. It returns 0 when there is no pricing code, no
    ''' effective-date entry or no break. If the debtor has no entry and the parent setting is Yes,
    ''' the parent's entry is tried.
    ''' </summary>
    Public Function GetMinCostPlusPriceQuantity(ByVal lDebtorID As Long, ByVal lProductID As Long, ByVal dtePricingDate As Date) As Decimal
        Dim decReturn As Decimal
        Try
            Dim typDebtorSearch As New cls_PricingSearch()

            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.IMS_CostPlus_Pricing, _typConnection)
                If .PricingCodeID < 1 Then
                    Return 0
                End If
                .PricingTableID_1 = lDebtorID
                .PricingTableID_2 = lProductID
                .PricingTableID_3 = clsProduct.GetProductSOH_UOMID(lProductID, _typConnection)

                ' Limits the effective-date search to entries that use quantity breaks, so a flat
                ' cost-plus entry does not produce a minimum quantity.
                .IsQuantityBreak = 1

                .SearchDate = dtePricingDate
            End With

            Dim typResult_PricingEff As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate(typDebtorSearch, _typConnection)
            ' The parent is looked up only when the debtor's own search found nothing (ID 0) and
            ' the parent-pricing setting matches the Yes value's ID.
            If typResult_PricingEff.ID = 0 AndAlso CLng(_typDefaultVar_Pricing.GetValue("USE_PARENTS_UNIT_PRICE", clsDefaultValueVar.EnumReturnValue.ID)) = CDbl(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                Dim lParentID As Long
                With clsDebtor.GetDebtor(lDebtorID, _typConnection, True, False)
                    lParentID = .ParentID
                End With
                If lParentID > 0 Then
                    typDebtorSearch.PricingTableID_1 = lParentID
                    typResult_PricingEff = clsPricingEffectiveDate.GetPricingEffectiveDate(typDebtorSearch, _typConnection)
                End If
            End If
            If typResult_PricingEff.ID > 0 Then
                Dim typQtyBreak As cls_PricingQuantityBreak
                ' Only the numeric effective-date ID is placed into the filter. Ordering by
                ' QtyFrom makes the first break returned the lowest threshold, so breaks from 10,
                ' 50 and 100 give 10.
                typQtyBreak = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typResult_PricingEff.ID & " ORDER BY QtyFrom ", _typConnection)
                If typQtyBreak.ID > 0 Then
                    decReturn = typQtyBreak.QtyFrom
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decReturn
    End Function
    ''' <summary>
    ''' Finds a group special fixed price under the GRP_SPEC_PRC code. The search slots come from
    ''' the pricing code's own table layout through AssignPricing. A second search is run for the
    ''' alternate customer group when one is set, and the lower of the two fixed values wins.
    ''' </summary>
    Public Function GetPrice_GroupSpecial(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult

        Try
            Dim typDebtorSearch As New cls_PricingSearch()
            Dim blnCustomer As Boolean
            Dim blnAltCustomerGroup As Boolean

            Dim typReturnValue() As clsPricingEffectiveDate.EnumSearchSettings
            Dim dsTemp As DataSet = Nothing
            Dim typPricingEffectiveDate_Cust As cls_PricingEffectiveDate

            Dim sOTestValue As String = Nothing

            ' The settings array has ten entries. Indexes 0 to 6 are set to SearchAlsoForZero and
            ' the rest keep the enum's default value, which tells the effective-date search how to
            ' treat each slot.
            ReDim typReturnValue(9)
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID("GRP_SPEC_PRC", _typConnection)
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    GoTo lblExit
                End If
                .SearchDate = typPriceDetail.PricingDate.Date
                .SearchQuantity = typPriceDetail.Qty
                ' AssignPricing fills the PricingTableID slots by reflection according to which
                ' table type each slot of the pricing code refers to, so the slot order here
                ' depends on the code's configuration.
                AssignPricing(typDebtorSearch, typPriceDetail)
                typReturnValue(0) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                typReturnValue(1) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                typReturnValue(2) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                typReturnValue(3) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                typReturnValue(4) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                typReturnValue(5) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                typReturnValue(6) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
            End With

            typPricingEffectiveDate_Cust = clsPricingEffectiveDate.GetPricingEffectiveDate(typDebtorSearch, typReturnValue, dsTemp, sOTestValue, _typConnection)
            If typPricingEffectiveDate_Cust.ID > 0 Then
                blnCustomer = True
            End If

            If typPriceDetail.AltCustomerGroupID > 0 Then
                ' The clone leaves the first search untouched and changes only slot 2 to the
                ' alternate group, so the alternate search assumes the customer group sits in slot
                ' 2.
                Dim typDebtorSearchAlt As cls_PricingSearch = DirectCast(typDebtorSearch.Clone, cls_PricingSearch)
                typDebtorSearchAlt.PricingTableID_2 = typPriceDetail.AltCustomerGroupID

                Dim typPricingEffectiveDate_Alt As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate(typDebtorSearchAlt, typReturnValue, dsTemp, sOTestValue, _typConnection)
                If typPricingEffectiveDate_Alt.ID > 0 Then
                    blnAltCustomerGroup = True
                End If

                ' If only the alternate group matches, its entry is used. If both match, the lower
                ' FixedValue wins: 12.50 against 11.00 picks 11.00, and equal values keep the
                ' first entry.
                If blnAltCustomerGroup And Not blnCustomer Then
                    typPricingEffectiveDate_Cust = typPricingEffectiveDate_Alt
                    blnCustomer = True
                ElseIf blnCustomer And blnAltCustomerGroup Then
                    If typPricingEffectiveDate_Cust.FixedValue > typPricingEffectiveDate_Alt.FixedValue Then
                        typPricingEffectiveDate_Cust = typPricingEffectiveDate_Alt
                    End If
                End If

            End If

            With typReturn
                If blnCustomer Then 'get debtor first
                    .UnitPrice = typPricingEffectiveDate_Cust.FixedValue
                    .Message = "Groups Special Price of: " & FormatCurrency(typPricingEffectiveDate_Cust.FixedValue, -1)
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingEffectiveDate_Cust.FixedValue, -1)
                    .UnitPriceFound = True
                    ' The effective-date row's IDs and date range are returned with the price so
                    ' callers can tell which group special entry priced the line.
                    .PricingEffectiveID = typPricingEffectiveDate_Cust.ID
                    .PricingHeaderID = typPricingEffectiveDate_Cust.PricingHeaderID
                    .UnitPriceEffectiveDate = typPricingEffectiveDate_Cust.EffectiveDate
                    .UnitPriceEndDate = typPricingEffectiveDate_Cust.EndDate
                Else
                    ' Without a match, the amounts are filled from the FixedValue of whatever
                    ' entry the failed lookup returned.
                    .Message = "Manual Price Required!"
                    .TaxAmount = 0
                    .TaxRate = 0
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingEffectiveDate_Cust.FixedValue, -1)
                    .UnitPrice = typPricingEffectiveDate_Cust.FixedValue
                    .UnitPriceFound = False
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return typReturn
    End Function
    ''' <summary>
    ''' Finds a group percentage discount under GRP_PERC_DISC by trying search keys from most to
    ''' least specific: customer with product, customer group or alternate group with product,
    ''' product alone, customer with product group, customer group or alternate group with product
    ''' group, and finally customer group alone. The first step that returns True stops the cascade.
    ''' </summary>
    Private Function GetPrice_GroupPercentageDiscount(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult

        Try
            Dim blnCustomer As Boolean, blnAltCustomerGroup As Boolean 'flags
            Dim typDebtorSearch As New cls_PricingSearch()
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID("GRP_PERC_DISC", _typConnection)
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    GoTo lblExit
                End If
                .SearchDate = typPriceDetail.PricingDate.Date
                .SearchQuantity = typPriceDetail.Qty
                .PricingTableID_1 = typPriceDetail.CustomerID
                .PricingTableID_2 = 0
                .PricingTableID_3 = typPriceDetail.ProductID
                .PricingTableID_4 = 0
                ' Step one: an entry for this customer and this exact product.
                blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, _typConnection) = TrueFalseErrorType.True
                If Not blnCustomer Then
                    ' Step two keeps the product in slot 3 and moves the customer into the group
                    ' slot, comparing the main group with a clone that uses the alternate group.
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = typPriceDetail.CustomerGroupID
                    Dim typDebtorSearchAlt As cls_PricingSearch = DirectCast(typDebtorSearch.Clone, cls_PricingSearch)

                    typDebtorSearchAlt.PricingTableID_2 = typPriceDetail.AltCustomerGroupID

                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, _typConnection) = TrueFalseErrorType.True
                    blnAltCustomerGroup = clsPricing.GetPricingValues(typDebtorSearchAlt, _typConnection) = TrueFalseErrorType.True

                    ' If only the alternate group matches, its search replaces the main one. If
                    ' both match, the smaller FixedValue wins, so 8 percent against 5 percent
                    ' gives 5 percent. A swap happens only on a match, so the later steps, which
                    ' write through the With target, never run on a swapped object.
                    If Not blnCustomer And blnAltCustomerGroup Then
                        typDebtorSearch = typDebtorSearchAlt
                        blnCustomer = True
                    ElseIf blnCustomer And blnAltCustomerGroup Then
                        If typDebtorSearch.FixedValue > typDebtorSearchAlt.FixedValue Then
                            typDebtorSearch = typDebtorSearchAlt
                        End If
                    End If
                End If

                ' Step three: an entry for the product that applies to every customer.
                If Not blnCustomer Then
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = 0
                    .PricingTableID_3 = typPriceDetail.ProductID
                    .PricingTableID_4 = 0
                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, _typConnection) = TrueFalseErrorType.True
                End If

                ' Step four: the customer with the product's pricing group instead of the product.
                If Not blnCustomer Then
                    .PricingTableID_1 = typPriceDetail.CustomerID
                    .PricingTableID_2 = 0
                    .PricingTableID_3 = 0
                    .PricingTableID_4 = typPriceDetail.ProductGroupID
                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, _typConnection) = TrueFalseErrorType.True
                End If
                ' Step five repeats the main and alternate group comparison, this time against the
                ' product group.
                If Not blnCustomer Then
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = typPriceDetail.CustomerGroupID
                    .PricingTableID_3 = 0
                    .PricingTableID_4 = typPriceDetail.ProductGroupID
                    Dim typDebtorSearchAlt As cls_PricingSearch = DirectCast(typDebtorSearch.Clone, cls_PricingSearch)

                    typDebtorSearchAlt.PricingTableID_2 = typPriceDetail.AltCustomerGroupID

                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, _typConnection) = TrueFalseErrorType.True
                    blnAltCustomerGroup = clsPricing.GetPricingValues(typDebtorSearchAlt, _typConnection) = TrueFalseErrorType.True

                    If Not blnCustomer And blnAltCustomerGroup Then
                        typDebtorSearch = typDebtorSearchAlt
                        blnCustomer = True
                    ElseIf blnCustomer And blnAltCustomerGroup Then
                        If typDebtorSearch.FixedValue > typDebtorSearchAlt.FixedValue Then
                            typDebtorSearch = typDebtorSearchAlt
                        End If
                    End If
                End If


                ' Last step: a discount for the customer group on every product. Unlike
                ' GetMaxDiscount, this step also runs here.
                If Not blnCustomer Then
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = typPriceDetail.CustomerGroupID
                    .PricingTableID_3 = 0
                    .PricingTableID_4 = 0
                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, _typConnection) = TrueFalseErrorType.True
                End If

            End With

            With typReturn
                If blnCustomer Then 'get debtor first
                    ' FixedValue is a percentage. GetPrice later applies it to the winning unit
                    ' price; for example, 5 on a price of 20.00 gives 19.00.
                    .DiscountPerc = typDebtorSearch.FixedValue
                    .Message = "Less Group Percentage Discount of: " & _typConnection.mlpProcessor.FormatNumber(typDebtorSearch.FixedValue, "Percentage") & "%"
                    .UnitPriceFound = True
                Else
                    .DiscountPerc = 0
                    .UnitPriceFound = False
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return typReturn
    End Function

    ''' <summary>
    ''' Prices one line. The quantity is made positive and the pricing date may be replaced with a
    ''' fixed date. The priority rules then run in order until one reports a price. The group
    ''' percentage discount rule fills a separate discount result through ProcessPriceRule, and that
    ''' discount is applied afterwards only if its rule came before the rule that found the price,
    ''' because the loop stops there.
    ''' </summary>
    Public Overridable Function GetPrice(ByVal typDetail As IMS_PricingDetail) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult()

        Try
            Dim typReturn_Discount As New IMS_PricingResult()
            ' Negative quantities, such as returns, are priced as positive ones, so totals below
            ' are never negative because of quantity.
            If typDetail.Qty < 0 Then
                typDetail.Qty = Math.Abs(typDetail.Qty)
            End If
            ' A year of 1 or less is treated as an unset date. The fixed date comes from the
            ' parent debtor or the customer group, and when found it overrides the pricing date
            ' for every rule.
            If typDetail.DebtorFixedPricingDate.Year <= 1 Then
                typDetail.DebtorFixedPricingDate = GetFixedPricingDate(typDetail)
            End If
            If typDetail.DebtorFixedPricingDate.Year > 1 Then
                typDetail.PricingDate = typDetail.DebtorFixedPricingDate
            End If
            For iCount As Integer = 0 To (_typPricingPriority.Length - 1)

                ' typReturn_Discount is passed ByRef. Only the group percentage discount case
                ' writes it, and it keeps the last value written during the loop.
                typReturn = ProcessPriceRule(typDetail, _typPricingPriority(iCount).EnumID, typReturn_Discount)

                If typReturn.UnitPriceFound Then Exit For

            Next
            ' SystemPrice records the rule's price before any group discount, so callers can
            ' compare it with the discounted UnitPrice.
            typReturn.SystemPrice = typReturn.UnitPrice
            ' A discount is applied only when a price was found and the discount is nonzero. For
            ' example, a unit price of 20.00 with 10 percent gives 20.00 - 2.00 = 18.00, rounded
            ' to the price precision, and 3 units give 54.00.
            If typReturn_Discount.UnitPriceFound And typReturn_Discount.DiscountPerc <> 0 And typReturn.UnitPriceFound Then
                typReturn.Message &= " " & typReturn_Discount.Message
                typReturn.UnitPrice = gcmlFunction.RoundNumber(typReturn.UnitPrice - (typReturn.UnitPrice * (typReturn_Discount.DiscountPerc / 100)), _iNoOfDecimal_ProdPriceLevel)
                typReturn.TotalAmount = gcmlFunction.RoundNumber(typDetail.Qty * typReturn.UnitPrice, -1)
                typReturn.DiscountPerc = typReturn_Discount.DiscountPerc
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Runs one pricing rule and returns its result. The group percentage discount rule writes only
    ''' to typDiscount and returns the fresh result unfilled. Cases with no body also return the
    ''' fresh result unchanged, so GetPrice just moves to the next rule.
    ''' </summary>
    Private Function ProcessPriceRule(ByVal typDetail As IMS_PricingDetail, ByVal ePricingRule As EnumPricingMethodPriority, Optional ByRef typDiscount As IMS_PricingResult = Nothing) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult()

        Try
            Select Case ePricingRule
                Case EnumPricingMethodPriority.ProductPriceLevel
                    Dim typPricingDetail As New ProductPriceDetail()
                    With typPricingDetail
                        .CustomerID = typDetail.CustomerID
                        .PricingDate = typDetail.PricingDate
                        .ProductID = typDetail.ProductID
                        .ProductGroupID = typDetail.ProductGroupID
                        .Qty = typDetail.Qty
                        .UOMID = typDetail.UnitOfMeasureID
                    End With
                    ' The ProductPriceLevel rule passes the customer, so ProductPricing can return
                    ' the customer's price level price together with its list price and discount.
                    Dim typResult_ListPrice As Pricing.ProductPriceResult = _typProductPricing.GetPrice(typPricingDetail)
                    typReturn.Message = typResult_ListPrice.Message
                    typReturn.UnitPrice = typResult_ListPrice.UnitPrice
                    typReturn.UnitPriceFound = typResult_ListPrice.PriceFound
                    typReturn.ListPrice = typResult_ListPrice.ListPrice
                    typReturn.DiscountPerc = typResult_ListPrice.DiscountPerc
                Case EnumPricingMethodPriority.CustomerPrice
                    typReturn = GetPrice_CustomerPricing(typDetail)
                Case EnumPricingMethodPriority.SpecialPrice
                    typReturn = clsSpecialPrice.SearchSpecialPrice(typDetail, _typConnection)
                Case EnumPricingMethodPriority.VolumePrice
                    typReturn = GetPrice_VolumePricing(typDetail)
                Case EnumPricingMethodPriority.CostPlusPriceVolume
                    typReturn = GetPrice_CostPlusPricing(typDetail)
                Case EnumPricingMethodPriority.GroupSpecialPrice
                    typReturn = GetPrice_GroupSpecial(typDetail)
                Case EnumPricingMethodPriority.GroupPercentageDiscount
                    ' This is the only case that writes typDiscount. When the argument is omitted,
                    ' as in GetBestSalesOrderPricing, the discount is discarded.
                    typDiscount = GetPrice_GroupPercentageDiscount(typDetail)
                Case EnumPricingMethodPriority.ListPrice
                    Dim typPricingDetail As New ProductPriceDetail()
                    With typPricingDetail
                        ' The ListPrice rule clears the customer ID, so the product price engine
                        ' returns a customer-independent price.
                        .CustomerID = 0
                        .PricingDate = typDetail.PricingDate
                        .ProductID = typDetail.ProductID
                        .ProductGroupID = typDetail.ProductGroupID
                        .Qty = typDetail.Qty
                        .UOMID = typDetail.UnitOfMeasureID
                    End With
                    Dim typResult_ListPrice As Pricing.ProductPriceResult = _typProductPricing.GetPrice(typPricingDetail)
                    typReturn.Message = typResult_ListPrice.Message
                    typReturn.UnitPrice = typResult_ListPrice.UnitPrice
                    typReturn.UnitPriceFound = typResult_ListPrice.PriceFound
                    typReturn.ListPrice = typResult_ListPrice.ListPrice
                    typReturn.DiscountPerc = typResult_ListPrice.DiscountPerc
                Case EnumPricingMethodPriority.SalesOrderLinePrice
                    Dim typPricingDetail As New ProductPriceDetail()
                    With typPricingDetail
                        .CustomerID = typDetail.CustomerID
                        .PricingDate = typDetail.PricingDate
                        .ProductID = typDetail.ProductID
                        .ProductGroupID = typDetail.ProductGroupID
                        .Qty = typDetail.Qty
                        .UOMID = typDetail.UnitOfMeasureID
                        ' The sales order line rule also passes incoterms, package type and
                        ' receiver, which the generic pricing code search in CalculateLinePrice
                        ' can key on.
                        .IncoTermID = typDetail.IncotermsID
                        .PackageTypeID = typDetail.PackageTypeID
                        .RecieverID = typDetail.ReceiverID
                    End With
                    typReturn = GetSalesOrderLinePrice(typPricingDetail)

                ' These rules have no handling here and contribute no price.
                Case EnumPricingMethodPriority.CustomerDiscountVolume
                Case EnumPricingMethodPriority.CustomerProductPricingVolume
                Case EnumPricingMethodPriority.PricingGroupDiscountVolume
                Case EnumPricingMethodPriority.PricingGroupPriceVolume
                Case EnumPricingMethodPriority.PromotionPrice
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function
    ''' <summary>
    ''' Shared lookup of a MAX_DISCOUNT entry using the same specific-to-general cascade as the
    ''' group percentage discount, but without the final customer-group-only step. It needs a
    ''' connection argument because it has no instance. The matched FixedValue is returned in
    ''' UnitPrice and used to compute TotalAmount.
    ''' </summary>
    Public Shared Function GetMaxDiscount(ByVal typPriceDetail As IMS_PricingDetail, ByVal typConnection As clsConnectionVars) As IMS_PricingResult

        Dim typReturn As New IMS_PricingResult

        Try
            Dim blnCustomer As Boolean, blnAltCustomerGroup As Boolean 'flags
            Dim typDebtorSearch As New cls_PricingSearch()
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID("MAX_DISCOUNT", typConnection)
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    GoTo lblExit
                End If
                .SearchDate = typPriceDetail.PricingDate.Date
                .SearchQuantity = typPriceDetail.Qty
                .PricingTableID_1 = typPriceDetail.CustomerID
                .PricingTableID_2 = 0
                .PricingTableID_3 = typPriceDetail.ProductID
                .PricingTableID_4 = 0
                blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, typConnection) = TrueFalseErrorType.True
                If Not blnCustomer Then
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = typPriceDetail.CustomerGroupID
                    Dim typDebtorSearchAlt As cls_PricingSearch = DirectCast(typDebtorSearch.Clone, cls_PricingSearch)

                    typDebtorSearchAlt.PricingTableID_2 = typPriceDetail.AltCustomerGroupID

                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, typConnection) = TrueFalseErrorType.True
                    blnAltCustomerGroup = clsPricing.GetPricingValues(typDebtorSearchAlt, typConnection) = TrueFalseErrorType.True

                    If Not blnCustomer And blnAltCustomerGroup Then
                        typDebtorSearch = typDebtorSearchAlt
                        blnCustomer = True
                    ElseIf blnCustomer And blnAltCustomerGroup Then
                        ' As in the discount cascade, when both groups match, the smaller
                        ' FixedValue wins and equal values keep the main group.
                        If typDebtorSearch.FixedValue > typDebtorSearchAlt.FixedValue Then
                            typDebtorSearch = typDebtorSearchAlt
                        End If
                    End If
                End If

                If Not blnCustomer Then
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = 0
                    .PricingTableID_3 = typPriceDetail.ProductID
                    .PricingTableID_4 = 0
                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, typConnection) = TrueFalseErrorType.True
                End If

                If Not blnCustomer Then
                    .PricingTableID_1 = typPriceDetail.CustomerID
                    .PricingTableID_2 = 0
                    .PricingTableID_3 = 0
                    .PricingTableID_4 = typPriceDetail.ProductGroupID
                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, typConnection) = TrueFalseErrorType.True
                End If
                If Not blnCustomer Then
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = typPriceDetail.CustomerGroupID
                    .PricingTableID_3 = 0
                    .PricingTableID_4 = typPriceDetail.ProductGroupID
                    Dim typDebtorSearchAlt As cls_PricingSearch = DirectCast(typDebtorSearch.Clone, cls_PricingSearch)

                    typDebtorSearchAlt.PricingTableID_2 = typPriceDetail.AltCustomerGroupID

                    blnCustomer = clsPricing.GetPricingValues(typDebtorSearch, typConnection) = TrueFalseErrorType.True
                    blnAltCustomerGroup = clsPricing.GetPricingValues(typDebtorSearchAlt, typConnection) = TrueFalseErrorType.True

                    If Not blnCustomer And blnAltCustomerGroup Then
                        typDebtorSearch = typDebtorSearchAlt
                        blnCustomer = True
                    ElseIf blnCustomer And blnAltCustomerGroup Then
                        If typDebtorSearch.FixedValue > typDebtorSearchAlt.FixedValue Then
                            typDebtorSearch = typDebtorSearchAlt
                        End If
                    End If
                End If
            End With

            With typReturn
                If blnCustomer Then 'get debtor first
                    .UnitPrice = typDebtorSearch.FixedValue
                    .Message = "Groups Special Price of: " & FormatCurrency(typDebtorSearch.FixedValue, -1)
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typDebtorSearch.FixedValue, -1)
                    .UnitPriceFound = True

                Else
                    .Message = "Manual Price Required!"
                    .TaxAmount = 0
                    .TaxRate = 0
                    ' Without a match, the amounts come from the FixedValue left in the last
                    ' search tried.
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typDebtorSearch.FixedValue, -1)
                    .UnitPrice = typDebtorSearch.FixedValue
                    .UnitPriceFound = False

                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return typReturn
    End Function
    ''' <summary>
    ''' Searches with the caller's values first. If that returns Error, it clears PricingTableID_1
    ''' and searches again for an entry without a customer. The search is ByRef and the clear is not
    ''' undone, so callers that read PricingTableID_1 afterwards see 0 after a fallback.
    ''' </summary>
    Private Function GetDebtorPricing(ByRef typPricingSearch As cls_PricingSearch) As TrueFalseErrorType
        Dim eReturn As TrueFalseErrorType = TrueFalseErrorType.Error
        Try
            'Get default debtor variables
            eReturn = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            If eReturn = TrueFalseErrorType.Error Then
                typPricingSearch.PricingTableID_1 = 0
                eReturn = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eReturn
    End Function
    ''' <summary>
    ''' Returns a service fee fixed value by trying the customer, then the customer group, then the
    ''' alternate group (only when its ID is above zero), then an entry with neither. It returns 0
    ''' when there is no pricing code or no step matches.
    ''' </summary>
    Public Overridable Function GetServiceFee(ByVal lCustomerID As Long, ByVal dteSearchDate As Date, ByVal lCustomerGroupID As Long, ByVal lAltCustomerGroupID As Long) As Decimal
        Dim decReturn As Decimal = 0
        Try
            Dim typDebtorSearch As New cls_PricingSearch()
            With typDebtorSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.ServiceFee, _typConnection)
                If .PricingCodeID < 1 Then
                    GoTo lblExit
                End If
                .PricingTableID_1 = lCustomerID
                .SearchDate = dteSearchDate.Date
            End With
            Dim eResult As TrueFalseErrorType
            eResult = clsPricing.GetPricingValues(typDebtorSearch, _typConnection)
            ' Each fallback runs only while the result is still Error. A False result stops the
            ' cascade without returning a fee.
            If eResult = TrueFalseErrorType.Error Then
                typDebtorSearch.PricingTableID_1 = 0
                typDebtorSearch.PricingTableID_2 = lCustomerGroupID
                eResult = clsPricing.GetPricingValues(typDebtorSearch, _typConnection)
            End If
            If eResult = TrueFalseErrorType.Error And lAltCustomerGroupID > 0 Then
                typDebtorSearch.PricingTableID_1 = 0
                typDebtorSearch.PricingTableID_2 = lAltCustomerGroupID
                eResult = clsPricing.GetPricingValues(typDebtorSearch, _typConnection)
            End If
            If eResult = TrueFalseErrorType.Error Then
                typDebtorSearch.PricingTableID_1 = 0
                typDebtorSearch.PricingTableID_2 = 0
                eResult = clsPricing.GetPricingValues(typDebtorSearch, _typConnection)
            End If
            If eResult = TrueFalseErrorType.True Then
                decReturn = typDebtorSearch.FixedValue
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
lblExit:
        Return decReturn
    End Function
    ''' <summary>
    ''' Returns the fixed pricing date from the parent debtor when there is a parent, otherwise from
    ''' the customer group's DateField1 parameter. The result is the default Date, year 1, when
    ''' neither is set, which callers treat as "no fixed date".
    ''' </summary>
    Private Function GetFixedPricingDate(ByVal typDetail As IMS_PricingDetail) As Date
        Dim dteReturn As Date
        Try
            If typDetail.ParentID > 0 Then
                dteReturn = clsDebtor.GetDebtor(typDetail.ParentID, _typConnection, True, False).FixedPricingDate
            End If
            ' Year 1 is the year of an unassigned Date, so this also covers lines with no parent
            ' at all.
            If dteReturn.Year = 1 Then
                dteReturn = _typConnection.prmParameters.GetParamClass("CUSTOMER_GROUP", typDetail.CustomerGroupID).DateField1
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dteReturn
    End Function
    ''' <summary>
    ''' Prices a whole order two ways and keeps the cheaper one. First it fills missing list prices
    ''' and caches every priority rule's price per product, plus line-level manual discounts. Then
    ''' it totals the order at the cheapest cached prices, optionally totals it with the cheapest
    ''' sales promotions, and fills the result with price changes, lines to remove and the
    ''' promotions kept.
    ''' </summary>
    Public Function GetBestSalesOrderPricing(ByVal typPromoPriceDetail As cls_GetPromoPriceHeader, ByVal bUsePromoPricing As Boolean) As cls_GetPromoPriceResult

        Try
            Dim typPricingResult As New cls_GetPromoPriceResult
            ' Outer key is a pricing rule's EnumID, or 18 for the lines' own discounts. Inner key
            ' is the product ID. Value is the unit price that rule gave.
            Dim dicProductPrices As New Dictionary(Of Integer, Dictionary(Of Long, Decimal))
            Dim typPriceDetail As New IMS_PricingDetail()

            For Each typLineDetail As cls_GetPromoPriceLine In typPromoPriceDetail.Lines
                If typLineDetail.IsManualPrice Then
                    ' _OrigUnitPrice keeps the price on the line before any change here, so it can
                    ' be restored once the promotion search has used the lines.
                    typLineDetail._OrigUnitPrice = typLineDetail.UnitPrice
                End If
                If typLineDetail.PromotionPriceID = 0 AndAlso typLineDetail.ListPrice = 0 Then
                    typLineDetail._OrigUnitPrice = typLineDetail.UnitPrice
                    With typPriceDetail
                        .ProductID = typLineDetail.ProductID
                        .ProductGroupID = typLineDetail.ProductGroupID
                        .ProductStyleID = typLineDetail.ProductStyleID
                        .UnitOfMeasureID = typLineDetail.ParamUOMID
                        ._UnitOfMeasureDesc = typLineDetail.ParamUOMDesc
                        .Qty = typLineDetail.Qty
                        .PricingDate = typPromoPriceDetail.PriceDate
                    End With
                    ' Customer fields have not been set on typPriceDetail yet, so this list price
                    ' lookup runs without customer context. Only the ProductPriceLevel and
                    ' ListPrice cases of ProcessPriceRule fill ListPrice.
                    Dim typPricingResult_2 As IMS_PricingResult = ProcessPriceRule(typPriceDetail, 0)
                    If typPricingResult_2.UnitPriceFound Then
                        typLineDetail.ListPrice = typPricingResult_2.ListPrice
                        ' The line's unit price is replaced with the new list price only when it
                        ' was not entered manually.
                        If Not typLineDetail.IsManualPrice Then typLineDetail.UnitPrice = typLineDetail.ListPrice
                    End If
                End If
            Next

            ' From here on, the same detail carries the customer, groups, parent, warehouse and
            ' fixed pricing date, and only the product fields change per line.
            With typPriceDetail
                .CustomerID = typPromoPriceDetail.CustomerID
                .CustomerGroupID = typPromoPriceDetail.CustomerGroupID
                .AltCustomerGroupID = typPromoPriceDetail.AltCustomerGroupID
                .ParentID = typPromoPriceDetail.ParentID
                .PricingDate = typPromoPriceDetail.PriceDate
                .DebtorFixedPricingDate = typPromoPriceDetail.DebtorFixedPricingDate
                If .DebtorFixedPricingDate.Year <= 1 Then
                    .DebtorFixedPricingDate = GetFixedPricingDate(typPriceDetail)
                End If
                If .DebtorFixedPricingDate.Year > 1 Then
                    .PricingDate = .DebtorFixedPricingDate
                End If
                .WarehouseID = typPromoPriceDetail.WarehouseID
            End With

            'run special price (percentage and amount, no pricing)
            For Each typLineDetail As cls_GetPromoPriceLine In typPromoPriceDetail.Lines
                ' Key 18 holds each line's own discounted price. For example, a list price of 40
                ' with 10 percent gives 36, and a discount amount of 5 gives 35. A later line for
                ' the same product replaces the earlier one.
                If typLineDetail.DiscPercentage > 0 Then
                    If Not dicProductPrices.ContainsKey(18) Then dicProductPrices.Add(18, New Dictionary(Of Long, Decimal))
                    If dicProductPrices(18).ContainsKey(typLineDetail.ProductID) Then dicProductPrices(18).Remove(typLineDetail.ProductID)
                    dicProductPrices(18).Add(typLineDetail.ProductID, typLineDetail.ListPrice - (typLineDetail.ListPrice * typLineDetail.DiscPercentage / 100))
                ElseIf typLineDetail.DiscountAmount > 0 Then
                    If Not dicProductPrices.ContainsKey(18) Then dicProductPrices.Add(18, New Dictionary(Of Long, Decimal))
                    If dicProductPrices(18).ContainsKey(typLineDetail.ProductID) Then dicProductPrices(18).Remove(typLineDetail.ProductID)
                    dicProductPrices(18).Add(typLineDetail.ProductID, typLineDetail.ListPrice - typLineDetail.DiscountAmount)
                End If
                With typPriceDetail
                    .ProductID = typLineDetail.ProductID
                    .ProductGroupID = typLineDetail.ProductGroupID
                    .ProductStyleID = typLineDetail.ProductStyleID
                    .UnitOfMeasureID = typLineDetail.ParamUOMID
                    ._UnitOfMeasureDesc = typLineDetail.ParamUOMDesc
                    .Qty = typLineDetail.Qty
                End With
                ' Every rule is evaluated for lines without a promotion price. A product already
                ' priced by a rule is skipped, so repeated lines for one product are priced once,
                ' using the first line's quantity.
                If typLineDetail.PromotionPriceID = 0 Then
                    For iCount As Integer = 0 To (_typPricingPriority.Length - 1)
                        If Not dicProductPrices.ContainsKey(_typPricingPriority(iCount).EnumID) Then dicProductPrices.Add(_typPricingPriority(iCount).EnumID, New Dictionary(Of Long, Decimal))
                        If Not dicProductPrices(_typPricingPriority(iCount).EnumID).ContainsKey(typLineDetail.ProductID) Then
                            ' No discount argument is passed, so the group percentage discount
                            ' rule adds nothing to the cache.
                            Dim typPricingResult_2 As IMS_PricingResult = ProcessPriceRule(typPriceDetail, _typPricingPriority(iCount).EnumID)
                            If typPricingResult_2.UnitPriceFound Then
                                dicProductPrices(_typPricingPriority(iCount).EnumID).Add(typLineDetail.ProductID, typPricingResult_2.UnitPrice)
                            End If
                        End If
                    Next
                End If
            Next

            Dim dcPromoPricing As Decimal
            Dim dcLinePrice As Decimal
            Dim bFoundPromo As Boolean
            Dim iCheapestPricingEnum As Integer
            If bUsePromoPricing Then
                ' The promotion search works on the lines as they now stand, with list prices
                ' filled and non-manual unit prices set to list price.
                typPricingResult = clsGetPromoPrice.FindCheapestSalesPromotions(typPromoPriceDetail, _typConnection.chlHandler, _typConnection.prmParameters)
                dcPromoPricing = 0
                If typPricingResult.AvailPromotions.Count = 0 Then
                    dcPromoPricing = 0
                    bFoundPromo = False
                Else
                    bFoundPromo = True
                    For Each typLine As cls_GetPromoPriceLine In typPromoPriceDetail.Lines
                        Dim bIncludeDiscount As Boolean = False
                        If typLine.DiscountAmount <> 0 Or typLine.DiscPercentage <> 0 Then bIncludeDiscount = True
                        ' Products covered by a promotion are counted at list price times
                        ' quantity, and the promotion discounts are subtracted afterwards.
                        If typPricingResult.AffectedProducts.Contains(typLine.ProductID) Then
                            dcPromoPricing = dcPromoPricing + typLine.Qty * typLine.ListPrice
                        Else
                            ' Lines outside any promotion use the cheapest cached price. Key 18 is
                            ' included only when the line has a discount of its own, and the list
                            ' price is used when nothing is cached.
                            If Not FindCheapestPrice(typLine.ProductID, dicProductPrices, iCheapestPricingEnum, dcLinePrice, bIncludeDiscount) Then
                                dcLinePrice = typLine.ListPrice
                            End If
                            dcPromoPricing = dcPromoPricing + (typLine.Qty * dcLinePrice)
                        End If
                    Next
                    ' For example, covered lines worth 100, plus other lines at 20, less a
                    ' promotion discount of 15, give a promotion total of 105.
                    For Each typPromo As cls_PromotionPrice In typPricingResult.AvailPromotions
                        dcPromoPricing = dcPromoPricing - typPromo._TotalDiscount
                    Next
                End If
            End If

            'reset original price on manual prices
            For Each typLineDetail In typPromoPriceDetail.Lines
                ' Restores every line's unit price from _OrigUnitPrice. Lines that took neither
                ' assignment above get back whatever _OrigUnitPrice already held.
                typLineDetail.UnitPrice = typLineDetail._OrigUnitPrice
            Next

            Dim dcNormalPricing As Decimal = 0
            For Each typLine As cls_GetPromoPriceLine In typPromoPriceDetail.Lines
                Dim bIncludeDiscount As Boolean = False
                If typLine.DiscountAmount <> 0 Or typLine.DiscPercentage <> 0 Then bIncludeDiscount = True
                ' The normal total prices every line, promoted or not, at its cheapest cached
                ' price, or at list price when nothing is cached.
                If Not FindCheapestPrice(typLine.ProductID, dicProductPrices, iCheapestPricingEnum, dcLinePrice, bIncludeDiscount) Then
                    dcLinePrice = typLine.ListPrice
                End If
                dcNormalPricing = dcNormalPricing + (typLine.Qty * dcLinePrice)
            Next
            ' Promotions are dropped when the normal total is lower or none was found. With a
            ' normal total of 110 against 105, promotions are kept; with 100 against 105, they are
            ' dropped. Equal totals keep the promotions.
            If dcNormalPricing < dcPromoPricing Or Not bFoundPromo Then
                typPricingResult.AvailPromotions.Clear()
                typPricingResult.NewLines.Clear()
                For Each typLine As cls_GetPromoPriceLine In typPromoPriceDetail.Lines
                    Dim bIncludeDiscount As Boolean = False
                    If typLine.DiscountAmount <> 0 Or typLine.DiscPercentage <> 0 Then bIncludeDiscount = True

                    ' Lines that came from a promotion are listed for removal by line ID, since
                    ' the promotions no longer apply.
                    If typLine.PromotionPriceID > 0 Then
                        typPricingResult.RemoveLines.Add(typLine.ID)
                    Else
                        Dim typOtherPriceResult As New IMS_PricingResult
                        typOtherPriceResult.UnitPrice = typLine.ListPrice
                        typOtherPriceResult.ProductID = typLine.ProductID
                        typOtherPriceResult.ParamUOMID = typLine.ParamUOMID
                        ' Manual prices are kept as entered. For other lines, the cheapest cached
                        ' price replaces the list price.
                        If typLine.IsManualPrice Then
                            typOtherPriceResult.UnitPrice = typLine.UnitPrice
                        Else
                            If FindCheapestPrice(typLine.ProductID, dicProductPrices, iCheapestPricingEnum, dcLinePrice, bIncludeDiscount) Then
                                ' When the line's own discount is cheapest, the undiscounted price
                                ' is returned with DiscountPerc set, taken from the cached key 1
                                ' price when present, so the discount is carried separately and
                                ' not baked into the unit price.
                                If iCheapestPricingEnum = 18 Then
                                    typOtherPriceResult.DiscountPerc = typLine.DiscPercentage
                                    typOtherPriceResult.UnitPrice = typLine._OrigUnitPrice
                                    If dicProductPrices(1).ContainsKey(typLine.ProductID) Then
                                        typOtherPriceResult.UnitPrice = dicProductPrices(1)(typLine.ProductID)
                                    End If
                                Else
                                    typOtherPriceResult.UnitPrice = dcLinePrice
                                End If
                            End If
                            ' A price result is added when the price changed, or whenever any line
                            ' had its own discount, so discounted lines are reported even at an
                            ' unchanged price.
                            If typOtherPriceResult.UnitPrice <> typLine.UnitPrice Or dicProductPrices.ContainsKey(18) Then
                                typPricingResult.OtherPricingResults.Add(typOtherPriceResult)
                            End If

                        End If

                    End If
                Next
            Else
                For Each typLine As cls_GetPromoPriceLine In typPromoPriceDetail.Lines
                    Dim bIncludeDiscount As Boolean = False
                    If typLine.DiscountAmount <> 0 Or typLine.DiscPercentage <> 0 Then bIncludeDiscount = True

                    ' Covered products are reset to list price when their unit price differs,
                    ' leaving the promotion discounts to be applied separately.
                    If typPricingResult.AffectedProducts.Contains(typLine.ProductID) Then
                        If typLine.ListPrice <> typLine.UnitPrice Then
                            Dim typOtherPrice As New IMS_PricingResult
                            typOtherPrice.UnitPrice = typLine.ListPrice
                            typOtherPrice.ProductID = typLine.ProductID
                            typOtherPrice.ParamUOMID = typLine.ParamUOMID
                            typPricingResult.OtherPricingResults.Add(typOtherPrice)
                        End If
                    Else
                        ' Uncovered, non-promotion lines each get a result starting at list price,
                        ' which is then set to the cheapest cached price or to the original price
                        ' with the line's discount percentage.
                        If typLine.PromotionPriceID = 0 Then
                            Dim typOtherPrice As New IMS_PricingResult
                            typOtherPrice.UnitPrice = typLine.ListPrice
                            typOtherPrice.ProductID = typLine.ProductID
                            typOtherPrice.ParamUOMID = typLine.ParamUOMID
                            typPricingResult.OtherPricingResults.Add(typOtherPrice)
                            If FindCheapestPrice(typLine.ProductID, dicProductPrices, iCheapestPricingEnum, dcLinePrice, bIncludeDiscount) Then
                                If iCheapestPricingEnum = 18 Then
                                    typOtherPrice.DiscountPerc = typLine.DiscPercentage
                                    typOtherPrice.UnitPrice = typLine._OrigUnitPrice
                                Else
                                    typOtherPrice.UnitPrice = dcLinePrice
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            Return typPricingResult
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' After an error, an empty result is returned, so callers see no promotions and no
            ' price changes.
            Return New cls_GetPromoPriceResult
        End Try

    End Function
    ''' <summary>
    ''' Finds the lowest cached price for a product across all rules and reports which rule key gave
    ''' it. Key 18 is skipped unless bIncludeManualDiscount is set. The ByRef outputs are written
    ''' only when a price is found, so callers must check the return value before reading them.
    ''' </summary>
    Private Function FindCheapestPrice(ByVal lProductID As Long, _
                                       ByVal dicProductPrices As Dictionary(Of Integer, Dictionary(Of Long, Decimal)), _
                                       ByRef iCheapestPricingEnum As Integer, _
                                       ByRef decUnitPrice As Decimal, _
                                       ByVal bIncludeManualDiscount As Boolean) As Boolean
        Try

            ' -1 marks that nothing has been compared yet, so the first price found is always
            ' taken.
            Dim decCompare As Decimal = -1
            Dim bFoundPrice As Boolean
            For Each iPricing As Integer In dicProductPrices.Keys
                If (iPricing <> 18 Or bIncludeManualDiscount) AndAlso dicProductPrices(iPricing).ContainsKey(lProductID) Then
                    bFoundPrice = True
                    ' Only a strictly lower price replaces the current one, so on a tie the key
                    ' met first in the dictionary's enumeration wins. For example, key 3 at 12 and
                    ' key 5 at 10 give 10 from key 5.
                    If dicProductPrices(iPricing)(lProductID) < decCompare Or decCompare < 0 Then
                        iCheapestPricingEnum = iPricing
                        decCompare = dicProductPrices(iPricing)(lProductID)
                    End If
                End If
            Next

            If bFoundPrice Then decUnitPrice = decCompare
            Return bFoundPrice
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Prices a sales order line through the pricing code set as MAIN_INVENTORY_PRICING. The
    ''' initial result is replaced by whatever CalculateLinePrice returns, unless the call fails.
    ''' </summary>
    Private Function GetSalesOrderLinePrice(ByVal typPriceDetail As ProductPriceDetail) As IMS_PricingResult
        Dim typPricingResult As New IMS_PricingResult With {.ListPriceFound = False}
        Try
            Dim lPricingCodeID As Long = _typDefaultVar_Pricing.GetValue_DefaultValue("MAIN_INVENTORY_PRICING")
            typPricingResult = CalculateLinePrice(typPriceDetail, lPricingCodeID)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingResult
    End Function
    ''' <summary>
    ''' Generic pricing code lookup. The code's variables map each table type, such as debtor,
    ''' product, pricing group, package type, incoterms, unit and receiver, onto search slots for
    ''' the pricing date. A match returns VariableValue as the unit price; otherwise UnitPriceFound
    ''' stays False.
    ''' </summary>
    Public Function CalculateLinePrice(ByVal typPriceDetail As ProductPriceDetail, ByVal PricingCodeID As Long) As IMS_PricingResult
        Dim typReturn As New IMS_PricingResult With {.UnitPriceFound = False}
        Try
            Dim typPricingSearch As New cls_PricingSearch()
            ' The code's variables are loaded before the code ID is checked, so an invalid code
            ' still triggers this lookup before returning the invalid-code message.
            Dim typNewPricingVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)

            With typPricingSearch
                .PricingCodeID = PricingCodeID
                If .PricingCodeID < 1 Then
                    typReturn.Message = "Invalid Pricing Code."
                    Return typReturn
                End If
                .SearchQuantity = typPriceDetail.Qty

                ' IDs are set by table type and not by slot. AssignToPricingSearch then places
                ' each one in whichever slot the pricing code uses for that type.
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.Debtor, typPriceDetail.CustomerID)
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.InventoryProduct, typPriceDetail.ProductID)
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.PricingGroup, typPriceDetail.ProductGroupID)
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.PackageType, typPriceDetail.PackageTypeID)
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.Incoterms, typPriceDetail.IncoTermID)
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.UnitOfMeasure, typPriceDetail.UOMID)
                typNewPricingVariables.SetPricingTableID(enumPricingTableType.Receiver, typPriceDetail.RecieverID)

                typNewPricingVariables.AssignToPricingSearch(typPricingSearch, typPriceDetail.PricingDate, False)

                If typNewPricingVariables.SearchPricingValues(typPricingSearch, True, True, False) = TrueFalseErrorType.True Then
                    typReturn.UnitPrice = typPricingSearch.VariableValue
                    ' The fixed format ignores regional settings, so 12.5 is shown as "$12.50".
                    typReturn.Message = "Customer Contract - " & typReturn.UnitPrice.ToString("$0.00")
                    typReturn.UnitPriceFound = True
                End If

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Fills the search's PricingTableID slots from the pricing code's parameter record. For each
    ''' numeric field above zero, it looks up the pricing table it names, reads that table's type
    ''' and copies the matching line value into the slot with the same number. For example, field 2
    ''' naming a debtor table sets PricingTableID_2 to the customer ID.
    ''' </summary>
    Private Sub AssignPricing(ByVal typPricingSearch As cls_PricingSearch, ByVal typPriceDetail As IMS_PricingDetail)
        Try
            Dim iNoOfNumFields As Integer = _typConnection.prmParameters.GetNumberNumFields
            Dim lType As Long
            Dim prmParam As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_CODE", typPricingSearch.PricingCodeID, False)

            For i As Integer = 0 To iNoOfNumFields - 1
                ' Numeric fields are numbered from 1, hence i + 1. The tenth field (i = 9) is
                ' never mapped, and fields of zero leave their slot unchanged.
                If prmParam.Numfield(i + 1) > 0 And i <> 9 Then
                    lType = clsParamVar.GetNumericValue(_typConnection, "PRICING_TABLE", ReturnTypes.ID, prmParam.Numfield(i + 1), ReturnTypes.NumField1, False, False)

                    ' Table types not listed here leave their slot as it was, so such a slot
                    ' searches with its prior value.
                    Select Case clsParamVar.GetEnum(_typConnection, "PRICING_TABLE_TYPE_ENUM", lType, ReturnTypes.ID, False)
                        Case EnumPricingTableType.InventoryProduct
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.ProductID)
                        Case EnumPricingTableType.UnitOfMeasure
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.UnitOfMeasureID)
                        Case EnumPricingTableType.Debtor
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.CustomerID)
                        Case EnumPricingTableType.ProductStyle
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.ProductStyleID)
                        Case EnumPricingTableType.CustomerGroup
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.CustomerGroupID)
                        Case EnumPricingTableType.PricingGroup
                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.ProductGroupID)

                        Case EnumPricingTableType.WareHouse

                            SetSearchField(typPricingSearch, "PricingTableID_" & i + 1, typPriceDetail.WarehouseID)

                    End Select

                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets a public field of cls_PricingSearch by name through reflection, so slot numbers built
    ''' as strings in AssignPricing can be applied without a case for each slot.
    ''' </summary>
    Private Sub SetSearchField(ByVal typPricingSearch As cls_PricingSearch, ByVal sFieldName As String, ByVal lValue As Long)
        Try
            Dim typType As Type = GetType(cls_PricingSearch)
            ' GetField returns Nothing for an unknown name, and calling SetValue on it then
            ' throws. That exception, or one from a field type that does not accept a Long, is
            ' reported by the handler and the search is left unchanged.
            typType.GetField(sFieldName).SetValue(typPricingSearch, lValue)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
End Namespace
