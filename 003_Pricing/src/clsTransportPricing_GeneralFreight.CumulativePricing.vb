Imports CommonLibrary
Imports System.Collections.Generic
Imports DBConnector
Imports DBStructure

Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' The failure messages only set if there are lines priced in the consignment.
    ''' Ideally the failure reason should be appeneded to the existing pricing failure message (if any).
    ''' If the user has just changed the account on a consignment with pricing, the user should see the change
    ''' in pricing fail reason immediately even though the existing pricing failure message is the same.
    ''' If the user changes within the same Client, SubBy, Est Deliv Date then they will see no change in pricing despite 
    ''' the account number being changed, so this method should set the failure message in these cases.
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="typPricingSearch"></param>
    ''' <param name="typLineChargeDetail"></param>
    ''' <param name="sErrorMessage"></param>
    ''' <remarks></remarks>
    Private Sub SetConsignmentLinesFailedWeightPricing(ByVal typConsignment As cls_TMS_Consignment, _
                                                         ByVal typPricingSearch As cls_PricingSearch, _
                                                         ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, _
                                                         ByRef sErrorMessage As String, _
                                                         ByVal lstConLines As List(Of cls_TMS_ConsignmentLine), _
                                                         ByVal typMainPricingCode As clsNewPricingCodeVariables)
        Try
            Dim sFailureMessage As String
            sFailureMessage = typMainPricingCode.ExplainSearchFailure(typPricingSearch)

            For Each typLine In lstConLines
                ' IndexOf returns the first match, so a line object listed twice is checked
                ' against its first index each time.
                Dim iIndex = lstConLines.IndexOf(typLine)
                ' A line charged through its chargeable commodity (a commodity detail's
                ' _ChargeableLineIndex is its index) was not priced by weight, so it is passed over.
                ' Only the remaining lines are marked as failed.
                If (From X In typLineChargeDetail._CommodityDetail
                    Where X.Value._ChargeableLineIndex = iIndex).ToList.Count > 0 Then
                    Continue For
                End If
                If sFailureMessage = "" Then
                    ' IIf evaluates both arguments, so prmPricingCode.Code is read even when there
                    ' is only one main pricing code.
                    typLine.CalcDescription.AppendLine("Pricing not found" & IIf(_lstMainPricingCodes.Count > 1, " for " & typMainPricingCode.prmPricingCode.Code, ""))
                Else
                    typLine.CalcDescription.AppendLine(sFailureMessage)
                End If
                typLine.PricedOK = YesNoType.NO
            Next
            ' Consignment-level messages are set once after all lines, whether or not any line was
            ' marked.
            clsTransportPricingCommon.SetConsignmentSearchFailedMessages(_typConnection, typMainPricingCode, typConsignment, typPricingSearch, sErrorMessage)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    '''  Check the pricedOK property for all lines in the consignment - 
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AllConsignmentLinesPricedOK(ByVal typConsignment As cls_TMS_Consignment) As YesNoType
        Try
            AllConsignmentLinesPricedOK = YesNoType.YES
            ' A consignment with no lines counts as not priced.
            If typConsignment.ConsignmentLines.Count = 0 Then
                AllConsignmentLinesPricedOK = YesNoType.NO
                Exit Function
            End If
            ' There is no early exit, and a single NO line is enough to make the result NO.
            For Each typLine In typConsignment.ConsignmentLines
                If typLine.PricedOK = YesNoType.NO Then
                    AllConsignmentLinesPricedOK = YesNoType.NO
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the quantity a line is charged on, chosen by its commodity's charge method. It also
    ''' sets CubicConversionUnit on the line detail: 0 for cubic and the pricing code's ratio for
    ''' weight, while other methods leave it unchanged.
    ''' </summary>
    Private Function GetCommodityChargeQty(ByVal typConsignment As cls_TMS_Consignment, _
                                           ByVal lConLineNo As Long, _
                                           ByRef typLineDetail As cls_ConsignmentLineCommodityChargeDetail, _
                                           ByVal typMainPricingCode As clsNewPricingCodeVariables) As Decimal
        ' Nothing is 0 for Decimal, so an unmatched path or a handled exception returns 0.
        Dim decChargeableQty As Decimal = Nothing

        Try
            'Use consignment weight for LTL. CalcConsignmentMetrics has already done this.
            Dim lChargeMethodID = Val(_typCommodityVar.GetCommodity(typLineDetail.ChargeableCommodityID, ManageParameters.ReturnTypes.NumField1))

            If lChargeMethodID = _typCommodityChargeMethod.lChargeMethodID_Cubic Then
                'Use cubic from consignment
                decChargeableQty = typConsignment.ConsignmentLines(lConLineNo).Metrics.Cubic
                '#32655 for general freight pricing we should not take cubex info into calculation
                typLineDetail.CubicConversionUnit = 0
            Else
                If lChargeMethodID = _typCommodityChargeMethod.lChargeMethodID_Weight Then
                    'Use weight from consignment
                    'The weight should never be less than the specified cubic ratio of weight per M3
                    typLineDetail.CubicConversionUnit = GetCubicConversionUnit(typConsignment, lConLineNo, typMainPricingCode)
                    Dim decWeight As Decimal = typConsignment.ConsignmentLines(lConLineNo).Metrics.Weight
                    ' The chargeable weight is the larger of the actual weight and cubic times the
                    ' conversion unit. Example: 2 m3 at 250 per m3 against an actual weight of 300
                    ' charges 500.
                    Dim decMinWeightByCubic As Decimal = typLineDetail.CubicConversionUnit * typConsignment.ConsignmentLines(lConLineNo).Metrics.Cubic
                    If decMinWeightByCubic > decWeight Then
                        decChargeableQty = decMinWeightByCubic
                    Else
                        decChargeableQty = decWeight
                    End If
                    'only general freight pricing check number of tonnes on consignment and decide whether the rate should be per kg or per tonnes
                    If _bUseTonnesForWeightCalculation Then
                        ' With tonnes set, that 500 becomes 0.5.
                        decChargeableQty = decChargeableQty / 1000
                    End If

                Else
                    If lChargeMethodID = _typCommodityChargeMethod.lChargeMethodID_Length Then
                        'Use linear metres
                        decChargeableQty = typConsignment.ConsignmentLines(lConLineNo).Metrics.Length
                        'Convert to metres
                        decChargeableQty = decChargeableQty / 100

                    Else
                        If lChargeMethodID = _typCommodityChargeMethod.lChargeMethodID_Spaces Then
                            'Use consignment pallet spaces
                            decChargeableQty = typConsignment.ConsignmentLines(lConLineNo).PalletSpaces
                        Else
                            'Default to Items if no items then use pallets
                            If typConsignment.ConsignmentLines(lConLineNo).Metrics.Items = 0 Then
                                decChargeableQty = typConsignment.ConsignmentLines(lConLineNo).Metrics.Pallets
                            Else
                                decChargeableQty = typConsignment.ConsignmentLines(lConLineNo).Metrics.Items
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decChargeableQty

    End Function

    ''' <summary>
    ''' Return the cumulative total price for a given pricing code based on the qty breaks and the qty
    ''' </summary>
    ''' <param name="typQtyBreakPricing"></param>
    ''' <param name="decQtyAlreadyDone"></param>
    ''' <param name="decQtyThisLine"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCumulativePrice(ByVal typQtyBreakPricing() As cls_PricingQuantityBreak, _
                                        ByVal decQtyAlreadyDone As Decimal, _
                                        ByVal decQtyThisLine As Decimal, _
                                        Optional ByRef sDescribed As String = "") As Decimal
        Dim decPrice As Decimal

        Try
            Dim decThisLineCumulativeQtyTo = decQtyThisLine + decQtyAlreadyDone
            Dim decCumulativeQtyBefore As Decimal = Nothing
            Dim decLineQtyOutstanding As Decimal = decQtyThisLine

            ' Units already charged on earlier lines are skipped by starting one past them. With
            ' nothing already done this stays 0, so a break starting at 0 is counted from unit 1.
            If decQtyAlreadyDone > 0 Then
                decCumulativeQtyBefore = decQtyAlreadyDone + 1
            End If

            ' The caller's description is replaced, not appended to.
            sDescribed = String.Empty
            For Each typQtyBreak In typQtyBreakPricing
                ' QtyTo is treated as exclusive, so a break covers units up to QtyTo - 1. This
                ' branch handles breaks that end within the running total, and the Else branch
                ' handles breaks that run past it. Example: breaks 0–10 at rate A and 10–20 at
                ' rate B, with nothing already done and 15 on this line, give 9 at A here, then 6
                ' at B in the Else branch, 15 in all.
                If typQtyBreak.QtyTo - 1 <= decThisLineCumulativeQtyTo Then
                    'there are 3 possible scenarios given that only part of the line may contain a qty break (or indeed none of the line contains a qty break)
                    'decCumulativeQty should be a positive number at the end of a successful processing of a given qty break
                    Dim decCumulativeQty As Decimal = Nothing
                    ' A break ending at or below the units already charged adds nothing, since
                    ' those units were priced on earlier lines.
                    If typQtyBreak.QtyTo - 1 > decCumulativeQtyBefore Then
                        If typQtyBreak.QtyFrom = 0 AndAlso decCumulativeQtyBefore = 0 Then
                            'if e.g. QtyFrom 0 QtyTo 10, the line contains all units 1, 2 ... 
                            decCumulativeQty = (typQtyBreak.QtyTo - typQtyBreak.QtyFrom) - 1
                        Else
                            If decCumulativeQtyBefore > 0 Then
                                'if e.g. QtyFrom 5 QtyTo 11, cumulative qty before this qty break is 1 the line contains units 2, 3 ...
                                decCumulativeQty = typQtyBreak.QtyTo - decCumulativeQtyBefore
                                decCumulativeQtyBefore = 0
                            Else
                                'if e.g. QtyFrom 5 QtyTo 11, cumulative qty before this qty break is 0 the line contains units 5, 6 ...
                                decCumulativeQty = typQtyBreak.QtyTo - typQtyBreak.QtyFrom
                            End If
                        End If
                        If decCumulativeQty > 0 Then
                            ' Only the per-unit rate is added. A break's FixedValue never reaches
                            ' the price and is only noted as ignored in the description.
                            decPrice = decPrice + (decCumulativeQty * typQtyBreak.ValuePerUnit)
                            AddCumulativeDesc(sDescribed, decCumulativeQty, typQtyBreak.ValuePerUnit, typQtyBreak.FixedValue)
                            decLineQtyOutstanding = decLineQtyOutstanding - decCumulativeQty
                        End If
                    End If
                Else
                    If typQtyBreak.QtyFrom <= decThisLineCumulativeQtyTo Then
                        'there are 3 possible scenarios given that only part of the line may contain a qty break (or indeed none of the line contains a qty break)
                        'decCumulativeQty should be a positive number at the end of a successful processing of a given qty break
                        Dim decCumulativeQty As Decimal = Nothing
                        If decLineQtyOutstanding < typQtyBreak.QtyTo Then
                            'Line straddles break from start of line to end of line
                            decCumulativeQty = decLineQtyOutstanding
                        Else
                            decCumulativeQty = typQtyBreak.QtyTo - 1
                            If decCumulativeQtyBefore > 0 Then
                                'if e.g. QtyFrom 5 QtyTo 11, cumulative qty before this qty break is 1 the line contains units 2, 3 ...
                                decCumulativeQty = decCumulativeQty - decCumulativeQtyBefore
                                decCumulativeQtyBefore = 0
                            End If
                        End If
                        If decCumulativeQty > 0 Then
                            decPrice = decPrice + (decCumulativeQty * typQtyBreak.ValuePerUnit)
                            AddCumulativeDesc(sDescribed, decCumulativeQty, typQtyBreak.ValuePerUnit, typQtyBreak.FixedValue)
                            decLineQtyOutstanding = decLineQtyOutstanding - decCumulativeQty
                        End If
                        If decCumulativeQtyBefore >= typQtyBreak.QtyTo Then
                            'If there are qty breaks between the start of the line and this qty break then deal with the cumulative qty after the qty break
                            decCumulativeQtyBefore = decCumulativeQtyBefore - typQtyBreak.QtyTo
                        End If
                    End If
                End If

                ' Breaks are taken in array order, and the loop stops once the whole line quantity
                ' is assigned, so later breaks are not read.
                If decLineQtyOutstanding = 0 Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If an exception is handled, the sum built so far is returned.
        Return decPrice
    End Function

    ''' <summary>
    ''' As the Total Price of each Pricing Code on each consignment line is summed for every consignment qty break, this explains which part(s) of the total price are for which qty break ranges and/or fixed values.
    ''' </summary>
    ''' <param name="sDescribed"></param>
    ''' <param name="decThisQTY"></param>
    ''' <param name="decValuePerUnit"></param>
    ''' <param name="decFixedValue"></param>
    ''' <remarks></remarks>
    Private Sub AddCumulativeDesc(ByRef sDescribed As String, _
                                  ByVal decThisQTY As Decimal, _
                                  ByVal decValuePerUnit As Decimal, _
                                  ByVal decFixedValue As Decimal)
        Try

            ' Entries are joined with ", ", giving text such as "9 x rate, 6 x rate".
            If sDescribed <> "" Then
                sDescribed = sDescribed & ", "
            End If

            sDescribed = sDescribed & String.Format("{0} x {1}", FormQty(decThisQTY), FormCurrency((decValuePerUnit))) 'added brackets to avoid overflow error
            ' A non-zero fixed value is appended as its own entry after the rate of the same
            ' break.
            If decFixedValue <> 0 Then
                If sDescribed <> "" Then
                    sDescribed = sDescribed & ", "
                End If
                sDescribed = sDescribed & String.Format("(fixed value {0} ignored)", FormCurrency(decFixedValue))
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
End Namespace
