' Prices one inventory line by trying a configurable series of volume pricing rules, then weighing
' the first hit against a catalogue price. GetPrice walks the inherited priority list and hands
' each entry to one of four private search methods, each with a plain and an area variant, or to
' the product price level engine. It stops at the first result whose UnitPriceFound is True. Each
' search method fills a cls_PricingSearch with table keys, queries clsPricing.GetPricingValues,
' and clears keys step by step when nothing matches. If no priority rule finds a price the list
' price is used, while the catalogue price is always looked up and wins when its total is not
' higher. Every method reports exceptions through the connection's error handler and returns the
' result it had built so far.
Imports System.Reflection
Imports CommonLibrary.CentralHandlerLibrary
Imports DBStructure
Imports DBConnector
Imports Pricing
Imports Pricing.clsPricingCode

''' <summary>
''' The constructor must run before any GetPrice call, because every method depends on the
''' connection, the price level engine and the decimal precision it sets up.
''' </summary>
Public Class Inventory_Pricing
    Inherits Pricing.Inventory_Pricing

#Region "Declaration"

    ''' <summary>
    ''' Price level engine that supplies level prices and list prices; each instance creates its own
    ''' with its own connection.
    ''' </summary>
    Dim _typPriceLevelPricing As Pricing.ProductPricing
    ''' <summary>
    ''' Shared by all instances. The first constructor call builds it with that instance's
    ''' connection, and later instances reuse it whatever connection they were given.
    ''' </summary>
    Shared _typDefaultVar_ProdPriceLevel As clsDefaultValueVar
    ''' <summary>
    ''' Number of decimal places used to round unit prices and discounted prices. It holds -1 only
    ''' until the constructor reads PRECISIONS_FOR_RESULT; a setting that does not start with a
    ''' number becomes 0 through Val.
    ''' </summary>
    Dim _iNoOfDecimal_ProdPriceLevel As Integer = -1

    ''' <summary>
    ''' Held here so the private methods can pass it to the pricing code lookups, the
    ''' GetPricingValues searches and the error handler.
    ''' </summary>
    Private _typConnection As clsConnectionVars

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Order matters here: the shared defaults reader must exist before the precision is read from
    ''' it, and the price level engine must be ready before any pricing method runs.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)

        'Set our passed in connection vars into our module level variable for use within our methods below...
        _typConnection = typConnection

        ' Only the first instance creates the defaults reader; later instances skip this and read
        ' from the existing one.
        If _typDefaultVar_ProdPriceLevel Is Nothing Then
            _typDefaultVar_ProdPriceLevel = New clsDefaultValueVar(_typConnection, "PRODUCT_PRICE_LEVELS")
        End If

        ' The precision set just below is read as a Value from the PRODUCT_PRICE_LEVELS defaults.
        ' CInt(Val(...)) turns text such as "2" into 2 decimal places.
        _typPriceLevelPricing = New Pricing.ProductPricing(_typConnection)

        'Section: Get Product Price Level Info
        _iNoOfDecimal_ProdPriceLevel = CInt(Val(_typDefaultVar_ProdPriceLevel.GetValue("PRECISIONS_FOR_RESULT", clsDefaultValueVar.EnumReturnValue.Value))) 'we will round to a specific amount of decimal places...

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The returned price is the cheaper, by TotalAmount, of the catalogue price and the first
    ''' priority rule that found a price, or the list price when no rule did.
    ''' </summary>
    Public Overrides Function GetPrice(ByVal typDetail As Pricing.IMS_PricingDetail) As Pricing.IMS_PricingResult
        Dim typResult As New Pricing.IMS_PricingResult

        Try
            Dim typPriceResult As New Pricing.IMS_PricingResult
            Dim typCatalogueResult As New Pricing.IMS_PricingResult

            'Qty should be a positive value...
            If typDetail.Qty < 0 Then
                ' A negative quantity is priced by its magnitude, so -3 is priced as 3. Every
                ' search and total later in this call reads the corrected value.
                typDetail.Qty = Math.Abs(typDetail.Qty)
            End If

            ' Entries are tried in list order, and the first one that finds a price ends the loop.
            ' Position in the list therefore decides which rule applies, not which one is
            ' cheapest.
            For i As Integer = 0 To _typPricingPriority.Length - 1

                ' An EnumID not handled here leaves typPriceResult as the previous pass set it.
                ' That result was not found, or the loop would already have ended, so the loop
                ' simply moves on.
                Select Case _typPricingPriority(i).EnumID

                    Case Pricing.EnumPricingMethodPriority.CustomerDiscountVolume
                        typPriceResult = GetPrice_CustomerDiscountVolume(typDetail, EnumVolumePricingType.Volume)

                    Case Pricing.EnumPricingMethodPriority.CustomerDiscountAreaVolume
                        typPriceResult = GetPrice_CustomerDiscountVolume(typDetail, EnumVolumePricingType.AreaVolume)

                    Case Pricing.EnumPricingMethodPriority.CustomerProductPricingVolume
                        typPriceResult = GetPrice_CustomerProductPricingVolume(typDetail, EnumVolumePricingType.Volume)

                    Case Pricing.EnumPricingMethodPriority.CustomerProductPricingAreaVolume
                        typPriceResult = GetPrice_CustomerProductPricingVolume(typDetail, EnumVolumePricingType.AreaVolume)

                    Case Pricing.EnumPricingMethodPriority.PricingGroupDiscountVolume
                        typPriceResult = GetPrice_PricingGroupDiscountVolume(typDetail, EnumVolumePricingType.Volume)

                    Case Pricing.EnumPricingMethodPriority.PricingGroupDiscountAreaVolume
                        typPriceResult = GetPrice_PricingGroupDiscountVolume(typDetail, EnumVolumePricingType.AreaVolume)

                    Case Pricing.EnumPricingMethodPriority.PricingGroupPriceVolume
                        typPriceResult = GetPrice_PricingGroupPriceVolume(typDetail, EnumVolumePricingType.Volume)

                    Case Pricing.EnumPricingMethodPriority.PricingGroupPriceAreaVolume
                        typPriceResult = GetPrice_PricingGroupPriceVolume(typDetail, EnumVolumePricingType.AreaVolume)
                    Case Pricing.EnumPricingMethodPriority.ProductPriceLevel
                        'get price from ProductPrice class
                        Dim typResult1 As Pricing.ProductPriceResult
                        ' Only customer, date, product, quantity and unit of measure are passed to
                        ' the price level engine, which takes the unit as UOMID.
                        Dim typDetail1 As New Pricing.ProductPriceDetail
                        With typDetail1
                            .CustomerID = typDetail.CustomerID
                            .PricingDate = typDetail.PricingDate
                            .ProductID = typDetail.ProductID
                            .Qty = typDetail.Qty
                            .UOMID = typDetail.UnitOfMeasureID
                        End With
                        ' Only four fields are written here, onto the result object left by the
                        ' previous pass. DiscountPerc, tax and CataloguePrice keep whatever that
                        ' object already held.
                        typResult1 = _typPriceLevelPricing.GetPrice(typDetail1)
                        With typResult1
                            typPriceResult.Message = .Message
                            typPriceResult.UnitPrice = .UnitPrice
                            ' TotalAmount is quantity times the engine's unit price, for example 3
                            ' × 12.50 = 37.50, passed through RoundNumber with -1.
                            typPriceResult.TotalAmount = gcmlFunction.RoundNumber(typDetail.Qty * .UnitPrice, -1)
                            typPriceResult.UnitPriceFound = .PriceFound
                        End With
                End Select

                ' When this entry found nothing, the next priority entry is tried.
                If typPriceResult.UnitPriceFound Then
                    Exit For
                End If

            Next i

            'Get Catalogue Product Price Volume
            typCatalogueResult = GetPrice_CatalogueProductPriceVolume(typDetail)

            ' The catalogue result fetched just above is looked up on every call. The list price
            ' is consulted only when no priority rule found a price, even if the list price would
            ' be lower.
            If typPriceResult.UnitPriceFound = False Then
                'Get List Price Volume
                typPriceResult = GetPrice_ListPrice(typDetail)
            End If

            ' The catalogue price wins ties. Catalogue 90 against 100, or 100 against 100, returns
            ' the catalogue result; 110 against 100 returns the other result.
            If typCatalogueResult.UnitPriceFound Then

                If typPriceResult.UnitPriceFound Then
                    'Check which Price is Smaller
                    If typCatalogueResult.TotalAmount <= typPriceResult.TotalAmount Then
                        typResult = typCatalogueResult
                    Else
                        typResult = typPriceResult
                    End If
                Else
                    typResult = typCatalogueResult
                End If
            Else
                ' With no catalogue price, the priority or list result is returned even when it
                ' too was not found, carrying its Manual Price Required message and UnitPriceFound
                ' False.
                typResult = typPriceResult
            End If


        Catch ex As Exception
            ' Exceptions are reported, not rethrown. The caller then gets typResult as it stood,
            ' which is a new, empty result if the failure came before the final choice.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult

    End Function

    'CUSTOMER DISCOUNT VOLUME
    Private Function GetPrice_CustomerDiscountVolume(ByVal typPriceDetail As Pricing.IMS_PricingDetail, ByVal eVolumePricingType As EnumVolumePricingType) As Pricing.IMS_PricingResult
        ' Finds a customer or general discount percentage for the product group, optionally by
        ' area, and applies it to the product's price level price. In Volume mode the search order
        ' is customer with group, customer alone, group alone, then neither. In AreaVolume mode it
        ' is customer, group and area; then customer and group; then group and area; then group
        ' alone, and the product group is never dropped.
        Dim typResult As New Pricing.IMS_PricingResult

        Dim bPriceFound As Boolean
        Dim typPricingSearch As Pricing.cls_PricingSearch
        ' The result's UnitPrice keeps the undiscounted price level price, while TotalAmount is
        ' built from this discounted value.
        Dim fUnitPriceDisc As Decimal 'refers to the unit price (after discount) of the rate on our price list...

        Try

            'Section: Find any pricing for this transaction...

            'Initialise our new searching class...
            typPricingSearch = New Pricing.cls_PricingSearch
            With typPricingSearch

                'Check for different pricing objects 
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("CDAV", _typConnection)
                Else
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("CDV", _typConnection)
                End If

                ' A pricing code that cannot be resolved gives an ID below 1. The method then
                ' returns only the Invalid Pricing Code message without setting UnitPriceFound,
                ' and GetPrice goes on to the next priority.
                If .PricingCodeID < 1 Then
                    typResult.Message = "Invalid Pricing Code."
                    Exit Try
                End If

                ' Key slots for this code are 1 customer, 2 product group and 3 pickup/delivery
                ' area, with slot 3 set to 0 in Volume mode. The fallback steps below clear slots
                ' to 0 one at a time.
                .PricingTableID_1 = typPriceDetail.CustomerID
                .PricingTableID_2 = typPriceDetail.ProductGroupID
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    .PricingTableID_3 = typPriceDetail.PickupDeliveryAreaID 'CUSTOMER AREA
                Else
                    .PricingTableID_3 = 0
                End If
                ' Built from year, month and day only, so the search date has no time-of-day part.
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                'We should try to get a price searching 1/2/3
                bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                'We could not find a price for this, we should try to search again without an area if we are searching with an area
                If Not bPriceFound AndAlso .PricingTableID_3 <> 0 Then
                    ' Reachable only in AreaVolume mode, since Volume mode set slot 3 to 0. It is
                    ' also skipped when the area ID itself is 0.
                    .PricingTableID_3 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                'We could not find a price for this, we should try to search again without the product group
                If Not bPriceFound AndAlso eVolumePricingType = EnumVolumePricingType.Volume Then
                    ' Volume mode only: this retry keeps the customer but clears the product
                    ' group.
                    .PricingTableID_2 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                'if we still did not get a price, get it without the customer
                If Not bPriceFound Then
                    ' Clearing the customer also restores the product group and area, which
                    ' earlier steps may have cleared. The customer-free search therefore starts
                    ' again from the most specific keys.
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = typPriceDetail.ProductGroupID
                    If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                        .PricingTableID_3 = typPriceDetail.PickupDeliveryAreaID 'CUSTOMER AREA
                    Else
                        .PricingTableID_3 = 0
                    End If
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                'if we still did not get a price, get it without the customer and the product group
                If Not bPriceFound AndAlso eVolumePricingType = EnumVolumePricingType.Volume Then
                    ' Volume mode only: this is the broadest search, with customer and product
                    ' group both cleared.
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                'Get pricing without an area if none was found
                If Not bPriceFound AndAlso .PricingTableID_3 <> 0 Then
                    ' Reached in AreaVolume mode with a non-zero area. The last try is the product
                    ' group alone, with neither customer nor area.
                    .PricingTableID_3 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                Dim strTemp As String
                With typResult
                    ' Each search counts as a match only when GetPricingValues returns True. Any
                    ' other value, including an error, is treated as not found.
                    If bPriceFound Then

                        'PriceLevel Logic will take place here...
                        'Get Price list Price...
                        Dim typPriceResult As Pricing.ProductPriceResult
                        Dim typPriceLevelDetail As New Pricing.ProductPriceDetail
                        With typPriceLevelDetail
                            .CustomerID = typPriceDetail.CustomerID
                            .PricingDate = typPriceDetail.PricingDate
                            .ProductID = typPriceDetail.ProductID
                            .Qty = typPriceDetail.Qty
                            .UOMID = typPriceDetail.UnitOfMeasureID
                        End With
                        ' The discount is applied to the price level price. If the engine has no
                        ' price, the line gets a manual-price result even though a discount row
                        ' matched.
                        typPriceResult = _typPriceLevelPricing.GetPrice(typPriceLevelDetail)
                        If typPriceResult.PriceFound Then

                            'we might ignore these values
                            .TaxAmount = 0
                            .TaxRate = 0

                            ' For this pricing code VariableValue is a percentage, for example 15
                            ' for a 15% discount.
                            .DiscountPerc = gcmlFunction.RoundNumber(typPricingSearch.VariableValue, -1)

                            ' The unit price is rounded to the configured precision before the
                            ' discount is taken, so the discount works on the rounded value.
                            .UnitPrice = gcmlFunction.RoundNumber(typPriceResult.UnitPrice, _iNoOfDecimal_ProdPriceLevel)

                            'Work out the unit price from this...
                            fUnitPriceDisc = gcmlFunction.RoundNumber(.UnitPrice - (.UnitPrice * .DiscountPerc) * 0.01, _iNoOfDecimal_ProdPriceLevel)
                            ' Example: a level price of 20.00 with discount 15 gives 20.00 - 20.00
                            ' × 15 × 0.01 = 17.00 per unit. Quantity 4 then gives 68.00, passed
                            ' through RoundNumber with -1.
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * fUnitPriceDisc, -1)

                            ' The List Price text shows the unrounded engine price with
                            ' FormatCurrency's default digits. The discounted price below is shown
                            ' with the configured precision.
                            strTemp = "List Price: " & FormatCurrency(typPriceResult.UnitPrice)
                            Dim strCustomerName As String
                            ' typPricingSearch still holds the keys of the search that matched, so
                            ' a positive customer slot means a customer-specific discount was
                            ' used.
                            If typPricingSearch.PricingTableID_1 > 0 Then
                                strCustomerName = "  Customer"
                            Else
                                strCustomerName = " "
                            End If
                            'Check that pricing was found...
                            If typPricingSearch.VariableValue <> 0 Then
                                ' Discount details are added only for a non-zero discount. A 0%
                                ' match still sets UnitPriceFound, and its message then shows just
                                ' the list price.
                                strTemp = strTemp & strCustomerName & " Discount"
                                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                                    strTemp = strTemp & " Area"
                                End If
                                strTemp = strTemp & " Volume: " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(CDbl(.DiscountPerc), "Percentage") & "%"
                                strTemp = strTemp & "  Disc. Price: " & FormatCurrency(fUnitPriceDisc, _iNoOfDecimal_ProdPriceLevel)
                            End If
                            .Message = strTemp
                            .UnitPriceFound = True
                        Else
                            .Message = "Manual Price Required!"

                            'we might ignore these values
                            .TaxAmount = 0
                            .TaxRate = 0

                            'work out the total price for the line
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                            ' Without a price level price, the unit price and total come from the
                            ' search's VariableValue. UnitPriceFound stays False, so GetPrice
                            ' moves on to the next priority.
                            .UnitPrice = typPricingSearch.VariableValue
                            .UnitPriceFound = False
                            Exit Try
                        End If
                    Else
                        ' No discount row matched after every fallback. The same manual-price
                        ' result is built from the VariableValue the last search left.
                        .Message = "Manual Price Required!"

                        'we might ignore these values
                        .TaxAmount = 0
                        .TaxRate = 0

                        'work out the total price for the line
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                        .UnitPrice = typPricingSearch.VariableValue
                        .UnitPriceFound = False
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    'CUSTOMER PRODUCT PRICE VOLUME
    Private Function GetPrice_CustomerProductPricingVolume(ByVal typPriceDetail As Pricing.IMS_PricingDetail, ByVal eVolumePricingType As EnumVolumePricingType) As Pricing.IMS_PricingResult
        ' Looks up a fixed unit price for this customer, product and unit of measure, optionally
        ' by area, and falls back to the same product and unit without the customer. Here
        ' VariableValue is the unit price itself, and the price level engine is not used.
        Dim typResult As New Pricing.IMS_PricingResult

        Dim bPriceFound As Boolean
        Dim typPricingSearch As Pricing.cls_PricingSearch

        Try

            'Section: Find any pricing for this transaction...

            'Initialise our new searching class...
            typPricingSearch = New Pricing.cls_PricingSearch
            With typPricingSearch

                'Check for different pricing objects 
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("CPAV", _typConnection)
                Else
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("CPV", _typConnection)
                End If

                If .PricingCodeID < 1 Then
                    typResult.Message = "Invalid Pricing Code."
                    Exit Try
                End If

                ' Slots are 1 customer, 2 product, 3 unit of measure and 4 area, with slot 4 set
                ' to 0 in Volume mode. Slots 2 and 3 are never cleared, so any match is for this
                ' exact product and unit.
                .PricingTableID_1 = typPriceDetail.CustomerID
                .PricingTableID_2 = typPriceDetail.ProductID
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    .PricingTableID_4 = typPriceDetail.PickupDeliveryAreaID 'CUSTOMER AREA
                Else
                    .PricingTableID_4 = 0
                End If
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                'We should try to get a price searching 1/2/3
                bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                'We could not find a price for this, we should try to search again without an area if we are searching with an area
                If Not bPriceFound AndAlso .PricingTableID_4 <> 0 Then
                    ' Only with a non-zero area: this retry keeps the same customer, product and
                    ' unit but drops the area.
                    .PricingTableID_4 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                ' The customer-free search restores the area in AreaVolume mode, because the step
                ' above may have cleared it. In Volume mode this is the last try, with product and
                ' unit only.
                If Not bPriceFound Then
                    'We could not find a price for this, we should try to search again without the customer
                    .PricingTableID_1 = 0
                    If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                        .PricingTableID_4 = typPriceDetail.PickupDeliveryAreaID 'CUSTOMER AREA
                    Else
                        .PricingTableID_4 = 0
                    End If
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                'Get pricing without an area if none was found
                If Not bPriceFound AndAlso .PricingTableID_4 <> 0 Then
                    ' AreaVolume mode's final try uses product and unit alone.
                    .PricingTableID_1 = 0
                    .PricingTableID_4 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                Dim strTemp As String
                With typResult
                    If bPriceFound Then
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0

                        ' The found price is rounded to the configured precision, and the total
                        ' uses the rounded value. If rounding leaves 4.13 and the quantity is 10,
                        ' TotalAmount is 41.30 before RoundNumber with -1.
                        .UnitPrice = gcmlFunction.RoundNumber(typPricingSearch.VariableValue, _iNoOfDecimal_ProdPriceLevel)


                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)

                        strTemp = ""
                        Dim strCustomerName As String
                        ' A positive customer slot in the matched search marks a customer-specific
                        ' price in the message.
                        If typPricingSearch.PricingTableID_1 > 0 Then
                            strCustomerName = "  Customer"
                        Else
                            strCustomerName = " "
                        End If
                        'Check that pricing was found...
                        If typPricingSearch.VariableValue <> 0 Then
                            ' The rule name and price are shown only for a non-zero price. A
                            ' zero-priced match still counts as found and gives a total of 0.
                            strTemp = strTemp & strCustomerName & " Product Pricing"
                            If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                                strTemp = strTemp & " Area"
                            End If
                            strTemp = strTemp & " Volume: " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(CDbl(.UnitPrice), "Currency")
                        End If
                        ' _UnitOfMeasureDesc must not be Nothing here, because Trim is called on
                        ' it. A blank description leaves off the " per " suffix.
                        If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                            strTemp = strTemp & " per " & typPriceDetail._UnitOfMeasureDesc
                        End If

                        .Message = strTemp
                        .UnitPriceFound = True
                    Else
                        ' No price row matched, so UnitPrice and the total come from the
                        ' VariableValue the last search left, and GetPrice tries the next
                        ' priority.
                        .Message = "Manual Price Required!"
                        'we might ignore these values
                        .TaxAmount = 0
                        .TaxRate = 0
                        'work out the total price for the line
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                        .UnitPrice = typPricingSearch.VariableValue
                        .UnitPriceFound = False
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    'PRICE GROUP DISCOUNT VOLUME
    Private Function GetPrice_PricingGroupDiscountVolume(ByVal typPriceDetail As Pricing.IMS_PricingDetail, ByVal eVolumePricingType As EnumVolumePricingType) As Pricing.IMS_PricingResult
        ' Applies the same discount calculation as the customer discount search, keyed on the
        ' debtor pricing group and the product group with slot 1 always 0. The only fallback is
        ' dropping the area; the method never retries without the pricing group or the product
        ' group.
        Dim typResult As New Pricing.IMS_PricingResult

        Dim bPriceFound As Boolean
        Dim typPricingSearch As Pricing.cls_PricingSearch
        Dim fUnitPriceDisc As Decimal 'refers to the unit price (after discount) of the rate on our price list...

        Try

            'Section: Find any pricing for this transaction...

            'Initialise our new searching class...
            typPricingSearch = New Pricing.cls_PricingSearch
            With typPricingSearch

                'Check for different pricing objects 
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("SGDAV", _typConnection)
                Else
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("SGDV", _typConnection)
                End If

                If .PricingCodeID < 1 Then
                    typResult.Message = "Invalid Pricing Code."
                    Exit Try
                End If

                ' Slots are 1 unused (0), 2 debtor pricing group, 3 product group and 4 area, with
                ' slot 4 set to 0 in Volume mode.
                .PricingTableID_1 = 0
                .PricingTableID_2 = typPriceDetail.DebtorPricingGroupID
                .PricingTableID_3 = typPriceDetail.ProductGroupID
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    .PricingTableID_4 = typPriceDetail.PickupDeliveryAreaID 'CUSTOMER AREA
                Else
                    .PricingTableID_4 = 0
                End If
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                'We should try to get a price searching 1/2/3
                bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                'We could not find a price for this, we should try to search again without an area if we are searching with an area
                If Not bPriceFound AndAlso .PricingTableID_4 <> 0 Then
                    ' Only with a non-zero area: this retry keeps the same pricing group and
                    ' product group in any area.
                    .PricingTableID_4 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                Dim strTemp As String
                With typResult
                    If bPriceFound Then
                        'PriceLevel Logic will take place here...
                        'Get Price list Price...
                        Dim typPriceResult As Pricing.ProductPriceResult
                        Dim typPriceLevelDetail As New Pricing.ProductPriceDetail
                        With typPriceLevelDetail
                            .CustomerID = typPriceDetail.CustomerID
                            .PricingDate = typPriceDetail.PricingDate
                            .ProductID = typPriceDetail.ProductID
                            .Qty = typPriceDetail.Qty
                            .UOMID = typPriceDetail.UnitOfMeasureID
                        End With
                        ' The percentage is applied to the price level price. With no level price
                        ' the line gets a manual-price result and GetPrice tries the next
                        ' priority.
                        typPriceResult = _typPriceLevelPricing.GetPrice(typPriceLevelDetail)
                        If typPriceResult.PriceFound Then

                            'we might ignore these values
                            .TaxAmount = 0
                            .TaxRate = 0

                            .DiscountPerc = gcmlFunction.RoundNumber(typPricingSearch.VariableValue, -1)

                            ' Rounded before the discount, so the discount works on the rounded
                            ' unit price.
                            .UnitPrice = gcmlFunction.RoundNumber(typPriceResult.UnitPrice, _iNoOfDecimal_ProdPriceLevel)

                            'Work out the unit price from this...
                            fUnitPriceDisc = gcmlFunction.RoundNumber(.UnitPrice - (.UnitPrice * .DiscountPerc) * 0.01, _iNoOfDecimal_ProdPriceLevel)
                            ' Example: a level price of 50.00 with discount 10 gives 45.00 per
                            ' unit, and quantity 2 gives 90.00 before RoundNumber with -1.
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * fUnitPriceDisc, -1)

                            strTemp = "List Price: " & FormatCurrency(typPriceResult.UnitPrice)
                            'Check that pricing was found...
                            If typPricingSearch.VariableValue <> 0 Then
                                ' No customer prefix is added here, since this rule is never
                                ' customer-specific.
                                strTemp = strTemp & " Pricing Group Discount"
                                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                                    strTemp = strTemp & " Area"
                                End If
                                strTemp = strTemp & " Volume: " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(CDbl(.DiscountPerc), "Percentage") & "%"
                                strTemp = strTemp & "  Disc. Price: " & FormatCurrency(fUnitPriceDisc, _iNoOfDecimal_ProdPriceLevel)
                            End If
                            .Message = strTemp
                            .UnitPriceFound = True
                        Else
                            .Message = "Manual Price Required!"
                            'we might ignore these values
                            .TaxAmount = 0
                            .TaxRate = 0
                            'work out the total price for the line
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                            ' The manual-price fallback takes its unit price and total from the
                            ' search's VariableValue, with UnitPriceFound False.
                            .UnitPrice = typPricingSearch.VariableValue
                            .UnitPriceFound = False
                            Exit Try
                        End If
                    Else
                        .Message = "Manual Price Required!"
                        'we might ignore these values
                        .TaxAmount = 0
                        .TaxRate = 0
                        'work out the total price for the line
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                        ' No group discount row matched, even after dropping the area, so the same
                        ' manual-price result is built.
                        .UnitPrice = typPricingSearch.VariableValue
                        .UnitPriceFound = False
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    'PRICE GROUP PRODUCT PRICE VOLUME
    Private Function GetPrice_PricingGroupPriceVolume(ByVal typPriceDetail As Pricing.IMS_PricingDetail, ByVal eVolumePricingType As EnumVolumePricingType) As Pricing.IMS_PricingResult
        ' Looks up a fixed unit price for the product and unit of measure within the debtor
        ' pricing group, optionally by area. On a miss only the area is dropped.
        Dim typResult As New Pricing.IMS_PricingResult

        Dim bPriceFound As Boolean
        Dim typPricingSearch As Pricing.cls_PricingSearch

        Try
            'Section: Find any pricing for this transaction...

            'Initialise our new searching class...
            typPricingSearch = New Pricing.cls_PricingSearch
            With typPricingSearch

                'Check for different pricing objects 
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("SGPAV", _typConnection)
                Else
                    'Get the pricing code ID 
                    .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("SGPV", _typConnection)
                End If

                If .PricingCodeID < 1 Then
                    typResult.Message = "Invalid Pricing Code."
                    Exit Try
                End If

                ' Slots are 1 unused (0), 2 product, 3 unit of measure, 4 debtor pricing group and
                ' 5 area, with slot 5 set to 0 in Volume mode.
                .PricingTableID_1 = 0
                .PricingTableID_2 = typPriceDetail.ProductID
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID
                .PricingTableID_4 = typPriceDetail.DebtorPricingGroupID
                If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                    .PricingTableID_5 = typPriceDetail.PickupDeliveryAreaID 'CUSTOMER AREA
                Else
                    .PricingTableID_5 = 0
                End If
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                'We should try to get a price searching 1/2/3
                bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                'We could not find a price for this, we should try to search again without an area if we are searching with an area
                If Not bPriceFound AndAlso .PricingTableID_5 <> 0 Then
                    ' Only with a non-zero area: this retry keeps the same product, unit and
                    ' pricing group in any area.
                    .PricingTableID_5 = 0
                    bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True
                End If

                Dim strTemp As String
                With typResult
                    If bPriceFound Then
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0

                        ' VariableValue is the unit price for this code. It is rounded to the
                        ' configured precision before the total is taken.
                        .UnitPrice = gcmlFunction.RoundNumber(typPricingSearch.VariableValue, _iNoOfDecimal_ProdPriceLevel)

                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)

                        strTemp = ""
                        'Check that price was found...
                        If typPricingSearch.VariableValue <> 0 Then
                            ' No customer prefix comes before this text, so it starts with a
                            ' space.
                            strTemp = strTemp & " Pricing Group Price"
                            If eVolumePricingType = EnumVolumePricingType.AreaVolume Then
                                strTemp = strTemp & " Area"
                            End If
                            strTemp = strTemp & " Volume: " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(CDbl(.UnitPrice), "Currency")
                        End If
                        If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                            strTemp = strTemp & " per " & typPriceDetail._UnitOfMeasureDesc
                        End If
                        .Message = strTemp
                        .UnitPriceFound = True
                    Else
                        .Message = "Manual Price Required!"
                        'we might ignore these values
                        .TaxAmount = 0
                        .TaxRate = 0
                        'work out the total price for the line
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                        ' The search's VariableValue becomes the unit price on a miss, with
                        ' UnitPriceFound False.
                        .UnitPrice = typPricingSearch.VariableValue
                        .UnitPriceFound = False
                    End If
                End With
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult

    End Function

    'CATALOGUE PRODUCT PRICE VOLUME
    Private Function GetPrice_CatalogueProductPriceVolume(ByVal typPriceDetail As Pricing.IMS_PricingDetail) As Pricing.IMS_PricingResult
        ' Runs one search for a catalogue price of this product and unit of measure, with no
        ' fallback and no area. GetPrice calls it on every request and compares its total with the
        ' price it chose.
        Dim typResult As New Pricing.IMS_PricingResult

        Dim bPriceFound As Boolean
        Dim typPricingSearch As Pricing.cls_PricingSearch

        Try

            'Section: Find any pricing for this transaction...

            'Initialise our new searching class...
            typPricingSearch = New Pricing.cls_PricingSearch
            With typPricingSearch

                'Get the pricing code ID 
                .PricingCodeID = Pricing.clsPricingCode.GetPricingCodeID("CPPV", _typConnection)

                If .PricingCodeID < 1 Then
                    typResult.Message = "Invalid Pricing Code."
                    Exit Try
                End If

                ' Slots are 1 unused (0), 2 product, 3 unit of measure and 4 unused (0).
                .PricingTableID_1 = 0
                .PricingTableID_2 = typPriceDetail.ProductID
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID
                .PricingTableID_4 = 0
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                'We should try to get a price searching 1/2/3
                bPriceFound = clsPricing.GetPricingValues(typPricingSearch, _typConnection) = TrueFalseErrorType.True

                Dim strTemp As String
                With typResult
                    If bPriceFound Then
                        ' No other method in this class sets CataloguePrice, so it marks results
                        ' that came from this catalogue match.
                        .CataloguePrice = True

                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0

                        .UnitPrice = gcmlFunction.RoundNumber(typPricingSearch.VariableValue, _iNoOfDecimal_ProdPriceLevel)

                        ' TotalAmount is the value GetPrice compares, computed from the rounded
                        ' unit price.
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)

                        strTemp = ""
                        'Check that price was found...
                        If typPricingSearch.VariableValue <> 0 Then
                            strTemp = strTemp & " Catalogue Product Price Volume: " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(CDbl(.UnitPrice), "Currency")
                        End If
                        If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                            strTemp = strTemp & " per " & typPriceDetail._UnitOfMeasureDesc
                        End If
                        .Message = strTemp
                        .UnitPriceFound = True
                    Else
                        .Message = "Manual Price Required!"
                        'we might ignore these values
                        .TaxAmount = 0
                        .TaxRate = 0

                        'work out the total price for the line
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * typPricingSearch.VariableValue, -1)
                        ' On a miss UnitPriceFound is False, so GetPrice ignores this result and
                        ' keeps the other one.
                        .UnitPrice = typPricingSearch.VariableValue
                        .UnitPriceFound = False
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    'LIST PRICE
    Private Function GetPrice_ListPrice(ByVal typPriceDetail As Pricing.IMS_PricingDetail) As Pricing.IMS_PricingResult
        ' Acts as the final fallback in GetPrice when no priority rule found a price. It calls
        ' GetListPrice on the price level engine rather than GetPrice.
        Dim typResult As New Pricing.IMS_PricingResult

        Try

            'Section: Find any pricing for this transaction...

            Dim strTemp As String
            With typResult
                'PriceLevel Logic will take place here...
                'Get Price list Price...
                Dim typPriceResult As Pricing.ProductPriceResult
                Dim typPriceLevelDetail As New Pricing.ProductPriceDetail
                With typPriceLevelDetail
                    .CustomerID = typPriceDetail.CustomerID
                    .PricingDate = typPriceDetail.PricingDate
                    .ProductID = typPriceDetail.ProductID
                    .Qty = typPriceDetail.Qty
                    .UOMID = typPriceDetail.UnitOfMeasureID
                End With
                typPriceResult = _typPriceLevelPricing.GetListPrice(typPriceLevelDetail)
                If typPriceResult.PriceFound Then

                    'we might ignore these values
                    .TaxAmount = 0
                    .TaxRate = 0

                    .DiscountPerc = 0

                    ' Rounded to the configured precision. Quantity 2 at a rounded 9.99 gives a
                    ' total of 19.98 before RoundNumber with -1.
                    .UnitPrice = gcmlFunction.RoundNumber(typPriceResult.UnitPrice, _iNoOfDecimal_ProdPriceLevel)

                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)

                    ' The message shows the unrounded engine price, while UnitPrice holds the
                    ' rounded one.
                    strTemp = "List Price: " & FormatCurrency(typPriceResult.UnitPrice)
                    If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                        strTemp = strTemp & " per " & typPriceDetail._UnitOfMeasureDesc
                    End If
                    .Message = strTemp
                    .UnitPriceFound = True
                Else
                    .Message = "Manual Price Required!"

                    'we might ignore these values
                    .TaxAmount = 0
                    .TaxRate = 0

                    ' No search is made in this method, so a miss sets the unit price and total to
                    ' 0 instead of taking them from a search value.
                    .TotalAmount = 0
                    .UnitPrice = 0
                    .UnitPriceFound = False
                    Exit Try
                End If
            End With

        Catch ex As Exception
            ' Reported like the other methods; the caller gets the result as built so far.
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

#End Region

End Class
