' Prices a general-freight consignment in stages: reset, subtotal, extra charges, tax and totals,
' pricing status and the calculation text. It also splits a consolidated consignment's pricing
' back onto the consignments it was built from. GetSenderReceiverDefault, GetDebtorBasedRules and
' GetPotentialExtraCharges fill the class fields _typSRDefaults, _eOverallMethod,
' _eBasicChargeMethod and _glAssocPrcCodes. SetConsignmentExtraCharges and GetCubicConversionUnit
' later read those fields, so the loaders must run first. _typCalc holds the running commodity,
' weight and pallet totals that the subtotal and extra-charge steps share. Each method sends
' exceptions to Err_Handler and does not rethrow, so the caller carries on with whatever state was
' reached.
#Region "Imports"

Imports LANTAVIA
Imports DBStructure
Imports DBConnector
Imports ManageParameters
#End Region


Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight : Implements IConsignmentPricingInterface

#Region "Private Members"

#End Region

#Region "Private Methods"

#Region "Image - Complete - other methods"
    ''' <summary>
    ''' Splits the pricing of a consolidated consignment (typConsignment) across the member
    ''' consignments in its ConsolidatedConsignments. Members from the same pickup depot as the
    ''' consolidated consignment get their own lines and subtotal. They also get a share of each
    ''' non-manual charge and recalculated tax and totals. At the end the caller's reference is
    ''' replaced by typOrigConsignment.
    ''' </summary>
    Private Sub ApportionConsolidatedConsignmentPricing( _
                                        ByRef typConsignment As cls_TMS_Consignment, _
                                        typOrigConsignment As cls_TMS_Consignment)

        ' Sum of LineTotal for every line that belongs to any member consignment, whatever its
        ' pickup depot; it is the denominator of every percentage split below.
        Dim decTotalOfConsignments As Decimal
        Dim gltypConsignmentLines As List(Of cls_TMS_ConsignmentLine)
        Dim decToDateSpread As Decimal
        Dim decThisSliceAmount As Decimal
        Dim typExtraCharge As cls_TMS_ConsignmentExtraCharges = Nothing
        Dim glExtraCharges As List(Of cls_TMS_ConsignmentExtraCharges)
        Dim sPercentage As String
        ' Ends up holding the lowest member ID, treated as the header; Long's Nothing is 0, so the
        ' first member always sets it.
        Dim lLastConsignmentID As Long
        ' Maps a member ID to the charges to strip from that member once the charge loop has
        ' finished.
        Dim dcListOfConCharges As Dictionary(Of Long, List(Of cls_TMS_ConsignmentExtraCharges))

        Try

            gltypConsignmentLines = New List(Of cls_TMS_ConsignmentLine)
            glExtraCharges = New List(Of cls_TMS_ConsignmentExtraCharges)
            dcListOfConCharges = New Dictionary(Of Long, List(Of cls_TMS_ConsignmentExtraCharges))

            'Check if there is more than one pickup depot on the consignment
            For Each typCon As DBStructure.cls_TMS_Consignment In typConsignment.ConsolidatedConsignments
                ' Reusing one list is fine because ToArray below hands each member its own array.
                gltypConsignmentLines.Clear()

                'Keep record of Header consignment
                If lLastConsignmentID = Nothing Or typCon.ID < lLastConsignmentID Then lLastConsignmentID = typCon.ID

                'Get all consignment lines for this consignment
                For Each typLine As DBStructure.cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    If typLine.ConsignmentID = typCon.ID Then
                        gltypConsignmentLines.Add(typLine)
                        ' Accumulated before the depot check, so members from other depots still
                        ' enlarge the total and shrink every same-depot share.
                        decTotalOfConsignments += typLine.LineTotal
                    End If
                Next

                'If only one pickup depot, grab the subtotal
                If typCon.PickupDepotID = typConsignment.PickupDepotID Then
                    ' Only same-depot members get their subtotal, lines and an emptied charge
                    ' list; members from other depots keep what they already had.
                    typCon.SubTotal = gltypConsignmentLines.Sum(Function(c) c.LineTotal)
                    typCon.ConsignmentLines = gltypConsignmentLines.ToArray
                    ' Emptied so the loop below can rebuild the charges by appending to this
                    ' array.
                    typCon.ExtraChargeLines = {}
                End If
            Next

            'Work out the % spread of the total
            For Each typExtra As cls_TMS_ConsignmentExtraCharges In typConsignment.ExtraChargeLines

                'Don't apportion any manual charges
                If typExtra.Override = YesNoType.Yes Then
                    ' Manual (override) charges are not split. Each one goes whole to the member
                    ' whose ID matches its ConsignmentID, in any depot.
                    For Each typConSpread As DBStructure.cls_TMS_Consignment In typConsignment.ConsolidatedConsignments
                        If typConSpread.ID = typExtra.ConsignmentID Then
                            ' ReDim Preserve grows the array by one slot, and the charge is
                            ' written into that new last slot.
                            ReDim Preserve typConSpread.ExtraChargeLines(typConSpread.ExtraChargeLines.Length)
                            typConSpread.ExtraChargeLines(typConSpread.ExtraChargeLines.Length - 1) = typExtra
                        End If
                    Next

                Else
                    'Apportion the total rate for this depot by the subtotal
                    For Each typConSpread As DBStructure.cls_TMS_Consignment In typConsignment.ConsolidatedConsignments
                        'Apportion only charges for this pickup depot
                        If typConSpread.PickupDepotID = typConsignment.PickupDepotID Then
                            ' Only charges with code "FL" are divided pro rata. Other charges go
                            ' whole to the header, or are marked for removal from the other
                            ' members.
                            If typExtra._ChargeCode = "FL" Then
                                'Calculate the total for a pickup depot

                                If typExtra.Total <> 0 AndAlso decTotalOfConsignments <> 0 Then
                                    ' Share equals the charge times the member's part of the grand
                                    ' total. For example, Total 100, SubTotal 30 and grand total
                                    ' 120 give 100 × 0.25 = 25 before RoundNumber.
                                    decThisSliceAmount = gcmlFunction.RoundNumber(typExtra.Total * (typConSpread.SubTotal / decTotalOfConsignments), -1)
                                    decToDateSpread += decThisSliceAmount

                                    ' Cloned so the consolidated consignment's own charge keeps
                                    ' its full Total and Rate.
                                    typExtraCharge = typExtra.Clone
                                    typExtraCharge.Total = decThisSliceAmount
                                    typExtraCharge.Rate = decThisSliceAmount
                                    ReDim Preserve typConSpread.ExtraChargeLines(typConSpread.ExtraChargeLines.Length)
                                    typConSpread.ExtraChargeLines(typConSpread.ExtraChargeLines.Length - 1) = typExtraCharge
                                End If

                            ElseIf typConSpread.ID = lLastConsignmentID Then
                                ' A whole copy of the non-FL charge goes to the header member.
                                ' This happens only when the header shares the consolidated
                                ' consignment's pickup depot.
                                typExtraCharge = typExtra.Clone
                                ReDim Preserve typConSpread.ExtraChargeLines(typConSpread.ExtraChargeLines.Length)
                                typConSpread.ExtraChargeLines(typConSpread.ExtraChargeLines.Length - 1) = typExtraCharge
                            Else

                                ' On the other same-depot members, any charge with this ChargeID
                                ' is recorded for removal. This keeps a non-FL charge on the
                                ' header alone.
                                For Each typConExtra As DBStructure.cls_TMS_ConsignmentExtraCharges In typConSpread.ExtraChargeLines
                                    If typConExtra.ChargeID = typExtra.ChargeID Then
                                        If Not dcListOfConCharges.ContainsKey(typConSpread.ID) Then
                                            dcListOfConCharges.Add(typConSpread.ID, New List(Of cls_TMS_ConsignmentExtraCharges))
                                        End If
                                        dcListOfConCharges(typConSpread.ID).Add(typConExtra)
                                    End If
                                Next

                            End If
                        End If
                    Next
                End If

            Next

            ' Removal happens after the charge loop, so the arrays being enumerated above are
            ' never changed. Each member's array is rebuilt from a list without the marked
            ' charges.
            For Each lLongNum As Long In dcListOfConCharges.Keys
                For Each typCon As cls_TMS_Consignment In typConsignment.ConsolidatedConsignments
                    If typCon.ID = lLongNum Then
                        glExtraCharges = typCon.ExtraChargeLines.ToList
                        For Each typRemoveCharge As cls_TMS_ConsignmentExtraCharges In dcListOfConCharges(lLongNum)
                            glExtraCharges.Remove(typRemoveCharge)
                        Next
                        typCon.ExtraChargeLines = glExtraCharges.ToArray

                    End If
                Next
            Next

            'Calculate total of consignment lines
            For Each typConsignmentRate As DBStructure.cls_TMS_Consignment In typConsignment.ConsolidatedConsignments

                If typConsignmentRate.PickupDepotID = typConsignment.PickupDepotID Then

                    ' Guards the division; with no line totals the percentage text is "0".
                    If decTotalOfConsignments = 0 Then
                        sPercentage = 0

                    Else
                        sPercentage = _typConnection.mlpProcessor.FormatNumber(typConsignmentRate.SubTotal / decTotalOfConsignments * 100, "Percentage")

                    End If

                    ' The member's ExtraCharges becomes the sum of the charges it now holds: its
                    ' FL shares, any manual charges and, for the header, whole copies.
                    typConsignmentRate.ExtraCharges = typConsignmentRate.ExtraChargeLines.Sum(Function(c) c.Total)
                    typConsignmentRate.ConsignmentCalcDescription.Clear()
                    ' The member's calculation text is rebuilt. It starts with a message carrying
                    ' its percentage share, followed by the consolidated consignment's own text.
                    typConsignmentRate.ConsignmentCalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_5", {sPercentage}))
                    typConsignmentRate.ConsignmentCalcDescription.Append(typConsignment.ConsignmentCalcDescription)

                    ' Recomputes tax and total from the new SubTotal and ExtraCharges.
                    Call SetConsignmentRoundedTotals(typConsignmentRate)

                    ' The consolidated consignment's financial status is copied only when
                    ' NumField1 is 0 or 1 for both the member's status and that status. Any other
                    ' combination leaves the member's status as it was.
                    Select Case clsParamVar.GetEnum(_typConnection, "CONSIGN_FIN_STATUS", typConsignmentRate.FinancialStatusID, ReturnTypes.NumField1, False)
                        Case 0, 1
                            Select Case clsParamVar.GetEnum(_typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID, ReturnTypes.NumField1, False)
                                Case 0, 1
                                    typConsignmentRate.FinancialStatusID = typConsignment.FinancialStatusID
                            End Select
                    End Select

                End If
            Next

            'Set back original consignment
            typConsignment = typOrigConsignment

        Catch ex As Exception
            ' The exception is logged and swallowed, so members processed before the failure keep
            ' their changes and the caller's reference is not replaced.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub
#End Region

#Region "Image - Complete - Support Methods By Others"

    ''' <summary>
    ''' Copies the class-level weight and charge-method settings into _typCalc, which is passed to
    ''' the common extra-charge routines. It must run before they are called.
    ''' </summary>
    Private Sub SetExtraChargeHelperValues()

        Try

            With _typCalc
                .dPalletExcessWeightThreshold = _dPalletExcessWeightThreshold
                .eBasicChargeMethod = _eBasicChargeMethod
                .bAnyWeightBasedItems = _bAnyWeightBasedItems
                .lstWeightBasedLines = _glWeightBasedLines
                .lstWeightBasedProducts = _glWeightBasedProducts
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

#Region "Used by other functions"
    ''' <summary>
    ''' Works out the automatic extra charges and then prices and describes all extra charges on the
    ''' consignment. The per-commodity details in typLineChargeDetail are first reduced to a
    ''' cubic-conversion lookup and a list of distinct chargeable commodities.
    ''' </summary>
    Private Sub SetConsignmentExtraCharges(ByRef typConsignment As cls_TMS_Consignment, _
                        ByVal typLineChargeDetail As cls_TMSPricingLineChargeDetail, _
                        ByRef sErrorMessage As String)

        Dim dctCubicConversion As Dictionary(Of Long, Decimal)
        Dim gllChargeableCommodities As List(Of Long)

        Try

            Call SetExtraChargeHelperValues()

            dctCubicConversion = New Dictionary(Of Long, Decimal)
            gllChargeableCommodities = New List(Of Long)

            For Each typLine In typLineChargeDetail._CommodityDetail
                ' Dictionary.Add throws on a repeated key, which would send the method to its
                ' error handler before any charge is calculated.
                dctCubicConversion.Add(typLine.Key, typLine.Value.CubicConversionUnit)
                ' Keeps each positive chargeable commodity ID once; IDs of 0 or below are left
                ' out.
                If Not gllChargeableCommodities.Contains(typLine.Value.ChargeableCommodityID) And typLine.Value.ChargeableCommodityID > 0 Then
                    gllChargeableCommodities.Add(typLine.Value.ChargeableCommodityID)
                End If
            Next
            'Work out if there are any charges to be billed for
            typConsignment.ExtraChargesPricedOK = YesNoType.Yes
            ' Automatic charges are generated first, so the calculation step that follows prices
            ' them together with the existing charge lines.
            Call clsTransportPricingCommon.GenerateAutomaticExtraCharges(typConsignment, _typCalc, _typSRDefaults, _glAssocPrcCodes, _typFuelLevyCode, dctCubicConversion, gllChargeableCommodities, _eOverallMethod, _typConnection)
            Call clsTransportPricingCommon.CalcAndDescribeExtraCharges(typConsignment, _typCalc, _typCommodityVar, _glAssocPrcCodes, _typSRDefaults, dctCubicConversion, gllChargeableCommodities, sErrorMessage, _eOverallMethod, _sCubicUOM, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub
#End Region

    ''' <summary>
    ''' PricedOK is Yes only when AllConsignmentLinesPricedOK returns Yes and the extra charges were
    ''' not flagged No.
    ''' </summary>
    Private Sub SetConsignmentPricingStatus(ByRef typConsignment As cls_TMS_Consignment)

        Try

            typConsignment.PricedOK = AllConsignmentLinesPricedOK(typConsignment)

            If typConsignment.ExtraChargesPricedOK = YesNoType.No Then
                typConsignment.PricedOK = YesNoType.No
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Shows sErrorMessage on the status bar unless it is empty or messages are suppressed.
    ''' </summary>
    Private Sub SetConsignmentPricingAlerts(ByRef typConsignment As cls_TMS_Consignment, _
                                    ByRef sErrorMessage As String)

        Try

            If sErrorMessage <> "" AndAlso Not _typConnection.chlHandler.SuppressMessages Then
                _typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Adds the subtotal-plus-extras line to the calculation text and applies the subtotal-override
    ''' outcome.
    ''' </summary>
    Private Sub SetConsignmentPricingOverrideResult(ByRef typConsignment As cls_TMS_Consignment)

        Try

            ' For example, SubTotal 100 and ExtraCharges 15 produce "Consignment Sub total 100 +
            ' Extra Charges 15 = 115", each figure passed through FormCurrency.
            typConsignment.ConsignmentCalcDescription.AppendLine(String.Format(
                                                                "Consignment Sub total {0} + Extra Charges {1} = {2}", _
                                                                FormCurrency(typConsignment.SubTotal), _
                                                                FormCurrency(typConsignment.ExtraCharges), _
                                                                FormCurrency(typConsignment.SubTotal + typConsignment.ExtraCharges)))

            ' A user-overridden subtotal marks the consignment priced whatever the line results
            ' were, but only when it has at least one line.
            If typConsignment.OverrideSubTotal = YesNoType.Yes And typConsignment.ConsignmentLines.Count > 0 Then
                typConsignment.PricedOK = YesNoType.Yes
                typConsignment.ConsignmentCalcDescription.AppendLine("Subtotal overridden")
            End If

            ' This flag is checked separately, so "Subtotal overridden" can appear twice when both
            ' overrides are set.
            If typConsignment._ChargeOverrideSubtotal = YesNoType.Yes Then
                typConsignment.ConsignmentCalcDescription.AppendLine("Subtotal overridden")
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' A consignment with no lines is zeroed throughout and marked unpriced, both overall and for
    ''' extra charges.
    ''' </summary>
    Private Sub SetConsignmentNoLinesResult(ByRef typConsignment As cls_TMS_Consignment)

        Try

            With typConsignment
                If .ConsignmentLines.Count = 0 Then
                    .ExtraCharges = 0
                    .ExtraChargesPricedOK = YesNoType.No
                    .SubTotal = 0
                    .Tax = 0
                    .Total = 0
                    .ConsignmentCalcDescription.AppendLine("No consignment lines")
                    .PricedOK = YesNoType.No
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Rounds the subtotal, then derives tax from subtotal plus extra charges, then sets the total
    ''' as the sum of all three.
    ''' </summary>
    Private Sub SetConsignmentRoundedTotals(ByRef typConsignment As cls_TMS_Consignment)

        Dim decTaxRate As Decimal

        Try

            With typConsignment
                ' Rounded first so tax is worked out from the rounded subtotal; ExtraCharges is
                ' used as it stands.
                .SubTotal = gcmlFunction.RoundNumber(.SubTotal, 2)
                'Set tax rate
                decTaxRate = 0
                If typConsignment.Customer.TaxExemptFlag = YesNoType.No Then
                    decTaxRate = clsTax.GetDefaultTaxRate(_typConnection)
                End If

                ' For example, SubTotal 100, ExtraCharges 20 and rate 10 give (120 × 10) / 100 =
                ' 12 before RoundNumber. A customer not marked No for TaxExemptFlag keeps rate 0,
                ' so tax is 0.
                .Tax = gcmlFunction.RoundNumber((((.SubTotal + .ExtraCharges) * decTaxRate) / 100), -1)
                .Total = .SubTotal + .ExtraCharges + .Tax
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Clears the calculated figures before a pricing run; a subtotal entered as an override is
    ''' kept.
    ''' </summary>
    Private Sub SetConsignmentInitialise(ByRef typConsignment As cls_TMS_Consignment)

        Try

            With typConsignment
                If .OverrideSubTotal = YesNoType.No Then .SubTotal = 0
                .OrgSubTotal = 0
                ._OnforwardingSubTotal = 0
                .CubicWeight = 0
                .ChargeWeight = 0
                ._ChargeOverrideSubtotal = YesNoType.No
            End With
            'Set the charge required flag for all extra charge to true (unless overriden, then set to false)
            For Each typExtraChargeLine In typConsignment.ExtraChargeLines
                If typExtraChargeLine.Override = YesNoType.No Then
                    ' Non-override charges that were entered by hand are marked required and
                    ' auto-populated ones are marked not required. Override charges are left
                    ' untouched.
                    typExtraChargeLine._ChargeRequired = (typExtraChargeLine.AutoPopulated = YesNoType.No)
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Builds the subtotal from the commodity, weight and pallet totals in _typCalc, so those
    ''' totals must already be calculated.
    ''' </summary>
    Private Sub SetConsignmentAggregateSubTotal(ByRef typConsignment As cls_TMS_Consignment)

        Dim bTotalCalculated As Boolean

        Try

            With typConsignment
                If .OverrideSubTotal = YesNoType.No And ._ChargeOverrideSubtotal = YesNoType.No Then _
                                .SubTotal = _typCalc.TotalCommodityPrice + _typCalc.TotalWeightPrice + _typCalc.TotalPalletCharges
                'Check if the conosignment lines have been calculated on Product Rates
                For Each typConsignmentLine In typConsignment.ConsignmentLines
                    ' One manually priced line is enough to make OrgSubTotal follow SubTotal,
                    ' which may itself be an override, instead of the calculated sum.
                    If typConsignmentLine.ManualPrice = 1 Then
                        bTotalCalculated = True
                        Exit For
                    End If
                Next
                If bTotalCalculated Then
                    .OrgSubTotal = .SubTotal
                Else
                    .OrgSubTotal = _typCalc.TotalCommodityPrice + _typCalc.TotalWeightPrice + _typCalc.TotalPalletCharges
                End If

                ._OnforwardingSubTotal = _typCalc.TotalCommodityPrice_Onforwarding

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Loads the sender/receiver/debtor defaults into _typSRDefaults, which the extra-charge
    ''' routines read.
    ''' </summary>
    Private Sub GetSenderReceiverDefault(ByRef typConsignment As cls_TMS_Consignment)

        Try

            With typConsignment
                _typSRDefaults = clsSenderReceiverDefault.GetSenderReceiverDefault(.SenderID, .ReceiverID, .DebtorID, _typConnection)
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Sets the customer pricing method from debtor rules and records it in the calculation text.
    ''' </summary>
    Private Sub GetDebtorBasedRules(ByRef typConsignment As cls_TMS_Consignment)

        Dim sDescription As String

        Try

            sDescription = String.Empty
            ' The class fields _eOverallMethod and _eBasicChargeMethod are passed here. They are
            ' used later by SetExtraChargeHelperValues and the extra-charge calls.
            Call clsTransportPricingCommon.DetermineDebtorBasedRules(typConsignment, _typConnection, sDescription, _eOverallMethod, _eBasicChargeMethod, Nothing)
            typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Customer pricing method: {0}", sDescription))

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Fills _glAssocPrcCodes with the extra-charge pricing codes for the consignment's chargeable
    ''' products. GetCubicConversionUnit and SetConsignmentExtraCharges search that list afterwards.
    ''' </summary>
    Private Sub GetPotentialExtraCharges(ByRef typConsignment As cls_TMS_Consignment, typMainPricingCode As clsNewPricingCodeVariables)

        Dim gllProducts As List(Of Long)

        Try

            gllProducts = clsTransportPricingCommon.GetAllChargeableProducts(typConsignment, _typCommodityVar, _typConnection)

            _glAssocPrcCodes = typMainPricingCode.LoadAllExtraChargePricingCodes(typConsignment, gllProducts, True)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Returns the cubic conversion unit for one line, found in the associated pricing codes and
    ''' cached on the line. lLineNumber is an index into ConsignmentLines.
    ''' </summary>
    Function GetCubicConversionUnit(ByRef typConsignment As cls_TMS_Consignment, _
                        ByVal lLineNumber As Long, typMainPricingCode As clsNewPricingCodeVariables) As Decimal
        'GET THE CUBIC METRE CONVERSION UNIT
        'Calculates what the conversion unit is for cubic metres amount == 1 cubic metre as to
        'what the customer is charged.
        Dim bConCubicMetreConvFound As Boolean
        Dim typSearch As cls_PricingSearch
        Dim lChargeableCommodity As Long

        Try
            'check if the conversion variables required for the line has already been gotten
            With typConsignment.ConsignmentLines(lLineNumber)
                ' _bSearchForCubicConv being set means a unit was already calculated for this
                ' line; the cached value is returned without searching again.
                If ._bSearchForCubicConv Then
                    Return ._decCubicConversion
                End If
            End With

            bConCubicMetreConvFound = False
            typSearch = New cls_PricingSearch

            'get chargeable commodity of this consignment line
            lChargeableCommodity = clsCommodityFunction.GetChargeableCommodity(typConsignment.ConsignmentLines(lLineNumber).CommodityID, _typConnection, _typCommodityVar)

            ' The four reciprocal flags are copied for every code visited up to the match, so
            ' typMainPricingCode is left with the flags of the last code looked at.
            For Each typPricingCode In _glAssocPrcCodes
                typMainPricingCode.UsingReciprocalChargeZone = typPricingCode.UsingReciprocalChargeZone
                typMainPricingCode.UsingReciprocalDeliveryZones = typPricingCode.UsingReciprocalDeliveryZones
                typMainPricingCode.UsingReciprocalAreas = typPricingCode.UsingReciprocalAreas
                typMainPricingCode.UsingReciprocalDepots = typPricingCode.UsingReciprocalDepots

                ' The consignment-level and line-level cubic conversion codes are handled the same
                ' way. Whichever appears first in _glAssocPrcCodes is the only one searched.
                Select Case typPricingCode.eInternalPricingEnum
                    'get the conversion unit for cubic metre, if the value does not exist then the
                    'function uses the default cubic metre conversion unit (1000) as it's multiplier
                    Case enumInternalPricingCode.Transport_Con_CubicMetreConversion
                        bConCubicMetreConvFound = True
                        'TEST FOR THE VALUE OF THIS ENUM AS A CONSIGNMENT TYPE
                        typSearch = typPricingCode.AssignValuesToPricingCode(typConsignment, lLineNumber)
                        typPricingCode.SetPricingTableID(enumPricingTableType.Product, lChargeableCommodity)
                        typPricingCode.AssignToPricingSearch(typSearch, enumPricingTableType.None)
                        ' The earlier True is replaced by the search result, so a matching code
                        ' whose search fails still counts as not found.
                        bConCubicMetreConvFound = (typPricingCode.SearchPricingValues(typSearch, True, True, False) = TrueFalseErrorType.True)
                        Exit For

                    Case enumInternalPricingCode.Transport_Line_CubicMetreConversion
                        bConCubicMetreConvFound = True
                        'TEST FOR THE VALUE OF THIS ENUM AS A LINE TYPE
                        typSearch = typPricingCode.AssignValuesToPricingCode(typConsignment, lLineNumber)
                        typPricingCode.SetPricingTableID(enumPricingTableType.Product, lChargeableCommodity)
                        typPricingCode.AssignToPricingSearch(typSearch, enumPricingTableType.None)
                        bConCubicMetreConvFound = (typPricingCode.SearchPricingValues(typSearch, True, True, False) = TrueFalseErrorType.True)

                        Exit For

                End Select
            Next

            ' The unit is taken from typSearch.FixedValue. If no code matched, typSearch is the
            ' newly created search object with its own default.
            If Not bConCubicMetreConvFound Then clsCommonFunctions.DebugWriteline("Cubic conversion not found!")

            'GET THE UNIT
            GetCubicConversionUnit = typSearch.FixedValue

            ' For example, FixedValue 250 becomes 250000 when weights are calculated in tonnes.
            If _bUseTonnesForWeightCalculation Then
                'When weights are calculated in tonnes, multiply by 1000 (kg)
                'because each cubic metre will weigh 1000 kg on the NWC
                GetCubicConversionUnit = GetCubicConversionUnit * 1000
            End If

            ' Caches the result on the line; later calls for the same line return it at once.
            With typConsignment.ConsignmentLines(lLineNumber)
                ._bSearchForCubicConv = True
                ._decCubicConversion = GetCubicConversionUnit
            End With

        Catch ex As Exception
            ' If an exception occurs before the unit is assigned, the function returns 0 and
            ' leaves the line uncached, so the next call searches again.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)

        End Try

    End Function
#End Region

#End Region

End Class
End Namespace
