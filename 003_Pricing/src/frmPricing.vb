' Declares part of a pricing maintenance form built on ICS_DX_Form: its controls, the state it
' keeps for pricing headers and dates, its constructor and its disposal. The constructor stores
' the shared CommonFunctions object and builds the connection settings before InitializeComponent
' runs, so both exist before any designer setup. Dispose frees the component container and then
' hands off to the base form.
Imports ICS_Enums
Imports CommonLibrary
Imports DBStructure
Imports CentralHandlerLibrary
Imports ICS_DX_Controls
Imports ICSGrid
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraBars


Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Form

    ''' <summary>
    ''' Holds designer-created components; it stays Nothing unless something creates it, which is
    ''' why Dispose checks it first.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlExit As ICS_DX_Panel
    Friend WithEvents chkActive As ICS_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As ICS_DX_Label
    Friend WithEvents lblLastUpdated As ICS_DX_Label
    Friend WithEvents btnExit As ICS_DX_Button
    Friend WithEvents btnSave As ICS_DX_Button
    Friend WithEvents PanelMain As ICS_DX_Panel
    Friend WithEvents lblPricingCode As ICS_DX_Label
    Friend WithEvents lblEffectiveDate As ICS_DX_Label
    Friend WithEvents txtPricingCode As ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowsePricingCode As ICS_DX_Button

    Private _eMode As enumFormOpeningMode
    Private _typConnection As clsConnectionVars
    Private _typPricing As New cls_Pricing
    Private _bIsLoading As Boolean
    Private _iColQty As Integer
    Private _iColFixedValue As Integer
    Private _iColValuePerUnit As Integer
    Private _iColToQty As Integer
    Private _typPricingHeader As New cls_PricingHeader
    ''' <summary>
    ''' Unlike _typPricingHeader, this header has no New, so it is Nothing until assigned.
    ''' </summary>
    Private _typOrig_PricingHeader As cls_PricingHeader
    Private _ePricingType As enumPricingType
    Private _lPricingCodeID As Long = 0
    Private _dteOrgEffectiveDate As Date
    Private _dteOrgEndDate As Date
    Private _typDefaultValueVar As clsDefaultValueVar
    Private _lReviewDate_IntervalID As Long
    Private _iReviewDate_IntervalValue As Integer
    Private _lEndDate_IntervalID As Long
    Private _iEndDate_IntervalValue As Integer
    Private _bPricingCodeHasSubcontractorZone As Boolean = False
    Private _bPricingCodeHasProductAndUOM As Boolean = False
    Private _bPricingCodeHasTotalCubicRange As Boolean = False
    Private _bPricingCodeHasTotalItemRange As Boolean = False
    Private _iProductFieldNum As Integer = 0
    Private _iUOMFieldNum As Integer = 0
    ''' <summary>
    ''' This ToolTip is created without the components container, so the components.Dispose call
    ''' below does not reach it.
    ''' </summary>
    Private _ttpLastUpdated As New ToolTip()
    Private _bShowQtyToCol As Boolean = True

    Public Sub New(chlHandler As Handler, cmlFunction As CommonFunctions, prmParamObject As ManageParameters.clsManageParameters)
        MyBase.New()

        gcmlFunction = cmlFunction
        ' Combines the handler's database and multilingual objects with the parameter object into
        ' one connection object.
        _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParamObject)
        InitializeComponent()

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' AndAlso skips the container when disposing is False, so only the base form's cleanup
        ' runs on that path.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base form's Dispose runs whether or not the container existed.
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
