' Brings a priced consignment up to its document minimum and checks each line against commodity
' weight and dimension limits. SetConsignmenMinimumCharges reads the running totals held in the
' shared _typCalc, works out the shortfall, and either adds it to one consignment line or sizes
' the consignment-minimum extra charge line. CheckMaxDimensionsAndWeight either fails an oversize
' line or clears its CommodityID. RevertCommodity later puts back the CommodityID values cleared
' here, so it must run after the check. Each method reports exceptions through
' chlHandler.Err_Handler instead of throwing them.
Imports System.Collections.Generic
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports DBStructure
Imports DBStructure.clsCommonFunctions

Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' The shortfall is measured against the running total chosen by eMinAppliesTo. For example, a
    ''' minimum of 100 against TotalWeightPrice 70 gives a shortfall of 30. An extra charge of 10
    ''' flagged ApplyToMinimum cuts that to 20, and its 10 is kept in decMinimumCharges.
    ''' </summary>
    Private Sub SetConsignmenMinimumCharges(ByRef typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String)
        Dim Typ_Charge As DBStructure.cls_ExtraCharge
        Try
            Dim sAddedDescription = String.Empty
            Dim decAdditionToWeight As Decimal = 0
            Dim lExtraChargesLineNumberForMinimum = -1
            Dim decMinimumCharges As Decimal = 0
            With _typCalc
                ' Only one total is compared, so a minimum on Weight ignores pallet and commodity
                ' charges. An unmatched eMinAppliesTo leaves the shortfall at 0.
                Select Case .eMinAppliesTo
                Case .enumMinAppliesTo.Weight
                    If _typCalc.TotalWeightPrice < .decDocumentMinimum Then
                        decAdditionToWeight = .decDocumentMinimum - .TotalWeightPrice
                    End If
                Case .enumMinAppliesTo.Product
                    If _typCalc.TotalCommodityPrice < .decDocumentMinimum Then
                        decAdditionToWeight = .decDocumentMinimum - .TotalCommodityPrice
                    End If
                Case .enumMinAppliesTo.Pallet
                    If _typCalc.TotalPalletCharges < .decDocumentMinimum Then
                        decAdditionToWeight = .decDocumentMinimum - .TotalPalletCharges
                    End If
                Case .enumMinAppliesTo.ExtraCharge
                    DebugWriteline("later")
                    ' For ExtraCharge the shortfall comes from the consignment SubTotal instead of
                    ' a _typCalc total.
                    If typConsignment.SubTotal < .decDocumentMinimum Then
                        decAdditionToWeight = .decDocumentMinimum - typConsignment.SubTotal
                    End If
                End Select
                ' A zero or negative shortfall skips the extra-charge scan, so sAddedDescription
                ' stays empty and decMinimumCharges stays 0.
                If decAdditionToWeight > 0 Then 'Need to proceed, the total charges is less than the Min charges amount

                    'First try adding consignment minimum extra charges
                    'get the consignment RC amounts affected by minimum fee so that those charges are included in the minimum calculations
                    Dim l_lstConsignmentExtraCharges As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                    For Each typConsignmentExtraCharge As cls_TMS_ConsignmentExtraCharges In l_lstConsignmentExtraCharges
                        ' Each extra charge line is looked up by ChargeID to reach its
                        ' ApplyToMinimum flag and pricing code.
                        Typ_Charge = clsTransportPricing_ExtraCharges_Cache.GetCharge("ID = " & typConsignmentExtraCharge.ChargeID, _typConnection)
                        Select Case clsPricingCode.GetPricingCodeInternalEnum(_typConnection, Typ_Charge.PricingCodePID)
                            ' Both minimum pricing codes get their own Case so the minimum lines
                            ' never fall into Case Else and never count toward the shortfall. The
                            ' inner If blocks do nothing either way.
                            Case enumInternalPricingCode.Transport_Con_Minimum
                                If typConsignment.IsConsolidatedChild = YesNoType.No Then
                                    'Do nothing - this is treated as a regular RC
                                End If
                            Case enumInternalPricingCode.Transport_Consolidated_Con_Minimum
                                If typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                                    'Do nothing - this is treated as a regular RC
                                End If

                            Case Else
                                ' Charges flagged ApplyToMinimum are treated as already paying
                                ' toward the minimum. This can drive the shortfall below zero, and
                                ' then nothing is added further down.
                                If Typ_Charge.ApplyToMinimum = YesNoType.Yes Then
                                    decAdditionToWeight -= typConsignmentExtraCharge.Total
                                    decMinimumCharges += typConsignmentExtraCharge.Total 'we've already allowed for this charge against the minimum so no nee to repeat again below. 
                                    If typConsignmentExtraCharge.Total > 0 Then
                                        ' Builds a text such as " (including Fuel
                                        ' FormCurrency(10), Toll FormCurrency(5)) ". Only charges
                                        ' with a positive total are named.
                                        If sAddedDescription = String.Empty Then
                                            sAddedDescription = " (including"
                                        Else
                                            sAddedDescription &= ", "
                                        End If
                                        sAddedDescription &= String.Format(" {0} {1}", typConsignmentExtraCharge.Description, FormCurrency(typConsignmentExtraCharge.Total))
                                    End If
                                End If
                        End Select
                    Next
                    If sAddedDescription <> "" Then sAddedDescription &= ") "
                End If
                ' Kept on _typCalc even when zero or negative, so the stored value shows the net
                ' result after qualifying extra charges.
                .decAmountAddedToAchieveMinimum = decAdditionToWeight
                ' The whole shortfall is added to the single line at iMinAtLine. The range check
                ' stops an out-of-range or -1 index from being used.
                If .bApplyMinToWhole And .decDocumentMinimum > 0 Then
                    If .iMinAtLine < typConsignment.ConsignmentLines.Count And _typCalc.iMinAtLine > -1 Then
                        If decAdditionToWeight > 0 Then
                            Dim typLine = typConsignment.ConsignmentLines(.iMinAtLine)
                            Dim sAppend = String.Format("Added {0} to achieve the Minimum fee {1} {2}", FormCurrency(decAdditionToWeight), FormCurrency(_typCalc.decDocumentMinimum), sAddedDescription)
                            typLine.CalcDescription.AppendLine(sAppend)
                            ' The line total and the matching running total both go up, so later
                            ' total calculations still agree with the line sum.
                            typLine.LineTotal += CType(decAdditionToWeight, Double)
                            Select Case _typCalc.eMinAppliesTo
                            Case .enumMinAppliesTo.Weight
                                .TotalWeightPrice += decAdditionToWeight
                            Case .enumMinAppliesTo.Product
                                .TotalCommodityPrice += decAdditionToWeight
                            Case .enumMinAppliesTo.Pallet
                                .TotalPalletCharges += decAdditionToWeight
                            Case .enumMinAppliesTo.ExtraCharge
                                DebugWriteline("Should never get here")
                            End Select
                        End If
                    End If
                End If
                ' For ExtraCharge the minimum is met by an extra charge line, not by a consignment
                ' line. This step runs even when the earlier shortfall was zero.
                If _typCalc.decDocumentMinimum > 0 Then
                    Select Case _typCalc.eMinAppliesTo
                    Case .enumMinAppliesTo.ExtraCharge
                        'If we're applying this to RE then we'll need to add an RC to make up the difference....unless the RE is overridden then we won't set this
                        Dim lstConsignmentExtraCharges As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                        ' Finds the index of the minimum line that matches the consignment's
                        ' consolidation status. If more than one matches, the last one wins. If
                        ' none matches, the index stays -1 and the indexing below throws, which
                        ' the Catch passes to Err_Handler.
                        For Each typConsignmentExtraCharge As cls_TMS_ConsignmentExtraCharges In lstConsignmentExtraCharges
                            Typ_Charge = clsTransportPricing_ExtraCharges_Cache.GetCharge("ID = " & typConsignmentExtraCharge.ChargeID, _typConnection)
                            Select Case clsPricingCode.GetPricingCodeInternalEnum(_typConnection, Typ_Charge.PricingCodePID)
                                Case enumInternalPricingCode.Transport_Con_Minimum
                                    If typConsignment.IsConsolidatedChild = YesNoType.No Then
                                        'for minimum fee on consignment the Extra Charge is added to the consignment level 
                                        lExtraChargesLineNumberForMinimum = lstConsignmentExtraCharges.IndexOf(typConsignmentExtraCharge)
                                    End If
                                Case enumInternalPricingCode.Transport_Consolidated_Con_Minimum
                                    If typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                                        'for minimum fee on consignment the Extra Charge is added to the consignment level 
                                        lExtraChargesLineNumberForMinimum = lstConsignmentExtraCharges.IndexOf(typConsignmentExtraCharge)
                                    End If
                            End Select
                        Next
                        With typConsignment.ExtraChargeLines(lExtraChargesLineNumberForMinimum)
                            ' A line that is not overridden is reset to one unit at its own rate
                            ' before the comparison. An overridden line keeps its quantity and
                            ' total.
                            If .Override = YesNoType.No Then
                                .Quantity = 1
                                .Total = .Quantity * .Rate
                            End If
                            'Now adjust the rate for the extra charge 
                            If typConsignment.SubTotal + decMinimumCharges < .FixedAmount Then
                                Dim dblExtraAmount = .FixedAmount - CType(typConsignment.SubTotal + decMinimumCharges, Double)
                                .Quantity = 1
                                .Rate = dblExtraAmount
                                .Total = dblExtraAmount
                                typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("Adding {0} to the Subtotal of {1}{2} to achieve Consignment minimum of {3}", FormCurrency((dblExtraAmount)), FormCurrency(typConsignment.SubTotal + decMinimumCharges), sAddedDescription, FormCurrency(CType(.FixedAmount, Decimal))))
                            Else
                                ' When the minimum is already met, a line that is not overridden
                                ' is zeroed and given ChargeID 0, which marks it for removal
                                ' below.
                                typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("(Consignment minimum of {0} exceeded)", FormCurrency(CType(.FixedAmount, Decimal))))
                                'No point in typConsignment.SubTotal calling GetConsignmentTotals as the current total of the Consignment will exceed the minimum
                                If .Override = YesNoType.No Then
                                    .Quantity = 0
                                    .Total = 0
                                    .ChargeID = 0
                                End If
                            End If
                        End With
                        ' Rebuilds ExtraChargeLines without any line whose ChargeID is 0 or less,
                        ' so a minimum charge that was not needed drops off the consignment.
                        Dim lstConsignmentExtraCharges2 As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                        Dim lstConsignmentExtraChargesNew = (From x As cls_TMS_ConsignmentExtraCharges In lstConsignmentExtraCharges2 Where x.ChargeID > 0)
                        typConsignment.ExtraChargeLines = lstConsignmentExtraChargesNew.ToArray
                    End Select
                End If

            End With
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller carries on with whatever changes were
            ' made before the failure.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Checks each line in turn: first weight per item, then the largest dimension, then the second
    ''' and third. The first limit breached gives the message. If the commodity passes and NumField3
    ''' is set, the commodity it points to is checked the same way. A breach either fails the line
    ''' or clears its CommodityID, depending on _bExceedDimensionsCausesException.
    ''' </summary>
    Private Sub CheckMaxDimensionsAndWeight(ByRef typConsignment As cls_TMS_Consignment)
        Dim bExceptionsAsErrorOnly As Boolean
        Try
            Dim Def_DefaultValues = New clsDefaultValueVar(_typConnection, "CONSIGNMENT")
            ' When this default is Yes, a breach in the non-exception path keeps the commodity and
            ' adds no description text. It only raises the flag.
            If Def_DefaultValues.GetValue_DefaultValue("SURCHARGE_FOR_OVERSIZE_COMMODITY") = clsYesNoVar.Yes(_typConnection) Then
                bExceptionsAsErrorOnly = True
            End If
            ' The flag is reset first, so it reflects only this run. Any breaching line sets it
            ' again.
            typConsignment.DimensionsExceededFlag = YesNoType.No
            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                Dim sMessage = ""
                typLine._DimensionsExceeded = YesNoType.No
                ' Each limit is compared by position. Index 0 is length against NumField6, 1 is
                ' width against NumField7 and 2 is height against NumField8, unless the lists are
                ' sorted below.
                Dim lstDimensions As List(Of cls_Dimension) = New List(Of cls_Dimension) From
                        {
                        New cls_Dimension With {.Description = "length", .Value = typLine.Length},
                        New cls_Dimension With {.Description = "width", .Value = typLine.Width},
                        New cls_Dimension With {.Description = "height", .Value = typLine.Height}
                        }
                Dim typCommodity = DBStructure.clsParamVar.GetClass(_typConnection, "COMMODITY", typLine.CommodityID, False)
                Dim vWeightPerItem As Object = typCommodity.NumField5 'Weight per item
                Dim lstCbmDim As List(Of Integer) = (New Integer() {CType(typCommodity.NumField6, Integer), CType(typCommodity.NumField7, Integer), CType(typCommodity.NumField8, Integer)}).ToList
                Dim decLinetems As Decimal
                ' The item count comes from UnitQty, or from Items when UnitQty is 0. It divides
                ' the line weight to give the weight per item.
                decLinetems = typLine.UnitQty
                If decLinetems = 0 Then
                    decLinetems = typLine.Items
                End If


                'Check if the system allows for switching dimension
                Dim intSetting As Long = Def_DefaultValues.GetValue_DefaultValue("ENABLE_ITEM_LYING_DOWN")

                ' With lying-down enabled, both lists are sorted largest first, so the biggest
                ' side is checked against the biggest limit. Example: sides 50, 120, 80 against
                ' limits 100, 60, 150. Sorted, 120≤150, 80≤100 and 50≤60 all pass. Unsorted, the
                ' width of 120 exceeds 60.
                If intSetting = clsYesNoVar.Yes(_typConnection) Then
                    lstDimensions = (From x As cls_Dimension In lstDimensions Order By x.Value Descending).ToList
                    lstCbmDim = (From x As Integer In lstCbmDim Order By x Descending).ToList
                End If


                ' The weight per item is rounded to whole units here, so 120 over 4 items is 30
                ' against a limit of 25. A limit of 0 turns that check off.
                If vWeightPerItem <> 0 AndAlso typLine.Weight <> 0 AndAlso decLinetems <> 0 AndAlso gcmlFunction.RoundNumber(typLine.Weight / CType(decLinetems, Double), 0) > vWeightPerItem Then
                    sMessage = CType(SetMessage("Weight", typCommodity.Code, typLine.LineNumber, "weight", vWeightPerItem), String)
                ElseIf (lstCbmDim(0) <> 0) And (lstDimensions(0).Value > lstCbmDim(0)) Then
                    sMessage = CType(SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, lstDimensions(0).Description, lstCbmDim(0)), String)
                ElseIf (lstCbmDim(1) <> 0) And (lstDimensions(1).Value > lstCbmDim(1)) Then
                    sMessage = CType(SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, lstDimensions(1).Description, lstCbmDim(1)), String)
                ElseIf (lstCbmDim(2) <> 0) And (lstDimensions(2).Value > lstCbmDim(2)) Then
                    sMessage = CType(SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, lstDimensions(2).Description, lstCbmDim(2)), String)
                End If


                ' Runs only when the first commodity passed. lstDimensions keeps its earlier
                ' order, and only the limits are re-sorted.
                If sMessage = "" And typCommodity.NumField3 <> 0 Then
                    'Copy of commodity
                    typCommodity = ManageParameters.clsParam.GetParam(typCommodity.NumField3, "COMMODITY", _typConnection.chlHandler)
                    vWeightPerItem = typCommodity.NumField5 'Weight per item
                    lstCbmDim = (New Integer() {CType(typCommodity.NumField6, Integer), CType(typCommodity.NumField7, Integer), CType(typCommodity.NumField8, Integer)}).ToList

                    If intSetting = clsYesNoVar.Yes(_typConnection) Then
                        lstCbmDim = (From x As Integer In lstCbmDim Order By x Descending).ToList
                    End If

                    ' This second check rounds the weight per item to two places, not whole units,
                    ' so it is stricter than the first.
                    If vWeightPerItem <> 0 AndAlso typLine.Weight <> 0 AndAlso decLinetems <> 0 AndAlso gcmlFunction.RoundNumber(typLine.Weight / CType(decLinetems, Double), 2) > vWeightPerItem Then
                        sMessage = CType(SetMessage("Weight", typCommodity.Code, typLine.LineNumber, "weight", vWeightPerItem), String)
                    ElseIf (lstCbmDim(0) <> 0) And (lstDimensions(0).Value > lstCbmDim(0)) Then
                        sMessage = CType(SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, lstDimensions(0).Description, lstCbmDim(0)), String)
                    ElseIf (lstCbmDim(1) <> 0) And (lstDimensions(1).Value > lstCbmDim(1)) Then
                        sMessage = CType(SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, lstDimensions(1).Description, lstCbmDim(1)), String)
                    ElseIf (lstCbmDim(2) <> 0) And (lstDimensions(2).Value > lstCbmDim(2)) Then
                        sMessage = CType(SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, lstDimensions(2).Description, lstCbmDim(2)), String)
                    End If
                End If


                If sMessage <> "" Then
                    typConsignment.DimensionsExceededFlag = YesNoType.Yes
                    ' In exception mode the line is repriced to zero and its descriptions are
                    ' replaced by the quantity, commodity code and failure message.
                    If _bExceedDimensionsCausesException Then
                        typLine._DimensionsExceeded = YesNoType.Yes
                        typLine.LineTotal = 0
                        typLine.PricedOK = YesNoType.No
                        Dim sCommodityDetailDesc = FormQty(decLinetems).ToString & " of " & typCommodity.Code
                        typLine.CommodityDetailDesc.Clear()
                        typLine.CommodityDetailDesc.Append(sCommodityDetailDesc)
                        typLine.CalcDescription.Clear()
                        typLine.CalcDescription.Append(sMessage)
                        ' An overridden subtotal leaves the consignment marked as priced, with its
                        ' status untouched, even though the line is zeroed.
                        If typConsignment.OverrideSubTotal = YesNoType.Yes Or typConsignment._ChargeOverrideSubtotal = YesNoType.Yes Then
                            'Leave the subtotal as it is
                        Else
                            typConsignment.PricedOK = YesNoType.No
                            typConsignment.DimensionsExceededFlag = YesNoType.Yes
                            If Not typConsignment.IsQuote Then
                                ' Only consignments that are ready for import, already invoiced or
                                ' in pricing failure move to Pricing_Failure and get an import
                                ' exception logged. Other statuses are left unchanged.
                                Select Case clsConsignmentStatusVar.GetEnumValue(typConsignment.PhysicalStatusID, _typConnection)
                                Case eConsignOperStatus.Ready_For_Import, eConsignOperStatus.Already_Invoiced, eConsignOperStatus.Pricing_Failure
                                    typConsignment.PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Pricing_Failure, ManageParameters.ReturnTypes.ID, _typConnection))
                                    Dim typException = New cls_TMS_CNImportExceptions
                                    typException.LogWhen = Now
                                    typException.ErrorMessage = sMessage
                                    typException.ConsignmentImportExceptionTypeID = DBStructure.clsParamVar.GetNumericValue(_typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ManageParameters.ReturnTypes.Code, "EXCEED_MAX_DIMENSIONS_EXCEPTION", ManageParameters.ReturnTypes.ID, False, False)
                                    typConsignment.ConsignmentExceptions.Add(typException)
                                Case Else
                                    'nothing need be changed - we'll leave it for QC to see and process.

                                End Select
                            End If
                        End If
                    Else
                        ' Clearing CommodityID keeps commodity-based pricing off this line. The
                        ' original ID is kept so RevertCommodity can restore it.
                        If Not bExceptionsAsErrorOnly Then
                            typLine._OrigCommodityID = typLine.CommodityID
                            typLine.CommodityID = Nothing 'In this case nothing is to be pased as it will prevent the price compare.
                        End If
                    End If
                    If Not bExceptionsAsErrorOnly Then
                        typConsignment.ConsignmentCalcDescription.AppendLine(sMessage)
                    End If
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Has no declared return type, so it returns Object, and callers cast the result with CType to
    ''' String.
    ''' </summary>
    Private Function SetMessage(ByVal sPricingBase As String, ByVal sCommodity As String, ByVal sLineNumber As String, _
     ByVal sEntity As String, ByVal decMaxAllowed As Decimal)
        ' The failure wording leaves out placeholder {0}, so the pricing base appears only in the
        ' "not used" wording.
        If _bExceedDimensionsCausesException Then
            Return String.Format("Pricing for commodity {1} on line {2} failed as it exceeds maximum {3} of {4}", sPricingBase, sCommodity, sLineNumber, sEntity, decMaxAllowed.ToString)
        Else
            Return String.Format("{0}-based pricing for commodity {1} on line {2} not used as it exceeds {3} of {4}", sPricingBase, sCommodity, sLineNumber, sEntity, decMaxAllowed.ToString)
        End If

    End Function

    ''' <summary>
    ''' Undoes the clearing done in CheckMaxDimensionsAndWeight, so it has to run after that check.
    ''' </summary>
    Private Sub RevertCommodity(ByRef typConsignment As cls_TMS_Consignment)
        Try
            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                ' A line is restored only if its CommodityID equals the type's default and a
                ' nonzero original was saved. Lines that were never cleared keep their value.
                If typLine.CommodityID = Nothing And Not typLine._OrigCommodityID = 0 Then
                    typLine.CommodityID = CLng(typLine._OrigCommodityID)
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
        End Try

    End Sub

End Class
End Namespace
