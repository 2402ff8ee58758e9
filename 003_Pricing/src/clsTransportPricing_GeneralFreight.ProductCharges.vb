' Prices each consignment line by its chargeable commodity, running the main pricing code and
' every associated code flagged TMS_GenericCharge_CalculateLikeMain over that line. Results from
' the break-line code become the line's commodity charge detail and feed the running totals held
' in _typCalc. Results from the other codes go into consignment extra charge lines, which are
' tracked per pricing code id. Lines without a chargeable commodity add their actual or
' cubic-converted weight to the totals and mark the consignment as not priced OK. Errors are
' passed to the connection's error handler and the method then returns False.
Imports DBStructure.DBFunctions
Imports DBStructure
Imports DBConnector
Imports ManageParameters
Imports CentralHandler
Imports DBStructure.clsYesNoVar
Imports DBStructure.clsParamVar
Imports DBStructure.clsProdAltUOM

Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' Returns True only when every line has been processed without an exception. It adds to the
    ''' _typCalc totals and never resets them. It writes into typLineChargeDetail, the consignment
    ''' lines and the extra charge lines.
    ''' </summary>
    Private Function CalculateProductCharges(ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String, typMainPricingCode As clsNewPricingCodeVariables) As Boolean
        ' Passed to EnsureExtraChargeAdded, then used to index ExtraChargeLines once that call
        ' returns True.
        Dim lExtraChargeLineRowIndex As Integer
        Dim bResult As Boolean = False
        Try


            Dim typMainPricingSearch As cls_PricingSearch = New cls_PricingSearch
            Dim typPricingSearchDefault As cls_PricingSearch
            Dim dQuantity As Decimal
            Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail
            Dim typOnforwardingTrans As cls_ConsignmentLineCommodityChargeDetail = Nothing
            Dim bMinimumCharge As Boolean
            Dim uPricingCode As clsNewPricingCodeVariables
            ' Chooses which code's results count as the line's own commodity charge. It is the
            ' main code unless a second pricing code exists, and matching below is by reference
            ' (Is), not by value.
            Dim typMainPricingCode_BreakLine As clsNewPricingCodeVariables = typMainPricingCode

            Dim glPricingCodes As New List(Of clsNewPricingCodeVariables)
            Dim dicPrcCodeBreakLine_Totals As New Dictionary(Of Long, cls_TMS_ConsignmentExtraCharges)

            ' The main code goes first, so on each line it is priced before the associated codes.
            glPricingCodes.Add(typMainPricingCode)

            For Each typPricingCode As clsNewPricingCodeVariables In _glAssocPrcCodes
                If typPricingCode.eInternalPricingEnum = enumInternalPricingCode.TMS_GenericCharge_CalculateLikeMain Then
                    glPricingCodes.Add(typPricingCode)
                End If
            Next
            If _typSecondPrcCode IsNot Nothing Then
                typMainPricingCode_BreakLine = _typSecondPrcCode
            End If


            _glWeightBasedProducts.Clear()
            _glWeightBasedLines.Clear()

            With typConsignment
                ' Line quote values are set once, before any line is priced.
                .SetLineQuoteValues()
                For iLineCount As Integer = 0 To (.ConsignmentLines.Length - 1)
                    With .ConsignmentLines(iLineCount)
                        ' If the line's alternate unit of measure maps to a commodity, the line
                        ' takes that commodity unless NumField9 of that commodity already equals
                        ' the line's CommodityID. For example, with alt commodity 12, line
                        ' commodity 5 and NumField9 7, the line becomes 12; if NumField9 is 5, it
                        ' stays 5.
                        Dim lForeignCommodityID As Long = GetProdAltUOM(.ProdAltUOMID, _typConnection).CommodityID
                        If lForeignCommodityID > 0 AndAlso .CommodityID <> CDec(GetNumericValue(_typConnection, "COMMODITY", ReturnTypes.NumField9, CStr(lForeignCommodityID), ReturnTypes.ID, False, False)) Then
                            .CommodityID = lForeignCommodityID
                        End If
                        typCommodityDetail = clsCommodityFunction.GetChargeableCommodity(.CommodityID, ._CommodityCode, _typConnection, _typCommodityVar)

                        ' Descriptions are skipped only when oversize lines are configured to
                        ' raise an exception and this line exceeds its dimensions.
                        If Not (_bExceedDimensionsCausesException And ._DimensionsExceeded = YesNoType.Yes) Then _
                                clsTransportPricingCommon.InitialisePricingLineDescriptions(typConsignment, iLineCount, _typCommodityVar, _typConnection)

                        ' Dangerous goods totals build up for every flagged line, whether or not
                        ' it has a chargeable commodity.
                        If .DGFreightFlag = YesNoType.Yes Then
                            _typCalc.TotalDangerousGoodsWeight += .Metrics.Weight
                            _typCalc.TotalDangerousGoodsCubic += .Metrics.Cubic
                        End If

                        If typCommodityDetail.ChargeableCommodityID > 0 Then
                            'Yea, I found a commodity to charge...
                            Dim dChargeQty As Decimal = GetCommodityChargeQty(typConsignment, iLineCount, typCommodityDetail, typMainPricingCode_BreakLine)

                            ' Every pricing code is evaluated against the same line and the same
                            ' typCommodityDetail, so each pass overwrites the rate, fixed and
                            ' minimum fields.
                            For Each typPricingCode_BreakLine As clsNewPricingCodeVariables In glPricingCodes

                                typMainPricingSearch = typPricingCode_BreakLine.AssignValuesToPricingCode(typConsignment, iLineCount)
                                typPricingCode_BreakLine.SetPricingTableID(enumPricingTableType.Product, typCommodityDetail.ChargeableCommodityID)
                                typPricingCode_BreakLine.AssignToPricingSearch(typMainPricingSearch)

                                ' Break quantity and price lookups work on this clone of the
                                ' search.
                                typPricingSearchDefault = typMainPricingSearch.Clone

                                ' Anything other than True, including an error result, gives the
                                ' break-line code an empty commodity detail. Other codes are
                                ' skipped silently.
                                If GetPricingBreakQty(_eOverallMethod, typConsignment, iLineCount, typPricingCode_BreakLine, typPricingSearchDefault, dChargeQty, typPricingCode_BreakLine) <> TrueFalseErrorType.True Then
                                    If typPricingCode_BreakLine Is typMainPricingCode_BreakLine Then
                                        typLineChargeDetail._CommodityDetail(iLineCount) = New cls_ConsignmentLineCommodityChargeDetail
                                        typOnforwardingTrans = typCommodityDetail.Clone
                                    End If
                                Else
                                    bMinimumCharge = False
                                    ' Oversize lines under the exception rule get a zero total,
                                    ' but their rate and fixed amount are still recorded below.
                                    If _bExceedDimensionsCausesException And ._DimensionsExceeded = YesNoType.Yes Then
                                        typCommodityDetail.LineTotal = 0
                                    Else
                                        Dim bSecondCode As Boolean = False
                                        If typPricingCode_BreakLine IsNot typMainPricingCode_BreakLine Then
                                            bSecondCode = True
                                        End If

                                        ' bSecondCode tells GetCommodityPrice that the code being
                                        ' priced is not the break-line code.
                                        typCommodityDetail.LineTotal = GetCommodityPrice(typConsignment, iLineCount, typPricingCode_BreakLine, typPricingSearchDefault, dChargeQty, sErrorMessage, typCommodityDetail.ChargeableCommodityCode, bMinimumCharge, typPricingCode_BreakLine, bSecondCode)
                                    End If
                                    typCommodityDetail.ChargeRate = CDec(typPricingSearchDefault.VariableValue)
                                    typCommodityDetail.ChargeFixedAmt = CDec(typPricingSearchDefault.FixedValue)

                                    ' bMinimumCharge is set by GetCommodityPrice when the minimum
                                    ' applied. When priced by consignment line with quantity
                                    ' applied to minimum, the minimum is multiplied by the item
                                    ' count and replaces the line total. For example, a minimum of
                                    ' 20 with 3 items gives 60.
                                    If bMinimumCharge Then
                                        typCommodityDetail.MinChargeAmt = CDec(typPricingSearchDefault.MinimumValue)
                                        If _typCalc.bApplyQtyToMinimum Then
                                            If _eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine Then
                                                typCommodityDetail.MinChargeAmt = typPricingSearchDefault.MinimumValue * .Metrics.Items
                                                typCommodityDetail.LineTotal = typCommodityDetail.MinChargeAmt

                                            End If
                                        End If
                                    Else
                                        typCommodityDetail.MinChargeAmt = 0
                                    End If

                                    'Add the charge total to the line total.

                                    If typPricingCode_BreakLine Is typMainPricingCode_BreakLine Then

                                        ' Only the break-line code adds to the commodity,
                                        ' onforwarding and weight totals, so associated codes
                                        ' never inflate them.
                                        typCommodityDetail.ChargeQty = dChargeQty
                                        _typCalc.TotalCommodityPrice += typCommodityDetail.LineTotal
                                        _typCalc.TotalWeight_Onforwarding += .Metrics.Weight
                                        _typCalc.TotalCubic_Onforwarding += .Metrics.Cubic
                                        _typCalc.TotalWeight_Commodity += .Metrics.Weight
                                        _typCalc.TotalCubic_Commodity += .Metrics.Cubic

                                        'Add the commodity transport to the order. This transport gets replaced when an rowIndex > 0 is met
                                        typCommodityDetail._ChargeableLineIndex = iLineCount
                                        ' A clone is stored because later codes in the loop keep
                                        ' overwriting typCommodityDetail.
                                        typLineChargeDetail._CommodityDetail(iLineCount) = typCommodityDetail.Clone
                                        Dim dSpecialCubicUnit = GetCubicConversionUnit(typConsignment, iLineCount, typMainPricingCode)
                                        ' Chargeable weight is the greater of converted cubic and
                                        ' actual weight. For example, a unit of 250 with 0.5 cubic
                                        ' gives 125, which beats an actual weight of 100, so 125
                                        ' is added.
                                        If (dSpecialCubicUnit * .Metrics.Cubic) > .Metrics.Weight Then
                                            _typCalc.TotalWeight += (dSpecialCubicUnit * .Metrics.Cubic)
                                        Else
                                            _typCalc.TotalWeight += .Metrics.Weight
                                        End If
                                        typOnforwardingTrans = typCommodityDetail.Clone

                                    ElseIf typCommodityDetail.LineTotal <> 0 Then
                                        ' Associated codes that produce a non-zero total become
                                        ' extra charges instead of commodity charges.
                                        Dim dQty As Decimal = typPricingSearchDefault.SearchQuantity
                                        ' When pricing by consignment line, the quantity already
                                        ' recorded on this code's extra charge line is added. For
                                        ' example, quantities of 2 then 3 on two lines leave the
                                        ' extra charge at 5.
                                        If dicPrcCodeBreakLine_Totals.ContainsKey(typMainPricingSearch.PricingCodeID) And _eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine Then
                                            dQty += dicPrcCodeBreakLine_Totals(typPricingSearchDefault.PricingCodeID).Quantity
                                        End If
                                        If clsTransportPricingCommon.EnsureExtraChargeAdded(_typConnection,
                                            typConsignment,
                                            typPricingCode_BreakLine,
                                            typPricingSearchDefault,
                                            dQty,
                                            lExtraChargeLineRowIndex,
                                            True) Then

                                            typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex)._ChargeRequired = True
                                            ' Quantity and total are recomputed as quantity times
                                            ' rate only when the extra charge line is not
                                            ' overridden. The price message is appended in either
                                            ' case.
                                            If typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex).Override = YesNoType.No Then
                                                typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex).Quantity = dQty
                                                typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex).Total = (typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex).Quantity * typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex).Rate)
                                            End If

                                            typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex)._PriceMessage.Append(typPricingSearchDefault.PricingResultDescription)
                                            ' Only the first extra charge line returned for each
                                            ' pricing code id is kept for accumulation.
                                            If dicPrcCodeBreakLine_Totals.ContainsKey(typPricingSearchDefault.PricingCodeID) = False Then
                                                dicPrcCodeBreakLine_Totals.Add(typPricingSearchDefault.PricingCodeID, typConsignment.ExtraChargeLines(lExtraChargeLineRowIndex))
                                            End If

                                        End If
                                    End If
                                End If
                            Next

                        Else

                            'Add the commodity transport to the order. This transport gets replaced when an rowIndex > 0 is met
                            Dim dSpecialCubicUnit = GetCubicConversionUnit(typConsignment, iLineCount, typMainPricingCode)
                            ' With no chargeable commodity, the cubic conversion unit is kept on
                            ' the detail, and the detail is stored without cloning.
                            typCommodityDetail.CubicConversionUnit = dSpecialCubicUnit
                            typLineChargeDetail._CommodityDetail(iLineCount) = typCommodityDetail
                            ' If converted cubic exceeds actual weight, the cubic figure feeds
                            ' every weight total and the line is flagged as charged by cubic
                            ' weight.
                            If (dSpecialCubicUnit * .Metrics.Cubic) > .Metrics.Weight Then
                                _typCalc.TotalWeight += (dSpecialCubicUnit * .Metrics.Cubic)
                                _typCalc.TotalCubic += .Metrics.Cubic
                                _typCalc.TotalWeight_Onforwarding += (dSpecialCubicUnit * .Metrics.Cubic)
                                _typCalc.TotalCubic_Onforwarding += .Metrics.Cubic
                                typLineChargeDetail._ChargingByCubicWeight = True
                                .CubicWeight = dSpecialCubicUnit * .Metrics.Cubic
                            Else
                                _typCalc.TotalWeight += .Metrics.Weight
                                _typCalc.TotalCubic += .Metrics.Cubic
                                _typCalc.TotalWeight_Onforwarding += .Metrics.Weight
                                _typCalc.TotalCubic_Onforwarding += .Metrics.Cubic
                                ' When actual weight wins, CubicWeight still gets the converted
                                ' cubic if the ALWAYS_POPULATE_CUBIC_WEIGHT default equals Yes;
                                ' otherwise it gets the actual weight.
                                If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                    .CubicWeight = dSpecialCubicUnit * .Metrics.Cubic
                                Else
                                    .CubicWeight = .Metrics.Weight
                                End If
                            End If

                            ' A line without a chargeable commodity always leaves the consignment
                            ' not priced OK.
                            typConsignment.PricedOK = YesNoType.No
                            typOnforwardingTrans = typCommodityDetail.Clone
                        End If

                        ' The line total comes from the last snapshot of the break-line code's
                        ' detail, which is an empty detail when the break quantity lookup failed.
                        .LineTotal = typOnforwardingTrans.LineTotal
                    End With
                    ' A failed sender/receiver defaults check marks both the line and the
                    ' consignment as not priced OK, after pricing has already been done.
                    If clsTransportPricingCommon.SenderReceiverDefaultsCheck(_typSRDefaults, .ConsignmentLines(iLineCount), _typConnection) = False Then
                        .PricedOK = YesNoType.No
                        typConsignment.PricedOK = YesNoType.No
                    End If
                Next
            End With
            bResult = True
        Catch ex As Exception
            ' Reported under the method's own name; bResult stays False, so callers see a failure.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function


End Class
End Namespace
