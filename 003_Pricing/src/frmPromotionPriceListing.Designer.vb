Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPromotionPriceListing
    Inherits AdvancedSearch.Listing

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnBrowseCustomerGroup = New ICS_DX_Controls.ICS_DX_Button
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced
        Me.btnBrowseCustomer = New ICS_DX_Controls.ICS_DX_Button
        Me.txtCustomerGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced
        Me.lblCustomerGroup = New ICS_DX_Controls.ICS_DX_Label
        Me.lblCustomer = New ICS_DX_Controls.ICS_DX_Label
        Me.btnBrowseProductGroup = New ICS_DX_Controls.ICS_DX_Button
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button
        Me.txtProductGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced
        Me.lblProductGroup = New ICS_DX_Controls.ICS_DX_Label
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label
        Me.dtpEffectiveDate = New ICS_DX_Controls.ICS_DX_DateEdit
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label
        Me.lblCreditor = New ICS_DX_Controls.ICS_DX_Label
        Me.lblCreditorGroup = New ICS_DX_Controls.ICS_DX_Label
        Me.dtpEndDate = New ICS_DX_Controls.ICS_DX_DateEdit
        Me.lblEndDate = New ICS_DX_Controls.ICS_DX_Label
        Me.chkActive = New ICS_DX_Controls.ICS_DX_Checkbox
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.chkActive)
        Me.pnButtons.Location = New System.Drawing.Point(0, 501)
        Me.pnButtons.Size = New System.Drawing.Size(920, 40)
        Me.pnButtons.Controls.SetChildIndex(Me.btnReport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExit, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnSelect, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.chkActive, 0)
        '
        'btnReport
        '
        Me.btnReport.Location = New System.Drawing.Point(764, 8)
        '
        'btnExport
        '
        Me.btnExport.Location = New System.Drawing.Point(687, 8)
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(841, 8)
        '
        'btnSelect
        '
        Me.btnSelect.Location = New System.Drawing.Point(610, 8)
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.dtpEndDate)
        Me.GBoxSearch.Controls.Add(Me.lblEndDate)
        Me.GBoxSearch.Controls.Add(Me.dtpEffectiveDate)
        Me.GBoxSearch.Controls.Add(Me.lblEffectiveDate)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseProductGroup)
        Me.GBoxSearch.Controls.Add(Me.txtProduct)
        Me.GBoxSearch.Controls.Add(Me.txtProductGroup)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseProduct)
        Me.GBoxSearch.Controls.Add(Me.lblProduct)
        Me.GBoxSearch.Controls.Add(Me.lblCustomer)
        Me.GBoxSearch.Controls.Add(Me.lblProductGroup)
        Me.GBoxSearch.Controls.Add(Me.lblCustomerGroup)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseCustomerGroup)
        Me.GBoxSearch.Controls.Add(Me.txtCustomer)
        Me.GBoxSearch.Controls.Add(Me.txtCustomerGroup)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseCustomer)
        Me.GBoxSearch.Controls.Add(Me.lblCreditor)
        Me.GBoxSearch.Controls.Add(Me.lblCreditorGroup)
        Me.GBoxSearch.Size = New System.Drawing.Size(904, 118)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblCreditorGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblCreditor, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnClrAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lstCondition, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseCustomer, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtCustomerGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtCustomer, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseCustomerGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblCustomerGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblProductGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblCustomer, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtProductGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseProductGroup, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblEffectiveDate, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.dtpEffectiveDate, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblEndDate, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.dtpEndDate, 0)
        '
        'lstCondition
        '
        Me.lstCondition.Location = New System.Drawing.Point(669, 40)
        '
        'btnClrAdvSearch
        '
        Me.btnClrAdvSearch.Location = New System.Drawing.Point(785, 14)
        '
        'btnAdvSearch
        '
        Me.btnAdvSearch.Location = New System.Drawing.Point(669, 14)
        '
        'dgListing
        '
        Me.dgListing.Location = New System.Drawing.Point(8, 118)
        Me.dgListing.Size = New System.Drawing.Size(904, 358)
        '
        'btnBrowseCustomerGroup
        '
        Me.btnBrowseCustomerGroup.Location = New System.Drawing.Point(275, 40)
        Me.btnBrowseCustomerGroup.Name = "btnBrowseCustomerGroup"
        Me.btnBrowseCustomerGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomerGroup.TabIndex = 55
        Me.btnBrowseCustomerGroup.Text = "..."
        Me.btnBrowseCustomerGroup.UseVisualStyleBackColor = True
        '
        'txtCustomer
        '
        Me.txtCustomer.AlwaysExactMatch = False
        Me.txtCustomer.BrowseButton = Me.btnBrowseCustomer
        Me.txtCustomer.BrowseButtonExist = True
        Me.txtCustomer.Code = ""
        Me.txtCustomer.Description = ""
        Me.txtCustomer.DetailsObject = Nothing
        Me.txtCustomer.DisableMoveToNextField = False
        Me.txtCustomer.DoNotBrowseEmpty = False
        Me.txtCustomer.ID = CType(0, Long)
        Me.txtCustomer.Location = New System.Drawing.Point(112, 65)
        Me.txtCustomer.MenuName = "mnuDebtor_Listbox"
        Me.txtCustomer.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.NumericValue = CType(0, Double)
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.SearchField1Value = ""
        Me.txtCustomer.SearchField2Value = ""
        Me.txtCustomer.Size = New System.Drawing.Size(157, 20)
        Me.txtCustomer.SuppressLookup = False
        Me.txtCustomer.TabIndex = 56
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(275, 65)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomer.TabIndex = 57
        Me.btnBrowseCustomer.Text = "..."
        Me.btnBrowseCustomer.UseVisualStyleBackColor = True
        '
        'txtCustomerGroup
        '
        Me.txtCustomerGroup.AlwaysExactMatch = False
        Me.txtCustomerGroup.BrowseButton = Me.btnBrowseCustomerGroup
        Me.txtCustomerGroup.BrowseButtonExist = True
        Me.txtCustomerGroup.Code = ""
        Me.txtCustomerGroup.Description = ""
        Me.txtCustomerGroup.DetailsObject = Nothing
        Me.txtCustomerGroup.DisableMoveToNextField = False
        Me.txtCustomerGroup.DoNotBrowseEmpty = False
        Me.txtCustomerGroup.ID = CType(0, Long)
        Me.txtCustomerGroup.Location = New System.Drawing.Point(112, 40)
        Me.txtCustomerGroup.MenuName = ""
        Me.txtCustomerGroup.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtCustomerGroup.Name = "txtCustomerGroup"
        Me.txtCustomerGroup.NumericValue = CType(0, Double)
        Me.txtCustomerGroup.ParamName = "CUSTOMER_GROUP"
        Me.txtCustomerGroup.SearchField1Value = ""
        Me.txtCustomerGroup.SearchField2Value = ""
        Me.txtCustomerGroup.Size = New System.Drawing.Size(157, 20)
        Me.txtCustomerGroup.SuppressLookup = False
        Me.txtCustomerGroup.TabIndex = 54
        '
        'lblCustomerGroup
        '
        Me.lblCustomerGroup.Location = New System.Drawing.Point(6, 40)
        Me.lblCustomerGroup.Name = "lblCustomerGroup"
        Me.lblCustomerGroup.Size = New System.Drawing.Size(100, 20)
        Me.lblCustomerGroup.TabIndex = 58
        Me.lblCustomerGroup.Text = "Customer Group"
        Me.lblCustomerGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCustomer
        '
        Me.lblCustomer.Location = New System.Drawing.Point(6, 65)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(100, 20)
        Me.lblCustomer.TabIndex = 58
        Me.lblCustomer.Text = "Customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseProductGroup
        '
        Me.btnBrowseProductGroup.Location = New System.Drawing.Point(559, 40)
        Me.btnBrowseProductGroup.Name = "btnBrowseProductGroup"
        Me.btnBrowseProductGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProductGroup.TabIndex = 60
        Me.btnBrowseProductGroup.Text = "..."
        Me.btnBrowseProductGroup.UseVisualStyleBackColor = True
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = False
        Me.txtProduct.BrowseButton = Me.btnBrowseProduct
        Me.txtProduct.BrowseButtonExist = True
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = False
        Me.txtProduct.DoNotBrowseEmpty = False
        Me.txtProduct.ID = CType(0, Long)
        Me.txtProduct.Location = New System.Drawing.Point(421, 65)
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = CType(0, Double)
        Me.txtProduct.ParamName = ""
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.Size = New System.Drawing.Size(132, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 61
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(559, 65)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 62
        Me.btnBrowseProduct.Text = "..."
        Me.btnBrowseProduct.UseVisualStyleBackColor = True
        '
        'txtProductGroup
        '
        Me.txtProductGroup.AlwaysExactMatch = False
        Me.txtProductGroup.BrowseButton = Me.btnBrowseProductGroup
        Me.txtProductGroup.BrowseButtonExist = True
        Me.txtProductGroup.Code = ""
        Me.txtProductGroup.Description = ""
        Me.txtProductGroup.DetailsObject = Nothing
        Me.txtProductGroup.DisableMoveToNextField = False
        Me.txtProductGroup.DoNotBrowseEmpty = False
        Me.txtProductGroup.ID = CType(0, Long)
        Me.txtProductGroup.Location = New System.Drawing.Point(421, 40)
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = CType(0, Double)
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.Size = New System.Drawing.Size(132, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 59
        '
        'lblProductGroup
        '
        Me.lblProductGroup.Location = New System.Drawing.Point(315, 40)
        Me.lblProductGroup.Name = "lblProductGroup"
        Me.lblProductGroup.Size = New System.Drawing.Size(100, 20)
        Me.lblProductGroup.TabIndex = 58
        Me.lblProductGroup.Text = "Product Group"
        Me.lblProductGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblProduct
        '
        Me.lblProduct.Location = New System.Drawing.Point(315, 65)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(100, 20)
        Me.lblProduct.TabIndex = 58
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd dd/MM/yyyy"
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(112, 90)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.ShowCheckBox = True
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(157, 20)
        Me.dtpEffectiveDate.TabIndex = 64
        Me.dtpEffectiveDate.Tag = "DATE_Medium"
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(15, 90)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(91, 20)
        Me.lblEffectiveDate.TabIndex = 63
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblCreditor
        '
        Me.lblCreditor.Location = New System.Drawing.Point(51, 67)
        Me.lblCreditor.Name = "lblCreditor"
        Me.lblCreditor.Size = New System.Drawing.Size(100, 20)
        Me.lblCreditor.TabIndex = 66
        Me.lblCreditor.Text = "Credtior"
        Me.lblCreditor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCreditor.Visible = False
        '
        'lblCreditorGroup
        '
        Me.lblCreditorGroup.Location = New System.Drawing.Point(51, 42)
        Me.lblCreditorGroup.Name = "lblCreditorGroup"
        Me.lblCreditorGroup.Size = New System.Drawing.Size(100, 20)
        Me.lblCreditorGroup.TabIndex = 65
        Me.lblCreditorGroup.Text = "Creditor Group"
        Me.lblCreditorGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCreditorGroup.Visible = False
        '
        'dtpEndDate
        '
        Me.dtpEndDate.Checked = False
        Me.dtpEndDate.CustomFormat = "ddd dd/MM/yyyy"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(421, 90)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.ShowCheckBox = True
        Me.dtpEndDate.Size = New System.Drawing.Size(157, 20)
        Me.dtpEndDate.TabIndex = 68
        Me.dtpEndDate.Tag = "DATE_Medium"
        '
        'lblEndDate
        '
        Me.lblEndDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndDate.Location = New System.Drawing.Point(324, 90)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(91, 20)
        Me.lblEndDate.TabIndex = 67
        Me.lblEndDate.Text = "End Date"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkActive
        '
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(8, 8)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Size = New System.Drawing.Size(160, 16)
        Me.chkActive.TabIndex = 9
        Me.chkActive.Text = "Active Only"
        '
        'frmPromotionPriceListing
        '
        Me.ClientSize = New System.Drawing.Size(920, 541)
        Me.Name = "frmPromotionPriceListing"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblCustomer As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblCustomerGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseCustomerGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomer As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCustomerGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProductGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtProductGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblProductGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblCreditor As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblCreditorGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dtpEndDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEndDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkActive As ICS_DX_Controls.ICS_DX_Checkbox
End Class
End Namespace
