' Works out the sales price for one line from its customer, product, unit of measure, quantity,
' date and groups. It does this by trying a series of volume pricing lookups and then choosing one
' result. GetPrice walks the inherited priority list and hands each entry to one of the private
' GetPrice_ helpers. It stops at the first helper that reports a unit price; if none does,
' GetPrice_ListPrice supplies the fallback. Each helper fills a cls_PricingSearch with a pricing
' code, up to five table keys, a date and a quantity, calls clsPricing.GetPricingValues, and
' clears keys one at a time to retry wider matches. A catalogue volume price is always looked up
' as well and replaces the chosen price whenever its total is not higher.
Imports DBStructure
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities.clsEnums
Imports LANTAVIA.InterfacesWin.clsEnums

''' <summary>
''' Relies on the base class for _typPricingPriority, whose order decides which pricing method
''' GetPrice tries first.
''' </summary>
Public Class Inventory_Pricing
    Inherits DBStructure.Inventory_Pricing

    ''' <summary>
    ''' Price-level lookup that gives the undiscounted unit price for the discount methods and for
    ''' the price-level priority entry, and gives the list price through GetListPrice.
    ''' </summary>
    Private _typPriceLevelPricing As ProductPricing
    ''' <summary>
    ''' Shared across instances. It is created during the first construction with that instance's
    ''' connection and then reused by every later instance, whichever connection that instance was
    ''' given. It supplies the settings stored under PRODUCT_PRICE_LEVELS.
    ''' </summary>
    Private Shared _typDefaultVar_ProdPriceLevel As clsDefaultValueVar
    ''' <summary>
    ''' Decimal places used to round unit prices and discounted unit prices; the constructor
    ''' replaces the -1 start value before any pricing method can run.
    ''' </summary>
    Private _iNoOfDecimal_ProdPriceLevel As Integer = -1

    ''' <summary>
    ''' Connection passed to every pricing-code lookup, pricing search, price-level call and error
    ''' handler call in this class.
    ''' </summary>
    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' The order of steps matters. The connection field must be set before the shared settings
    ''' object and ProductPricing are built from it, and the settings object must exist before the
    ''' precision is read from it.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
        _typConnection = typConnection


        If _typDefaultVar_ProdPriceLevel Is Nothing _
            Then _typDefaultVar_ProdPriceLevel = New clsDefaultValueVar(_typConnection, "PRODUCT_PRICE_LEVELS")
        _typPriceLevelPricing = New ProductPricing(_typConnection)
        ' Val turns the stored setting text into a Double, and the assignment to an Integer field
        ' then rounds away any fraction.
        _iNoOfDecimal_ProdPriceLevel = Val(_typDefaultVar_ProdPriceLevel.GetValue("PRECISIONS_FOR_RESULT", EnumReturnValue.Value)) 'calculated value decimal places
    End Sub


    ''' <summary>
    ''' Returns one priced result for the line: the first priority method that finds a price, or the
    ''' list price if none does, then replaced by the catalogue volume price when that total is
    ''' lower or equal.
    ''' </summary>
    Public Overrides Function GetPrice(ByVal typDetail As IMS_PricingDetail) As IMS_PricingResult
        Dim typResult As New IMS_PricingResult
        Try
            Dim typDummyResult As New IMS_PricingResult
            Dim typCataloguePriceResult As New IMS_PricingResult

            ' A negative quantity is turned positive, so every lookup and total below works on its
            ' magnitude; for example, -4 is priced as 4.
            If typDetail.Qty < 0 Then typDetail.Qty = Math.Abs(typDetail.Qty)

            ' Entries are tried in array order. Only a matching Case replaces typDummyResult, so
            ' an entry with no Case here leaves the previous result in place, and that result is
            ' always a not-found one because a found one would already have ended the loop.
            For i As Integer = 0 To _typPricingPriority.Length - 1
                Select Case _typPricingPriority(i).EnumID

                    Case EnumPricingMethodPriority.CUSTOMERDISCOUNTVOLUME       '5
                        typDummyResult = GetPrice_CustomerDiscountVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_VOLUME)

                    Case EnumPricingMethodPriority.CUSTOMERDISCOUNTAREAVOLUME   '10
                        typDummyResult = GetPrice_CustomerDiscountVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA)

                    Case EnumPricingMethodPriority.CUSTOMERPRODUCTPRICING      '6
                        typDummyResult = GetPrice_CustomerProductPricingVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_VOLUME)

                    Case EnumPricingMethodPriority.CUSTOMERPRODUCTPRICINGAREA  '11
                        typDummyResult = GetPrice_CustomerProductPricingVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA)

                    Case EnumPricingMethodPriority.PRICINGGROUPDISCVOLUME      '7
                        typDummyResult = GetPrice_PricingGroupDiscountVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_VOLUME)

                    Case EnumPricingMethodPriority.PRICINGGROUPDISCAREAVOLUME  '12
                        typDummyResult = GetPrice_PricingGroupDiscountVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA)

                    Case EnumPricingMethodPriority.PRICINGGROUPPRICEVOLUME     '8
                        typDummyResult = GetPrice_PricingGroupPriceVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_VOLUME)

                    Case EnumPricingMethodPriority.PRICINGGROUPPRICEAREAVOLUME '13
                        typDummyResult = GetPrice_PricingGroupPriceVolume(typDetail, clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA)

                    Case EnumPricingMethodPriority.CUSTOMERPRODUCTLEVEL        '1
                        ' Unlike the other entries, this one calls ProductPricing directly and
                        ' runs no pricing-code search.
                        Dim typ As ProductPriceDetail = New ProductPriceDetail() With {.CustomerID = typDetail.CustomerID, .PricingDate = typDetail.PricingDate,
                                                                                    .ProductID = typDetail.ProductID, .Qty = typDetail.Qty, .UOMID = typDetail.UnitOfMeasureID}
                        ' Only the message, unit price and found flag are copied from the
                        ' price-level result, and the total is worked out from that unit price.
                        ' The other fields keep the values already on typDummyResult.
                        With _typPriceLevelPricing.GetPrice(typ)
                            typDummyResult.Message = .Message
                            typDummyResult.UnitPrice = .UnitPrice
                            typDummyResult.TotalAmount = gcmlFunction.RoundNumber(typDetail.Qty * .UnitPrice, -1)
                            typDummyResult.UnitPriceFound = .PriceFound
                        End With

                End Select
                ' The first entry that reports a price ends the search, so later entries are never
                ' consulted even if they would be cheaper.
                If typDummyResult.UnitPriceFound Then
                    Exit For
                End If

            Next

            ' The catalogue price is looked up whether or not a priority method matched, so it can
            ' still undercut that method.
            typCataloguePriceResult = GetPrice_CatalogueProductPriceVolume(typDetail)

            ' The list price is used only when no priority entry found a price, and it may itself
            ' come back as not found.
            If Not typDummyResult.UnitPriceFound Then
                typDummyResult = GetPrice_ListPrice(typDetail)
            End If

            ' A found catalogue price wins on a lower or equal total. For example, catalogue 90.00
            ' against 100.00 picks the catalogue, 100.00 against 100.00 also picks the catalogue,
            ' and 110.00 against 100.00 keeps the other result. When neither is found, the
            ' not-found result from the list price is returned.
            If typCataloguePriceResult.UnitPriceFound Then
                If typDummyResult.UnitPriceFound Then
                    If typCataloguePriceResult.TotalAmount <= typDummyResult.TotalAmount Then
                        typResult = typCataloguePriceResult
                    Else
                        typResult = typDummyResult
                    End If
                Else
                    typResult = typCataloguePriceResult
                End If
            Else
                typResult = typDummyResult
            End If

        Catch ex As Exception
            ' On any exception the error is reported and typResult is returned as it stood, which
            ' is a blank new result if the failure came before the final choice.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Finds a volume discount percentage for the customer and product group, and for the area type
    ''' also the pickup/delivery area. It then applies that percentage to the price-level unit
    ''' price. The searches run from the narrowest key set to the widest and stop at the first
    ''' match.
    ''' </summary>
    Private Function GetPrice_CustomerDiscountVolume(ByVal typPriceDetail As IMS_PricingDetail, ByVal eVolumePricingType As clsPricingCode.EnumVolumePricingType) As IMS_PricingResult
        Dim typPricingResult As New IMS_PricingResult
        Try
            Dim Found As Boolean
            Dim clsPricingSearch_Discount As New cls_PricingSearch
            With clsPricingSearch_Discount
                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("CDAV", _typConnection) 'volume price per area
                Else
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("CDV", _typConnection) 'volume price
                End If

                ' A missing pricing code ends the method before any search, with only the message
                ' set on the new result; GetPrice then judges it by its UnitPriceFound flag like
                ' any other result.
                If .PricingCodeID < 1 Then
                    typPricingResult.Message = "Invalid Pricing Code."
                    Return typPricingResult
                End If

                .PricingTableID_1 = typPriceDetail.CustomerID 'customer
                .PricingTableID_2 = typPriceDetail.ProductGroupID 'product group
                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingTableID_3 = typPriceDetail.PickupDeliveryAreaID 'pick up delivery area
                Else
                    .PricingTableID_3 = 0 'pick up delivery area
                End If
                ' The date is rebuilt from year, month and day so any time of day is left out of
                ' the search.
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                ' Only TrueVal counts as found; any other return, including an error value, falls
                ' through to the next, wider search. With keys customer/group/area, the volume
                ' type searches (C,G,0), (C,0,0), (0,G,0), (0,0,0). The area type searches
                ' (C,G,A), (C,G,0), (0,G,A), (0,G,0), and when the area ID is 0 this shrinks to
                ' (C,G,0), (0,G,0).
                Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                If Not Found AndAlso .PricingTableID_3 <> 0 Then 'remove area and try again
                    .PricingTableID_3 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If
                If Not Found AndAlso eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_VOLUME Then 'remove product group and try again
                    .PricingTableID_2 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If
                ' Restores the product group and area that earlier steps may have cleared, so the
                ' search without a customer starts again from the full key set.
                If Not Found Then 'remove customer and try again
                    .PricingTableID_1 = 0 'customer
                    .PricingTableID_2 = typPriceDetail.ProductGroupID 'product group
                    If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                        .PricingTableID_3 = typPriceDetail.PickupDeliveryAreaID 'pick up delivery area
                    Else
                        .PricingTableID_3 = 0 'pick up delivery area
                    End If
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If

                If Not Found AndAlso eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_VOLUME Then 'remove product group and try again
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If

                If Not Found AndAlso .PricingTableID_3 <> 0 Then 'remove and area
                    .PricingTableID_3 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If

                With typPricingResult
                    Dim typProdPriceResult As ProductPriceResult
                    ' A match supplies only the discount percentage. The undiscounted unit price
                    ' must still come from ProductPricing, and without it no price can be quoted.
                    If Found Then
                        Dim typProdPriceDetail As New ProductPriceDetail With {.CustomerID = typPriceDetail.CustomerID, .PricingDate = typPriceDetail.PricingDate,
                                                                            .ProductID = typPriceDetail.ProductID, .Qty = typPriceDetail.Qty, .UOMID = typPriceDetail.UnitOfMeasureID}
                        typProdPriceResult = _typPriceLevelPricing.GetPrice(typProdPriceDetail)
                        If typProdPriceResult.PriceFound Then
                            .TaxAmount = 0
                            .TaxRate = 0
                            ' In this method, VariableValue holds the percentage found by the last
                            ' successful search.
                            .DiscountPerc = gcmlFunction.RoundNumber(clsPricingSearch_Discount.VariableValue, -1)
                            .UnitPrice = gcmlFunction.RoundNumber(typProdPriceResult.UnitPrice, _iNoOfDecimal_ProdPriceLevel)
                            ' Worked example: a unit price of 20.00 with a 10 percent discount
                            ' gives 20 - 20*10*0.01 = 18.00, and a quantity of 5 gives a total of
                            ' 90.00. UnitPrice keeps the undiscounted 20.00, so only TotalAmount
                            ' carries the discount, and that total is what GetPrice compares with
                            ' the catalogue price.
                            Dim dblDiscUnitPrice As Decimal = gcmlFunction.RoundNumber(.UnitPrice - (.UnitPrice * .DiscountPerc * 0.01), _iNoOfDecimal_ProdPriceLevel)
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * dblDiscUnitPrice, -1)
                            Dim strMessage As String = "List Price: " & FormatCurrency(typProdPriceResult.UnitPrice)
                            Dim strPriceDesc As String
                            ' PricingTableID_1 still holds the customer only when the match came
                            ' from one of the customer-specific searches, so it tells the message
                            ' which level supplied the discount.
                            If clsPricingSearch_Discount.PricingTableID_1 > 0 Then
                                strPriceDesc = "  Customer"
                            Else
                                strPriceDesc = " "
                            End If
                            ' A zero discount leaves the message as just the list price.
                            If clsPricingSearch_Discount.VariableValue <> 0 Then
                                strMessage &= strPriceDesc & " Discount"
                                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                                    strMessage &= " Area"
                                End If
                                strMessage &= " Volume: " & Me._typConnection.chlHandler.MultiLingualObject.FormatNumber(.DiscountPerc, "Percentage") & "%"
                                strMessage &= "  Disc. Price: " & FormatCurrency(dblDiscUnitPrice, _iNoOfDecimal_ProdPriceLevel)
                            End If
                            .Message = strMessage
                            .UnitPriceFound = True
                        Else
                            ' The price level has no price for this product, so the result is
                            ' marked not found and GetPrice moves on to its next entry.
                            .Message = "Manual Price Required!"
                            .TaxAmount = 0
                            .TaxRate = 0
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                            .UnitPrice = clsPricingSearch_Discount.VariableValue
                            .UnitPriceFound = False
                            Return typPricingResult
                        End If
                    Else
                        ' No discount row matched at any level, so the amounts come from whatever
                        ' VariableValue the last search left, and the flag stays false.
                        .Message = "Manual Price Required!"
                        .TaxAmount = 0
                        .TaxRate = 0
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                        .UnitPrice = clsPricingSearch_Discount.VariableValue
                        .UnitPriceFound = False
                    End If
                End With 'end of with typPricingResult
            End With 'end of with clsPricingSearch_Discount
        Catch ex As Exception
            ' A failure is reported through the connection's error handler, and the result is
            ' returned in whatever state it had reached.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingResult
    End Function

    ''' <summary>
    ''' Looks up a fixed volume unit price for this customer, product and unit of measure,
    ''' optionally narrowed by area. Product and unit of measure are never cleared, so a matching
    ''' row must always fit both.
    ''' </summary>
    Private Function GetPrice_CustomerProductPricingVolume(ByVal typPriceDetail As IMS_PricingDetail, ByVal eVolumePricingType As clsPricingCode.EnumVolumePricingType) As IMS_PricingResult
        Dim typPricingResult As New IMS_PricingResult
        Try
            Dim Found As Boolean
            Dim clsPricingSearch_Discount As New cls_PricingSearch
            With clsPricingSearch_Discount

                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("CPAV", _typConnection) 'area volume price
                Else
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("CPV", _typConnection) 'volume price
                End If

                If .PricingCodeID < 1 Then
                    typPricingResult.Message = "Invalid Pricing Code."
                    Return typPricingResult
                End If

                .PricingTableID_1 = typPriceDetail.CustomerID 'customer
                .PricingTableID_2 = typPriceDetail.ProductID 'product
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID 'unit of measurer

                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingTableID_4 = typPriceDetail.PickupDeliveryAreaID 'pick up delivery area
                Else
                    .PricingTableID_4 = 0 'pick up delivery area
                End If

                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                ' With keys customer/area, the area type searches (C,A), (C,0), (0,A), (0,0). For
                ' the volume type the area is already 0, so the searches are just (C,0) and then
                ' (0,0).
                Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal

                If Not Found AndAlso .PricingTableID_4 <> 0 Then 'remove area
                    .PricingTableID_4 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If


                ' Puts the area back, because the previous step may have cleared it, so the search
                ' without a customer still tries the area first.
                If Not Found Then 'remove customer
                    .PricingTableID_1 = 0

                    If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                        .PricingTableID_4 = typPriceDetail.PickupDeliveryAreaID 'pick up delivery area
                    Else
                        .PricingTableID_4 = 0 'pick up delivery area
                    End If

                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If

                ' The customer is already 0 at this point; only the area is dropped for the last,
                ' widest search.
                If Not Found AndAlso .PricingTableID_4 <> 0 Then 'remove area
                    .PricingTableID_1 = 0 'customer   
                    .PricingTableID_4 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If


                With typPricingResult
                    If Found Then
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0
                        ' Here VariableValue is the unit price itself. For example, a found 4.5
                        ' with a quantity of 10 gives a unit price of 4.5 at the configured
                        ' precision and a total of 45.
                        .UnitPrice = gcmlFunction.RoundNumber(clsPricingSearch_Discount.VariableValue, _iNoOfDecimal_ProdPriceLevel)
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)
                        Dim strMessage As String = ""
                        Dim strPriceDesc As String
                        ' A customer key still in place after the search means a customer-specific
                        ' row matched, and the message says so.
                        If clsPricingSearch_Discount.PricingTableID_1 > 0 Then
                            strPriceDesc = "  Customer"
                        Else
                            strPriceDesc = " "
                        End If
                        If clsPricingSearch_Discount.VariableValue <> 0 Then
                            strMessage &= strPriceDesc & " Product Pricing"
                            If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                                strMessage &= " Area"
                            End If
                            strMessage &= " Volume: " & Me._typConnection.chlHandler.MultiLingualObject.FormatNumber(.UnitPrice, "Currency")
                        End If
                        ' The unit text is appended even when the price part was left out, so a
                        ' zero price gives a message of just " per" and the unit.
                        If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                            strMessage &= " per " & typPriceDetail._UnitOfMeasureDesc
                        End If
                        .Message = strMessage
                        .UnitPriceFound = True
                    Else
                        .Message = "Manual Price Required!"
                        .TaxAmount = 0
                        .TaxRate = 0
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                        .UnitPrice = clsPricingSearch_Discount.VariableValue
                        .UnitPriceFound = False
                    End If
                End With 'end of with typPricingResult
            End With 'end of with clsPricingSearch_Discount
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingResult
    End Function

    ''' <summary>
    ''' Finds a discount percentage for the debtor pricing group and product group, never for a
    ''' single customer. It applies that percentage to the price-level unit price in the same way as
    ''' the customer discount method.
    ''' </summary>
    Private Function GetPrice_PricingGroupDiscountVolume(ByVal typPriceDetail As IMS_PricingDetail, ByVal eVolumePricingType As clsPricingCode.EnumVolumePricingType) As IMS_PricingResult
        Dim typPricingResult As New IMS_PricingResult
        Try
            Dim Found As Boolean
            Dim clsPricingSearch_Discount As New cls_PricingSearch
            With clsPricingSearch_Discount
                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("SGDAV", _typConnection) 'area volume discount
                Else
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("SGDV", _typConnection) 'volume discount
                End If

                If .PricingCodeID < 1 Then
                    typPricingResult.Message = "Invalid Pricing Code."
                    Return typPricingResult
                End If

                .PricingTableID_1 = 0 'customer
                .PricingTableID_2 = typPriceDetail.DebtorPricingGroupID 'debtor pricing group
                .PricingTableID_3 = typPriceDetail.ProductGroupID 'product group
                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingTableID_4 = typPriceDetail.PickupDeliveryAreaID 'pick up delivery area
                Else
                    .PricingTableID_4 = 0 'pick up delivery area
                End If
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                ' The only fallback drops the area; the group keys are never cleared, so both
                ' groups must match a row.
                Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                If Not Found AndAlso .PricingTableID_4 <> 0 Then 'remove and try again
                    .PricingTableID_4 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If

                With typPricingResult
                    Dim typProdPriceResult As ProductPriceResult
                    If Found Then
                        Dim typProdPriceDetail As New ProductPriceDetail With {.CustomerID = typPriceDetail.CustomerID, .PricingDate = typPriceDetail.PricingDate,
                                                                            .ProductID = typPriceDetail.ProductID, .Qty = typPriceDetail.Qty, .UOMID = typPriceDetail.UnitOfMeasureID}
                        typProdPriceResult = _typPriceLevelPricing.GetPrice(typProdPriceDetail)
                        ' As with the customer discount, a discount is useless without a
                        ' price-level unit price to apply it to.
                        If typProdPriceResult.PriceFound Then
                            .TaxAmount = 0
                            .TaxRate = 0
                            .DiscountPerc = gcmlFunction.RoundNumber(clsPricingSearch_Discount.VariableValue, -1)
                            .UnitPrice = gcmlFunction.RoundNumber(typProdPriceResult.UnitPrice, _iNoOfDecimal_ProdPriceLevel)
                            ' Worked example: 15 percent off a 40.00 unit price gives 40 -
                            ' 40*15*0.01 = 34.00 per unit, and a quantity of 2 gives a total of
                            ' 68.00, while UnitPrice stays at 40.00.
                            Dim dblDiscUnitPrice As Decimal = gcmlFunction.RoundNumber(.UnitPrice - (.UnitPrice * .DiscountPerc * 0.01), _iNoOfDecimal_ProdPriceLevel)
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * dblDiscUnitPrice, -1)
                            Dim strMessage As String = "List Price: " & FormatCurrency(typProdPriceResult.UnitPrice)
                            ' The message never mentions a customer, because the customer key is
                            ' always 0 in this search.
                            If clsPricingSearch_Discount.VariableValue <> 0 Then
                                strMessage &= " Pricing Group Discount"
                                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                                    strMessage &= " Area"
                                End If
                                strMessage &= " Volume: " & Me._typConnection.chlHandler.MultiLingualObject.FormatNumber(.DiscountPerc, "Percentage") & "%"
                                strMessage &= "  Disc. Price: " & FormatCurrency(dblDiscUnitPrice, _iNoOfDecimal_ProdPriceLevel)
                            End If
                            .Message = strMessage
                            .UnitPriceFound = True
                        Else
                            ' The price level has no price for the product, so the result is
                            ' marked not found and GetPrice tries its next entry.
                            .Message = "Manual Price Required!"
                            .TaxAmount = 0
                            .TaxRate = 0
                            .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                            .UnitPrice = clsPricingSearch_Discount.VariableValue
                            .UnitPriceFound = False
                            Return typPricingResult
                        End If
                    Else
                        .Message = "Manual Price Required!"
                        .TaxAmount = 0
                        .TaxRate = 0
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                        .UnitPrice = clsPricingSearch_Discount.VariableValue
                        .UnitPriceFound = False
                    End If
                End With 'end of with typPricingResult

            End With 'end of with clsPricingSearch_Discount

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingResult
    End Function

    ''' <summary>
    ''' Looks up a fixed volume unit price for the product and unit of measure within the debtor
    ''' pricing group, with the area held in the fifth key.
    ''' </summary>
    Private Function GetPrice_PricingGroupPriceVolume(ByVal typPriceDetail As IMS_PricingDetail, ByVal eVolumePricingType As clsPricingCode.EnumVolumePricingType) As IMS_PricingResult
        Dim typPricingResult As New IMS_PricingResult
        Try
            Dim Found As Boolean
            Dim clsPricingSearch_Discount As New cls_PricingSearch
            With clsPricingSearch_Discount

                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("SGPAV", _typConnection) 'area volume discount
                Else
                    .PricingCodeID = clsPricingCode.GetPricingCodeID("SGPV", _typConnection) 'volume discount
                End If

                If .PricingCodeID < 1 Then
                    typPricingResult.Message = "Invalid Pricing Code."
                    Return typPricingResult
                End If

                .PricingTableID_1 = 0 'customer
                .PricingTableID_2 = typPriceDetail.ProductID 'product
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID 'unit of measure
                .PricingTableID_4 = typPriceDetail.DebtorPricingGroupID 'debtor pricing group
                If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                    .PricingTableID_5 = typPriceDetail.PickupDeliveryAreaID 'pick up delivery area
                Else
                    .PricingTableID_5 = 0 'pick up delivery area
                End If
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                ' As with the group discount, a miss drops only the area and retries once;
                ' product, unit of measure and debtor group are never cleared.
                Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                If Not Found AndAlso .PricingTableID_5 <> 0 Then 'remove and area and try again
                    .PricingTableID_5 = 0
                    Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal
                End If

                With typPricingResult
                    If Found Then
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0
                        ' VariableValue is taken as the unit price and rounded to the configured
                        ' precision; the total then uses that rounded price.
                        .UnitPrice = gcmlFunction.RoundNumber(clsPricingSearch_Discount.VariableValue, _iNoOfDecimal_ProdPriceLevel)
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)
                        Dim strMessage As String = ""
                        If clsPricingSearch_Discount.VariableValue <> 0 Then
                            strMessage &= " Pricing Group Price"
                            If eVolumePricingType = clsPricingCode.EnumVolumePricingType.CUSTOMER_EXCEL_AREA Then
                                strMessage &= " Area"
                            End If
                            strMessage &= " Volume: " & Me._typConnection.chlHandler.MultiLingualObject.FormatNumber(.UnitPrice, "Currency")
                        End If
                        ' The unit text is appended even when the price part was left out.
                        If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                            strMessage &= " per " & typPriceDetail._UnitOfMeasureDesc
                        End If
                        .Message = strMessage
                        .UnitPriceFound = True
                    Else
                        ' No row matched, even without the area, so the flag stays false and
                        ' GetPrice moves on.
                        .Message = "Manual Price Required!"
                        .TaxAmount = 0
                        .TaxRate = 0
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                        .UnitPrice = clsPricingSearch_Discount.VariableValue
                        .UnitPriceFound = False
                    End If
                End With 'end of with typPricingResult
            End With 'end of with clsPricingSearch_Discount
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingResult
    End Function

    ''' <summary>
    ''' Looks up the catalogue volume price for the product and unit of measure, with customer and
    ''' area fixed at 0 and no fallback searches. GetPrice calls it for every line, whatever the
    ''' priority list found.
    ''' </summary>
    Private Function GetPrice_CatalogueProductPriceVolume(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult
        Dim typPricingResult As New IMS_PricingResult
        Try
            Dim Found As Boolean
            Dim clsPricingSearch_Discount As New cls_PricingSearch
            With clsPricingSearch_Discount
                .PricingCodeID = clsPricingCode.GetPricingCodeID("CPPV", _typConnection) 'cataloue product price vol

                If .PricingCodeID < 1 Then
                    typPricingResult.Message = "Invalid Pricing Code."
                    Return typPricingResult
                End If

                .PricingTableID_1 = 0 'customer
                .PricingTableID_2 = typPriceDetail.ProductID 'product
                .PricingTableID_3 = typPriceDetail.UnitOfMeasureID 'unit of measure
                .PricingTableID_4 = 0 'pick up delivery area
                .SearchDate = New Date(typPriceDetail.PricingDate.Year, typPriceDetail.PricingDate.Month, typPriceDetail.PricingDate.Day)
                .SearchQuantity = typPriceDetail.Qty

                Found = clsPricing.GetPricingValues(clsPricingSearch_Discount, _typConnection) = TrueFalseErrorType.TrueVal

                With typPricingResult
                    If Found Then
                        ' Marks the result as a catalogue price; this is set only on a match, so
                        ' it shows which source GetPrice chose.
                        .CataloguePrice = True
                        .TaxAmount = 0
                        .TaxRate = 0
                        .DiscountPerc = 0
                        .UnitPrice = gcmlFunction.RoundNumber(clsPricingSearch_Discount.VariableValue, _iNoOfDecimal_ProdPriceLevel)
                        ' This total is the figure GetPrice weighs against the priority or list
                        ' price total.
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)
                        Dim strMessage As String = ""
                        If clsPricingSearch_Discount.VariableValue <> 0 Then
                            strMessage &= " Catalogue Product Price Volume: " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(.UnitPrice, "Currency")
                        End If
                        If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                            strMessage &= " per " & typPriceDetail._UnitOfMeasureDesc
                        End If
                        .Message = strMessage
                        .UnitPriceFound = True
                    Else
                        ' Marked not found, so GetPrice keeps the priority or list price result
                        ' instead.
                        .Message = "Manual Price Required!"
                        .TaxAmount = 0
                        .TaxRate = 0
                        .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty() * clsPricingSearch_Discount.VariableValue, -1)
                        .UnitPrice = clsPricingSearch_Discount.VariableValue
                        .UnitPriceFound = False
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingResult
    End Function

    ''' <summary>
    ''' Last resort, used by GetPrice only when no priority entry found a price. It asks
    ''' ProductPricing for the list price rather than the price-level price and applies no discount.
    ''' </summary>
    Private Function GetPrice_ListPrice(ByVal typPriceDetail As IMS_PricingDetail) As IMS_PricingResult
        Dim typResult As New IMS_PricingResult
        Try
            With typResult
                Dim typProdPriceResult As ProductPriceResult
                Dim typProdPriceDetail As New ProductPriceDetail With {.CustomerID = typPriceDetail.CustomerID, .PricingDate = typPriceDetail.PricingDate,
                                                                        .ProductID = typPriceDetail.ProductID, .Qty = typPriceDetail.Qty, .UOMID = typPriceDetail.UnitOfMeasureID}
                typProdPriceResult = _typPriceLevelPricing.GetListPrice(typProdPriceDetail)
                Dim strMessage As String
                If typProdPriceResult.PriceFound Then
                    .TaxAmount = 0
                    .TaxRate = 0
                    .DiscountPerc = 0
                    ' The unit price is rounded first and the total is built from that rounded
                    ' value, the same as in the fixed-price methods.
                    .UnitPrice = gcmlFunction.RoundNumber(typProdPriceResult.UnitPrice, _iNoOfDecimal_ProdPriceLevel)
                    .TotalAmount = gcmlFunction.RoundNumber(typPriceDetail.Qty * .UnitPrice, -1)
                    strMessage = "List Price: " & FormatCurrency(typProdPriceResult.UnitPrice)
                    If typPriceDetail._UnitOfMeasureDesc.Trim <> "" Then
                        strMessage &= " per " & typPriceDetail._UnitOfMeasureDesc
                    End If
                    .Message = strMessage
                    .UnitPriceFound = True
                Else
                    ' Unlike the other helpers, a miss here sets the unit price and total to zero,
                    ' so the not-found result that GetPrice may return carries no amounts.
                    .Message = "Manual Price Required!"
                    .TaxAmount = 0
                    .TaxRate = 0
                    .TotalAmount = 0
                    .UnitPrice = 0
                    .UnitPriceFound = False
                    Return typResult
                End If
            End With 'end of with typResult
        Catch ex As Exception
            ' A failure is reported through the connection's handler, and the partly filled result
            ' is still returned.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

End Class
