' Works out the search quantity used to look up quantity-break prices for general freight, and
' prices pallet lines from their own rates. GetOverallWeightType decides whether a consignment, or
' one chargeable commodity in it, is charged by cubic weight or dead weight, and
' GetPricingBreakQty uses that in the consignment-weight pricing modes. GetPricingBreakQty first
' runs a pricing search. Only when that search succeeds does it replace the search quantity with
' items, weight, weight per item or cubic, according to the overall pricing method and the
' calculation method the pricing returned. CalculatePalletCharges walks lines without a chargeable
' commodity, prices those with a pallet unit of measure, and adds them to the shared calculation
' state. In all three methods, exceptions go to the connection's error handler instead of being
' raised.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports DBStructure
Imports ICS_DX_Controls
Imports ICS_Enums
Imports ICSGrid
Imports Mod_Common
Imports Print_Preview
Imports AdvancedSearch

Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight
Implements IConsignmentPricingInterface

  ''' <summary>
  ''' Returns ByCubicWeight only when cubic volume times the conversion unit is strictly greater
  ''' than dead weight; a tie gives ByDeadWeight, and an exception gives Undefined. Example: 2 cubic
  ''' at 250 per cubic is 500 against 400 dead weight, so ByCubicWeight.
  ''' </summary>
  Public Function GetOverallWeightType(ByRef typConsignment As cls_TMS_Consignment, typMainPricingCode As clsNewPricingCodeVariables, Optional lChargableCommodityID As Long = -1) As enumOverallWeightCalulationType

    Try

      If lChargableCommodityID = -1 Then
        If ((typConsignment.GetTotalCubic() * GetCubicConversionUnit(typConsignment, 0, typMainPricingCode)) > typConsignment.GetTotalWeight()) Then
          Return enumOverallWeightCalulationType.ByCubicWeight
        Else
          Return enumOverallWeightCalulationType.ByDeadWeight

        End If

      Else

        If ((typConsignment.GetTotalCubic(lChargableCommodityID) * GetCubicConversionUnit(typConsignment, 0, typMainPricingCode)) > typConsignment.GetTotalWeight(, , lChargableCommodityID)) Then
          Return enumOverallWeightCalulationType.ByCubicWeight
        Else
          Return enumOverallWeightCalulationType.ByDeadWeight

        End If
      End If
    Catch Ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try
    ' Reached only after an exception has been logged, since both branches return.
    Return enumOverallWeightCalulationType.Undefined

  End Function

  ''' <summary>
  ''' Sets typPricingSearch.SearchQuantity for a pricing lookup and returns the result of the first
  ''' pricing search, not of the later per-commodity searches. Callers read the search object
  ''' afterwards, which is why it is passed ByRef.
  ''' </summary>
  Private Function GetPricingBreakQty(ByVal eMethod As enumConOverallPricingMethod,
                                      ByVal typConsignment As cls_TMS_Consignment,
                                      ByVal lThisConLine As Long,
                                      ByVal typPricingCode As clsNewPricingCodeVariables,
                                      ByRef typPricingSearch As cls_PricingSearch,
                                      ByVal decLineQty As Decimal,
                                      typMainPricingCode As clsNewPricingCodeVariables) As DBConnector.TrueFalseErrorType

    Dim typThisConLine As cls_TMS_ConsignmentLine
    Dim iMethod As ePricingCalculationMethod
    Dim eOverallWeightMode As enumOverallWeightCalulationType
    Dim typThisCommodity As cls_ConsignmentLineCommodityChargeDetail
    Dim decWeight As Decimal, decQty As Decimal
    Dim decTotalCubic As Decimal
    Dim decTotalCubicWeight As Decimal
    Dim lLoop As Integer
    Dim decCubicConversionUnit As Decimal
    Dim MethodForCommodity As New Dictionary(Of Long, ePricingCalculationMethod) ' Dictionary to hold the calculation method being used for each commodity - used for ByConsignmentWeightThenProductWeight
    Dim iType As DBConnector.TrueFalseErrorType

    Try

      typThisConLine = typConsignment.ConsignmentLines(lThisConLine)
      'default search qty to consignment line qty
      typPricingSearch.SearchQuantity = decLineQty
      decQty = decLineQty
      decWeight = decLineQty

      ' This first search runs on the raw line quantity so that the calculation method can be read
      ' from its feedback below; every break-quantity choice depends on it.
      iType = typPricingCode.SearchPricingValues(typPricingSearch, True, True)

      If iType <> DBConnector.TrueFalseErrorType.True Then
        'if pricing ain't found, don't even bother trying to find a quantity break - return here
        Return iType
      End If

      ' Used only in the consignment-weight branch, and only when the overall method is
      ' ByConsignmentWeight.
      eOverallWeightMode = GetOverallWeightType(typConsignment, typMainPricingCode)
      ' An undefined calculation method falls back to item based, so the search keeps the item
      ' count.
      iMethod = typPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
      If iMethod = ePricingCalculationMethod.Undefined Then
        iMethod = ePricingCalculationMethod.ItemBased
      End If

      Select Case eMethod

        Case enumConOverallPricingMethod.ByConsignmentLine

          decWeight = 0
          ' Cubic weight replaces dead weight only when strictly larger. Example: 0.5 cubic at 250
          ' gives 125 against 100 dead weight, so 125 is searched.
          decCubicConversionUnit = GetCubicConversionUnit(typConsignment, lThisConLine, typMainPricingCode)

          ' only give the cubic weight if bigger than item weight.
          If (typConsignment.ConsignmentLines(lThisConLine).Metrics.Cubic * decCubicConversionUnit > typConsignment.ConsignmentLines(lThisConLine).Metrics.Weight) Then
            decWeight = typConsignment.ConsignmentLines(lThisConLine).Metrics.Cubic * decCubicConversionUnit
          Else
            decWeight = typConsignment.ConsignmentLines(lThisConLine).Metrics.Weight
          End If

          Select Case iMethod

            Case ePricingCalculationMethod.WeightBased

              ' When tonnes are configured, the weight is divided by 1000 so breaks are matched in
              ' tonnes rather than the raw weight unit.
              If _bUseTonnesForWeightCalculation = True Then
                decWeight /= 1000
              End If
              typPricingSearch.SearchQuantity = decWeight

            Case ePricingCalculationMethod.ItemBased
              'done at start of sub
              typPricingSearch.SearchQuantity = decQty

            Case ePricingCalculationMethod.ItemWeightBreak

              If _bUseTonnesForWeightCalculation = True Then
                decWeight /= 1000
              End If

              ' Searches on the average weight per item; with zero items the whole weight is used,
              ' which avoids dividing by zero. Example: 600 over 3 items searches 200.
              If decQty > 0 Then
                typPricingSearch.SearchQuantity = decWeight / decQty

              Else
                typPricingSearch.SearchQuantity = decWeight
              End If

            ' Cubic-based searches use the raw line cubic, not cubic weight.
            Case ePricingCalculationMethod.CubicBased
              typPricingSearch.SearchQuantity = typConsignment.ConsignmentLines(lThisConLine).Metrics.Cubic

          End Select

        ' Totals are summed across every consignment line that maps to the same chargeable
        ' commodity as this line, so lines sharing a product are priced on one combined break
        ' quantity.
        Case enumConOverallPricingMethod.ByConsignmentProduct, enumConOverallPricingMethod.ByConsignmentProductThenLine
          'search should be load by either serial total item, or seaerch quantity by total weight of line, dpending on the

          typThisCommodity = clsCommodityFunction.GetChargeableCommodity(typThisConLine.CommodityID, typThisConLine._CommodityCode, _typConnection, _typCommodityVar)

          decQty = 0
          decWeight = 0
          lLoop = 0
          decTotalCubic = 0

          For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines

            If clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, typLine._CommodityCode, _typConnection, _typCommodityVar).ChargeableCommodityID = typThisCommodity.ChargeableCommodityID Then

              decQty += typLine.Metrics.Items
              decTotalCubic += typLine.Metrics.Cubic

              ' lLoop counts every line, matching or not, so it stays the position of typLine when
              ' the per-line conversion unit is fetched.
              decCubicConversionUnit = GetCubicConversionUnit(typConsignment, lLoop, typMainPricingCode)

              ' Each matching line has its CubicWeight stored as a side effect.
              typLine.CubicWeight = decCubicConversionUnit * typLine.Metrics.Cubic

              ' With this setting, cubic weight and dead weight are summed separately and the
              ' larger total wins; otherwise each line adds its own larger value. Example: lines
              ' of 250 cubic/100 dead and 50 cubic/300 dead give 550 summed per line, but max(300,
              ' 400) = 400 by totals.
              If _bSumByTotalCubicOrDead = True Then

                decTotalCubicWeight += typLine.Metrics.Cubic * decCubicConversionUnit
                decWeight += typLine.Metrics.Weight

              Else

                ' only give the cubic weight if bigger than item weight.
                If (typLine.Metrics.Cubic * decCubicConversionUnit > typLine.Metrics.Weight) Then
                  decWeight += typLine.Metrics.Cubic * decCubicConversionUnit
                Else
                  decWeight += typLine.Metrics.Weight
                End If

              End If

            End If

            lLoop += 1

          Next

          If _bSumByTotalCubicOrDead AndAlso decTotalCubicWeight > decWeight Then
            decWeight = decTotalCubicWeight
          End If

          Select Case iMethod

            Case ePricingCalculationMethod.WeightBased

              If _bUseTonnesForWeightCalculation = True Then
                decWeight /= 1000
              End If
              typPricingSearch.SearchQuantity = decWeight

            Case ePricingCalculationMethod.ItemBased
              typPricingSearch.SearchQuantity = decQty

            Case ePricingCalculationMethod.ItemWeightBreak

              If _bUseTonnesForWeightCalculation = True Then
                decWeight /= 1000
              End If
              ' Same weight-per-item rule as the single-line case, applied to the commodity
              ' totals.
              If decQty > 0 Then
                typPricingSearch.SearchQuantity = decWeight / decQty

              Else
                typPricingSearch.SearchQuantity = decWeight
              End If

            Case ePricingCalculationMethod.CubicBased
              typPricingSearch.SearchQuantity = decTotalCubic

          End Select

        ' For weight-based methods, weight is gathered from lines of every commodity whose own
        ' method is also weight based. For other methods, only this commodity's items and cubic
        ' are counted.
        Case enumConOverallPricingMethod.ByConsignmentWeight, enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight, enumConOverallPricingMethod.ByConsignmentWeightThenLine
          'whether there is one overall price for element or whether the element pricing is made up of many lines, we pick up for all commodity apart from pallets
          typThisCommodity = clsCommodityFunction.GetChargeableCommodity(typThisConLine.CommodityID, typThisConLine._CommodityCode, _typConnection, _typCommodityVar)

          decQty = 0
          decWeight = 0
          lLoop = 0
          decTotalCubic = 0

          For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines

            Dim typnextChargeableCommodity As cls_ConsignmentLineCommodityChargeDetail = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, typLine._CommodityCode, _typConnection, _typCommodityVar)

            Dim decCubicConversionUnit2 As Decimal

            ' Item-based and cubic-based methods go straight to the ElseIf at the end of the loop
            ' body.
            If iMethod = ePricingCalculationMethod.WeightBased Or iMethod = ePricingCalculationMethod.ItemWeightBreak Then

              Dim iMethod2 As ePricingCalculationMethod

              ' Lines of this line's commodity use the method already found and record it on the
              ' line.
              If typnextChargeableCommodity.ChargeableCommodityID = typThisCommodity.ChargeableCommodityID Then
                iMethod2 = iMethod
                typLine._CalculationMethod = iMethod2
              Else

                ' Other commodities reuse the method cached on the line, then the per-call
                ' dictionary. Only if both are empty is a fresh search run, with the product table
                ' switched to that commodity.
                iMethod2 = CType(typLine._CalculationMethod, ePricingCalculationMethod)

                If iMethod2 = -1 Then   ' -1 = Not fetched yet
                  If MethodForCommodity.ContainsKey(typnextChargeableCommodity.ChargeableCommodityID) Then
                    iMethod2 = MethodForCommodity.Item(typnextChargeableCommodity.ChargeableCommodityID)
                    typLine._CalculationMethod = iMethod2
                  Else
                    ' This reuses typPricingCode and typPricingSearch, overwriting their product
                    ' table and search values; both are restored after the loop.
                    typPricingCode.SetPricingTableID(enumPricingTableType.Product, typnextChargeableCommodity.ChargeableCommodityID)
                    typPricingCode.AssignToPricingSearch(typPricingSearch)
                    typPricingCode.SearchPricingValues(typPricingSearch, True, True)
                    iMethod2 = typPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                    MethodForCommodity.Add(typnextChargeableCommodity.ChargeableCommodityID, iMethod2)
                    typLine._CalculationMethod = iMethod2
                  End If
                End If
              End If


              ' As before, an undefined method counts as item based, so that commodity adds cubic
              ' but no weight.
              If iMethod2 = ePricingCalculationMethod.Undefined Then
                iMethod2 = ePricingCalculationMethod.ItemBased
              End If

              If iMethod2 = ePricingCalculationMethod.WeightBased Or iMethod2 = ePricingCalculationMethod.ItemWeightBreak Then

                decCubicConversionUnit2 = GetCubicConversionUnit(typConsignment, lLoop, typMainPricingCode)

                ' Branches on the _eOverallMethod field, not on the eMethod argument.
                Select Case _eOverallMethod
                  Case enumConOverallPricingMethod.ByConsignmentWeight

                    ' ByConsignmentWeight applies one mode to every line, chosen from the
                    ' consignment totals: either all dead weight or all cubic weight. Undefined,
                    ' which occurs when that check failed, falls back to each line's larger value.
                    Select Case eOverallWeightMode
                      Case enumOverallWeightCalulationType.ByDeadWeight

                        decWeight += typLine.Metrics.Weight

                      Case enumOverallWeightCalulationType.ByCubicWeight

                        decWeight += typLine.Metrics.Cubic * decCubicConversionUnit2

                      Case Else

                        If (typLine.Metrics.Cubic * decCubicConversionUnit2 > typLine.Metrics.Weight) Then
                          decWeight += typLine.Metrics.Cubic * decCubicConversionUnit2
                        Else
                          decWeight += typLine.Metrics.Weight
                        End If


                    End Select

                  ' The other weight modes take each line's larger value of cubic weight and dead
                  ' weight.
                  Case enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight, enumConOverallPricingMethod.ByConsignmentWeightThenLine

                    If (typLine.Metrics.Cubic * decCubicConversionUnit2 > typLine.Metrics.Weight) Then
                      decWeight += typLine.Metrics.Cubic * decCubicConversionUnit2
                    Else
                      decWeight += typLine.Metrics.Weight
                    End If

                  Case Else

                    If (typLine.Metrics.Cubic * decCubicConversionUnit2 > typLine.Metrics.Weight) Then
                      decWeight += typLine.Metrics.Cubic * decCubicConversionUnit2
                    Else
                      decWeight += typLine.Metrics.Weight
                    End If

                End Select
                ' Cubic is added for every line that reaches this point, whether or not its method
                ' is weight based.
                decTotalCubic += typLine.Metrics.Cubic

              Else

                decTotalCubic += typLine.Metrics.Cubic

              End If

            ElseIf typnextChargeableCommodity.ChargeableCommodityID = typThisCommodity.ChargeableCommodityID Then

              ' When the main method is not weight based, only this commodity's items and cubic
              ' are counted.
              decQty += typLine.Metrics.Items
              decTotalCubic += typLine.Metrics.Cubic
            End If

            lLoop += 1

          Next
          ' Restores the product table and search values to this line's commodity, since the loop
          ' may have pointed them at other commodities.
          typPricingCode.SetPricingTableID(enumPricingTableType.Product, typThisCommodity.ChargeableCommodityID)
          typPricingCode.AssignToPricingSearch(typPricingSearch)
          Select Case iMethod

            Case ePricingCalculationMethod.WeightBased

              If _bUseTonnesForWeightCalculation = True Then
                decWeight /= 1000
              End If
              typPricingSearch.SearchQuantity = decWeight

            Case ePricingCalculationMethod.ItemBased
              typPricingSearch.SearchQuantity = decQty

            ' Unlike the line and product branches, ItemWeightBreak here searches on the total
            ' weight rather than weight per item.
            Case ePricingCalculationMethod.ItemWeightBreak

              If _bUseTonnesForWeightCalculation = True Then
                decWeight /= 1000
              End If
              typPricingSearch.SearchQuantity = decWeight

            Case ePricingCalculationMethod.CubicBased
              typPricingSearch.SearchQuantity = decTotalCubic

          End Select

      End Select

    Catch Ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try

    ' After an exception, this returns whatever value iType held when the exception was thrown.
    Return iType

  End Function


  ''' <summary>
  ''' Prices lines without a chargeable commodity whose pallet type is one of two pallet pricing
  ''' layouts. It writes line totals, descriptions and success flags, and adds each price to
  ''' _typCalc.TotalPalletCharges.
  ''' </summary>
  Private Sub CalculatePalletCharges(ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, _
                                     ByVal typConsignment As cls_TMS_Consignment, _
                                     ByRef sErrorMessage As String,
                                     ByVal typMainPricingCode As clsNewPricingCodeVariables)

    Dim typPallets As List(Of cls_TMS_ConsignmentLine)
    Dim typLine As cls_TMS_ConsignmentLine
    Dim pSearch As cls_PricingSearch
    Dim decPallets As Decimal
    Dim decPrice As Decimal
    Dim eUOMType As DBStructure.eUOMType
    Dim decFlatBreak As Decimal
    Dim sFlatExplain As String = ""
    Dim lPricingItem As Long

    Dim iReturn As DBConnector.TrueFalseErrorType

    Try


      ' Reset first so the total reflects only this call, including when the method exits early.
      _typCalc.TotalPalletCharges = 0

      'different approach - start with the overall list of commodities, and find if any of them have pallets
      Dim lNumNonPalletCommodities As Integer = (From CommodityDetail In typLineChargeDetail._CommodityDetail Where CommodityDetail.Value.ChargeableCommodityID > 0).ToList.Count

      'if number of commodities matches number of consignment lines, then there are no pallets at all
      If lNumNonPalletCommodities = typConsignment.ConsignmentLines.Count Then
        ' Exits when the count of commodity details with a chargeable commodity equals the number
        ' of consignment lines.
        Exit Sub
      End If

      'otherwise, there may well be some pallets there, but we need to filter out lines from the consignment, that are già accounted for by a non-pallet commodity
      Dim lPalletLines = typConsignment.ConsignmentLines.Count - lNumNonPalletCommodities

      typPallets = (From VARIABLE In typConsignment.ConsignmentLines Select VARIABLE).ToList

      For Each typLine In typPallets

        ' The line's position is found with IndexOf and is used as the key for both the commodity
        ' detail and the consignment line.
        Dim iIndex As Integer = typPallets.IndexOf(typLine)

        'If costing is by commodity, then don't process pallets
        If (From CommodityDetail In typLineChargeDetail._CommodityDetail Where CommodityDetail.Value.ChargeableCommodityID > 0 _
              And CommodityDetail.Key = iIndex).ToList.Count > 0 Then
          ' Lines with a chargeable commodity are priced elsewhere and are skipped here.
          Continue For
        End If

        'work out if this should be calculated with a pallet type of rate

        Dim thisCommodityDetail = typLineChargeDetail._CommodityDetail(iIndex)

        decPallets = 0: decPrice = 0
        ' Returns the line's unit-of-measure type and fills decPallets by reference with the
        ' pallet count, which becomes the search quantity.
        eUOMType = clsTransportPricingCommon.GetPalletType(typConsignment, iIndex, decPallets, _typConnection)
        decFlatBreak = 0: sFlatExplain = ""
        With typConsignment.ConsignmentLines(iIndex)

          ' Only these two pallet types are priced; any other line is left unchanged.
          If eUOMType = DBStructure.eUOMType.Pallets_EUR_Pricing_Layout Or eUOMType = DBStructure.eUOMType.Pallets_Blackwood_ASL Then

            pSearch = typMainPricingCode.AssignValuesToPricingCode(typConsignment, iIndex)

            ' With auto charge item on, and the pricing code already holding a charge item table,
            ' the charge item is swapped for the one that matches the pallet type before the
            ' search.
            If _typCalc.AutoPricingChargeItem AndAlso typMainPricingCode.Contains(enumPricingTableType.ChargeItem) _
                AndAlso typMainPricingCode.GetPricingTableID(enumPricingTableType.ChargeItem, lPricingItem) Then

              typMainPricingCode.SetPricingTableID(enumPricingTableType.ChargeItem, clsTransportPricingCommon.GetPricingItemFromUOMType(eUOMType, _typConnection))

            End If


            ' Copies the pricing code, including any swapped charge item, into the search before
            ' the pallet quantity and consignment date are set on it.
            typMainPricingCode.AssignToPricingSearch(pSearch)

            pSearch.SearchQuantity = decPallets
            pSearch.SearchDate = typConsignment.Consignment_Date

            iReturn = typMainPricingCode.SearchPricingValues(pSearch, True, True)

            ' Whenever auto charge item is on, the charge item table is cleared so it does not
            ' carry into later lines; the search object is then re-synced to match.
            If _typCalc.AutoPricingChargeItem Then
              typMainPricingCode.SetPricingTableID(enumPricingTableType.ChargeItem, 0)
              typMainPricingCode.AssignToPricingSearch(pSearch)
            End If

            ' Any result other than True or False leaves the line with no price, description or
            ' flag.
            Select Case iReturn

              Case DBConnector.TrueFalseErrorType.False

                Dim sMessage As String = typMainPricingCode.ExplainSearchFailure(pSearch)
                If sMessage = "" Then
                  ' The pricing code is named only when more than one main pricing code is in
                  ' play.
                  typLine.CalcDescription.AppendLine("Pricing not found" & IIf(_lstMainPricingCodes.Count > 1, " for " & typMainPricingCode.prmPricingCode.Code, ""))

                Else
                  typLine.CalcDescription.AppendLine(sMessage)
                End If
                typLine.PricedOK = DBConnector.YesNoType.No

              Case DBConnector.TrueFalseErrorType.True

                typLine.CalcDescription.AppendLine(String.Format("Pallet based calculation using {0} Pallets", FormQty(decPallets)))

                With pSearch

                  ' The last break in list order whose QtyFrom is at or below the pallet count
                  ' wins. If no break qualifies, the values set by the search stay.
                  For iLoop As Integer = 0 To (.QtyBreaks.Count - 1)

                    If .QtyBreaks(iLoop).QtyFrom <= .SearchQuantity Then
                      .VariableValue = .QtyBreaks(iLoop).ValuePerUnit
                      .FixedValue = .QtyBreaks(iLoop).FixedValue
                      decFlatBreak = .QtyBreaks(iLoop).QtyFrom

                    End If

                  Next
                  ' Example: breaks from 0 at 10 and from 5 at 8, with 6 pallets, pick 8; a fixed
                  ' value of 20 then gives round(6 x 8 + 20) = 68.
                  decPrice = gcmlFunction.RoundNumber(decPallets * .VariableValue + .FixedValue)

                  If pSearch.FixedValue > 0 Then
                    sFlatExplain = String.Format(" + fixed value of {0}", FormCurrency(.FixedValue))
                  End If

                End With


                ' A winning break above zero is reported in the text, e.g. "where 6 above Qty 5";
                ' a break starting at zero uses the shorter wording.
                If decFlatBreak > 0 Then
                  typLine.CalcDescription.AppendLine(String.Format("Flat Price where {0} above Qty {1} ({2} x {3}){4} = {5}", _
                                                       FormQty(pSearch.SearchQuantity), FormQty(decFlatBreak), FormQty(decPallets), FormCurrency(pSearch.VariableValue), sFlatExplain, FormCurrency(decPrice)))
                Else

                  typLine.CalcDescription.AppendLine(String.Format("Flat Price ({0} x {1}){2} = {3}", _
                                                       FormQty(decPallets), FormCurrency(pSearch.VariableValue), sFlatExplain, FormCurrency(decPrice)))
                End If

                ' When the minimum applies to the whole document, only the highest pallet minimum
                ' and its line are recorded for later, and this line keeps its calculated price.
                ' Otherwise, the line price is raised to its own minimum.
                If _typCalc.bApplyMinToWhole = True Then

                  If _typCalc.decDocumentMinimum < pSearch.MinimumValue Then
                    _typCalc.decDocumentMinimum = pSearch.MinimumValue
                    _typCalc.iMinAtLine = iIndex
                    _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Pallet
                  End If
                Else
                  If (decPrice >= pSearch.MinimumValue) Then
                    'nothing to do here... price and minmium all good
                  Else
                    decPrice = pSearch.MinimumValue
                  End If
                End If

                typLine.LineTotal = decPrice
                _typCalc.TotalPalletCharges += decPrice
                typLine.PricedOK = DBConnector.YesNoType.Yes

                ' Marks the commodity detail so later steps know this line was charged as a
                ' pallet.
                thisCommodityDetail.ChargedAsPallet = True

            End Select
          End If

        End With
      Next

    Catch Ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
    End Try

  End Sub

End Class
End Namespace
