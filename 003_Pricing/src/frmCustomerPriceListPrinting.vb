Namespace Pricing
''' <summary>
''' Asks for the options of a customer price list (customer, price date, the period shown on the
''' report, optional columns and product report group) for CustomerPricingPrinting.PrintPriceList().
''' </summary>
Public Class frmCustomerPriceListPrinting

    ''' <summary>
    ''' Stays False unless Print passes validation, so the caller can tell a print request from Exit
    ''' or the close box.
    ''' </summary>
    Private _bPrint As Boolean = False
    ''' <summary>
    ''' Shared by every handler here: its chlHandler reports messages and errors, and the customer
    ''' validation reads through it.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars

    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        MyBase.New()
        ' Assigned before InitializeComponent, so the connection is in place before any designer
        ' setup runs and before Load wires it into the look-ups.
        _typConnection = typConnection
        InitializeComponent()
        ' All three dates start at today, so the From/To check passes on an untouched form.
        dtePriceListDate.Value = Today
        dteFromDate.Value = Today
        dteToDate.Value = Today
    End Sub

    ''' <summary>
    ''' Passes straight through to the customer look-up box, so a value set before showing appears
    ''' as the chosen customer.
    ''' </summary>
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

    Public Property FromDate() As Date
        Get
            Return dteFromDate.Value
        End Get
        Set(ByVal value As Date)
            dteFromDate.Value = value
        End Set
    End Property

    Public Property ToDate() As Date
        Get
            Return dteToDate.Value
        End Get
        Set(ByVal value As Date)
            dteToDate.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Read by the caller after the form closes; only a Print click that passes both checks sets it
    ''' True.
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
            ' The customer must be filled in; otherwise the form stays open.
            If DBStructure.clsCommonFunctions.ValidateAdvText(txtCustomer, lblCustomer.Text, ICS_Enums.eValAdvText.cAVT_ID, _typConnection, False) = False Then
                Exit Sub
            End If
            ' Equal dates pass; only a To date strictly earlier than From is refused. For example,
            ' From the 10th and To the 9th shows the message and keeps the form open.
            If dteToDate.Value < dteFromDate.Value Then
                _typConnection.chlHandler.Msg_Handler(lblToDate.Text & " is before " & lblFromDate.Text & ".", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' The flag is raised before Close, so it is already True when control returns to the
            ' caller.
            _bPrint = True
            Me.Close()
        Catch ex As Exception
            ' Errors are reported through the connection's handler instead of reaching the caller.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnCustomer_Click(sender As System.Object, e As System.EventArgs) Handles btnCustomer.Click
        Try
            ' Opens the customer browse, which depends on the handler and details object set in
            ' Load.
            Call txtCustomer.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnReportGroup_Click(sender As System.Object, e As System.EventArgs) Handles btnReportGroup.Click
        Try
            ' Same browse for the report group, which in Load gets only the handler.
            Call txtReportGroup.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.EventArgs) Handles btnExit.Click
        Try
            ' Closes without touching _bPrint, so Exit reads as no print, the same as the close
            ' box.
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmCustomerPriceListPrinting_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Try
            ' The look-ups need the handler (and the customer one a details object) before they browse.
            txtCustomer.CentralHandler = _typConnection.chlHandler
            txtCustomer.DetailsObject = New DBStructure.clsDebtor()
            ' No details object is set for the report group look-up, only the handler.
            txtReportGroup.CentralHandler = _typConnection.chlHandler
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
End Namespace
