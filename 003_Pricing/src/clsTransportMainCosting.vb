' Holds the costing settings and inputs for one transport pricing run. Each constructor stores the
' connection, settles the main pricing code ID and its internal enum, and zeroes the carrier and
' onforwarding totals. Callers then set the manifest, consignment or sales order and the save flag
' through the interface properties. The two cost totals can only be changed from inside this
' class. ReturnObject exposes the carrier match list only when the main costing code is
' cheapest-of-many.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Imports DBStructure
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Data.SqlClient

Namespace Pricing
''' <summary>
''' Coordinator class for all pricing requests, passes requests onto the correct pricing class
''' </summary>
Partial Public Class clsTransportMainCosting
    Implements clsTransportCostingPublicInterface
    ''' <summary>
    ''' The manifest, consignment and sales order stay Nothing until a caller assigns them through
    ''' the matching properties.
    ''' </summary>
    Private _typManifest As DBStructure.cls_TMS_Manifest = Nothing
    Private _typConsignment As DBStructure.cls_TMS_Consignment = Nothing
    Private _typSalesOrder As DBStructure.cls_SalesOrder = Nothing
    ''' <summary>
    ''' Resolved from the main pricing code ID during construction; ReturnObject decides what to
    ''' return from this value.
    ''' </summary>
    Private _eMasterCostingInUse As Pricing.enumInternalPricingCode
    ''' <summary>
    ''' Zero means no main code was found. The connection-only and context constructors then replace
    ''' it with the ID of the internal contractor main costing code.
    ''' </summary>
    Private _lMainPricingCodeID As Long = 0
    ''' <summary>
    ''' Only the context constructor sets this, and only when a main code was found; otherwise it
    ''' stays 0.
    ''' </summary>
    Private _lCheapestOfManyPricingCodeID As Long = 0
    Private _bSaveCosts As Boolean = True
    Private _typConnection As clsConnectionVars
    'Uses a common interface, implement here... 
    Private _decCarrierCost As Decimal
    Private _decOnforwardingCost As Decimal

    ''' <summary>
    ''' ReturnObject hands this list out only while the master costing is cheapest-of-many.
    ''' </summary>
    Private _lstCarrierMatches As List(Of clsTransportCostingCommon.clsContractorCostDetail)

    ''' <summary>
    ''' Takes the main costing code from the connection's settings. If no code is found, it falls
    ''' back to the internal contractor main costing code; otherwise the internal enum comes from
    ''' the code ID.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _lMainPricingCodeID = clsTransportPricingInfo.GetMainCostingCode(typConnection)
            'For small or old hosted clients with no pricing codes in the clsProductArea of main costing, default to internal code
            If _lMainPricingCodeID = 0 Then
                Me._eMasterCostingInUse = pricing.enumInternalPricingCode.Transport_Contractor_Main_Costing
                _lMainPricingCodeID = clsPricingCode.GetPricingCodeID(_eMasterCostingInUse, _typConnection)
            Else
                Me._eMasterCostingInUse = clsPricingCode.GetPricingCodeInternalEnum(typConnection, _lMainPricingCodeID)
            End If

            'Costing vars
            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0
        Catch ex As Exception
            ' The error is passed to the connection's handler and the object is still created, so
            ' fields set before the failure keep their values and later ones keep their defaults.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Uses the given pricing code as it is, with no fallback when it is 0.
    ''' </summary>
    Public Sub New(ByVal lPricingCode As Long, ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _lMainPricingCodeID = lPricingCode
            Me._eMasterCostingInUse = clsPricingCode.GetPricingCodeInternalEnum(typConnection, _lMainPricingCodeID)

            'Costing vars
            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Looks up the main code for the given context, with the same zero fallback as the
    ''' connection-only constructor.
    ''' </summary>
    Public Sub New(ByVal eContext As clsTransportPricingInfo.enumMainCostingContext, ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            _lMainPricingCodeID = clsTransportPricingInfo.GetMainCostingCode(eContext, _typConnection)
            'For small or old hosted clients with no pricing codes in the clsProductArea of main costing, default to internal code
            If _lMainPricingCodeID = 0 Then
                _eMasterCostingInUse = pricing.enumInternalPricingCode.Transport_Contractor_Main_Costing
                _lMainPricingCodeID = clsPricingCode.GetPricingCodeID(_eMasterCostingInUse, _typConnection)
            Else
                'See if we need to produce just the cheapest match, not the total of all matching costing options
                Me._lCheapestOfManyPricingCodeID = clsTransportPricingInfo.GetMainCostingCode(clsTransportPricingInfo.GetCheapestOfManyMatchingContext(eContext, _typConnection), _typConnection)
                Me._eMasterCostingInUse = clsPricingCode.GetPricingCodeInternalEnum(typConnection, _lMainPricingCodeID)
            End If

            'Costing vars
            Me._decCarrierCost = 0
            Me._decOnforwardingCost = 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Public Property SaveCostsPerConsignment() As Boolean Implements clsTransportCostingPublicInterface.SaveCostsPerConsignment
        Get
            Return Me._bSaveCosts
        End Get
        Set(ByVal value As Boolean)
            Me._bSaveCosts = value
        End Set
    End Property
    Public Property Manifest() As cls_TMS_Manifest Implements clsTransportCostingPublicInterface.Manifest
        Get
            Return Me._typManifest
        End Get
        Set(ByVal value As cls_TMS_Manifest)
            Me._typManifest = value
        End Set
    End Property
    Public Property Consignment() As cls_TMS_Consignment Implements clsTransportCostingPublicInterface.Consignment
        Get
            Return Me._typConsignment
        End Get
        Set(ByVal value As cls_TMS_Consignment)
            Me._typConsignment = value
        End Set
    End Property
    Public Property SalesOrder() As cls_SalesOrder Implements clsTransportCostingPublicInterface.SalesOrder
        Get
            Return Me._typSalesOrder
        End Get
        Set(ByVal value As DBStructure.cls_SalesOrder)
            Me._typSalesOrder = value
        End Set
    End Property


    ''' <summary>
    ''' The private setter means only code in this class can change the carrier total, which starts
    ''' at 0.
    ''' </summary>
    Public Property CarrierCost() As Decimal
        Get
            Return Me._decCarrierCost
        End Get
        Private Set(ByVal value As Decimal)
            Me._decCarrierCost = value
        End Set
    End Property
    Public Property OnforwardingCost() As Decimal
        Get
            Return Me._decOnforwardingCost
        End Get
        Private Set(ByVal value As Decimal)
            Me._decOnforwardingCost = value
        End Set
    End Property

    ''' <summary>
    ''' With a master code of Transport_Contractor_CheapestOfMany, this returns the match list,
    ''' which is Nothing if it was never filled. Any other master code returns Nothing.
    ''' </summary>
    Public ReadOnly Property ReturnObject() As Object Implements clsTransportCostingPublicInterface.ReturnObject
        Get
            Select Case _eMasterCostingInUse
                Case enumInternalPricingCode.Transport_Contractor_CheapestOfMany
                    Return Me._lstCarrierMatches
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

End Class
End Namespace
