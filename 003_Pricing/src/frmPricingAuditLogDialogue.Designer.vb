Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPricingAuditLogDialogue
    Inherits ICS_DX_Controls.ICS_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtAuditDesc = New ICS_DX_Controls.ICS_DX_Memobox()
        Me.Label1 = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtIPAddress = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.lblIPAddress = New ICS_DX_Controls.ICS_DX_Label()
        Me.deEffectiveDate = New DevExpress.XtraEditors.DateEdit()
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.pnlExit.SuspendLayout()
        CType(Me.deEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.deEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 275)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(677, 40)
        Me.pnlExit.TabIndex = 3
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(597, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 6
        Me.btnExit.Text = "E&xit"
        '
        'txtAuditDesc
        '
        Me.txtAuditDesc.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAuditDesc.Location = New System.Drawing.Point(178, 36)
        Me.txtAuditDesc.Multiline = True
        Me.txtAuditDesc.Name = "txtAuditDesc"
        Me.txtAuditDesc.Size = New System.Drawing.Size(494, 234)
        Me.txtAuditDesc.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 36)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(160, 20)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Pricing change description"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtIPAddress
        '
        Me.txtIPAddress.Location = New System.Drawing.Point(178, 12)
        Me.txtIPAddress.Name = "txtIPAddress"
        Me.txtIPAddress.Size = New System.Drawing.Size(243, 20)
        Me.txtIPAddress.TabIndex = 6
        '
        'lblIPAddress
        '
        Me.lblIPAddress.Location = New System.Drawing.Point(102, 10)
        Me.lblIPAddress.Name = "lblIPAddress"
        Me.lblIPAddress.Size = New System.Drawing.Size(70, 23)
        Me.lblIPAddress.TabIndex = 7
        Me.lblIPAddress.Text = "IP address"
        Me.lblIPAddress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'deEffectiveDate
        '
        Me.deEffectiveDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.deEffectiveDate.EditValue = New Date(2015, 9, 15, 0, 0, 0, 0)
        Me.deEffectiveDate.Location = New System.Drawing.Point(564, 12)
        Me.deEffectiveDate.Name = "deEffectiveDate"
        Me.deEffectiveDate.Properties.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.deEffectiveDate.Properties.Appearance.Options.UseFont = True
        Me.deEffectiveDate.Properties.CalendarTimeProperties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.deEffectiveDate.Properties.LookAndFeel.UseDefaultLookAndFeel = True
        Me.deEffectiveDate.Properties.LookAndFeel.UseWindowsXPTheme = True
        Me.deEffectiveDate.Size = New System.Drawing.Size(105, 20)
        Me.deEffectiveDate.TabIndex = 43
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEffectiveDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(446, 9)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(112, 24)
        Me.lblEffectiveDate.TabIndex = 42
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmPricingAuditLogDialogue
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(677, 315)
        Me.Controls.Add(Me.deEffectiveDate)
        Me.Controls.Add(Me.lblEffectiveDate)
        Me.Controls.Add(Me.lblIPAddress)
        Me.Controls.Add(Me.txtIPAddress)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtAuditDesc)
        Me.Controls.Add(Me.pnlExit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPricingAuditLogDialogue"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Pricing Audit Log Detail"
        Me.pnlExit.ResumeLayout(False)
        CType(Me.deEffectiveDate.Properties.CalendarTimeProperties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.deEffectiveDate.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtAuditDesc As ICS_DX_Controls.ICS_DX_Memobox
    Friend WithEvents Label1 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtIPAddress As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents lblIPAddress As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents deEffectiveDate As DevExpress.XtraEditors.DateEdit
    Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
End Class
End Namespace
