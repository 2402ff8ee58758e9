' Prices a general-freight consignment against one or more main pricing codes and writes the
' charges, descriptions and status back onto the consignment and its lines. The constructor reads
' pricing defaults once and loads the main codes, an optional second code and the fuel levy code
' into fields that every later call reuses. Calculate splits lines into manually priced and
' auto-priced sets. It then runs the skip check and the product, pallet and weight steps once per
' main code, and merges the per-code results when there is more than one code. Extras, rounding,
' minimums, fuel levy, status and revenue lines follow, with the shared _typCalc object carrying
' running totals between steps.
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector
Imports DBStructure
Imports System.Reflection
Imports ManageParameters
Imports System.ComponentModel
Imports Pricing.Mod_Common

Namespace Pricing
    Partial Public Class clsTransportPricing_GeneralFreight : Implements IConsignmentPricingInterface

#Region "Declarations"

        ''' <summary>
        ''' Only declared in the code shown; the overall and basic-charge methods are not read in
        ''' the constructor or in Calculate.
        ''' </summary>
        Private _eOverallMethod As enumConOverallPricingMethod
        Private _eBasicChargeMethod As enumWeightBasicChargeMethod

        ''' <summary>
        ''' Main codes to price against, in load order; Calculate runs its pricing steps once per
        ''' entry in this order, and results are keyed by each code's ID.
        ''' </summary>
        Private _lstMainPricingCodes As New List(Of clsNewPricingCodeVariables)
        ''' <summary>
        ''' Filled in by the constructor, falling back to the internal fuel levy code when no levy
        ''' code ID is configured; passed to CalculateFuelLevy after minimums.
        ''' </summary>
        Private _typFuelLevyCode As clsNewPricingCodeVariables
        ''' <summary>
        ''' Stays Nothing unless SECOND_CN_COMM_PRICING holds a positive ID.
        ''' </summary>
        Private _typSecondPrcCode As clsNewPricingCodeVariables
        Private _glAssocPrcCodes As New List(Of clsNewPricingCodeVariables)
        Private _typCommodityVar As clsCommodityVariables
        Private _typCommodityChargeMethod As clsCommodityChargeMethodVariables
        Private _typSRDefaults As cls_SenderReceiverDefault
        Private _typPricingDefaultVar As clsDefaultValueVar

        ''' <summary>
        ''' Unit label for cubic weight; the constructor switches it to "Tonne" together with the
        ''' tonnes flag so the two stay in step.
        ''' </summary>
        Private _sCubicUOM As String = "Kg"
        Private _bUseTonnesForWeightCalculation As Boolean = False

        ''' <summary>
        ''' Initial value handed to GetPalletExcessWeightThreshold in the constructor, which assigns
        ''' its result back here.
        ''' </summary>
        Private _dPalletExcessWeightThreshold As Double = 1000
        ''' <summary>
        ''' Reset to False at the start of each consignment Calculate prices.
        ''' </summary>
        Private _bAnyWeightBasedItems As Boolean = False
        Private _glWeightBasedProducts As New List(Of Long)
        Private _glWeightBasedLines As New List(Of Long)

        Private _bAutoPricingChargeItem As Boolean = False
        Private _bAllowZeroQtyLinesToPass As Boolean = False
        ''' <summary>
        ''' Shared calculation state: settings are copied in per consignment, and its totals are
        ''' read after each code's pallet and weight steps, then overwritten with the summed totals
        ''' when several codes are in use.
        ''' </summary>
        Private _typCalc As cls_TMSPricingCalculationVariables
        Private _bAllowRackRateForCustomer As Boolean = True
        Private _typConnection As clsConnectionVars
        Private _bSumByTotalCubicOrDead As Boolean = False
        Private _bExceedDimensionsCausesException As Boolean = False

        Private _lShowDeclaredValues As Long = -1

#End Region

        ''' <summary>
        ''' Formats a value as currency with fixed arguments 2 and 4 passed to the common formatter.
        ''' </summary>
        Private Function FormCurrency(ByVal decValue As Decimal) As String

            Return gcmlFunction.FormatCurrency(decValue, 2, 4)

        End Function

        ''' <summary>
        ''' Formats a quantity with fixed arguments 0, 2 and 4 passed to the common formatter.
        ''' </summary>
        Private Function FormQty(ByVal decValue As Decimal) As String

            Return gcmlFunction.FormatQuantity(decValue, 0, 2, 4)

        End Function

        ''' <summary>
        ''' Any exception is reported through the handler and not rethrown, so the object keeps
        ''' whatever fields were set before the failure.
        ''' </summary>
        Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As clsConnectionVars)

            Dim lLFChargeID As Long
            Dim dsDataset As DataSet
            Dim lError As TrueFalseErrorType

            Try

                _typConnection = typConnection

                _typPricingDefaultVar = New clsDefaultValueVar(typConnection, "PRICING")
                _typCalc = New cls_TMSPricingCalculationVariables()

                ' Val turns a blank or non-numeric setting into 0, which selects the internal fuel
                ' levy code further down.
                lLFChargeID = Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_FUEL_LEVY_PRICING"))


                ' With multiple main codes enabled, the code list comes from the
                ' MAIN_PRICING_CODES parameter rows and the lPricingCodeID argument is overwritten
                ' for each row, so the passed ID is not used.
                If _typPricingDefaultVar.GetValue_DefaultValue("USE_MULTIPLE_MAIN_CODES") = clsYesNoVar.Yes(typConnection) Then

                    dsDataset = clsParamVar.GetDataset(_typConnection, "MAIN_PRICING_CODES", True,)

                    lError = _typConnection.dbcConnector.DatasetIsEmpty(dsDataset)

                    ' Only the Error result is reported; an empty but readable dataset skips the
                    ' loop and leaves no main codes, so Calculate then runs no per-code pricing.
                    If lError = TrueFalseErrorType.Error Then

                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    Else

                        For Each dsRow As DataRow In dsDataset.Tables(0).Rows
                            lPricingCodeID = dsRow("NumField1")
                            _lstMainPricingCodes.Add(clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters))
                        Next

                    End If

                Else

                    _lstMainPricingCodes.Add(clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters))

                End If

                ' Reset explicitly so the second code is Nothing unless a positive ID is
                ' configured.
                _typSecondPrcCode = Nothing

                Dim ISecondPrcID As Long = Val(_typPricingDefaultVar.GetValue_DefaultValue("SECOND_CN_COMM_PRICING"))

                If ISecondPrcID > 0 Then
                    _typSecondPrcCode = clsPricingCode.GetPricingCodeVars(ISecondPrcID, _typConnection.chlHandler, _typConnection.prmParameters)
                End If

                ' Each flag is True only when the numeric value of its setting equals the Yes
                ' value.
                _bAutoPricingChargeItem = Val(_typPricingDefaultVar.GetValue_DefaultValue("AUTO_CREATE_PRICING_ITEM")) = clsYesNoVar.Yes(typConnection)

                _bAllowZeroQtyLinesToPass = Val(_typPricingDefaultVar.GetValue_DefaultValue("ALLOW_ZERO_QTY_CON_LINES")) = clsYesNoVar.Yes(typConnection)
                _typCalc.bApplyMinToWhole = Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_APPLY_MIN_TO_DOC")) = clsYesNoVar.Yes(typConnection)
                _typCalc.bApplyQtyToMinimum = Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_LINE_APPLY_QTY_TO_MINIMUM")) = clsYesNoVar.Yes(typConnection)
                _bSumByTotalCubicOrDead = Val(_typPricingDefaultVar.GetValue_DefaultValue("SUM_BY_TOTAL_CUBIC_OR_DEAD")) = clsYesNoVar.Yes(typConnection)
                _bExceedDimensionsCausesException = Val(_typPricingDefaultVar.GetValue_DefaultValue("TMS_EXCEEDS_DIMENSIONS_CAUSES_EXCEPTION")) = clsYesNoVar.Yes(typConnection)


                ' An ID below 1, including a missing setting that Val reads as 0, builds the
                ' internal fuel levy code instead of loading one by ID.
                If lLFChargeID < 1 Then
                    _typFuelLevyCode = New clsNewPricingCodeVariables(enumInternalPricingCode.Transport_Con_FuelLevy, _typConnection.chlHandler, _typConnection.prmParameters)
                Else
                    _typFuelLevyCode = clsPricingCode.GetPricingCodeVars(lLFChargeID, _typConnection.chlHandler, _typConnection.prmParameters)
                End If


                _typCommodityChargeMethod = New clsCommodityChargeMethodVariables(_typConnection)
                _typCommodityVar = New clsCommodityVariables(_typConnection)

                _dPalletExcessWeightThreshold = clsTransportPricingCommon.GetPalletExcessWeightThreshold(_dPalletExcessWeightThreshold, _typConnection)

                ' Tonne mode changes both the weight flag and the cubic unit label.
                If _typPricingDefaultVar.GetValue_DefaultValue("USE_TONNES_FOR_WEIGHT_CALC") = clsYesNoVar.Yes(_typConnection) Then
                    _bUseTonnesForWeightCalculation = True
                    _sCubicUOM = "Tonne"
                End If

            Catch ex As Exception

                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


            End Try

        End Sub

        ''' <summary>
        ''' Returns the field's list itself, so callers see and can change the codes this instance
        ''' prices with.
        ''' </summary>
        Public ReadOnly Property PricingCodes As List(Of clsNewPricingCodeVariables)
            Get
                Return _lstMainPricingCodes
            End Get
        End Property

        ''' <summary>
        ''' Returns False after reporting any exception. A single exception stops every remaining
        ''' consolidated consignment and reverts commodities on the consignment passed in. Otherwise
        ''' it returns True, even when lines end up not priced OK.
        ''' </summary>
        Public Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate

            Dim bCalculateOK As Boolean = False
            Dim lErrorNoCode As Long
            Dim sProjectedResult As String = String.Empty

            Dim typLineChargeDetail As cls_TMSPricingLineChargeDetail

            Dim glConsignmentLinesCloned As List(Of cls_TMS_ConsignmentLine)
            Dim typSummaryProduct As cls_TMS_ConsignmentLine
            Dim glPricingResults As Dictionary(Of Long, List(Of cls_TMS_ConsignmentLine))
            Dim glConsignmentCloned As List(Of cls_TMS_Consignment) = Nothing
            Dim typConsignmentCloned As cls_TMS_Consignment
            Dim typOldConsignment As cls_TMS_Consignment
            Dim dblCurrentRunningTotal As Decimal
            Dim bSkipEntry As Boolean
            Dim typExceptionType As cls_TMS_CNImportExceptions

            Try


                sProjectedResult = String.Empty

                ' One line-charge detail object is shared by every consolidated consignment and
                ' every pricing code in this run.
                typLineChargeDetail = New cls_TMSPricingLineChargeDetail(_typConnection)
                Dim glConsignmentLines As List(Of cls_TMS_ConsignmentLine)
                glPricingResults = New Dictionary(Of Long, List(Of cls_TMS_ConsignmentLine))

                typOldConsignment = typConsignment


                If typConsignment.Customer.AllowConsolidatedPricing = YesNoType.Yes Then

                    ' For customers allowing consolidated pricing, the consignment may be replaced
                    ' by one or more consolidated consignments, which are priced here and
                    ' apportioned back at the end.
                    glConsignmentCloned = GetConsolidatedConsignment(typOldConsignment)

                End If

                ' When consolidation returns Nothing or an empty list, the passed consignment
                ' itself is priced as the only entry.
                If glConsignmentCloned Is Nothing OrElse glConsignmentCloned.Count = 0 Then

                    glConsignmentCloned = New List(Of cls_TMS_Consignment)
                    glConsignmentCloned.Add(typConsignment)

                End If

                For Each typConsignmentCloned In glConsignmentCloned

                    ' Results are kept per consignment, so keys from the previous consignment must
                    ' not be reused in its merge or revenue lines.
                    glPricingResults.Clear()

                    ' Subtotal before pricing; compared with the new subtotal at the end to decide
                    ' whether revenue lines need rebuilding.
                    dblCurrentRunningTotal = typConsignmentCloned.SubTotal
                    typConsignmentCloned._SubTotalBeforeCalc = dblCurrentRunningTotal


                    _typCalc.PricingDefaultVar = _typPricingDefaultVar
                    _typCalc.AutoPricingChargeItem = _bAutoPricingChargeItem

                    DecideToUseDeclaredOrActual(typConsignmentCloned)

                    clsTransportPricingCommon.InitialisePricingDescriptions(typConsignmentCloned, _typConnection)


                    ' Cleared before the dimension check so a re-price does not keep a flag set by
                    ' an earlier run.
                    typConsignmentCloned.DimensionsExceededFlag = YesNoType.No

                    Dim lMaxDimensionExceptionTypeID As Long

                    lMaxDimensionExceptionTypeID = clsParamVar.GetNumericValue(_typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "EXCEED_MAX_DIMENSIONS_EXCEPTION", ReturnTypes.ID)

                    ' Only the first matching max-dimension exception is removed, and the loop
                    ' exits at once rather than keep enumerating the collection it has just
                    ' changed.
                    For Each typExceptionType In typConsignment.ConsignmentExceptions

                        If typExceptionType.ConsignmentImportExceptionTypeID = lMaxDimensionExceptionTypeID Then
                            typConsignment.ConsignmentExceptions.Remove(typExceptionType)
                            Exit For
                        End If

                    Next

                    CheckMaxDimensionsAndWeight(typConsignmentCloned)

                    _bAnyWeightBasedItems = False

                    GetDebtorBasedRules(typConsignmentCloned)

                    ' ToList copies the array into a new list of the same line objects, so summary
                    ' totals written to these lines later show up when the full list is restored.
                    glConsignmentLines = typConsignmentCloned.ConsignmentLines.ToList

                    Dim glInitialLines As List(Of cls_TMS_ConsignmentLine) = glConsignmentLines

                    ' Lines whose UseManualPrice is neither 0 nor 1 fall into neither list: they
                    ' are not priced here but come back when the full list is restored.
                    Dim glManualPricingLines As List(Of cls_TMS_ConsignmentLine) = glInitialLines.Where(Function(x) x.UseManualPrice = 1).ToList
                    Dim glPricingLines As List(Of cls_TMS_ConsignmentLine) = glInitialLines.Where(Function(x) x.UseManualPrice = 0).ToList
                    ' Only auto-priced lines are visible to the pricing steps; the full list,
                    ' manual lines included, is put back before extra charges.
                    typConsignmentCloned.ConsignmentLines = glPricingLines.ToArray

                    SetConsignmentInitialise(typConsignmentCloned)

                    GetSenderReceiverDefault(typConsignmentCloned)

                    Dim decWeightPriceOfCodes As Decimal = 0
                    Dim decPalletChargesOfCodes As Decimal = 0
                    For Each typPrcCode In _lstMainPricingCodes


                        ' With several codes, each code prices fresh clones with cleared
                        ' descriptions and zero totals, so one code's results never add onto
                        ' another's. The original lines then become the merged summary lines. With
                        ' a single code, the real lines are priced directly.
                        If _lstMainPricingCodes.Count > 1 Then

                            glConsignmentLinesCloned = New List(Of cls_TMS_ConsignmentLine)

                            For Each typConsLine In glPricingLines

                                glConsignmentLinesCloned.Add(CType(typConsLine.Clone, cls_TMS_ConsignmentLine))
                                glConsignmentLinesCloned(glConsignmentLinesCloned.Count - 1).CalcDescription.Clear()
                                glConsignmentLinesCloned(glConsignmentLinesCloned.Count - 1).CommodityDetailDesc.Clear()
                                glConsignmentLinesCloned(glConsignmentLinesCloned.Count - 1).LineTotal = 0
                            Next

                            typConsignmentCloned.ConsignmentLines = glConsignmentLinesCloned.ToArray

                        End If

                        ' Each code takes its values from the consignment before its extra charges
                        ' are gathered.
                        typPrcCode.AssignValuesToPricingCode(typConsignmentCloned)

                        GetPotentialExtraCharges(typConsignmentCloned, typPrcCode)

                        If typConsignmentCloned.ConsignmentLines.Count > 0 Then
                            Dim bSkipCalculation As Boolean = False

                            ' bSkipCalculation starts False for each code, so a skip for one code
                            ' does not carry over to the next.
                            CheckSkipCalculation(bSkipCalculation, typConsignmentCloned, typLineChargeDetail, typPrcCode)


                            If Not bSkipCalculation Then

                                CalculateProductCharges(typLineChargeDetail, typConsignmentCloned, sProjectedResult, typPrcCode)

                                CalculatePalletCharges(typLineChargeDetail, typConsignmentCloned, sProjectedResult, typPrcCode)
                                ' Pallet and weight totals are taken from the shared _typCalc
                                ' right after each code's steps, before the next code overwrites
                                ' them.
                                decPalletChargesOfCodes += _typCalc.TotalPalletCharges

                                CalculateWeightCharges(typConsignmentCloned, sProjectedResult, typLineChargeDetail, typPrcCode)
                                decWeightPriceOfCodes += _typCalc.TotalWeightPrice

                            End If

                            ' Keyed by code ID; two main codes with the same ID would make Add
                            ' throw, and the outer handler would then return False.
                            glPricingResults.Add(typPrcCode.prmPricingCode.ID, typConsignmentCloned.ConsignmentLines.ToList)

                        Else

                            ' With no auto-priced lines the consignment counts as priced; the
                            ' no-lines result is only set when there are no manual lines either.
                            typConsignmentCloned.PricedOK = YesNoType.Yes
                            If glManualPricingLines.Count = 0 Then
                                SetConsignmentNoLinesResult(typConsignmentCloned)
                            End If

                        End If

                    Next

                    ' Taken from _typCalc after the last code ran, so with several codes it
                    ' reflects that code's weight.
                    typConsignmentCloned._PricedWeight = _typCalc.TotalWeight
                    typConsignmentCloned.ChargeWeight = _typCalc.TotalWeight

                    _typCalc.TotalDangerousGoodsWeight = _typCalc.TotalDangerousGoodsWeight


                    ' Merges results by line position. Example with two codes giving a line
                    ' quantity 10 and 10 and totals 50 and 30: LineTotal is 80, ChargeQuantity is
                    ' 20 / 2 = 10, ChargeRate is 8.
                    If _lstMainPricingCodes.Count > 1 Then
                        _typCalc.TotalWeightPrice = decWeightPriceOfCodes
                        _typCalc.TotalPalletCharges = decPalletChargesOfCodes
                        Dim decChargeQuantity As Decimal

                        For iCount As Integer = 0 To glPricingLines.Count - 1
                            Dim decQty As Decimal = 0
                            Dim dblLineTotal As Decimal = 0
                            Dim bFirstRun As Boolean = True
                            Dim typSummaryLine As cls_TMS_ConsignmentLine = glPricingLines.Item(iCount)
                            typSummaryLine.PricedOK = YesNoType.Yes

                            For Each lKey As Long In glPricingResults.Keys
                                ' Results are matched by position, so each code's list must have
                                ' the same count and order as glPricingLines. The cloning loop
                                ' above gives each code exactly that.
                                Dim lineResult As cls_TMS_ConsignmentLine = glPricingResults(lKey).Item(iCount)
                                decQty += lineResult.ChargeQuantity
                                dblLineTotal += lineResult.LineTotal

                                If bFirstRun Then

                                    ' Descriptions on the summary line are cleared once, on the
                                    ' first code, before the per-code texts are joined.
                                    typSummaryLine.CalcDescription.Clear()
                                    typSummaryLine.CommodityDetailDesc.Clear()

                                End If

                                ' A newline separates each code's text from what is already there,
                                ' so no leading blank line appears before the first.
                                If typSummaryLine.CalcDescription.Length > 0 Then

                                    typSummaryLine.CalcDescription.AppendLine()
                                    typSummaryLine.CommodityDetailDesc.AppendLine()

                                End If

                                typSummaryLine.CalcDescription.Append(lineResult.CalcDescription)
                                ' The pricing code's name heads its commodity detail only when
                                ' that detail has more than one character.
                                If lineResult.CommodityDetailDesc.Length > 1 Then typSummaryLine.CommodityDetailDesc.AppendLine(clsParamVar.GetValue(_typConnection, "PRICING_CODE", ReturnTypes.ID, lKey) & ":")
                                typSummaryLine.CommodityDetailDesc.Append(lineResult.CommodityDetailDesc)

                                ' A failure under any single code marks both the summary line and
                                ' the whole consignment as not priced OK.
                                If lineResult.PricedOK = YesNoType.No Then

                                    typConsignmentCloned.PricedOK = YesNoType.No
                                    typSummaryLine.PricedOK = YesNoType.No

                                End If

                                bFirstRun = False

                            Next

                            typSummaryLine.LineTotal = dblLineTotal
                            typSummaryLine.ChargeQuantity = decQty / glPricingResults.Keys.Count

                            ' A zero average quantity gives a rate of 0 instead of dividing by
                            ' zero.
                            If typSummaryLine.ChargeQuantity <> 0 Then
                                typSummaryLine.ChargeRate = typSummaryLine.LineTotal / typSummaryLine.ChargeQuantity
                            Else
                                typSummaryLine.ChargeRate = 0
                            End If

                        Next

                    End If

                    ' Aggregates the priced lines before manual prices are added.
                    SetConsignmentAggregateSubTotal(typConsignmentCloned)

                    For Each typManualLine In glManualPricingLines

                        typManualLine.CalcDescription.Clear()
                        typManualLine.CalcDescription.AppendLine("Manual Price ($" & typManualLine.ManualPrice & ") applied")

                        typManualLine.CommodityDetailDesc.Clear()
                        typManualLine.CommodityDetailDesc.AppendLine("Manual Price ($" & typManualLine.ManualPrice & ") applied")
                        typManualLine.PricedOK = YesNoType.Yes
                        typManualLine.LineTotal = typManualLine.ManualPrice

                        ' Manual prices are added to the subtotal only when neither the subtotal
                        ' nor the charge subtotal is overridden.
                        If typConsignmentCloned.OverrideSubTotal = YesNoType.No And typConsignmentCloned._ChargeOverrideSubtotal = YesNoType.No Then
                            typConsignmentCloned.SubTotal += typManualLine.ManualPrice
                        End If


                    Next


                    ' Restores every original line, manual ones included, so extra charges,
                    ' minimums and fuel levy see the whole consignment.
                    typConsignmentCloned.ConsignmentLines = glConsignmentLines.ToArray

                    SetConsignmentExtraCharges(typConsignmentCloned, typLineChargeDetail, sProjectedResult)

                    SetConsignmentRoundedTotals(typConsignmentCloned)
                    ' Minimums are applied after rounding and before fuel levy; they run again
                    ' after the levy when the fuel levy is configured to apply to the minimum.
                    SetConsignmenMinimumCharges(typConsignmentCloned, sProjectedResult)

                    clsTransportPricingCommon.CalculateFuelLevy(_typConnection, typConsignmentCloned, _typFuelLevyCode, _typCalc)

                    If clsExtraCharge.Is_FuelLevy_ApplyToMin(_typConnection) Then SetConsignmenMinimumCharges(typConsignmentCloned, sProjectedResult)

                    ' The second aggregate pass is skipped when manual lines exist, so the
                    ' subtotal built with the added manual prices is not recomputed here.
                    If glManualPricingLines.Count = 0 Then

                        SetConsignmentAggregateSubTotal(typConsignmentCloned)

                    End If

                    For Each typPricingCode In _lstMainPricingCodes

                        ' Each main code adds its geography summary; the flag tells the helper
                        ' whether several codes are in use.
                        clsTransportPricingCommon.InsertSummaryGeographyDescription(typConsignmentCloned, typPricingCode, _typConnection, (_lstMainPricingCodes.Count > 1))

                    Next

                    SetConsignmentPricingStatus(typConsignmentCloned)
                    clsTransportPricingCommon.SetConsignmentFinancialStatus(typConsignmentCloned, _typConnection)

                    SetConsignmentPricingAlerts(typConsignmentCloned, sProjectedResult)
                    SetConsignmentPricingOverrideResult(typConsignmentCloned)

                    ' Commodities are reverted on each priced consignment before any consolidated
                    ' apportioning.
                    RevertCommodity(typConsignmentCloned)

                    If typConsignmentCloned.Customer.AllowConsolidatedPricing = YesNoType.Yes AndAlso typConsignmentCloned.ConsolidatedPricingFlag = YesNoType.Yes Then

                        ApportionConsolidatedConsignmentPricing(typConsignmentCloned, typOldConsignment)

                    End If

                    Dim decRevenueTotal As Decimal = typConsignmentCloned.RevenueLines.Sum(Function(r) r.Amount)

                    ' Revenue lines are rebuilt only when revenue lines are in use, the
                    ' consignment priced OK, and the subtotal changed, revenue was already
                    ' incomplete, or revenue sums to zero against a non-zero subtotal. Bulk
                    ' reprices only set the incomplete flag.
                    If typConsignmentCloned._UseRevenueLines And (dblCurrentRunningTotal <> typConsignmentCloned.SubTotal OrElse
                                                                  typConsignmentCloned.RevenueIncompleteFlag = YesNoType.Yes OrElse
                                                                  (decRevenueTotal = 0 And typConsignmentCloned.SubTotal <> 0)) And
                                                                    typConsignmentCloned.PricedOK Then

                        If typConsignmentCloned._BulkRepriceConsignment Then

                            typConsignmentCloned.RevenueIncompleteFlag = YesNoType.Yes

                        Else
                            typConsignmentCloned.RevenueLines = GetConsignmentRevenueList(typConsignmentCloned, glPricingResults)

                        End If

                    End If

                Next


                bCalculateOK = True

            Catch ex As Exception

                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                RevertCommodity(typConsignment)

                bCalculateOK = False

            End Try

            Return bCalculateOK

        End Function

        ''' <summary>
        ''' Sets bSkipEntry to True when any line meets a skip rule and never sets it back to False,
        ''' so the caller must pass False. The rules depend only on consignment fields, so a match
        ''' applies to every line, and each matching line gets the message and is marked priced OK.
        ''' Only the pickup, delivery and same-depot rules replace the line's commodity detail
        ''' entry, at the same index as the line. Errors are reported and bSkipEntry keeps any value
        ''' already set.
        ''' </summary>
        Private Sub CheckSkipCalculation(ByRef bSkipEntry As Boolean, ByVal typConsignment As cls_TMS_Consignment, ByVal typLineChargeDetail As cls_TMSPricingLineChargeDetail, ByVal typCurrentCode As clsNewPricingCodeVariables)

            Try

                For lLoop As Integer = 0 To typConsignment.ConsignmentLines.Length - 1

                    Dim typConsignmentLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(lLoop)

                    ' Pickup fee is skipped for automatic pickups.
                    If typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.Transport_Con_PickupFee And typConsignment.AutoPickup = YesNoType.Yes Then

                        'Pickups do not have an associated agent, therefore agent based pricing does not apply
                        typConsignmentLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_2"))
                        typConsignmentLine.PricedOK = YesNoType.Yes
                        typLineChargeDetail._CommodityDetail(lLoop) = New cls_ConsignmentLineCommodityChargeDetail
                        bSkipEntry = True

                    End If

                    ' Delivery fee is skipped for automatic deliveries.
                    If typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.Transport_Con_DeliveryFee And typConsignment.AutoDelivery = YesNoType.Yes Then

                        'Deliveries do not have an associated agent, therefore agent based pricing does not apply
                        typConsignmentLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_1"))
                        typConsignmentLine.PricedOK = YesNoType.Yes
                        typLineChargeDetail._CommodityDetail(lLoop) = New cls_ConsignmentLineCommodityChargeDetail
                        bSkipEntry = True

                    End If

                    'No Line-Haul Charge when pickup and delivery depot are the same
                    If typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.Transport_Con_LineHaul And typConsignment.PickupDepotID = typConsignment.DeliveryDepotID Then

                        typConsignmentLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_4"))
                        typConsignmentLine.PricedOK = YesNoType.Yes
                        typLineChargeDetail._CommodityDetail(lLoop) = New cls_ConsignmentLineCommodityChargeDetail
                        bSkipEntry = True

                    End If

                    ' Zero-cost consignments skip every code, whatever its type.
                    If typConsignment.ZeroCostConsignment = YesNoType.Yes Then

                        'No Line-Haul Charge as Zero Cost consignment
                        typConsignmentLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_6"))
                        typConsignmentLine.PricedOK = YesNoType.Yes
                        bSkipEntry = True

                    End If

                    'Line Haul and delivery charges do not apply in the following operational status:
                    If clsParamVar.GetEnum(_typConnection, "CONSIGN_OPER_STATUS", typConsignment.PhysicalStatusID, ReturnTypes.ID) = enumConsignmentOperationalStatus.In_Saleroom Then

                        If typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.Transport_Con_LineHaul Or
                            typCurrentCode.eInternalPricingEnum = enumInternalPricingCode.Transport_Con_DeliveryFee Then

                            typConsignmentLine.CalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_7"))
                            typConsignmentLine.PricedOK = YesNoType.Yes
                            bSkipEntry = True

                        End If

                    End If

                Next

            Catch ex As Exception

                _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            End Try

        End Sub

    End Class
End Namespace
