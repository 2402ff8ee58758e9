' Routes pricing of stock orders and customer orders to per-document pricing calculators, unless
' the PRICING defaults disable document pricing. Construction fetches the main pricing code and
' the defaults object once and keeps them with the connection. Each Calculate overload reuses
' them, creates a new calculator per call and passes its Boolean result through.
Imports DBStructure
Imports ManageParameters
Imports DBConnector

Namespace Pricing
Public Class clsWarehouseMainPricing
	Implements IStockOrderPricingInterface
	Implements ICustomerOrderPricingInterface

	Private _lMainPricingCodeID As Long
	Private _typConnection As clsConnectionVars
	Private _typPricingDefaults As clsDefaultValueVar

	Public Sub New(ByVal typConnection As clsConnectionVars)
		Try

			_typConnection = typConnection
			' This is the same lookup as in the costing router but with a different last argument,
			' so the two routers can hold different code IDs. Val yields 0 for non-numeric text.
			_lMainPricingCodeID = Val(clsParamVar.GetValue(typConnection, "PRICING_CODE", ReturnTypes.Code, "SR").ToString)
			_typPricingDefaults = New clsDefaultValueVar(_typConnection, "PRICING")

		Catch ex As Exception
			' After a failure, the fields assigned past the failing step stay Nothing. A later
			' Calculate then fails inside its own Try and returns False.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Overridable Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean Implements IStockOrderPricingInterface.Calculate
		Dim bRes As Boolean = False
		Dim objPricing As IStockOrderPricingInterface = Nothing

		Try
			If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING")) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes)) Then
				bRes = True
				GoTo CleanUp
			End If

			objPricing = New clsWarehousePricing_StockOrder(_lMainPricingCodeID, _typConnection)

			If Not (objPricing Is Nothing) Then
				bRes = objPricing.Calculate(typStockOrder)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

CleanUp:

		Return bRes
	End Function

	Public Overridable Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean Implements ICustomerOrderPricingInterface.Calculate
		Dim bRes As Boolean = False
		Dim objPricing As ICustomerOrderPricingInterface = Nothing

		Try
			' Returning True lets callers treat disabled pricing as a successful run that leaves
			' the order unpriced.
			If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING")) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes)) Then
				bRes = True
				GoTo CleanUp
			End If

			objPricing = New clsWarehousePricing_CustomerOrder(_lMainPricingCodeID, _typConnection)

			If Not (objPricing Is Nothing) Then
				bRes = objPricing.Calculate(typCustomerOrder)
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

CleanUp:

		Return bRes
	End Function

End Class
End Namespace
