Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomerPriceListPrinting
    Inherits ICS_DX_Controls.ICS_DX_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblCustomer = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnCustomer = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblPriceListDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.dtePriceListDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblFromDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.dteFromDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblToDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.dteToDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblReportGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtReportGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnReportGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.chkInclProductCodeColumn = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkInclUOMColumn = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkInclPriceColumn = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.btnPrint = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.SuspendLayout()
        '
        'lblCustomer
        '
        Me.lblCustomer.Text = "Customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCustomer.Location = New System.Drawing.Point(12, 20)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(100, 20)
        Me.lblCustomer.TabIndex = 0
        '
        'txtCustomer
        '
        Me.txtCustomer.BrowseButtonExist = True
        Me.txtCustomer.MaxLength = 20
        Me.txtCustomer.MenuName = "mnudebtor_listbox"
        Me.txtCustomer.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtCustomer.Location = New System.Drawing.Point(117, 20)
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.Size = New System.Drawing.Size(143, 20)
        Me.txtCustomer.TabIndex = 1
        '
        'btnCustomer
        '
        Me.btnCustomer.Text = "..."
        Me.btnCustomer.Location = New System.Drawing.Point(265, 20)
        Me.btnCustomer.Name = "btnCustomer"
        Me.btnCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnCustomer.TabIndex = 2
        '
        'lblPriceListDate
        '
        Me.lblPriceListDate.Text = "Price List Date"
        Me.lblPriceListDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPriceListDate.Location = New System.Drawing.Point(12, 44)
        Me.lblPriceListDate.Name = "lblPriceListDate"
        Me.lblPriceListDate.Size = New System.Drawing.Size(100, 20)
        Me.lblPriceListDate.TabIndex = 3
        '
        'dtePriceListDate
        '
        Me.dtePriceListDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtePriceListDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtePriceListDate.Location = New System.Drawing.Point(117, 44)
        Me.dtePriceListDate.Name = "dtePriceListDate"
        Me.dtePriceListDate.Size = New System.Drawing.Size(143, 20)
        Me.dtePriceListDate.TabIndex = 4
        '
        'lblFromDate
        '
        Me.lblFromDate.Text = "From Date"
        Me.lblFromDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFromDate.Location = New System.Drawing.Point(12, 68)
        Me.lblFromDate.Name = "lblFromDate"
        Me.lblFromDate.Size = New System.Drawing.Size(100, 20)
        Me.lblFromDate.TabIndex = 5
        '
        'dteFromDate
        '
        Me.dteFromDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dteFromDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dteFromDate.Location = New System.Drawing.Point(117, 68)
        Me.dteFromDate.Name = "dteFromDate"
        Me.dteFromDate.Size = New System.Drawing.Size(143, 20)
        Me.dteFromDate.TabIndex = 6
        '
        'lblToDate
        '
        Me.lblToDate.Text = "To Date"
        Me.lblToDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblToDate.Location = New System.Drawing.Point(12, 92)
        Me.lblToDate.Name = "lblToDate"
        Me.lblToDate.Size = New System.Drawing.Size(100, 20)
        Me.lblToDate.TabIndex = 7
        '
        'dteToDate
        '
        Me.dteToDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dteToDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dteToDate.Location = New System.Drawing.Point(117, 92)
        Me.dteToDate.Name = "dteToDate"
        Me.dteToDate.Size = New System.Drawing.Size(143, 20)
        Me.dteToDate.TabIndex = 8
        '
        'lblReportGroup
        '
        Me.lblReportGroup.Text = "Report Group"
        Me.lblReportGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblReportGroup.Location = New System.Drawing.Point(12, 116)
        Me.lblReportGroup.Name = "lblReportGroup"
        Me.lblReportGroup.Size = New System.Drawing.Size(100, 20)
        Me.lblReportGroup.TabIndex = 9
        '
        'txtReportGroup
        '
        Me.txtReportGroup.BrowseButtonExist = True
        Me.txtReportGroup.MaxLength = 20
        Me.txtReportGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtReportGroup.ParamName = "PRODUCT_REPORTING_GROUP"
        Me.txtReportGroup.Location = New System.Drawing.Point(117, 116)
        Me.txtReportGroup.Name = "txtReportGroup"
        Me.txtReportGroup.Size = New System.Drawing.Size(143, 20)
        Me.txtReportGroup.TabIndex = 10
        '
        'btnReportGroup
        '
        Me.btnReportGroup.Text = "..."
        Me.btnReportGroup.Location = New System.Drawing.Point(265, 116)
        Me.btnReportGroup.Name = "btnReportGroup"
        Me.btnReportGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnReportGroup.TabIndex = 11
        '
        'chkInclProductCodeColumn
        '
        Me.chkInclProductCodeColumn.Checked = True
        Me.chkInclProductCodeColumn.Text = "Include Product Code column"
        Me.chkInclProductCodeColumn.Location = New System.Drawing.Point(117, 140)
        Me.chkInclProductCodeColumn.Name = "chkInclProductCodeColumn"
        Me.chkInclProductCodeColumn.Size = New System.Drawing.Size(233, 20)
        Me.chkInclProductCodeColumn.TabIndex = 12
        '
        'chkInclUOMColumn
        '
        Me.chkInclUOMColumn.Checked = True
        Me.chkInclUOMColumn.Text = "Include UOM column"
        Me.chkInclUOMColumn.Location = New System.Drawing.Point(117, 162)
        Me.chkInclUOMColumn.Name = "chkInclUOMColumn"
        Me.chkInclUOMColumn.Size = New System.Drawing.Size(233, 20)
        Me.chkInclUOMColumn.TabIndex = 13
        '
        'chkInclPriceColumn
        '
        Me.chkInclPriceColumn.Checked = True
        Me.chkInclPriceColumn.Text = "Include Price column"
        Me.chkInclPriceColumn.Location = New System.Drawing.Point(117, 184)
        Me.chkInclPriceColumn.Name = "chkInclPriceColumn"
        Me.chkInclPriceColumn.Size = New System.Drawing.Size(233, 20)
        Me.chkInclPriceColumn.TabIndex = 14
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Text = "&Print"
        Me.btnPrint.Location = New System.Drawing.Point(219, 216)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 24)
        Me.btnPrint.TabIndex = 15
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Text = "E&xit"
        Me.btnExit.Location = New System.Drawing.Point(301, 216)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 16
        '
        'frmCustomerPriceListPrinting
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(380, 248)
        Me.Controls.Add(Me.lblCustomer)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.btnCustomer)
        Me.Controls.Add(Me.lblPriceListDate)
        Me.Controls.Add(Me.dtePriceListDate)
        Me.Controls.Add(Me.lblFromDate)
        Me.Controls.Add(Me.dteFromDate)
        Me.Controls.Add(Me.lblToDate)
        Me.Controls.Add(Me.dteToDate)
        Me.Controls.Add(Me.lblReportGroup)
        Me.Controls.Add(Me.txtReportGroup)
        Me.Controls.Add(Me.btnReportGroup)
        Me.Controls.Add(Me.chkInclProductCodeColumn)
        Me.Controls.Add(Me.chkInclUOMColumn)
        Me.Controls.Add(Me.chkInclPriceColumn)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.btnExit)
        Me.Name = "frmCustomerPriceListPrinting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Customer Price List Printing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblCustomer As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnCustomer As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPriceListDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dtePriceListDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblFromDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dteFromDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblToDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dteToDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblReportGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtReportGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnReportGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents chkInclProductCodeColumn As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkInclUOMColumn As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkInclPriceColumn As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents btnPrint As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button

End Class
End Namespace
