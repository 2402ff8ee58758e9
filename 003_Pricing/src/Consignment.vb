' Prices consignments and sales orders by passing them to a new main pricing object, and converts
' cubic quantities with a rate from debtor pricing. The constructor and the centralHandler setter
' both build the connection set from the handler. Only the constructor loads the pricing code
' variables that GetCubicConversion reads. Every method reports exceptions through the handler's
' Err_Handler and then returns False or zero.
Imports DBConnector
Imports DBStructure
Imports CentralHandlerLibrary
Imports ManageParameters

Namespace Pricing
Public Class Consignment
    Implements IConsignmentPricingInterface


#Region " Private Variables "
    ''' <summary>
    ''' Loaded once in the constructor. The cubic allowance flags on it decide whether
    ''' GetCubicConversion searches as a quantity break.
    ''' </summary>
    Private _typPrcCodeVar As clsPricingCodeVariables
    Private _typConnection As clsConnectionVars


    ''' <summary>
    ''' Setting this replaces the connection set with one built from the new handler. The pricing
    ''' code variables keep what they loaded through the earlier connection.
    ''' </summary>
    Public Property centralHandler As Handler
        Get
            Return _typConnection.chlHandler
        End Get

        Set(chlHandler As Handler)
            Dim typManageParameter As New clsManageParameters
            typManageParameter.CentralHandler = chlHandler
            _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typManageParameter)
        End Set
    End Property

#End Region


#Region " Constructor "
    Public Sub New(chlHandler As Handler)
        Dim typManageParameter As New clsManageParameters
        typManageParameter.CentralHandler = chlHandler
        _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typManageParameter)

        ' Replaces the module-wide gcmlFunction instance, which RoundExtraCharges uses for
        ' rounding.
        gcmlFunction = New CommonLibrary.CommonFunctions

        _typPrcCodeVar = New clsPricingCodeVariables
        ' Must run after _typConnection is built, because Initialise reads from that connection
        ' set.
        _typPrcCodeVar.Initialise(_typConnection)
    End Sub
#End Region

    ''' <summary>
    ''' Each call builds a new main pricing object, which reloads the main pricing code and its
    ''' pricing defaults.
    ''' </summary>
    Public Overridable Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate
        Dim bReturn As Boolean = False
        Try
            bReturn = New clsTransportMainPricing(_typConnection).Calculate(typConsignment)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Loads a consignment by ID and prices it. The priced object stays local, so the caller gets
    ''' only the success flag. A failed load ends in the Catch block and returns False.
    ''' </summary>
    Public Overridable Function CalculateID(lConsignmentID As Long) As Boolean

        Dim bReturn As Boolean = False
        Try
            Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(lConsignmentID, _typConnection, False)

            ' The lines are read from the TMS_ConsignmentLine table and attached before pricing,
            ' because main pricing totals weight and items over ConsignmentLines.
            typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lConsignmentID, _typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)
            bReturn = New clsTransportMainPricing(_typConnection).Calculate(typConsignment)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Public Overridable Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate
        Dim bReturn As Boolean = False
        Try
            bReturn = New clsTransportMainPricing(_typConnection).Calculate(typSalesOrder)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Returns dCubic times the FixedValue found for the cubic pricing code. For example, a dCubic
    ''' of 2 with a FixedValue of 150 gives 300. A zero cubic returns 0 without a lookup, and an
    ''' exception also leaves the result at 0.
    ''' </summary>
    Public Overridable Function GetCubicConversion(lDebtorID As Long, dteSearchDate As Date, dCubic As Double _
                                                   , lPricingTableID_2 As Long, bOnForwardPreForward As Boolean) As Decimal

        Dim decCubicConversion As Decimal

        Try
            Dim typCubicSearch As New cls_PricingSearch

            If dCubic = 0 Then
                Return 0
            End If

            With typCubicSearch

                ' The on-forwarding flag selects the on-forwarding cubic code and its allowance
                ' flag. Otherwise the standard cubic code and flag are used.
                If bOnForwardPreForward Then
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
                    .IsQuantityBreak = _typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
                Else
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
                    .IsQuantityBreak = _typPrcCodeVar.prmCubic.FlagField1
                End If
                .PricingTableID_1 = lDebtorID
                .PricingTableID_2 = lPricingTableID_2
                ' Only the date part is searched, so a time of day on the input does not change
                ' which pricing row matches.
                .SearchDate = dteSearchDate.Date
                .SearchQuantity = dCubic
            End With

            ' Fills FixedValue on the search object in place. The next line reads it from there.
            clsPricing.GetDebtorPricingValues(typCubicSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            decCubicConversion = dCubic * typCubicSearch.FixedValue

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decCubicConversion

    End Function

    ''' <summary>
    ''' Prices through a second Consignment built on the same handler, so the calculation runs on a
    ''' freshly initialised connection set.
    ''' </summary>
    Public Function ConsignmentPricing(ByRef typConsignment As cls_TMS_Consignment) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim clsConsignmentPricing As New Consignment(_typConnection.chlHandler)

            If Not IsNothing(clsConsignmentPricing) Then
                bReturn = clsConsignmentPricing.Calculate(typConsignment)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

End Class
End Namespace
