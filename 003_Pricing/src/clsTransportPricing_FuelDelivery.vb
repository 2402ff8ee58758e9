' Prices a fuel-delivery consignment. Calculate resolves the debtor's overall pricing method and
' the transport mode's delivery condition, and maps them to one internal pricing code. It then
' looks up a charge rate through one of three rate helpers, prices every consignment line with
' that rate, and adds extra charges, tax and totals. The rate helpers, the line pricing and the
' minimum-delivery lookup read instance state that Calculate sets first (_typMainPrcCode,
' _typDebtor, _eOverallMethod, _sCurrency), so they only make sense when Calculate calls them in
' that order. Failures are reported by setting PricedOK to No on the consignment or line and
' appending a reason to its calculation description; caught exceptions go to the connection's
' error handler and the method returns its default value.
Imports DBStructure
Imports DBConnector
Imports ManageParameters
Imports CentralHandlerLibrary

Namespace Pricing
''' <summary>
''' Per-run state lives in fields that each Calculate call overwrites, so two overlapping Calculate
''' calls on one instance would mix each other's debtor, method and pricing code.
''' </summary>
Public Class clsTransportPricing_FuelDelivery
	Implements IConsignmentPricingInterface

	''' <summary>
	''' Connection that supplies parameters, database access and the error handler to every method
	''' here.
	''' </summary>
	Dim _typConnection As clsConnectionVars
	''' <summary>
	''' Pricing code chosen by Calculate from the overall method; the rate helpers set its table IDs
	''' and run searches on it, so they depend on Calculate creating it first.
	''' </summary>
	Dim _typMainPrcCode As clsNewPricingCodeVariables
	''' <summary>
	''' Associated pricing codes handed to CalcAndDescribeExtraCharges; an extra charge line is
	''' matched against these by pricing code ID, and each entry's LastPricingSearch is reused when
	''' present.
	''' </summary>
	Dim _glAssocPrcCodes As New List(Of clsNewPricingCodeVariables)

	Dim _typCommodityVar As clsCommodityVariables
	Dim _typCommodityChargeMethod As clsCommodityChargeMethodVariables
	''' <summary>
	''' Filled ByRef by DetermineDebtorBasedRules; it picks the internal pricing code in Calculate
	''' and decides in CalculateLineCharges whether minimum deliveries apply.
	''' </summary>
	Dim _eOverallMethod As eFD_OverallPricingMethod
	''' <summary>
	''' Debtor loaded in DetermineDebtorBasedRules; its CustomGroupID feeds every customer-group
	''' pricing lookup and its name appears in descriptions.
	''' </summary>
	Dim _typDebtor As cls_Debtor
	''' <summary>
	''' Depot found by the rate-chart path; its Distance is the quantity searched against the rate
	''' chart's distance breaks.
	''' </summary>
	Dim _typSRDepot As cls_SenderReceiverDepot
	''' <summary>
	''' Consignment default values, rebuilt on each Calculate; only CN_DEFAULT_TAX is read here.
	''' </summary>
	Dim _typDefaultValueVar As clsDefaultValueVar
	Dim _typTrackingParams As DBStructure.clsTrackingParams
	''' <summary>
	''' Taken from the main pricing code's FixedValueDataType and used as the prefix on amounts
	''' written into descriptions.
	''' </summary>
	Dim _sCurrency As String

	''' <summary>
	''' Builds helper objects against the connection; failures are passed to the connection's error
	''' handler instead of being thrown to the caller.
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)

		Try

			_typCommodityChargeMethod = New clsCommodityChargeMethodVariables(typConnection)
			_typCommodityVar = New clsCommodityVariables(typConnection)
			_typTrackingParams = New clsTrackingParams(typConnection)
			_typConnection = typConnection

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub


	Public Overridable Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate


	End Function

	''' <summary>
	''' Returns True only when the extra-charge step completes; every early exit and any caught
	''' exception return False, while the priced outcome itself is carried on the consignment in
	''' PricedOK, SubTotal, Tax and Total.
	''' </summary>
	Public Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate
		Dim bCalcOK As Boolean = False

		Try

			Dim sErrorMessage As String = ""
			Dim sPricingMethod As String = ""
			Dim eInternalPricingCode As enumInternalPricingCode
			Dim typDeliveryCondParam As cls_Param
			Dim typPrcSrch As New cls_PricingSearch
			Dim typCalcVars As New cls_FD_CalcVariables

			typConsignment.SetLineQuoteValues()

			clsTransportPricingCommon.InitialisePricingDescriptions(typConsignment, _typConnection)

			_typDefaultValueVar = New clsDefaultValueVar(_typConnection, "CONSIGNMENT")

			With typCalcVars
				' The default tax ID comes from the consignment default values; its TAX
				' parameter's NumField1 is the percentage applied to subtotal plus extra charges
				' at the end.
				.TaxID = Val(_typDefaultValueVar.GetValue("CN_DEFAULT_TAX"))
				.TaxRate = _typConnection.prmParameters.GetParamClass("TAX", .TaxID).NumField1
			End With

			' Must run before the rate lookups: it fills _eOverallMethod and _typDebtor, which the
			' helpers below read.
			DetermineDebtorBasedRules(typConsignment, _typConnection, sPricingMethod, _eOverallMethod, _typDebtor)

			typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Customer pricing method: {0}", sPricingMethod))

			' Reset before the lookup because GetDeliveryCondition returns early without touching
			' these fields when the mode is missing or unlinked, and the Undefined check below is
			' what detects every failure; the lookup's Boolean result is not used.
			typCalcVars.Deliveries = 0
			typCalcVars.DeliveryCondition = eFD_DeliveryCondition.Undefined

			GetDeliveryCondition(typConsignment.TransportModeID, typCalcVars, sErrorMessage)
			If typCalcVars.DeliveryCondition = eFD_DeliveryCondition.Undefined Then
				typConsignment.ConsignmentCalcDescription.AppendLine(sErrorMessage)
				typConsignment.PricedOK = YesNoType.No
				Exit Function
			End If


			' WelteMex and Picnic share the rate chart, FP prices by receiver and sender depot,
			' TELROMEX by receiver and fuel price; Undefined or any other value stops pricing
			' here.
			Select Case _eOverallMethod
				Case eFD_OverallPricingMethod.WelteMex, eFD_OverallPricingMethod.Picnic
					eInternalPricingCode = enumInternalPricingCode.Transport_FuelDeliv_RateChart
				Case eFD_OverallPricingMethod.FP
					eInternalPricingCode = enumInternalPricingCode.Transport_FuelDeliv_Receiver_SenderDepot
				Case eFD_OverallPricingMethod.TELROMEX
					eInternalPricingCode = enumInternalPricingCode.Transport_FuelDeliv_Receiver_FuelPrice
				Case Else
					typConsignment.ConsignmentCalcDescription.AppendLine("Overall Pricing Method not found")
					typConsignment.PricedOK = YesNoType.No
					Exit Function
			End Select

			' Confirms an INTERNAL_PRICING_CODE parameter exists for the chosen enum value; an ID
			' of zero or less means no row, so pricing stops before the pricing code object is
			' built.
			If _typConnection.prmParameters.GetParamClass("INTERNAL_PRICING_CODE", , eInternalPricingCode).ID <= 0 Then
				typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Internal Pricing Code not found: {0} ", eInternalPricingCode))
				typConsignment.PricedOK = YesNoType.No
				Exit Function
			End If

			' The search returned by AssignValuesToPricingCode here is discarded because each rate
			' helper calls it again to get its own search object.
			_typMainPrcCode = New clsNewPricingCodeVariables(eInternalPricingCode, _typConnection.chlHandler, _typConnection.prmParameters)
			_typMainPrcCode.AssignValuesToPricingCode(typConsignment, 0)
			_sCurrency = _typMainPrcCode.FixedValueDataType
			' Marked priced before the rate lookup so the helpers and line pricing can downgrade
			' it; the PricedOK check below relies on that.
			typConsignment.PricedOK = YesNoType.Yes

			' Under the rate-chart code, a Special delivery condition switches to the
			' receiver/fuel-price lookup with no fuel price range; every other condition uses the
			' distance chart.
			Select Case eInternalPricingCode
				Case enumInternalPricingCode.Transport_FuelDeliv_RateChart
					Select Case typCalcVars.DeliveryCondition
						Case eFD_DeliveryCondition.Special
							typPrcSrch = GetChargeRate_Receiver_FuelPrice(typConsignment, typCalcVars.DeliveryCondition)
						Case Else
							typPrcSrch = GetChargeRate_RateChart(typConsignment)

					End Select

				Case enumInternalPricingCode.Transport_FuelDeliv_Receiver_SenderDepot
					typPrcSrch = GetChargeRate_Receiver_SenderDepot(typConsignment)

				Case enumInternalPricingCode.Transport_FuelDeliv_Receiver_FuelPrice
					typPrcSrch = GetChargeRate_Receiver_FuelPrice(typConsignment, typCalcVars.DeliveryCondition)

			End Select


			' Only the variable value of the found price is carried forward, and it becomes every
			' line's charge rate; if a helper failed, PricedOK is already No and line pricing is
			' skipped.
			typCalcVars.ChargeRate = typPrcSrch.VariableValue

			' Lines are priced only when everything so far succeeded; otherwise the else branch
			' zeroes all money fields.
			If typConsignment.PricedOK = YesNoType.Yes And typConsignment.ConsignmentLines.Count > 0 Then

				' ----------------------------------------------------
				CalculateLineCharges(typConsignment, typCalcVars, sErrorMessage)
				' ----------------------------------------------------

				If typConsignment.OverrideSubTotal = YesNoType.No Then typConsignment.SubTotal = 0
				' SubTotal is rebuilt only when the user has not overridden it, while OrgSubTotal
				' always takes the calculated value: an overridden SubTotal of 900 with a
				' calculated 1050 keeps 900 and records 1050 in OrgSubTotal.
				typConsignment.OrgSubTotal = 0

				typConsignment._OnforwardingSubTotal = 0

				If typConsignment.OverrideSubTotal = YesNoType.No Then typConsignment.SubTotal += typCalcVars.SubTotal
				typConsignment.OrgSubTotal += typCalcVars.SubTotal

				' Extra charges run with the shared associated-code list; their result becomes
				' this method's return value, and they can set PricedOK to No.
				bCalcOK = CalcAndDescribeExtraCharges(typConsignment, typCalcVars, _glAssocPrcCodes, sErrorMessage, _typConnection)

				If typConsignment.PricedOK = YesNoType.Yes Then
					' Tax is based on the rounded subtotal plus extra charges: SubTotal 1000.00,
					' ExtraCharges 200.00 and TaxRate 15 give 180.00 before RoundNumber is
					' applied, and Total then replaces the total written by the extra-charge step.
					typConsignment.SubTotal = Mod_Common.gcmlFunction.RoundNumber(typConsignment.SubTotal, 2)
					typConsignment.Tax = Mod_Common.gcmlFunction.RoundNumber((typConsignment.SubTotal + typConsignment.ExtraCharges) * (typCalcVars.TaxRate / 100), -1)
					typConsignment.Total = typConsignment.SubTotal + typConsignment.ExtraCharges + typConsignment.Tax
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Consignment Sub Total {3}{0:n2} + Extra Charges {3}{1:n2} = {3}{2:n2}", typConsignment.SubTotal, typConsignment.ExtraCharges, typConsignment.SubTotal + typConsignment.ExtraCharges, _sCurrency))
				End If

			Else

				typConsignment.ExtraCharges = 0
				typConsignment.ExtraChargesPricedOK = YesNoType.No
				typConsignment.SubTotal = 0
				typConsignment.Tax = 0
				typConsignment.Total = 0

				' Separates an empty consignment from an earlier failure, which already has its
				' own message and PricedOK No.
				If typConsignment.ConsignmentLines.Count <= 0 Then
					typConsignment.ConsignmentCalcDescription.AppendLine("No consignment lines")
					typConsignment.PricedOK = YesNoType.No
				End If
			End If

			' Runs after both branches, so the financial status sees either the priced or the
			' zeroed totals.
			clsTransportPricingCommon.SetConsignmentFinancialStatus(typConsignment, _typConnection)

			' The message goes to the status bar only when the handler is not suppressing
			' messages.
			If sErrorMessage <> "" Then
				If _typConnection.chlHandler.SuppressMessages = False Then
					_typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
				End If
			End If

			' An overridden subtotal forces the consignment back to priced when it has lines, even
			' after a lookup or line failure, and notes this in the description.
			If typConsignment.OverrideSubTotal = YesNoType.Yes Then
				If typConsignment.ConsignmentLines.Count > 0 Then
					typConsignment.PricedOK = YesNoType.Yes
					typConsignment.ConsignmentCalcDescription.AppendLine("Subtotal overridden")
				End If
			End If


		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bCalcOK

	End Function

	''' <summary>
	''' Shared so other code can resolve a consignment's debtor pricing rules without an instance;
	''' all outputs are optional ByRef parameters. A debtor ConsignmentPricingMethod of zero or less
	''' gives Undefined; otherwise the parameter ID is turned into the enum through
	''' CON_OVERALL_PRICING_METHOD, and the description is read from that parameter list by matching
	''' NumField1 against the enum value.
	''' </summary>
	Public Shared Sub DetermineDebtorBasedRules(ByVal typConsignment As cls_TMS_Consignment,
												ByVal typConnection As clsConnectionVars,
												Optional ByRef sDecribeOverallPricingMethod As String = "",
												Optional ByRef eOverallMethod As eFD_OverallPricingMethod = eFD_OverallPricingMethod.Undefined,
												Optional ByRef typDebtor As cls_Debtor = Nothing)

		Try

			' The description output starts as "Not found" just below, so that is what callers see
			' if a lookup throws.
			typDebtor = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True, False)

			'consignment method
			sDecribeOverallPricingMethod = "Not found"

			If typDebtor.ConsignmentPricingMethod <= 0 Then
				eOverallMethod = eFD_OverallPricingMethod.Undefined
			Else
				eOverallMethod = Val(clsParamVar.GetEnum(typConnection, "CON_OVERALL_PRICING_METHOD", typDebtor.ConsignmentPricingMethod))
			End If
			sDecribeOverallPricingMethod = clsParamVar.GetValue(typConnection, "CON_OVERALL_PRICING_METHOD", ManageParameters.ReturnTypes.NumField1, CInt(eOverallMethod), ManageParameters.ReturnTypes.Description)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Follows the transport mode parameter's NumField2 to a DELIVERY_CONDITION parameter, whose
	''' NumField1 is the condition enum and NumField2 the number of deliveries. Each failure leaves
	''' a reason in sMessage and DeliveryCondition Undefined; True is returned only when a defined
	''' condition was found.
	''' </summary>
	Private Function GetDeliveryCondition(ByVal lTransportModeID As Long, ByRef typCalcVariables As cls_FD_CalcVariables, ByRef sMessage As String) As Boolean
		Dim bAns As Boolean = False

		Try

			Dim typTransportMode As cls_Param
			Dim typDeliveryCondition As cls_Param

			' Zero means no mode was chosen, so no parameter lookup is attempted.
			If lTransportModeID = 0 Then
				sMessage = "Transport Mode is not set."
				Exit Function
			End If

			typTransportMode = clsParamVar.GetClass(_typConnection, "TRANSPORT_MODE", lTransportModeID, False)

			' NumField2 of zero means the mode is not linked to any delivery condition.
			If typTransportMode.NumField2 = 0 Then
				sMessage = String.Format("Delivery Condition is undefined for Transport Mode: [{0}] {1}", typTransportMode.Code, typTransportMode.Description)
				Exit Function
			End If

			typDeliveryCondition = clsParamVar.GetClass(_typConnection, "DELIVERY_CONDITION", typTransportMode.NumField2, False)

			With typCalcVariables
				.DeliveryConditionID = typDeliveryCondition.ID
				.DeliveryCondition = typDeliveryCondition.NumField1
				.DeliveryConditionDesc = typDeliveryCondition.Description
				' Deliveries later decides whether the minimum-delivery check uses this line alone
				' (one or fewer) or the whole manifest.
				.Deliveries = typDeliveryCondition.NumField2
			End With

			If typCalcVariables.DeliveryCondition = eFD_DeliveryCondition.Undefined Then
				sMessage = String.Format("Delivery Condition is undefined for: [{0}] {1}", typDeliveryCondition.Code, typDeliveryCondition.Description)
				Exit Function
			End If

			bAns = True

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bAns

	End Function


	''' <summary>
	''' Prices by distance. It finds the fuel price range for the agreed fuel price, narrows the
	''' main pricing code to the debtor's customer group and that range, then searches with the
	''' depot's agreed distance and picks a distance break. Every failure sets PricedOK to No and
	''' returns early.
	''' </summary>
	Private Function GetChargeRate_RateChart(ByRef typConsignment As cls_TMS_Consignment) As cls_PricingSearch
		Dim typPricingSearch As New cls_PricingSearch

		Try

			Dim sDescribe As String = String.Empty
			Dim lFuelPriceRangeID As Long
			Dim lDistStart As Decimal
			Dim lDistFinish As Decimal
			Dim bSuccess As Boolean

			typPricingSearch = _typMainPrcCode.AssignValuesToPricingCode(typConsignment, 0)

			' Cleared so the returns that happen before the search hand Calculate a zero rate.
			typPricingSearch.VariableValue = 0
			typPricingSearch.FixedValue = 0

			' A zero ID means the agreed fuel price was missing or no range matched;
			' GetFuelPriceRange has already written its reason in most cases.
			lFuelPriceRangeID = GetFuelPriceRange(typConsignment)

			If lFuelPriceRangeID = 0 Then
				typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Fuel Price Range not found"))
				typConsignment.PricedOK = YesNoType.No
				Return typPricingSearch
			End If

			_typMainPrcCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _typDebtor.CustomGroupID)
			_typMainPrcCode.SetPricingTableID(enumPricingTableType.FuelPriceRange, lFuelPriceRangeID)
			_typMainPrcCode.AssignToPricingSearch(typPricingSearch)
			' The depot is looked up from the consignment's receiver and sender area; ID zero
			' means no agreed distance exists.
			_typSRDepot = clsSenderReceiverDepot.GetSenderReceiverDepot_byArea(typConsignment.ReceiverID, typConsignment.SenderAreaID, _typConnection)

			If _typSRDepot.ID = 0 Then
				typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Sender/Receiver Depot not found"))
				typConsignment.PricedOK = YesNoType.No
				Return typPricingSearch
			End If

			sDescribe = sDescribe & String.Format("Agreed distance {0:n2} Kms.  ", _typSRDepot.Distance)

			typPricingSearch.SearchQuantity = _typSRDepot.Distance

			' On failure ExplainSearchFailure supplies the reason when it has one; otherwise a
			' generic message is written.
			If _typMainPrcCode.SearchPricingValues(typPricingSearch, False, True, False) = TrueFalseErrorType.False Then

				Dim sErrMessage As String = _typMainPrcCode.ExplainSearchFailure(typPricingSearch)
				If sErrMessage = "" Then
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Pricing not found"))
				Else
					typConsignment.ConsignmentCalcDescription.AppendLine(sErrMessage)
				End If
				typConsignment.PricedOK = YesNoType.No
				Return typPricingSearch

			End If


			' Every break whose QtyFrom is at or below the distance overwrites the previous
			' choice, so the last qualifying break in list order wins. With breaks starting at 0,
			' 50 and 100 Kms in that order and a distance of 75, the 50 break supplies the rate; a
			' distance below every QtyFrom leaves bSuccess False.
			For i = 0 To typPricingSearch.QtyBreaks.Count - 1
				If typPricingSearch.QtyBreaks(i).QtyFrom <= typPricingSearch.SearchQuantity Then
					typPricingSearch.VariableValue = typPricingSearch.QtyBreaks(i).ValuePerUnit
					typPricingSearch.FixedValue = typPricingSearch.QtyBreaks(i).FixedValue
					lDistStart = typPricingSearch.QtyBreaks(i).QtyFrom
					lDistFinish = typPricingSearch.QtyBreaks(i).QtyTo
					bSuccess = True
				End If
			Next

			If bSuccess Then
				sDescribe = sDescribe & String.Format("Pricing found for Distance Range: {0:n2}-{1:n2} Kms : Rate - {2:n3}", lDistStart, lDistFinish, typPricingSearch.VariableValue)
			Else
				sDescribe = sDescribe & "Distance Range not found for Distance."
				typConsignment.PricedOK = YesNoType.No
			End If

			typConsignment.ConsignmentCalcDescription.AppendLine(sDescribe)

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPricingSearch

	End Function

	''' <summary>
	''' retrieves the charge rate for the Receiver Sender Depot pricing method.
	''' </summary>
	''' <param name="typConsignment"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetChargeRate_Receiver_SenderDepot(ByRef typConsignment As cls_TMS_Consignment) As cls_PricingSearch
		Dim typPricingSearch As New cls_PricingSearch

		Try
			' Only the customer group is set on the pricing code before searching; unlike the rate
			' chart, no fuel price range or distance is involved, and the found variable value is
			' the rate.
			typPricingSearch = _typMainPrcCode.AssignValuesToPricingCode(typConsignment, 0)

			typPricingSearch.VariableValue = 0
			typPricingSearch.FixedValue = 0

			_typMainPrcCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _typDebtor.CustomGroupID)
			_typMainPrcCode.AssignToPricingSearch(typPricingSearch)

			If _typMainPrcCode.SearchPricingValues(typPricingSearch, False, True, False) = TrueFalseErrorType.False Then

				Dim sErrMessage As String = _typMainPrcCode.ExplainSearchFailure(typPricingSearch)
				If sErrMessage = "" Then
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Pricing not found"))
				Else
					typConsignment.ConsignmentCalcDescription.AppendLine(sErrMessage)
				End If
				typConsignment.PricedOK = YesNoType.No
				Return typPricingSearch

			End If


			typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Pricing found for Receiver/Sender Depot: {0:n3}", typPricingSearch.VariableValue))


		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPricingSearch

	End Function


	''' <summary>
	''' Used for TELROMEX and for Special deliveries under the rate-chart methods. Transfer
	''' deliveries search with the fuel price range for the agreed price, Special deliveries search
	''' with a fuel price range ID of zero, and any other condition is rejected. The search's
	''' variable value is the rate.
	''' </summary>
	Private Function GetChargeRate_Receiver_FuelPrice(ByRef typConsignment As cls_TMS_Consignment, eDeliveryCondition As eFD_DeliveryCondition) As cls_PricingSearch
		Dim typPricingSearch As New cls_PricingSearch

		Try
			Dim eRetVal As TrueFalseErrorType
			Dim sErrorMessage As String
			Dim lFuelPriceRangeID As Long

			typPricingSearch = _typMainPrcCode.AssignValuesToPricingCode(typConsignment, 0)

			typPricingSearch.VariableValue = 0
			typPricingSearch.FixedValue = 0

			Select Case eDeliveryCondition
				Case eFD_DeliveryCondition.Transfer
					' A zero range stops the Transfer search; the reason is left to
					' GetFuelPriceRange's own messages.
					lFuelPriceRangeID = GetFuelPriceRange(typConsignment)

					If lFuelPriceRangeID = 0 Then
						typConsignment.PricedOK = YesNoType.No
						Return typPricingSearch
					End If

				Case eFD_DeliveryCondition.Special
					lFuelPriceRangeID = 0

				Case Else
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Invalid Delivery Condition"))
					typConsignment.PricedOK = YesNoType.No
					Return typPricingSearch

			End Select

			_typMainPrcCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _typDebtor.CustomGroupID)
			' For Special the range table ID is set to zero rather than skipped, so the search
			' runs with that zero value.
			_typMainPrcCode.SetPricingTableID(enumPricingTableType.FuelPriceRange, lFuelPriceRangeID)
			_typMainPrcCode.AssignToPricingSearch(typPricingSearch)

			eRetVal = _typMainPrcCode.SearchPricingValues(typPricingSearch, True, True, False)

			If eRetVal = TrueFalseErrorType.True Then

				' The success message names the range only for Transfer, since Special searched
				' without one.
				Select Case eDeliveryCondition
					Case eFD_DeliveryCondition.Transfer
						typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Pricing found for Receiver/Fuel Price Range: {0:n3}", typPricingSearch.VariableValue))
					Case eFD_DeliveryCondition.Special
						typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Pricing found for Receiver: {0:n3}", typPricingSearch.VariableValue))
				End Select


			Else

				sErrorMessage = _typMainPrcCode.ExplainSearchFailure(typPricingSearch)
				If sErrorMessage = "" Then
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Pricing not found"))
				Else
					typConsignment.ConsignmentCalcDescription.AppendLine(sErrorMessage)
				End If
				typConsignment.PricedOK = YesNoType.No

			End If

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typPricingSearch

	End Function

	''' <summary>
	''' The Fuel Price Range is arrived at via the Agreed Fuel Price
	''' </summary>
	''' <param name="typConsignment"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetFuelPriceRange(ByVal typConsignment As cls_TMS_Consignment) As Long

		' Returns the ID of the FUEL_PRICE_RANGE parameter covering the agreed fuel price, or zero
		' when the agreed price is missing, no range matches, the query errors or an exception is
		' caught; the function's default value supplies that zero on each Exit Function.
		Try
			Dim sSearchSQL As String = String.Empty
			Dim dsPricingValues As DataSet
			Dim eRetVal As TrueFalseErrorType
			Dim lPriceRangeID As Long = 0

			Dim lAgreedFuelPrice As Decimal
			Dim sMessage As String = String.Empty

			lAgreedFuelPrice = GetAgreedFuelPrice(typConsignment, sMessage)
			' GetAgreedFuelPrice reports failure through PricedOK, which Calculate set to Yes
			' before the rate lookup, so No here means the agreed price was not found.
			If typConsignment.PricedOK = YesNoType.No Then
				typConsignment.ConsignmentCalcDescription.AppendLine(sMessage)
				Exit Function
			End If

			' Rows for the debtor's customer group or for group 0 are kept; NumField6 is an
			' exclusive lower bound and NumField7 an inclusive upper bound on the price. With
			' ranges 1.20-1.40 and 1.40-1.60, a price of 1.40 matches only the first. Sorting
			' NumField1 descending puts a row for a positive group ID ahead of a group-0 row.
			sSearchSQL = sSearchSQL & " (NumField1 = " & _typDebtor.CustomGroupID & " OR NumField1 = 0) "
			sSearchSQL = sSearchSQL & " AND NumField6 < " & lAgreedFuelPrice 'variable value
			sSearchSQL = sSearchSQL & " AND NumField7 >= " & lAgreedFuelPrice 'variable value
			sSearchSQL = sSearchSQL & " ORDER BY NumField1 DESC "

			dsPricingValues = clsParamVar.GetDataset(_typConnection, "FUEL_PRICE_RANGE", True, False, sSearchSQL, False)
			eRetVal = _typConnection.dbcConnector.DatasetIsEmpty(dsPricingValues)

			' Error goes to the error handler and returns zero; True means no range covers the
			' price and also returns zero after writing the message.
			Select Case eRetVal
				Case TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
					Exit Function

				Case TrueFalseErrorType.True
					sMessage = sMessage & String.Format("No matching Fuel Price Range using {0}{1:n2} ", _sCurrency, lAgreedFuelPrice)
				Case TrueFalseErrorType.False

					' Only the first row of the default view is used, which after the ORDER BY is
					' the most specific match.
					With dsPricingValues.Tables(0)
						If dsPricingValues.Tables(0).Rows.Count >= 1 Then
							sMessage = sMessage & String.Format("Fuel Price Range found for {0}{1:n2} ", _sCurrency, lAgreedFuelPrice)
							sMessage = sMessage + String.Format(": [{0}]{1}", .DefaultView(0)("Code"), .DefaultView(0)("Description"))
							lPriceRangeID = .DefaultView(0)("ID")
						Else
							sMessage = sMessage & String.Format("Too many Fuel Price Range matches using {0}{1:n2} ", _sCurrency, lAgreedFuelPrice)
						End If
					End With

			End Select

			typConsignment.ConsignmentCalcDescription.AppendLine(sMessage)

			Return lPriceRangeID

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function


	''' <summary>
	''' Looks up the agreed fuel price with its own Transport_Agreed_Fuel_Price pricing code,
	''' narrowed to the debtor's customer group, and returns the found variable value. It returns
	''' zero with PricedOK No when the code is undefined or no price is found; sMessage collects the
	''' outcome for the caller to write.
	''' </summary>
	Private Function GetAgreedFuelPrice(ByRef typConsignment As cls_TMS_Consignment, ByRef sMessage As String) As Decimal

		Dim prmPricingCode As cls_Param
		Dim typPricingSearch As New cls_PricingSearch
		Dim ePricingFound As TrueFalseErrorType = TrueFalseErrorType.False
		Dim typCustGroup As cls_Param

		GetAgreedFuelPrice = 0
		Try

			sMessage = String.Empty

			'Agreed Fuel Price
			Dim _typPricingCodeVar = New clsNewPricingCodeVariables(enumInternalPricingCode.Transport_Agreed_Fuel_Price, _
				_typConnection.chlHandler, _
				_typConnection.prmParameters)

			If _typPricingCodeVar.eInternalPricingEnum = enumInternalPricingCode.Undefined Then
				sMessage = sMessage & String.Format("Internal Pricing Code not found for Agreed Fuel Price.  ")
				typConsignment.PricedOK = YesNoType.No
				Exit Function
			End If

			_typPricingCodeVar.AssignValuesToPricingCode(typConsignment, 0)
			typPricingSearch = _typPricingCodeVar.AssignValuesToPricingCode(typConsignment, 0)
			_typPricingCodeVar.SetPricingTableID(enumPricingTableType.CustomerGroup, _typDebtor.CustomGroupID)
			_typPricingCodeVar.AssignToPricingSearch(typPricingSearch)
			ePricingFound = _typPricingCodeVar.SearchPricingValues(typPricingSearch, True, True, False)

			If ePricingFound = TrueFalseErrorType.True Then

				GetAgreedFuelPrice = typPricingSearch.VariableValue
				sMessage = sMessage & String.Format("Agreed Fuel Price found", _typDebtor.DebtorName)
				' The message names the customer when the search matched on PricingTableID_1 and
				' adds the customer group code when PricingTableID_2 is set.
				If typPricingSearch.PricingTableID_1 > 0 Then
					sMessage = sMessage & String.Format(" :- Customer {0}", _typDebtor.DebtorName)
				End If
				If typPricingSearch.PricingTableID_2 > 0 Then
					typCustGroup = clsParamVar.GetClass(_typConnection, "CUSTOMER_GROUP", , typPricingSearch.PricingTableID_2)
					sMessage = sMessage & String.Format(" :- Customer Group {0}", typCustGroup.Code)
				End If
				sMessage = sMessage & String.Format(" = {0}{1:n2}.  ", _sCurrency, GetAgreedFuelPrice)

			Else
				sMessage = sMessage & String.Format("No Agreed Fuel Price found.  ")
				typConsignment.PricedOK = YesNoType.No
			End If


		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function


	''' <summary>
	''' Prices each consignment line: the freight type picks a calculation method, start and end
	''' readings give a quantity, density may turn it into a weight, pallet spaces may replace it, a
	''' minimum delivery may raise it, and the result times the shared charge rate is the line
	''' total. Line totals build up in typCalcVariables.SubTotal; a failing line is marked unpriced,
	''' which marks the consignment too, and adds nothing.
	''' </summary>
	Private Function CalculateLineCharges(ByVal typConsignment As cls_TMS_Consignment,
								  ByRef typCalcVariables As cls_FD_CalcVariables,
								  ByRef sErrorMessage As String) As Boolean
		Dim bCalcOK As Boolean = False

		Try

			Dim typPricingSearch As New cls_PricingSearch
			Dim prmFreightType As cls_Param
			Dim prmCalcMethod As cls_Param
			Dim sGeneratedDescription As String = ""
			Dim sSummaryDescription As String = ""

			With typConsignment

				' The freight type's NumField2 points to a PRICING_CALC_METHOD parameter whose
				' NumField1 is the calculation method enum.
				prmFreightType = clsParamVar.GetClass(_typConnection, "FREIGHT_TYPE", , .FreightTypeID)
				prmCalcMethod = clsParamVar.GetClass(_typConnection, "PRICING_CALC_METHOD", , prmFreightType.NumField2)

				If prmFreightType.ID = 0 Or prmCalcMethod.ID = 0 Then
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Freight Type / Pricing Method not found"))
					typConsignment.PricedOK = YesNoType.No
					Exit Function
				End If

				Dim eCalculationMethod As eFuelDeliveryCalcMethod = prmCalcMethod.NumField1
				Dim lOriginalValue As Decimal
				Dim lDensity As Decimal
				Dim lQtDensity As Decimal
				Dim lValue As Decimal
				Dim lWeight As Decimal
				Dim lQtWeight As Decimal
				Dim lvalueActual As Decimal
				Dim lMinimumDelivery As Decimal

				For iConsCntr As Integer = 0 To .ConsignmentLines.Length - 1

					With .ConsignmentLines(iConsCntr)
						' Each line starts priced and each check below may downgrade it.
						.PricedOK = YesNoType.Yes

						sGeneratedDescription = ""
						sSummaryDescription = ""


						' New builders on every run, so a repeated Calculate does not append to
						' the previous run's text.
						.CalcDescription = New System.Text.StringBuilder
						.CommodityDetailDesc = New System.Text.StringBuilder

						.CommodityDetailDesc.AppendLine(typCalcVariables.DeliveryConditionDesc)
						.CommodityDetailDesc.AppendLine(prmCalcMethod.Description)

						' Metres takes start minus end, the volume methods end minus start:
						' readings 1500 to 1200 give 300 under Metres, and readings 100 to 5100
						' give 5000 under a volume method.
						Select Case eCalculationMethod
							Case eFuelDeliveryCalcMethod.Metres
								lOriginalValue = (.StartAmount - .EndAmount)
							Case eFuelDeliveryCalcMethod.VolumeLRDN, eFuelDeliveryCalcMethod.VolumeLE15DN, eFuelDeliveryCalcMethod.VolumeLECommon
								lOriginalValue = (.EndAmount - .StartAmount)
							Case Else
								lOriginalValue = 0
								.CalcDescription.AppendLine("Invalid Pricing Method")
								.PricedOK = YesNoType.No
						End Select


						' Both readings zero counts as missing data on the whole consignment;
						' otherwise a negative difference fails just this line and prices it at
						' zero.
						If .StartAmount = 0 And .EndAmount = 0 Then
							typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Delivery Weight not set on Consignment {0}", typConsignment.Consignment_Number))
							typConsignment.PricedOK = YesNoType.No
						Else
							If lOriginalValue >= 0 Then
								lValue = lOriginalValue
							Else
								.CalcDescription.AppendLine("Invalid Start / End Values")
								.PricedOK = YesNoType.No
								lValue = 0
							End If
						End If

						' Only VolumeLECommon converts volume to weight: 5000 at density 0.84
						' gives 4200. A quote also computes a quote weight from QtDensity, and a
						' non-positive density fails the line; the other methods clear both
						' densities and use the quantity as the weight.
						Select Case eCalculationMethod
							Case eFuelDeliveryCalcMethod.VolumeLECommon

								If typConsignment.IsQuote = True Then
									lQtDensity = .QtDensity
									If lQtDensity <= 0 Then
										lQtWeight = 0
										.CalcDescription.AppendLine("Invalid Quote Density Value entered")
										.PricedOK = YesNoType.No
									Else
										lQtWeight = lValue * lQtDensity
									End If
								End If

								lDensity = .Density
								If lDensity <= 0 Then
									lWeight = 0
									.CalcDescription.AppendLine("Invalid Density Value entered")
									.PricedOK = YesNoType.No
								Else
									lWeight = lValue * lDensity
								End If

							Case eFuelDeliveryCalcMethod.Metres, eFuelDeliveryCalcMethod.VolumeLRDN, eFuelDeliveryCalcMethod.VolumeLE15DN

								.Density = 0
								.QtDensity = 0
								lWeight = lValue
								lQtWeight = lValue
						End Select

						.Weight = lWeight
						.QtWeight = lQtWeight

						' The value priced is the quote weight for a quote and the actual weight
						' otherwise; both weights are stored on the line either way.
						If typConsignment.IsQuote = True Then
							sSummaryDescription = clsCommonFunctions.WholeOrFormat(lQtWeight, "Decimal", _typConnection)
							sGeneratedDescription = String.Format("Calculation Method - {0}, Calculated Quote Weight - {1}.  ", prmCalcMethod.Description, sSummaryDescription)
							lvalueActual = lQtWeight
						Else
							sSummaryDescription = clsCommonFunctions.WholeOrFormat(lWeight, "Decimal", _typConnection)
							sGeneratedDescription = String.Format("Calculation Method - {0}, Calculated Weight - {1}.  ", prmCalcMethod.Description, sSummaryDescription)
							lvalueActual = lWeight
						End If

						' Positive pallet spaces replace the weight as the priced quantity, while
						' the line's Weight field keeps the calculated value.
						If .Metrics.PalletSpaces > 0 Then
							lvalueActual = .Metrics.PalletSpaces
							sSummaryDescription = clsCommonFunctions.WholeOrFormat(lvalueActual, "Decimal", _typConnection)
							sGeneratedDescription = sGeneratedDescription & String.Format("Overriddren with - {0}. ", sSummaryDescription)
						End If

						.CalcDescription.AppendLine(sGeneratedDescription)

						' And binds tighter than Or. The test reads as PricedOK And (Picnic Or
						' (WelteMex And not Special)), so Picnic applies minimums under every
						' delivery condition.
						If .PricedOK And _
						 (_eOverallMethod = eFD_OverallPricingMethod.Picnic _
						  Or _eOverallMethod = eFD_OverallPricingMethod.WelteMex _
						 And typCalcVariables.DeliveryCondition <> eFD_DeliveryCondition.Special) Then

							If typCalcVariables.DeliveryCondition = eFD_DeliveryCondition.Undefined Then
								.CalcDescription.AppendLine("Invalid Delivery Condition")
								.PricedOK = YesNoType.No
							End If

							'Get Minimum delivery and set charge weight.
							lMinimumDelivery = GetMinimumDelivery(typConsignment,
																  iConsCntr,
																  typCalcVariables)

							' With one delivery or fewer the minimum applies to this line alone:
							' an actual 3000 against a minimum of 5000 is charged 5000, and an
							' actual 6000 is charged 6000. Picnic uses the same per-line rule when
							' there are several deliveries.
							If typCalcVariables.Deliveries <= 1 Then
								If lvalueActual < lMinimumDelivery Then
									.CalcDescription.AppendLine(String.Format("Minimum delivery amount Applied"))
									typCalcVariables.ChargeWeight = lMinimumDelivery
								Else
									typCalcVariables.ChargeWeight = lvalueActual
								End If

							Else

								If _eOverallMethod = eFD_OverallPricingMethod.Picnic Then

									If lvalueActual < lMinimumDelivery Then
										.CalcDescription.AppendLine(String.Format("Minimum delivery amount Applied"))
										typCalcVariables.ChargeWeight = lMinimumDelivery
									Else
										typCalcVariables.ChargeWeight = lvalueActual
									End If


								ElseIf typConsignment.IsQuote = True Then

									' A quote is not on a manifest, so a multiple-delivery quote
									' is charged its own value without a minimum.
									typCalcVariables.ChargeWeight = lvalueActual

									.CalcDescription.AppendLine(String.Format("Cannot get Manifest Delivery amount for Quote"))
								Else

									' Otherwise the minimum is checked against the manifest total
									' of other consignments: with a minimum of 5000 and 3
									' deliveries the threshold is 15000, so a manifest weight of
									' 12000 charges this line exactly 5000 whatever its own value,
									' and 15000 or more charges its own value.
									If GetManifestWeight(typConsignment, iConsCntr) < (lMinimumDelivery * typCalcVariables.Deliveries) Then
										typCalcVariables.ChargeWeight = lMinimumDelivery
									Else
										typCalcVariables.ChargeWeight = lvalueActual
									End If

								End If

							End If

						Else

							' Outside the minimum rule (FP, TELROMEX and Special deliveries under
							' WelteMex) the priced value is charged as it is.
							typCalcVariables.ChargeWeight = lvalueActual

						End If


						' A failed line leaves its charge fields unchanged and marks the
						' consignment unpriced; otherwise the charge is quantity times the shared
						' rate, for example 4200 at 0.50 gives 2100, added to the running
						' subtotal.
						If .PricedOK = YesNoType.No Then
							typConsignment.PricedOK = YesNoType.No
						Else

							.ChargeQuantity = typCalcVariables.ChargeWeight

							.ChargeRate = typCalcVariables.ChargeRate
							.ChargeFixedAmt = .ChargeQuantity * .ChargeRate
							.LineTotal = .ChargeFixedAmt
							typCalcVariables.SubTotal += .ChargeFixedAmt
							.TaxID = typCalcVariables.TaxID
						End If
					End With
				Next

			End With

			bCalcOK = True

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bCalcOK

	End Function

	''' <summary>
	''' Searches the Transport_FuelDeliv_Minimum_Delivery pricing code by delivery condition and
	''' customer group and returns the found fixed value; when nothing is found it returns zero, so
	''' no minimum raises the charge.
	''' </summary>
	Private Function GetMinimumDelivery(ByRef typConsignment As cls_TMS_Consignment,
									  ByVal iCounter As Integer,
										ByRef typCalcVariables As cls_FD_CalcVariables) As Decimal
		Dim lMinimumDelivery As Decimal

		Try

			Dim typPricingSearch As New cls_PricingSearch
			Dim ePricingFound As TrueFalseErrorType = TrueFalseErrorType.False
			Dim sDescriptionPartText As String = String.Empty

			'Minimum Delivery
			Dim _typPricingCodeVar = New clsNewPricingCodeVariables(enumInternalPricingCode.Transport_FuelDeliv_Minimum_Delivery,
																	_typConnection.chlHandler,
																	_typConnection.prmParameters)
			typPricingSearch = _typPricingCodeVar.AssignValuesToPricingCode(typConsignment, 0)
			_typPricingCodeVar.SetPricingTableID(enumPricingTableType.DeliveryCondition, typCalcVariables.DeliveryConditionID)
			_typPricingCodeVar.SetPricingTableID(enumPricingTableType.CustomerGroup, _typDebtor.CustomGroupID)
			_typPricingCodeVar.AssignToPricingSearch(typPricingSearch)
			ePricingFound = _typPricingCodeVar.SearchPricingValues(typPricingSearch, True, True, False)

			If ePricingFound = TrueFalseErrorType.True Then

				lMinimumDelivery = typPricingSearch.FixedValue

				sDescriptionPartText = sDescriptionPartText & _
					String.Format("Minimum Delivery Amount found for Customer {0} = {1:n2}", _typDebtor.DebtorName, lMinimumDelivery)

				' The note goes on the line being priced, found by iCounter.
				typConsignment.ConsignmentLines(iCounter).CalcDescription.AppendLine(sDescriptionPartText)

			End If

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lMinimumDelivery

	End Function

	''' <summary>
	''' Totals the weight of the other consignments on the same manifest, recomputing each line from
	''' its stored readings, pallet spaces and density. A missing manifest, a query error, another
	''' debtor's consignment or bad line data marks the consignment unpriced; the sum still includes
	''' the lines that did compute.
	''' </summary>
	Private Function GetManifestWeight(ByRef typConsignment As cls_TMS_Consignment,
									   ByVal iCounter As Integer) As Decimal
		Dim dsConsignmentLines As DataSet
		Dim sSQL As String = ""
		Dim iConsCounter As Integer
		Dim sPrintNumber As String = ""
		Dim lConsignmentID As Long
		Dim lConsignmentLineID As Long
		Dim lDebtorID As Long
		Dim eCalculationMethod As eFuelDeliveryCalcMethod
		Dim lItemCount As Decimal
		Dim lStartAmount As Decimal
		Dim lEndAmount As Decimal
		Dim lDensity As Decimal
		Dim lPalletSpaces As Decimal
		Dim lValue As Decimal
		Dim lValueActual As Decimal
		Dim lOriginalValue As Decimal

		GetManifestWeight = 0
		Try

			sSQL = GetManifestWeightSQL(typConsignment.ID)

			dsConsignmentLines = _typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsConsignmentLines)

				Case TrueFalseErrorType.Error
					typConsignment.PricedOK = YesNoType.No
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

				Case TrueFalseErrorType.True
					typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Consignment is not on a Manifest"))
					typConsignment.PricedOK = YesNoType.No

				Case TrueFalseErrorType.False

					With dsConsignmentLines

						For iConsCounter = 0 To .Tables(0).Rows.Count - 1

							With .Tables(0).Rows(iConsCounter)

								lConsignmentID = .Item("CN_ID")
								lConsignmentLineID = Val(.Item("CNL_ID").ToString)
								sPrintNumber = Val(.Item("Consignment_Number").ToString)
								lDebtorID = Val(.Item("DebtorID").ToString)
								eCalculationMethod = Val(.Item("CalculationMethod").ToString)
								lItemCount = Val(.Item("Items").ToString)

								lStartAmount = Val(.Item("StartAmount").ToString)
								lEndAmount = Val(.Item("EndAmount").ToString)
								lDensity = Val(.Item("Density").ToString)
								lPalletSpaces = Val(.Item("PalletsSpaces").ToString)

							End With

							' The consignment being priced is skipped, so only other consignments
							' count toward the manifest threshold.
							If typConsignment.ID <> lConsignmentID Then

								' Only consignments for the same debtor are added; any other
								' debtor on the manifest fails pricing.
								Select Case lDebtorID

									Case typConsignment.DebtorID

										Select Case eCalculationMethod
											Case eFuelDeliveryCalcMethod.Metres
												lValue = (lStartAmount - lEndAmount)
											Case eFuelDeliveryCalcMethod.VolumeLRDN, eFuelDeliveryCalcMethod.VolumeLE15DN, eFuelDeliveryCalcMethod.VolumeLECommon
												lValue = (lEndAmount - lStartAmount)
											Case Else
												lValue = 0
												typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Invalid Pricing Method on Consignment {0}", sPrintNumber))
												typConsignment.PricedOK = YesNoType.No
										End Select


										' Here positive pallet spaces replace the reading
										' difference before density is applied, so under
										' VolumeLECommon 10 pallet spaces at density 0.84 add 8.4.
										If lPalletSpaces > 0 Then
											lValueActual = lPalletSpaces
										Else
											If lStartAmount = 0 And lEndAmount = 0 Then
												typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Delivery Weight not set on Consignment {0}", sPrintNumber))
												typConsignment.PricedOK = YesNoType.No
											Else
												If lValue >= 0 Then
													lValueActual = lValue
												Else
													typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Invalid Start / End Values on Consignment {0}", sPrintNumber))
													typConsignment.PricedOK = YesNoType.No
												End If
											End If
										End If

										Select Case eCalculationMethod
											Case eFuelDeliveryCalcMethod.VolumeLECommon

												If lDensity <= 0 Then
													typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Invalid Density Value on Consignment {0}", sPrintNumber))
													typConsignment.PricedOK = YesNoType.No
													lOriginalValue = 0
												Else
													lOriginalValue = lValueActual * lDensity
												End If

											Case eFuelDeliveryCalcMethod.Metres, eFuelDeliveryCalcMethod.VolumeLE15DN, eFuelDeliveryCalcMethod.VolumeLRDN
												lOriginalValue = lValueActual

										End Select

										GetManifestWeight += lOriginalValue

									Case Else
										typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Consignment {0} is for different Debtor", sPrintNumber))
										typConsignment.PricedOK = YesNoType.No
								End Select

							End If
						Next


					End With
			End Select

		Catch ex As Exception

			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function


	''' <summary>
	''' Builds a query for every line of every consignment whose manifest lines carry a ManifestID
	''' equal to the LocationReferenceID of one manifest line of the given consignment. Left joins
	''' keep consignments without lines, whose line columns then come back null, and map the freight
	''' type through its NumField2 to the calculation method's NumField1.
	''' </summary>
	Private Function GetManifestWeightSQL(ByVal lConsignmentID As Long) As String
		Dim sSQL As String = ""

		Try

			sSQL = sSQL & " SELECT  " & vbCrLf
			sSQL = sSQL & " 	  CN.ID AS CN_ID " & vbCrLf
			sSQL = sSQL & " 	, CN.Consignment_Number " & vbCrLf
			sSQL = sSQL & " 	, CNL.ID AS CNL_ID " & vbCrLf
			sSQL = sSQL & " 	, CNL.Items " & vbCrLf

			sSQL = sSQL & " 	, CNL.StartAmount " & vbCrLf
			sSQL = sSQL & " 	, CNL.EndAmount " & vbCrLf
			sSQL = sSQL & " 	, CNL.Density " & vbCrLf
			sSQL = sSQL & " 	, CNL.PalletsSpaces " & vbCrLf
			sSQL = sSQL & " 	, CN.DebtorID " & vbCrLf
			sSQL = sSQL & " 	, CN.FreightTypeID " & vbCrLf
			sSQL = sSQL & " 	, CN.TransportModeID " & vbCrLf
			sSQL = sSQL & "   , PM.Numfield1 AS CalculationMethod " & vbCrLf

			sSQL = sSQL & " FROM TMS_Consignment AS CN " & vbCrLf
			sSQL = sSQL & " LEFT JOIN TMS_ConsignmentLine AS CNL ON CNL.ConsignmentID = CN.ID " & vbCrLf
			sSQL = sSQL & " LEFT JOIN Param AS FT ON FT.ID = CN.FreightTypeID " & vbCrLf
			sSQL = sSQL & " LEFT JOIN Param AS PM ON PM.ID = FT.Numfield2 " & vbCrLf
			sSQL = sSQL & " WHERE CN.ID IN " & vbCrLf
			sSQL = sSQL & " ( " & vbCrLf
			sSQL = sSQL & " 	SELECT ConsignmentID " & vbCrLf
			sSQL = sSQL & " 	FROM TMS_ManifestLine AS ManifestLine " & vbCrLf
			sSQL = sSQL & " 	WHERE ManifestID = " & vbCrLf
			sSQL = sSQL & " 	( " & vbCrLf
			sSQL = sSQL & " 		SELECT TOP 1 LocationReferenceID " & vbCrLf
			sSQL = sSQL & " 		FROM TMS_ManifestLine AS ManifestLine " & vbCrLf
			sSQL = sSQL & " 		WHERE ManifestLine.ConsignmentID = " & lConsignmentID & vbCrLf
			sSQL = sSQL & " 	) " & vbCrLf
			sSQL = sSQL & " ) " & vbCrLf


		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return sSQL
	End Function


	''' <summary>
	''' Walks the extra charge lines, refreshes each line's rate from a matching associated pricing
	''' code when there is one, sums the lines' stored totals into ExtraCharges and writes a
	''' description for each line. Line totals are not recalculated: quantity times rate is only
	''' compared with the stored total to report an override.
	''' </summary>
	Public Shared Function CalcAndDescribeExtraCharges(ByRef typConsignment As cls_TMS_Consignment,
														typCalc As cls_FD_CalcVariables,
														glAssocPrcCodes As List(Of clsNewPricingCodeVariables),
														ByRef sErrorMessage As String, typConnection As clsConnectionVars) As Boolean
		Dim bAns As Boolean = False
		Try

			Dim lLineCalc As Decimal = 0
			Dim sLineCalcDescription As String = ""
			Dim lExtraCharges As Decimal = 0
			Dim lExtraChargesForAllowedLevy As Decimal = 0
			Dim lExtraChargesNoFuelLevy As Decimal = 0
			Dim bExtraChargeFound As Boolean
			Dim bNoExtraCharges As Boolean = False
			Dim eInternalPricingCode As enumInternalPricingCode
			Dim bSearchFailedPricingCodeFound As Boolean
			Dim bNoInternalPricingCodeSetup As Boolean
			Dim bNoInternalPricingOrPricingValueFound As Boolean = False

			With typConsignment

				.ExtraChargesPricedOK = YesNoType.Yes
				For lLineCounter = 0 To .ExtraChargeLines.Length - 1

					' Lines without a charge ID are skipped and add nothing to the totals.
					If .ExtraChargeLines(lLineCounter).ChargeID <> 0 Then

						Dim prmExtraCharge As cls_ExtraCharge = clsExtraCharge.GetExtraCharge_ID(.ExtraChargeLines(lLineCounter).ChargeID, typConnection)

						bExtraChargeFound = False

						'Search for matching Pricing Code
						Dim iCounter As Integer
						' iCounter keeps the matching index after Exit For and is used below only
						' when a match was found.
						For iCounter = 0 To glAssocPrcCodes.Count - 1

							If glAssocPrcCodes(iCounter).prmPricingCode.ID = prmExtraCharge.PricingCodePID Then
								bExtraChargeFound = True
								Exit For
							End If
						Next

						If bExtraChargeFound Then
							eInternalPricingCode = glAssocPrcCodes(iCounter).eInternalPricingEnum

							' When the code has no previous search, one is run with quantity 1,
							' the SearchAlsoForZero setting and the product table omitted; the
							' code's LastPricingSearch then supplies the rate.
							If glAssocPrcCodes(iCounter).LastPricingSearch Is Nothing Then

								Dim typSrch As New cls_PricingSearch

								'first try to use same search as consignment value search
								typSrch = glAssocPrcCodes(iCounter).AssignValuesToPricingCode(typConsignment, 0)
								glAssocPrcCodes(iCounter).SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
								glAssocPrcCodes(iCounter).SetPricingTableSearchSetting(enumPricingTableType.Product, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)

								glAssocPrcCodes(iCounter).AssignToPricingSearch(typSrch)
								typSrch.SearchQuantity = 1
								glAssocPrcCodes(iCounter).SearchPricingValues(typSrch, True, True, False)

							End If

							If Not glAssocPrcCodes(iCounter).LastPricingSearch Is Nothing Then
								' The fixed value is the rate; a zero fixed value falls back to
								' the variable value.
								.ExtraChargeLines(lLineCounter).Rate = glAssocPrcCodes(iCounter).LastPricingSearch.FixedValue

								'---------------------------------------------------------------------------------------------------
								' if no fixed value found then use the variable value
								' this should not need to happen normally - possibly a table removed after a quote was priced.
								'---------------------------------------------------------------------------------------------------

								If .ExtraChargeLines(lLineCounter).Rate = 0 Then
									.ExtraChargeLines(lLineCounter).Rate = glAssocPrcCodes(iCounter).LastPricingSearch.VariableValue
								End If

							End If

						ElseIf prmExtraCharge.PricingCodePID > 0 Then

							' if pricing code set up but no Internal Pricing Code set up
							Dim prmPricingCode As New cls_Param
							Dim prmInternalPricCode As New cls_Param

							' Without a matching associated code, the internal code is found
							' through the PRICING_CODE parameter's NumField10 and that
							' INTERNAL_PRICING_CODE parameter's NumField1; the line's stored rate
							' is left as it is.
							prmPricingCode = clsParamVar.GetClass(typConnection, "PRICING_CODE", prmExtraCharge.PricingCodePID, False)

							prmInternalPricCode = clsParamVar.GetClass(typConnection, "INTERNAL_PRICING_CODE", prmPricingCode.NumField10, False)

							eInternalPricingCode = prmInternalPricCode.NumField1

						Else
							eInternalPricingCode = enumInternalPricingCode.Undefined

						End If

						Dim bWriteDescription As Boolean = True
						Dim bWriteConsolidated As Boolean = False
						Dim bNoInternalPricingCodeSetupLine As Boolean = False

						' Undefined adds a pricing-code-not-found note to the line text, and every
						' defined code gets a not-managed message in ExtraChargeCalcDescription;
						' in both cases the line description is written.
						Select Case eInternalPricingCode

							Case enumInternalPricingCode.Undefined
								bNoInternalPricingCodeSetupLine = True
								bWriteConsolidated = False
								bWriteDescription = True

							Case Else
								typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("* Extra Charge Code {0} not managed. Contact support",
																									.ExtraChargeLines(lLineCounter)._ChargeCode))
						End Select


						'Set Extra charge line total to be Quantity x Rate

						Dim lLineCalcD As Double
						Dim lRate As Decimal
						Dim sRate As String = ""
						Dim sChargeDesc As String = ""

						' Qty 2 at rate 50 gives 100; if the stored Total is 120 the description
						' reports 100 overridden with 120. FormatCurrency uses the current
						' culture's currency format, and sRate stays empty.
						lLineCalcD = (.ExtraChargeLines(lLineCounter).Quantity * .ExtraChargeLines(lLineCounter).Rate)

						' The stored Total, not Quantity times Rate, is what adds to ExtraCharges.
						lExtraCharges = lExtraCharges + .ExtraChargeLines(lLineCounter).Total
						If .ExtraChargeLines(lLineCounter)._ApplyFuelLevy = YesNoType.Yes Then
							lExtraChargesForAllowedLevy = lExtraChargesForAllowedLevy + .ExtraChargeLines(lLineCounter).Total
						End If
						lRate = .ExtraChargeLines(lLineCounter).Rate


						sChargeDesc = .ExtraChargeLines(lLineCounter).Description
						If sChargeDesc = "" Then sChargeDesc = .ExtraChargeLines(lLineCounter)._ChargeCode

						If lLineCalcD <> .ExtraChargeLines(lLineCounter).Total Then
							sLineCalcDescription = String.Format("Qty {0} of {1} at {2}{3} = {4} (Overridden with {5})",
																  .ExtraChargeLines(lLineCounter).Quantity,
																  sChargeDesc,
																  sRate,
																  FormatCurrency(.ExtraChargeLines(lLineCounter).Rate),
																  FormatCurrency(lLineCalcD),
																  FormatCurrency(.ExtraChargeLines(lLineCounter).Total))
						Else

							sLineCalcDescription = String.Format("Qty {0} of {1} at {2}{3} = {4}",
																  .ExtraChargeLines(lLineCounter).Quantity,
																  sChargeDesc,
																  sRate,
																  FormatCurrency(.ExtraChargeLines(lLineCounter).Rate),
																  FormatCurrency(.ExtraChargeLines(lLineCounter).Total))
						End If

						If bNoInternalPricingCodeSetupLine = True Then sLineCalcDescription = sLineCalcDescription & " (" & "* Pricing Code not found" & ")"

						If bWriteDescription = True Then typConsignment.ExtraChargeCalcDescription.AppendLine(sLineCalcDescription)
						If bWriteConsolidated = True Then typConsignment.ConsignmentCalcDescription.AppendLine(sLineCalcDescription)

					End If

				Next

				'Validate the Extra charges
				.ExtraCharges = lExtraCharges

				' Total here is subtotal plus extra charges; Calculate overwrites it with tax
				' included when the consignment stays priced.
				.Total = Mod_Common.gcmlFunction.RoundNumber(.SubTotal + .ExtraCharges, -1)


				.ExtraCharges = .ExtraCharges + Mod_Common.gcmlFunction.RoundNumber(lExtraChargesNoFuelLevy, -1)

			End With

			If bNoInternalPricingOrPricingValueFound Then
				typConsignment.ExtraChargeCalcDescription.AppendLine("* No values found in Pricing. Check values or Pricing Code")
			End If

			' A No on the extra-charge status carries over to the whole consignment.
			If typConsignment.ExtraChargesPricedOK = YesNoType.No Then
				typConsignment.PricedOK = YesNoType.No
			End If

			bAns = True

		Catch ex As Exception

			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return bAns

	End Function


End Class
End Namespace
