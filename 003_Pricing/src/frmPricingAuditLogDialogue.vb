' A read-only dialogue that shows a single pricing audit log entry. The caller builds it with
' connection settings, sets PricingAuditLog and then shows it. On load, the text and date fields
' are made read-only and filled from that object. Each handler reports errors through the
' connection's error handler instead of throwing them.
Namespace Pricing
Public Class frmPricingAuditLogDialogue


    Private Sub btnExit_Click(sender As Object, e As System.EventArgs) Handles btnExit.Click
        Try

            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Given by the constructor, and used both for the read-only styling and for reporting errors.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars

    Public Sub New(typConnection As DBStructure.clsConnectionVars)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _typConnection = typConnection
    End Sub

    Private _typPricingAuditLog As cls_PricingAuditLog
    ''' <summary>
    ''' This must be set before the form loads. If it is Nothing, LoadClassToForm fails and reports
    ''' the error.
    ''' </summary>
    Public Property PricingAuditLog() As cls_PricingAuditLog
        Get
            Return _typPricingAuditLog
        End Get
        Set(ByVal value As cls_PricingAuditLog)
            _typPricingAuditLog = value

        End Set
    End Property


    Private Sub frmPricingAuditLogDialogue_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtAuditDesc, True, _typConnection)
            DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtIPAddress, True, _typConnection)
            DBStructure.clsCommonFunctions.ChangeReadonlyDateEdit(deEffectiveDate, True, _typConnection)
            LoadClassToForm()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadClassToForm()
        Try
            With _typPricingAuditLog
                txtAuditDesc.Text = .Description
                txtIPAddress.Text = .SourceIPAddress

                ' Any year up to 1900 hides the date and its label. For example, an unset Date of
                ' year 1 is hidden, but it is still assigned on the next line.
                deEffectiveDate.Visible = (.EffectiveDate.Year > 1900)
                lblEffectiveDate.Visible = (.EffectiveDate.Year > 1900)
                deEffectiveDate.DateTime = .EffectiveDate
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


End Class
End Namespace
