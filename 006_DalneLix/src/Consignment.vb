' Prices a consignment in place. It totals line weights and cubes, converts cube to a chargeable
' weight, and prices the line haul by the larger of actual and cubic weight. It then adds
' commodity prices, builds, prices and prunes the extra-charge rows, and works out tax and the
' grand total. Calculate drives the sequence. SetLinesInfo fills a cls_CalculationVariables that
' the weight charge and the dangerous-goods charge read, and a cls_ConsignmentLineChargeDetail
' that SetLineChargeDetail finally copies onto each line. Pricing lookup failures collect as text
' in one shared sErrorMessage, and each method except the constructor catches exceptions and
' passes them to the handler's Err_Handler instead of rethrowing.
Imports System.Windows.Forms
Imports DBStructure
Imports Pricing.Pricing_Common
Imports DBConnector.DBTable
Imports DBConnector
Imports Pricing
Imports ManageParameters
Imports Mod_Common
Imports clsConsignmentCosting = Pricing.clsConsignmentCosting
Imports cls_ConsignmentLineCommodityChargeDetail = Pricing.cls_ConsignmentLineCommodityChargeDetail
Imports cls_ConsignmentLineChargeDetail = Pricing.cls_ConsignmentLineChargeDetail
Imports CentralHandlerLibrary
Imports cls_CalculationVariables = Pricing.cls_CalculationVariables
Imports clsPricing = Pricing.clsPricing

''' <summary>
''' Overrides Calculate and GetCubicConversion of the Pricing.Consignment base. The constructor must
''' run before any pricing, because the lookups read the connection, pricing codes and parameter IDs
''' it loads.
''' </summary>
Public Class Consignment
	Inherits Pricing.Consignment

	''' <summary>
	''' Financial status ID stamped on each consignment that Calculate prices; it is found by
	''' searching CONSIGN_FIN_STATUS on its first numeric field.
	''' </summary>
	Private _lConsignFinancialStatusID_Price As Long
	''' <summary>
	''' Parameter ID that, when it equals the customer's DebtorPricingMethod, makes SetSubTotal and
	''' GetCommodityPrice add up quantity-break bands instead of applying one rate.
	''' </summary>
	Private _lDebtorPricingMethod_Cumulative As Long
	''' <summary>
	''' Parameter ID of the percentage calculation type. When a customer's DG or insurance charge
	''' type equals it, those extra charges become a percentage of the subtotals rather than a flat
	''' amount.
	''' </summary>
	Private _lPricingCalcType_Percentage As Long
	''' <summary>
	''' Supplies the cubic, weight and length charge-method IDs that GetCommodityChargeQty compares
	''' with each commodity's first numeric field.
	''' </summary>
	Private _typCommodityChargeMethod As clsCommodityChargeMethodVariables
	''' <summary>
	''' Commodity lookup used by GetCommodityChargeQty to read a commodity's charge method.
	''' </summary>
	Private _typCommodityVar As clsCommodityVariables
	''' <summary>
	''' Connection bundle (handler, database, multilingual messages, parameters) that every pricing
	''' lookup and error report in this class goes through.
	''' </summary>
	Private _typConnection As clsConnectionVars
	''' <summary>
	''' Pricing-code parameters (line haul, cubic, fuel levy, demurrage and the other extra
	''' charges). Their IDs, codes, descriptions and quantity-break flags feed each pricing search.
	''' </summary>
	Friend typPrcCodeVar As clsPricingCodeVariables
	''' <summary>
	''' Client preferences for the CONSIGNMENT area; they are read only in the constructor, to pick
	''' the pricing advice type.
	''' </summary>
	Private typConsignmentClientPref As clsDefaultValueVar

	''' <summary>
	''' Decides in Calculate whether pricing error text pops up on save, on calculate or on both;
	''' the status bar gets the text in every case.
	''' </summary>
	Private _ePricingAlertType As enumConsignmentPricingAdviceType

	''' <summary>
	''' Loads everything pricing needs once per instance: a parameter manager bound to the handler,
	''' the connection bundle built from it, the pricing-code and commodity helpers, three parameter
	''' IDs and the advice type.
	''' </summary>
	Public Sub New(ByVal chlHandler As Handler)
		MyBase.New(chlHandler)

		Dim prmParameters As New ManageParameters.clsManageParameters
		prmParameters.CentralHandler = chlHandler

		Me._typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

		Me.typConsignmentClientPref = New clsDefaultValueVar(Me._typConnection, "CONSIGNMENT")
		Me.typPrcCodeVar = New clsPricingCodeVariables
		' Initialise must follow construction and come before any pricing search, since the
		' searches read its parameters.
		Me.typPrcCodeVar.Initialise(Me._typConnection)
		Me._typCommodityChargeMethod = New clsCommodityChargeMethodVariables(Me._typConnection)
		Me._typCommodityVar = New clsCommodityVariables(Me._typConnection)

		Me._lDebtorPricingMethod_Cumulative = Me._typConnection.prmParameters.GetParamID("DEBTOR_PRICING_METHOD", ManageParameters.SearchParam_Types.Code, "CUMULATIVE", ManageParameters.SearchParam_SortByTypes.SortByDefault)
		Me._lPricingCalcType_Percentage = Me._typConnection.prmParameters.GetParamID("PRICE_CALC_TYPE", ManageParameters.SearchParam_Types.Code, "%", ManageParameters.SearchParam_SortByTypes.SortByDefault)
		' Val turns the returned ID into a number. This lookup matches NumField1 against 1 instead
		' of matching a code.
		Me._lConsignFinancialStatusID_Price = Val(Me._typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.SortByDefault))

		' The preference is stored as a parameter ID, and the NumField1 of that parameter's class
		' holds the enumConsignmentPricingAdviceType value. If that value matches no Case in
		' Calculate, no popup is shown and the error text goes only to the status bar.
		Dim lClientPricingAdviceType As Long = Val(Me.typConsignmentClientPref.GetValue("PRICING_ADVICE_TYPE", clsDefaultValueVar.EnumReturnValue.ID))
		Me._ePricingAlertType = CType(Me._typConnection.prmParameters.GetParamClass("CONSIGNMENT_PRICE_ADVICE_TYPE", lClientPricingAdviceType).NumField1, enumConsignmentPricingAdviceType)
	End Sub

	''' <summary>
	''' Copies the consignment-level charge detail onto each line after pricing. Every line gets the
	''' default tax ID. Non-commodity lines take the consignment-wide rate, fixed amount, minimum
	''' and charge method, with their own weight or cube as the quantity. Commodity lines take the
	''' per-line detail that SetLinesInfo recorded at the same index. Returns True only if the loop
	''' finishes without an exception.
	''' </summary>
	Private Function SetLineChargeDetail(ByRef typConsignment As cls_TMS_Consignment, ByVal typChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
		SetLineChargeDetail = False

		Try
			With typConsignment
				For lIndex As Integer = 0 To .ConsignmentLines.Length - 1
					With .ConsignmentLines(lIndex)
						.TaxID = typChargeDetail.TaxID
						' Lines with a commodity ID of zero or below are priced by the
						' consignment-wide line haul.
						If .CommodityID <= 0 Then
							' Calculate sets _ChargingByCubicWeight only when cubic weight beat
							' actual weight. The quantity is then cube times the cubic unit, e.g.
							' cube 0.4 with unit 250 gives 100. Quotes read the Qt fields and real
							' consignments the measured fields.
							If typChargeDetail._ChargingByCubicWeight Then
								If typConsignment._IsQuote Then
									.ChargeQuantity = CDec(.QtCubic * typChargeDetail._CubicUnit)
								Else
									.ChargeQuantity = CDec(.Cubic * typChargeDetail._CubicUnit)
								End If
							Else
								If typConsignment._IsQuote Then
									.ChargeQuantity = CDec(.QtWeight)
								Else
									.ChargeQuantity = CDec(.Weight)
								End If
							End If

							.ChargeRate = typChargeDetail.ChargeRate
							.ChargeFixedAmt = typChargeDetail.ChargeFixedAmt
							.MinChargeAmt = typChargeDetail.MinChargeAmt
							.ChargingMethodID = typChargeDetail.ChargeMethodID
							' LineTotal here is rate times quantity only; the fixed amount and the
							' minimum are stored on the line but not added into it.
							.LineTotal = .ChargeQuantity * .ChargeRate
						Else
							' Commodity lines are marked with the commodity charge item. If no
							' detail was recorded for this index, the line keeps its existing
							' quantity, rate and total.
							.ChargingMethodID = Me.typPrcCodeVar.lChargeItem_Commodity
							If Not IsNothing(typChargeDetail._CommodityDetail(lIndex)) Then
								.ChargeQuantity = typChargeDetail._CommodityDetail(lIndex).ChargeQty
								.ChargeRate = typChargeDetail._CommodityDetail(lIndex).ChargeRate
								.ChargeFixedAmt = typChargeDetail._CommodityDetail(lIndex).ChargeFixedAmt
								.MinChargeAmt = typChargeDetail._CommodityDetail(lIndex).MinChargeAmt
								.LineTotal = typChargeDetail._CommodityDetail(lIndex).LineTotal
							End If
						End If

						' Tax uses the default rate as a percentage, e.g. LineTotal 80 at rate 10
						' gives 8. It is worked out for every line, commodity or not, from
						' whatever LineTotal holds.
						.LineTax = .LineTotal * (clsTax.GetDefaultTaxRate(Me._typConnection) * 0.01)
					End With
				Next
			End With

			SetLineChargeDetail = True
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Entry point: prices typConsignment in place and returns the result of CalcExtraCharges, or
	''' False if an exception is caught. The order matters. Line totals must exist before the cubic
	''' conversion, and the line haul must be in SubTotal before the extra charges, several of which
	''' are percentages of it. Fuel levy and minimum invoice come last inside CalcExtraCharges
	''' because they depend on the other totals.
	''' </summary>
	Public Overrides Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean
		Calculate = False

		Try

			Dim clsCalc As New cls_CalculationVariables

			Dim decTotalCubic_Commodity As Decimal
			Dim decTotalCubic As Decimal
			Dim decTotalCubicOnforward_Sender As Decimal
			Dim decTotalCubicOnforward_Receiver As Decimal
			Dim decCubicCharge_DG As Decimal
			Dim iExtraChargeFuelLevyIndex As Integer = -1
			Dim iExtraChargeOnforwardPalletRate As Integer = -1
			Dim decCubicUnit As Decimal = 0D
			Dim sErrorMessage As String
			' Starts as a per-kilogram charge with the default tax. It is switched to cubic below
			' when cubic weight wins, and SetSubTotal fills in its rates.
			Dim typLineChargeDetail As New cls_ConsignmentLineChargeDetail

			sErrorMessage = ""

			With typLineChargeDetail
				.TaxID = clsTax.GetDefaultTaxID(Me._typConnection)
				.ChargeMethodID = Me.typPrcCodeVar.lChargeItem_Kgs
			End With

			With typConsignment
				.FinancialStatusID = Me._lConsignFinancialStatusID_Price
				' The cubic unit is a per-cube factor for the charge zone. SetLineChargeDetail and
				' GetCommodityChargeQty use it to turn a single line's cube into weight.
				decCubicUnit = GetCubicConversionUnit(.DebtorID, .Consignment_Date, typConsignment.ChargeZoneID, False)

				' Replaces clsCalc through ByRef with fresh totals and prices every commodity
				' line, appending any lookup failures to sErrorMessage.
				SetLinesInfo(typLineChargeDetail, typConsignment, clsCalc, decCubicUnit, sErrorMessage)

				'GET THE CUBIC CONVERSION
				decTotalCubic = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(clsCalc.TotalCubic), typConsignment.ChargeZoneID, False)
				decTotalCubic_Commodity = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(clsCalc.TotalCubic_Commodity), typConsignment.ChargeZoneID, False)
				' Onforwarding cube is converted twice with the onforwarding cubic pricing code,
				' once against the sender area and once against the receiver area.
				' CubicOnForwardWeight stores their sum.
				decTotalCubicOnforward_Sender = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(clsCalc.TotalCubic_Onforwarding), typConsignment.SenderAreaID, True)
				decTotalCubicOnforward_Receiver = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(clsCalc.TotalCubic_Onforwarding), typConsignment.ReceiverAreaID, True)
				.CubicOnForwardWeight = CDbl(decTotalCubicOnforward_Sender + decTotalCubicOnforward_Receiver)

				' Dangerous-goods cube uses the same zone conversion as the main line haul. That
				' lets it stand in for the dangerous-goods weight below when cubic weight is
				' charged.
				decCubicCharge_DG = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(clsCalc.TotalDangerousGoodsCubic), typConsignment.ChargeZoneID, False)

				.CubicWeight = CDbl(decTotalCubic)

				' SubTotal is reset only when the user has not overridden it. OrgSubTotal always
				' follows the calculated figure, so the two can differ after this method.
				If .OverrideSubTotal = YesNoType.No Then .SubTotal = 0.0
				.OrgSubTotal = 0.0

				._OnforwardingSubTotal = 0.0
				' If there is no weight or cube at all, no line haul is charged and ChargeWeight
				' just records the total weight. When only onforwarding weight or cube is present,
				' the outer test passes but the inner one does not, so no line haul is charged
				' either.
				If clsCalc.TotalWeight > 0 Or decTotalCubic > 0 Or clsCalc.TotalWeight_Onforwarding > 0 Or typConsignment.CubicOnForwardWeight > 0 Then
					If clsCalc.TotalWeight > 0 Or decTotalCubic > 0 Then
						'Charge By Cubic Weight Only If Cubic Weight > Actual Weight
						If decTotalCubic > clsCalc.TotalWeight Then
							'Charge By Cubic Weight
							With typLineChargeDetail
								' Example: 400 kg actual against cube 2.5 converted at 250 to 625
								' means the consignment is priced on 625 by the cubic charge item.
								' A tie stays on actual weight.
								._ChargingByCubicWeight = True
								._CubicUnit = decCubicUnit
								.ChargeMethodID = Me.typPrcCodeVar.lChargeItem_Cubic
							End With
							Charge_ByWeight(typConsignment, decTotalCubic, decTotalCubicOnforward_Sender, decTotalCubicOnforward_Receiver, sErrorMessage, typLineChargeDetail)
							typConsignment._PricedWeight = decTotalCubic
							typConsignment.ChargeWeight = CDbl(decTotalCubic)
							typConsignment.ChargeOnForwardWeight = CDbl(decTotalCubicOnforward_Sender + decTotalCubicOnforward_Receiver)
							' In the cubic case the converted dangerous-goods cube replaces the
							' raw DG weight. ExtraCharge_DangerousGoods then divides cubic weight
							' by cubic weight against _PricedWeight.
							clsCalc.TotalDangerousGoodsWeight = decCubicCharge_DG
						Else
							' Actual weight wins or ties. The onforwarding weight is passed as
							' both the pre-forwarding and on-forwarding argument.
							Charge_ByWeight(typConsignment, clsCalc.TotalWeight, clsCalc.TotalWeight_Onforwarding, clsCalc.TotalWeight_Onforwarding, sErrorMessage, typLineChargeDetail)
							typConsignment._PricedWeight = clsCalc.TotalWeight
							.ChargeWeight = CDbl(clsCalc.TotalWeight)

							If ._OnforwardingSubTotal = 0 Then
								.ChargeOnForwardWeight = 0
							Else
								.ChargeOnForwardWeight = CDbl(decTotalCubicOnforward_Sender + decTotalCubicOnforward_Receiver)
							End If
						End If
					End If
				Else
					.ChargeWeight = CDbl(clsCalc.TotalWeight)
				End If


				' Commodity line-haul prices from SetLinesInfo are added after Charge_ByWeight,
				' because Charge_ByWeight zeroes SubTotal and applies the minimum to the weight
				' charge alone. For example, a weight charge of 40 raised to a minimum of 60, plus
				' commodities of 25, gives 85.
				If .OverrideSubTotal = YesNoType.No Then .SubTotal += clsCalc.TotalCommodityPrice_LineHaul
				.OrgSubTotal += clsCalc.TotalCommodityPrice_LineHaul

				' _OnforwardingSubTotal is read by ExtraCharge_DangerousGoods,
				' ExtraCharge_DamageWaiver and ExtraCharge_OnforwardingLineHaulCharge.
				._OnforwardingSubTotal += clsCalc.TotalCommodityPrice_Onforwarding

				' The extra-charge rows are rebuilt first so that CalcExtraCharges sees the
				' automatic codes. CalcExtraCharges hands back, through ByRef, the row indexes of
				' the fuel levy and onforwarding pallet-rate lines that RemoveDeletedExtraCharges
				' needs.
				GenerateAutomaticExtraCharges(typConsignment, clsCalc)
				Calculate = CalcExtraCharges(typConsignment, False, clsCalc, iExtraChargeFuelLevyIndex, iExtraChargeOnforwardPalletRate, sErrorMessage)

				' Drops rows that priced to nothing, but keeps overridden rows, demurrage rows
				' and, for pre- or on-forwarding consignments, the pallet-rate row. The fuel levy
				' row moves to the end.
				RemoveDeletedExtraCharges(typConsignment, iExtraChargeFuelLevyIndex, iExtraChargeOnforwardPalletRate)

				With typConsignment
					' SubTotal is rounded to 2 places before the header sums. ExtraCharges is then
					' recomputed from the remaining rows, replacing the figure CalcExtraCharges
					' left.
					.SubTotal = RoundNumber(typConsignment.SubTotal, 2)

					.ExtraCharges = GetConsignmentHeaderExtraCharges(typConsignment)

					' Tax is (SubTotal + ExtraCharges) × default rate ÷ 100, e.g. (200 + 35) at 10
					' gives 23.5 before rounding. Total is the plain sum of the three.
					.Tax = RoundNumber((.SubTotal + .ExtraCharges) * (clsTax.GetDefaultTaxRate(Me._typConnection) / 100), -1)
					.Total = .SubTotal + .ExtraCharges + .Tax
				End With
			End With

			' Onforwarding cost is worked out after the prices, from the actual total weight and
			' the two converted onforwarding weights.
			clsConsignmentCosting.GetOnforwardingCost(typConsignment, clsCalc.TotalWeight, decTotalCubicOnforward_Sender, decTotalCubicOnforward_Receiver, Me._typConnection)

			' Runs last so that the line details carry the rates, minimum and cubic flag set
			' during pricing.
			SetLineChargeDetail(typConsignment, typLineChargeDetail)

			' Error text collected from every lookup is shown once, after pricing. Whether it pops
			' up depends on _ePricingAlertType and on whether the call came from saving; the
			' status bar always gets it.
			If sErrorMessage <> "" Then
				With typConsignment
					Select Case _ePricingAlertType
						Case enumConsignmentPricingAdviceType.PopupWhenSaving
							If ._IsFromSaving Then
								Me._typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
							End If
						Case enumConsignmentPricingAdviceType.PopupWhenCalculate
							If Not ._IsFromSaving Then
								Me._typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
							End If
						Case enumConsignmentPricingAdviceType.PopupForBoth
							Me._typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)

					End Select
				End With
				Me._typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
			End If

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Makes sure a row with code sCode exists. An existing row is left untouched; otherwise the
	''' first blank-code row is reused, and failing that the array grows by one. The new row carries
	''' only the code, and CalculateExtraChargeLine fills in the rest.
	''' </summary>
	Private Function AddExtraCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal sCode As String)

		Try
			Dim lIndex As Integer

			lIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sCode)

			With typConsignment
				If lIndex < 0 Then
					' A blank code also matches rows whose code is Nothing, because VB string
					' equality treats Nothing as an empty string. Such rows are left behind by
					' RemoveExtraCharge and by new blank objects.
					lIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "")
					If lIndex < 0 Then
						' ReDim to the current length adds exactly one slot: 3 rows become 4, and
						' the new index is 3.
						ReDim Preserve .ExtraChargeLines(.ExtraChargeLines.Length())
						lIndex = .ExtraChargeLines.Length - 1
						.ExtraChargeLines(lIndex) = New cls_TMS_ConsignmentExtraCharges
						.ExtraChargeLines(lIndex)._ChargeCode = sCode
					Else
						.ExtraChargeLines(lIndex) = New cls_TMS_ConsignmentExtraCharges
						.ExtraChargeLines(lIndex)._ChargeCode = sCode
					End If
				End If
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Returns the index of the first row whose code equals sChargeCode, or -1 if none does or the
	''' array is empty. Passing an empty string finds the first blank row.
	''' </summary>
	Private Function GetExtraChargeRowIndex(ByVal typExtraChargeLines() As cls_TMS_ConsignmentExtraCharges, ByVal sChargeCode As String) As Integer
		GetExtraChargeRowIndex = -1

		Try
			For lIndex As Integer = 0 To typExtraChargeLines.Length - 1
				If typExtraChargeLines(lIndex)._ChargeCode = sChargeCode Then
					GetExtraChargeRowIndex = lIndex
					Exit For
				End If
			Next
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prunes the existing rows and then makes sure the standard automatic codes are present, so
	''' each calculation starts from a known set. A row survives only if it is overridden or is
	''' demurrage, unless the consignment has a preforwarding sender or onforwarding receiver, in
	''' which case every row survives. Added rows stay empty until CalcExtraCharges prices them.
	''' </summary>
	Private Function GenerateAutomaticExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal typCalc As cls_CalculationVariables)

		Try
			With typConsignment
				Dim aryExtraChargeList As New System.Collections.Generic.List(Of cls_TMS_ConsignmentExtraCharges)

				For Each typExtraChargeLine In .ExtraChargeLines
					' With a preforwarding sender or onforwarding receiver, every existing row is
					' kept whatever its override flag.
					If typExtraChargeLine.Override = YesNoType.Yes Or typConsignment._SenderAreaIsPreforwarding Or typConsignment._ReceiverAreaIsOnforwarding Then
						aryExtraChargeList.Add(typExtraChargeLine)
					Else
						Select Case typExtraChargeLine._ChargeCode
							' Demurrage rows are kept even when not overridden, because nothing
							' below adds them back.
							Case Me.typPrcCodeVar.prmDemurrage.Code
								aryExtraChargeList.Add(typExtraChargeLine)
						End Select
					End If
				Next
				.ExtraChargeLines = aryExtraChargeList.ToArray

			End With

			' A DG row is added only when SetLinesInfo found dangerous-goods weight, or when
			' Calculate replaced that weight with the converted cube.
			If typCalc.TotalDangerousGoodsWeight <> 0D Then
				AddExtraCharge(typConsignment, "DG")
			End If

			' BC, EXP, FL and AQIS are added if missing. After pricing, RemoveDeletedExtraCharges
			' drops those with a zero total unless overridden, while FL is always kept.
			If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "BC") < 0 Then
				AddExtraCharge(typConsignment, "BC")
			End If

			If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "EXP") < 0 Then
				AddExtraCharge(typConsignment, "EXP")
			End If

			If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "FL") < 0 Then
				AddExtraCharge(typConsignment, "FL")
			End If

			If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "AQIS") < 0 Then
				AddExtraCharge(typConsignment, "AQIS")
			End If

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Rebuilds the rows. A row is kept if it has a charge ID and a non-zero total, is overridden,
	''' is demurrage, or is the pallet-rate row of a pre- or on-forwarding consignment. The fuel
	''' levy row is left out of the loop and appended once at the end. Kept rows have their totals
	''' rounded; the fuel levy row is added as it stands.
	''' </summary>
	Private Sub RemoveDeletedExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByRef iFuelLevyLineNo As Integer, ByVal iOnforwardingPalletRateRowIndex As Integer)
		Try
			Dim aryNewExtraChargeList As New List(Of cls_TMS_ConsignmentExtraCharges)

			With typConsignment

				For lIndex As Integer = 0 To .ExtraChargeLines.Length - 1
					' The fuel levy index is left out of the first two tests so that it cannot be
					' added twice; it is appended after the loop.
					If (.ExtraChargeLines(lIndex).ChargeID > 0 And lIndex <> iFuelLevyLineNo And .ExtraChargeLines(lIndex).Total <> 0) _
						Or (.ExtraChargeLines(lIndex).Override = YesNoType.Yes And lIndex <> iFuelLevyLineNo) _
						Or ((typConsignment._SenderAreaIsPreforwarding Or typConsignment._ReceiverAreaIsOnforwarding) And lIndex = iOnforwardingPalletRateRowIndex) _
						Or .ExtraChargeLines(lIndex)._ChargeCode = Me.typPrcCodeVar.prmDemurrage.Code Then

						aryNewExtraChargeList.Add(.ExtraChargeLines(lIndex))
						With aryNewExtraChargeList(aryNewExtraChargeList.Count - 1)
							.Total = RoundNumber(.Total, -1)
						End With
					End If
				Next

				' The index is -1 when there is no fuel levy row, in which case nothing is
				' appended.
				If iFuelLevyLineNo > -1 And iFuelLevyLineNo < .ExtraChargeLines.Length Then
					aryNewExtraChargeList.Add(.ExtraChargeLines(iFuelLevyLineNo))
				End If

				.ExtraChargeLines = aryNewExtraChargeList.ToArray
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Sums the totals of rows that have a charge ID, skipping the MIN row because
	''' AddMinimumInvoiceCharge has already raised SubTotal to the minimum. For example, BC 10, FL 5
	''' and MIN 50 give 15. Returns the rounded sum, or the rounded partial sum if an exception
	''' stopped the loop.
	''' </summary>
	Private Function GetConsignmentHeaderExtraCharges(ByRef typConsignment As cls_TMS_Consignment) As Decimal
		Dim iMinOnforwarding As Integer

		GetConsignmentHeaderExtraCharges = 0.0

		Try
			With typConsignment
				iMinOnforwarding = GetExtraChargeRowIndex(.ExtraChargeLines, "MIN")

				For lIndex As Integer = 0 To .ExtraChargeLines.Length - 1
					If .ExtraChargeLines(lIndex).ChargeID > 0 And lIndex <> iMinOnforwarding Then
						GetConsignmentHeaderExtraCharges += .ExtraChargeLines(lIndex).Total
					End If
				Next
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return RoundNumber(GetConsignmentHeaderExtraCharges, -1)
	End Function

	''' <summary>
	''' Walks the consignment lines once, adding totals into a fresh typCalc that replaces the
	''' caller's object through ByRef, and prices each commodity line. Non-commodity lines add to
	''' the main weight and cube, while commodity lines add to the commodity totals instead. Every
	''' line adds to the onforwarding totals and, if flagged, to the dangerous-goods totals. Quotes
	''' use the Qt fields and real consignments the measured ones; the two loops are otherwise the
	''' same.
	''' </summary>
	Private Function SetLinesInfo(ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail, ByVal typConsignment As cls_TMS_Consignment, ByRef typCalc As cls_CalculationVariables, ByVal decCubicUnit As Decimal, ByRef sErrorMessage As String) As Boolean
		Dim typPricingSearch As cls_PricingSearch
		Dim typPricingSearch2 As cls_PricingSearch

		Dim typPricingParam As ManageParameters.cls_Param
		Dim decCommodityChargeQty As Decimal, decCommodityPrice As Decimal
		Dim bMinimumAmountApplied As Boolean

		SetLinesInfo = False

		Try

			' A template search for the commodity pricing code. Only its table IDs change per
			' line, and a clone is passed on, so one line's lookup results do not carry into the
			' next.
			typPricingSearch = New cls_PricingSearch
			typPricingParam = Me.typPrcCodeVar.prmCommodity

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.PricingTableID_1 = typConsignment.DebtorID
				.IsQuantityBreak = typPricingParam.FlagField1
				.SearchDate = typConsignment.Consignment_Date.Date
			End With

			Dim decQt As Decimal
			Dim lQtItemIndex As Integer
			' Created here rather than reset, so totals never carry over from an earlier call.
			typCalc = New cls_CalculationVariables

			With typConsignment
				If ._IsQuote Then
					For lQtItemIndex = 0 To .ConsignmentLines.Length - 1
						With .ConsignmentLines(lQtItemIndex)
							If .DGFreightFlag = YesNoType.Yes Then
								typCalc.TotalDangerousGoodsWeight += .QtWeight
								typCalc.TotalDangerousGoodsCubic += .QtCubic
							End If

							If .CommodityID > 0 Then
								' The quantity depends on the commodity's charge method: cube, the
								' larger of weight and cubic weight, length in hundredths, or
								' items/pallets.
								decCommodityChargeQty = GetCommodityChargeQty(typConsignment, lQtItemIndex, .CommodityID, decCubicUnit)

								typPricingSearch.PricingTableID_1 = typConsignment.DebtorID
								typPricingSearch.PricingTableID_2 = typConsignment.ChargeZoneID
								typPricingSearch.PricingTableID_3 = .CommodityID
								Dim pricingDetail As cls_ConsignmentLineCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail()

								typPricingSearch2 = typPricingSearch.Clone
								' The price is looked up against debtor, charge zone and
								' commodity. The clone receives the rate, fixed and minimum
								' values, which are copied into the detail.
								pricingDetail.LineTotal = GetCommodityPrice(lQtItemIndex, typConsignment, typPricingSearch2, decCommodityChargeQty, sErrorMessage, ._CommodityCode, bMinimumAmountApplied)
								pricingDetail.ChargeRate = CDec(typPricingSearch2.VariableValue)
								pricingDetail.ChargeFixedAmt = CDec(typPricingSearch2.FixedValue)

								' MinChargeAmt is non-zero only when GetCommodityPrice raised the
								' price to the minimum.
								If bMinimumAmountApplied Then
									pricingDetail.MinChargeAmt = CDec(typPricingSearch2.MinimumValue)
								Else
									pricingDetail.MinChargeAmt = 0D
								End If

								pricingDetail.ChargeQty = decCommodityChargeQty
								typCalc.TotalCommodityPrice_LineHaul += pricingDetail.LineTotal
								' Stored at the line's own index so that SetLineChargeDetail can
								' match it back to the same line.
								typLineChargeDetail._CommodityDetail(lQtItemIndex) = pricingDetail

								' Commodity weight and cube stay out of TotalWeight and
								' TotalCubic, so the weight line haul does not charge them again,
								' but they still count towards onforwarding.
								typCalc.TotalWeight_Onforwarding += .QtWeight
								typCalc.TotalCubic_Onforwarding += .QtCubic
								typCalc.TotalWeight_Commodity += .QtWeight
								typCalc.TotalCubic_Commodity += .QtCubic

							Else
								typCalc.TotalWeight += .QtWeight
								typCalc.TotalCubic += .QtCubic
								typCalc.TotalWeight_Onforwarding += .QtWeight
								typCalc.TotalCubic_Onforwarding += .QtCubic
							End If

						End With
					Next
				Else
					For lQtItemIndex = 0 To .ConsignmentLines.Length - 1
						With .ConsignmentLines(lQtItemIndex)
							If .DGFreightFlag = YesNoType.Yes Then
								typCalc.TotalDangerousGoodsWeight += .Weight
								typCalc.TotalDangerousGoodsCubic += .Cubic
							End If

							If .CommodityID > 0 Then
								decCommodityChargeQty = GetCommodityChargeQty(typConsignment, lQtItemIndex, .CommodityID, decCubicUnit)

								typPricingSearch.PricingTableID_1 = typConsignment.DebtorID
								typPricingSearch.PricingTableID_2 = typConsignment.ChargeZoneID
								typPricingSearch.PricingTableID_3 = .CommodityID
								Dim pricingDetail As cls_ConsignmentLineCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail()

								typPricingSearch2 = typPricingSearch.Clone
								pricingDetail.LineTotal = GetCommodityPrice(lQtItemIndex, typConsignment, typPricingSearch2, decCommodityChargeQty, sErrorMessage, ._CommodityCode, bMinimumAmountApplied)
								pricingDetail.ChargeRate = CDec(typPricingSearch2.VariableValue)
								pricingDetail.ChargeFixedAmt = CDec(typPricingSearch2.FixedValue)

								If bMinimumAmountApplied Then
									pricingDetail.MinChargeAmt = CDec(typPricingSearch2.MinimumValue)
								Else
									pricingDetail.MinChargeAmt = 0D
								End If

								pricingDetail.ChargeQty = decCommodityChargeQty
								typCalc.TotalCommodityPrice_LineHaul += pricingDetail.LineTotal
								typLineChargeDetail._CommodityDetail(lQtItemIndex) = pricingDetail

								typCalc.TotalWeight_Onforwarding += .Weight
								typCalc.TotalCubic_Onforwarding += .Cubic
								typCalc.TotalWeight_Commodity += .Weight
								typCalc.TotalCubic_Commodity += .Cubic

							Else
								typCalc.TotalWeight += .Weight
								typCalc.TotalCubic += .Cubic
								typCalc.TotalWeight_Onforwarding += .Weight
								typCalc.TotalCubic_Onforwarding += .Cubic
							End If
						End With
					Next
				End If

			End With

			SetLinesInfo = True
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Builds a commodity pricing search for debtor, charge zone and commodity on the consignment
	''' date, runs the debtor lookup and returns the filled search. A commodity ID of zero returns
	''' an empty search without any lookup.
	''' </summary>
	Private Function GetCommodityPricingCondition(ByVal typConsignment As cls_TMS_Consignment, ByVal lCommodityID As Long) As cls_PricingSearch
		GetCommodityPricingCondition = New cls_PricingSearch

		Try
			Dim typPricingParam As ManageParameters.cls_Param

			If lCommodityID = 0 Then Exit Try

			typPricingParam = Me.typPrcCodeVar.prmCommodity

			With GetCommodityPricingCondition
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1

				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ChargeZoneID
				.PricingTableID_3 = lCommodityID
				.SearchDate = typConsignment.Consignment_Date.Date
			End With

			clsPricing.GetDebtorPricingValues(GetCommodityPricingCondition, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prices one commodity line for decQty. Cumulative debtors pay band by band over the
	''' quantity-break table; others pay quantity × rate + fixed. The result is then raised to the
	''' search's minimum when the quantity is non-zero. A failed lookup appends a message naming the
	''' commodity unless the subtotal is overridden.
	''' </summary>
	Private Function GetCommodityPrice(ByVal lConLineNo As Long, ByVal typConsignment As cls_TMS_Consignment, ByRef typPricingSearch As cls_PricingSearch, ByVal decQty As Decimal, ByRef sErrorMessage As String, ByVal sCommodityCode As String, ByRef bMinimumApplied As Boolean) As Decimal
		Dim bResult As Boolean
		Dim typPricingQtyBreak() As cls_PricingQuantityBreak
		GetCommodityPrice = 0D

		Try

			With typPricingSearch
				.VariableValue = 0
				.FixedValue = 0
			End With

			With typConsignment
				If .Customer.DebtorPricingMethod = Me._lDebtorPricingMethod_Cumulative Then
					' GetDebtorPricingValues_QtyBreak falls back to the default table (debtor 0)
					' when the debtor has no bands.
					bResult = (GetDebtorPricingValues_QtyBreak(typPricingSearch, typPricingQtyBreak) = TrueFalseErrorType.True)
					Dim CumulativeCharge As Decimal = 0

					' Bands must be in ascending order. Each full band below the quantity adds
					' (QtyTo - QtyFrom) × rate; the band containing the quantity adds the part
					' used plus its fixed value, and the loop stops. E.g. bands 0–100 at 1.00 and
					' 100–500 at 0.80 with fixed 5, for quantity 250, give 100 + (150 × 0.80 + 5)
					' = 225.
					For Each typPricingQty In typPricingQtyBreak
						If typPricingQty.QtyTo <= decQty Then
							CumulativeCharge += (typPricingQty.QtyTo - typPricingQty.QtyFrom) * typPricingQty.ValuePerUnit
						ElseIf typPricingQty.QtyFrom <= decQty Then
							' A band starting at 1 charges the whole quantity at its rate, not
							' just the amount above 1. E.g. quantity 3 at 2.00 with fixed 4 gives
							' 10 rather than 8.
							If typPricingQty.QtyFrom = 1 Then
								CumulativeCharge += (decQty * typPricingQty.ValuePerUnit) + typPricingQty.FixedValue
							Else
								CumulativeCharge += ((decQty - typPricingQty.QtyFrom) * typPricingQty.ValuePerUnit) + typPricingQty.FixedValue
							End If
							Exit For
						Else
							Exit For
						End If
					Next
					GetCommodityPrice = RoundNumber(CumulativeCharge, -1)
				Else
					' Non-cumulative case: the quantity is passed so that a quantity-break table
					' can return the rate for it. E.g. 12 units at 3.50 plus fixed 10 gives 52.
					typPricingSearch.SearchQuantity = CDbl(decQty)
					bResult = (clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters) = TrueFalseErrorType.True)

					GetCommodityPrice = RoundNumber(CDbl(decQty) * typPricingSearch.VariableValue + typPricingSearch.FixedValue, -1)
				End If

				' Minimum floor: a price of 12 below a minimum of 20 becomes 20 and sets
				' bMinimumApplied. A zero quantity is never raised, so empty lines stay at zero.
				If CDbl(GetCommodityPrice) < typPricingSearch.MinimumValue And decQty <> 0 Then
					GetCommodityPrice = CDec(typPricingSearch.MinimumValue)
					bMinimumApplied = True
				Else
					bMinimumApplied = False
				End If

				' Message key frmConsignment_55 is filled with the commodity code. When the
				' subtotal is overridden, the failure adds no message.
				If bResult = False And .OverrideSubTotal = YesNoType.No Then
					sErrorMessage &= Me._typConnection.chlHandler.GetMLMessage("frmConsignment_55", {sCommodityCode}) & vbNewLine
				End If
			End With

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Chooses the charge quantity for one commodity line from the commodity's charge method, read
	''' as its NumField1. Returns zero if an exception is caught.
	''' </summary>
	Private Function GetCommodityChargeQty(ByVal typConsignment As cls_TMS_Consignment, ByVal lConLineNo As Long, ByVal lCommodityID As Long, ByVal decCubicUnit As Decimal) As Decimal
		GetCommodityChargeQty = 0D
		Try
			With typConsignment
				Select Case Val(Me._typCommodityVar.GetCommodity(lCommodityID, ManageParameters.ReturnTypes.NumField1))
					Case Me._typCommodityChargeMethod.lChargeMethodID_Cubic
						If ._IsQuote Then
							GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).QtCubic)
						Else
							GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).Cubic)
						End If
					' The weight method charges the greater of actual weight and cube × unit.
					' Weight 40 against cube 0.2 at 250 (which gives 50) charges 50.
					Case Me._typCommodityChargeMethod.lChargeMethodID_Weight
						Dim decWeight As Decimal
						Dim decCubicWeight As Decimal

						If ._IsQuote Then
							decWeight = CDec(.ConsignmentLines(lConLineNo).QtWeight)
							decCubicWeight = CDec(decCubicUnit * .ConsignmentLines(lConLineNo).QtCubic)
						Else
							decWeight = CDec(.ConsignmentLines(lConLineNo).Weight)
							decCubicWeight = CDec(decCubicUnit * .ConsignmentLines(lConLineNo).Cubic)
						End If

						If decCubicWeight > decWeight Then
							GetCommodityChargeQty = decCubicWeight
						Else
							GetCommodityChargeQty = decWeight
						End If

					Case Me._typCommodityChargeMethod.lChargeMethodID_Length
						If ._IsQuote Then
							GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).QtLength)
						Else
							GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).Length)
						End If

						' Length is divided by 100, so 350 becomes 3.5.
						GetCommodityChargeQty = GetCommodityChargeQty / 100
					' Any other method counts items, falling back to pallets when the item count
					' is zero.
					Case Else
						If ._IsQuote Then
							If .ConsignmentLines(lConLineNo).QtItems = 0 Then
								GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).QtPallets)
							Else
								GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).QtItems)
							End If
						Else
							If .ConsignmentLines(lConLineNo).Items = 0 Then
								GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).Pallets)
							Else
								GetCommodityChargeQty = CDec(.ConsignmentLines(lConLineNo).Items)
							End If
						End If
				End Select
			End With

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Clears all three subtotals, then prices decWeight against the line-haul code for the debtor,
	''' the charge zone and the per-kilogram item. A zero weight leaves the subtotals at zero, with
	''' no minimum and no error message.
	''' </summary>
	Private Function Charge_ByWeight(ByRef typConsignment As cls_TMS_Consignment, ByVal decWeight As Decimal, ByVal decPreforwardingWeight As Decimal, ByVal decOnforwardingWeight As Decimal, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
		Charge_ByWeight = False

		Try
			With typConsignment
				' Zeroing here lets SetSubTotal use += and still compare the line-haul charge with
				' the minimum on its own.
				If .OverrideSubTotal = YesNoType.No Then .SubTotal = 0.0
				.OrgSubTotal = 0.0
				._OnforwardingSubTotal = 0.0
			End With

			Dim typPricingSearch As New cls_PricingSearch

			With typPricingSearch
				.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_LineHaulCharge
				.IsQuantityBreak = Me.typPrcCodeVar.prmLineHaulCharge.FlagField1

				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ChargeZoneID
				.PricingTableID_3 = Me.typPrcCodeVar.lChargeItem_Kgs
				.PricingTableID_4 = 0
				.PricingTableID_5 = 0
				' Only the date part is used, the same as Consignment_Date.Date.
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

				.SearchQuantity = CDbl(decWeight)

				If decWeight <> 0 Then SetSubTotal(typConsignment, typPricingSearch, decWeight, sErrorMessage, typLineChargeDetail)

				Charge_ByWeight = True
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Adds the line-haul charge for decWeight to SubTotal (unless overridden) and to OrgSubTotal,
	''' and floors both at the search's minimum. It also records the rate, fixed amount and minimum
	''' on typLineChargeDetail for SetLineChargeDetail.
	''' </summary>
	Private Function SetSubTotal(ByRef typConsignment As cls_TMS_Consignment, ByVal typPricingSearch As cls_PricingSearch, ByVal decWeight As Decimal, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
		Dim bResult As Boolean
		Dim typPricingQtyBreak() As cls_PricingQuantityBreak

		SetSubTotal = False

		Try
			With typConsignment

				If .Customer.DebtorPricingMethod = Me._lDebtorPricingMethod_Cumulative Then
					' Same band walk as GetCommodityPrice, but without the special case for bands
					' starting at 1. E.g. bands 0–50 at 2 and 50–200 at 1.5 with fixed 8, for
					' weight 120, give 100 + (70 × 1.5 + 8) = 213. This branch does not copy the
					' rate and fixed amount to the line detail.
					bResult = (GetDebtorPricingValues_QtyBreak(typPricingSearch, typPricingQtyBreak) = TrueFalseErrorType.True)

					Dim CumulativeCharge As Decimal = 0

					For Each typPricingQty In typPricingQtyBreak
						If typPricingQty.QtyTo <= decWeight Then
							CumulativeCharge += (typPricingQty.QtyTo - typPricingQty.QtyFrom) * typPricingQty.ValuePerUnit
						ElseIf typPricingQty.QtyFrom <= decWeight Then
							CumulativeCharge += ((decWeight - typPricingQty.QtyFrom) * typPricingQty.ValuePerUnit) + typPricingQty.FixedValue
							Exit For
						Else
							Exit For
						End If
					Next
					If .OverrideSubTotal = YesNoType.No Then .SubTotal += RoundNumber(CumulativeCharge, -1)
					.OrgSubTotal += RoundNumber(CumulativeCharge, -1)
				Else
					' GetDebtorPricing tries the debtor's own table first and falls back to the
					' default table (debtor 0).
					bResult = (GetDebtorPricing(typPricingSearch) = TrueFalseErrorType.True)

					' E.g. 120 kg at 1.20 plus fixed 15 adds 159.
					If .OverrideSubTotal = YesNoType.No Then .SubTotal += RoundNumber(CDbl(decWeight) * typPricingSearch.VariableValue + typPricingSearch.FixedValue, -1)
					.OrgSubTotal += RoundNumber(CDbl(decWeight) * typPricingSearch.VariableValue + typPricingSearch.FixedValue, -1)

					typLineChargeDetail.ChargeRate = CDec(typPricingSearch.VariableValue)
					typLineChargeDetail.ChargeFixedAmt = CDec(typPricingSearch.FixedValue)
				End If

				' The minimum is recorded on the line detail only when it actually raised
				' SubTotal. OrgSubTotal gets the same floor whether or not SubTotal is overridden.
				If .OverrideSubTotal = YesNoType.No Then
					If CDbl(.SubTotal) < typPricingSearch.MinimumValue Then
						.SubTotal = CDec(typPricingSearch.MinimumValue)
						typLineChargeDetail.MinChargeAmt = CDec(typPricingSearch.MinimumValue)
					End If
				End If
				If CDbl(.OrgSubTotal) < typPricingSearch.MinimumValue Then .OrgSubTotal = CDec(typPricingSearch.MinimumValue)

				' Message key Pricing_Consignment_4 names the charge zone.
				If bResult = False And .OverrideSubTotal = YesNoType.No Then
					sErrorMessage &= Me._typConnection.chlHandler.GetMLMessage("Pricing_Consignment_4", {._ChargeZoneCode}) & vbNewLine
				End If
			End With

			SetSubTotal = True
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Prices one extra-charge row by its code. It is Friend, so other classes in the assembly can
	''' reprice a single row. An index beyond the array does nothing and still returns True. Only
	''' the DG case reads typCalc.
	''' </summary>
	Friend Function CalculateExtraChargeLine(ByRef sErrorMessage As String, ByVal typConsignment As cls_TMS_Consignment, ByVal iExtraChargeLine As Integer, Optional ByVal typCalc As cls_CalculationVariables = Nothing) As Boolean
		Try
			If iExtraChargeLine <= UBound(typConsignment.ExtraChargeLines) Then

				With typConsignment.ExtraChargeLines(iExtraChargeLine)
					If .Override = YesNoType.No Then
						' A non-overridden row with zero quantity gets quantity 1 before pricing;
						' demurrage and the pallet rate multiply by this quantity.
						If .Quantity = 0 Then .Quantity = 1
					End If
				End With

				Select Case typConsignment.ExtraChargeLines(iExtraChargeLine)._ChargeCode
					Case "DG"
						ExtraCharge_DangerousGoods(typConsignment, iExtraChargeLine, typCalc)

					Case "BC"
						ExtraCharge_ConsignmentFee(typConsignment, iExtraChargeLine)

					Case "EXP"
						ExtraCharge_ExpressCharges(typConsignment, iExtraChargeLine)

					Case "DEM"
						ExtraCharge_Demurrage(typConsignment, iExtraChargeLine)

					Case "OPL"
						ExtraCharge_OnforwardingPalletRate(typConsignment, iExtraChargeLine, sErrorMessage)

					' Fuel levy is not priced here. CalcExtraCharges prices it after every other
					' row, because its amount depends on their totals.
					Case "FL"

					Case "AQIS"
						ExtraCharge_AQIS(typConsignment, iExtraChargeLine)

					Case "MIN"
						ExtraCharge_MinimumInvoiceValue(typConsignment, iExtraChargeLine)

					Case Else
						' A row with an unknown code keeps its contents only if it already has a
						' charge ID; otherwise it becomes a new blank row. This is how a MIN row
						' emptied by RemoveExtraCharge is cleared.
						If typConsignment.ExtraChargeLines(iExtraChargeLine).ChargeID = 0 Then typConsignment.ExtraChargeLines(iExtraChargeLine) = New cls_TMS_ConsignmentExtraCharges
				End Select

			End If
			CalculateExtraChargeLine = True
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Prices every row, sums them by category and prices the fuel levy on top. It then tests the
	''' minimum invoice amount, which can replace SubTotal and recompute the fuel levy. The fuel
	''' levy and pallet-rate row indexes come back through ByRef, -1 when absent.
	''' </summary>
	Private Function CalcExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal bCalculateTotal As Boolean, ByVal typCalc As cls_CalculationVariables, ByRef iFuelLevyLineNo As Integer, ByRef iOnforwardingPalletRateRowIndex As Integer, ByRef sErrorMessage As String) As Boolean
		Dim bOverrideFuelLevy As Boolean

		CalcExtraCharges = False

		Try
			Dim decMinInvAmt As Decimal
			Dim decOnforwardingMinInvAmt As Decimal
			Dim decFuelLevyAmt As Decimal
			Dim decFuelLevyRate As Decimal
			Dim bOverrideMinInvAmount As Boolean = False
			Dim decTotalOtherExtraCharges As Decimal
			Dim decTotalOnforwarding_ExclOnforwardingMin As Decimal
			Dim decTotalOtherExtraCharges_Override As Decimal
			Dim decDamageWaiverAmount As Decimal
			Dim decDGAmount As Decimal

			iFuelLevyLineNo = -1
			iOnforwardingPalletRateRowIndex = -1

			With typConsignment
				'Calculate Other Charges
				For lIndex As Integer = 0 To .ExtraChargeLines.Length - 1
					' The indexes are noted during pricing so that the fuel levy and pallet rate
					' can be found without another search.
					Select Case typConsignment.ExtraChargeLines(lIndex)._ChargeCode
						Case "FL"
							iFuelLevyLineNo = lIndex
						Case "OPL"
							iOnforwardingPalletRateRowIndex = lIndex
					End Select
					CalculateExtraChargeLine(sErrorMessage, typConsignment, lIndex, typCalc)
				Next

				' Splits the row totals into MIN, fuel levy, onforwarding codes and everything
				' else, with the overridden and DG shares, for the minimum-invoice test.
				GetTotalExtraCharges(typConsignment, decTotalOtherExtraCharges, decTotalOtherExtraCharges_Override, decMinInvAmt, decOnforwardingMinInvAmt, decFuelLevyAmt, decTotalOnforwarding_ExclOnforwardingMin, bOverrideMinInvAmount, decDamageWaiverAmount, decDGAmount)

				.ExtraCharges = decTotalOtherExtraCharges

				' Provisional total before the fuel levy; Calculate sets the final Total.
				.Total = RoundNumber(.SubTotal + (.ExtraCharges), -1)

				' The fuel levy is priced only now, once the other rows have their totals; e.g. a
				' 15% rate on applicable totals of 200 gives 30.
				If iFuelLevyLineNo > -1 Then
					ExtraCharge_FuelLevy(typConsignment, iFuelLevyLineNo, decFuelLevyRate, bOverrideFuelLevy)
					decFuelLevyAmt = CDec(typConsignment.ExtraChargeLines(iFuelLevyLineNo).Total)
				End If

				' Onforwarding code totals are added to ExtraCharges after the provisional Total,
				' so that Total leaves them out.
				.ExtraCharges += RoundNumber(decTotalOnforwarding_ExclOnforwardingMin, -1)

				.ExtraCharges += decFuelLevyAmt

				' If the minimum invoice was applied, the fuel levy row is rewritten with the
				' amount recomputed on the minimum. Non-overridden ordinary rows are then removed,
				' since the minimum replaces them.
				If AddMinimumInvoiceCharge(typConsignment, decTotalOtherExtraCharges, decTotalOtherExtraCharges_Override, decMinInvAmt, decFuelLevyAmt, decFuelLevyRate, bOverrideFuelLevy, bOverrideMinInvAmount, decDamageWaiverAmount, decDGAmount, sErrorMessage) Then
					If iFuelLevyLineNo > -1 Then UpdateFuelLevyAmount(typConsignment, iFuelLevyLineNo, decFuelLevyAmt)
					' The other lines are filtered into a new array, so the FL and OPL indexes are found again.
					MinInvAmtApplied_RemoveOtherExtraCharges(typConsignment, True, False)
					iFuelLevyLineNo = GetExtraChargeRowIndex(.ExtraChargeLines, "FL")
					iOnforwardingPalletRateRowIndex = GetExtraChargeRowIndex(.ExtraChargeLines, "OPL")
				End If

			End With

			CalcExtraCharges = True

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Rebuilds the row array after a minimum invoice, keeping only rows with a charge ID. With
	''' bMinInvAmt_Added set, MIN, fuel levy, DG and overridden rows stay and other ordinary rows
	''' go. Onforwarding code rows stay unless bMinInvAmtOnforward_Added is set. CalcExtraCharges
	''' passes True, False, so rows BC, EXP, FL and MIN become FL and MIN when BC and EXP are not
	''' overridden.
	''' </summary>
	Private Sub MinInvAmtApplied_RemoveOtherExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal bMinInvAmt_Added As Boolean, ByVal bMinInvAmtOnforward_Added As Boolean)
		Try
			Dim typExtraChargeList As New List(Of cls_TMS_ConsignmentExtraCharges)

			With typConsignment
				For lIndex As Integer = 0 To .ExtraChargeLines.Length - 1
					If .ExtraChargeLines(lIndex).ChargeID > 0 Then
						Select Case .ExtraChargeLines(lIndex)._ChargeCode
							Case "MIN"
								If bMinInvAmt_Added Then
									typExtraChargeList.Add(.ExtraChargeLines(lIndex))
								End If
							Case "OCM", "OCUB", "OFR"
								If Not bMinInvAmtOnforward_Added Then
									typExtraChargeList.Add(.ExtraChargeLines(lIndex))
								End If
							Case "FL"
								typExtraChargeList.Add(.ExtraChargeLines(lIndex))

							Case "DG"
								typExtraChargeList.Add(.ExtraChargeLines(lIndex))

							Case Else
								If .ExtraChargeLines(lIndex).Override = YesNoType.Yes Or Not bMinInvAmt_Added Then
									typExtraChargeList.Add(.ExtraChargeLines(lIndex))
								End If
						End Select
					End If
				Next

				.ExtraChargeLines = typExtraChargeList.ToArray
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Writes the recomputed fuel levy into its row, rounded, unless the row is overridden. The
	''' index must be valid for the current array.
	''' </summary>
	Private Sub UpdateFuelLevyAmount(ByRef typConsignment As cls_TMS_Consignment, ByVal iFuelLevyLineNo As Integer, ByVal decFuelLevyAmount As Decimal)
		Try
			With typConsignment
				With .ExtraChargeLines(iFuelLevyLineNo)
					If .Override = YesNoType.No Then .Total = CDbl(RoundNumber(decFuelLevyAmount, -1))
				End With
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Returns the cube-to-weight factor for a debtor and zone or area on a date, using the
	''' onforwarding cubic code when bOnForwardPreForward is set. The search quantity is zero,
	''' unlike GetCubicConversion, which passes the actual cube. Returns 0 if an exception is
	''' caught.
	''' </summary>
	Public Function GetCubicConversionUnit(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, ByVal lPricingTableID_2 As Long, ByVal bOnForwardPreForward As Boolean) As Decimal
		GetCubicConversionUnit = 0D
		Try
			Dim typPricingSearch As New cls_PricingSearch

			With typPricingSearch
				If bOnForwardPreForward Then
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
					.IsQuantityBreak = Me.typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
				Else
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
					.IsQuantityBreak = Me.typPrcCodeVar.prmCubic.FlagField1
				End If
				.PricingTableID_1 = lDebtorID
				.PricingTableID_2 = lPricingTableID_2

				.SearchDate = dteSearchDate.Date
				.SearchQuantity = 0
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)
			GetCubicConversionUnit = CDec(typPricingSearch.FixedValue)

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Converts a cube to chargeable weight as cube × FixedValue of the cubic (or onforwarding
	''' cubic) pricing code, e.g. cube 2.5 with factor 250 gives 625. A zero cube returns 0 without
	''' a lookup, and an exception leaves the result at 0.
	''' </summary>
	Public Overrides Function GetCubicConversion(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, ByVal dCubic As Double, ByVal lPricingTableID_2 As Long, ByVal bOnForwardPreForward As Boolean) As Decimal
		Dim decResult As Decimal

		Try
			Dim typPricingSearch As New cls_PricingSearch

			If dCubic = 0 Then Return 0D

			With typPricingSearch
				If bOnForwardPreForward Then
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
					.IsQuantityBreak = Me.typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
				Else
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
					.IsQuantityBreak = Me.typPrcCodeVar.prmCubic.FlagField1
				End If
				.PricingTableID_1 = lDebtorID
				.PricingTableID_2 = lPricingTableID_2

				.SearchDate = dteSearchDate.Date
				.SearchQuantity = dCubic
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)
			decResult = CDec(dCubic * typPricingSearch.FixedValue)

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return decResult
	End Function

	''' <summary>
	''' Looks up the debtor's minimum invoice value for the consignment date and returns its fixed
	''' value, rounded. AddMinimumInvoiceCharge uses it when the MIN row is not overridden.
	''' </summary>
	Private Function GetMinimumInvValue(ByRef typConsignment As cls_TMS_Consignment) As Decimal
		GetMinimumInvValue = 0.0

		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmMinimumInvoiceValue

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
				.IsQuantityBreak = typPricingParam.FlagField1
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			GetMinimumInvValue = RoundNumber(typPricingSearch.FixedValue, -1)
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Empties the first row with the given code, including the code itself, so the row stays in
	''' the array as a blank slot. AddExtraCharge can reuse that slot, and CalculateExtraChargeLine
	''' replaces it with a new object. A missing code is not an error and still returns True.
	''' </summary>
	Private Function RemoveExtraCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal sExtraChargeCode As String) As Boolean
		Dim iMinIndex As Integer

		RemoveExtraCharge = False

		Try
			iMinIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sExtraChargeCode)

			If iMinIndex > -1 Then
				With typConsignment.ExtraChargeLines(iMinIndex)
					.Quantity = 0
					.ChargeID = 0
					.TaxAmount = 0
					.FixedAmount = 0
					.Total = 0
					._ChargeCode = ""
					._ApplyFuelLevy = YesNoType.No
				End With
			End If

			RemoveExtraCharge = True
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Same as GetMinimumInvValue, but for one onforwarding area and using the onforwarding minimum
	''' invoice code.
	''' </summary>
	Private Function GetOnforwardingMinimumInvValue(ByRef typConsignment As cls_TMS_Consignment, ByVal lOnforwardingAreaID As Long) As Decimal
		GetOnforwardingMinimumInvValue = 0.0

		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmOnforwardingMinimumInvoiceValue

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = lOnforwardingAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			GetOnforwardingMinimumInvValue = RoundNumber(typPricingSearch.FixedValue, -1)
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Compares SubTotal plus the other extra charges, adjusted by decExclAmount, with the minimum
	''' invoice amount. When the total falls below it, the MIN row is priced and SubTotal and
	''' OrgSubTotal become the minimum. Unless the levy is overridden, the fuel levy is recomputed
	''' on the minimum plus the overridden extras, and ExtraCharges becomes those extras plus the
	''' levy. The function then returns True and passes the minimum back in decMinInvAmt. E.g.
	''' minimum 50, SubTotal 30, others 10, no DG and a levy rate of 0.1 give SubTotal 50 and a levy
	''' of 5.
	''' </summary>
	Private Function AddMinimumInvoiceCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal decTotalOtherExtraCharges As Decimal, ByVal decTotalOtherExtraCharges_Override As Decimal, ByRef decMinInvAmt As Decimal, ByRef decFuelLevyAmt As Decimal, ByVal decFuelLevyRate As Decimal, ByVal bOverrideFuelLevy As Boolean, ByVal bOverrideMinInvAmount As Boolean, ByVal decDamageWaiverAmount As Decimal, decDGAmount As Decimal, ByRef sErrorMessage As String) As Boolean
		AddMinimumInvoiceCharge = False

		Try
			Dim decMinInvoiceAmount As Decimal

			' An overridden MIN row supplies its own amount, as summed by GetTotalExtraCharges;
			' otherwise the debtor's configured minimum is used.
			If bOverrideMinInvAmount Then
				decMinInvoiceAmount = decMinInvAmt
			Else
				decMinInvoiceAmount = GetMinimumInvValue(typConsignment)
			End If

			Dim iMinIndex As Integer
			Dim decExclAmount As Decimal = decDamageWaiverAmount - decDGAmount
			With typConsignment
				iMinIndex = GetExtraChargeRowIndex(.ExtraChargeLines, "MIN")

				If iMinIndex > -1 Then
					' An overridden MIN row uses <= instead of <, takes its amount from the row
					' itself, and always returns True. The later pruning in CalcExtraCharges
					' therefore runs even when the consignment already exceeds the minimum. In
					' that case ExtraCharges keeps only the overridden extras plus a levy on
					' SubTotal plus those extras.
					If .ExtraChargeLines(iMinIndex).Override = YesNoType.Yes Then
						If (.SubTotal + decTotalOtherExtraCharges - decExclAmount) <= decMinInvoiceAmount Then
							CalculateExtraChargeLine(sErrorMessage, typConsignment, iMinIndex)
							decMinInvoiceAmount = CDec(.ExtraChargeLines(iMinIndex).Total)

							If .OverrideSubTotal = YesNoType.No Then .SubTotal = decMinInvoiceAmount
							.OrgSubTotal = decMinInvoiceAmount
							If Not bOverrideFuelLevy Then
								' Here the levy is the minimum alone times the rate, without the
								' overridden extras, and ExtraCharges becomes the levy alone.
								decFuelLevyAmt = decMinInvoiceAmount * decFuelLevyRate
							End If

							.ExtraCharges = decFuelLevyAmt

						Else
							If Not bOverrideFuelLevy Then
								decFuelLevyAmt = (.SubTotal + decTotalOtherExtraCharges_Override) * decFuelLevyRate
							End If

							.ExtraCharges = decTotalOtherExtraCharges_Override + decFuelLevyAmt
						End If
						AddMinimumInvoiceCharge = True
					Else
						If (.SubTotal + decTotalOtherExtraCharges - decExclAmount) < decMinInvoiceAmount Then 'Amount Not Meet Minimum
							CalculateExtraChargeLine(sErrorMessage, typConsignment, iMinIndex)

							If .OverrideSubTotal = YesNoType.No Then .SubTotal = decMinInvoiceAmount
							.OrgSubTotal = decMinInvoiceAmount
							If Not bOverrideFuelLevy Then
								decFuelLevyAmt = (decMinInvoiceAmount + decTotalOtherExtraCharges_Override) * decFuelLevyRate
							End If

							.ExtraCharges = decTotalOtherExtraCharges_Override + decFuelLevyAmt

							AddMinimumInvoiceCharge = True
						Else
							' The minimum is met, so RemoveExtraCharge blanks the MIN row.
							' CalculateExtraChargeLine then replaces it with a new blank row,
							' since its code is now empty.
							RemoveExtraCharge(typConsignment, "MIN")
							CalculateExtraChargeLine(sErrorMessage, typConsignment, iMinIndex)
						End If
					End If
				Else
					' There is no MIN row yet; one is added and priced only when the amount falls
					' short.
					If (.SubTotal + decTotalOtherExtraCharges - decExclAmount) < decMinInvoiceAmount Then
						AddExtraCharge(typConsignment, "MIN")
						iMinIndex = GetExtraChargeRowIndex(.ExtraChargeLines, "MIN")
						CalculateExtraChargeLine(sErrorMessage, typConsignment, iMinIndex)
						If .OverrideSubTotal = YesNoType.No Then .SubTotal = decMinInvoiceAmount
						.OrgSubTotal = decMinInvoiceAmount
						If Not bOverrideFuelLevy Then
							decFuelLevyAmt = (decMinInvoiceAmount + decTotalOtherExtraCharges_Override) * decFuelLevyRate
						End If
						.ExtraCharges = decTotalOtherExtraCharges_Override + decFuelLevyAmt

						AddMinimumInvoiceCharge = True
					End If
				End If

				If AddMinimumInvoiceCharge Then decMinInvAmt = decMinInvoiceAmount
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Fills the row from the overlength charge parameter and its extra-charge record. Unless the
	''' row is overridden, its quantity and total come from the overlength item count and charges
	''' held in typCalc.
	''' </summary>
	Private Sub ExtraCharge_Overlength(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByVal typCalc As cls_CalculationVariables)
		Try
			Dim typOverlengthChargeParam As ManageParameters.cls_Param

			typOverlengthChargeParam = Me.typPrcCodeVar.prmOverlengthCharge

			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typOverlengthChargeParam.Code, Me._typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = typOverlengthChargeParam.Code
					.Description = typOverlengthChargeParam.Description
					If .Override = YesNoType.No Then
						.Quantity = CDbl(typCalc.TotalOverlengthItems)
						.Total = CDbl(RoundNumber(typCalc.TotalOverlengthCharges, -1))
					End If
				End With
			End With

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the BC row as the debtor's consignment fee on the consignment date, taken as a flat
	''' FixedValue. Like the other ExtraCharge_ methods, it first stamps the row with the charge ID,
	''' GL account, fuel-levy flag, code and description from the extra-charge record. It leaves the
	''' total alone when the row is overridden.
	''' </summary>
	Private Sub ExtraCharge_ConsignmentFee(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmConsignmentFee

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)
				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = typPricingParam.Code
				.Description = typPricingParam.Description
				If .Override = YesNoType.No Then .Total = typPricingSearch.FixedValue
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Sums the totals of rows flagged to attract fuel levy, skipping the fuel levy row itself so
	''' it never levies on its own amount. E.g. BC 10 (flagged), EXP 20 (flagged) and AQIS 5 (not
	''' flagged) give 30. Returns 0 if an exception is caught.
	''' </summary>
	Private Function GetConsignmentTotalAmount_ForFuelLevy(ByRef typExtraCharges() As cls_TMS_ConsignmentExtraCharges, ByVal iFuelLevyRowIndex As Integer) As Decimal
		Dim decTotalAmount As Decimal = 0D

		Try
			decTotalAmount = 0D

			For lIndex As Integer = 0 To typExtraCharges.Length - 1
				With typExtraCharges(lIndex)
					If lIndex <> iFuelLevyRowIndex And ._ApplyFuelLevy = YesNoType.Yes Then
						decTotalAmount += .Total
					End If
				End With
			Next

			Return decTotalAmount
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prices the EXP row as the flat fixed value for the debtor and the transport mode.
	''' </summary>
	Private Sub ExtraCharge_ExpressCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmExpressCharges

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.TransportModeID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)
				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = typPricingParam.Code
				.Description = typPricingParam.Description
				If .Override = YesNoType.No Then .Total = typPricingSearch.FixedValue
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the DEM row per unit. The rate is the fixed value found for the debtor and freight
	''' type, and the total is quantity × rate, e.g. 3 × 40 = 120.
	''' </summary>
	Private Sub ExtraCharge_Demurrage(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmDemurrage

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.FreightTypeID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			' With no price for this freight type, the search is retried with freight type 0.
			' GetDebtorPricing itself also falls back to debtor 0, so up to four tables may be
			' tried.
			If GetDebtorPricing(typPricingSearch) = TrueFalseErrorType.False Then
				With typPricingSearch
					.PricingCodeID = typPricingParam.ID
					.IsQuantityBreak = typPricingParam.FlagField1
					.PricingTableID_1 = typConsignment.DebtorID
					.PricingTableID_2 = 0
					.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
				End With
				GetDebtorPricing(typPricingSearch)
			End If

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = typPricingParam.Code
				.Description = typPricingParam.Description

				If .Override = YesNoType.No Then
					.Rate = typPricingSearch.FixedValue
					.Total = .Quantity * typPricingSearch.FixedValue
				End If
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Looks up the debtor's fuel levy percentage and returns it as a fraction in decFuelLevyRate,
	''' so 15 becomes 0.15. Unless the row is overridden, the total is that rate times the flagged
	''' rows, plus SubTotal when the commodity extra charge attracts levy. bOverrideFuelLevy tells
	''' AddMinimumInvoiceCharge whether it may recompute the levy.
	''' </summary>
	Private Sub ExtraCharge_FuelLevy(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef decFuelLevyRate As Decimal, ByRef bOverrideFuelLevy As Boolean)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmFuelLevy

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			decFuelLevyRate = CDec(typPricingSearch.FixedValue / 100)

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = typPricingParam.Code

				If .Override = YesNoType.No Then
					.Description = typPricingParam.Description
					bOverrideFuelLevy = False
					Dim decTotalConsignmentAmt As Decimal = GetConsignmentTotalAmount_ForFuelLevy(typConsignment.ExtraChargeLines, iLineNo)

					' SubTotal is levied only when the commodity extra-charge record has
					' ApplyFuelLevy set. E.g. SubTotal 200 plus flagged rows of 30, at 0.15, gives
					' 34.5 before rounding.
					If clsExtraCharge.GetExtraCharge_Code(Me.typPrcCodeVar.prmCommodity.Code, Me._typConnection).ApplyFuelLevy = YesNoType.Yes Then decTotalConsignmentAmt += typConsignment.SubTotal

					.Total = CDbl(RoundNumber(decTotalConsignmentAmt * decFuelLevyRate, -1))
				Else
					bOverrideFuelLevy = True
				End If
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the NonOnlinePOD row as quantity × the debtor's fixed value, rounded, unless the row
	''' is overridden.
	''' </summary>
	Private Sub ExtraCharge_NonOnlinePOD(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmNonOnlinePOD

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = typPricingParam.Code
				.Description = typPricingParam.Description

				If .Override = YesNoType.No Then .Total = CDbl(RoundNumber(.Quantity * typPricingSearch.FixedValue, -1))
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the damage waiver row with quantity 1. For a customer whose insurance charge type is
	''' the percentage type, the total is (SubTotal + onforwarding subtotal) × fixed value %, e.g.
	''' 500 at 2 gives 10. Otherwise the total is the fixed value.
	''' </summary>
	Private Sub ExtraCharge_DamageWaiver(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmDamageWaiver

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)
				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = typPricingParam.Code
				.Description = typPricingParam.Description

				If .Override = YesNoType.No Then
					Select Case typConsignment.Customer.InsuranceChargeType
						Case Me._lPricingCalcType_Percentage
							.Quantity = 1D
							.Total = CDbl(RoundNumber((typConsignment.SubTotal + typConsignment._OnforwardingSubTotal) * typPricingSearch.FixedValue * 0.01, -1))
						Case Else
							.Quantity = 1D
							.Total = CDbl(RoundNumber(.Quantity * typPricingSearch.FixedValue, -1))
					End Select

				End If
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the DG row for the debtor and charge zone. With a percentage DG charge type, the
	''' percentage applies only to the dangerous share of the priced weight: the factor is DG weight
	''' ÷ _PricedWeight, e.g. 125 ÷ 625 = 0.2, so 0.2 × subtotals of 500 × 10% gives 10. Otherwise
	''' the total is the flat fixed value.
	''' </summary>
	Private Sub ExtraCharge_DangerousGoods(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByVal typCalc As cls_CalculationVariables)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmDangerousGoods
			Dim decRateFactor As Decimal

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ChargeZoneID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			With typConsignment
				' With no priced weight the factor is 1, which also avoids dividing by zero.
				If ._PricedWeight = 0D Then
					decRateFactor = 1D
				Else
					decRateFactor = typCalc.TotalDangerousGoodsWeight / ._PricedWeight
				End If

				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = typPricingParam.Code
					.Description = typPricingParam.Description

					If .Override = YesNoType.No Then
						Select Case typConsignment.Customer.ApplyDGRateChargeType
							Case Me._lPricingCalcType_Percentage
								.Quantity = 1D
								.Total = CDbl(RoundNumber(decRateFactor * (typConsignment.SubTotal + typConsignment._OnforwardingSubTotal) * typPricingSearch.FixedValue * 0.01, -1))
							Case Else
								.Quantity = 1D
								.Total = CDbl(RoundNumber(.Quantity * typPricingSearch.FixedValue, -1))
						End Select
					End If
				End With

			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the MIN row as the debtor's rounded minimum invoice value with quantity 1. If the row
	''' is overridden it is left alone, and AddMinimumInvoiceCharge reads the row's own total.
	''' </summary>
	Private Sub ExtraCharge_MinimumInvoiceValue(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmMinimumInvoiceValue

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)
					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = typPricingParam.Code

					If .Override = YesNoType.No Then
						.Description = typPricingParam.Description
						.Quantity = 1D
						.Total = CDbl(RoundNumber(typPricingSearch.FixedValue, -1))
					End If
				End With
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Looks up the onforwarding minimum for both the sender and receiver areas and adds them
	''' together. If neither lookup succeeds, the row is replaced with a blank one.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingMinimumInvoiceValue(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim bSenderResult As Boolean, bReceiverResult As Boolean
			Dim typSenderPricingSearch As New cls_PricingSearch
			Dim typReceiverPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmOnforwardingMinimumInvoiceValue

			With typSenderPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.SenderAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			With typReceiverPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ReceiverAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			bSenderResult = CBool(clsPricing.GetDebtorPricingValues(typSenderPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters))
			bReceiverResult = CBool(clsPricing.GetDebtorPricingValues(typReceiverPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters))

			If bSenderResult Or bReceiverResult Then
				With typConsignment
					With .ExtraChargeLines(iLineNo)
						Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)
						.ChargeID = typExtraCharge.ID
						.GLAccountID = typExtraCharge.GLAccountID
						._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
						._ChargeCode = typPricingParam.Code
						.Description = typPricingParam.Description

						If .Override = YesNoType.No Then
							.Quantity = 1D
							.Total = CDbl(RoundNumber(typSenderPricingSearch.FixedValue, -1))
							.Total += CDbl(RoundNumber(typReceiverPricingSearch.FixedValue, -1))
						End If
					End With
				End With
			Else
				typConsignment.ExtraChargeLines(iLineNo) = New cls_TMS_ConsignmentExtraCharges
			End If
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Charges the onforwarding consignment fee for the sender and receiver areas with quantity 1,
	''' e.g. 12 + 8 = 20. When neither area is priced, the row becomes a blank one.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingConsignmentFee(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim bSenderResult As Boolean, bReceiverResult As Boolean
			Dim typSenderPricingSearch As New cls_PricingSearch
			Dim typReceiverPricingSearch As New cls_PricingSearch

			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmOnForwardingConsignmentFee

			With typSenderPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.SenderAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			With typReceiverPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ReceiverAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			bSenderResult = (clsPricing.GetDebtorPricingValues(typSenderPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters) = TrueFalseErrorType.True)
			bReceiverResult = (clsPricing.GetDebtorPricingValues(typReceiverPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters) = TrueFalseErrorType.True)

			If bSenderResult Or bReceiverResult Then
				With typConsignment
					With .ExtraChargeLines(iLineNo)
						Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

						.ChargeID = typExtraCharge.ID
						.GLAccountID = typExtraCharge.GLAccountID
						._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
						._ChargeCode = typPricingParam.Code
						.Description = typPricingParam.Description

						If .Override = YesNoType.No Then
							.Quantity = 1D
							.Total = CDbl(RoundNumber(typSenderPricingSearch.FixedValue, -1))
							.Total += CDbl(RoundNumber(typReceiverPricingSearch.FixedValue, -1))
						End If
					End With
				End With
			Else
				typConsignment.ExtraChargeLines(iLineNo) = New cls_TMS_ConsignmentExtraCharges
			End If
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Moves the onforwarding subtotal into an extra-charge row with quantity 1; a zero
	''' onforwarding subtotal blanks the row instead.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingLineHaulCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmOnForwardingLineHaulCharge

			If typConsignment._OnforwardingSubTotal <> 0 Then
				With typConsignment
					With .ExtraChargeLines(iLineNo)
						Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)
						.ChargeID = typExtraCharge.ID
						.GLAccountID = typExtraCharge.GLAccountID
						._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
						._ChargeCode = typPricingParam.Code
						.Description = typPricingParam.Description
						If .Override = YesNoType.No Then
							.Quantity = 1D
							.Total = CDbl(typConsignment._OnforwardingSubTotal)
						End If
					End With
				End With
			Else
				typConsignment.ExtraChargeLines(iLineNo) = New cls_TMS_ConsignmentExtraCharges
			End If
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices the OPL row from a pallet rate for a preforwarding sender area, an onforwarding
	''' receiver area, or both, each multiplied by the row quantity. Quantity 2 with rates 15 and 20
	''' gives 70. An overridden row is left entirely alone.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingPalletRate(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef sErrorMessage As String)
		Try
			If typConsignment.ExtraChargeLines(iLineNo).Override = YesNoType.Yes Then Exit Try

			Dim typPricingSearch As New cls_PricingSearch
			Dim decPreforwardingAmount As Decimal = 0D
			Dim decOnforwardingAmount As Decimal = 0D
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmOnforwardingPalletRate

			With typConsignment
				If ._SenderAreaIsPreforwarding Then
					With typPricingSearch
						.PricingCodeID = typPricingParam.ID
						.IsQuantityBreak = typPricingParam.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.SenderAreaID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With

					' The failure is reported with the area code and description, and pricing
					' continues with the search's fixed value.
					If GetDebtorPricing(typPricingSearch) <> TrueFalseErrorType.True Then
						sErrorMessage &= Me._typConnection.chlHandler.GetMLMessage("Pricing_Consignment_1", {._SenderAreaCode & " - " & ._SenderAreaDescription}) & vbNewLine
					End If
					decPreforwardingAmount = typPricingSearch.FixedValue
				End If

				If ._ReceiverAreaIsOnforwarding Then
					' The same search object is reused. The sender amount has already been copied
					' out, so overwriting the search does not change it.
					With typPricingSearch
						.PricingCodeID = typPricingParam.ID
						.IsQuantityBreak = typPricingParam.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.ReceiverAreaID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With

					If GetDebtorPricing(typPricingSearch) <> TrueFalseErrorType.True Then
						sErrorMessage &= Me._typConnection.chlHandler.GetMLMessage("Pricing_Consignment_2", {._ReceiverAreaCode & " - " & ._ReceiverAreaDescription}) & vbNewLine
					End If
					decOnforwardingAmount = typPricingSearch.FixedValue
				End If

				' With neither amount, the total is zeroed without stamping the row.
				' RemoveDeletedExtraCharges still keeps this row for pre- and on-forwarding
				' consignments.
				If decPreforwardingAmount = 0 And decOnforwardingAmount = 0 Then
					.ExtraChargeLines(iLineNo).Total = 0D
					Exit Try
				End If

				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = typPricingParam.Code
					.Description = typPricingParam.Description
					If .Quantity = 0 Then .Quantity = 1D
					.Total = (.Quantity * decPreforwardingAmount) + (.Quantity * decOnforwardingAmount)
				End With
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Prices the AQIS row for the debtor, charge zone and freight type. If the debtor has no
	''' price, the lookup is repeated with debtor 0. Unlike GetDebtorPricing, both attempts use
	''' GetPricingValues.
	''' </summary>
	Private Sub ExtraCharge_AQIS(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim lReturn As TrueFalseErrorType
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmAQIS

			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ChargeZoneID
				.PricingTableID_3 = typConsignment.FreightTypeID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			lReturn = clsPricing.GetPricingValues(typPricingSearch, Me._typConnection)
			If lReturn = TrueFalseErrorType.False Then
				typPricingSearch.PricingTableID_1 = 0
				clsPricing.GetPricingValues(typPricingSearch, Me._typConnection)
			End If


			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_Code(typPricingParam.Code, Me._typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = typPricingParam.Code

					If .Override = YesNoType.No Then
						.Description = typPricingParam.Description
						.Quantity = 1D
						.Total = CDbl(RoundNumber(typPricingSearch.FixedValue, -1))
					End If
				End With
			End With
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Splits row totals by code. MIN totals go to decMinInvAmount, and any overridden MIN sets
	''' bOverrideMinInvAmount, which stays True once set. FL totals go to decFuelLevyAmount, and
	''' OCM, OCUB and OFR to the onforwarding total. Everything else, including DG and blank rows,
	''' goes to decTotalOtherExtraCharges; overridden ones are also added to the override total, and
	''' DG also to decDGAmount. The override total and flag are not reset here, so they add onto the
	''' caller's values.
	''' </summary>
	Private Function GetTotalExtraCharges(ByVal typConsignment As cls_TMS_Consignment, ByRef decTotalOtherExtraCharges As Decimal, ByRef decTotalOtherExtraCharges_Override As Decimal, ByRef decMinInvAmount As Decimal, ByRef decOnforwardingMinInvAmount As Decimal, ByRef decFuelLevyAmount As Decimal, ByRef decTotalOnforwarding_ExclOnforwardingMin As Decimal, ByRef bOverrideMinInvAmount As Boolean, ByRef decDamageWaiverAmount As Decimal, ByRef decDGAmount As Decimal) As Boolean
		GetTotalExtraCharges = False

		Try

			decTotalOtherExtraCharges = 0D
			decMinInvAmount = 0D
			decOnforwardingMinInvAmount = 0D
			decFuelLevyAmount = 0D
			decTotalOnforwarding_ExclOnforwardingMin = 0D
			decDamageWaiverAmount = 0D
			decDGAmount = 0D
			With typConsignment
				For lIndex As Integer = 0 To .ExtraChargeLines.Length - 1
					Select Case .ExtraChargeLines(lIndex)._ChargeCode
						Case "MIN"
							decMinInvAmount += .ExtraChargeLines(lIndex).Total
							If Not bOverrideMinInvAmount Then bOverrideMinInvAmount = (.ExtraChargeLines(lIndex).Override = YesNoType.Yes)
						Case "FL"
							decFuelLevyAmount += .ExtraChargeLines(lIndex).Total
						Case "OCM", "OCUB", "OFR" 'Onforward
							decTotalOnforwarding_ExclOnforwardingMin += .ExtraChargeLines(lIndex).Total
						Case Else
							Select Case .ExtraChargeLines(lIndex)._ChargeCode
								Case "DG"
									decDGAmount += .ExtraChargeLines(lIndex).Total
							End Select
							decTotalOtherExtraCharges += .ExtraChargeLines(lIndex).Total
							If .ExtraChargeLines(lIndex).Override = YesNoType.Yes Then decTotalOtherExtraCharges_Override += .ExtraChargeLines(lIndex).Total
					End Select
				Next
			End With

			GetTotalExtraCharges = True

		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the debtor's overlength unit value (FixedValue) and minimum (MinimumValue) through
	''' the ByRef arguments. Returns True unless an exception was caught.
	''' </summary>
	Private Function GetOverlengthCharge(ByVal typConsignment As cls_TMS_Consignment, ByRef decUnitValue As Decimal, ByRef decMinValue As Decimal) As Boolean
		GetOverlengthCharge = False

		Try
			Dim typPricingSearch As New cls_PricingSearch
			Dim typPricingParam As ManageParameters.cls_Param

			typPricingParam = Me.typPrcCodeVar.prmOverlengthCharge
			With typPricingSearch
				.PricingCodeID = typPricingParam.ID
				.IsQuantityBreak = typPricingParam.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)

			decMinValue = CDec(typPricingSearch.MinimumValue)
			decUnitValue = CDec(typPricingSearch.FixedValue)

			GetOverlengthCharge = True
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Looks up pricing in the debtor's own table. When that returns False, it sets
	''' PricingTableID_1 to 0 and retries with GetDebtorPricingValues. The search object is changed,
	''' so callers that reuse it must reset PricingTableID_1, as ExtraCharge_Demurrage does. An
	''' Error result is returned without a retry.
	''' </summary>
	Private Function GetDebtorPricing(ByRef typPricingSearch As cls_PricingSearch) As TrueFalseErrorType
		GetDebtorPricing = TrueFalseErrorType.False

		Try
			GetDebtorPricing = clsPricing.GetPricingValues(typPricingSearch, Me._typConnection)
			If GetDebtorPricing = TrueFalseErrorType.False Then
				typPricingSearch.PricingTableID_1 = 0
				GetDebtorPricing = clsPricing.GetDebtorPricingValues(typPricingSearch, Me._typConnection.chlHandler, Me._typConnection.prmParameters)
			End If
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Loads the quantity-break bands for the debtor and falls back to debtor 0 when none are
	''' found. typResult receives the bands used by the cumulative walks in GetCommodityPrice and
	''' SetSubTotal.
	''' </summary>
	Private Function GetDebtorPricingValues_QtyBreak(ByRef typPricingSearch As cls_PricingSearch, ByRef typResult() As cls_PricingQuantityBreak) As TrueFalseErrorType
		GetDebtorPricingValues_QtyBreak = TrueFalseErrorType.False

		Try
			GetDebtorPricingValues_QtyBreak = clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)
			If GetDebtorPricingValues_QtyBreak = TrueFalseErrorType.False Then
				typPricingSearch.PricingTableID_1 = 0
				GetDebtorPricingValues_QtyBreak = clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)
			End If
		Catch ex As Exception
			Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Function


End Class
