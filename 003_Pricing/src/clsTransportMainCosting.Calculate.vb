Option Strict On
Option Explicit On

Imports DBStructure
Imports DBConnector

Namespace Pricing
Partial Public Class clsTransportMainCosting

    ''' <summary>
    ''' Costs the manifest or the consignment set on this object with the costing method of the main
    ''' costing code: the cheapest of many carriers, a subcontractor trip rate, or the carrier
    ''' general freight rates. CarrierCost and OnforwardingCost take the result. True when a cost was found.
    ''' </summary>
    Public Function Calculate() As Boolean Implements clsTransportCostingPublicInterface.Calculate
        Dim eResult As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            Dim decDeliveryCost As Decimal = 0
            Dim decOnforwardingCost As Decimal = 0

            If _typManifest Is Nothing AndAlso _typConsignment Is Nothing Then Return False

            Select Case _eMasterCostingInUse
                Case enumInternalPricingCode.Transport_Contractor_CheapestOfMany
                    ' Every matching carrier is costed and the cheapest kept; the matches are
                    ' handed out through ReturnObject.
                    If _typConsignment Is Nothing Then Return False
                    Dim typLowest As New clsTransportCosting_LowestOfMany(GetCheapestOfManyCode(), _typConnection)
                    typLowest.SaveCostsPerConsignment = _bSaveCosts
                    _lstCarrierMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
                    eResult = typLowest.FindMatchingCarriers(_typConsignment, _lstCarrierMatches)
                    decDeliveryCost = typLowest.CarrierCost

                Case enumInternalPricingCode.Transport_Cost_SubcontractorTripRate
                    If _typManifest Is Nothing Then Return False
                    Dim typTripRate As New clsTransportCosting_TripRate(_lMainPricingCodeID, _typConnection)
                    eResult = typTripRate.CalculateTripRate(_typManifest, decDeliveryCost)

                Case Else
                    Dim typGeneral As New clsTransportCosting_GeneralFreight(_lMainPricingCodeID, _typConnection)
                    typGeneral.SaveCostsPerConsignment = _bSaveCosts
                    eResult = typGeneral.CalculateCarrierCost(_typConsignment, _typManifest, decDeliveryCost, decOnforwardingCost)
            End Select

            Me.CarrierCost = decDeliveryCost
            Me.OnforwardingCost = decOnforwardingCost
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            eResult = TrueFalseErrorType.Error
        End Try
        Return (eResult = TrueFalseErrorType.True)
    End Function

    ''' <summary>
    ''' Costs a sales order's freight and adds it to the order as its freight charge. With
    ''' bAllowCheapestOfMany and a cheapest-of-many main code, every matching carrier is costed and the
    ''' cheapest kept; without it (as when one candidate carrier is costed) the code's own rates are used.
    ''' </summary>
    Public Function Calculate(ByVal typSalesOrder As cls_SalesOrder, ByVal bAllowCheapestOfMany As Boolean) As Boolean
        Dim eResult As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            Dim decDeliveryCost As Decimal = 0
            Dim decOnforwardingCost As Decimal = 0

            If typSalesOrder Is Nothing Then Return False
            _typSalesOrder = typSalesOrder

            If bAllowCheapestOfMany AndAlso _eMasterCostingInUse = enumInternalPricingCode.Transport_Contractor_CheapestOfMany Then
                Dim typLowest As New clsTransportCosting_LowestOfMany(GetCheapestOfManyCode(), _typConnection)
                _lstCarrierMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
                eResult = typLowest.FindMatchingCarriers(_typSalesOrder, _lstCarrierMatches)
                decDeliveryCost = typLowest.CarrierCost
            Else
                Dim typGeneral As New clsTransportCosting_GeneralFreight(_lMainPricingCodeID, _typConnection)
                eResult = typGeneral.CalculateCarrierCost(_typSalesOrder, decDeliveryCost, decOnforwardingCost)
            End If

            Me.CarrierCost = decDeliveryCost
            Me.OnforwardingCost = decOnforwardingCost
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            eResult = TrueFalseErrorType.Error
        End Try
        Return (eResult = TrueFalseErrorType.True)
    End Function

    ''' <summary>
    ''' The piece-rate code whose carriers are compared: the context's cheapest-carrier code when the
    ''' context constructor found one, else the main code.
    ''' </summary>
    Private Function GetCheapestOfManyCode() As Long
        Return If(_lCheapestOfManyPricingCodeID > 0, _lCheapestOfManyPricingCodeID, _lMainPricingCodeID)
    End Function

End Class
End Namespace
