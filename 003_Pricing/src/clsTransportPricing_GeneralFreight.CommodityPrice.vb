#Region " Imports "

Imports CentralHandlerLibrary
Imports DBStructure
Imports DBConnector
Imports ManageParameters
Imports System.Text
Imports Pricing.Mod_Common.gcmlModCommon
Imports CommonLibrary

#End Region

Namespace Pricing

    Partial Public Class clsTransportPricing_GeneralFreight
        Implements IConsignmentPricingInterface


#Region " Private Class Variables "


#End Region

#Region " Private Functions "

        ''' <summary>
        ''' Returns the rounded price for line lConLineNo and also works through its ByRef
        ''' arguments: typPricingSearch is filled by the search and its VariableValue and FixedValue
        ''' are overwritten by the chosen break, sErrorMessage is set when the search fails, and
        ''' bMinimumApplied is set only when a line minimum is tested. It returns zero when the line
        ''' is missing, when decQty is zero or negative, and when the search returns False. After an
        ''' exception the Catch block reports it and the method returns whatever decPrice held at
        ''' that point.
        ''' </summary>
        Private Function GetCommodityPrice _
            (ByVal typConsignment As cls_TMS_Consignment _
             , ByVal lConLineNo As Long _
             , ByVal typUsePricingCodeVars As clsNewPricingCodeVariables _
             , ByRef typPricingSearch As cls_PricingSearch _
             , ByVal decQty As Decimal _
             , ByRef sErrorMessage As String _
             , ByVal sCommodityCode As String _
             , ByRef bMinimumApplied As Boolean _
             , ByVal typMainPricingCode As clsNewPricingCodeVariables _
             , ByVal bIsExtraCharge As Boolean) As Decimal

            ' Stays zero until a flat or cumulative price is worked out. The search-failure path
            ' leaves through Exit Function and so also yields zero.
            Dim decPrice As Decimal = 0.0

            Try


                Dim eResult As TrueFalseErrorType
                Dim bCumulative As Boolean = False

                Dim eCalcMethod As ePricingCalculationMethod
                Dim sWork As String

                ' Lines are looked up by the line number passed in. A missing line returns zero
                ' without writing any description.
                Dim typWorkLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(lConLineNo)
                If typWorkLine Is Nothing Then Return 0

                Dim sbDescription As StringBuilder

                ' Extra charges write their explanation to the search result description and
                ' normal lines write to the line's own CalcDescription.
                ' SetConsignmentReciprocalMessages makes the same choice from the same flag, so
                ' all text for one call goes into one builder.
                If bIsExtraCharge Then
                    sbDescription = typPricingSearch.PricingResultDescription
                Else
                    sbDescription = typWorkLine.CalcDescription
                End If

                ' Non-positive quantities are never searched. With _bAllowZeroQtyLinesToPass set,
                ' the line is marked priced with a zero total; without it, PricedOK is left as it
                ' was. Either way the price is zero.
                If decQty <= 0 Then
                    If _bAllowZeroQtyLinesToPass Then
                        typWorkLine.PricedOK = YesNoType.Yes
                        typWorkLine.LineTotal = 0
                    End If
                    Return 0
                End If

                ' DO NOT change the following line to UseDebtorRateOnly.  'UseDebtorRateOnlyFlag' is tied back to the variable 
                ' on the debtor record and is effectively saying 'don't bother looking for a Consignee or Sundry specific price, just use the Debtor price'.
                ' 'UseDebtorRateOnly' is setup when looking for a Consignee/Sundry price is required.
                typPricingSearch._UseDebtorRateOnly = typConsignment.Customer.UseDebtorRateOnlyFlag = YesNoType.Yes

                ' The search fills typPricingSearch with the breaks, minimum and cap used below,
                ' and stores feedback values that GetFeedBackEnum reads later. Only a False result
                ' is handled as a failure here; every other result goes on to be priced and is
                ' then checked again near the end.
                eResult = typUsePricingCodeVars.SearchPricingValues(typPricingSearch, True, True, False)

                Select Case eResult

                    ' An explanation from the pricing code is preferred. The generic message names
                    ' the main pricing code only when more than one main code is in use, because
                    ' otherwise there is only one code it could mean.
                    Case TrueFalseErrorType.False

                        Dim sExplain As String
                        sExplain = typUsePricingCodeVars.ExplainSearchFailure(typPricingSearch)

                        If sExplain = "" Then

                            sbDescription.AppendLine(String.Format("Pricing not found" & IIf(_lstMainPricingCodes.Count > 1, " for " & typMainPricingCode.prmPricingCode.Code, "")))

                        Else
                            sbDescription.AppendLine(sExplain)
                        End If

                        ' A failed extra-charge search does not change the line's PricedOK flag or
                        ' the consignment error messages; only a normal line is marked unpriced.
                        If bIsExtraCharge = False Then

                            typWorkLine.PricedOK = YesNoType.No

                            Call clsTransportPricingCommon.SetConsignmentSearchFailedMessages(_typConnection, typUsePricingCodeVars, typConsignment, typPricingSearch, sErrorMessage)

                        End If

                        Exit Function

                    Case Else

                        ' decWorkQty and sQty only feed description text. With tonnes enabled, a
                        ' weight of 2500 becomes 2.5 before it is formatted.
                        Dim decWorkQty As Decimal
                        Dim sQty As String

                        decWorkQty = CDec(typWorkLine.Metrics.Weight)
                        sQty = FormQty(decWorkQty)

                        If _bUseTonnesForWeightCalculation Then
                            decWorkQty = CDec(typWorkLine.Metrics.Weight / 1000)
                            sQty = FormQty(decWorkQty)
                        End If

                        ' Set before the method-specific checks, because
                        ' SetConsignmentReciprocalMessages and the zero weight test below can
                        ' still change it to No.
                        typWorkLine.PricedOK = YesNoType.Yes

                        ' A method the pricing tables leave undefined is treated as item based.
                        eCalcMethod = CType(typUsePricingCodeVars.GetFeedBackEnum(enumPricingTableType.CalculationMethod), ePricingCalculationMethod)
                        If eCalcMethod = ePricingCalculationMethod.Undefined Then eCalcMethod = ePricingCalculationMethod.ItemBased

                        ' A feedback value of 2 selects cumulative pricing; any other value gives
                        ' flat pricing.
                        bCumulative = CBool(typUsePricingCodeVars.GetFeedBackEnum(enumPricingTableType.FlatOrCumulative) = 2)

                        ' When several main pricing codes are used, a heading with the code's
                        ' description keeps each code's explanation apart in the shared
                        ' description.
                        If _lstMainPricingCodes.Count > 1 Then
                            sbDescription.AppendLine(typMainPricingCode.prmPricingCode.Description & ":")
                        End If

                        ' Val(CStr(...)) stores the numeric value of the enum on the line.
                        typWorkLine._CalcMethodEnum = Val(CStr(eCalcMethod))

                        Select Case eCalcMethod

                            ' For item-based pricing, cubic weight is recorded here and added to
                            ' the consignment total. The second Select below has no item-based
                            ' case, so decQty stays as the caller passed it.
                            Case ePricingCalculationMethod.ItemBased

                                sbDescription.AppendLine(String.Format("Product based calculation"))

                                Dim decCubeConversion As Decimal = GetCubicConversionUnit(typConsignment, lConLineNo, typMainPricingCode)

                                typWorkLine.CubicWeight = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                typConsignment.CubicWeight += typWorkLine.CubicWeight

                            ' Weight-based lines add their commodity and line number to the
                            ' class-level lists, skipping values already present, and raise
                            ' _bAnyWeightBasedItems for the rest of the consignment.
                            Case ePricingCalculationMethod.WeightBased

                                sbDescription.AppendLine(String.Format("Weight based calculation using {0} {1}", sQty, _sCubicUOM))
                                typWorkLine.CommodityDetailDesc.AppendLine(String.Format("Weight {0} {1}", sQty, _sCubicUOM))

                                If _glWeightBasedProducts.Contains(typWorkLine.CommodityID) = False Then
                                    _glWeightBasedProducts.Add(typWorkLine.CommodityID)
                                End If

                                If _glWeightBasedLines.Contains(lConLineNo) = False Then
                                    _glWeightBasedLines.Add(lConLineNo)
                                End If

                                _bAnyWeightBasedItems = True

                            ' Same list updates as weight based, but _bAnyWeightBasedItems is not
                            ' set for weight breaks priced by item.
                            Case ePricingCalculationMethod.ItemWeightBreak

                                sbDescription.AppendLine(String.Format("Product by Weight break calculation"))
                                typWorkLine.CommodityDetailDesc.AppendLine(String.Format("Weight {0} {1}", sQty, _sCubicUOM))

                                If _glWeightBasedProducts.Contains(typWorkLine.CommodityID) = False Then
                                    _glWeightBasedProducts.Add(typWorkLine.CommodityID)
                                End If

                                If _glWeightBasedLines.Contains(lConLineNo) = False Then
                                    _glWeightBasedLines.Add(lConLineNo)
                                End If

                            ' Cubic pricing only adds text here; its quantity is set in the second
                            ' Select.
                            Case ePricingCalculationMethod.CubicBased

                                sbDescription.AppendLine(String.Format("Cubic based calculation"))
                                typWorkLine.CommodityDetailDesc.AppendLine(String.Format("Volume {0} m3", FormQty(CDec(typWorkLine.Metrics.Cubic))))

                                ' When the pricing code uses a total cubic range table, its code
                                ' is appended to the description. The lookup has to return both a
                                ' code and a positive table ID before anything is written.
                                If typUsePricingCodeVars(enumPricingTableType.TotalCubicRange) Then

                                    Dim lPricingTableID As Long

                                    If typUsePricingCodeVars.GetPricingTableID(enumPricingTableType.TotalCubicRange, lPricingTableID) Then

                                        sWork = clsParamVar.GetValue(_typConnection, "TOTAL_CUBIC_RANGE", ReturnTypes.ID, lPricingTableID, ReturnTypes.Code, False, False)

                                        If sWork <> "" And lPricingTableID > 0 Then
                                            Dim sDescribe As String = typUsePricingCodeVars.DescribePricingTable(enumPricingTableType.TotalCubicRange)
                                            sbDescription.AppendLine(String.Format("{0} {1}", sDescribe, sWork))
                                        End If

                                    End If

                                End If


                        End Select

                        ' Called after the method description so the reciprocal notes follow it.
                        ' It can set PricedOK to No, and nothing later in this method sets it back
                        ' to Yes.
                        SetConsignmentReciprocalMessages(typPricingSearch, typWorkLine, typMainPricingCode, bIsExtraCharge)

                        ' Works out the quantity that the breaks are applied to. Only
                        ' weight-based, weight-break and cubic methods change decQty here.
                        Select Case eCalcMethod

                            Case ePricingCalculationMethod.WeightBased _
                            , ePricingCalculationMethod.ItemWeightBreak

                                ' Factor that turns cubic volume into a cubic weight. The same
                                ' factor is used in every branch below.
                                Dim decCubeConversion As Decimal = GetCubicConversionUnit(typConsignment, lConLineNo, typMainPricingCode)

                                ' If no cubic wanted, just use weight                         
                                If typWorkLine.Metrics.Cubic = 0 Then
                                    sbDescription.AppendLine(String.Format("No cubic conversion, no dimensions supplied"))
                                    ' With no dimensions, the actual weight is priced without any
                                    ' cubic comparison. This branch does not divide by 1000 for
                                    ' tonnes.
                                    decQty = CDec(typWorkLine.Metrics.Weight)

                                    ' With ALWAYS_POPULATE_CUBIC_WEIGHT set to Yes, a line without
                                    ' dimensions records a zero cubic weight and adds nothing to
                                    ' the consignment total. Otherwise the actual weight is
                                    ' recorded as the cubic weight and added.
                                    If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                        typWorkLine.CubicWeight = 0
                                    Else
                                        typWorkLine.CubicWeight = decQty
                                        typConsignment.CubicWeight += decQty
                                    End If

                                Else

                                    ' A customer at the time the search criteria is generated will know if weight or cubic pricing is required,
                                    ' it's just a case of using a different basis for weight number

                                    Select Case _eOverallMethod
                                        ' We need to set the cubic or weight to be the basis for pricing,
                                        ' so set the weight to use here (or cubic determined weight) and change ALL pricing actions to that weight.

                                        Case enumConOverallPricingMethod.ByConsignmentWeight

                                            ' Passing -1 asks for the cubic-or-weight decision for
                                            ' the whole consignment rather than for one commodity,
                                            ' so every line uses the same basis.
                                            If GetOverallWeightType(typConsignment, typMainPricingCode, -1) = enumOverallWeightCalulationType.ByCubicWeight Then

                                                ' Priced on converted cubic weight. For example, 0.5
                                                ' m3 with a factor of 250 gives 125, which becomes
                                                ' both the quantity and the line's cubic weight.
                                                decQty = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                typWorkLine.CubicWeight = decQty

                                                typConsignment.CubicWeight += decQty

                                                clsTransportPricingCommon.DescribeCubicConversion(True, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)
                                            Else
                                                decQty = CDec(typWorkLine.Metrics.Weight)

                                                ' With ALWAYS_POPULATE_CUBIC_WEIGHT set to Yes, the
                                                ' converted cubic weight is still recorded even
                                                ' though the actual weight is priced. Otherwise the
                                                ' actual weight is recorded, and whichever value is
                                                ' recorded is added to the consignment total.
                                                If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                    typWorkLine.CubicWeight = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                Else
                                                    typWorkLine.CubicWeight = decQty
                                                End If

                                                typConsignment.CubicWeight += typWorkLine.CubicWeight

                                                clsTransportPricingCommon.DescribeCubicConversion(False, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)
                                            End If

                                            ' Tonnes are applied after the cubic weight is stored,
                                            ' so CubicWeight and the consignment total stay in the
                                            ' unconverted unit while decQty moves to tonnes. The
                                            ' description call above receives the unconverted
                                            ' quantity.
                                            If _bUseTonnesForWeightCalculation Then
                                                decQty /= 1000
                                            End If

                                        Case enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight

                                            ' Decides cubic or actual weight for this commodity by
                                            ' passing its ID. The branches below otherwise repeat
                                            ' the consignment-weight logic.
                                            If GetOverallWeightType(typConsignment, typMainPricingCode, typWorkLine.CommodityID) = enumOverallWeightCalulationType.ByCubicWeight Then

                                                decQty = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                typWorkLine.CubicWeight = decQty

                                                typConsignment.CubicWeight += decQty

                                                clsTransportPricingCommon.DescribeCubicConversion(True, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)
                                            Else
                                                decQty = CDec(typWorkLine.Metrics.Weight)
                                                If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                    typWorkLine.CubicWeight = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                Else
                                                    typWorkLine.CubicWeight = decQty
                                                End If
                                                typConsignment.CubicWeight += typWorkLine.CubicWeight

                                                clsTransportPricingCommon.DescribeCubicConversion(False, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)
                                            End If

                                            If _bUseTonnesForWeightCalculation Then
                                                decQty /= 1000
                                            End If


                                        Case enumConOverallPricingMethod.ByConsignmentProduct

                                            ' Same per-commodity decision and the same recording
                                            ' rules as the case above.
                                            If GetOverallWeightType(typConsignment, typMainPricingCode, typWorkLine.CommodityID) = enumOverallWeightCalulationType.ByCubicWeight Then

                                                decQty = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                typWorkLine.CubicWeight = decQty

                                                typConsignment.CubicWeight += decQty

                                                clsTransportPricingCommon.DescribeCubicConversion(True, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)

                                            Else
                                                decQty = CDec(typWorkLine.Metrics.Weight)
                                                If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                    typWorkLine.CubicWeight = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                Else
                                                    typWorkLine.CubicWeight = decQty
                                                End If
                                                typConsignment.CubicWeight += typWorkLine.CubicWeight
                                                clsTransportPricingCommon.DescribeCubicConversion(False, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)
                                            End If

                                            If _bUseTonnesForWeightCalculation Then
                                                decQty /= 1000
                                            End If

                                        Case enumConOverallPricingMethod.ByConsignmentProductThenLine
                                            ' Decides for this line alone. Converted cubic weight
                                            ' must be strictly greater than the actual weight: 0.4
                                            ' m3 at 250 gives 100, which does not beat a weight of
                                            ' 100, so the actual weight is used.
                                            If typWorkLine.Metrics.Cubic * decCubeConversion > typWorkLine.Metrics.Weight Then

                                                decQty = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                typWorkLine.CubicWeight = decQty

                                                typConsignment.CubicWeight += decQty

                                                clsTransportPricingCommon.DescribeCubicConversion(True, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)

                                            Else
                                                decQty = CDec(typWorkLine.Metrics.Weight)
                                                If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                    typWorkLine.CubicWeight = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                Else
                                                    typWorkLine.CubicWeight = decQty
                                                End If
                                                typConsignment.CubicWeight += typWorkLine.CubicWeight

                                                clsTransportPricingCommon.DescribeCubicConversion(False, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)
                                            End If

                                            If _bUseTonnesForWeightCalculation Then
                                                decQty /= 1000
                                            End If

                                        Case Else

                                            ' Same per-line comparison as above. Here the tonnes
                                            ' division runs before DescribeCubicConversion, so in
                                            ' this case the description receives the quantity in
                                            ' tonnes.
                                            If typWorkLine.Metrics.Cubic * decCubeConversion > typWorkLine.Metrics.Weight Then
                                                decQty = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                typWorkLine.CubicWeight = decQty

                                                typConsignment.CubicWeight += decQty

                                                If _bUseTonnesForWeightCalculation Then
                                                    decQty /= 1000
                                                End If

                                                clsTransportPricingCommon.DescribeCubicConversion(True, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)

                                            Else
                                                decQty = CDec(typWorkLine.Metrics.Weight)
                                                If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                    typWorkLine.CubicWeight = CDec(typWorkLine.Metrics.Cubic * decCubeConversion)
                                                Else
                                                    typWorkLine.CubicWeight = decQty
                                                End If
                                                typConsignment.CubicWeight += typWorkLine.CubicWeight

                                                If _bUseTonnesForWeightCalculation Then
                                                    decQty /= 1000
                                                End If

                                                clsTransportPricingCommon.DescribeCubicConversion(False, typWorkLine, _
                                                                        decCubeConversion, _
                                                                        CDec(typWorkLine.Metrics.Cubic), _
                                                                        decQty, _sCubicUOM, _typConnection)


                                            End If


                                    End Select
                                End If

                                ' A line with no weight and no resulting quantity is marked
                                ' unpriced, but a price is still worked out and returned. For
                                ' weight breaks priced by item, the quantity is then replaced by
                                ' the item count, so the conversions above only set cubic weights
                                ' and descriptions.
                                If typWorkLine.Metrics.Weight = 0 And decQty = 0 Then
                                    typWorkLine.PricedOK = YesNoType.No
                                End If

                                ' For now we know that the weight breaks are and weight calculations by item are here.        
                                If eCalcMethod = ePricingCalculationMethod.ItemWeightBreak Then

                                    ' Use items as the basis for the calculation.
                                    decQty = typWorkLine.Metrics.Items

                                End If

                            ' Cubic pricing uses the raw volume with no conversion or tonnes
                            ' scaling.
                            Case ePricingCalculationMethod.CubicBased

                                decQty = CDec(typWorkLine.Metrics.Cubic)

                        End Select

                        ' Cumulative pricing spreads the quantity across the breaks instead of
                        ' choosing a single break.
                        If bCumulative Then

                            Dim decPrevious As Decimal = 0.0
                            Dim decUsePrice As Decimal = 0.0
                            Dim sUsedBreak As String = String.Empty

                            ' Logic for a Cumulative Price does 2 things - First it calculates the price (decUsePrice) and secondly it caters for
                            ' the proper calculation of the pricing when the overall consignment weight is above the 1st level.  If the overall invoice weight
                            ' is above the break then the weight break (decPrevious) is subtracted from the weight to calculate the 2nd price for the
                            ' consignment.
                            If _eOverallMethod = enumConOverallPricingMethod.ByConsignmentProduct Or _
                            _eOverallMethod = enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight Or _
                            _eOverallMethod = enumConOverallPricingMethod.ByConsignmentProductThenLine Then
                                ' Only the three product-based overall methods bring in the
                                ' quantity already priced for this commodity. For other methods,
                                ' decPrevious stays zero and the line is priced on its own.
                                decPrevious = CType(clsTransportPricingCommon.GetPreviousProductValue(typConsignment, typWorkLine.CommodityID, lConLineNo, _
                                    _typCommodityVar, clsTransportPricingCommon.eGetPreviousType.QtyAmount, _typConnection), Decimal)
                            End If

                            ' GetCumulativePrice works from the breaks, the earlier quantity and
                            ' this line's quantity, and returns the breaks it used through
                            ' sUsedBreak for the description.
                            decUsePrice = GetCumulativePrice(typPricingSearch.QtyBreaks, decPrevious, decQty, sUsedBreak)

                            decPrice = Mod_Common.gcmlFunction.RoundNumber(decUsePrice, -1)

                            sbDescription.AppendLine(String.Format("Cumulative Price ({0}) = {1}", sUsedBreak, FormCurrency(decPrice)))

                        Else

                            ' Flat pricing keeps the last break, in list order, whose QtyFrom is
                            ' at or below SearchQuantity. With breaks 0, 100 and 500 and a search
                            ' quantity of 250, the 100 break sets the rate. The match uses
                            ' SearchQuantity, not decQty. If no break matches, the values set by
                            ' the search are kept and decPreviousBreak stays zero.
                            Dim decPreviousBreak As Decimal = 0.0

                            Dim lBreakCount As Integer = typPricingSearch.QtyBreaks.Count - 1
                            For lW As Integer = 0 To lBreakCount

                                ' Find last break that matches with qantity given.
                                ' This is the figure to price by
                                If typPricingSearch.QtyBreaks(lW).QtyFrom <= typPricingSearch.SearchQuantity Then

                                    typPricingSearch.VariableValue = typPricingSearch.QtyBreaks(lW).ValuePerUnit
                                    typPricingSearch.FixedValue = typPricingSearch.QtyBreaks(lW).FixedValue
                                    decPreviousBreak = typPricingSearch.QtyBreaks(lW).QtyFrom

                                End If

                            Next

                            ' In the product-based methods, once an earlier line of the same
                            ' commodity already carries a price, the fixed value is dropped so it
                            ' is charged only once for that commodity. The ByConsignmentWeight
                            ' method is not included, so each of its lines keeps the fixed value.
                            Select Case _eOverallMethod

                                Case enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight _
                                     , enumConOverallPricingMethod.ByConsignmentProduct _
                                     , enumConOverallPricingMethod.ByConsignmentProductThenLine

                                    If CDec(clsTransportPricingCommon.GetPreviousProductValue(typConsignment, typWorkLine.CommodityID, lConLineNo _
                                                                                        , _typCommodityVar _
                                                                                        , clsTransportPricingCommon.eGetPreviousType.PriceAmount, _typConnection)) <> 0 Then
                                        typPricingSearch.FixedValue = 0 ' If the rate is already calcualted in a previous line, Then the fixed value should be zero
                                    End If

                            End Select

                            Dim sFixed As String = ""
                            ' The fixed value is mentioned in the text only when it is positive.
                            If typPricingSearch.FixedValue > 0 Then
                                sFixed = String.Format(" + fixed value of {0}", FormCurrency(CDec(typPricingSearch.FixedValue)))
                            End If

                            ' A Capped maximum limits the quantity that is charged; every other
                            ' maximum type prices the full quantity.
                            Select Case typPricingSearch.MaximumQtyTypeEnum

                                Case clsPricingEffectiveDate.enumMaximumValueType.Capped

                                    Dim decCappedQty As Decimal = 0.0
                                    Dim decPreviousFixed As Decimal = 0.0

                                    ' For example, a quantity of 45 with a maximum of 30 is priced
                                    ' as 30. A quantity at or below the maximum is used unchanged.
                                    If CDec(decQty) > typPricingSearch.MaximumQty Then
                                        decCappedQty = CDec(typPricingSearch.MaximumQty)
                                    Else
                                        decCappedQty = decQty
                                    End If

                                    ' If a consignment total qty has already been used to price then we need to substract it from the capped maximum
                                    'to get the capped value the rest should be priced at.  If we've calulated the value for say 20 kg.
                                    If _eOverallMethod = enumConOverallPricingMethod.ByConsignmentProduct _
                                    Or _eOverallMethod = enumConOverallPricingMethod.ByConsignmentProductThenLine Then

                                        ' For the two product methods, a positive earlier quantity
                                        ' reduces the cap. The line is priced on no more than the
                                        ' maximum less the earlier quantity, floored at zero.
                                        ' Example: maximum 30 with 20 already priced caps at 10.
                                        decPreviousFixed = CType(clsTransportPricingCommon.GetPreviousProductValue(typConsignment, typWorkLine.CommodityID, lConLineNo, _
                                                                                          _typCommodityVar, clsTransportPricingCommon.eGetPreviousType.QtyAmount, _typConnection), Decimal)
                                        If decPreviousFixed > 0 Then
                                            If decCappedQty > CDec(typPricingSearch.MaximumQty) - decPreviousFixed Then
                                                decCappedQty = CDec(typPricingSearch.MaximumQty) - decPreviousFixed
                                            End If
                                            If decCappedQty < 0 Then
                                                decCappedQty = 0
                                            End If
                                        End If

                                    End If

                                    ' Capped price is capped quantity times rate plus fixed value,
                                    ' for example 30 x 2.00 + 15.00 = 75.00, then rounded.
                                    decPrice = Mod_Common.gcmlFunction.RoundNumber((decCappedQty * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)

                                    ' The wording names the break only when a break above zero was
                                    ' matched.
                                    If decPreviousBreak > 0 Then
                                        sbDescription.AppendLine(String.Format("Flat Price where {0} Capped above Qty {1} ({2} x {3}){4} = {5}", FormQty(typPricingSearch.SearchQuantity), FormQty(decPreviousBreak), FormQty(decCappedQty), FormCurrency(CDec(typPricingSearch.VariableValue)), sFixed, FormCurrency(decPrice)))
                                    Else
                                        sbDescription.AppendLine(String.Format("Flat Price capped ({0} x {1}){2} = {3}", FormQty(decCappedQty), FormCurrency(CDec(typPricingSearch.VariableValue)), sFixed, FormCurrency(decPrice)))
                                    End If

                                Case Else

                                    ' Uncapped price uses the full quantity, for example 45 x 2.00
                                    ' + 15.00 = 105.00, then rounded.
                                    decPrice = Mod_Common.gcmlFunction.RoundNumber((decQty * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)

                                    If decPreviousBreak > 0 Then
                                        sbDescription.AppendLine(String.Format("Flat Price where {0} above Qty {1} ({2} x {3}){4} = {5}", FormQty(typPricingSearch.SearchQuantity), FormQty(decPreviousBreak), FormQty(decQty), FormCurrency(CDec(typPricingSearch.VariableValue)), sFixed, FormCurrency(decPrice)))
                                    Else
                                        sbDescription.AppendLine(String.Format("Flat Price ({0} x {1}){2} = {3}", FormQty(decQty), FormCurrency(CDec(typPricingSearch.VariableValue)), sFixed, FormCurrency(decPrice)))
                                    End If

                            End Select

                        End If

                        'OK, if the item is not a cumulative price, does this commodity occur elsewhere on the 
                        'consignment?
                        Dim bDone As Boolean = False
                        ' Except in per-line mode, the search for the same commodity starts at the
                        ' next line. If one is found, bDone skips the minimum here, so the minimum
                        ' for a commodity is dealt with on its last line.
                        If _eOverallMethod <> enumConOverallPricingMethod.ByConsignmentLine Then
                            bDone = clsTransportPricingCommon.AnyOfSameProduct(typConsignment, typWorkLine.CommodityID, lConLineNo + 1, _
                                _typCommodityVar, _typConnection)
                        End If

                        If Not bDone Then

                            ' If a consignment total qty has already been used to price then we need to substract it from the minimum
                            '
                            '   Minimum of $18 applies to the first product line meaning that the total qty for this item should be charged > $18.00
                            '   1000  With pallet qty above 999 charge $20.00 per Pallet
                            '   50    With pallet qty 1 - 50 charge $19.00 per Pallet
                            '   1     With pallet qty 1 - 50 charge $19.00 per Pallet
                            '   1     With pallet qty 1 - 50 charge $19.00 per Pallet
                            '   = 1051 pallets with a total cost of $20221.00
                            '   But if the minimum amount isn't factored in then the charge will appear to be 20221 - 18 = $20203.00
                            '   For this reason the previous amount is subtracted from the minimum amount to ensure the correct 
                            '   invoice total is achieved.

                            Dim decPreviousPriceTotal As Decimal = 0.0
                            ' In per-line mode each line stands alone, so no earlier total is
                            ' carried into the minimum test.
                            If Not _eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine Then
                                decPreviousPriceTotal = CType(clsTransportPricingCommon.GetPreviousProductValue(typConsignment, typWorkLine.CommodityID, _
                                    lConLineNo, _typCommodityVar, clsTransportPricingCommon.eGetPreviousType.PriceAmount, _typConnection), Decimal)
                            End If

                            ' Three outcomes for a line minimum: a zero minimum means none
                            ' applies; a total below the minimum is raised to it; otherwise the
                            ' price stands. In per-line mode with apply-quantity-to-minimum, the
                            ' minimum is charged per item, so 18.00 over 3 items gives 54.00.
                            If Not _typCalc.bApplyMinToWhole Then

                                If typPricingSearch.MinimumValue = 0 Then
                                    sbDescription.AppendLine(String.Format("(no line minimum)"))

                                ElseIf decPreviousPriceTotal + decPrice < typPricingSearch.MinimumValue Then

                                    ' If the line is less than the minimum assign the minimum and state this as the message,
                                    ' showing the original value and the minimum used in the calculation

                                    ' If apply qty to the minimum then amend the line to reflect this
                                    If _typCalc.bApplyQtyToMinimum = True AndAlso _eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine Then
                                        'Show description in line with apply qty to the minimum
                                        sbDescription.AppendLine(String.Format("Price {0} below line minimum of {1}. Minimum applied to each item: {2} x {3} = {4}.", _
                                                                               FormCurrency(decPreviousPriceTotal + decPrice), FormCurrency(typPricingSearch.MinimumValue), _
                                                                                FormQty(typWorkLine.Metrics.Items), _
                                                                               FormCurrency(typPricingSearch.MinimumValue), FormCurrency(typPricingSearch.MinimumValue * typWorkLine.Metrics.Items)))
                                        'now set the price to be the minimum value multiplied by the items
                                        decPrice = CDec(typPricingSearch.MinimumValue * typWorkLine.Metrics.Items - decPreviousPriceTotal)
                                    Else
                                        ' The line is topped up only by the shortfall against the
                                        ' commodity total. For example, an earlier 5.00 plus this
                                        ' 8.00 is below a minimum of 18.00, so this line becomes
                                        ' 13.00 and the commodity totals 18.00.
                                        sbDescription.AppendLine(String.Format("Price {0} below line minimum of {1}, minimum applied.", _
                                                                               FormCurrency(decPreviousPriceTotal + decPrice), FormCurrency(typPricingSearch.MinimumValue)))
                                        decPrice = CDec(typPricingSearch.MinimumValue - decPreviousPriceTotal)
                                    End If


                                    ' bMinimumApplied is changed only on this line-minimum path.
                                    ' The zero-minimum, whole-document and deferred paths leave
                                    ' the caller's value unchanged.
                                    bMinimumApplied = True

                                Else

                                    ' A total equal to the minimum counts as meeting it, because
                                    ' the test above is strictly less than.
                                    sbDescription.AppendLine(String.Format("(Price {0} exceeds minimum of {1})", _
                                                                           FormCurrency(decPreviousPriceTotal + decPrice), FormCurrency(typPricingSearch.MinimumValue)))
                                    bMinimumApplied = False

                                End If


                            Else

                                ' The greatest minimum is the one to be used
                                If _typCalc.decDocumentMinimum < typPricingSearch.MinimumValue Then

                                    ' When the minimum is applied to the whole document, each line
                                    ' only offers its minimum. The largest one and the line it
                                    ' came from are kept for later document-level handling, and an
                                    ' equal minimum does not replace the earlier line.
                                    _typCalc.iMinAtLine = lConLineNo
                                    _typCalc.decDocumentMinimum = CDec(typPricingSearch.MinimumValue)
                                    _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Product

                                End If

                            End If

                        End If

                        ' Search results other than True or False, which were let through above,
                        ' still return the price but mark the line unpriced and set the failure
                        ' messages. This check does not look at bIsExtraCharge.
                        If eResult <> TrueFalseErrorType.True Then
                            Call clsTransportPricingCommon.SetConsignmentSearchFailedMessages(_typConnection, typUsePricingCodeVars, typConsignment, typPricingSearch, sErrorMessage)
                            typWorkLine.PricedOK = YesNoType.No

                        End If

                        ' Returns the price before any document-level minimum, which is only
                        ' recorded in _typCalc.
                        Return decPrice

                End Select

            Catch ex As Exception
                ' Errors are reported through the connection's handler with critical style and are
                ' not rethrown, so callers receive the partial price.
                _typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    ex, _
                    MsgBoxStyle.Critical)
            End Try

            Return decPrice

        End Function

        ''' <summary>
        ''' Writes to the same builder chosen in GetCommodityPrice and reads the reciprocal setting
        ''' from the main pricing code, not from the code that was searched. When reciprocal pricing
        ''' is not allowed but the match came through any reciprocal charge zone, delivery zone,
        ''' area or depot, the line is marked unpriced. This also happens for extra charges, because
        ''' typWorkLine is always the consignment line. When it is allowed, one note is added for
        ''' each reciprocal criterion in use.
        ''' </summary>
        Private Sub SetConsignmentReciprocalMessages(ByRef typPricingSearch As cls_PricingSearch, ByRef typWorkLine As cls_TMS_ConsignmentLine, ByVal typMainPricingCode As clsNewPricingCodeVariables _
                                                                                                        , Optional ByVal bIsExtraCharge As Boolean = False)


            Try

                Dim bReciprocal As Boolean

                Dim sbDescription As StringBuilder

                If bIsExtraCharge Then
                    sbDescription = typPricingSearch.PricingResultDescription
                Else
                    sbDescription = typWorkLine.CalcDescription
                End If


                ' A feedback value of 1 means reciprocal pricing is allowed; any other value is
                ' one-way.
                bReciprocal = typMainPricingCode.GetFeedBackEnum(enumPricingTableType.ReciprocalPricing) = 1

                If bReciprocal Then
                    sbDescription.AppendLine(String.Format("Reciprocal pricing allowed"))
                Else
                    sbDescription.AppendLine(String.Format("One way pricing only"))
                End If

                If bReciprocal = False Then
                    ' Matches through any of the four reciprocal criteria conflict with one-way
                    ' pricing, so the line fails even though a price is still calculated.
                    If typMainPricingCode.UsingReciprocalChargeZone _
                            Or typMainPricingCode.UsingReciprocalDeliveryZones _
                            Or typMainPricingCode.UsingReciprocalAreas _
                            Or typMainPricingCode.UsingReciprocalDepots Then

                        sbDescription.AppendLine("Reciprocal Pricing not configured for these Criteria")
                        typWorkLine.PricedOK = YesNoType.No

                    End If

                Else

                    ' Each criterion gets its own note with the descriptions involved, so several
                    ' can appear together.
                    If typMainPricingCode.UsingReciprocalChargeZone Then
                        sbDescription.AppendLine(String.Format("Using Reciprocal Pricing for Charge Zone {0}", typMainPricingCode.ReciprocalChargeZoneDesc))
                    End If

                    If typMainPricingCode.UsingReciprocalDeliveryZones Then
                        sbDescription.AppendLine(String.Format("Using Reciprocal Pricing for Delivery Zones {0} - {1}", typMainPricingCode.ReceiverDelZoneDesc, typMainPricingCode.SenderDelZoneDesc))
                    End If

                    If typMainPricingCode.UsingReciprocalAreas Then
                        sbDescription.AppendLine(String.Format("Using Reciprocal Pricing for Areas {0} - {1}", typMainPricingCode.FromAreaDesc, typMainPricingCode.ToAreaDesc))
                    End If

                    If typMainPricingCode.UsingReciprocalDepots Then
                        sbDescription.AppendLine(String.Format("Using Reciprocal Pricing for Depots {0} - {1}", typMainPricingCode.FromDepotDesc, typMainPricingCode.ToDepotDesc))
                    End If

                End If

            Catch ex As Exception
                ' Errors are reported and not rethrown, so GetCommodityPrice carries on pricing
                ' after a failure here.
                _typConnection.chlHandler.Err_Handler( _
                    System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    ex, _
                    MsgBoxStyle.Critical)

            End Try

        End Sub

#End Region

    End Class

End Namespace
