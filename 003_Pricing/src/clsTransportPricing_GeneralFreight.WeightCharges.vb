' Prices the consignment lines that have no chargeable commodity and are not charged as pallets,
' using weight or cubic-converted weight, for the main pricing code and for any associated codes
' set to calculate like it. A first pass picks each line's ChargedWeight according to
' _eOverallMethod, adds to the weight and volume totals and the consignment's CubicWeight, and
' loads the main code's values from the line. A second pass searches each code's pricing, then for
' each such line builds a price by item weight break, cubic volume or weight, sharing fixed and
' minimum amounts by ratio, and writes descriptions. Main-code prices go to line totals and
' _typCalc.TotalWeightPrice, while associated codes become consignment extra charge lines. The
' second pass depends on the totals and per-line ChargedWeight values that the first pass leaves
' behind.
Imports DBConnector
Imports CentralHandlerLibrary
Imports DBStructure
Imports Mod_Common

Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>Applies a weight based calculation</summary>
    ''' <param name="typConsignment">The consignment to apply to</param>
    ''' <param name="sErrorMessage">Return an error message if any problems are encountered</param>
    ''' <param name="typLineChargeDetail">Return the pricing line charge detail object used to support line charge allocations</param>
    ''' <param name="typMainPricingCode">The _pricingCode object that represents the top pricing code</param>
    Private Sub CalculateWeightCharges(ByRef typConsignment As cls_TMS_Consignment,
                                       ByRef sErrorMessage As String,
                                       ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail,
                                       typMainPricingCode As clsNewPricingCodeVariables)
        ' Any exception below goes to the connection's error handler and is swallowed, so the
        ' caller gets no exception. A failure part-way can leave line totals, CubicWeight and
        ' TotalWeightPrice partly updated. This method never assigns sErrorMessage itself; it only
        ' passes it on to the failure routine.
        Try 'Data reset so it is not duplicated
            ' TotalWeightPrice is only ever added to further down, once for each line priced by
            ' the main code, so it must start at zero for this run. The early exit just below
            ' returns with it still at zero.
            _typCalc.TotalWeightPrice = 0

            'Check if any commodities have a chargeable commodity assigned to them
            Dim iAssigned As Integer = typLineChargeDetail._CommodityDetail.AsEnumerable.Where(Function(x As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail)) (x.Value.ChargeableCommodityID > 0 Or x.Value.ChargedAsPallet = True)).ToList.Count
            ' When every line is priced by commodity or pallet, weight pricing has nothing to do.
            ' The method returns before touching CubicWeight, descriptions or the consignment's
            ' PricedOK.
            If iAssigned = typConsignment.ConsignmentLines.Count Then
                Exit Sub
            End If
            ' iLeft, the number of lines left for weight pricing, is only used later to decide
            ' whether the 'Portion by ratio' text is written. With a single line, the portion is
            ' the whole amount.
            Dim iLeft As Integer = typConsignment.ConsignmentLines.Count - iAssigned

            ' dtWeightTotal sums the first-pass charged weights and is divided by 1000 after the
            ' pass when tonnes are used. Each line's ChargedWeight stays unconverted, so later
            ' ratios divide ChargedWeight by 1000 before comparing it with this total.
            Dim dtWeightTotal As Decimal = 0 'This variable is used to keep track total weight used for consignment by consignment and consignment by product methods
            ' dtVolumeTotal sums raw line cubic from the first pass. It is both the search
            ' quantity and the ratio denominator for cubic-based pricing.
            Dim dtVolumeTotal As Decimal = 0 'This variable is used to keep track of the total cubic volume for the consignment.
            ' Set only in the ByConsignmentWeight branch. It then makes every priced line use
            ' cubic weight, and it adds a consignment-level conversion description in the second
            ' pass.
            Dim bUseVolume As Boolean = False
            ' Only the ByConsignmentWeight branch and the line-level default branch set this, and
            ' only for a line they actually price; the other two branches leave it False. It is
            ' handed to SearchPricingValues for every pricing code.
            Dim bExecuted As Boolean = False 'This will be set to false and will help identify if atleast one calculation has had pricing applied and there is no need to apply no pricing to the line.  The goal should be that this calculation find pricing for an item.  If it does not, then check if there is another full pricing option.
            ' The list copy fixes the line order for both passes. Each line's IndexOf position is
            ' the key used to look up its entry in _CommodityDetail, so the commodity detail needs
            ' an entry for each line position that is looked up.
            Dim typConsignmentLines As List(Of cls_TMS_ConsignmentLine) = typConsignment.ConsignmentLines.AsEnumerable.ToList 'This helps in keeping a list of consignment lines that is persisted for the first and second part of the calclation
            'This code is adapted from the cubic calculation but is changed so that the addition of resizing does not take place.  This section only caters for weight instead of volume, but in essence it is the same.  One other difference is that it does not worry about frieght minimums and that means that it can safely return directly value directly on each weight calculation row.
            'NOTE *********** At the moment there is no handling for the 'Half as Single, Equal to Double' Cubic Columns feature. ******************
            'The code will quite easily convert to all this and also deal with each WeightBreak set of lines individually.

            Dim glAssocPrcCodes As New List(Of clsNewPricingCodeVariables)
            ' Keyed by pricing code ID, this remembers the extra charge line made for each
            ' associated code. Later lines in a by-line calculation can then add their quantity to
            ' it instead of starting over.
            Dim glAssocExtraCharges As New Dictionary(Of Long, cls_TMS_ConsignmentExtraCharges)
            ' Scratch value reused throughout for the weight shown in descriptions, expressed in
            ' tonnes when that option is on. It never feeds into a price.
            Dim decWeightConversion As Decimal = 0

            ' The main code goes first in the list. The second pass therefore clears and rebuilds
            ' each line's descriptions and records its price before any associated code is
            ' searched.
            glAssocPrcCodes.Add(typMainPricingCode) 'Ensure that the current _pricingcode is added into the collection list of pricing codes to be checked for pricing

            ' Holds the search success explanation that is appended to each main-priced line's
            ' description.
            Dim strAssociated As String

            'Loop through other potential associated pricing codes that are using a pricing calculation also based on weight and are not the main pricing code (and might not even have a pricing rate for this line but would like to(and can) include in the same resulting consignment line when assigning pricing at a later stage)
            For Each prcAssocPrc As clsNewPricingCodeVariables In _glAssocPrcCodes
                ' Only associated codes marked to calculate like the main charge are priced in
                ' this method. Any other associated code is left alone here.
                If prcAssocPrc.eInternalPricingEnum = enumInternalPricingCode.TMS_GenericCharge_CalculateLikeMain Then
                    glAssocPrcCodes.Add(prcAssocPrc)
                End If
            Next

            'PerItem calculation actually using weight so objCalcObject... was used for item quantity and this needed to change to calculate a total weight for cases where there are multiple items of the same kind, therefore weight times item quantity.
            Select Case _eOverallMethod
                ' First pass: each branch works out a ChargedWeight for lines, adds to the weight
                ' and volume totals and to the consignment's CubicWeight, and loads the main
                ' pricing code from the line. The second pass reads all of these back.
                Case enumConOverallPricingMethod.ByConsignmentWeight 'As this is by consignment weight the quantity (total weight) is the same on every line and therefore calculated before the loop
                    ' The volume-or-weight choice is made once for the whole consignment, using
                    ' the conversion unit for line index 0. Total cubic of 2 m3 at 250 per m3
                    ' gives 500, which is more than a total weight of 400, so bUseVolume is True.
                    ' Every priced line is then charged by its own cubic conversion, even where
                    ' that line alone is heavier by weight.
                    If Not (typConsignment.GetTotalCubic(-1) * GetCubicConversionUnit(typConsignment, 0, typMainPricingCode) <= typConsignment.GetTotalWeight(Nothing, 0, -1)) Then
                        bUseVolume = True
                    End If
                    ''' * BYCONSIGNMENTWEIGHT IS DIFFERENT NOW *
                    ''' add weight of line combination of all lines and price once at the end. overall total is checked. If in a capping overall case it does not exceed a cap line can be ignored
                    ''' If it is a deducted charge line it should be left for later when the total weight is calculated.
                    'For each weight break find pricing and price steps
                    For Each conLine As cls_TMS_ConsignmentLine In typConsignmentLines

                        'Only price a line if it has no chargeable commodity assigned to it.
                        Dim ind As Integer = typConsignmentLines.IndexOf(conLine)
                        ' A line is left to other pricing when its own commodity detail has a
                        ' chargeable commodity or is charged as a pallet.
                        Dim lst = typLineChargeDetail._CommodityDetail.AsEnumerable.Where(Function(x As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail)) x.Key = ind AndAlso (x.Value.ChargeableCommodityID > 0 OrElse x.Value.ChargedAsPallet)).ToList
                        ' No matching entry means the line has no chargeable commodity and is not
                        ' charged as a pallet, so weight pricing owns it. Lines that fail this
                        ' test add nothing to the totals or CubicWeight in this branch.
                        If lst.Count = 0 Then
                            ' The ChargedWeight and CubicConversionUnit written onto this entry
                            ' are read back in the second pass as typLineCharge. There they drive
                            ' the search quantity, the fixed and minimum ratios and the
                            ' descriptions.
                            Dim charge As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail(ind)
                            charge.CubicConversionUnit = GetCubicConversionUnit(typConsignment, ind, typMainPricingCode)
                            If bUseVolume Then
                                ' With volume chosen, charged weight is cubic times the conversion
                                ' unit, ignoring the line's reported weight. For example, 1.2 m3
                                ' at 250 gives 300, which is shown as 0.3 when tonnes are used.
                                charge.ChargedWeight = charge.CubicConversionUnit * conLine.Metrics.Cubic
                                If _bUseTonnesForWeightCalculation Then
                                    decWeightConversion = charge.ChargedWeight / 1000
                                Else
                                    decWeightConversion = charge.ChargedWeight
                                End If
                                ' The cubic route passes True and the actual-weight route passes
                                ' False, each with the displayed weight already converted to the
                                ' unit being shown.
                                clsTransportPricingCommon.DescribeCubicConversion(True, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                            Else
                                ' With weight chosen for the consignment, the line's reported
                                ' weight is charged as it is, even where the line's own cubic
                                ' conversion would be higher.
                                charge.ChargedWeight = conLine.Metrics.Weight
                                If _bUseTonnesForWeightCalculation Then
                                    decWeightConversion = charge.ChargedWeight / 1000
                                Else
                                    decWeightConversion = charge.ChargedWeight
                                End If
                                clsTransportPricingCommon.DescribeCubicConversion(False, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                            End If
                            ' When ALWAYS_POPULATE_CUBIC_WEIGHT is Yes, the line's CubicWeight is
                            ' the pure cubic conversion, even if the charged weight came from
                            ' actual weight. Otherwise it mirrors the charged weight.
                            If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                'Place the cubic calculated weight in the consignment line cubic weight regardless
                                conLine.CubicWeight = charge.CubicConversionUnit * conLine.Metrics.Cubic
                            Else
                                ' Default to the cubic calculated weight in the consignment line cubic weight, unless we have a reported weight
                                conLine.CubicWeight = charge.ChargedWeight
                                ' Only this branch falls back to the reported weight when the
                                ' charged weight is zero, for example when volume was chosen for
                                ' the consignment but this line has no cubic.
                                If conLine.CubicWeight = 0 Then
                                    conLine.CubicWeight = conLine.Metrics.Weight
                                End If
                            End If

                            ' A line with neither weight nor cubic is still counted and priced; it
                            ' only gets a note. The second pass clears CalcDescription for lines
                            ' it prices with the main code, so this note may not survive there.
                            If conLine.Metrics.Weight <= 0 And conLine.Metrics.Cubic <= 0 Then
                                'Describe the missing volume / weight if both are 0
                                conLine.CalcDescription.AppendLine($"Metric details missing.")
                            End If
                            ' typConsignment.CubicWeight is never reset in this method, so it must
                            ' start from the value the caller expects.
                            typConsignment.CubicWeight += CDbl(conLine.CubicWeight)
                            ' dtWeightTotal takes the charged weight, not CubicWeight, so the
                            ' ALWAYS_POPULATE_CUBIC_WEIGHT setting never changes the search
                            ' quantity.
                            dtWeightTotal += charge.ChargedWeight
                            dtVolumeTotal += conLine.Metrics.Cubic
                            ' _bAnyWeightBasedItems is class-level state that is set True here and
                            ' left set; nothing in this method clears it.
                            _bAnyWeightBasedItems = True
                            ' Loads the main code's pricing values from this line's position, once
                            ' for each priced line, before the second pass searches.
                            typMainPricingCode.AssignValuesToPricingCode(typConsignment, ind)
                            bExecuted = True 'This calculation has had at least one attempt at a price
                        End If
                    Next
                ' Unlike the ByConsignmentWeight branch, every line here adds to the totals and to
                ' CubicWeight. That includes lines with a chargeable commodity or charged as a
                ' pallet; for those only AssignValuesToPricingCode is skipped. bExecuted is not set in
                ' this branch or the next.
                Case enumConOverallPricingMethod.ByConsignmentWeightThenLine 'We now know the overall total weight, but need to keep track of the weight for each line also for the final calculation
                    'For each weight break find pricing and price steps
                    For Each conLine As cls_TMS_ConsignmentLine In typConsignmentLines
                        ' In this branch the entry is looked up for every line before the
                        ' commodity check. _CommodityDetail must therefore hold an entry even for
                        ' lines priced by commodity or pallet.
                        Dim intLine As Integer = typConsignmentLines.IndexOf(conLine)
                        Dim charge As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(intLine)
                        charge.CubicConversionUnit = GetCubicConversionUnit(typConsignment, intLine, typMainPricingCode)

                        ' The heavier of cubic-converted weight and actual weight is charged for
                        ' each line, and a tie goes to actual weight. For example, 0.5 m3 at 250
                        ' gives 125 against 100 reported, so 125 is charged.
                        If (charge.CubicConversionUnit * conLine.Metrics.Cubic) > conLine.Metrics.Weight Then
                            charge.ChargedWeight = CDec(charge.CubicConversionUnit * conLine.Metrics.Cubic)
                            If _bUseTonnesForWeightCalculation Then
                                decWeightConversion = charge.ChargedWeight / 1000
                            Else
                                decWeightConversion = charge.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(True, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                        Else
                            ' Actual weight is charged when it is at least the cubic conversion,
                            ' which includes lines with no cubic at all.
                            charge.ChargedWeight = CDec(conLine.Metrics.Weight)
                            If _bUseTonnesForWeightCalculation Then
                                decWeightConversion = charge.ChargedWeight / 1000
                            Else
                                decWeightConversion = charge.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(False, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                        End If

                        ' Same note as the by-consignment branch. Here there is no fallback to
                        ' reported weight, so CubicWeight is zero when both metrics are zero.
                        If conLine.Metrics.Weight <= 0 And conLine.Metrics.Cubic <= 0 Then
                            'Describe the missing volume / weight if both are 0
                            conLine.CalcDescription.AppendLine($"Metric details missing.")
                        End If

                        'conline.cubicweight is the per line calc of weight for the line anyway
                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                            'Place the cubic calculated weight in the consignment line cubic weight regardless
                            conLine.CubicWeight = charge.CubicConversionUnit * conLine.Metrics.Cubic
                        Else
                            ' Default to the cubic calculated weight in the consignment line cubic weight, unless we have a reported weight
                            conLine.CubicWeight = charge.ChargedWeight
                        End If

                        ' Every line adds to CubicWeight and to both totals in this branch,
                        ' including commodity and pallet lines. The search by overall total
                        ' therefore includes their weight.
                        typConsignment.CubicWeight += CDbl(conLine.CubicWeight)
                        dtWeightTotal += charge.ChargedWeight
                        dtVolumeTotal += conLine.Metrics.Cubic
                        _bAnyWeightBasedItems = True
                        'Only price a line if it has no chargeable commodity assigned to it.
                        Dim lst = typLineChargeDetail._CommodityDetail.AsEnumerable.Where(Function(x As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail)) x.Key = intLine AndAlso (x.Value.ChargeableCommodityID > 0 OrElse x.Value.ChargedAsPallet)).ToList
                        If lst.Count = 0 Then
                            ' Only lines with no commodity or pallet charge feed the main code's
                            ' values. The others are weighed but priced elsewhere.
                            typMainPricingCode.AssignValuesToPricingCode(typConsignment, intLine)
                        End If

                    Next

                ' Here the weight-or-volume choice is made per product. All lines sharing this
                ' line's FK_Product_ID are summed, and the group is charged by cubic conversion if
                ' that is more than the group's weight.
                Case enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight
                    For Each conLine As cls_TMS_ConsignmentLine In typConsignmentLines
                        Dim intLine As Integer = typConsignmentLines.IndexOf(conLine)
                        ' As in the previous branch, the entry is looked up for every line,
                        ' whether or not it is priced by commodity or pallet.
                        Dim charge As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(intLine)
                        charge.CubicConversionUnit = GetCubicConversionUnit(typConsignment, intLine, typMainPricingCode)

                        'USE HEAVIER - product measured in Volume or Weight depending on which is heavier
                        'Total WEIGHT stuff
                        If CDec(typConsignmentLines.Where(Function(f1) f1.FK_Product_ID = conLine.FK_Product_ID).Sum(Function(f1) f1.Cubic)) * charge.CubicConversionUnit > CDec(typConsignmentLines.Where(Function(f1) f1.FK_Product_ID = conLine.FK_Product_ID).Sum(Function(f1) f1.Weight)) Then
                            charge.ChargedWeight = CDec(charge.CubicConversionUnit * conLine.Metrics.Cubic)
                            If _bUseTonnesForWeightCalculation Then
                                decWeightConversion = charge.ChargedWeight / 1000
                            Else
                                decWeightConversion = charge.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(True, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                        Else
                            charge.ChargedWeight = CDec(conLine.Metrics.Weight)
                            If _bUseTonnesForWeightCalculation Then
                                decWeightConversion = charge.ChargedWeight / 1000
                            Else
                                decWeightConversion = charge.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(False, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                        End If

                        If conLine.Metrics.Weight <= 0 And conLine.Metrics.Cubic <= 0 Then
                            'Describe the missing volume / weight if both are 0
                            conLine.CalcDescription.AppendLine($"Metric details missing.")
                        End If

                        'OK so the result of this conversion unit is placed in cubic weight
                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                            'Place the cubic calculated weight in the consignment line cubic weight regardless
                            conLine.CubicWeight = charge.CubicConversionUnit * conLine.Metrics.Cubic
                        Else
                            ' Default to the cubic calculated weight in the consignment line cubic weight, unless we have a reported weight
                            conLine.CubicWeight = charge.ChargedWeight
                        End If
                        ' As in the previous branch, all lines add to CubicWeight and to the
                        ' totals, whatever their commodity or pallet charging.
                        typConsignment.CubicWeight += CDbl(conLine.CubicWeight)
                        dtWeightTotal += charge.ChargedWeight
                        dtVolumeTotal += conLine.Metrics.Cubic
                        _bAnyWeightBasedItems = True
                        'Only price a line if it has no chargeable commodity assigned to it.
                        Dim lst = typLineChargeDetail._CommodityDetail.AsEnumerable.Where(Function(x As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail)) x.Key = intLine AndAlso (x.Value.ChargeableCommodityID > 0 OrElse x.Value.ChargedAsPallet)).ToList
                        If lst.Count = 0 Then
                            typMainPricingCode.AssignValuesToPricingCode(typConsignment, intLine)
                        End If
                    Next
                ' Every overall method not named above lands here, including the by-product
                ' methods and Undefined. Each line is weighed on its own, and lines priced by
                ' commodity or pallet are skipped entirely.
                Case Else 'This is for consignment by line where pricing is by actual weight on that line level only
                    'For each weight break find pricing and price steps
                    For Each conLine As cls_TMS_ConsignmentLine In typConsignmentLines

                        'Only price a line if it has no chargeable commodity assigned to it.
                        Dim ind As Integer = typConsignmentLines.IndexOf(conLine)
                        Dim lst = typLineChargeDetail._CommodityDetail.AsEnumerable.Where(Function(x As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail)) x.Key = ind AndAlso (x.Value.ChargeableCommodityID > 0 OrElse x.Value.ChargedAsPallet)).ToList
                        If lst.Count = 0 Then
                            Dim charge As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(ind)
                            charge.CubicConversionUnit = GetCubicConversionUnit(typConsignment, ind, typMainPricingCode)

                            ' The heavier of cubic conversion and actual weight is charged, as in
                            ' the by-consignment-then-line branch. For example, 0.2 m3 at 300
                            ' gives 60 against 70 kg, so 70 is charged.
                            If (charge.CubicConversionUnit * conLine.Metrics.Cubic) > conLine.Metrics.Weight Then
                                charge.ChargedWeight = CDec(charge.CubicConversionUnit * conLine.Metrics.Cubic)
                                If _bUseTonnesForWeightCalculation Then
                                    decWeightConversion = charge.ChargedWeight / 1000
                                Else
                                    decWeightConversion = charge.ChargedWeight
                                End If
                                clsTransportPricingCommon.DescribeCubicConversion(True, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                            Else
                                charge.ChargedWeight = CDec(conLine.Metrics.Weight)
                                If _bUseTonnesForWeightCalculation Then
                                    decWeightConversion = charge.ChargedWeight / 1000
                                Else
                                    decWeightConversion = charge.ChargedWeight
                                End If
                                clsTransportPricingCommon.DescribeCubicConversion(False, conLine, charge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                            End If

                            If conLine.Metrics.Weight <= 0 And conLine.Metrics.Cubic <= 0 Then
                                'Describe the missing volume / weight if both are 0
                                conLine.CalcDescription.AppendLine($"Metric details missing.")
                            End If

                            If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                'Place the cubic calculated weight in the consignment line cubic weight regardless
                                conLine.CubicWeight = CDec(charge.CubicConversionUnit * conLine.Metrics.Cubic)
                            Else
                                ' Default to the cubic calculated weight in the consignment line cubic weight, unless we have a reported weight
                                conLine.CubicWeight = charge.ChargedWeight
                            End If
                            typConsignment.CubicWeight += CDbl(conLine.CubicWeight)
                            dtWeightTotal += charge.ChargedWeight
                            dtVolumeTotal += conLine.Metrics.Cubic
                            _bAnyWeightBasedItems = True
                            typMainPricingCode.AssignValuesToPricingCode(typConsignment, ind)
                            ' Only this branch sets the main code's calculation method from the
                            ' PRICING_CALC_METHOD parameter before the search. Nothing in this
                            ' method sets it for the main code in the other branches.
                            typMainPricingCode.SetPricingTableID(enumPricingTableType.CalculationMethod, DBStructure.clsParamVar.GetID(_typConnection, "PRICING_CALC_METHOD", 1, ManageParameters.ReturnTypes.NumField1, False))
                            bExecuted = True 'This calculation has had at least one attempt at a price
                        End If

                    Next
            End Select

            ' From here on, dtWeightTotal is in tonnes when that option is on; for example, 850
            ' becomes 0.85. Each line's ChargedWeight stays in the original unit.
            If _bUseTonnesForWeightCalculation Then dtWeightTotal = dtWeightTotal / 1000 'Tonnes is more common and smaller numbers for the search break

            '-=--=-----The second part of the calculation where all the pricing is tested----=-=-=-=-----
            Dim eSearchResult As TrueFalseErrorType
            ' Flat-or-cumulative and the calculation method are read from the main code after each
            ' successful search, even while an associated code is being priced.
            Dim bCumulative As Boolean = False
            ' WeightBased is only a starting value; it is replaced after each successful search.
            Dim eMethod As ePricingCalculationMethod = ePricingCalculationMethod.WeightBased
            Dim prcSearch As New cls_PricingSearch
            ' Filled by GetCumulativePrice and shown only in the cumulative descriptions.
            Dim strExplanationResult As String = String.Empty
            ' Running charged weight of the lines already priced by the main code in the weight
            ' branch. It feeds the maximum-quantity cap and is the starting point passed to
            ' GetCumulativePrice for the next line. It is not reset between pricing codes, but
            ' only main-code lines add to it.
            Dim decCumulativeDeliveryRevExtra As Decimal = 0
            ' The cubic counterpart of the running weight, used the same way in the cubic-based
            ' branch.
            Dim decCumulativeReturnRevExtra As Decimal = 0
            With typConsignment
                prcSearch.SearchDate = .Consignment_Date.Date
                prcSearch.SearchQuantity = 0

                'Useful to have if a charge item is etracted
                If _typCalc.AutoPricingChargeItem = True Then
                    If typMainPricingCode(enumPricingTableType.ChargeItem) = True Then
                        Dim iChargeItemID As Long = 0
                        If typMainPricingCode.GetPricingTableID(enumPricingTableType.ChargeItem, iChargeItemID) = True Then
                            'If there is no id for the charge item move forward and see if one exists
                            If iChargeItemID <= 0 Then
                                typMainPricingCode.SetPricingTableID(enumPricingTableType.ChargeItem, clsTransportPricingCommon.GetPricingItemFromUOMType(DBStructure.eUOMType.PalletItems, _typConnection))
                            End If
                        End If
                    End If
                End If

                'Check if the delivery or return charges will be multiplied by the number of consignment lines and adjust the quantity accordingly.
                'The quantys change on line and cumulative lines and so they need to be reset here for every charge at its entry point
                For Each _prcCode As clsNewPricingCodeVariables In glAssocPrcCodes

                    'Calculate the associated pricing codes as if the main price codes
                    If Not _prcCode Is typMainPricingCode Then
                        'Regards all other charges than the main one
                        _prcCode.AssignValuesToPricingCode(typConsignment, 0)
                        _prcCode.SetPricingTableID(enumPricingTableType.CalculationMethod, DBStructure.clsParamVar.GetID(_typConnection, "PRICING_CALC_METHOD", 1, ManageParameters.ReturnTypes.NumField1, False)) 'Same as case above
                    End If

                    ' A new search object for each code keeps an earlier code's breaks and values
                    ' from carrying over. The search date is the consignment date without its
                    ' time.
                    prcSearch = New cls_PricingSearch
                    _prcCode.AssignToPricingSearch(prcSearch, 0)
                    prcSearch.SearchDate = .Consignment_Date.Date
                    prcSearch.SearchQuantity = 0

                    ' True means a rate was found and the lines are priced. Any other result
                    ' triggers the failure routine only for the main code; a failed associated
                    ' code is simply skipped.
                    Select Case _prcCode.SearchPricingValues(prcSearch, True, True, bExecuted)
                        Case TrueFalseErrorType.True
                            'Have upper and lower pricing values now and levels
                            'calculate interpolated price
                            bCumulative = typMainPricingCode.GetFeedBackEnum(enumPricingTableType.FlatOrCumulative) = clsNewPricingCodeVariables.enumFieldMasterPricingChargeApply.Cumulative
                            eMethod = typMainPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                            ' A zero method from the feedback becomes ItemBased. ItemBased is not
                            ' one of the explicit cases below, so it is priced by the weight-based
                            ' default branch.
                            If eMethod = 0 Then eMethod = ePricingCalculationMethod.ItemBased 'Default value

                            For Each conLine As cls_TMS_ConsignmentLine In typConsignmentLines
                                Dim intLine As Integer = typConsignmentLines.IndexOf(conLine)
                                Dim decAllocatedPrc As Decimal = 0
                                Dim decFixedAmtPortion As Decimal = 0
                                Dim decMinimumAmtPortion As Decimal = 0
                                ' decCalcWeight, decCalcCubic and intConvUnit have no initialiser,
                                ' so Visual Basic keeps their values from the previous loop pass
                                ' until a branch below sets them again.
                                Dim decCalcWeight As Decimal
                                Dim decCalcCubic As Decimal
                                Dim intConvUnit As Decimal
                                Dim lst = typLineChargeDetail._CommodityDetail.AsEnumerable.Where(Function(x As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail)) x.Key = intLine AndAlso (x.Value.ChargeableCommodityID > 0 OrElse x.Value.ChargedAsPallet)).ToList
                                ' Commodity and pallet lines are not priced, described or reset
                                ' here; their totals and descriptions come from other pricing.
                                If lst.Count = 0 Then
                                    Dim typLineCharge As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail(intLine)

                                    'Reset
                                    If _prcCode Is typMainPricingCode Then
                                        conLine.CalcDescription.Clear()
                                        conLine.CommodityDetailDesc.Clear()
                                    End If

                                    ' A line with items but no weight and no cubic cannot be
                                    ' priced. For the main code it is marked not priced with zero
                                    ' metrics shown, and for every code it is skipped. A line with
                                    ' no items and no metrics carries on and is searched normally.
                                    If conLine.Metrics.Items > 0 And conLine.Metrics.Weight <= 0 And conLine.Metrics.Cubic <= 0 Then
                                        'Describe the missing volume / weight if both are 0
                                        If _prcCode Is typMainPricingCode Then
                                            conLine.CommodityDetailDesc.AppendLine($"Weight 0 Kgs")
                                            conLine.CommodityDetailDesc.AppendLine($"Volume 0 m3")
                                            conLine.CalcDescription.AppendLine($"Weight and Volume details missing.")
                                            conLine.PricedOK = TrueFalseErrorType.False
                                        End If
                                        GoTo skipToNextConignmentLine
                                    End If


                                    Select Case eMethod

                                        Case ePricingCalculationMethod.ItemWeightBreak 'Here the weight break is by individual item weight and not by the total weight
                                            Dim decCollectionQtyBreakItem As Decimal = 0 'Will be as a weight value
                                            ' For the main code the line's CubicWeight is worked
                                            ' out again from the per-line break quantity. Its
                                            ' first-pass share is taken off the consignment total
                                            ' and the new value is added back.
                                            If _prcCode Is typMainPricingCode Then
                                                conLine.CommodityDetailDesc.AppendLine($"Weight {FormQty(CDec(conLine.Metrics.Weight))} {_sCubicUOM}s")
                                                intConvUnit = GetCubicConversionUnit(typConsignment, intLine, typMainPricingCode)
                                                'Take out the line weight added in the first part before it is set again below
                                                typConsignment.CubicWeight -= CDbl(conLine.CubicWeight)
                                                ' With no cubic, the break quantity is the reported
                                                ' weight. Under ALWAYS_POPULATE_CUBIC_WEIGHT the
                                                ' line's CubicWeight becomes zero and nothing is
                                                ' added back to the consignment.
                                                If conLine.Metrics.Cubic = 0 Then
                                                    decCollectionQtyBreakItem = CDec(conLine.Metrics.Weight)
                                                    If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                        conLine.CubicWeight = CDec(0)
                                                    Else
                                                        conLine.CubicWeight = decCollectionQtyBreakItem
                                                        typConsignment.CubicWeight += CDbl(decCollectionQtyBreakItem)
                                                    End If
                                                Else
                                                    ' Otherwise the heavier value wins. For example, 0.3
                                                    ' m3 at 200 gives 60 against 45 kg, so the break is
                                                    ' searched at 60 and 60 becomes the line's
                                                    ' CubicWeight.
                                                    If (conLine.Metrics.Cubic * intConvUnit) > conLine.Metrics.Weight Then
                                                        decCollectionQtyBreakItem = CDec(conLine.Metrics.Cubic * intConvUnit)
                                                        conLine.CubicWeight = decCollectionQtyBreakItem
                                                        typConsignment.CubicWeight += CDbl(decCollectionQtyBreakItem)
                                                        clsTransportPricingCommon.DescribeCubicConversion(True, conLine, intConvUnit, CDec(conLine.Metrics.Cubic), decCollectionQtyBreakItem, _sCubicUOM, _typConnection)
                                                    Else
                                                        ' When actual weight is heavier or equal,
                                                        ' ALWAYS_POPULATE_CUBIC_WEIGHT decides whether
                                                        ' CubicWeight holds the cubic conversion or the
                                                        ' reported weight. Either way, that value is added
                                                        ' back to the consignment.
                                                        decCollectionQtyBreakItem = CDec(conLine.Metrics.Weight)
                                                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                            conLine.CubicWeight = CDec(conLine.Metrics.Cubic * intConvUnit)
                                                            typConsignment.CubicWeight += CDbl(conLine.CubicWeight)
                                                        Else
                                                            conLine.CubicWeight = decCollectionQtyBreakItem
                                                            typConsignment.CubicWeight += CDbl(decCollectionQtyBreakItem)
                                                        End If
                                                        clsTransportPricingCommon.DescribeCubicConversion(False, conLine, intConvUnit, CDec(conLine.Metrics.Cubic), decCollectionQtyBreakItem, _sCubicUOM, _typConnection)
                                                    End If
                                                End If
                                            Else
                                                'for associated pricing codes only
                                                intConvUnit = GetCubicConversionUnit(typConsignment, intLine, typMainPricingCode)
                                                ' Associated codes make the same heavier-of choice
                                                ' without touching CubicWeight or descriptions, and
                                                ' convert to tonnes when that option is on.
                                                If conLine.Metrics.Cubic = 0 Or (conLine.Metrics.Cubic * intConvUnit) <= conLine.Metrics.Weight Then
                                                    decCollectionQtyBreakItem = CDec(conLine.Metrics.Weight)
                                                Else
                                                    decCollectionQtyBreakItem = CDec(conLine.Metrics.Cubic * intConvUnit)
                                                End If
                                                If _bUseTonnesForWeightCalculation Then decCollectionQtyBreakItem = decCollectionQtyBreakItem / 1000
                                            End If
                                            If _prcCode Is typMainPricingCode Then
                                                'check if there is a weight
                                                If (conLine.Metrics.Weight = 0) And decCollectionQtyBreakItem = 0 Then
                                                    conLine.PricedOK = TrueFalseErrorType.False
                                                End If
                                                conLine.CommodityDetailDesc.AppendLine($"{FormQty(conLine.Metrics.Items)} items")
                                                ' decCalcCubic holds the line cubic, which is the
                                                ' quantity handed to GetCumulativePrice in the
                                                ' cumulative case.
                                                decCalcWeight = 0
                                                decCalcCubic = CDec(conLine.Metrics.Cubic)
                                            End If
                                            ' The break is searched with this one line's weight,
                                            ' not a consignment total, and the result is saved as
                                            ' the code's LastPricingSearch.
                                            prcSearch.SearchQuantity = decCollectionQtyBreakItem
                                            eSearchResult = prcSearch.SearchChangedQty(_typConnection)
                                            _prcCode.LastPricingSearch = CType(prcSearch.Clone, cls_PricingSearch)
                                            ' After the search, the same variable is reused as the
                                            ' item count that multiplies the rate. A break found
                                            ' at 60 with a rate of 2.50 and 4 items gives 10.00
                                            ' before any minimum portion.
                                            decCollectionQtyBreakItem = conLine.Metrics.Items
                                            If _prcCode Is typMainPricingCode Then
                                                Select Case eSearchResult
                                                    Case TrueFalseErrorType.True
                                                        prcSearch.ExceededMaxQtyCapping(_typConnection)

                                                        ' When the consignment or its charge has a subtotal
                                                        ' override, no price is built and decAllocatedPrc
                                                        ' stays zero for the line.
                                                        If .OverrideSubTotal = YesNoType.No And ._ChargeOverrideSubtotal = YesNoType.No Then
                                                            Dim decMinAmtLoss As Decimal = 0
                                                            ' With the minimum applied to the whole document,
                                                            ' the highest minimum seen so far is recorded, along
                                                            ' with the line that set it, instead of being added
                                                            ' to this line.
                                                            If _typCalc.bApplyMinToWhole = True Then
                                                                If _typCalc.decDocumentMinimum < prcSearch.MinimumValue Then
                                                                    _typCalc.iMinAtLine = intLine
                                                                    _typCalc.decDocumentMinimum = CDec(prcSearch.MinimumValue)
                                                                    _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                                End If
                                                            Else
                                                                ' Otherwise a shortfall against the minimum is
                                                                ' measured and shared out as decMinimumAmtPortion.
                                                                ' decFixedAmtPortion is not set in this branch, so
                                                                ' the flat price is items times rate plus that
                                                                ' portion.
                                                                If dtVolumeTotal * prcSearch.VariableValue + prcSearch.FixedValue < prcSearch.MinimumValue Then
                                                                    decMinAmtLoss = CDec(decCollectionQtyBreakItem * prcSearch.VariableValue + prcSearch.FixedValue - prcSearch.MinimumValue)
                                                                End If
                                                                If dtVolumeTotal > 0 And decCollectionQtyBreakItem > 0 Then
                                                                    decMinimumAmtPortion = decMinAmtLoss * (conLine.Metrics.Items / decCollectionQtyBreakItem)
                                                                End If
                                                            End If
                                                            If bCumulative = True Then
                                                                ' Cumulative pricing walks the quantity breaks from
                                                                ' zero for the line cubic and writes its explanation
                                                                ' into strExplanationResult.
                                                                decAllocatedPrc = decAllocatedPrc + GetCumulativePrice(prcSearch.QtyBreaks, 0, decCalcCubic, strExplanationResult)
                                                            Else
                                                                decAllocatedPrc = decAllocatedPrc + gcmlFunction.RoundNumber(decCollectionQtyBreakItem * prcSearch.VariableValue + decFixedAmtPortion + decMinimumAmtPortion, -1)
                                                            End If
                                                        End If
                                                        'Price MUST be populated elsewhere
                                                    Case Else
                                                        'Means the pricing failed
                                                        SetConsignmentLinesFailedWeightPricing(typConsignment, prcSearch, typLineChargeDetail, sErrorMessage, typConsignmentLines, typMainPricingCode)
                                                        Exit Sub
                                                End Select
                                            End If

                                        ' Cubic-based pricing searches with the first-pass total
                                        ' volume, so every line gets the same rate; the line's own
                                        ' cubic is what is charged.
                                        Case ePricingCalculationMethod.CubicBased
                                            If _prcCode Is typMainPricingCode Then
                                                conLine.CommodityDetailDesc.AppendLine($"Volume {FormQty(CDec(conLine.Metrics.Cubic))} m3")

                                                decCalcWeight = 0
                                                decCalcCubic = CDec(conLine.Metrics.Cubic)

                                            End If
                                            prcSearch.SearchQuantity = CDbl(dtVolumeTotal)
                                            eSearchResult = prcSearch.SearchChangedQty(_typConnection)
                                            ' In this branch, only the main code records the
                                            ' search as LastPricingSearch.
                                            If _prcCode Is typMainPricingCode Then
                                                typMainPricingCode.LastPricingSearch = CType(prcSearch.Clone, cls_PricingSearch)
                                            End If
                                            Select Case eSearchResult
                                                Case TrueFalseErrorType.True
                                                    ' If capping applies and this line would take the
                                                    ' running cubic past MaximumQty, only the remainder
                                                    ' is charged. With a maximum of 5 and 4 m3 already
                                                    ' charged, a 2 m3 line is charged for 1.
                                                    If prcSearch.ExceededMaxQtyCapping(_typConnection) AndAlso CDbl(decCumulativeReturnRevExtra + decCalcCubic) > prcSearch.MaximumQty Then
                                                        decCalcCubic = CDec(prcSearch.MaximumQty - decCumulativeReturnRevExtra)
                                                    End If

                                                    ' A price is built only for the main code with no
                                                    ' subtotal override. Associated codes only get the
                                                    ' fixed portion worked out below.
                                                    If _prcCode Is typMainPricingCode AndAlso .OverrideSubTotal = YesNoType.No AndAlso ._ChargeOverrideSubtotal = YesNoType.No Then
                                                        ' The fixed value is shared by cubic ratio. A fixed
                                                        ' value of 30 gives a 1 m3 line in a 3 m3 total a
                                                        ' share of 10.
                                                        If dtVolumeTotal > 0 And prcSearch.FixedValue > 0 Then
                                                            decFixedAmtPortion = CDec(prcSearch.FixedValue * (conLine.Metrics.Cubic / dtVolumeTotal))
                                                        End If
                                                        Dim decMinAmtLoss As Decimal = 0
                                                        If _typCalc.bApplyMinToWhole = True Then
                                                            If _typCalc.decDocumentMinimum < prcSearch.MinimumValue Then
                                                                _typCalc.iMinAtLine = intLine
                                                                _typCalc.decDocumentMinimum = CDec(prcSearch.MinimumValue)
                                                                _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                            End If
                                                        Else
                                                            ' Without a whole-document minimum, when the
                                                            ' whole-consignment price falls short of the
                                                            ' minimum, the difference is found and spread over
                                                            ' the lines by cubic ratio.
                                                            If dtVolumeTotal * prcSearch.VariableValue + prcSearch.FixedValue < prcSearch.MinimumValue Then
                                                                decMinAmtLoss = CDec(dtVolumeTotal * prcSearch.VariableValue + prcSearch.FixedValue - prcSearch.MinimumValue)
                                                            End If
                                                            If dtVolumeTotal > 0 Then
                                                                decMinimumAmtPortion = CDec(decMinAmtLoss * (conLine.Metrics.Cubic / dtVolumeTotal))
                                                            End If
                                                        End If

                                                        ' Cumulative pricing starts from the cubic already
                                                        ' charged to earlier lines, so consecutive lines
                                                        ' climb the breaks instead of each starting at zero.
                                                        If bCumulative = True Then
                                                            decAllocatedPrc = decAllocatedPrc + GetCumulativePrice(prcSearch.QtyBreaks, decCumulativeReturnRevExtra, decCalcCubic, strExplanationResult)
                                                        Else
                                                            ' Flat pricing charges cubic times rate plus the
                                                            ' fixed and minimum portions, rounded by
                                                            ' RoundNumber.
                                                            decAllocatedPrc = decAllocatedPrc + gcmlFunction.RoundNumber(decCalcCubic * prcSearch.VariableValue + decFixedAmtPortion + decMinimumAmtPortion, -1)
                                                        End If
                                                        ' The running cubic grows by each main-code line's
                                                        ' charged amount, after any capping.
                                                        decCumulativeReturnRevExtra = decCumulativeReturnRevExtra + decCalcCubic
                                                    ElseIf dtVolumeTotal > 0 And prcSearch.FixedValue > 0 Then
                                                        decFixedAmtPortion = CDec(prcSearch.FixedValue * (conLine.Metrics.Cubic / dtVolumeTotal))
                                                    End If
                                                    'Price MUST be populated elsewhere
                                                Case Else
                                                    'Means the pricing failed
                                                    SetConsignmentLinesFailedWeightPricing(typConsignment, prcSearch, typLineChargeDetail, sErrorMessage, typConsignmentLines, typMainPricingCode)
                                                    ' Unlike the item-weight-break branch, a failed
                                                    ' search here also ends the method for associated
                                                    ' codes.
                                                    Exit Sub
                                            End Select
                                        ' Weight-based pricing, and any other method including the
                                        ' ItemBased default, comes here.
                                        Case Else 'Default or Weight based
                                            Select Case _eOverallMethod
                                                ' Consignment-level methods search with the overall
                                                ' charged weight, which is already in tonnes if that
                                                ' option is on.
                                                Case enumConOverallPricingMethod.ByConsignmentWeight, enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight
                                                    prcSearch.SearchQuantity = CType(dtWeightTotal, Double)
                                                ' By line, the search uses this line's charged
                                                ' weight; for example, 300 becomes 0.3 in tonnes.
                                                Case enumConOverallPricingMethod.ByConsignmentLine
                                                    prcSearch.SearchQuantity = CType(typLineCharge.ChargedWeight, Double)
                                                    If _bUseTonnesForWeightCalculation Then
                                                        prcSearch.SearchQuantity = prcSearch.SearchQuantity / 1000
                                                    End If
                                                Case enumConOverallPricingMethod.Undefined, enumConOverallPricingMethod.ByConsignmentProduct, enumConOverallPricingMethod.ByConsignmentProductThenLine, enumConOverallPricingMethod.ByConsignmentWeightThenLine
                                                    prcSearch.SearchQuantity = CType(dtWeightTotal, Double)
                                            End Select

                                            eSearchResult = prcSearch.SearchChangedQty(_typConnection)
                                            ' Unlike the cubic branch, every code records its
                                            ' search here as LastPricingSearch.
                                            _prcCode.LastPricingSearch = CType(prcSearch.Clone, cls_PricingSearch)
                                            'CONVERSIONS
                                            If bUseVolume Then
                                                Dim sDescription_Weight As String = ""
                                                sDescription_Weight = $"Using cubic conversion of {FormQty(CDec(GetCubicConversionUnit(typConsignment, 0, typMainPricingCode)))} {_sCubicUOM}/m3 x {FormQty(CDec(typConsignment.GetTotalCubic(-1)))} m3, new total weight used = {FormQty(CDec(dtWeightTotal))} {_sCubicUOM}"
                                                If Not typConsignment.ConsignmentCalcDescription.ToString.Contains(sDescription_Weight) Then
                                                    typConsignment.ConsignmentCalcDescription.AppendLine(sDescription_Weight)
                                                End If
                                            End If

                                            Select Case eSearchResult
                                                Case TrueFalseErrorType.True
                                                    ' This is the reported line weight, used only for
                                                    ' the 'Weight' entry in the line's details and not
                                                    ' as the charged weight.
                                                    If _bUseTonnesForWeightCalculation Then
                                                        decWeightConversion = CDec(conLine.Metrics.Weight / 1000)
                                                    Else
                                                        decWeightConversion = CDec(conLine.Metrics.Weight)
                                                    End If

                                                    If _prcCode Is typMainPricingCode Then

                                                        conLine.CommodityDetailDesc.AppendLine($"Weight {FormQty(decWeightConversion)} {_sCubicUOM}")

                                                        Select Case _eOverallMethod
                                                            ' For these two by-consignment methods, the cubic
                                                            ' conversion is described only when the whole
                                                            ' consignment was switched to volume.
                                                            Case enumConOverallPricingMethod.ByConsignmentWeight, enumConOverallPricingMethod.ByConsignmentWeightThenLine 'As this is by consignment weight the quantity (total weight) is the same on every line and therefore calculated before the loop
                                                                If bUseVolume Then 'If independent volume calculation is used on the by consignment level
                                                                    If _bUseTonnesForWeightCalculation Then
                                                                        decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                                    Else
                                                                        decWeightConversion = typLineCharge.ChargedWeight
                                                                    End If
                                                                    clsTransportPricingCommon.DescribeCubicConversion(True, conLine, typLineCharge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                                                                End If

                                                            Case enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight 'So some other types of charges use the type 8 pricing table setup to calculate the charges
                                                                'This means we need to cater for when the product weight is used for the whole calculation
                                                                If CDec(typConsignmentLines.Where(Function(f1) f1.FK_Product_ID = conLine.FK_Product_ID).Sum(Function(f1) f1.Cubic)) * typLineCharge.CubicConversionUnit > CDec(typConsignmentLines.Where(Function(f1) f1.FK_Product_ID = conLine.FK_Product_ID).Sum(Function(f1) f1.Weight)) Then
                                                                    If _bUseTonnesForWeightCalculation Then
                                                                        decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                                    Else
                                                                        decWeightConversion = typLineCharge.ChargedWeight
                                                                    End If
                                                                    clsTransportPricingCommon.DescribeCubicConversion(True, conLine, typLineCharge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                                                                End If


                                                            Case Else
                                                                ' Other methods describe the conversion only where
                                                                ' this line's own cubic conversion is more than its
                                                                ' reported weight.
                                                                If (conLine.Metrics.Cubic * typLineCharge.CubicConversionUnit) > conLine.Metrics.Weight Then
                                                                    If _bUseTonnesForWeightCalculation Then
                                                                        decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                                    Else
                                                                        decWeightConversion = typLineCharge.ChargedWeight
                                                                    End If
                                                                    clsTransportPricingCommon.DescribeCubicConversion(True, conLine, typLineCharge.CubicConversionUnit, CDec(conLine.Metrics.Cubic), decWeightConversion, _sCubicUOM, _typConnection)
                                                                End If
                                                        End Select

                                                        ' The charged quantity is the first-pass charged
                                                        ' weight in the search unit; volume is not charged
                                                        ' in this branch.
                                                        decCalcWeight = typLineCharge.ChargedWeight
                                                        If _bUseTonnesForWeightCalculation Then decCalcWeight = decCalcWeight / 1000
                                                        decCalcCubic = 0 'Donot worry about volume on this pricing in a consignment by weight

                                                        ' Capping works as in the cubic branch. With a
                                                        ' maximum of 1.0, 0.8 already charged and a 0.5
                                                        ' line, the line is charged for 0.2.
                                                        If prcSearch.ExceededMaxQtyCapping(_typConnection) = True Then
                                                            If decCumulativeDeliveryRevExtra + decCalcWeight > prcSearch.MaximumQty Then
                                                                decCalcWeight = CDec(prcSearch.MaximumQty - decCumulativeDeliveryRevExtra)
                                                            End If
                                                        End If


                                                        If .OverrideSubTotal = YesNoType.No And ._ChargeOverrideSubtotal = YesNoType.No Then
                                                            'Fixed Portion
                                                            If dtWeightTotal > 0 And prcSearch.FixedValue > 0 Then
                                                                ' The fixed value is shared by weight ratio, with
                                                                ' the line weight converted to the unit of
                                                                ' dtWeightTotal. A fixed value of 50 with a 200 kg
                                                                ' line in a 0.8 tonne total gives 0.2/0.8, so 12.50.
                                                                decFixedAmtPortion = CDec(prcSearch.FixedValue * (typLineCharge.ChargedWeight / If(_bUseTonnesForWeightCalculation, 1000D, 1D) / dtWeightTotal))
                                                            End If

                                                            Dim decMinAmtLoss As Decimal = 0
                                                            If _typCalc.bApplyMinToWhole = True Then
                                                                If _typCalc.decDocumentMinimum < prcSearch.MinimumValue Then
                                                                    _typCalc.iMinAtLine = intLine
                                                                    _typCalc.decDocumentMinimum = CDec(prcSearch.MinimumValue)
                                                                    _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                                End If
                                                            Else
                                                                ' Same shortfall sharing as the cubic branch,
                                                                ' measured with the total weight and shared out by
                                                                ' the line's weight ratio.
                                                                If dtWeightTotal * prcSearch.VariableValue + prcSearch.FixedValue < prcSearch.MinimumValue Then
                                                                    decMinAmtLoss = CDec(dtWeightTotal * prcSearch.VariableValue + prcSearch.FixedValue - prcSearch.MinimumValue)
                                                                End If
                                                                If dtWeightTotal > 0 Then
                                                                    decMinimumAmtPortion = decMinAmtLoss * (typLineCharge.ChargedWeight / If(_bUseTonnesForWeightCalculation, 1000D, 1D) / dtWeightTotal)
                                                                End If
                                                            End If

                                                            If bCumulative = True Then
                                                                ' Cumulative pricing carries on from the weight
                                                                ' already charged to earlier lines.
                                                                decAllocatedPrc = decAllocatedPrc + GetCumulativePrice(prcSearch.QtyBreaks, decCumulativeDeliveryRevExtra, decCalcWeight, strExplanationResult)
                                                            Else
                                                                decAllocatedPrc = decAllocatedPrc + gcmlFunction.RoundNumber(decCalcWeight * prcSearch.VariableValue + decFixedAmtPortion + decMinimumAmtPortion, -1)
                                                            End If
                                                            ' Only main-code lines without a subtotal override
                                                            ' advance the running weight.
                                                            decCumulativeDeliveryRevExtra = decCumulativeDeliveryRevExtra + decCalcWeight
                                                        End If
                                                    End If
                                                    'Price MUST be populated elsewhere
                                                Case Else
                                                    'fail here
                                                    SetConsignmentLinesFailedWeightPricing(typConsignment, prcSearch, typLineChargeDetail, sErrorMessage, typConsignmentLines, typMainPricingCode)
                                                    ' As in the cubic branch, a failed search ends the
                                                    ' method for any code.
                                                    Exit Sub
                                            End Select
                                    End Select

                                    ' Only a search that resolved to the main pricing code writes
                                    ' the line's price. A result for any other code is turned into
                                    ' an extra charge below.
                                    If prcSearch.PricingCodeID = typMainPricingCode.prmPricingCode.ID Then
                                        'The pricing was found and applied
                                        conLine.PricedOK = TrueFalseErrorType.True
                                        ' The rate and fixed value are stored on the shared
                                        ' line-charge detail, so each priced line overwrites the
                                        ' previous one and the last line's values remain.
                                        typLineChargeDetail.ChargeRate = CDec(prcSearch.VariableValue)
                                        typLineChargeDetail.ChargeFixedAmt = CDec(prcSearch.FixedValue)
                                        If .OverrideSubTotal = YesNoType.No AndAlso ._ChargeOverrideSubtotal = YesNoType.No Then
                                            'Line minimum for PU
                                            If CDbl(decAllocatedPrc) < prcSearch.MinimumValue And Not _typCalc.bApplyMinToWhole Then
                                                decAllocatedPrc = CDec(prcSearch.MinimumValue)
                                                typLineChargeDetail.MinChargeAmt = CDec(prcSearch.MinimumValue)
                                            ElseIf CDbl(decAllocatedPrc) < prcSearch.MinimumValue And _typCalc.bApplyMinToWhole Then
                                                If _typCalc.decDocumentMinimum < prcSearch.MinimumValue Then
                                                    _typCalc.iMinAtLine = intLine
                                                    _typCalc.decDocumentMinimum = CDec(prcSearch.MinimumValue)
                                                    _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                End If
                                            End If
                                        End If

                                        ' The search explanation is appended first, then the
                                        ' method description, the reciprocal messages and the
                                        ' fixed and minimum breakdown, in that order.
                                        strAssociated = prcSearch.ExplainSearchSuccess(_typConnection)
                                        If Not strAssociated = "" Then
                                            conLine.CalcDescription.AppendLine(strAssociated)
                                        End If

                                        Dim strCalcDescription As String = String.Empty
                                        Select Case eMethod
                                            Case ePricingCalculationMethod.ItemWeightBreak
                                                If bCumulative = True Then
                                                    strCalcDescription = $"Item by Weight break based cumulative calculation using ({_sCubicUOM}) {strExplanationResult}"
                                                Else
                                                    ' The flat item-break text shows the line's
                                                    ' first-pass charged weight in the display unit.
                                                    If _bUseTonnesForWeightCalculation Then
                                                        decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                    Else
                                                        decWeightConversion = typLineCharge.ChargedWeight
                                                    End If
                                                    strCalcDescription = $"Item by Weight break based calculation using {FormQty(decWeightConversion)} {_sCubicUOM}"
                                                End If
                                                conLine.CalcDescription.AppendLine(strCalcDescription)

                                            Case ePricingCalculationMethod.CubicBased
                                                If bCumulative = True Then
                                                    strCalcDescription = $"Cumulative Cubic volume calculation using (m3) {strExplanationResult}"
                                                Else
                                                    strCalcDescription = $"Cubic volume calculation using {FormQty(CDec(conLine.Metrics.Cubic))} m3"
                                                End If
                                                ' When the line's cubic differs from the total used
                                                ' for the search, the text says the rate came from
                                                ' the total. Any capping shows as 'Only charged
                                                ' for'.
                                                If Not conLine.Metrics.Cubic = CDbl(dtVolumeTotal) And Not bCumulative = True Then
                                                    strCalcDescription = strCalcDescription & $", Price attained using {FormQty(CDec(dtVolumeTotal))} m3"
                                                End If
                                                If CDbl(decCalcCubic) <> conLine.Metrics.Cubic Then strCalcDescription = strCalcDescription & $", Only charged for {FormQty(decCalcCubic)} m3"
                                                conLine.CalcDescription.AppendLine(strCalcDescription)
                                            Case Else
                                                If bCumulative = True Then
                                                    strCalcDescription = $"Weight based cumulative calculation using ({_sCubicUOM}) {strExplanationResult}"
                                                Else
                                                    If _bUseTonnesForWeightCalculation Then
                                                        decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                    Else
                                                        decWeightConversion = typLineCharge.ChargedWeight
                                                    End If
                                                    strCalcDescription = $"Weight based calculation using {FormQty(decWeightConversion)} {_sCubicUOM}"
                                                End If

                                                If _bUseTonnesForWeightCalculation Then
                                                    decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                Else
                                                    decWeightConversion = typLineCharge.ChargedWeight
                                                End If
                                                Select Case _eOverallMethod
                                                    Case enumConOverallPricingMethod.ByConsignmentProduct, enumConOverallPricingMethod.ByConsignmentProductThenLine, enumConOverallPricingMethod.ByConsignmentWeight, enumConOverallPricingMethod.ByConsignmentWeightThenLine, enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight
                                                        ' For consignment-level methods, a line weight that
                                                        ' differs from the overall total gets a note that
                                                        ' the rate was found with the total, for example a
                                                        ' 0.2 line in a 0.8 consignment.
                                                        If decWeightConversion <> dtWeightTotal And Not bCumulative = True Then
                                                            strCalcDescription = strCalcDescription & $", Pricing rate found using overall total of {FormQty(dtWeightTotal)} {_sCubicUOM}"
                                                        End If
                                                End Select

                                                ' decCalcWeight differs from the line's weight only
                                                ' when capping cut it down, and that cut is reported
                                                ' here.
                                                If decCalcWeight <> decWeightConversion Then strCalcDescription = strCalcDescription & $", Only charged for {FormQty(decCalcWeight)} {_sCubicUOM}"
                                                conLine.CalcDescription.AppendLine(strCalcDescription)
                                        End Select


                                        ' Reciprocal messages come after the calculation text and
                                        ' before the breakdown, and only for main-code results.
                                        SetConsignmentReciprocalMessages(prcSearch, conLine, typMainPricingCode, False)

                                        ' Cumulative lines get only the fixed and minimum
                                        ' breakdown, since the rate detail is already in the
                                        ' cumulative explanation.
                                        If bCumulative Then ' only show cum messages (perhaps describe in what part of pricing what was found
                                            strCalcDescription = ""
                                            If eMethod = ePricingCalculationMethod.CubicBased Then

                                                If prcSearch.FixedValue > 0 Then
                                                    strCalcDescription = $"Fixed value {FormCurrency(CDec(prcSearch.FixedValue))}, "
                                                    ' The ratio is shown only when more than one line is
                                                    ' left for weight pricing.
                                                    If iLeft > 1 Then
                                                        strCalcDescription = strCalcDescription & $"Portion by ratio of {conLine.Metrics.Cubic}/{dtVolumeTotal} = {FormCurrency(decFixedAmtPortion)}, "
                                                    End If

                                                End If
                                                If decMinimumAmtPortion > 0 Then
                                                    strCalcDescription = strCalcDescription & $"Minimum fee {FormCurrency(CDec(prcSearch.MinimumValue))}"
                                                    If iLeft > 1 Then
                                                        strCalcDescription = strCalcDescription & $"Portion by ratio of {conLine.Metrics.Cubic}/{dtVolumeTotal} = {FormCurrency(decMinimumAmtPortion)}"
                                                    End If
                                                End If
                                            Else
                                                If prcSearch.FixedValue > 0 Then
                                                    strCalcDescription = $"Fixed value {FormCurrency(CDec(prcSearch.FixedValue))}, "
                                                    If iLeft > 1 Then
                                                        If _bUseTonnesForWeightCalculation Then
                                                            decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                        Else
                                                            decWeightConversion = typLineCharge.ChargedWeight
                                                        End If
                                                        strCalcDescription = strCalcDescription & $"Portion by ratio of {decWeightConversion}/{dtWeightTotal} = {FormCurrency(decFixedAmtPortion)}, "
                                                    End If
                                                End If
                                                If decMinimumAmtPortion > 0 Then
                                                    strCalcDescription = strCalcDescription & $"Minimum fee {FormCurrency(CDec(prcSearch.MinimumValue))}"
                                                    If iLeft > 1 Then
                                                        If _bUseTonnesForWeightCalculation Then
                                                            decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                        Else
                                                            decWeightConversion = typLineCharge.ChargedWeight
                                                        End If
                                                        strCalcDescription = strCalcDescription & $"Portion by ratio of {decWeightConversion}/{dtWeightTotal} = {FormCurrency(decMinimumAmtPortion)}"
                                                    End If
                                                End If
                                            End If
                                            conLine.CalcDescription.AppendLine(strCalcDescription)
                                        Else
                                            ' Flat lines get the fixed share, then the rate with
                                            ' the resulting line price, then any minimum share.
                                            strCalcDescription = ""
                                            Select Case eMethod
                                                Case ePricingCalculationMethod.ItemWeightBreak
                                                    If prcSearch.FixedValue > 0 Then
                                                        strCalcDescription = $"Fixed value {FormCurrency(CDec(prcSearch.FixedValue))}, "
                                                        If iLeft > 1 Then
                                                            If _bUseTonnesForWeightCalculation Then
                                                                decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                            Else
                                                                decWeightConversion = typLineCharge.ChargedWeight
                                                            End If
                                                            strCalcDescription = strCalcDescription & $"Portion by ratio of {decWeightConversion}/{dtWeightTotal} = {FormCurrency(decFixedAmtPortion)}, "
                                                        End If
                                                    End If
                                                    ' decAllocatedPrc here is the final line amount,
                                                    ' after any per-line minimum raise.
                                                    strCalcDescription = strCalcDescription & $"Rated at {FormCurrency(CDec(prcSearch.VariableValue))} per unit = {FormCurrency(decAllocatedPrc)}"
                                                    If decMinimumAmtPortion > 0 Then
                                                        strCalcDescription = strCalcDescription & $", Minimum fee {FormCurrency(CDec(prcSearch.MinimumValue))}"
                                                        If iLeft > 1 Then
                                                            If _bUseTonnesForWeightCalculation Then
                                                                decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                            Else
                                                                decWeightConversion = typLineCharge.ChargedWeight
                                                            End If
                                                            strCalcDescription = strCalcDescription & $"Portion by ratio of {decWeightConversion}/{dtWeightTotal} = {FormCurrency(decMinimumAmtPortion)}"
                                                        End If
                                                    End If
                                                Case ePricingCalculationMethod.CubicBased
                                                    If prcSearch.FixedValue > 0 Then
                                                        strCalcDescription = $"Fixed value {FormCurrency(CDec(prcSearch.FixedValue))}, "
                                                        If iLeft > 1 Then
                                                            strCalcDescription = strCalcDescription & $"Portion by ratio of {conLine.Metrics.Cubic}/{dtVolumeTotal} = {FormCurrency(decFixedAmtPortion)}, "
                                                        End If
                                                    End If
                                                    strCalcDescription = strCalcDescription & $"Rated at {FormCurrency(CDec(prcSearch.VariableValue))} per m3 = {FormCurrency(decAllocatedPrc)}"
                                                    If decMinimumAmtPortion > 0 Then
                                                        strCalcDescription = strCalcDescription & $", Minimum fee {FormCurrency(CDec(prcSearch.MinimumValue))}"
                                                        If iLeft > 1 Then
                                                            strCalcDescription = strCalcDescription & $"Portion by ratio of {conLine.Metrics.Cubic}/{dtVolumeTotal} = {FormCurrency(decMinimumAmtPortion)}"
                                                        End If
                                                    End If
                                                Case Else
                                                    If prcSearch.FixedValue > 0 Then
                                                        strCalcDescription = $"Fixed value {FormCurrency(CDec(prcSearch.FixedValue))}, "
                                                        If iLeft > 1 Then
                                                            If _bUseTonnesForWeightCalculation Then
                                                                decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                            Else
                                                                decWeightConversion = typLineCharge.ChargedWeight
                                                            End If
                                                            strCalcDescription = strCalcDescription & $"Portion by ratio of {decWeightConversion}/{dtWeightTotal} = {FormCurrency(decFixedAmtPortion)}, "
                                                        End If
                                                    End If
                                                    If _bUseTonnesForWeightCalculation Then
                                                        decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                    Else
                                                        decWeightConversion = typLineCharge.ChargedWeight
                                                    End If
                                                    strCalcDescription = strCalcDescription & $"Rated at {FormCurrency(CDec(prcSearch.VariableValue))} per {FormQty(decWeightConversion)} {_sCubicUOM} = {FormCurrency(decAllocatedPrc)}"
                                                    If decMinimumAmtPortion > 0 Then
                                                        strCalcDescription = strCalcDescription & $", Minimum fee {FormCurrency(CDec(prcSearch.MinimumValue))}"
                                                        If iLeft > 1 Then
                                                            If _bUseTonnesForWeightCalculation Then
                                                                decWeightConversion = typLineCharge.ChargedWeight / 1000
                                                            Else
                                                                decWeightConversion = typLineCharge.ChargedWeight
                                                            End If
                                                            strCalcDescription = strCalcDescription & $"Portion by ratio of {decWeightConversion}/{dtWeightTotal} = {FormCurrency(decMinimumAmtPortion)}"
                                                        End If
                                                    End If
                                            End Select
                                            conLine.CalcDescription.AppendLine(strCalcDescription)
                                        End If
                                        ' The line total is replaced rather than added to, and tax
                                        ' is set to zero. The same amount is added to
                                        ' TotalWeightPrice, which the reset at the start keeps
                                        ' from doubling.
                                        conLine.LineTotal = decAllocatedPrc
                                        conLine.LineTax = 0
                                        _typCalc.TotalWeightPrice += decAllocatedPrc
                                    Else
                                        'Add the pricing for the associated pricing rate if it exists
                                        'Gather the relevename total for this pricing code and then fill the consignment extra charge Object.
                                        'This is to be returned as an extra charge object because there is no allocation method by weight for this extra charge.
                                        Dim decRevenueTotal As Decimal = CType(prcSearch.SearchQuantity, Decimal)
                                        Dim intExtraChargeLine As Integer
                                        If glAssocExtraCharges.ContainsKey(prcSearch.PricingCodeID) = True And _eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine Then
                                            'If the pricing code is not the main pricing code and the line is in a line method then do from here
                                            decRevenueTotal = CType(decRevenueTotal + glAssocExtraCharges.Item(prcSearch.PricingCodeID).Quantity, Decimal)
                                        End If
                                        ' The returned extra charge line position is then used to
                                        ' mark the line required. Unless that line was overridden,
                                        ' its quantity is set and its total becomes quantity times
                                        ' rate.
                                        If clsTransportPricingCommon.EnsureExtraChargeAdded(_typConnection, typConsignment, _prcCode, prcSearch, decRevenueTotal, intExtraChargeLine, True) = True Then
                                            typConsignment.ExtraChargeLines(intExtraChargeLine)._ChargeRequired = True
                                            'Only adjust the rev or cos values of the extra charge line if the extra charge has not been overridden. In this case an override means that the override value has been inserted on the extra charge line
                                            If typConsignment.ExtraChargeLines(intExtraChargeLine).Override = YesNoType.No Then
                                                typConsignment.ExtraChargeLines(intExtraChargeLine).Quantity = CDbl(decRevenueTotal)
                                                typConsignment.ExtraChargeLines(intExtraChargeLine).Total = typConsignment.ExtraChargeLines(intExtraChargeLine).Quantity * typConsignment.ExtraChargeLines(intExtraChargeLine).Rate
                                            End If
                                            ' The pricing result description is appended for each
                                            ' line priced under this code.
                                            typConsignment.ExtraChargeLines(intExtraChargeLine)._PriceMessage.Append(prcSearch.PricingResultDescription)
                                            ' The first line for a code registers its extra
                                            ' charge; later lines find it by the pricing code ID.
                                            If Not glAssocExtraCharges.ContainsKey(prcSearch.PricingCodeID) Then
                                                glAssocExtraCharges.Add(prcSearch.PricingCodeID, typConsignment.ExtraChargeLines(intExtraChargeLine))
                                            End If
                                        End If

                                    End If
                                End If
' Target of the skip for lines that have items but no metrics; execution goes straight on to the
' next line.
skipToNextConignmentLine:
                            Next

                        ' When the search itself fails, only the main code triggers the failure
                        ' routine. Unlike the per-line failures, this does not leave the method,
                        ' so associated codes are still tried and PricedOK is still worked out.
                        Case Else
                            If _prcCode Is typMainPricingCode Then
                                SetConsignmentLinesFailedWeightPricing(typConsignment, prcSearch, typLineChargeDetail, sErrorMessage, typConsignmentLines, typMainPricingCode)
                            End If
                    End Select
                Next

                ' The consignment's PricedOK is set from whatever AllConsignmentLinesPricedOK
                ' reports for its lines. Any earlier Exit Sub skips this step.
                .PricedOK = AllConsignmentLinesPricedOK(typConsignment)

            End With
        Catch ex As Exception
            ' The current method's name is passed along with the exception, and the error is not
            ' raised again.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
End Namespace
