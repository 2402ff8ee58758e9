Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSpecialPrice
    Inherits ICS_DX_Controls.ICS_DX_Form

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
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtPrice = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblPrice = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseCustomer = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblCustomer = New ICS_DX_Controls.ICS_DX_Label()
        Me.Panel1 = New ICS_DX_Controls.ICS_DX_Panel()
        Me.chkActive = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.lblLastUpdatedDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblLastUpdated = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnClear = New ICS_DX_Controls.ICS_DX_Button()
        Me.dtpStartDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblStartDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.dtpEndDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblEndDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnSearch = New ICS_DX_Controls.ICS_DX_Button()
        Me.chkRetain_Customer = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkRetain_Product = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkRetain_UOM = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkRetain_StartDate = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkRetain_EndDate = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.txtSpecialPrice = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseProduct.Location = New System.Drawing.Point(332, 40)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 5
        Me.btnBrowseProduct.Text = "..."
        '
        'txtPrice
        '
        Me.txtPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtPrice.Location = New System.Drawing.Point(152, 138)
        Me.txtPrice.MaxLength = 250
        Me.txtPrice.Name = "txtPrice"
        Me.txtPrice.Size = New System.Drawing.Size(134, 20)
        Me.txtPrice.TabIndex = 15
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = False
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = False
        Me.txtProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtProduct.ID = 0L
        Me.txtProduct.Location = New System.Drawing.Point(152, 40)
        Me.txtProduct.MaxLength = 250
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0R
        Me.txtProduct.ParamName = ""
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.Size = New System.Drawing.Size(173, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 4
        '
        'lblPrice
        '
        Me.lblPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblPrice.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblPrice.Location = New System.Drawing.Point(31, 138)
        Me.lblPrice.Name = "lblPrice"
        Me.lblPrice.Size = New System.Drawing.Size(110, 20)
        Me.lblPrice.TabIndex = 14
        Me.lblPrice.Text = "Price"
        Me.lblPrice.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblProduct
        '
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblProduct.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblProduct.Location = New System.Drawing.Point(31, 40)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(110, 20)
        Me.lblProduct.TabIndex = 3
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseUOM.Location = New System.Drawing.Point(332, 65)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUOM.TabIndex = 8
        Me.btnBrowseUOM.Text = "..."
        '
        'txtUOM
        '
        Me.txtUOM.AlwaysExactMatch = False
        Me.txtUOM.Code = ""
        Me.txtUOM.Description = ""
        Me.txtUOM.DetailsObject = Nothing
        Me.txtUOM.DisableMoveToNextField = False
        Me.txtUOM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtUOM.ID = 0L
        Me.txtUOM.Location = New System.Drawing.Point(152, 65)
        Me.txtUOM.MaxLength = 250
        Me.txtUOM.MenuName = ""
        Me.txtUOM.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtUOM.Name = "txtUOM"
        Me.txtUOM.NumericValue = 0R
        Me.txtUOM.ParamName = "UNIT_OF_MEASURE"
        Me.txtUOM.SearchField1Value = ""
        Me.txtUOM.SearchField2Value = ""
        Me.txtUOM.Size = New System.Drawing.Size(173, 20)
        Me.txtUOM.SuppressLookup = False
        Me.txtUOM.TabIndex = 7
        '
        'lblUOM
        '
        Me.lblUOM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblUOM.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblUOM.Location = New System.Drawing.Point(31, 65)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(110, 20)
        Me.lblUOM.TabIndex = 6
        Me.lblUOM.Text = "Unit of Measure"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(332, 16)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomer.TabIndex = 2
        Me.btnBrowseCustomer.Text = "..."
        '
        'txtCustomer
        '
        Me.txtCustomer.AlwaysExactMatch = False
        Me.txtCustomer.Code = ""
        Me.txtCustomer.Description = ""
        Me.txtCustomer.DetailsObject = Nothing
        Me.txtCustomer.DisableMoveToNextField = False
        Me.txtCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtCustomer.ID = 0L
        Me.txtCustomer.Location = New System.Drawing.Point(152, 16)
        Me.txtCustomer.MaxLength = 250
        Me.txtCustomer.MenuName = "mnudebtor_listbox"
        Me.txtCustomer.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.NumericValue = 0R
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.SearchField1Value = ""
        Me.txtCustomer.SearchField2Value = ""
        Me.txtCustomer.Size = New System.Drawing.Size(173, 20)
        Me.txtCustomer.SuppressLookup = False
        Me.txtCustomer.TabIndex = 1
        '
        'lblCustomer
        '
        Me.lblCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblCustomer.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblCustomer.Location = New System.Drawing.Point(31, 16)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(110, 20)
        Me.lblCustomer.TabIndex = 0
        Me.lblCustomer.Text = "Customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.chkActive)
        Me.Panel1.Controls.Add(Me.lblLastUpdatedDate)
        Me.Panel1.Controls.Add(Me.lblLastUpdated)
        Me.Panel1.Controls.Add(Me.btnExit)
        Me.Panel1.Controls.Add(Me.btnSave)
        Me.Panel1.Controls.Add(Me.btnClear)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(0, 432)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(755, 37)
        Me.Panel1.TabIndex = 16
        '
        'chkActive
        '
        Me.chkActive.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(4, 8)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkActive.Size = New System.Drawing.Size(100, 24)
        Me.chkActive.TabIndex = 0
        Me.chkActive.Text = "Active"
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdatedDate.ForeColor = System.Drawing.Color.FromArgb(0, 0, 192)
        Me.lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(240, 8)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(180, 24)
        Me.lblLastUpdatedDate.TabIndex = 2
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(120, 8)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(110, 24)
        Me.lblLastUpdated.TabIndex = 1
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(676, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 5
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(520, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "&Save"
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(598, 8)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 24)
        Me.btnClear.TabIndex = 4
        Me.btnClear.Text = "&Clear"
        '
        'dtpStartDate
        '
        Me.dtpStartDate.Checked = False
        Me.dtpStartDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpStartDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpStartDate.Location = New System.Drawing.Point(152, 89)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(173, 20)
        Me.dtpStartDate.TabIndex = 10
        '
        'lblStartDate
        '
        Me.lblStartDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartDate.Location = New System.Drawing.Point(56, 87)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(85, 24)
        Me.lblStartDate.TabIndex = 9
        Me.lblStartDate.Text = "Start Date"
        Me.lblStartDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpEndDate
        '
        Me.dtpEndDate.Checked = False
        Me.dtpEndDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(152, 114)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(173, 20)
        Me.dtpEndDate.TabIndex = 12
        '
        'lblEndDate
        '
        Me.lblEndDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndDate.Location = New System.Drawing.Point(56, 112)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(85, 24)
        Me.lblEndDate.TabIndex = 11
        Me.lblEndDate.Text = "End Date"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnSearch
        '
        Me.btnSearch.Location = New System.Drawing.Point(154, 163)
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(134, 25)
        Me.btnSearch.TabIndex = 13
        Me.btnSearch.Text = "Search Special Price"
        '
        'chkRetain_Customer
        '
        Me.chkRetain_Customer.Location = New System.Drawing.Point(371, 15)
        Me.chkRetain_Customer.Name = "chkRetain_Customer"
        Me.chkRetain_Customer.Size = New System.Drawing.Size(143, 22)
        Me.chkRetain_Customer.TabIndex = 17
        Me.chkRetain_Customer.Text = "Retain Value"
        '
        'chkRetain_Product
        '
        Me.chkRetain_Product.Location = New System.Drawing.Point(371, 39)
        Me.chkRetain_Product.Name = "chkRetain_Product"
        Me.chkRetain_Product.Size = New System.Drawing.Size(143, 22)
        Me.chkRetain_Product.TabIndex = 18
        Me.chkRetain_Product.Text = "Retain Value"
        '
        'chkRetain_UOM
        '
        Me.chkRetain_UOM.Location = New System.Drawing.Point(371, 64)
        Me.chkRetain_UOM.Name = "chkRetain_UOM"
        Me.chkRetain_UOM.Size = New System.Drawing.Size(143, 22)
        Me.chkRetain_UOM.TabIndex = 19
        Me.chkRetain_UOM.Text = "Retain Value"
        '
        'chkRetain_StartDate
        '
        Me.chkRetain_StartDate.Location = New System.Drawing.Point(371, 88)
        Me.chkRetain_StartDate.Name = "chkRetain_StartDate"
        Me.chkRetain_StartDate.Size = New System.Drawing.Size(143, 22)
        Me.chkRetain_StartDate.TabIndex = 20
        Me.chkRetain_StartDate.Text = "Retain Value"
        '
        'chkRetain_EndDate
        '
        Me.chkRetain_EndDate.Location = New System.Drawing.Point(371, 113)
        Me.chkRetain_EndDate.Name = "chkRetain_EndDate"
        Me.chkRetain_EndDate.Size = New System.Drawing.Size(143, 22)
        Me.chkRetain_EndDate.TabIndex = 21
        Me.chkRetain_EndDate.Text = "Retain Value"
        '
        'txtSpecialPrice
        '
        Me.txtSpecialPrice.AlwaysExactMatch = False
        Me.txtSpecialPrice.Code = ""
        Me.txtSpecialPrice.Description = ""
        Me.txtSpecialPrice.DetailsObject = Nothing
        Me.txtSpecialPrice.DisableMoveToNextField = False
        Me.txtSpecialPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtSpecialPrice.ID = 0L
        Me.txtSpecialPrice.Location = New System.Drawing.Point(19, 219)
        Me.txtSpecialPrice.MaxLength = 250
        Me.txtSpecialPrice.MenuName = "mnuspecialprice_listbox"
        Me.txtSpecialPrice.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtSpecialPrice.Name = "txtSpecialPrice"
        Me.txtSpecialPrice.NumericValue = 0R
        Me.txtSpecialPrice.ParamName = ""
        Me.txtSpecialPrice.SearchField1Value = ""
        Me.txtSpecialPrice.SearchField2Value = ""
        Me.txtSpecialPrice.Size = New System.Drawing.Size(64, 20)
        Me.txtSpecialPrice.SuppressLookup = False
        Me.txtSpecialPrice.TabIndex = 22
        Me.txtSpecialPrice.Visible = False
        '
        'frmSpecialPrice
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(755, 469)
        Me.Controls.Add(Me.txtSpecialPrice)
        Me.Controls.Add(Me.chkRetain_EndDate)
        Me.Controls.Add(Me.chkRetain_StartDate)
        Me.Controls.Add(Me.chkRetain_UOM)
        Me.Controls.Add(Me.chkRetain_Product)
        Me.Controls.Add(Me.chkRetain_Customer)
        Me.Controls.Add(Me.btnSearch)
        Me.Controls.Add(Me.dtpEndDate)
        Me.Controls.Add(Me.dtpStartDate)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.txtUOM)
        Me.Controls.Add(Me.txtPrice)
        Me.Controls.Add(Me.txtProduct)
        Me.Controls.Add(Me.lblEndDate)
        Me.Controls.Add(Me.lblStartDate)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btnBrowseCustomer)
        Me.Controls.Add(Me.lblCustomer)
        Me.Controls.Add(Me.btnBrowseUOM)
        Me.Controls.Add(Me.lblUOM)
        Me.Controls.Add(Me.btnBrowseProduct)
        Me.Controls.Add(Me.lblPrice)
        Me.Controls.Add(Me.lblProduct)
        Me.Name = "frmSpecialPrice"
        Me.Text = "Special Price"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents Panel1 As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents chkActive As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblLastUpdated As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnClear As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblCustomer As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dtpStartDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblStartDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseCustomer As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPrice As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents lblPrice As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dtpEndDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEndDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnSearch As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents chkRetain_Customer As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain_Product As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain_UOM As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain_StartDate As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain_EndDate As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtSpecialPrice As ICS_DX_Controls.ICS_DX_Textbox_Advanced
End Class
End Namespace
