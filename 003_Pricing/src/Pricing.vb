' Holds the working data and settings lookups used while pricing transport consignments.
' cls_TMSPricingCalculationVariables collects running totals and minimum-charge state during a
' pricing run, and decides whether a basic extra charge may be added. The two charge-detail
' classes carry rates per line and per commodity; the line detail keeps its commodity details in a
' dictionary. clsTransportPricingInfo reads the main pricing and costing codes from the "PRICING"
' and "COSTING" preference groups, caching each reader in a shared field. It then maps those codes
' through clsPricingCode to mechanisms that answer yes/no questions about how pricing and costing
' behave. Each method that takes a connection catches its own exceptions and reports them through
' that connection's handler; functions then return False, zero or the enum's zero value.
Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight

    Implements IConsignmentPricingInterface

End Class

''' <summary>
''' Mutable state shared by the steps of one pricing run: totals, weight-based product and line
''' lists, and document-minimum bookkeeping, plus a lazily built reader for the pricing settings.
''' </summary>
Public Class cls_TMSPricingCalculationVariables

    ''' <summary>
    ''' Every total starts at 0, so a new instance can be summed into directly without resetting.
    ''' </summary>
    Public TotalWeight As Decimal = 0
    Public TotalCubic As Decimal = 0
    Public TotalWeight_Commodity As Decimal = 0
    Public TotalCubic_Commodity As Decimal = 0
    Public TotalWeight_Onforwarding As Decimal = 0
    Public TotalCubic_Onforwarding As Decimal = 0
    Public TotalOverlengthItems As Decimal = 0
    Public TotalOverlengthCharges As Decimal = 0
    Public TotalDangerousGoodsWeight As Decimal = 0
    Public TotalDangerousGoodsCubic As Decimal = 0
    Public TotalCommodityPrice As Decimal = 0
    Public TotalWeightPrice As Decimal = 0
    Public TotalPalletCharges As Decimal = 0
    Public TotalCommodityPrice_Onforwarding As Decimal = 0
    Public dPalletExcessWeightThreshold As Decimal
    Public eBasicChargeMethod As enumWeightBasicChargeMethod
    Public bAnyWeightBasedItems As Boolean
    ''' <summary>
    ''' Both lists are created with the instance, so callers can add to them without checking for
    ''' Nothing.
    ''' </summary>
    Public lstWeightBasedProducts As New List(Of Long)
    Public lstWeightBasedLines As New List(Of Long)
    Public AutoPricingChargeItem As Boolean = False
    ''' <summary>
    ''' Stays Nothing until CanApplyBasicExtraCharge builds it or PricingDefaultVar assigns one;
    ''' after that it is reused for this instance.
    ''' </summary>
    Private _typDefPricing As DBStructure.clsDefaultValueVar = Nothing
    ''' <summary>
    ''' Overwritten on each call to CanApplyBasicExtraCharge, so it only holds the result of the
    ''' most recent check.
    ''' </summary>
    Private _bAlwaysAllowBasic As Boolean = False
    Public bApplyMinToWhole As Boolean = False
    Public decDocumentMinimum As Decimal = 0
    Public decAmountAddedToAchieveMinimum As Decimal = 0
    ''' <summary>
    ''' Starts at -1 rather than 0, so a stored 0 can be told apart from a value that was never set.
    ''' </summary>
    Public iMinAtLine As Integer = -1
    Public eMinAppliesTo As enumMinAppliesTo
    Public bApplyQtyToMinimum As Boolean = False

    ''' <summary>
    ''' Returns True when the ALLOW_NONWEIGHT_BASIC_CHARGE setting equals the connection's Yes
    ''' value. Otherwise it returns bAnyWeightBasedItems, so bAnyWeightBasedItems must be filled in
    ''' before calling. Any exception is logged and the result is False.
    ''' </summary>
    Public Function CanApplyBasicExtraCharge(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Try
            ' Builds the reader only once per instance; a reader supplied through
            ' PricingDefaultVar skips this step.
            If _typDefPricing Is Nothing Then
                _typDefPricing = New DBStructure.clsDefaultValueVar(typConnection, "PRICING")
            End If

            ' The setting is read again on every call, while the reader object stays the same; any
            ' value other than Yes leaves the weight-based check to decide.
            _bAlwaysAllowBasic = _typDefPricing.GetValue_DefaultValue("ALLOW_NONWEIGHT_BASIC_CHARGE") = DBStructure.clsYesNoVar.Yes(typConnection)
            If _bAlwaysAllowBasic Then
                Return True
            End If

            Return bAnyWeightBasedItems
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, so a failed lookup never allows the charge.
        Return False
    End Function

    ''' <summary>
    ''' Lets a caller share one pricing-settings reader across instances; setting Nothing makes the
    ''' next CanApplyBasicExtraCharge call build a new one.
    ''' </summary>
    Public Property PricingDefaultVar() As DBStructure.clsDefaultValueVar
        Get
            Return _typDefPricing
        End Get
        Set(ByVal value As DBStructure.clsDefaultValueVar)
            _typDefPricing = value
        End Set
    End Property

    ''' <summary>
    ''' The values are set explicitly and are not contiguous (ExtraCharge is 10), so any new member
    ''' needs its own explicit number so it does not clash with an existing one.
    ''' </summary>
    Public Enum enumMinAppliesTo
        Product = 0
        Weight = 1
        Pallet = 2
        ExtraCharge = 10
    End Enum

End Class

Public Class cls_TMSPricingLineChargeDetail

    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public TaxID As Long
    Public _ChargingByCubicWeight As Boolean = False
    ''' <summary>
    ''' Created per instance and keyed by Integer; each key maps to that commodity's charge
    ''' breakdown for the line.
    ''' </summary>
    Public _CommodityDetail As New Dictionary(Of Integer, cls_ConsignmentLineCommodityChargeDetail)

    ''' <summary>
    ''' Seeds TaxID with the connection's default tax ID; if that lookup throws, the error is logged
    ''' and TaxID stays 0.
    ''' </summary>
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            TaxID = DBStructure.clsTax.GetDefaultTaxID(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class

Public Class cls_ConsignmentLineCommodityChargeDetail

    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public ChargeQty As Decimal
    Public LineTotal As Decimal
    Public ChargeableCommodityID As Long
    Public ChargeableCommodityCode As String
    Public ChargedAsPallet As Boolean = False
    Public CubicConversionUnit As Decimal
    Public ChargedWeight As Decimal
    ' The index of the line that is charged through this detail's chargeable commodity; -1 for none.
    Public _ChargeableLineIndex As Integer = -1

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy. Every field here is a value type or an immutable
    ''' String, so changing the copy never changes the original.
    ''' </summary>
    Public Function Clone() As cls_ConsignmentLineCommodityChargeDetail
        Return DirectCast(MemberwiseClone(), cls_ConsignmentLineCommodityChargeDetail)
    End Function

End Class

Public Class clsTransportPricingInfo

    ''' <summary>
    ''' Shared across all instances and calls: the first call builds each reader with the connection
    ''' it was given, and later calls reuse it whatever connection they pass.
    ''' </summary>
    Private Shared _typPricingClientPref As DBStructure.clsDefaultValueVar
    Private Shared _typCostingClientPref As DBStructure.clsDefaultValueVar

    Public Enum enumMainCostingContext
        Consignment = 0

        'For now, just catering for one carrier rule pair - will need to re-examine if consignment cheapest carriers is brought 
        'in as a feature - in which case may need a more powerful solution - i.e. separate flags for carrier and feature.
        CheapestCarrierConsignment = 1

        'SalesOrder enum is added for refactoring the SalesOrder Module - if some new context is added in consignment module and 
        'also, added here for sales order module than the MainCostingCode will get more creepy.
        SalesOrder = 2
        CheapestCarrierSalesOrder = 3
    End Enum

    ''' <summary>
    ''' Reads MAIN_CONSIGNMENT_PRICING and converts it with Val, which parses only leading digits:
    ''' "15" and "15abc" both give 15, and non-numeric text gives 0. After an exception the function
    ''' ends without a Return, so it yields 0.
    ''' </summary>
    Public Shared Function GetMainPricingCode(ByVal typConnection As DBStructure.clsConnectionVars) As Long
        Try

            If _typPricingClientPref Is Nothing Then
                _typPricingClientPref = New DBStructure.clsDefaultValueVar(typConnection, "PRICING")
            End If

            'Should be main consignment pricing not pricing code!!!
            Return CLng(Val(_typPricingClientPref.GetValue("MAIN_CONSIGNMENT_PRICING",
                               DBStructure.clsDefaultValueVar.EnumReturnValue.Value)))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    Private Shared Function GetMainPricingMechanism(ByVal typConnection As DBStructure.clsConnectionVars) As enumInternalPricingCode
        Try
            Dim lngPricingCode As Long = GetMainPricingCode(typConnection)
            ' A code of 0 means no main pricing is set; leaving here returns the enum's zero value
            ' without querying clsPricingCode.
            If lngPricingCode = 0 Then Exit Function

            Return clsPricingCode.GetPricingCodeInternalEnum(typConnection, lngPricingCode)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Moves a base context to its cheapest-carrier partner: Consignment becomes
    ''' CheapestCarrierConsignment and SalesOrder becomes CheapestCarrierSalesOrder. Contexts that
    ''' are already cheapest-carrier come back unchanged, so calling it twice gives the same result.
    ''' </summary>
    Public Shared Function GetCheapestOfManyMatchingContext(ByVal eContext As enumMainCostingContext, ByVal typConnection As DBStructure.clsConnectionVars) As enumMainCostingContext
        Try
            '** Right now returning cheapest carrier consignment only for consignment context, retaining the same context for other cases
            '** as no other context is yet known to the module
            Select Case eContext
                '** refactoring for Sales Order, adding a case in here for SalesOrder to be catered similar to the way Consignment is getting terminated
                '** I think at some point these two cases (For Consignment and SalesOrder) will get merged ontoa single context.
                Case enumMainCostingContext.Consignment
                    Return enumMainCostingContext.CheapestCarrierConsignment
                Case enumMainCostingContext.SalesOrder
                    Return enumMainCostingContext.CheapestCarrierSalesOrder
                Case Else
                    Return eContext
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Shorthand for the consignment context; it gives the same result as passing Consignment to
    ''' the overload below.
    ''' </summary>
    Public Shared Function GetMainCostingCode(ByVal typConnection As DBStructure.clsConnectionVars) As Long
        Try
            Return GetMainCostingCode(enumMainCostingContext.Consignment, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the COSTING key that matches the context and parses it with Val in the same way as
    ''' GetMainPricingCode, so missing or non-numeric text gives 0.
    ''' </summary>
    Public Shared Function GetMainCostingCode(ByVal eContext As enumMainCostingContext, ByVal typConnection As DBStructure.clsConnectionVars) As Long
        Try

            If _typCostingClientPref Is Nothing Then
                _typCostingClientPref = New DBStructure.clsDefaultValueVar(typConnection, "COSTING")
            End If

            Select Case eContext
                Case enumMainCostingContext.Consignment
                    Return CLng(Val(_typCostingClientPref.GetValue("MAIN_CONSIGNMENT_COSTING",
                                           DBStructure.clsDefaultValueVar.EnumReturnValue.Value)))
                Case enumMainCostingContext.CheapestCarrierConsignment
                    Return CLng(Val(_typCostingClientPref.GetValue("CON_CHEAPEST_CARRIER_COST",
                                           DBStructure.clsDefaultValueVar.EnumReturnValue.Value)))

                Case enumMainCostingContext.SalesOrder
                    Return CLng(Val(_typCostingClientPref.GetValue(
                                           "MAIN_SALESORDER_FREIGHT_COSTING", DBStructure.clsDefaultValueVar.EnumReturnValue.Value)))

                Case enumMainCostingContext.CheapestCarrierSalesOrder
                    Return CLng(Val(_typCostingClientPref.GetValue(
                                           "SO_CHEAPEST_CARRIER_COST", DBStructure.clsDefaultValueVar.EnumReturnValue.Value)))

                ' All four named contexts are handled above, so this branch only runs for an
                ' integer outside the enum; it falls back to the consignment key.
                Case Else
                    Return CLng(Val(_typCostingClientPref.GetValue("MAIN_CONSIGNMENT_COSTING",
                                           DBStructure.clsDefaultValueVar.EnumReturnValue.Value)))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Shared Function GetMainCostingMechanism(ByVal typConnection As DBStructure.clsConnectionVars) As enumInternalPricingCode
        Try
            Dim lngMainCostingCode As Long = GetMainCostingCode(typConnection)
            ' As with pricing, a zero code skips the lookup and returns the enum's zero value.
            If lngMainCostingCode = 0 Then Exit Function

            Return clsPricingCode.GetPricingCodeInternalEnum(typConnection, lngMainCostingCode)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same as the overload above, but the costing key depends on the context, so cheapest-carrier
    ''' and sales-order contexts resolve their own codes.
    ''' </summary>
    Private Shared Function GetMainCostingMechanism(ByVal eContext As enumMainCostingContext, ByVal typConnection As DBStructure.clsConnectionVars) As enumInternalPricingCode
        'Needs to be overload for getting costing mechanism in context of Cheapest carriers (and later repeated share customers)
        Try
            '** Sales Order can provide the SalesOrder context to this function
            '** ClientCode is required by GetMainCostingCode(eContext, typConnection)
            Dim ClientCode As Long = GetMainCostingCode(eContext, typConnection)
            If ClientCode = 0 Then Exit Function

            Return clsPricingCode.GetPricingCodeInternalEnum(typConnection, ClientCode)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the value-added-cost mechanism requires costing; general freight, any other mechanism,
    ''' no configured code, or an exception all give False.
    ''' </summary>
    Public Shared Function DoesMainPricingRequireCosting(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean


        Try

            Select Case GetMainPricingMechanism(typConnection)
                Case enumInternalPricingCode.Transport_Main_GeneralFreight
                    Return False
                Case enumInternalPricingCode.Transport_Main_Pricing_ValueAddedCost
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' The reverse of DoesMainPricingRequireCosting for known mechanisms: only value-added cost
    ''' skips per-line calculation. Unlike the Case Else branch, an exception gives False.
    ''' </summary>
    Public Shared Function DoesMainPricingCalculateEachLine(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Try

            Select Case GetMainPricingMechanism(typConnection)
                Case enumInternalPricingCode.Transport_Main_GeneralFreight
                    Return True
                Case enumInternalPricingCode.Transport_Main_Pricing_ValueAddedCost
                    Return False
                Case Else
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Always checks the Consignment context; True only when the main consignment costing mechanism
    ''' is Transport_Contractor_CheapestOfMany.
    ''' </summary>
    Public Shared Function DoesMainCostingDisplayMutlipleCarriers(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Try
            Dim enumContractorCheapestOfMany As enumInternalPricingCode
            enumContractorCheapestOfMany = GetMainCostingMechanism(enumMainCostingContext.Consignment, typConnection)
            If enumContractorCheapestOfMany = enumInternalPricingCode.Transport_Contractor_CheapestOfMany Then

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same test as above, but for the costing code of the context the caller passes.
    ''' </summary>
    Public Shared Function DoesMainCostingDisplayMutlipleCarriers(ByVal eContext As enumMainCostingContext, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Try
            Dim enumContractorCheapestOfMany As enumInternalPricingCode
            enumContractorCheapestOfMany = GetMainCostingMechanism(eContext, typConnection)
            If enumContractorCheapestOfMany = enumInternalPricingCode.Transport_Contractor_CheapestOfMany Then
                Return True
            Else
                Return False

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
End Namespace
