' Dialog that collects the options for printing a customer price list: a customer picked in an
' ID-lookup textbox, an effective date and whether to include commodity rates. The public
' properties read and write the controls directly, so values set before the form is shown become
' its defaults. On load the textbox is given the central handler and a debtor details object.
' Print becomes True only when Print is clicked and the customer passes validation, so after the
' form closes the flag tells a confirmed print from a cancel.
#Region " Imports "
Imports System.ComponentModel
#End Region

Namespace Pricing
Public Class frmCustomerRatePrinting

    ''' <summary>
    ''' Stays False when the form is closed with Exit or the window's close box.
    ''' </summary>
    Private _bPrint As Boolean = False
    Private _typConnection As DBStructure.clsConnectionVars

    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        MyBase.New()

        _typConnection = typConnection

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Property CustomerID() As Long
        Get
            Return txtCustomer.ID
        End Get
        Set(ByVal value As Long)
            txtCustomer.ID = value
        End Set
    End Property

    Public Property EffectiveDate() As Date
        Get
            Return dtePriceListDate.Value
        End Get
        Set(ByVal value As Date)
            dtePriceListDate.Value = value
        End Set
    End Property

    Public Property IncludesCommodityRates() As Boolean
        Get
            Return chkInclCommodityRates.Checked
        End Get
        Set(ByVal value As Boolean)
            chkInclCommodityRates.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Writable, so the flag can be reset before the same form instance is shown again.
    ''' </summary>
    Public Property Print() As Boolean
        Get
            Return _bPrint
        End Get
        Set(ByVal value As Boolean)
            _bPrint = value
        End Set
    End Property

    Private Sub btnPrint_Click(sender As System.Object, e As System.EventArgs) Handles btnPrint.Click
        Try
            ' If the customer textbox fails ID validation, the handler returns early, the form
            ' stays open and _bPrint is left unchanged.
            If DBStructure.clsCommonFunctions.ValidateAdvText(txtCustomer, lblCustomer.Text, ICS_Enums.eValAdvText.cAVT_ID, _typConnection, False) = False Then
                Exit Sub
            End If

            ' The flag is set before Close, so it is already True when the form has closed.
            _bPrint = True
            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnCustomer_Click(sender As System.Object, e As System.EventArgs) Handles btnCustomer.Click
        Try
            Call txtCustomer.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.EventArgs) Handles btnExit.Click
        Try
            ' Cancel setting of form
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmCustomerRatePrinting_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Try
            ' The test rate card button is visible only when the security object reports a super
            ' user.
            btnTestRateCard.Visible = _typConnection.chlHandler.SecurityObject.IsSuperUser

            ' Must run before any lookup or validation, because txtCustomer needs its handler and
            ' details object first.
            Call InitialiseTextbox()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gives txtCustomer the connection's central handler and a new debtor object, which the lookup
    ''' and ID validation use.
    ''' </summary>
    Private Sub InitialiseTextbox()
        Try
            txtCustomer.CentralHandler = _typConnection.chlHandler
            txtCustomer.DetailsObject = New DBStructure.clsDebtor()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
End Namespace
