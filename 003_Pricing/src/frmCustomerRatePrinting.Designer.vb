Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCustomerRatePrinting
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.dtePriceListDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.chkInclCommodityRates = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.lblCustomer = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnCustomer = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblPriceListDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnPrint = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnTestRateCard = New ICS_DX_Controls.ICS_DX_Button()
        Me.SuspendLayout()
        '
        'txtCustomer
        '
        Me.txtCustomer.AlwaysExactMatch = False
        Me.txtCustomer.BrowseButton = Nothing
        Me.txtCustomer.BrowseButtonExist = True
        Me.txtCustomer.Code = ""
        Me.txtCustomer.Description = ""
        Me.txtCustomer.DetailsObject = Nothing
        Me.txtCustomer.DisableMoveToNextField = False
        Me.txtCustomer.DoNotBrowseEmpty = False
        Me.txtCustomer.ID = CType(0, Long)
        Me.txtCustomer.Location = New System.Drawing.Point(117, 20)
        Me.txtCustomer.MaxLength = 20
        Me.txtCustomer.MenuName = "mnudebtor_listbox"
        Me.txtCustomer.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.NumericValue = 0.0R
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.SearchField1Value = ""
        Me.txtCustomer.SearchField2Value = ""
        Me.txtCustomer.Size = New System.Drawing.Size(143, 20)
        Me.txtCustomer.SuppressLookup = False
        Me.txtCustomer.TabIndex = 1
        '
        'dtePriceListDate
        '
        Me.dtePriceListDate.Checked = False
        Me.dtePriceListDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtePriceListDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtePriceListDate.Location = New System.Drawing.Point(117, 44)
        Me.dtePriceListDate.Name = "dtePriceListDate"
        Me.dtePriceListDate.Size = New System.Drawing.Size(143, 20)
        Me.dtePriceListDate.TabIndex = 4
        '
        'chkInclCommodityRates
        '
        Me.chkInclCommodityRates.Checked = True
        Me.chkInclCommodityRates.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkInclCommodityRates.Location = New System.Drawing.Point(117, 68)
        Me.chkInclCommodityRates.Name = "chkInclCommodityRates"
        Me.chkInclCommodityRates.Size = New System.Drawing.Size(233, 20)
        Me.chkInclCommodityRates.TabIndex = 5
        Me.chkInclCommodityRates.Text = "Includes Commodity Rates (If any)."
        '
        'lblCustomer
        '
        Me.lblCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomer.Location = New System.Drawing.Point(17, 18)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(92, 24)
        Me.lblCustomer.TabIndex = 0
        Me.lblCustomer.Text = "Customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnCustomer
        '
        Me.btnCustomer.Location = New System.Drawing.Point(265, 20)
        Me.btnCustomer.Name = "btnCustomer"
        Me.btnCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnCustomer.TabIndex = 2
        Me.btnCustomer.Text = "..."
        '
        'lblPriceListDate
        '
        Me.lblPriceListDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPriceListDate.Location = New System.Drawing.Point(24, 45)
        Me.lblPriceListDate.Name = "lblPriceListDate"
        Me.lblPriceListDate.Size = New System.Drawing.Size(85, 24)
        Me.lblPriceListDate.TabIndex = 3
        Me.lblPriceListDate.Text = "Price List Date"
        Me.lblPriceListDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrint.Location = New System.Drawing.Point(219, 127)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 24)
        Me.btnPrint.TabIndex = 6
        Me.btnPrint.Text = "&Print"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(301, 127)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 7
        Me.btnExit.Text = "E&xit"
        '
        'btnTestRateCard
        '
        Me.btnTestRateCard.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnTestRateCard.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTestRateCard.ForeColor = System.Drawing.Color.Red
        Me.btnTestRateCard.Location = New System.Drawing.Point(12, 127)
        Me.btnTestRateCard.Name = "btnTestRateCard"
        Me.btnTestRateCard.Size = New System.Drawing.Size(76, 24)
        Me.btnTestRateCard.TabIndex = 8
        Me.btnTestRateCard.Text = "&Test"
        '
        'frmCustomerRatePrinting
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(380, 159)
        Me.Controls.Add(Me.btnTestRateCard)
        Me.Controls.Add(Me.btnPrint)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.dtePriceListDate)
        Me.Controls.Add(Me.chkInclCommodityRates)
        Me.Controls.Add(Me.lblCustomer)
        Me.Controls.Add(Me.btnCustomer)
        Me.Controls.Add(Me.lblPriceListDate)
        Me.MinimumSize = New System.Drawing.Size(388, 193)
        Me.Name = "frmCustomerRatePrinting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Customer Rate Printing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents dtePriceListDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents chkInclCommodityRates As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents lblCustomer As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblPriceListDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnPrint As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnTestRateCard As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnCustomer As ICS_DX_Controls.ICS_DX_Button

End Class
End Namespace
