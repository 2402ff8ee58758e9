''' <summary>
''' Prices a transport consignment. It totals line weights and cubes, converts cube into chargeable
''' weight, prices freight by the larger of weight and cubic weight, and prices commodity lines one
''' by one. It then rebuilds and prices the header extra-charge rows and derives tax, total, the
''' priced flags and the financial status. Calculate drives the whole path, calling SetLinesInfo,
''' the cubic conversions, Charge_ByWeight/SetSubTotal, GenerateAutomaticExtraCharges,
''' CalcExtraCharges (one ExtraCharge_ handler per charge code), RemoveDeletedExtraCharges and
''' SetLineChargeDetail in that order, each step reading what the previous one wrote into the
''' consignment. Most price lookups go through fallback chains that retry with debtor or area keys
''' cleared, and misses are collected into one message shown according to the client's advice-type
''' preference.
''' </summary>
Public Class Consignment
	Inherits Pricing.Consignment

	''' <summary>
	''' ID of the CONSIGN_FIN_STATUS parameter whose NumField1 is 1; Calculate stamps it on the
	''' consignment when both the freight and the commodity lookups reported a price.
	''' </summary>
	Private _lConsignFinancialStatusID_Price As Long
	''' <summary>
	''' ID of the CONSIGN_FIN_STATUS parameter whose NumField1 is 0; Calculate stamps it when either
	''' the freight or a commodity lookup missed.
	''' </summary>
	Private _lConsignFinancialStatusID_Enter As Long
	''' <summary>
	''' Parameter ID for the CUMULATIVE debtor pricing method; a customer whose DebtorPricingMethod
	''' equals it is priced through quantity-break tables in SetSubTotal and GetCommodityPrice
	''' instead of one rate plus fixed amount.
	''' </summary>
	Private _lDebtorPricingMethod_Cumulative As Long
	''' <summary>
	''' Parameter ID for the % price calculation type; the dangerous goods and damage waiver
	''' handlers compare the customer's charge type against it to choose a percentage of the
	''' subtotal over a flat amount.
	''' </summary>
	Private _lPricingCalcType_Percentage As Long
	''' <summary>
	''' Holds the charge-method IDs (cubic, weight, length) that GetCommodityChargeQty matches
	''' against a commodity's NumField1.
	''' </summary>
	Private _typCommodityChargeMethod As Pricing.clsCommodityChargeMethodVariables
	Private _typCommodityVar As Pricing.clsCommodityVariables
	Private _typConnection As DBStructure.clsConnectionVars
	''' <summary>
	''' Overall pricing method for the Calculate call in progress, re-read from the customer each
	''' time; GetPricingBreakQty uses it to decide which lines pool their quantities.
	''' </summary>
	Private _eOverAllMethod As Pricing.enumConOverallPricingMethod
	''' <summary>
	''' Pricing-code parameters (freight, cubic, fuel levy and each extra-charge code) that every
	''' lookup in this class takes its PricingCodeID, quantity-break flag, code and description
	''' from.
	''' </summary>
	Friend typPrcCodeVar As clsPricingCodeVariables
	Private typConsignmentClientPref As DBStructure.clsDefaultValueVar
	''' <summary>
	''' Decides whether a pricing error message pops up on save, on calculate or on both; read once
	''' in the constructor.
	''' </summary>
	Private _ePricingAlertType As Pricing.enumConsignmentPricingAdviceType

	''' <summary>
	''' The connection bundle is built first because every lookup object created afterwards is
	''' initialised from _typConnection; moving those steps above it would hand them an unset
	''' connection.
	''' </summary>
	Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler)
		MyBase.New(chlHandler)
		Dim objManageParameters As New ManageParameters.clsManageParameters
		objManageParameters.CentralHandler = chlHandler
		_typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, _
					chlHandler.DatabaseObject, chlHandler.MultiLingualObject, objManageParameters)

		' Client preferences of the CONSIGNMENT group; only PRICING_ADVICE_TYPE is read from it,
		' below.
		typConsignmentClientPref = New DBStructure.clsDefaultValueVar(_typConnection, "CONSIGNMENT")

		typPrcCodeVar = New clsPricingCodeVariables
		' Initialise must run before any pricing method, since each of them reads parameter IDs
		' and codes from typPrcCodeVar.
		typPrcCodeVar.Initialise(_typConnection)

		_typCommodityChargeMethod = New Pricing.clsCommodityChargeMethodVariables(_typConnection)
		_typCommodityVar = New Pricing.clsCommodityVariables(_typConnection)
		_lDebtorPricingMethod_Cumulative = _typConnection.prmParameters.GetParamID("DEBTOR_PRICING_METHOD", ManageParameters.SearchParam_Types.Code, "CUMULATIVE")
		_lPricingCalcType_Percentage = _typConnection.prmParameters.GetParamID("PRICE_CALC_TYPE", ManageParameters.SearchParam_Types.Code, "%")
		' Both financial status IDs are found by the NumField1 value of CONSIGN_FIN_STATUS rows
		' rather than by code.
		_lConsignFinancialStatusID_Price = Val(_typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 1))
		_lConsignFinancialStatusID_Enter = Val(_typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, 0))

		' The preference holds a key into CONSIGNMENT_PRICE_ADVICE_TYPE; Val turns a missing or
		' non-numeric preference into 0 before that lookup.
		Dim lAlertType As Long = Val(typConsignmentClientPref.GetValue("PRICING_ADVICE_TYPE", DBStructure.clsDefaultValueVar.EnumReturnValue.Value))
		' The parameter row's NumField1, not its ID, is cast to the advice-type enum that
		' Calculate switches on.
		_ePricingAlertType = CType(_typConnection.prmParameters.GetParamClass("CONSIGNMENT_PRICE_ADVICE_TYPE", lAlertType).NumField1, Pricing.enumConsignmentPricingAdviceType)
	End Sub

	''' <summary>
	''' Copies the results gathered during Calculate onto each consignment line so lines carry their
	''' own charge quantity, rate, total and tax. Commodity lines take their per-line detail from
	''' _CommodityDetail at the same index; all other lines share the consignment-wide freight rate.
	''' Returns True once every line is written; an exception goes to Err_Handler and leaves False.
	''' </summary>
	Private Function SetLineChargeDetail(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
		ByVal typChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean

		SetLineChargeDetail = False
		Try

			With typConsignment
				For lConLineIndex = 0 To .ConsignmentLines.Length - 1
					With .ConsignmentLines(lConLineIndex)
						' Every line gets the default tax ID captured at the start of Calculate,
						' whatever its type.
						.TaxID = typChargeDetail.TaxID


						If .CommodityID > 0 Then
							' Commodity lines are always marked with the commodity charge item,
							' even when their price lookup failed.
							.ChargingMethodID = typPrcCodeVar.lChargeItem_Commodity

							' SetLinesInfo stores an empty detail object for a commodity line
							' whose break lookup failed, so that line is copied with whatever that
							' empty object holds; a Nothing slot leaves the line's charge fields
							' as they were.
							If Not IsNothing(typChargeDetail._CommodityDetail(lConLineIndex)) Then
								.ChargeQuantity = typChargeDetail._CommodityDetail(lConLineIndex).ChargeQty
								.ChargeRate = typChargeDetail._CommodityDetail(lConLineIndex).ChargeRate
								.ChargeFixedAmt = typChargeDetail._CommodityDetail(lConLineIndex).ChargeFixedAmt
								.MinChargeAmt = typChargeDetail._CommodityDetail(lConLineIndex).MinChargeAmt
								.LineTotal = typChargeDetail._CommodityDetail(lConLineIndex).LineTotal
							End If
						Else
							' Freight lines follow the basis Calculate chose for the whole
							' consignment: cube times the conversion unit when cubic weight won,
							' otherwise actual weight; quotes read the Qt fields. Example: QtCubic
							' 0.4 with a unit of 250 gives a charge quantity of 100.
							If typChargeDetail._ChargingByCubicWeight Then
								If typConsignment._IsQuote Then
									.ChargeQuantity = (.QtCubic * typChargeDetail._CubicUnit)
								Else
									.ChargeQuantity = (.Cubic * typChargeDetail._CubicUnit)
								End If
							Else
								If typConsignment._IsQuote Then
									.ChargeQuantity = .QtWeight
								Else
									.ChargeQuantity = .Weight
								End If
							End If
							' Rate and fixed amount come from SetSubTotal, which fills them only
							' in its non-cumulative branch; MinChargeAmt is set there only when
							' the minimum lifted the subtotal.
							.ChargeRate = typChargeDetail.ChargeRate
							.ChargeFixedAmt = typChargeDetail.ChargeFixedAmt
							.MinChargeAmt = typChargeDetail.MinChargeAmt

							.ChargingMethodID = typChargeDetail.ChargeMethodID
							' LineTotal is charge quantity times rate alone; the fixed amount and
							' minimum are recorded but not added in. Example: weight 120 at rate
							' 0.5 gives 60.
							.LineTotal = (.ChargeQuantity * .ChargeRate)
						End If
						' Tax takes the default rate as a percentage and looks it up again for
						' each line. Example: LineTotal 60 at rate 10 gives 6.
						.LineTax = (.LineTotal * (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) * 0.01))
					End With
				Next lConLineIndex
			End With

			SetLineChargeDetail = True

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the result of CalcExtraCharges, so False means extra-charge pricing threw; a missing
	''' price is reported instead through PricedOK, FinancialStatusID and the collected error
	''' message.
	''' </summary>
	Public Overrides Function Calculate(ByRef typConsignment As DBStructure.cls_TMS_Consignment) As Boolean

		Calculate = False
		Try
			Dim typCalc As New cls_CalculationVariables
			Dim decPreforwardingWeight, decCubic, decOnforwardingWeight, decTotalDGCubic As Decimal
			' Both indexes are filled ByRef by CalcExtraCharges. iMinInvValueRowIndex is passed
			' into its iFuelLevyLineNo parameter, so it ends up holding the FL row index, and
			' RemoveDeletedExtraCharges then receives it as the fuel levy row.
			Dim iOnforwardingPalletRateRowIndex As Integer = -1
			Dim iMinInvValueRowIndex As Integer = -1
			' Both flags start True and are cleared only by a lookup that reports a miss.
			Dim bChargePriceFound As Boolean = True
			Dim bCommodityPriceFound As Boolean = True
			Dim decCubicUnit As Decimal = 0
			Dim sErrorMessage As String = ""
			Dim typLineChargeDetail As New cls_ConsignmentLineChargeDetail
			' Defaults describe a weight-based charge with the default tax; the cubic branch below
			' switches ChargeMethodID when cubic weight wins.
			With typLineChargeDetail
				.TaxID = DBStructure.clsTax.GetDefaultTaxID(_typConnection)
				.ChargeMethodID = typPrcCodeVar.lChargeItem_Kgs
			End With

			With typConsignment
				' The charge zone's cubic conversion factor, fetched once so SetLinesInfo can turn
				' each commodity line's cube into weight.
				decCubicUnit = GetCubicConversionUnit(.DebtorID, .Consignment_Date, typConsignment.ChargeZoneID, False)
			End With

			' The customer's pricing method is mapped to the overall-method enum through the
			' parameter's NumField1.
			_eOverAllMethod = Val(DBStructure.clsParamVar.GetEnum(_typConnection, "CON_OVERALL_PRICING_METHOD", typConsignment.Customer.ConsignmentPricingMethod, ManageParameters.ReturnTypes.NumField1, False))

			' Undefined or negative values fall back to per-line pricing, which GetPricingBreakQty
			' always resolves; a value its Select does not list would make every commodity line
			' fail its break lookup.
			If _eOverAllMethod = Pricing.enumConOverallPricingMethod.Undefined Or _eOverAllMethod < 0 Then _eOverAllMethod = Pricing.enumConOverallPricingMethod.ByConsignmentLine

			' SetLinesInfo must run first: it replaces typCalc with fresh totals and prices each
			' commodity line, and every conversion below reads those totals.
			SetLinesInfo(typLineChargeDetail, typConsignment, typCalc, decCubicUnit, sErrorMessage, bCommodityPriceFound)
			' Freight-line cube converted to weight with the charge zone's factor;
			' GetCubicConversion returns 0 without a lookup when the cube is 0.
			decCubic = GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, _
																			typCalc.TotalCubic, typConsignment.ChargeZoneID, False)
			decPreforwardingWeight = GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, _
																			typCalc.TotalCubic_Commodity, typConsignment.ChargeZoneID, False)

			' Onforwarding cube is converted twice, once with the sender area's onforwarding
			' factor and once with the receiver area's. Example: cube 2 with factors 100 and 150
			' gives 200 and 300, summed to 500 below.
			decOnforwardingWeight = GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, _
																		typCalc.TotalCubic_Onforwarding, typConsignment.SenderAreaID, True)

			Dim decCubicOnForwardWeight2 As Decimal = GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, _
																		typCalc.TotalCubic_Onforwarding, typConsignment.ReceiverAreaID, True)


			typConsignment.CubicOnForwardWeight = decOnforwardingWeight + decCubicOnForwardWeight2

			' Dangerous goods cube converted with the charge zone factor; it replaces the DG
			' weight only when the consignment is charged by cube.
			decTotalDGCubic = GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, typCalc.TotalDangerousGoodsCubic, typConsignment.ChargeZoneID, False)
			typConsignment.CubicWeight = decCubic

			' Totals are reset before pricing. A SubTotal flagged by OverrideSubTotal is kept,
			' while OrgSubTotal always receives the computed price.
			If typConsignment.OverrideSubTotal = DBConnector.YesNoType.NO Then typConsignment.SubTotal = 0
			typConsignment.OrgSubTotal = 0
			typConsignment._OnforwardingSubTotal = 0
			' Weight pricing runs only when some weight or cube exists and the transport mode does
			' not ignore lines; otherwise only commodity prices and extra charges make up the
			' subtotal.
			If (typCalc.TotalWeight > 0 Or decCubic > 0 Or typCalc.TotalWeight_Onforwarding > 0 Or typConsignment.CubicOnForwardWeight > 0) _
				 And Not typConsignment._TransportMode_IgnoreLinesForPricing Then
				' Only freight-line weight or cube triggers freight pricing; a consignment whose
				' lines are all commodities is priced by its commodity lines alone.
				If typCalc.TotalWeight > 0 Or decCubic > 0 Then
					' Chargeable weight is the larger of actual and cubic weight, with ties going
					' to actual weight. Example: cube 2 with factor 250 gives 500 against an
					' actual 300, so the freight is priced at 500.
					If decCubic > typCalc.TotalWeight Then
						With typLineChargeDetail
							._ChargingByCubicWeight = True
							._CubicUnit = decCubicUnit
							.ChargeMethodID = typPrcCodeVar.lChargeItem_Cubic
						End With
						bChargePriceFound = Charge_ByWeight(typConsignment, decCubic, decOnforwardingWeight, decCubicOnForwardWeight2, sErrorMessage, typLineChargeDetail)
						typConsignment._PricedWeight = decCubic
						typConsignment.ChargeWeight = decCubic
						typConsignment.ChargeOnForwardWeight = decOnforwardingWeight + decCubicOnForwardWeight2
						' Swapping in the converted DG cube keeps the dangerous goods ratio
						' comparing cubic weight with cubic weight, since _PricedWeight is now the
						' cubic figure.
						typCalc.TotalDangerousGoodsWeight = decTotalDGCubic
					Else
						' Priced on actual freight weight; the onforwarding weight fills both the
						' pre- and onforwarding arguments here.
						bChargePriceFound = Charge_ByWeight(typConsignment, typCalc.TotalWeight, typCalc.TotalWeight_Onforwarding, typCalc.TotalWeight_Onforwarding, sErrorMessage, typLineChargeDetail)
						typConsignment._PricedWeight = typCalc.TotalWeight
						'Capture Pre-Forwarding Weight Here
						typConsignment.ChargeWeight = typCalc.TotalWeight
						' The onforwarding charge weight is recorded only when an onforwarding
						' subtotal exists.
						If typConsignment._OnforwardingSubTotal = 0 Then
							typConsignment.ChargeOnForwardWeight = 0
						Else
							typConsignment.ChargeOnForwardWeight = decOnforwardingWeight + decCubicOnForwardWeight2
						End If
					End If
				End If
			Else
				' No weight pricing took place, but the freight weight is still recorded as the
				' charge weight.
				typConsignment.ChargeWeight = typCalc.TotalWeight
			End If

			' Commodity prices are added only after Charge_ByWeight, because that call resets
			' SubTotal, OrgSubTotal and _OnforwardingSubTotal to 0 and would wipe anything added
			' earlier.
			If typConsignment.OverrideSubTotal = DBConnector.YesNoType.NO Then typConsignment.SubTotal += typCalc.TotalCommodityPrice_LineHaul
			typConsignment.OrgSubTotal += typCalc.TotalCommodityPrice_LineHaul
			typConsignment._OnforwardingSubTotal += typCalc.TotalCommodityPrice_Onforwarding

			' Rows are rebuilt before pricing so that each standard code has exactly one row for
			' CalcExtraCharges to price.
			GenerateAutomaticExtraCharges(typConsignment, typCalc)

			Calculate = CalcExtraCharges(typConsignment, False, typCalc, iMinInvValueRowIndex, iOnforwardingPalletRateRowIndex, sErrorMessage)
			' Drops rows that ended unpriced or zero-valued and moves the FL row to the end.
			Call RemoveDeletedExtraCharges(typConsignment, iMinInvValueRowIndex, iOnforwardingPalletRateRowIndex)

			With typConsignment
				' SubTotal is rounded with precision argument 2, while the other amounts in this
				' class use RoundNumber with -1.
				.SubTotal = Mod_Common.gcmlFunction.RoundNumber(.SubTotal, 2)
				' ExtraCharges is recomputed from the surviving rows, replacing the value
				' CalcExtraCharges left; the MIN row is left out because its amount already sits
				' in SubTotal.
				.ExtraCharges = GetConsignmentHeaderExtraCharges(typConsignment)
				' Tax is the default rate applied to subtotal plus extra charges. Example: 100 +
				' 20 at rate 10 gives 12 before rounding.
				.Tax = Mod_Common.gcmlFunction.RoundNumber(((.SubTotal + .ExtraCharges) * (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) / 100)), -1)
				.Total = .SubTotal + .ExtraCharges + .Tax
			End With

			' A consignment counts as priced only when the freight lookup and every commodity
			' lookup succeeded; extra-charge misses add to the message but do not clear these
			' flags.
			If bChargePriceFound And bCommodityPriceFound Then
				typConsignment.FinancialStatusID = _lConsignFinancialStatusID_Price
				typConsignment.PricedOK = DBConnector.YesNoType.YES
				typConsignment.ExtraChargesPricedOK = DBConnector.YesNoType.YES
			Else
				typConsignment.FinancialStatusID = _lConsignFinancialStatusID_Enter
				typConsignment.PricedOK = DBConnector.YesNoType.NO
				typConsignment.ExtraChargesPricedOK = DBConnector.YesNoType.NO
			End If

			' Onforwarding cost is worked out from the freight weight and both converted
			' onforwarding weights.
			clsConsignmentCosting.GetOnforwardingCost(typConsignment, typCalc.TotalWeight, decOnforwardingWeight, decCubicOnForwardWeight2, _typConnection)

			' Line details are written last, after SubTotal and the extra charges are final.
			SetLineChargeDetail(typConsignment, typLineChargeDetail)

			' All pricing misses were collected into sErrorMessage by the steps above; nothing is
			' shown when messages are suppressed.
			If sErrorMessage <> "" Then
				If _typConnection.chlHandler.SuppressMessages = False Then
					With typConsignment
						' The advice type alone decides whether a popup appears, and _IsFromSaving
						' tells a save from a plain recalculation; any other advice value shows no
						' popup, though the status bar still gets the message.
						Select Case _ePricingAlertType
							Case Pricing.enumConsignmentPricingAdviceType.PopupWhenSaving
								If ._IsFromSaving Then _typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
							Case Pricing.enumConsignmentPricingAdviceType.PopupWhenCalculate
								If Not ._IsFromSaving Then _typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
							Case Pricing.enumConsignmentPricingAdviceType.PopupForBoth
								_typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
						End Select
					End With
					_typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
				End If

			End If

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Makes sure a row with the given charge code exists. An existing row is left untouched;
	''' otherwise the first row with an empty code is reset and reused, and only when none exists
	''' does the array grow by one. The new row carries just the code; the matching ExtraCharge_
	''' handler fills in the rest when it is priced.
	''' </summary>
	Private Function AddExtraCharge(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal sCode As String)

		Try
			Dim iRowIndex As Integer = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sCode)
			With typConsignment
				If iRowIndex < 0 Then
					iRowIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "")
					If iRowIndex < 0 Then
						' ReDim Preserve grows the array by one and keeps the existing rows; the
						' new slot is at the old length.
						ReDim Preserve .ExtraChargeLines(.ExtraChargeLines.Length)
						iRowIndex = .ExtraChargeLines.Length - 1
						.ExtraChargeLines(iRowIndex) = New DBStructure.cls_TMS_ConsignmentExtraCharges
						.ExtraChargeLines(iRowIndex)._ChargeCode = sCode
					Else
						.ExtraChargeLines(iRowIndex) = New DBStructure.cls_TMS_ConsignmentExtraCharges
						.ExtraChargeLines(iRowIndex)._ChargeCode = sCode
					End If
				End If
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns the index of the first row whose code equals sChargeCode, or -1 when none matches.
	''' Because VB's = treats Nothing as an empty string, searching for "" also finds rows whose
	''' code was never set.
	''' </summary>
	Private Function GetExtraChargeRowIndex(ByVal typExtraChargeLines() As DBStructure.cls_TMS_ConsignmentExtraCharges, _
																ByVal sChargeCode As String) As Integer

		GetExtraChargeRowIndex = -1
		Try
			For lLineNo = 0 To typExtraChargeLines.Length - 1
				If typExtraChargeLines(lLineNo)._ChargeCode = sChargeCode Then
					GetExtraChargeRowIndex = lLineNo
					Exit For
				End If
			Next lLineNo

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Rebuilds the extra-charge rows before pricing. Some existing rows are kept as clones and the
	''' rest are dropped, so they are recreated and repriced from scratch, then every standard code
	''' is made sure to have a row. The MIN row is requested only when lines are priced, and the DG
	''' row only when dangerous goods weight exists.
	''' </summary>
	Private Function GenerateAutomaticExtraCharges(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
														ByVal typCalc As cls_CalculationVariables)

		Try
			With typConsignment
				Dim ExtraCharges(-1) As DBStructure.cls_TMS_ConsignmentExtraCharges

				For Each typConExtraCharge In .ExtraChargeLines
					' A row is dropped only when all of these hold: not overridden, neither area
					' pre- or onforwarding, code not HD, and not the transport mode's own charge.
					' A demurrage row is always kept. So when either area flag is set, every row
					' survives.
					If Not (typConExtraCharge.Override <> DBConnector.YesNoType.YES _
								And typConsignment._SenderAreaIsPreforwarding = False _
								And typConsignment._ReceiverAreaIsOnforwarding = False _
								And typConExtraCharge._ChargeCode <> "HD" _
								And (._TransportMode_ExtraChargeID <= 0 OrElse _
								typConExtraCharge.ChargeID <> ._TransportMode_ExtraChargeID)) _
							OrElse typConExtraCharge._ChargeCode = typPrcCodeVar.prmDemurrage.Code Then
						ReDim Preserve ExtraCharges(ExtraCharges.Length)
						' Clone puts copies in the new array, so edits made while pricing do not
						' reach the objects the consignment held before.
						ExtraCharges(ExtraCharges.Length - 1) = typConExtraCharge.Clone
					End If
				Next
				.ExtraChargeLines = ExtraCharges

				' DG weight here is the raw line total from SetLinesInfo, since
				' GenerateAutomaticExtraCharges runs before any cubic swap could matter for the
				' check.
				If typCalc.TotalDangerousGoodsWeight <> 0 Then AddExtraCharge(typConsignment, "DG")
				' AddExtraCharge itself skips codes already present, so each of these codes ends
				' with a single row.
				If Not GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "BC") >= 0 Then AddExtraCharge(typConsignment, "BC")
				If Not GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "EXP") >= 0 Then AddExtraCharge(typConsignment, "EXP")
				If Not GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "FL") >= 0 Then AddExtraCharge(typConsignment, "FL")
				If Not GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "AQIS") >= 0 Then AddExtraCharge(typConsignment, "AQIS")
				' MIN is requested on every call when lines are priced; AddExtraCharge leaves an
				' existing MIN row alone.
				If Not typConsignment._TransportMode_IgnoreLinesForPricing Then AddExtraCharge(typConsignment, "MIN")
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Rebuilds the row array keeping only rows still meaningful after pricing, rounds each kept
	''' Total, and appends the fuel levy row last. Each row is tested once, so a row meeting several
	''' conditions is added only once.
	''' </summary>
	Private Sub RemoveDeletedExtraCharges(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
														ByRef iFuelLevyLineNo As Integer, ByVal iOnforwardingPalletRateRowIndex As Integer)


		Try
			Dim typExtraCharges(-1) As DBStructure.cls_TMS_ConsignmentExtraCharges

			With typConsignment
				For lLine = 0 To .ExtraChargeLines.Length - 1
					' A row survives if it is the transport mode's charge; or priced, not the FL
					' row and non-zero; or overridden and not the FL row; or the pallet-rate row
					' while an area is pre- or onforwarding; or carries the home delivery or
					' demurrage code.
					If (._TransportMode_ExtraChargeID > 0 _
						 AndAlso .ExtraChargeLines(lLine).ChargeID = ._TransportMode_ExtraChargeID) _
						OrElse (.ExtraChargeLines(lLine).ChargeID > 0 _
						AndAlso lLine <> iFuelLevyLineNo _
						AndAlso .ExtraChargeLines(lLine).Total <> 0) _
						OrElse (.ExtraChargeLines(lLine).Override = DBConnector.YesNoType.YES AndAlso lLine <> iFuelLevyLineNo) _
						OrElse ((typConsignment._SenderAreaIsPreforwarding OrElse typConsignment._ReceiverAreaIsOnforwarding) _
						AndAlso lLine = iOnforwardingPalletRateRowIndex) _
						OrElse (.ExtraChargeLines(lLine)._ChargeCode = typPrcCodeVar.prmHomeDelivery.Code AndAlso .ExtraChargeLines(lLine)._ChargeCode <> "") _
						OrElse (.ExtraChargeLines(lLine)._ChargeCode = typPrcCodeVar.prmDemurrage.Code AndAlso .ExtraChargeLines(lLine)._ChargeCode <> "") Then

						ReDim Preserve typExtraCharges(typExtraCharges.Length)
						typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(lLine)

						With typExtraCharges(typExtraCharges.Length - 1)
							' Kept rows have their Total rounded; the FL row appended below keeps
							' the Total ExtraCharge_FuelLevy already rounded.
							.Total = Mod_Common.gcmlFunction.RoundNumber(.Total, -1)
						End With
					End If
				Next lLine
				' The index comes from before this rebuild, so it is range-checked against the old
				' array; an FL row with ChargeID 0 is dropped.
				If iFuelLevyLineNo > -1 AndAlso iFuelLevyLineNo < .ExtraChargeLines.Length AndAlso .ExtraChargeLines(iFuelLevyLineNo).ChargeID > 0 Then
					ReDim Preserve typExtraCharges(typExtraCharges.Length)
					typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iFuelLevyLineNo)
				End If
				.ExtraChargeLines = typExtraCharges

			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Sums the Totals of every priced row (ChargeID above 0) except the MIN row, whose amount has
	''' already been moved into SubTotal. The sum is rounded after the Try, so a partial sum is
	''' still rounded when an exception stops the loop.
	''' </summary>
	Private Function GetConsignmentHeaderExtraCharges(ByRef typConsignment As DBStructure.cls_TMS_Consignment) As Decimal

		GetConsignmentHeaderExtraCharges = 0
		Try

			With typConsignment
				Dim lMinInvValueLineNo As Integer = GetExtraChargeRowIndex(.ExtraChargeLines, "MIN")

				For lLine = 0 To .ExtraChargeLines.Length - 1
					If .ExtraChargeLines(lLine).ChargeID > 0 _
															And lLine <> lMinInvValueLineNo Then
						GetConsignmentHeaderExtraCharges += .ExtraChargeLines(lLine).Total
					End If
				Next lLine
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try
		GetConsignmentHeaderExtraCharges = Mod_Common.gcmlFunction.RoundNumber(GetConsignmentHeaderExtraCharges, -1)


	End Function

	''' <summary>
	''' Walks the consignment lines once. For each line it gathers dangerous goods totals and
	''' commodity prices into typCalc and typLineChargeDetail, and accumulates the freight,
	''' commodity and onforwarding weight and cube totals that Calculate converts and prices. Quotes
	''' read the Qt fields and actual consignments read the entered fields; the two loops are
	''' otherwise the same. bCommodityPriceFound is reset to True and cleared by any commodity
	''' lookup miss.
	''' </summary>
	Private Function SetLinesInfo(ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail, ByVal typConsignment As DBStructure.cls_TMS_Consignment, _
														  ByRef typCalc As cls_CalculationVariables, _
																				ByVal decCubicUnit As Decimal, _
																				ByRef sErrorMessage As String, _
																				ByRef bCommodityPriceFound As Boolean) As Boolean


		SetLinesInfo = False
		Try
			Dim prmCommodityAreaToAreaDirect As ManageParameters.cls_Param
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim decCommodityChargeQty As Decimal
			Dim typCommPricingSearch As Pricing.cls_PricingSearch
			Dim typLineCommodityChargeDetail As cls_ConsignmentLineCommodityChargeDetail

			prmCommodityAreaToAreaDirect = typPrcCodeVar.prmCommodityAreaToAreaDirect
			With typPricingSearch
				' Base search for commodity prices; its keys are refilled per line and it is
				' cloned before each lookup.
				.PricingCodeID = prmCommodityAreaToAreaDirect.ID
				.PricingTableID_1 = typConsignment.DebtorID
				.IsQuantityBreak = prmCommodityAreaToAreaDirect.FlagField1
				.SearchDate = typConsignment.Consignment_Date.Date
			End With
			bCommodityPriceFound = True
			' typCalc is ByRef, so this replaces the caller's object and all totals restart at
			' zero on every call.
			typCalc = New cls_CalculationVariables
			With typConsignment
				If ._IsQuote Then
					For lConLine = 0 To .ConsignmentLines.Length - 1
						With .ConsignmentLines(lConLine)
							' Dangerous goods totals count flagged lines of every kind, commodity
							' or not.
							If .DGFreightFlag = DBConnector.YesNoType.YES Then
								typCalc.TotalDangerousGoodsWeight += CDbl(.QtWeight)
								typCalc.TotalDangerousGoodsCubic += CDbl(.QtCubic)
							End If

							' Commodity lines are priced one by one; their weight and cube go to
							' the commodity and onforwarding totals but never to TotalWeight, so
							' they are kept out of freight pricing.
							If .CommodityID > 0 Then
								' Charge quantity depends on the commodity's charge method: cube,
								' weight (the larger of actual and cubic), length, or items.
								decCommodityChargeQty = GetCommodityChargeQty(typConsignment, lConLine, .CommodityID, decCubicUnit)

								'Pricing Condition Value 2 - Debtor or Sender Area Price
								typPricingSearch.PricingTableID_1 = typConsignment.DebtorID
								typPricingSearch.PricingTableID_2 = typConsignment.SenderAreaID
								typPricingSearch.PricingTableID_3 = typConsignment.ReceiverAreaID


								typPricingSearch.PricingTableID_4 = .CommodityID
								typLineCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail
								' Cloning keeps the break quantity and lookup results of one line
								' from leaking into the next line's search.
								typCommPricingSearch = typPricingSearch.Clone
								' A failed break lookup stores an empty detail and skips the
								' line's totals, so its weight and cube are left out of every
								' total.
								If GetPricingBreakQty(_eOverAllMethod, typConsignment, lConLine, typCommPricingSearch, decCommodityChargeQty) _
									<> DBConnector.TrueFalseErrorType.True Then
									typLineChargeDetail._CommodityDetail(lConLine) = New cls_ConsignmentLineCommodityChargeDetail
								Else
									Dim bMinimumApplied As Boolean = False
									' A zero quantity skips the price lookup, so the line costs 0
									' and cannot flag a missing price.
									If decCommodityChargeQty = 0 Then
										typLineCommodityChargeDetail.LineTotal = 0
									Else
										' GetCommodityPrice fills the rate, fixed amount and
										' minimum back into typCommPricingSearch, which the next
										' lines copy into the line detail.
										typLineCommodityChargeDetail.LineTotal = GetCommodityPrice(lConLine, typConsignment, typCommPricingSearch, decCommodityChargeQty, sErrorMessage, ._CommodityCode, bMinimumApplied, bCommodityPriceFound)
									End If

									typLineCommodityChargeDetail.ChargeRate = typCommPricingSearch.VariableValue
									typLineCommodityChargeDetail.ChargeFixedAmt = typCommPricingSearch.FixedValue
									' MinChargeAmt is recorded only when the minimum actually
									' replaced the computed price.
									If bMinimumApplied = True Then
										typLineCommodityChargeDetail.MinChargeAmt = typCommPricingSearch.MinimumValue
									Else
										typLineCommodityChargeDetail.MinChargeAmt = 0
									End If

									typLineCommodityChargeDetail.ChargeQty = decCommodityChargeQty
									typCalc.TotalCommodityPrice_LineHaul += typLineCommodityChargeDetail.LineTotal
									typLineChargeDetail._CommodityDetail(lConLine) = typLineCommodityChargeDetail

									' Weight and cube are added only after a successful break
									' lookup, so they stay consistent with the priced lines.
									typCalc.TotalWeight_Onforwarding += CDbl(.QtWeight)
									typCalc.TotalCubic_Onforwarding += CDbl(.QtCubic)
									typCalc.TotalWeight_Commodity += CDbl(.QtWeight)
									typCalc.TotalCubic_Commodity += CDbl(.QtCubic)
								End If
							Else
								' Freight lines feed both the freight totals priced by weight and
								' the onforwarding totals.
								typCalc.TotalWeight += CDbl(.QtWeight)
								typCalc.TotalCubic += CDbl(.QtCubic)
								typCalc.TotalWeight_Onforwarding += CDbl(.QtWeight)
								typCalc.TotalCubic_Onforwarding += CDbl(.QtCubic)

							End If
						End With
					Next lConLine
				Else
					' Same logic as the quote loop, but reading the entered Weight, Cubic and
					' Items fields.
					For lConLine = 0 To .ConsignmentLines.Length - 1
						With .ConsignmentLines(lConLine)
							If .DGFreightFlag = DBConnector.YesNoType.YES Then
								typCalc.TotalDangerousGoodsWeight += CDbl(.Weight)
								typCalc.TotalDangerousGoodsCubic += CDbl(.Cubic)
							End If

							If .CommodityID > 0 Then
								decCommodityChargeQty = GetCommodityChargeQty(typConsignment, lConLine, .CommodityID, decCubicUnit)
								'Pricing Condition Value 2 - Debtor or Sender Area Price
								typPricingSearch.PricingTableID_1 = typConsignment.DebtorID
								typPricingSearch.PricingTableID_2 = typConsignment.SenderAreaID
								typPricingSearch.PricingTableID_3 = typConsignment.ReceiverAreaID


								typPricingSearch.PricingTableID_4 = .CommodityID
								typLineCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail
								typCommPricingSearch = typPricingSearch.Clone
								If GetPricingBreakQty(_eOverAllMethod, typConsignment, lConLine, typCommPricingSearch, decCommodityChargeQty) _
									<> DBConnector.TrueFalseErrorType.True Then
									typLineChargeDetail._CommodityDetail(lConLine) = New cls_ConsignmentLineCommodityChargeDetail
								Else
									Dim bMinimumApplied As Boolean = False
									If decCommodityChargeQty = 0 Then
										typLineCommodityChargeDetail.LineTotal = 0
									Else
										typLineCommodityChargeDetail.LineTotal = GetCommodityPrice(lConLine, typConsignment, typCommPricingSearch, decCommodityChargeQty, sErrorMessage, ._CommodityCode, bMinimumApplied, bCommodityPriceFound)
									End If
									typLineCommodityChargeDetail.ChargeRate = typCommPricingSearch.VariableValue
									typLineCommodityChargeDetail.ChargeFixedAmt = typCommPricingSearch.FixedValue
									If bMinimumApplied = True Then
										typLineCommodityChargeDetail.MinChargeAmt = typCommPricingSearch.MinimumValue
									Else
										typLineCommodityChargeDetail.MinChargeAmt = 0
									End If

									typLineCommodityChargeDetail.ChargeQty = decCommodityChargeQty
									typCalc.TotalCommodityPrice_LineHaul += typLineCommodityChargeDetail.LineTotal
									typLineChargeDetail._CommodityDetail(lConLine) = typLineCommodityChargeDetail

									typCalc.TotalWeight_Onforwarding += .Weight
									typCalc.TotalCubic_Onforwarding += .Cubic
									typCalc.TotalWeight_Commodity += .Weight
									typCalc.TotalCubic_Commodity += .Cubic
								End If

							Else
								typCalc.TotalWeight += .Weight
								typCalc.TotalCubic += .Cubic
								typCalc.TotalWeight_Onforwarding += .Weight
								typCalc.TotalCubic_Onforwarding += .Cubic
							End If
						End With
					Next lConLine
				End If

			End With
			SetLinesInfo = True
		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Builds and runs a commodity area-to-area search keyed by debtor, sender area, receiver area
	''' and commodity, returning the search with the values found. A commodity ID of 0 returns an
	''' empty search without a lookup.
	''' </summary>
	Private Function GetCommodityPricingCondition(ByVal typConsignment As DBStructure.cls_TMS_Consignment, _
																ByVal lCommodityID As Long) As Pricing.cls_PricingSearch


		GetCommodityPricingCondition = New Pricing.cls_PricingSearch
		Try

			If lCommodityID = 0 Then Exit Function

			Dim prmCommodityAreaToAreaDirect As ManageParameters.cls_Param

			prmCommodityAreaToAreaDirect = typPrcCodeVar.prmCommodityAreaToAreaDirect

			With GetCommodityPricingCondition
				.PricingCodeID = prmCommodityAreaToAreaDirect.ID
				.IsQuantityBreak = prmCommodityAreaToAreaDirect.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.SenderAreaID
				.PricingTableID_3 = typConsignment.ReceiverAreaID
				.PricingTableID_4 = lCommodityID
				.SearchDate = typConsignment.Consignment_Date.Date
			End With

			' One debtor lookup only, with no fallback to area or system prices.
			Pricing.clsPricing.GetDebtorPricingValues(GetCommodityPricingCondition, _typConnection.chlHandler, _typConnection.prmParameters)

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prices one commodity line. Cumulative-method customers are priced by walking the
	''' quantity-break table, others by quantity times rate plus fixed amount; either way the result
	''' is raised to the minimum if below it. Rate, fixed and minimum values are left in
	''' typPricingSearch for the caller, and a lookup miss appends a message and clears
	''' bCommodityPriceFound unless the subtotal is overridden.
	''' </summary>
	Private Function GetCommodityPrice(ByVal lConLineNo As Long, ByVal typConsignment As DBStructure.cls_TMS_Consignment, _
																ByRef typPricingSearch As Pricing.cls_PricingSearch, ByVal decQty As Decimal, _
																ByRef sErrorMessage As String, _
																ByVal sCommodityCode As String, _
																ByRef bMinimumApplied As Boolean, _
																ByRef bCommodityPriceFound As Boolean) As Decimal
		GetCommodityPrice = 0
		Try
			Dim iPricingResp As DBConnector.TrueFalseErrorType

			' Values are reset first, so a search cloned from an earlier line cannot lend its rate
			' to this one when the lookup finds nothing.
			With typPricingSearch
				.VariableValue = 0
				.FixedValue = 0
			End With
			With typConsignment
				If .Customer.DebtorPricingMethod = _lDebtorPricingMethod_Cumulative Then
					Dim typPricing() As Pricing.cls_PricingQuantityBreak
					iPricingResp = GetDebtorPricingValues_QtyBreak_AreaToArea(typPricingSearch, typPricing)
					Dim decTotalCharge As Decimal = 0
					Dim decLineQty As Decimal = decQty

					' Each break takes units up to its bound and reduces what remains. Example:
					' breaks 0-11 at 2.00 and 11-51 at 1.50 with quantity 20: the first gives
					' (11-0)-1 = 10 units, 20.00; the second gives the remaining 10 at 1.50,
					' 15.00; total 35.00 and the loop stops at 0 remaining.
					For lBreakLine = 0 To typPricing.Length - 1
						With typPricing(lBreakLine)
							Dim lNoOfUnits As Decimal = 0
							' A break counts in full when its upper bound minus one is within the
							' total quantity; a break starting at 0 counts one unit less.
							If .QtyTo - 1 <= decQty Then
								If .QtyFrom = 0 Then
									lNoOfUnits = (.QtyTo - .QtyFrom) - 1
								Else
									lNoOfUnits = .QtyTo - .QtyFrom
								End If
							Else
								If decLineQty < .QtyTo Then
									lNoOfUnits = decLineQty
								Else
									lNoOfUnits = .QtyTo - 1
								End If
							End If
							If lNoOfUnits > 0 Then
								decTotalCharge += (lNoOfUnits * .ValuePerUnit)
								decLineQty -= lNoOfUnits
							End If
							' Stops once the whole quantity is spread across breaks; later breaks
							' are not read.
							If decLineQty = 0 Then Exit For
						End With
					Next lBreakLine
					GetCommodityPrice = Mod_Common.gcmlFunction.RoundNumber(decTotalCharge, -1)
				Else
					iPricingResp = GetDebtorPricing_AreaToArea(typPricingSearch)
					' Example: quantity 10 at rate 3 with fixed amount 5 gives 35 before rounding.
					GetCommodityPrice = Mod_Common.gcmlFunction.RoundNumber((decQty * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
				End If
				' The minimum is compared after rounding and replaces the price unrounded.
				If GetCommodityPrice < typPricingSearch.MinimumValue Then
					GetCommodityPrice = typPricingSearch.MinimumValue
					bMinimumApplied = True
				Else
					bMinimumApplied = False
				End If

				' The miss message names the commodity code; an overridden subtotal suppresses it
				' and keeps the line counted as priced.
				If iPricingResp <> DBConnector.TrueFalseErrorType.True _
					And .OverrideSubTotal = DBConnector.YesNoType.NO Then

					sErrorMessage &= _typConnection.chlHandler.GetMLMessage("frmConsignment_46", {sCommodityCode}) _
											   & vbCrLf
					bCommodityPriceFound = False

				End If
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Returns the quantity a commodity line is charged on, chosen by the commodity's charge
	''' method: cube; the larger of actual weight and cube times decCubicUnit; length divided by
	''' 100; or, for any other method, items, falling back to pallets when items is 0. Quotes read
	''' the Qt fields.
	''' </summary>
	Private Function GetCommodityChargeQty(ByVal typConsignment As DBStructure.cls_TMS_Consignment, ByVal lConLineNo As Long, ByVal lCommodityID As Long, ByVal decCubicUnit As Decimal) As Decimal
		GetCommodityChargeQty = 0

		Try
			With typConsignment
				Select Case Val(_typCommodityVar.GetCommodity(lCommodityID, ManageParameters.ReturnTypes.NumField1))
					Case _typCommodityChargeMethod.lChargeMethodID_Cubic
						If ._IsQuote Then
							GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtCubic
						Else
							GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Cubic
						End If

					Case _typCommodityChargeMethod.lChargeMethodID_Weight
						Dim dWeight, dCubicWeight As Decimal
						If ._IsQuote Then
							dWeight = .ConsignmentLines(lConLineNo).QtWeight
							dCubicWeight = decCubicUnit * .ConsignmentLines(lConLineNo).QtCubic
						Else
							dWeight = .ConsignmentLines(lConLineNo).Weight
							dCubicWeight = decCubicUnit * .ConsignmentLines(lConLineNo).Cubic
						End If

						' Example: weight 40 and cube 0.2 with a unit of 250 gives a cubic weight
						' of 50, so 50 is charged.
						If dCubicWeight > dWeight Then
							GetCommodityChargeQty = dCubicWeight
						Else
							GetCommodityChargeQty = dWeight
						End If

					Case _typCommodityChargeMethod.lChargeMethodID_Length

						If ._IsQuote Then
							GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtLength
						Else
							GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Length
						End If
						' Example: a length of 250 gives a charge quantity of 2.5.
						GetCommodityChargeQty = GetCommodityChargeQty / 100

					Case Else
						If ._IsQuote Then
							' Items take priority; pallets are used only when the item count is 0.
							If .ConsignmentLines(lConLineNo).QtItems = 0 Then
								GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtPallets
							Else
								GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtItems
							End If

						Else
							If .ConsignmentLines(lConLineNo).Items = 0 Then
								GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Pallets
							Else
								GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Items
							End If
						End If
				End Select
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Prices the freight portion by weight through SetSubTotal after resetting SubTotal (unless
	''' overridden), OrgSubTotal and _OnforwardingSubTotal. The search uses the freight area-to-area
	''' code keyed by debtor, sender area and receiver area. Returns whether the price was found.
	''' </summary>
	Private Function Charge_ByWeight(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																	  ByVal decWeight As Decimal, _
																	  ByVal decPreforwardingWeight As Decimal, _
																	  ByVal decOnforwardingWeight As Decimal, _
																	  ByRef sErrorMessage As String, _
																	  ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
		'Purpose : Charge Rate By Weight
		'Outputs : N/A
		'Return  : True or False
		'Comments: N/A

		'Reset SubTotal Value Here Because Of Recursive Call
		Charge_ByWeight = False
		Try
			With typConsignment
				If typConsignment.OverrideSubTotal = DBConnector.YesNoType.NO Then .SubTotal = 0
				.OrgSubTotal = 0
				._OnforwardingSubTotal = 0
				Dim typPricingSearch As New Pricing.cls_PricingSearch
				With typPricingSearch
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_FreightAreaToAreaDirect
					.IsQuantityBreak = typPrcCodeVar.prmFreightAreaToAreaDirect.FlagField1
					.PricingTableID_1 = typConsignment.DebtorID
					.PricingTableID_2 = typConsignment.SenderAreaID
					.PricingTableID_3 = typConsignment.ReceiverAreaID
					.PricingTableID_4 = 0
					.PricingTableID_5 = 0

					' Only the date part is searched, so a time on the consignment date does not
					' change which rates apply.
					.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

					.SearchQuantity = decWeight
				End With
				' A zero weight skips the lookup and counts as priced.
				If decWeight = 0 Then
					Charge_ByWeight = True
				Else
					Charge_ByWeight = SetSubTotal(typConsignment, typPricingSearch, decWeight, sErrorMessage, typLineChargeDetail)
				End If
			End With
		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Adds the freight price for decWeight to SubTotal (unless overridden) and OrgSubTotal,
	''' applies the minimum to both, and records rate, fixed and minimum in typLineChargeDetail.
	''' Returns False after appending a message naming both areas when the lookup missed and the
	''' subtotal is not overridden; the amounts found by fallback still stand.
	''' </summary>
	Private Function SetSubTotal(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																			ByVal typPricingSearch As Pricing.cls_PricingSearch, _
																			ByVal decWeight As Decimal, _
																			ByRef sErrorMessage As String, _
																			ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
		'Purpose : Charge Rate By Weight
		'Outputs : N/A
		'Return  : True or False
		'Comments: N/A
		Dim iPricingResp As DBConnector.TrueFalseErrorType
		Dim typPricing() As Pricing.cls_PricingQuantityBreak

		SetSubTotal = False
		Try
			With typConsignment
				If .Customer.DebtorPricingMethod = _lDebtorPricingMethod_Cumulative Then
					iPricingResp = GetDebtorPricingValues_QtyBreak_AreaToArea(typPricingSearch, typPricing)
					Dim decTotalCharge As Decimal = 0
					' Cumulative pricing sums full breaks below the weight, then the partial break
					' with its fixed value. Example: breaks 0-100 at 0.5 and 100-500 at 0.4 with
					' fixed 10, weight 250: 100 x 0.5 = 50, then (250-100) x 0.4 + 10 = 70, total
					' 120.
					For lBreakLine = 0 To typPricing.Length - 1
						With typPricing(lBreakLine)
							If typPricing(lBreakLine).QtyTo <= decWeight Then
								decTotalCharge += ((typPricing(lBreakLine).QtyTo - typPricing(lBreakLine).QtyFrom) * typPricing(lBreakLine).ValuePerUnit)
							ElseIf .QtyFrom <= decWeight Then
								decTotalCharge += (((decWeight - typPricing(lBreakLine).QtyFrom) * typPricing(lBreakLine).ValuePerUnit) + typPricing(lBreakLine).FixedValue)
								Exit For
							Else
								' A break starting above the weight ends the walk, so breaks must
								' be listed in rising order.
								Exit For
							End If
						End With
					Next lBreakLine
					If .OverrideSubTotal = DBConnector.YesNoType.NO Then
						.SubTotal += Mod_Common.gcmlFunction.RoundNumber(decTotalCharge, -1)
					End If
					.OrgSubTotal += Mod_Common.gcmlFunction.RoundNumber(decTotalCharge, -1)
				Else

					' Non-cumulative pricing runs the four-step area-to-area fallback and charges
					' weight times rate plus fixed amount.
					iPricingResp = GetDebtorPricing_AreaToArea(typPricingSearch)

					If .OverrideSubTotal = DBConnector.YesNoType.NO Then
						.SubTotal += Mod_Common.gcmlFunction.RoundNumber((CDbl(decWeight) * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
					End If
					.OrgSubTotal += Mod_Common.gcmlFunction.RoundNumber((CDbl(decWeight) * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
					typLineChargeDetail.ChargeRate = typPricingSearch.VariableValue
					typLineChargeDetail.ChargeFixedAmt = typPricingSearch.FixedValue

				End If
				If .OverrideSubTotal = DBConnector.YesNoType.NO Then
					' The minimum applies to SubTotal only when it is not overridden; OrgSubTotal
					' is always raised to it.
					If .SubTotal < typPricingSearch.MinimumValue Then
						.SubTotal = typPricingSearch.MinimumValue
						typLineChargeDetail.MinChargeAmt = typPricingSearch.MinimumValue
					End If
				End If
				If .OrgSubTotal < typPricingSearch.MinimumValue Then .OrgSubTotal = typPricingSearch.MinimumValue
				If iPricingResp <> DBConnector.TrueFalseErrorType.True And .OverrideSubTotal = DBConnector.YesNoType.NO Then
					sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_3", {._SenderAreaCode, ._ReceiverAreaCode}) _
											   & vbCrLf
					Exit Function
				End If
			End With
			SetSubTotal = True
		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prices one extra-charge row by dispatching on its code to the matching ExtraCharge_ handler.
	''' A non-overridden row with quantity 0 is first set to 1 so quantity-based charges are not
	''' zero. An index past the end is skipped, and the function still returns True.
	''' </summary>
	Friend Function CalculateExtraChargeLine(ByRef sErrorMessage As String, ByVal typConsignment As DBStructure.cls_TMS_Consignment, _
																			 ByVal iExtraChargeLine As Integer, _
																			 Optional ByVal typCalc As cls_CalculationVariables = Nothing) As Boolean

		Try

			If iExtraChargeLine <= UBound(typConsignment.ExtraChargeLines) Then

				With typConsignment.ExtraChargeLines(iExtraChargeLine)
					If .Override = DBConnector.YesNoType.NO _
						 AndAlso .Quantity = 0 Then .Quantity = 1
				End With

				Select Case typConsignment.ExtraChargeLines(iExtraChargeLine)._ChargeCode
					Case "DG" : ExtraCharge_DangerousGoods(typConsignment, iExtraChargeLine, typCalc)
					Case "BC" : ExtraCharge_ConsignmentFee(typConsignment, iExtraChargeLine)
					Case "EXP" : ExtraCharge_ExpressCharges(typConsignment, iExtraChargeLine)
					Case "DEM" : ExtraCharge_Demurrage(typConsignment, iExtraChargeLine)
					Case "OPL" : ExtraCharge_OnforwardingPalletRate(typConsignment, iExtraChargeLine, sErrorMessage)
					' FL is left alone here; CalcExtraCharges prices it after the loop, once every
					' other row's Total is known.
					Case "FL"
					Case "HD" : ExtraCharge_HomeDelivery(typConsignment, iExtraChargeLine, sErrorMessage)
					Case "TAXI" : ExtraCharge_TaxiTruckRate(typConsignment, iExtraChargeLine, sErrorMessage)
					Case "AQIS" : ExtraCharge_AQIS(typConsignment, iExtraChargeLine)
					Case "MIN" : ExtraCharge_MinimumInvoiceValue(typConsignment, iExtraChargeLine, sErrorMessage)
					' An unknown code keeps its row only when it already has a charge ID;
					' otherwise the row is replaced by a blank one that AddExtraCharge can reuse.
					Case Else
						If typConsignment.ExtraChargeLines(iExtraChargeLine).ChargeID = 0 Then _
							typConsignment.ExtraChargeLines(iExtraChargeLine) = New DBStructure.cls_TMS_ConsignmentExtraCharges
				End Select

			End If

			CalculateExtraChargeLine = True

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prices every extra-charge row in array order, records where the FL and OPL rows are, then
	''' totals the rows and prices the fuel levy last. Row order matters: a handler that reads
	''' SubTotal sees it before the MIN row lifts it if that row comes later. Returns False only
	''' when an exception is caught.
	''' </summary>
	Private Function CalcExtraCharges(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																   ByVal bCalculateTotal As Boolean, _
																   ByVal typCalc As cls_CalculationVariables, _
																	 ByRef iFuelLevyLineNo As Integer, _
																	 ByRef iOnforwardingPalletRateRowIndex As Integer, _
																	 ByRef sErrorMessage As String) As Boolean

		'Purpose : Calculate All Extra Charges Charges
		'Inputs  : typConsignment - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		CalcExtraCharges = False
		Try
			Dim decTotalExtraCharges As Decimal = 0
			Dim decTotalOtherExtraCharges As Decimal = 0
			Dim bOverrideFuelLevy As Boolean = False
			Dim decFuelLevyRate As Decimal = 0
			Dim decTotalOtherExtraCharges_Override As Decimal = 0
			Dim decTotalOnforwarding_ExclOnforwardingMin As Decimal = 0
			Dim decDGAmount As Decimal = 0
			Dim iMinInvValueRowIndex As Integer = -1
			' Both indexes are ByRef and start at -1 so the caller can tell no FL or OPL row from
			' row 0.
			iFuelLevyLineNo = -1
			iOnforwardingPalletRateRowIndex = -1

			With typConsignment
				For lLine = 0 To .ExtraChargeLines.Length - 1

					'Get Extra Charge Row Index Which Is Dependent On Another Extra
					'Charge. e.g. Home Delivery
					Select Case typConsignment.ExtraChargeLines(lLine)._ChargeCode
						Case "FL" : iFuelLevyLineNo = lLine
						Case "OPL" : iOnforwardingPalletRateRowIndex = lLine
					End Select

					' Each row is priced in place through CalculateExtraChargeLine; its return
					' value is not needed here.
					CalculateExtraChargeLine(sErrorMessage, typConsignment, lLine, typCalc)
					' Only a MIN row still active once priced is recorded, so that fuel levy can
					' leave SubTotal out of its base.
					If .ExtraChargeLines(lLine)._ChargeCode = "MIN" AndAlso .ExtraChargeLines(lLine).ChargeID > 0 Then iMinInvValueRowIndex = lLine
				Next lLine
				' Splits row totals into non-fuel charges, fuel levy, the OCM/OCUB/OFR group and
				' dangerous goods; MIN rows are left out.
				Call GetTotalExtraCharges(typConsignment, decTotalOtherExtraCharges, decTotalOtherExtraCharges_Override, decTotalExtraCharges, decTotalOnforwarding_ExclOnforwardingMin, decDGAmount)
				'MIN Amount Has Excluded For Calculating Fuel Levy

				.ExtraCharges = decTotalOtherExtraCharges
				' An interim total used before the fuel levy is priced; Calculate later recomputes
				' Total from the final figures.
				.Total = Mod_Common.gcmlFunction.RoundNumber(.SubTotal + .ExtraCharges, -1)

				If iFuelLevyLineNo > -1 Then
					' The fuel levy is priced from the other rows' Totals, and from SubTotal only
					' when no MIN row is still active.
					ExtraCharge_FuelLevy(typConsignment, iFuelLevyLineNo, decFuelLevyRate, bOverrideFuelLevy, sErrorMessage, iMinInvValueRowIndex)
					' After this assignment decTotalExtraCharges holds the priced fuel levy rather
					' than the FL total summed before pricing.
					decTotalExtraCharges = typConsignment.ExtraChargeLines(iFuelLevyLineNo).Total
				End If

				.ExtraCharges += Mod_Common.gcmlFunction.RoundNumber(decTotalOnforwarding_ExclOnforwardingMin, -1)
				.ExtraCharges += decTotalExtraCharges
			End With

			CalcExtraCharges = True

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Trims the rows once minimum-invoice decisions are known, keeping only rows with a charge ID.
	''' MIN is kept only when the minimum was applied; OCM, OCUB and OFR only when the onforwarding
	''' minimum was not; FL and DG always; and any other row only if it is overridden or the minimum
	''' was not applied.
	''' </summary>
	Private Sub MinInvAmtApplied_RemoveOtherExtraCharges(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal bMinInvAmt_Added As Boolean, _
																													ByVal bMinInvAmtOnforward_Added As Boolean)

		'Purpose : Adjust the number of extra charges added to the consignment
		'Inputs  : typConsignment - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A


		Try
			Dim ExtraCharges(-1) As DBStructure.cls_TMS_ConsignmentExtraCharges

			With typConsignment
				For lLine = 0 To .ExtraChargeLines.Length - 1
					If .ExtraChargeLines(lLine).ChargeID > 0 Then

						Select Case .ExtraChargeLines(lLine)._ChargeCode
							Case "MIN"
								If bMinInvAmt_Added Then
									ReDim Preserve ExtraCharges(ExtraCharges.Length)
									ExtraCharges(ExtraCharges.Length - 1) = .ExtraChargeLines(lLine)
								End If
							Case "OCM", "OCUB", "OFR"
								If Not bMinInvAmtOnforward_Added Then
									ReDim Preserve ExtraCharges(ExtraCharges.Length)
									ExtraCharges(ExtraCharges.Length - 1) = .ExtraChargeLines(lLine)
								End If
							Case "FL"
								ReDim Preserve ExtraCharges(ExtraCharges.Length)
								ExtraCharges(ExtraCharges.Length - 1) = .ExtraChargeLines(lLine)
							Case "DG"
								ReDim Preserve ExtraCharges(ExtraCharges.Length)
								ExtraCharges(ExtraCharges.Length - 1) = .ExtraChargeLines(lLine)
							Case Else
								If .ExtraChargeLines(lLine).Override = DBConnector.YesNoType.YES _
									 Or Not bMinInvAmt_Added Then
									ReDim Preserve ExtraCharges(ExtraCharges.Length)
									ExtraCharges(ExtraCharges.Length - 1) = .ExtraChargeLines(lLine)
								End If

						End Select
					End If
				Next lLine
				.ExtraChargeLines = ExtraCharges
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Writes the rounded fuel levy amount into the FL row unless that row is overridden.
	''' </summary>
	Private Sub UpdateFuelLevyAmount(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal iFuelLevyLineNo As Integer, _
																																							 ByVal decFuelLevyAmount As Decimal)


		Try
			With typConsignment
				With .ExtraChargeLines(iFuelLevyLineNo)
					If .Override = DBConnector.YesNoType.NO Then
						.Total = Mod_Common.gcmlFunction.RoundNumber(decFuelLevyAmount, -1)
					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Returns the cubic conversion factor (the FixedValue of the cubic pricing code) for a debtor
	''' and table key 2. bOnForwardPreForward chooses the onforwarding cubic code and flag over the
	''' standard ones. SearchQuantity is 0, so a quantity-break table yields the factor for its
	''' lowest break.
	''' </summary>
	Public Function GetCubicConversionUnit(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, _
		ByVal lPricingTableID_2 As Long, ByVal bOnForwardPreForward As Boolean) As Decimal

		'Purpose : Get Cubic Conversion Unit
		'Inputs  : lDebtorID            - Debtor ID
		'          dteSearchDate        - Search Date
		'          lPricingTableID_2    - Pricing Table ID 2
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		GetCubicConversionUnit = 0
		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			With typPricingSearch
				If bOnForwardPreForward Then
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
					.IsQuantityBreak = typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
				Else

					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
					.IsQuantityBreak = typPrcCodeVar.prmCubic.FlagField1
				End If

				.PricingTableID_1 = lDebtorID
				.PricingTableID_2 = lPricingTableID_2
				.SearchDate = dteSearchDate.Date

				.SearchQuantity = 0
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			GetCubicConversionUnit = typPricingSearch.FixedValue

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Converts a cube to weight by multiplying it by the factor found for that cube. The cube is
	''' the search quantity, so a quantity-break table can give a different factor per size.
	''' Example: cube 1.5 with factor 250 gives 375. A cube of 0 returns 0 without a lookup.
	''' </summary>
	Public Overrides Function GetCubicConversion(ByVal lDebtorID As Long, _
																	ByVal dteSearchDate As Date, ByVal dCubic As Double, _
																	ByVal lPricingTableID_2 As Long, _
																	ByVal bOnForwardPreForward As Boolean) As Decimal

		'Purpose : Return The Cubic Conversion Rate
		'Inputs  : lDebtorID            - Debtor ID
		'          dteSearchDate        - Search Date

		Dim typPricingSearch As New Pricing.cls_PricingSearch

		GetCubicConversion = 0
		Try

			If dCubic = 0 Then Exit Function


			With typPricingSearch
				If bOnForwardPreForward Then
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
					.IsQuantityBreak = typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
				Else
					.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
					.IsQuantityBreak = typPrcCodeVar.prmCubic.FlagField1
				End If
				.PricingTableID_1 = lDebtorID
				.PricingTableID_2 = lPricingTableID_2
				.SearchDate = dteSearchDate.Date

				.SearchQuantity = dCubic
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			GetCubicConversion = dCubic * typPricingSearch.FixedValue

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Blanks a row in place rather than removing it: amounts, charge ID and fuel-levy flag are
	''' cleared and the code is set to "". The slot stays in the array and can be reused by
	''' AddExtraCharge; a missing code does nothing and still returns True.
	''' </summary>
	Private Function RemoveExtraCharge(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																								ByVal sExtraChargeCode As String) As Boolean

		RemoveExtraCharge = False
		Try

			Dim iExtraChargeRow As Integer = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sExtraChargeCode)

			If iExtraChargeRow > -1 Then
				With typConsignment.ExtraChargeLines(iExtraChargeRow)
					.Quantity = 0
					.ChargeID = 0
					.TaxAmount = 0
					.FixedAmount = 0
					.Total = 0

					._ChargeCode = ""
					._ApplyFuelLevy = DBConnector.YesNoType.NO
				End With
			End If

			RemoveExtraCharge = True

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Looks up the onforwarding minimum invoice value for one area with a single debtor lookup and
	''' returns its rounded fixed value.
	''' </summary>
	Private Function GetOnforwardingMinimumInvValue(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																				ByVal lOnforwardingAreaID As Long) As Decimal

		'Purpose : Get Onforwarding Minmum Invoice Value
		'Inputs  : N/A
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		GetOnforwardingMinimumInvValue = 0
		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmOnforwardingMinimumInvoiceValue As ManageParameters.cls_Param
			prmOnforwardingMinimumInvoiceValue = typPrcCodeVar.prmOnforwardingMinimumInvoiceValue

			With typPricingSearch
				.PricingCodeID = prmOnforwardingMinimumInvoiceValue.ID
				.IsQuantityBreak = prmOnforwardingMinimumInvoiceValue.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = lOnforwardingAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			GetOnforwardingMinimumInvValue = Mod_Common.gcmlFunction.RoundNumber(typPricingSearch.FixedValue, -1)

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Fills an overlength row from the charge definition and, unless overridden, takes its
	''' quantity and Total from typCalc's overlength totals.
	''' </summary>
	Private Sub ExtraCharge_Overlength(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																		  ByVal iLineNo As Integer, _
																		  ByVal typCalc As cls_CalculationVariables)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'					iLineNo          - Extra Charge Line No
		'          typCalc         - Calculation Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim prmOverlengthCharge As ManageParameters.cls_Param

			prmOverlengthCharge = typPrcCodeVar.prmOverlengthCharge
			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmOverlengthCharge.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmOverlengthCharge.Code
					.Description = prmOverlengthCharge.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Quantity = CDbl(typCalc.TotalOverlengthItems)
						.Total = Mod_Common.gcmlFunction.RoundNumber(typCalc.TotalOverlengthCharges, -1)
					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Fills the BC row with a consignment fee looked up by debtor; the fixed value becomes the
	''' Total unrounded, whatever the row's quantity.
	''' </summary>
	Private Sub ExtraCharge_ConsignmentFee(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																		  ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmConsignmentFee As ManageParameters.cls_Param

			prmConsignmentFee = typPrcCodeVar.prmConsignmentFee
			With typPricingSearch
				.PricingCodeID = prmConsignmentFee.ID
				.IsQuantityBreak = prmConsignmentFee.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With
			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmConsignmentFee.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmConsignmentFee.Code
					.Description = prmConsignmentFee.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Total = typPricingSearch.FixedValue
					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Sums the Totals of rows flagged ApplyFuelLevy, skipping the FL row itself. SubTotal is not
	''' part of this base; ExtraCharge_FuelLevy adds it separately.
	''' </summary>
	Private Function GetConsignmentTotalAmount_ForFuelLevy(ByRef typExtraCharges() As DBStructure.cls_TMS_ConsignmentExtraCharges, _
																											 ByVal iFuelLevyRowIndex As Integer) As Decimal
		'Purpose : Get Total Sub Total Amount Of Consignment Before Calculating Fuel Levy
		GetConsignmentTotalAmount_ForFuelLevy = 0
		Try
			Dim decTotalCharge As Decimal = 0

			For lLine = 0 To typExtraCharges.Length - 1
				With typExtraCharges(lLine)
					If lLine <> iFuelLevyRowIndex AndAlso _
						._ApplyFuelLevy = DBConnector.YesNoType.YES Then
						decTotalCharge += .Total
					End If
				End With
			Next lLine

			GetConsignmentTotalAmount_ForFuelLevy = decTotalCharge

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Fills the EXP row with a flat express charge keyed by debtor and transport mode; one debtor
	''' lookup, no fallback.
	''' </summary>
	Private Sub ExtraCharge_ExpressCharges(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																		  ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmExpressCharges As ManageParameters.cls_Param

			prmExpressCharges = typPrcCodeVar.prmExpressCharges
			With typPricingSearch
				.PricingCodeID = prmExpressCharges.ID
				.IsQuantityBreak = prmExpressCharges.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.TransportModeID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With
			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmExpressCharges.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmExpressCharges.Code
					.Description = prmExpressCharges.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Total = typPricingSearch.FixedValue
					End If
				End With
			End With


		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices demurrage by debtor and freight type, retrying with freight type cleared.
	''' GetDebtorPricing also retries without the debtor, so up to four lookups can run. The Total
	''' is quantity times the fixed value and is not rounded here.
	''' </summary>
	Private Sub ExtraCharge_Demurrage(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																		  ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmDemurrage As ManageParameters.cls_Param

			prmDemurrage = typPrcCodeVar.prmDemurrage
			With typPricingSearch
				.PricingCodeID = prmDemurrage.ID
				.IsQuantityBreak = prmDemurrage.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.FreightTypeID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With
			' Only an explicit FALSE triggers the retry; any other non-True result keeps the first
			' search.
			If GetDebtorPricing(typPricingSearch) = DBConnector.TrueFalseErrorType.FALSE Then
				With typPricingSearch
					.PricingCodeID = prmDemurrage.ID
					.IsQuantityBreak = prmDemurrage.FlagField1
					.PricingTableID_1 = typConsignment.DebtorID
					.PricingTableID_2 = 0
					.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
				End With
				GetDebtorPricing(typPricingSearch)
			End If
			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmDemurrage.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmDemurrage.Code
					.Description = prmDemurrage.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Rate = typPricingSearch.FixedValue
						.Total = (.Quantity * typPricingSearch.FixedValue)
					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices home delivery as a percentage of SubTotal, raised to a minimum, after a four-step
	''' fallback: debtor with both areas, debtor with receiver area, both areas without debtor, then
	''' receiver area alone. An overridden row skips the lookups but still has its code, charge ID
	''' and description refreshed.
	''' </summary>
	Private Sub ExtraCharge_HomeDelivery(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																			ByVal iLineNo As Integer, _
																			ByRef sErrorMessage As String)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim iPricingResp As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.FALSE
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmHomeDelivery As ManageParameters.cls_Param

			prmHomeDelivery = typPrcCodeVar.prmHomeDelivery
			With typConsignment
				If .ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.NO Then
					With typPricingSearch
						.PricingCodeID = prmHomeDelivery.ID
						.IsQuantityBreak = prmHomeDelivery.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.SenderAreaID
						.PricingTableID_3 = typConsignment.ReceiverAreaID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With
					iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					' Each step runs only when the previous one did not return True, so the first
					' match wins.
					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmHomeDelivery.ID
							.IsQuantityBreak = prmHomeDelivery.FlagField1
							.PricingTableID_1 = typConsignment.DebtorID
							.PricingTableID_2 = 0
							.PricingTableID_3 = typConsignment.ReceiverAreaID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If
					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmHomeDelivery.ID
							.IsQuantityBreak = prmHomeDelivery.FlagField1
							.PricingTableID_1 = 0
							.PricingTableID_2 = typConsignment.SenderAreaID
							.PricingTableID_3 = typConsignment.ReceiverAreaID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

					End If

					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmHomeDelivery.ID
							.IsQuantityBreak = prmHomeDelivery.FlagField1
							.PricingTableID_1 = 0
							.PricingTableID_2 = 0
							.PricingTableID_3 = typConsignment.ReceiverAreaID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

					End If

				End If
				With typConsignment.ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmHomeDelivery.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmHomeDelivery.Code
					.Description = prmHomeDelivery.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Quantity = 1

						' Example: SubTotal 400 at 5 percent gives 20; with a minimum of 25 both
						' Rate and Total become 25. Rate otherwise holds the percentage, not an
						' amount.
						.Total = typConsignment.SubTotal * (typPricingSearch.FixedValue * 0.01)
						If .Total < typPricingSearch.MinimumValue Then
							.Rate = typPricingSearch.MinimumValue
							.Total = typPricingSearch.MinimumValue
						Else
							.Rate = typPricingSearch.FixedValue
						End If

						' The message is raised after a full-chain miss even though the row was
						' still priced from whatever the last search returned.
						If iPricingResp <> DBConnector.TrueFalseErrorType.True Then

							sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_5", {typConsignment._SenderAreaCode, typConsignment._ReceiverAreaCode}) _
													   & vbCrLf
						End If

					End If
				End With
			End With


		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices a taxi truck row as quantity times the fixed value for the transport mode, raised to
	''' the minimum, trying the debtor's rate and then the general rate. A miss appends a message
	''' naming the transport mode.
	''' </summary>
	Private Sub ExtraCharge_TaxiTruckRate(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																			  ByVal iLineNo As Integer, _
																			  ByRef sErrorMessage As String)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim iPricingResp As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.FALSE
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmTaxiTruckRate As ManageParameters.cls_Param

			prmTaxiTruckRate = typPrcCodeVar.prmTaxiTruckRate

			With typConsignment
				If .ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.NO Then
					With typPricingSearch
						.PricingCodeID = prmTaxiTruckRate.ID
						.IsQuantityBreak = prmTaxiTruckRate.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.TransportModeID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With
					iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmTaxiTruckRate.ID
							.IsQuantityBreak = prmTaxiTruckRate.FlagField1
							.PricingTableID_1 = 0
							.PricingTableID_2 = typConsignment.TransportModeID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If
				End If
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmTaxiTruckRate.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmTaxiTruckRate.Code
					.Description = prmTaxiTruckRate.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Total = (.Quantity * typPricingSearch.FixedValue)
						If .Total < typPricingSearch.MinimumValue Then
							.Rate = typPricingSearch.MinimumValue
							.Total = typPricingSearch.MinimumValue
						Else
							.Rate = typPricingSearch.FixedValue
						End If
						If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
							sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_6", _
																					{typConsignment._TransportModeCode}) _
											   & vbCrLf
						End If
					End If

				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, _
				  MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices the FL row as a percentage of a base amount. The rate is looked up by debtor and
	''' _ToDeliveryZoneID, then without the debtor. The base is the other rows flagged for fuel
	''' levy, plus SubTotal when no MIN row is active and the freight charge itself carries the
	''' fuel-levy flag. decFuelLevyRate and bOverrideFuelLevy are reported back through ByRef.
	''' </summary>
	Private Sub ExtraCharge_FuelLevy(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
					ByVal iLineNo As Integer, ByRef decFuelLevyRate As Decimal, _
					ByRef bOverrideFuelLevy As Boolean, ByRef sErrorMessage As String, _
					ByVal iMinInvAmtLineNo As Integer)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: Delivery Field1 - TmsDelivery Table
		Dim iPricingResp As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.FALSE

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmFuelLevy As ManageParameters.cls_Param

			prmFuelLevy = typPrcCodeVar.prmFuelLevy
			decFuelLevyRate = 0
			With typConsignment
				' An overridden row keeps its Total and gets no rate; decFuelLevyRate stays 0.
				If .ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.NO Then
					With typPricingSearch
						.PricingCodeID = prmFuelLevy.ID
						.IsQuantityBreak = prmFuelLevy.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID

						.PricingTableID_2 = typConsignment._ToDeliveryZoneID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With
					iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmFuelLevy.ID
							.IsQuantityBreak = prmFuelLevy.FlagField1
							.PricingTableID_1 = 0
							.PricingTableID_2 = typConsignment._ToDeliveryZoneID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If
					' The fixed value is a percentage, so 15 becomes a rate of 0.15.
					decFuelLevyRate = (typPricingSearch.FixedValue / 100)
				End If
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmFuelLevy.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmFuelLevy.Code
					If .Override = DBConnector.YesNoType.NO Then
						.Description = prmFuelLevy.Description
						bOverrideFuelLevy = False
						Dim decBaseAmount As Decimal = GetConsignmentTotalAmount_ForFuelLevy(typConsignment.ExtraChargeLines, iLineNo)
						' An active MIN row means its Total, equal to the lifted SubTotal, already
						' sits in the base if that row carries the fuel-levy flag, so SubTotal is
						' not added again.
						If iMinInvAmtLineNo < 0 Then
							If DBStructure.clsExtraCharge.GetExtraCharge_Code(typPrcCodeVar.prmFreightAreaToAreaDirect.Code, _typConnection).ApplyFuelLevy = DBConnector.YesNoType.YES Then
								decBaseAmount += typConsignment.SubTotal
							End If
						End If
						' Example: flagged rows of 20 and 10 plus a SubTotal of 200 at a rate of
						' 0.15 give 34.5 before rounding.
						.Total = Mod_Common.gcmlFunction.RoundNumber(decBaseAmount * decFuelLevyRate, -1)


						' The message is added on a lookup miss and also whenever
						' _FromDeliveryZoneID is below 1, even if the lookup keyed on
						' _ToDeliveryZoneID succeeded.
						If iPricingResp <> DBConnector.TrueFalseErrorType.True OrElse typConsignment._FromDeliveryZoneID < 1 Then

							sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_7", {typConsignment._ReceiverAreaCode, typConsignment._FromDeliveryZoneCode}) _
												 & vbCrLf
						End If
					Else
						bOverrideFuelLevy = True
					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices a row as quantity times the fixed value found for the debtor, rounded, unless
	''' overridden.
	''' </summary>
	Private Sub ExtraCharge_NonOnlinePOD(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges - Non-Online POD
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmNonOnlinePOD As ManageParameters.cls_Param

			prmNonOnlinePOD = typPrcCodeVar.prmNonOnlinePOD
			With typPricingSearch
				.PricingCodeID = prmNonOnlinePOD.ID
				.IsQuantityBreak = prmNonOnlinePOD.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmNonOnlinePOD.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmNonOnlinePOD.Code
					.Description = prmNonOnlinePOD.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Total = Mod_Common.gcmlFunction.RoundNumber((.Quantity * typPricingSearch.FixedValue), -1)
					End If
				End With

			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices a damage waiver row with quantity 1, either as a percentage of SubTotal plus the
	''' onforwarding subtotal when the customer's insurance charge type is %, or as the flat fixed
	''' value.
	''' </summary>
	Private Sub ExtraCharge_DamageWaiver(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																			 ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges - Damage Waiver
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmDamageWaiver As ManageParameters.cls_Param

			prmDamageWaiver = typPrcCodeVar.prmDamageWaiver
			With typPricingSearch
				.PricingCodeID = prmDamageWaiver.ID
				.IsQuantityBreak = prmDamageWaiver.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmDamageWaiver.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmDamageWaiver.Code
					.Description = prmDamageWaiver.Description

					If .Override = DBConnector.YesNoType.NO Then
						Select Case typConsignment.Customer.InsuranceChargeType
							Case _lPricingCalcType_Percentage
								.Quantity = 1
								' Example: SubTotal 300 plus onforwarding 50 at 2 percent gives 7.
								.Total = Mod_Common.gcmlFunction.RoundNumber(((CDbl(typConsignment.SubTotal + typConsignment._OnforwardingSubTotal) * typPricingSearch.FixedValue) * 0.01), -1)
							Case Else
								.Quantity = 1
								.Total = Mod_Common.gcmlFunction.RoundNumber((.Quantity * typPricingSearch.FixedValue), -1)
						End Select

					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices the DG row, looked up by debtor and charge zone. With a percentage charge type it
	''' takes the dangerous goods share of the priced weight times SubTotal plus the onforwarding
	''' subtotal, times the fixed value as a percent; otherwise it is a flat fixed value. Quantity
	''' is always 1 unless overridden.
	''' </summary>
	Private Sub ExtraCharge_DangerousGoods(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal iLineNo As Integer, ByVal typCalc As cls_CalculationVariables)

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmDangerousGoods As ManageParameters.cls_Param

			prmDangerousGoods = typPrcCodeVar.prmDangerousGoods
			With typPricingSearch
				.PricingCodeID = prmDangerousGoods.ID
				.IsQuantityBreak = prmDangerousGoods.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ChargeZoneID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			Dim decDGRatio As Decimal

			With typConsignment

				' A zero priced weight sets the ratio to 1, so the whole subtotal is used and
				' division by zero is avoided.
				If ._PricedWeight = 0 Then
					decDGRatio = 1
				Else
					decDGRatio = typCalc.TotalDangerousGoodsWeight / ._PricedWeight
				End If

			End With

			With typConsignment.ExtraChargeLines(iLineNo)
				Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmDangerousGoods.Code, _typConnection)

				.ChargeID = typExtraCharge.ID
				.GLAccountID = typExtraCharge.GLAccountID
				._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
				._ChargeCode = prmDangerousGoods.Code
				.Description = prmDangerousGoods.Description
				If .Override = DBConnector.YesNoType.NO Then
					Select Case typConsignment.Customer.ApplyDGRateChargeType
						Case _lPricingCalcType_Percentage
							.Quantity = 1

							' Example: DG weight 100 of a priced 400 gives a ratio of 0.25; with
							' SubTotal 800 and 10 percent the charge is 20.
							.Total = Mod_Common.gcmlFunction.RoundNumber(((CDbl(decDGRatio * (typConsignment.SubTotal + typConsignment._OnforwardingSubTotal)) * typPricingSearch.FixedValue) * 0.01), -1)

						Case Else
							.Quantity = 1
							.Total = Mod_Common.gcmlFunction.RoundNumber((.Quantity * typPricingSearch.FixedValue), -1)

					End Select

				End If

			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Applies the minimum invoice value. The value is found through a four-step fallback (debtor
	''' with both areas, debtor with receiver, both areas, receiver only), or taken from an
	''' overridden row's Total. If SubTotal is below it, SubTotal is raised to it and the row stays
	''' active; otherwise the row's ChargeID is cleared so later steps treat it as not applied.
	''' </summary>
	Private Sub ExtraCharge_MinimumInvoiceValue(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																							 ByVal iLineNo As Integer, _
																							 ByRef sErrorMessage As String)


		'Purpose : Calculate Extra Charges - Minimum Invoice Value
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A
		Dim iPricingResp As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.FALSE
		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmMinimumInvoiceValue As ManageParameters.cls_Param

			prmMinimumInvoiceValue = typPrcCodeVar.prmMinimumInvoiceValue
			With typConsignment
				' Lookups are skipped when the transport mode ignores lines or the row is
				' overridden.
				If Not ._TransportMode_IgnoreLinesForPricing _
				 AndAlso .ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.NO Then
					With typPricingSearch
						.PricingCodeID = prmMinimumInvoiceValue.ID
						.IsQuantityBreak = prmMinimumInvoiceValue.FlagField1
						'UPDATE To DEBTOR IF THE SENDER HAS ONE TRY THAT FIRST
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.SenderAreaID
						.PricingTableID_3 = typConsignment.ReceiverAreaID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With
					iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmMinimumInvoiceValue.ID
							.IsQuantityBreak = prmMinimumInvoiceValue.FlagField1
							.PricingTableID_1 = typConsignment.DebtorID
							.PricingTableID_2 = 0
							.PricingTableID_3 = typConsignment.ReceiverAreaID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If
					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmMinimumInvoiceValue.ID
							.IsQuantityBreak = prmMinimumInvoiceValue.FlagField1
							.PricingTableID_1 = 0
							.PricingTableID_2 = typConsignment.SenderAreaID
							.PricingTableID_3 = typConsignment.ReceiverAreaID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If

					If iPricingResp <> DBConnector.TrueFalseErrorType.True Then
						With typPricingSearch
							.PricingCodeID = prmMinimumInvoiceValue.ID
							.IsQuantityBreak = prmMinimumInvoiceValue.FlagField1
							.PricingTableID_1 = 0
							.PricingTableID_2 = 0
							.PricingTableID_3 = typConsignment.ReceiverAreaID
							.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
						End With
						iPricingResp = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If


				End If

			End With

			With typConsignment.ExtraChargeLines(iLineNo)
				' When lines are ignored the row is deactivated outright and no minimum is
				' applied.
				If typConsignment._TransportMode_IgnoreLinesForPricing Then
					.ChargeID = 0
				Else
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmMinimumInvoiceValue.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmMinimumInvoiceValue.Code
					Dim decMinInvValue As Decimal
					If .Override = DBConnector.YesNoType.NO Then

						decMinInvValue = Mod_Common.gcmlFunction.RoundNumber(typPricingSearch.FixedValue, -1)
						.Description = prmMinimumInvoiceValue.Description
						.Quantity = 1
						.Total = decMinInvValue

					Else
						decMinInvValue = .Total
					End If
					With typConsignment
						' Example: SubTotal 45 with a minimum of 60 becomes 60 and the MIN row
						' stays active. This lift does not check OverrideSubTotal.
						If .SubTotal < decMinInvValue Then
							.SubTotal = decMinInvValue
						Else
							' A cleared ChargeID stops CalcExtraCharges from recording this row as
							' the active MIN row and lets RemoveDeletedExtraCharges drop it unless
							' it is overridden.
							.ExtraChargeLines(iLineNo).ChargeID = 0
						End If
					End With
				End If

			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Charges the onforwarding minimum for the sender and receiver areas together: both are looked
	''' up, and if either is found the row's Total is the sum of both rounded fixed values. If
	''' neither is found the row is blanked.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingMinimumInvoiceValue(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																							 ByVal iLineNo As Integer)


		'Purpose : Calculate Extra Charges - Onforwarding Minimum Invoice Value
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim bSenderAreafound, bReceiverAreafound As Boolean
			Dim typPricingSearch_Sender As New Pricing.cls_PricingSearch
			Dim typPricingSearch_Receiver As New Pricing.cls_PricingSearch
			Dim prmOnforwardingMinimumInvoiceValue As ManageParameters.cls_Param

			prmOnforwardingMinimumInvoiceValue = typPrcCodeVar.prmOnforwardingMinimumInvoiceValue
			With typPricingSearch_Sender
				.PricingCodeID = prmOnforwardingMinimumInvoiceValue.ID
				.IsQuantityBreak = prmOnforwardingMinimumInvoiceValue.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.SenderAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With
			With typPricingSearch_Receiver
				.PricingCodeID = prmOnforwardingMinimumInvoiceValue.ID
				.IsQuantityBreak = prmOnforwardingMinimumInvoiceValue.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ReceiverAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With
			bSenderAreafound = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch_Sender, _typConnection.chlHandler, _typConnection.prmParameters)
			bReceiverAreafound = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch_Receiver, _typConnection.chlHandler, _typConnection.prmParameters)

			' The lookup results were stored as Booleans, so any non-zero result counts as found
			' here.
			If bSenderAreafound Or bReceiverAreafound Then
				With typConsignment.ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmOnforwardingMinimumInvoiceValue.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmOnforwardingMinimumInvoiceValue.Code
					.Description = prmOnforwardingMinimumInvoiceValue.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Quantity = 1
						.Total = Mod_Common.gcmlFunction.RoundNumber(typPricingSearch_Sender.FixedValue, -1)
						.Total += Mod_Common.gcmlFunction.RoundNumber(typPricingSearch_Receiver.FixedValue, -1)
					End If
				End With
			Else
				typConsignment.ExtraChargeLines(iLineNo) = New DBStructure.cls_TMS_ConsignmentExtraCharges
			End If


		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Same pattern as the onforwarding minimum for the onforwarding consignment fee, except that
	''' each side counts as found only when its lookup returns True.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingConsignmentFee(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																							 ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges - Onforwarding Consignment Fee
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim bSenderAreafound, bReceiverAreafound As Boolean
			Dim typPricingSearch_Sender As New Pricing.cls_PricingSearch
			Dim typPricingSearch_Receiver As New Pricing.cls_PricingSearch
			Dim prmOnforwardingConsignmentFee As ManageParameters.cls_Param

			prmOnforwardingConsignmentFee = typPrcCodeVar.prmOnForwardingConsignmentFee
			With typPricingSearch_Sender
				.PricingCodeID = prmOnforwardingConsignmentFee.ID
				.IsQuantityBreak = prmOnforwardingConsignmentFee.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.SenderAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With
			With typPricingSearch_Receiver
				.PricingCodeID = prmOnforwardingConsignmentFee.ID
				.IsQuantityBreak = prmOnforwardingConsignmentFee.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ReceiverAreaID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

			End With

			bSenderAreafound = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch_Sender, _typConnection.chlHandler, _typConnection.prmParameters) = DBConnector.TrueFalseErrorType.True
			bReceiverAreafound = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch_Receiver, _typConnection.chlHandler, _typConnection.prmParameters) = DBConnector.TrueFalseErrorType.True

			If bSenderAreafound Or bReceiverAreafound Then
				With typConsignment.ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmOnforwardingConsignmentFee.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmOnforwardingConsignmentFee.Code
					.Description = prmOnforwardingConsignmentFee.Description
					If .Override = DBConnector.YesNoType.NO Then
						.Quantity = 1
						.Total = Mod_Common.gcmlFunction.RoundNumber(typPricingSearch_Sender.FixedValue, -1)
						.Total += Mod_Common.gcmlFunction.RoundNumber(typPricingSearch_Receiver.FixedValue, -1)
					End If
				End With
			Else
				typConsignment.ExtraChargeLines(iLineNo) = New DBStructure.cls_TMS_ConsignmentExtraCharges
			End If

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Turns a non-zero onforwarding subtotal into a line-haul extra charge with quantity 1 and
	''' that subtotal as its Total; a zero subtotal blanks the row.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingLineHaulCharge(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
																							 ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges - Onforwarding Line Haul Charge
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmOnforwardingLineHaulCharge As ManageParameters.cls_Param

			prmOnforwardingLineHaulCharge = typPrcCodeVar.prmOnForwardingLineHaulCharge
			If typConsignment._OnforwardingSubTotal <> 0 Then
				With typConsignment
					With .ExtraChargeLines(iLineNo)
						Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmOnforwardingLineHaulCharge.Code, _typConnection)

						.ChargeID = typExtraCharge.ID
						.GLAccountID = typExtraCharge.GLAccountID
						._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
						._ChargeCode = prmOnforwardingLineHaulCharge.Code
						.Description = prmOnforwardingLineHaulCharge.Description
						If .Override = DBConnector.YesNoType.NO Then
							.Quantity = 1
							.Total = typConsignment._OnforwardingSubTotal
						End If
					End With
				End With
			Else
				'REMOVE FROM CONSIGNMENT EXTRA CHARGES
				typConsignment.ExtraChargeLines(iLineNo) = New DBStructure.cls_TMS_ConsignmentExtraCharges
			End If


		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, _
					 MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices the OPL row from per-area pallet rates: the sender's rate when the sender area is
	''' preforwarding and the receiver's when the receiver area is onforwarding. The Total is
	''' quantity times their sum. An overridden row is left entirely alone.
	''' </summary>
	Private Sub ExtraCharge_OnforwardingPalletRate(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef sErrorMessage As String)

		'Purpose : Calculate Extra Charges - Onforwarding Pallet Rate
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A
		Try
			If typConsignment.ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.YES Then Exit Sub
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim decSenderAreaPrice, decReceiverAreaPrice As Decimal
			Dim prmOnforwardingPalletRate As ManageParameters.cls_Param

			decSenderAreaPrice = 0
			decReceiverAreaPrice = 0
			prmOnforwardingPalletRate = typPrcCodeVar.prmOnforwardingPalletRate

			With typConsignment
				' One search object is reused for both areas; each block rewrites every key it
				' needs, since GetDebtorPricing may have cleared the debtor key.
				If ._SenderAreaIsPreforwarding Then
					With typPricingSearch
						.PricingCodeID = prmOnforwardingPalletRate.ID
						.IsQuantityBreak = prmOnforwardingPalletRate.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.SenderAreaID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With
					If GetDebtorPricing(typPricingSearch) <> DBConnector.TrueFalseErrorType.True Then
						sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_1", {typConsignment._SenderAreaCode & " - " & _
								typConsignment._SenderAreaDescription}) & vbCrLf
					End If
					decSenderAreaPrice = typPricingSearch.FixedValue
				End If
				If ._ReceiverAreaIsOnforwarding Then
					With typPricingSearch
						.PricingCodeID = prmOnforwardingPalletRate.ID
						.IsQuantityBreak = prmOnforwardingPalletRate.FlagField1
						.PricingTableID_1 = typConsignment.DebtorID
						.PricingTableID_2 = typConsignment.ReceiverAreaID
						.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
					End With
					If GetDebtorPricing(typPricingSearch) <> DBConnector.TrueFalseErrorType.True Then
						sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_2", {typConsignment._ReceiverAreaCode & " - " & _
								typConsignment._ReceiverAreaDescription}) & vbCrLf
					End If
					decReceiverAreaPrice = typPricingSearch.FixedValue
				End If

				' No rate from either area zeroes the Total but leaves the row's charge ID as it
				' was.
				If decSenderAreaPrice = 0 And decReceiverAreaPrice = 0 Then
					.ExtraChargeLines(iLineNo).Total = 0

				Else
					With .ExtraChargeLines(iLineNo)
						Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmOnforwardingPalletRate.Code, _typConnection)

						.ChargeID = typExtraCharge.ID
						.GLAccountID = typExtraCharge.GLAccountID
						._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
						._ChargeCode = prmOnforwardingPalletRate.Code
						.Description = prmOnforwardingPalletRate.Description
						If .Quantity = 0 Then .Quantity = 1
						' Example: quantity 3 with a sender rate of 10 and a receiver rate of 15
						' gives 75.
						.Total = (.Quantity * decSenderAreaPrice) + (.Quantity * decReceiverAreaPrice)

					End With
				End If
			End With
		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Prices the AQIS row as the rounded fixed value keyed by debtor, charge zone and freight
	''' type, retrying without the debtor when the first lookup returns FALSE.
	''' </summary>
	Private Sub ExtraCharge_AQIS(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal iLineNo As Integer)

		'Purpose : Calculate Extra Charges
		'Inputs  : typConsignment  - Consignment Variable
		'Outputs : N/A
		'Returns : N/A
		'Comments: N/A

		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmAQIS As ManageParameters.cls_Param
			Dim iPricingResp As DBConnector.TrueFalseErrorType

			prmAQIS = typPrcCodeVar.prmAQIS
			With typPricingSearch
				.PricingCodeID = prmAQIS.ID
				.IsQuantityBreak = prmAQIS.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.PricingTableID_2 = typConsignment.ChargeZoneID
				.PricingTableID_3 = typConsignment.FreightTypeID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			' The empty Then branch keeps the first result; only an explicit FALSE triggers the
			' retry without the debtor.
			iPricingResp = Pricing.clsPricing.GetPricingValues(typPricingSearch, _typConnection)
			If iPricingResp <> DBConnector.TrueFalseErrorType.FALSE Then
			Else
				typPricingSearch.PricingTableID_1 = 0
				Pricing.clsPricing.GetPricingValues(typPricingSearch, _typConnection)

			End If

			With typConsignment
				With .ExtraChargeLines(iLineNo)
					Dim typExtraCharge As DBStructure.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(prmAQIS.Code, _typConnection)

					.ChargeID = typExtraCharge.ID
					.GLAccountID = typExtraCharge.GLAccountID
					._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
					._ChargeCode = prmAQIS.Code
					If .Override = DBConnector.YesNoType.NO Then
						.Description = prmAQIS.Description
						.Quantity = 1
						.Total = Mod_Common.gcmlFunction.RoundNumber(typPricingSearch.FixedValue, -1)
					End If
				End With
			End With

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Sub


	''' <summary>
	''' Splits the rows' Totals into buckets for CalcExtraCharges: FL into the fuel levy amount,
	''' OCM/OCUB/OFR into the onforwarding total, and every other code except MIN into the
	''' other-charges total, with overridden rows also summed separately. DG rows are counted both
	''' in the DG amount and in the other-charges total. The override total is not reset here, so it
	''' adds to whatever the caller passed.
	''' </summary>
	Private Function GetTotalExtraCharges(ByVal typConsignment As DBStructure.cls_TMS_Consignment, ByRef decTotalOtherExtraCharges As Decimal, _
																	ByRef decTotalOtherExtraCharges_Override As Decimal, _
																	ByRef decFuelLevyAmount As Decimal, ByRef decTotalOnforwarding_ExclOnforwardingMin As Decimal, _
																	ByRef decDGAmount As Decimal) As Boolean


		GetTotalExtraCharges = False
		Try
			decTotalOtherExtraCharges = 0
			decFuelLevyAmount = 0
			decTotalOnforwarding_ExclOnforwardingMin = 0
			decDGAmount = 0
			With typConsignment
				For lLine = 0 To .ExtraChargeLines.Length - 1

					Select Case .ExtraChargeLines(lLine)._ChargeCode
						' MIN is skipped because its amount has already been moved into SubTotal.
						Case "MIN"

						Case "FL"
							decFuelLevyAmount += .ExtraChargeLines(lLine).Total

						Case "OCM", "OCUB", "OFR"
							decTotalOnforwarding_ExclOnforwardingMin += .ExtraChargeLines(lLine).Total

						Case Else
							Select Case .ExtraChargeLines(lLine)._ChargeCode
								Case "DG"
									decDGAmount += .ExtraChargeLines(lLine).Total

								Case Else
							End Select
							decTotalOtherExtraCharges += .ExtraChargeLines(lLine).Total
							If .ExtraChargeLines(lLine).Override = DBConnector.YesNoType.YES Then
								decTotalOtherExtraCharges_Override += .ExtraChargeLines(lLine).Total
							End If
					End Select

				Next lLine
			End With

			GetTotalExtraCharges = True

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Looks up the debtor's overlength unit value and minimum and returns them ByRef; it returns
	''' True even when no price was found.
	''' </summary>
	Private Function GetOverlengthCharge(ByVal typConsignment As DBStructure.cls_TMS_Consignment, _
																				ByRef decUnitValue As Decimal, _
																				ByRef decMinValue As Decimal) As Boolean

		GetOverlengthCharge = False
		Try
			Dim typPricingSearch As New Pricing.cls_PricingSearch
			Dim prmOverlengthCharge As ManageParameters.cls_Param

			prmOverlengthCharge = typPrcCodeVar.prmOverlengthCharge
			With typPricingSearch
				.PricingCodeID = prmOverlengthCharge.ID
				.IsQuantityBreak = prmOverlengthCharge.FlagField1
				.PricingTableID_1 = typConsignment.DebtorID
				.SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
			End With

			Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			decMinValue = typPricingSearch.MinimumValue
			decUnitValue = typPricingSearch.FixedValue
			GetOverlengthCharge = True

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Tries the search as given, and on an explicit FALSE retries with the debtor key cleared; any
	''' other result is returned as is. typPricingSearch is ByRef, so the caller reads the values
	''' and keys of whichever attempt ran last.
	''' </summary>
	Private Function GetDebtorPricing(ByRef typPricingSearch As Pricing.cls_PricingSearch) As DBConnector.TrueFalseErrorType

		GetDebtorPricing = DBConnector.TrueFalseErrorType.FALSE
		Try
			GetDebtorPricing = Pricing.clsPricing.GetPricingValues(typPricingSearch, _typConnection)
			If GetDebtorPricing = DBConnector.TrueFalseErrorType.FALSE Then
				typPricingSearch.PricingTableID_1 = 0
				GetDebtorPricing = Pricing.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
			End If

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Runs a four-step fallback and returns the first result that is not FALSE, leaving the
	''' matching search in the caller's ByRef variable.
	''' </summary>
	Private Function GetDebtorPricing_AreaToArea(ByRef typPricingSearch As Pricing.cls_PricingSearch) As DBConnector.TrueFalseErrorType

		'Purpose : Get Debtor Pricing - Based On Area To Area
		'Inputs  : typPricingSearch - Pricing Condition Structure
		'Outputs : typPricingSearch - Pricing Condition Structure
		'Comments: N/A

		GetDebtorPricing_AreaToArea = DBConnector.TrueFalseErrorType.FALSE
		Try
			' A clone of the original search is kept so that the third step can restore key 2,
			' which the second step zeroed, while still clearing the debtor key.
			Dim typPricingSearch_Clone As Pricing.cls_PricingSearch

			'---------------------------------------------------------------------
			'- Pricing Table ID 1       - Debtor
			'- Pricing Table ID 2       - Area
			'- Pricing Table ID 3 To 10 - Optional
			'---------------------------------------------------------------------
			typPricingSearch_Clone = typPricingSearch.Clone

			'---------------------------------------------------------------------
			'- Get Debtor & Area Price
			'---------------------------------------------------------------------
			GetDebtorPricing_AreaToArea = Pricing.clsPricing.GetPricingValues(typPricingSearch, _typConnection)
			If GetDebtorPricing_AreaToArea = DBConnector.TrueFalseErrorType.FALSE Then


				'---------------------------------------------------------------------
				'- Get Debtor Price Only
				'---------------------------------------------------------------------
				typPricingSearch.PricingTableID_2 = 0
				GetDebtorPricing_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues( _
									typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
				If GetDebtorPricing_AreaToArea = DBConnector.TrueFalseErrorType.FALSE Then

					'---------------------------------------------------------------------
					'- Get Area Price Only
					'---------------------------------------------------------------------
					typPricingSearch = typPricingSearch_Clone.Clone
					' Keys 3 and up, such as the receiver area, come back with the clone, so only
					' the debtor key is dropped here.
					typPricingSearch.PricingTableID_1 = 0
					GetDebtorPricing_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues( _
										 typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					If GetDebtorPricing_AreaToArea = DBConnector.TrueFalseErrorType.FALSE Then

						'---------------------------------------------------------------------
						'- Get System Price
						'---------------------------------------------------------------------
						typPricingSearch.PricingTableID_2 = 0
						GetDebtorPricing_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues( _
											 typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
					End If
				End If
			End If

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Same four-step fallback as GetDebtorPricing_AreaToArea, but it fetches a quantity-break
	''' table into typResult, which the cumulative pricing loops walk in order.
	''' </summary>
	Private Function GetDebtorPricingValues_QtyBreak_AreaToArea(ByRef typPricingSearch As Pricing.cls_PricingSearch, _
																															ByRef typResult() As Pricing.cls_PricingQuantityBreak) As DBConnector.TrueFalseErrorType

		'Purpose : Get Debtor Pricing (With Quantity Break) - Based On Area To Area
		'Inputs  : typPricingSearch - Pricing Condition Structure
		'Outputs : typPricingSearch - Pricing Condition Structure
		'Comments: N/A

		GetDebtorPricingValues_QtyBreak_AreaToArea = DBConnector.TrueFalseErrorType.FALSE
		Try
			Dim typPricingSearch_Clone As Pricing.cls_PricingSearch

			'---------------------------------------------------------------------
			'- Pricing Table ID 1       - Debtor
			'- Pricing Table ID 2       - Area
			'- Pricing Table ID 3 To 10 - Optional
			'---------------------------------------------------------------------
			typPricingSearch_Clone = typPricingSearch.Clone

			'---------------------------------------------------------------------
			'- Get Debtor & Area Price
			'---------------------------------------------------------------------
			GetDebtorPricingValues_QtyBreak_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues_QtyBreak( _
								typPricingSearch, typResult, _typConnection)
			If GetDebtorPricingValues_QtyBreak_AreaToArea = DBConnector.TrueFalseErrorType.FALSE Then


				'---------------------------------------------------------------------
				'- Get Debtor Price Only
				'---------------------------------------------------------------------
				typPricingSearch.PricingTableID_2 = 0
				GetDebtorPricingValues_QtyBreak_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues_QtyBreak( _
									typPricingSearch, typResult, _typConnection)
				If GetDebtorPricingValues_QtyBreak_AreaToArea = DBConnector.TrueFalseErrorType.FALSE Then

					'---------------------------------------------------------------------
					'- Get Area Price Only
					'---------------------------------------------------------------------
					typPricingSearch = typPricingSearch_Clone.Clone
					' Restoring from the clone brings back key 2 before the debtor key is cleared,
					' as in the non-break version.
					typPricingSearch.PricingTableID_1 = 0
					GetDebtorPricingValues_QtyBreak_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues_QtyBreak( _
										 typPricingSearch, typResult, _typConnection)
					If GetDebtorPricingValues_QtyBreak_AreaToArea = DBConnector.TrueFalseErrorType.FALSE Then

						'---------------------------------------------------------------------
						'- Get System Price
						'---------------------------------------------------------------------
						typPricingSearch.PricingTableID_2 = 0
						GetDebtorPricingValues_QtyBreak_AreaToArea = Pricing.clsPricing.GetDebtorPricingValues_QtyBreak( _
											 typPricingSearch, typResult, _typConnection)
					End If
				End If
			End If

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Sets the search quantity used for quantity-break matching, according to the overall pricing
	''' method. Per-line pricing uses the line's own quantity. Product methods pool all lines of the
	''' same commodity. Weight methods pool weight across every weight-charged line and items across
	''' lines of the same commodity. Returns True for the methods it lists; any other method leaves
	''' FALSE, which SetLinesInfo treats as a failed line.
	''' </summary>
	Private Function GetPricingBreakQty(ByVal eMethod As Pricing.enumConOverallPricingMethod, _
																			ByVal typConsignment As DBStructure.cls_TMS_Consignment, _
																			ByVal lThisConLine As Long, ByRef typPricingSearch As Pricing.cls_PricingSearch, _
																			ByVal decLineQty As Decimal) As DBConnector.TrueFalseErrorType


		GetPricingBreakQty = DBConnector.TrueFalseErrorType.FALSE
		Try
			Dim typConsignmentLine As DBStructure.cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(lThisConLine)
			Dim decTotalQty_CommodityCharge_Items As Decimal
			Dim decTotalQty_CommodityCharge_Weight As Decimal
			Dim decTotalQty_CommodityCharge_Cubic As Decimal

			' The line quantity is the default, kept when the commodity's charge type is none of
			' weight, unit or cubic.
			typPricingSearch.SearchQuantity = decLineQty

			decTotalQty_CommodityCharge_Items = decLineQty
			decTotalQty_CommodityCharge_Weight = decLineQty

			' The commodity's charge method is resolved through two parameter lookups: commodity
			' to method key, then method key to enum.
			Dim eCommodityChargeType As DBStructure.eCommodityChargeMethodType = DBStructure.clsParamVar.GetEnum(_typConnection, "COMMODITY_CHARGE_METHOD", DBStructure.clsParamVar.GetEnum(_typConnection, "COMMODITY", typConsignmentLine.CommodityID, ManageParameters.ReturnTypes.NumField1, False), ManageParameters.ReturnTypes.NumField1, False)
			Select Case eMethod
				Case Pricing.enumConOverallPricingMethod.ByConsignmentLine
					typPricingSearch.SearchQuantity = decLineQty
					GetPricingBreakQty = DBConnector.TrueFalseErrorType.True

				' Pools quantities over every line sharing this commodity, the current line
				' included.
				Case Pricing.enumConOverallPricingMethod.ByConsignmentProductThenLine, Pricing.enumConOverallPricingMethod.ByConsignmentProduct
					decTotalQty_CommodityCharge_Items = 0
					decTotalQty_CommodityCharge_Weight = 0
					Dim lLineIndex As Integer = 0
					Dim decCubicUnit As Decimal = 0

					decTotalQty_CommodityCharge_Cubic = 0
					For Each typConLine In typConsignment.ConsignmentLines

						If typConLine.CommodityID = typConsignmentLine.CommodityID Then

							decTotalQty_CommodityCharge_Items += typConLine.Metrics.Items ' Number of Items
							decTotalQty_CommodityCharge_Cubic += typConLine.Metrics.Cubic
							' The conversion factor is looked up again for each matching line,
							' always with the charge zone.
							decCubicUnit = GetCubicConversionUnit(typConsignment.DebtorID, typConsignment.Consignment_Date, typConsignment.ChargeZoneID, False)
							' As a side effect, each matching line's CubicWeight is set to its
							' cube times the factor.
							typConLine.CubicWeight = decCubicUnit * typConLine.Metrics.Cubic
							If typConLine.Metrics.Cubic * decCubicUnit > typConLine.Metrics.Weight Then
								decTotalQty_CommodityCharge_Weight += (typConLine.Metrics.Cubic * decCubicUnit)
							Else
								decTotalQty_CommodityCharge_Weight += typConLine.Metrics.Weight
							End If

						End If
						lLineIndex += 1
					Next

					' Example for weight: lines of 40 kg with cubic weight 50 and 80 kg with cubic
					' weight 30 pool to 50 + 80 = 130.
					Select Case eCommodityChargeType
						Case DBStructure.eCommodityChargeMethodType.Weight
							typPricingSearch.SearchQuantity = decTotalQty_CommodityCharge_Weight
						Case DBStructure.eCommodityChargeMethodType.Unit
							typPricingSearch.SearchQuantity = decTotalQty_CommodityCharge_Items
						Case DBStructure.eCommodityChargeMethodType.Cubic
							typPricingSearch.SearchQuantity = decTotalQty_CommodityCharge_Cubic
					End Select
					GetPricingBreakQty = DBConnector.TrueFalseErrorType.True
				' Weight-based overall methods pool weight across commodities, not just this one.
				Case Pricing.enumConOverallPricingMethod.ByConsignmentWeight, Pricing.enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight, Pricing.enumConOverallPricingMethod.ByConsignmentWeightThenLine

					decTotalQty_CommodityCharge_Items = 0
					decTotalQty_CommodityCharge_Weight = 0
					Dim lLineIndex As Integer = 0
					Dim decCubicUnit As Decimal = 0

					decTotalQty_CommodityCharge_Cubic = 0
					For Each typConLine In typConsignment.ConsignmentLines

						' When this line's commodity is weight-charged, every weight-charged line
						' adds the larger of its actual and cubic weight, and every line adds its
						' cube.
						If eCommodityChargeType = DBStructure.eCommodityChargeMethodType.Weight Then
							Dim eChargeMethod As DBStructure.eCommodityChargeMethodType = _
									DBStructure.clsParamVar.GetEnum(_typConnection, "COMMODITY_CHARGE_METHOD", DBStructure.clsParamVar.GetEnum(_typConnection, "COMMODITY", typConLine.CommodityID, ManageParameters.ReturnTypes.NumField1, False), ManageParameters.ReturnTypes.NumField1, False)

							If eChargeMethod = DBStructure.eCommodityChargeMethodType.Weight Then
								' The factor is fetched only once per call, on the first
								' weight-charged line.
								If decCubicUnit = 0 Then decCubicUnit = GetCubicConversionUnit(typConsignment.DebtorID, _
									 typConsignment.Consignment_Date, typConsignment.ChargeZoneID, False)

								' All three branches add the same amount, the larger of cubic and
								' actual weight, whichever of these methods is set.
								Select Case _eOverAllMethod
									Case Pricing.enumConOverallPricingMethod.ByConsignmentWeightThenProductWeight
										If typConLine.Metrics.Cubic * decCubicUnit > typConLine.Metrics.Weight Then
											decTotalQty_CommodityCharge_Weight += (typConLine.Metrics.Cubic * decCubicUnit)
										Else
											decTotalQty_CommodityCharge_Weight += typConLine.Metrics.Weight
										End If

									Case Pricing.enumConOverallPricingMethod.ByConsignmentWeightThenLine, Pricing.enumConOverallPricingMethod.ByConsignmentWeight
										If typConLine.Metrics.Cubic * decCubicUnit > typConLine.Metrics.Weight Then
											decTotalQty_CommodityCharge_Weight += (typConLine.Metrics.Cubic * decCubicUnit)
										Else
											decTotalQty_CommodityCharge_Weight += typConLine.Metrics.Weight
										End If

									Case Else
										If typConLine.Metrics.Cubic * decCubicUnit > typConLine.Metrics.Weight Then
											decTotalQty_CommodityCharge_Weight += (typConLine.Metrics.Cubic * decCubicUnit)
										Else
											decTotalQty_CommodityCharge_Weight += typConLine.Metrics.Weight
										End If

								End Select

								decTotalQty_CommodityCharge_Cubic += typConLine.Metrics.Cubic
							Else
								' Lines not charged by weight still add their cube to the cubic
								' total.
								decTotalQty_CommodityCharge_Cubic += typConLine.Metrics.Cubic
							End If

						ElseIf typConLine.CommodityID = typConsignmentLine.CommodityID Then
							'Note Pallet And Items Should Have Same Unit
							decTotalQty_CommodityCharge_Items += typConLine.Metrics.Items
							' When this line's commodity is not weight-charged, only lines of the
							' same commodity add their items and cube.
							decTotalQty_CommodityCharge_Cubic += typConLine.Metrics.Cubic
						End If
						lLineIndex += 1
					Next

					Select Case eCommodityChargeType
						Case DBStructure.eCommodityChargeMethodType.Weight
							typPricingSearch.SearchQuantity = decTotalQty_CommodityCharge_Weight
						Case DBStructure.eCommodityChargeMethodType.Unit
							typPricingSearch.SearchQuantity = decTotalQty_CommodityCharge_Items
						Case DBStructure.eCommodityChargeMethodType.Cubic
							typPricingSearch.SearchQuantity = decTotalQty_CommodityCharge_Cubic
					End Select
					GetPricingBreakQty = DBConnector.TrueFalseErrorType.True

			End Select

		Catch Excep As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
		End Try

	End Function

End Class
