Namespace Pricing
Partial Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblWarehouse = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtWarehouse = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseWarehouse = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtCustomerGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseCustomerGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseCustomer = New ICS_DX_Controls.ICS_DX_Button()
        Me.rdoCustomerGroup = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoCustomer = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.dtpEndDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblEndDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.dtpEffectiveDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblDescription = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtDescription = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.rdoProduct = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.btnBrowseProductGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.rdoProductGroup = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtProductGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseSalesUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblSalesUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtSalesUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.txtSalesQty = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.lblSalesQty = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblRepeatsPerSale = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtRepeatLimit = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.pnlSupplyAltDiscountPer = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoSupplyAltPercentage = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoSupplyAltAmount = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.Panel1 = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoDiscountPerUOM = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoPricePerUOM = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.txtCreditClaim = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.grpAltProducts = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.grdDiscountProducts = New ICSGrid.XtraDBGrid()
        Me.gdvDiscountProducts = New ICSGrid.XtraDBGridView()
        Me.txtSupplier = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseSupplier = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblSupplyAltAmount = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblSupplyAltPerc = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblDollar = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnViewCreditClaim = New ICS_DX_Controls.ICS_DX_Button()
        Me.pnlAltProductSelection = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoSupplyAltProductStyle = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.txtSupplyAltProductStyle = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnSupplyAltProductStyle = New ICS_DX_Controls.ICS_DX_Button()
        Me.rdoMultiSupply = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoSupplyAltProduct = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoSupplyAltProdGroup = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.btnBrowseSupplyAltProdGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtSupplyAltProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnSupplyAltProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtSupplyAltProdGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.txtSupplyAltQty = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.chkSupplierInitiated = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.txtDiscountPer = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.txtSupplyAltPrice = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.txtDiscount = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.lblCreditClaim = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtFreeQty = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.lblLeastvalue = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblSupplier = New ICS_DX_Controls.ICS_DX_Label()
        Me.rdoSupplyAlt = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.btnBrowseSupplyAltUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblSupplyAltUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.rdoDiscount = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.txtSupplyAltUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblFreeQty = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblSupplyAltQty = New ICS_DX_Controls.ICS_DX_Label()
        Me.rdoSupplyFree = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnClear = New ICS_DX_Controls.ICS_DX_Button()
        Me.chkActive = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.lblLastUpdatedDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblLastUpdated = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.pnlProductSelection = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoMultiple = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoProductStyle = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.txtProductStyle = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProductStyle = New ICS_DX_Controls.ICS_DX_Button()
        Me.pnlCustomerSelection = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoMultiCustomer = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.chkLimitRepeats = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.grpProducts = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.grdProducts = New ICSGrid.XtraDBGrid()
        Me.gdvProducts = New ICSGrid.XtraDBGridView()
        Me.grpCustExclusions = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.grdCustExclusions = New ICSGrid.XtraDBGrid()
        Me.gdvCustExclusions = New ICSGrid.XtraDBGridView()
        Me.chkRestrictWarehouse = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.txtCode = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseCode = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblCode = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtEndDate = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.txtEffectiveDate = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.pnlCreditorSelection = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoCreditor = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoCreditorGroup = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.btnBrowseCreditorGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtCreditor = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseCreditor = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtCreditorGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.grpCustomers = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.grdCustomers = New ICSGrid.XtraDBGrid()
        Me.gdvCustomers = New ICSGrid.XtraDBGridView()
        Me.rdoAllProducts = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoAnyProducts = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.tabDetails = New ICS_DX_Controls.ICS_DX_Tab()
        Me.tabQualifying = New ICS_DX_Controls.ICS_DX_TabPage()
        Me.tabDiscount = New ICS_DX_Controls.ICS_DX_TabPage()
        Me.lblPercentage = New ICS_DX_Controls.ICS_DX_Label()
        Me.pnlDiscountPer = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoPercentage = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoAmount = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.pnlSupplyAltDiscountPer.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.grpAltProducts.SuspendLayout()
        CType(Me.grdDiscountProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvDiscountProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlAltProductSelection.SuspendLayout()
        Me.pnlExit.SuspendLayout()
        Me.pnlProductSelection.SuspendLayout()
        Me.pnlCustomerSelection.SuspendLayout()
        Me.grpProducts.SuspendLayout()
        CType(Me.grdProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvProducts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpCustExclusions.SuspendLayout()
        CType(Me.grdCustExclusions, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvCustExclusions, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlCreditorSelection.SuspendLayout()
        Me.grpCustomers.SuspendLayout()
        CType(Me.grdCustomers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvCustomers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabDetails.SuspendLayout()
        Me.tabQualifying.SuspendLayout()
        Me.tabDiscount.SuspendLayout()
        Me.pnlDiscountPer.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblWarehouse
        '
        Me.lblWarehouse.Location = New System.Drawing.Point(17, 325)
        Me.lblWarehouse.Name = "lblWarehouse"
        Me.lblWarehouse.Size = New System.Drawing.Size(100, 20)
        Me.lblWarehouse.TabIndex = 24
        Me.lblWarehouse.Text = "Warehouse"
        Me.lblWarehouse.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtWarehouse
        '
        Me.txtWarehouse.AlwaysExactMatch = False
        Me.txtWarehouse.BackColor = System.Drawing.Color.LightYellow
        Me.txtWarehouse.BrowseButton = Me.btnBrowseWarehouse
        Me.txtWarehouse.BrowseButtonExist = True
        Me.txtWarehouse.Code = ""
        Me.txtWarehouse.Description = ""
        Me.txtWarehouse.DetailsObject = Nothing
        Me.txtWarehouse.DisableMoveToNextField = False
        Me.txtWarehouse.DoNotBrowseEmpty = False
        Me.txtWarehouse.ID = CType(0, Long)
        Me.txtWarehouse.ImageBrowseButton = Nothing
        Me.txtWarehouse.Location = New System.Drawing.Point(123, 325)
        Me.txtWarehouse.MenuName = "mnuWarehouse_Listbox"
        Me.txtWarehouse.MinLength = 0
        Me.txtWarehouse.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtWarehouse.Name = "txtWarehouse"
        Me.txtWarehouse.NumericValue = CType(0, Double)
        Me.txtWarehouse.ParamName = ""
        Me.txtWarehouse.ReadOnly = True
        Me.txtWarehouse.Required = False
        Me.txtWarehouse.SearchField1Value = ""
        Me.txtWarehouse.SearchField2Value = ""
        Me.txtWarehouse.ShowButtonTooltip = False
        Me.txtWarehouse.Size = New System.Drawing.Size(139, 20)
        Me.txtWarehouse.SuppressLookup = False
        Me.txtWarehouse.TabIndex = 25
        Me.txtWarehouse.TabStop = False
        '
        'btnBrowseWarehouse
        '
        Me.btnBrowseWarehouse.Enabled = False
        Me.btnBrowseWarehouse.Location = New System.Drawing.Point(268, 325)
        Me.btnBrowseWarehouse.Name = "btnBrowseWarehouse"
        Me.btnBrowseWarehouse.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseWarehouse.TabIndex = 26
        Me.btnBrowseWarehouse.Text = "..."
        Me.btnBrowseWarehouse.UseVisualStyleBackColor = True
        '
        'txtCustomerGroup
        '
        Me.txtCustomerGroup.AlwaysExactMatch = False
        Me.txtCustomerGroup.BackColor = System.Drawing.Color.LightYellow
        Me.txtCustomerGroup.BrowseButton = Me.btnBrowseCustomerGroup
        Me.txtCustomerGroup.BrowseButtonExist = True
        Me.txtCustomerGroup.Code = ""
        Me.txtCustomerGroup.Description = ""
        Me.txtCustomerGroup.DetailsObject = Nothing
        Me.txtCustomerGroup.DisableMoveToNextField = False
        Me.txtCustomerGroup.DoNotBrowseEmpty = False
        Me.txtCustomerGroup.ID = CType(0, Long)
        Me.txtCustomerGroup.ImageBrowseButton = Nothing
        Me.txtCustomerGroup.Location = New System.Drawing.Point(121, 3)
        Me.txtCustomerGroup.MenuName = ""
        Me.txtCustomerGroup.MinLength = 0
        Me.txtCustomerGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtCustomerGroup.Name = "txtCustomerGroup"
        Me.txtCustomerGroup.NumericValue = CType(0, Double)
        Me.txtCustomerGroup.ParamName = "CUSTOMER_GROUP"
        Me.txtCustomerGroup.ReadOnly = True
        Me.txtCustomerGroup.Required = False
        Me.txtCustomerGroup.SearchField1Value = ""
        Me.txtCustomerGroup.SearchField2Value = ""
        Me.txtCustomerGroup.ShowButtonTooltip = False
        Me.txtCustomerGroup.Size = New System.Drawing.Size(219, 20)
        Me.txtCustomerGroup.SuppressLookup = False
        Me.txtCustomerGroup.TabIndex = 3
        Me.txtCustomerGroup.TabStop = False
        '
        'btnBrowseCustomerGroup
        '
        Me.btnBrowseCustomerGroup.Enabled = False
        Me.btnBrowseCustomerGroup.Location = New System.Drawing.Point(346, 3)
        Me.btnBrowseCustomerGroup.Name = "btnBrowseCustomerGroup"
        Me.btnBrowseCustomerGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomerGroup.TabIndex = 4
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
        Me.txtCustomer.ImageBrowseButton = Nothing
        Me.txtCustomer.Location = New System.Drawing.Point(121, 28)
        Me.txtCustomer.MenuName = "mnuDebtor_Listbox"
        Me.txtCustomer.MinLength = 0
        Me.txtCustomer.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.NumericValue = CType(0, Double)
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.Required = False
        Me.txtCustomer.SearchField1Value = ""
        Me.txtCustomer.SearchField2Value = ""
        Me.txtCustomer.ShowButtonTooltip = False
        Me.txtCustomer.Size = New System.Drawing.Size(219, 20)
        Me.txtCustomer.SuppressLookup = False
        Me.txtCustomer.TabIndex = 5
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(346, 28)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomer.TabIndex = 6
        Me.btnBrowseCustomer.Text = "..."
        Me.btnBrowseCustomer.UseVisualStyleBackColor = True
        '
        'rdoCustomerGroup
        '
        Me.rdoCustomerGroup.Location = New System.Drawing.Point(7, 3)
        Me.rdoCustomerGroup.Name = "rdoCustomerGroup"
        Me.rdoCustomerGroup.Size = New System.Drawing.Size(108, 20)
        Me.rdoCustomerGroup.TabIndex = 0
        Me.rdoCustomerGroup.Text = "Customer Group"
        Me.rdoCustomerGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoCustomerGroup.UseVisualStyleBackColor = True
        Me.rdoCustomerGroup.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoCustomer
        '
        Me.rdoCustomer.Checked = True
        Me.rdoCustomer.Location = New System.Drawing.Point(7, 28)
        Me.rdoCustomer.Name = "rdoCustomer"
        Me.rdoCustomer.Size = New System.Drawing.Size(108, 20)
        Me.rdoCustomer.TabIndex = 1
        Me.rdoCustomer.TabStop = True
        Me.rdoCustomer.Text = "Customer"
        Me.rdoCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoCustomer.UseVisualStyleBackColor = True
        Me.rdoCustomer.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'dtpEndDate
        '
        Me.dtpEndDate.Checked = False
        Me.dtpEndDate.CustomFormat = "ddd dd/MM/yyyy"
        Me.dtpEndDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEndDate.Location = New System.Drawing.Point(123, 84)
        Me.dtpEndDate.Name = "dtpEndDate"
        Me.dtpEndDate.Size = New System.Drawing.Size(124, 20)
        Me.dtpEndDate.TabIndex = 9
        Me.dtpEndDate.Tag = "DATE_Medium"
        '
        'lblEndDate
        '
        Me.lblEndDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndDate.Location = New System.Drawing.Point(5, 84)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(108, 20)
        Me.lblEndDate.TabIndex = 8
        Me.lblEndDate.Text = "End Date"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd dd/MM/yyyy"
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(123, 59)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(124, 20)
        Me.dtpEffectiveDate.TabIndex = 6
        Me.dtpEffectiveDate.Tag = "DATE_Medium"
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(5, 59)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(108, 20)
        Me.lblEffectiveDate.TabIndex = 5
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblDescription
        '
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(5, 34)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(108, 20)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(123, 34)
        Me.txtDescription.MinLength = 0
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Required = False
        Me.txtDescription.Size = New System.Drawing.Size(290, 20)
        Me.txtDescription.TabIndex = 4
        '
        'rdoProduct
        '
        Me.rdoProduct.Checked = True
        Me.rdoProduct.Location = New System.Drawing.Point(6, 28)
        Me.rdoProduct.Name = "rdoProduct"
        Me.rdoProduct.Size = New System.Drawing.Size(105, 20)
        Me.rdoProduct.TabIndex = 4
        Me.rdoProduct.TabStop = True
        Me.rdoProduct.Text = "Product"
        Me.rdoProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoProduct.UseVisualStyleBackColor = True
        Me.rdoProduct.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'btnBrowseProductGroup
        '
        Me.btnBrowseProductGroup.Enabled = False
        Me.btnBrowseProductGroup.Location = New System.Drawing.Point(346, 3)
        Me.btnBrowseProductGroup.Name = "btnBrowseProductGroup"
        Me.btnBrowseProductGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProductGroup.TabIndex = 2
        Me.btnBrowseProductGroup.Text = "..."
        Me.btnBrowseProductGroup.UseVisualStyleBackColor = True
        '
        'rdoProductGroup
        '
        Me.rdoProductGroup.Location = New System.Drawing.Point(6, 3)
        Me.rdoProductGroup.Name = "rdoProductGroup"
        Me.rdoProductGroup.Size = New System.Drawing.Size(105, 20)
        Me.rdoProductGroup.TabIndex = 0
        Me.rdoProductGroup.Text = "Product Group"
        Me.rdoProductGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoProductGroup.UseVisualStyleBackColor = True
        Me.rdoProductGroup.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(346, 28)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 6
        Me.btnBrowseProduct.Text = "..."
        Me.btnBrowseProduct.UseVisualStyleBackColor = True
        '
        'txtProductGroup
        '
        Me.txtProductGroup.AlwaysExactMatch = False
        Me.txtProductGroup.BackColor = System.Drawing.Color.LightYellow
        Me.txtProductGroup.BrowseButton = Me.btnBrowseProductGroup
        Me.txtProductGroup.BrowseButtonExist = True
        Me.txtProductGroup.Code = ""
        Me.txtProductGroup.Description = ""
        Me.txtProductGroup.DetailsObject = Nothing
        Me.txtProductGroup.DisableMoveToNextField = False
        Me.txtProductGroup.DoNotBrowseEmpty = False
        Me.txtProductGroup.ID = CType(0, Long)
        Me.txtProductGroup.ImageBrowseButton = Nothing
        Me.txtProductGroup.Location = New System.Drawing.Point(121, 3)
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.MinLength = 0
        Me.txtProductGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = CType(0, Double)
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.ReadOnly = True
        Me.txtProductGroup.Required = False
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.ShowButtonTooltip = False
        Me.txtProductGroup.Size = New System.Drawing.Size(219, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 1
        Me.txtProductGroup.TabStop = False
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
        Me.txtProduct.ImageBrowseButton = Nothing
        Me.txtProduct.Location = New System.Drawing.Point(121, 28)
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.MinLength = 0
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = CType(0, Double)
        Me.txtProduct.ParamName = ""
        Me.txtProduct.Required = False
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.ShowButtonTooltip = False
        Me.txtProduct.Size = New System.Drawing.Size(219, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 5
        '
        'btnBrowseSalesUOM
        '
        Me.btnBrowseSalesUOM.Location = New System.Drawing.Point(348, 250)
        Me.btnBrowseSalesUOM.Name = "btnBrowseSalesUOM"
        Me.btnBrowseSalesUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseSalesUOM.TabIndex = 19
        Me.btnBrowseSalesUOM.Text = "..."
        Me.btnBrowseSalesUOM.UseVisualStyleBackColor = True
        '
        'lblSalesUOM
        '
        Me.lblSalesUOM.Location = New System.Drawing.Point(200, 250)
        Me.lblSalesUOM.Name = "lblSalesUOM"
        Me.lblSalesUOM.Size = New System.Drawing.Size(64, 20)
        Me.lblSalesUOM.TabIndex = 17
        Me.lblSalesUOM.Text = "UOM"
        Me.lblSalesUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtSalesUOM
        '
        Me.txtSalesUOM.AlwaysExactMatch = False
        Me.txtSalesUOM.BrowseButton = Me.btnBrowseSalesUOM
        Me.txtSalesUOM.BrowseButtonExist = True
        Me.txtSalesUOM.Code = ""
        Me.txtSalesUOM.Description = ""
        Me.txtSalesUOM.DetailsObject = Nothing
        Me.txtSalesUOM.DisableMoveToNextField = False
        Me.txtSalesUOM.DoNotBrowseEmpty = False
        Me.txtSalesUOM.ID = CType(0, Long)
        Me.txtSalesUOM.ImageBrowseButton = Nothing
        Me.txtSalesUOM.Location = New System.Drawing.Point(270, 250)
        Me.txtSalesUOM.MenuName = "mnuProductUOM_Listbox"
        Me.txtSalesUOM.MinLength = 0
        Me.txtSalesUOM.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtSalesUOM.Name = "txtSalesUOM"
        Me.txtSalesUOM.NumericValue = CType(0, Double)
        Me.txtSalesUOM.ParamName = ""
        Me.txtSalesUOM.Required = False
        Me.txtSalesUOM.SearchField1Value = ""
        Me.txtSalesUOM.SearchField2Value = ""
        Me.txtSalesUOM.ShowButtonTooltip = False
        Me.txtSalesUOM.Size = New System.Drawing.Size(76, 20)
        Me.txtSalesUOM.SuppressLookup = False
        Me.txtSalesUOM.TabIndex = 18
        '
        'txtSalesQty
        '
        Me.txtSalesQty.Location = New System.Drawing.Point(123, 250)
        Me.txtSalesQty.MinLength = 0
        Me.txtSalesQty.Name = "txtSalesQty"
        Me.txtSalesQty.Required = False
        Me.txtSalesQty.Size = New System.Drawing.Size(71, 20)
        Me.txtSalesQty.TabIndex = 16
        Me.txtSalesQty.Tag = "Decimal"
        '
        'lblSalesQty
        '
        Me.lblSalesQty.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSalesQty.Location = New System.Drawing.Point(2, 250)
        Me.lblSalesQty.Name = "lblSalesQty"
        Me.lblSalesQty.Size = New System.Drawing.Size(111, 20)
        Me.lblSalesQty.TabIndex = 15
        Me.lblSalesQty.Text = "Sales Qty To Qualify"
        Me.lblSalesQty.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblRepeatsPerSale
        '
        Me.lblRepeatsPerSale.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRepeatsPerSale.Location = New System.Drawing.Point(200, 275)
        Me.lblRepeatsPerSale.Name = "lblRepeatsPerSale"
        Me.lblRepeatsPerSale.Size = New System.Drawing.Size(135, 20)
        Me.lblRepeatsPerSale.TabIndex = 22
        Me.lblRepeatsPerSale.Text = "Repeats per Sale"
        Me.lblRepeatsPerSale.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtRepeatLimit
        '
        Me.txtRepeatLimit.BackColor = System.Drawing.Color.LightYellow
        Me.txtRepeatLimit.Location = New System.Drawing.Point(123, 275)
        Me.txtRepeatLimit.MinLength = 0
        Me.txtRepeatLimit.Name = "txtRepeatLimit"
        Me.txtRepeatLimit.ReadOnly = True
        Me.txtRepeatLimit.Required = False
        Me.txtRepeatLimit.Size = New System.Drawing.Size(71, 20)
        Me.txtRepeatLimit.TabIndex = 21
        Me.txtRepeatLimit.TabStop = False
        Me.txtRepeatLimit.Tag = "Integer"
        '
        'pnlSupplyAltDiscountPer
        '
        Me.pnlSupplyAltDiscountPer.Controls.Add(Me.rdoSupplyAltPercentage)
        Me.pnlSupplyAltDiscountPer.Controls.Add(Me.rdoSupplyAltAmount)
        Me.pnlSupplyAltDiscountPer.Location = New System.Drawing.Point(356, 211)
        Me.pnlSupplyAltDiscountPer.Name = "pnlSupplyAltDiscountPer"
        Me.pnlSupplyAltDiscountPer.Size = New System.Drawing.Size(183, 24)
        Me.pnlSupplyAltDiscountPer.TabIndex = 25
        '
        'rdoSupplyAltPercentage
        '
        Me.rdoSupplyAltPercentage.Checked = True
        Me.rdoSupplyAltPercentage.Location = New System.Drawing.Point(80, 1)
        Me.rdoSupplyAltPercentage.Name = "rdoSupplyAltPercentage"
        Me.rdoSupplyAltPercentage.Size = New System.Drawing.Size(82, 20)
        Me.rdoSupplyAltPercentage.TabIndex = 1
        Me.rdoSupplyAltPercentage.TabStop = True
        Me.rdoSupplyAltPercentage.Text = "Percentage"
        Me.rdoSupplyAltPercentage.UseVisualStyleBackColor = True
        Me.rdoSupplyAltPercentage.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoSupplyAltAmount
        '
        Me.rdoSupplyAltAmount.Location = New System.Drawing.Point(7, 1)
        Me.rdoSupplyAltAmount.Name = "rdoSupplyAltAmount"
        Me.rdoSupplyAltAmount.Size = New System.Drawing.Size(67, 20)
        Me.rdoSupplyAltAmount.TabIndex = 0
        Me.rdoSupplyAltAmount.Text = "Amount"
        Me.rdoSupplyAltAmount.UseVisualStyleBackColor = True
        Me.rdoSupplyAltAmount.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.rdoDiscountPerUOM)
        Me.Panel1.Controls.Add(Me.rdoPricePerUOM)
        Me.Panel1.Location = New System.Drawing.Point(66, 183)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(172, 52)
        Me.Panel1.TabIndex = 24
        '
        'rdoDiscountPerUOM
        '
        Me.rdoDiscountPerUOM.Location = New System.Drawing.Point(34, 29)
        Me.rdoDiscountPerUOM.Name = "rdoDiscountPerUOM"
        Me.rdoDiscountPerUOM.Size = New System.Drawing.Size(135, 20)
        Me.rdoDiscountPerUOM.TabIndex = 2
        Me.rdoDiscountPerUOM.Text = "Discount off per UOM"
        Me.rdoDiscountPerUOM.UseVisualStyleBackColor = True
        Me.rdoDiscountPerUOM.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoPricePerUOM
        '
        Me.rdoPricePerUOM.Checked = True
        Me.rdoPricePerUOM.Location = New System.Drawing.Point(34, 3)
        Me.rdoPricePerUOM.Name = "rdoPricePerUOM"
        Me.rdoPricePerUOM.Size = New System.Drawing.Size(135, 20)
        Me.rdoPricePerUOM.TabIndex = 1
        Me.rdoPricePerUOM.TabStop = True
        Me.rdoPricePerUOM.Text = "Price per UOM"
        Me.rdoPricePerUOM.UseVisualStyleBackColor = True
        Me.rdoPricePerUOM.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'txtCreditClaim
        '
        Me.txtCreditClaim.AlwaysExactMatch = False
        Me.txtCreditClaim.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCreditClaim.BackColor = System.Drawing.Color.LightYellow
        Me.txtCreditClaim.BrowseButton = Nothing
        Me.txtCreditClaim.BrowseButtonExist = True
        Me.txtCreditClaim.Code = ""
        Me.txtCreditClaim.Description = ""
        Me.txtCreditClaim.DetailsObject = Nothing
        Me.txtCreditClaim.DisableMoveToNextField = False
        Me.txtCreditClaim.DoNotBrowseEmpty = False
        Me.txtCreditClaim.ID = CType(0, Long)
        Me.txtCreditClaim.ImageBrowseButton = Nothing
        Me.txtCreditClaim.Location = New System.Drawing.Point(782, 233)
        Me.txtCreditClaim.MenuName = "mnuCreditorAdjustment_Listbox"
        Me.txtCreditClaim.MinLength = 0
        Me.txtCreditClaim.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtCreditClaim.Name = "txtCreditClaim"
        Me.txtCreditClaim.NumericValue = CType(0, Double)
        Me.txtCreditClaim.ParamName = ""
        Me.txtCreditClaim.ReadOnly = True
        Me.txtCreditClaim.Required = False
        Me.txtCreditClaim.SearchField1Value = ""
        Me.txtCreditClaim.SearchField2Value = ""
        Me.txtCreditClaim.ShowButtonTooltip = False
        Me.txtCreditClaim.Size = New System.Drawing.Size(90, 20)
        Me.txtCreditClaim.SuppressLookup = False
        Me.txtCreditClaim.TabIndex = 22
        Me.txtCreditClaim.Visible = False
        '
        'grpAltProducts
        '
        Me.grpAltProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpAltProducts.Controls.Add(Me.grdDiscountProducts)
        Me.grpAltProducts.Location = New System.Drawing.Point(470, 6)
        Me.grpAltProducts.Name = "grpAltProducts"
        Me.grpAltProducts.Size = New System.Drawing.Size(580, 178)
        Me.grpAltProducts.TabIndex = 16
        Me.grpAltProducts.TabStop = False
        Me.grpAltProducts.Text = "Products / Groups"
        Me.grpAltProducts.Visible = False
        '
        'grdDiscountProducts
        '
        Me.grdDiscountProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdDiscountProducts.FieldCalculationObject = Nothing
        Me.grdDiscountProducts.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdDiscountProducts.GridColumnInfo = Nothing
        Me.grdDiscountProducts.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdDiscountProducts.Location = New System.Drawing.Point(10, 18)
        Me.grdDiscountProducts.MainView = Me.gdvDiscountProducts
        Me.grdDiscountProducts.Name = "grdDiscountProducts"
        Me.grdDiscountProducts.NextControl = Nothing
        Me.grdDiscountProducts.PreviousControl = Nothing
        Me.grdDiscountProducts.QueryObject = Nothing
        Me.grdDiscountProducts.ShowTopRow = CType(0, Long)
        Me.grdDiscountProducts.Size = New System.Drawing.Size(564, 154)
        Me.grdDiscountProducts.TabIndex = 0
        Me.grdDiscountProducts.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvDiscountProducts})
        '
        'gdvDiscountProducts
        '
        Me.gdvDiscountProducts.ActiveFilterEnabled = False
        Me.gdvDiscountProducts.AllowDetailRowResizing = True
        Me.gdvDiscountProducts.GridControl = Me.grdDiscountProducts
        Me.gdvDiscountProducts.GridInit = Nothing
        Me.gdvDiscountProducts.Name = "gdvDiscountProducts"
        Me.gdvDiscountProducts.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvDiscountProducts.OptionsCustomization.AllowFilter = False
        Me.gdvDiscountProducts.OptionsCustomization.AllowGroup = False
        Me.gdvDiscountProducts.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvDiscountProducts.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvDiscountProducts.OptionsNavigation.UseTabKey = False
        Me.gdvDiscountProducts.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvDiscountProducts.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvDiscountProducts.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvDiscountProducts.OptionsView.ShowGroupPanel = False
        Me.gdvDiscountProducts.OptionsView.ShowIndicator = False
        Me.gdvDiscountProducts.ShowBackColourOnSelectedRows = False
        '
        'txtSupplier
        '
        Me.txtSupplier.AlwaysExactMatch = False
        Me.txtSupplier.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSupplier.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplier.BrowseButton = Me.btnBrowseSupplier
        Me.txtSupplier.BrowseButtonExist = True
        Me.txtSupplier.Code = ""
        Me.txtSupplier.Description = ""
        Me.txtSupplier.DetailsObject = Nothing
        Me.txtSupplier.DisableMoveToNextField = False
        Me.txtSupplier.DoNotBrowseEmpty = False
        Me.txtSupplier.ID = CType(0, Long)
        Me.txtSupplier.ImageBrowseButton = Nothing
        Me.txtSupplier.Location = New System.Drawing.Point(782, 207)
        Me.txtSupplier.MenuName = "mnuCreditor_Listbox"
        Me.txtSupplier.MinLength = 0
        Me.txtSupplier.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtSupplier.Name = "txtSupplier"
        Me.txtSupplier.NumericValue = CType(0, Double)
        Me.txtSupplier.ParamName = ""
        Me.txtSupplier.ReadOnly = True
        Me.txtSupplier.Required = False
        Me.txtSupplier.SearchField1Value = ""
        Me.txtSupplier.SearchField2Value = ""
        Me.txtSupplier.ShowButtonTooltip = False
        Me.txtSupplier.Size = New System.Drawing.Size(219, 20)
        Me.txtSupplier.SuppressLookup = False
        Me.txtSupplier.TabIndex = 19
        Me.txtSupplier.Visible = False
        '
        'btnBrowseSupplier
        '
        Me.btnBrowseSupplier.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowseSupplier.Enabled = False
        Me.btnBrowseSupplier.Location = New System.Drawing.Point(1007, 207)
        Me.btnBrowseSupplier.Name = "btnBrowseSupplier"
        Me.btnBrowseSupplier.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseSupplier.TabIndex = 20
        Me.btnBrowseSupplier.Text = "..."
        Me.btnBrowseSupplier.UseVisualStyleBackColor = True
        Me.btnBrowseSupplier.Visible = False
        '
        'lblSupplyAltAmount
        '
        Me.lblSupplyAltAmount.AutoSize = True
        Me.lblSupplyAltAmount.Location = New System.Drawing.Point(239, 215)
        Me.lblSupplyAltAmount.Name = "lblSupplyAltAmount"
        Me.lblSupplyAltAmount.Size = New System.Drawing.Size(13, 13)
        Me.lblSupplyAltAmount.TabIndex = 7
        Me.lblSupplyAltAmount.Text = "$"
        Me.lblSupplyAltAmount.Visible = False
        '
        'lblSupplyAltPerc
        '
        Me.lblSupplyAltPerc.AutoSize = True
        Me.lblSupplyAltPerc.Location = New System.Drawing.Point(329, 215)
        Me.lblSupplyAltPerc.Name = "lblSupplyAltPerc"
        Me.lblSupplyAltPerc.Size = New System.Drawing.Size(15, 13)
        Me.lblSupplyAltPerc.TabIndex = 7
        Me.lblSupplyAltPerc.Text = "%"
        '
        'lblDollar
        '
        Me.lblDollar.AutoSize = True
        Me.lblDollar.Location = New System.Drawing.Point(177, 59)
        Me.lblDollar.Name = "lblDollar"
        Me.lblDollar.Size = New System.Drawing.Size(13, 13)
        Me.lblDollar.TabIndex = 7
        Me.lblDollar.Text = "$"
        '
        'btnViewCreditClaim
        '
        Me.btnViewCreditClaim.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnViewCreditClaim.Location = New System.Drawing.Point(878, 232)
        Me.btnViewCreditClaim.Name = "btnViewCreditClaim"
        Me.btnViewCreditClaim.Size = New System.Drawing.Size(58, 22)
        Me.btnViewCreditClaim.TabIndex = 23
        Me.btnViewCreditClaim.Text = "&View"
        Me.btnViewCreditClaim.UseVisualStyleBackColor = True
        Me.btnViewCreditClaim.Visible = False
        '
        'pnlAltProductSelection
        '
        Me.pnlAltProductSelection.Controls.Add(Me.rdoSupplyAltProductStyle)
        Me.pnlAltProductSelection.Controls.Add(Me.txtSupplyAltProductStyle)
        Me.pnlAltProductSelection.Controls.Add(Me.btnSupplyAltProductStyle)
        Me.pnlAltProductSelection.Controls.Add(Me.rdoMultiSupply)
        Me.pnlAltProductSelection.Controls.Add(Me.rdoSupplyAltProduct)
        Me.pnlAltProductSelection.Controls.Add(Me.rdoSupplyAltProdGroup)
        Me.pnlAltProductSelection.Controls.Add(Me.btnBrowseSupplyAltProdGroup)
        Me.pnlAltProductSelection.Controls.Add(Me.txtSupplyAltProduct)
        Me.pnlAltProductSelection.Controls.Add(Me.txtSupplyAltProdGroup)
        Me.pnlAltProductSelection.Controls.Add(Me.btnSupplyAltProduct)
        Me.pnlAltProductSelection.Location = New System.Drawing.Point(8, 102)
        Me.pnlAltProductSelection.Name = "pnlAltProductSelection"
        Me.pnlAltProductSelection.Size = New System.Drawing.Size(456, 76)
        Me.pnlAltProductSelection.TabIndex = 8
        '
        'rdoSupplyAltProductStyle
        '
        Me.rdoSupplyAltProductStyle.Location = New System.Drawing.Point(32, 54)
        Me.rdoSupplyAltProductStyle.Name = "rdoSupplyAltProductStyle"
        Me.rdoSupplyAltProductStyle.Size = New System.Drawing.Size(108, 20)
        Me.rdoSupplyAltProductStyle.TabIndex = 2
        Me.rdoSupplyAltProductStyle.TabStop = True
        Me.rdoSupplyAltProductStyle.Text = "Product Style"
        Me.rdoSupplyAltProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoSupplyAltProductStyle.UseVisualStyleBackColor = True
        Me.rdoSupplyAltProductStyle.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'txtSupplyAltProductStyle
        '
        Me.txtSupplyAltProductStyle.AlwaysExactMatch = False
        Me.txtSupplyAltProductStyle.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltProductStyle.BrowseButton = Me.btnSupplyAltProductStyle
        Me.txtSupplyAltProductStyle.BrowseButtonExist = True
        Me.txtSupplyAltProductStyle.Code = ""
        Me.txtSupplyAltProductStyle.Description = ""
        Me.txtSupplyAltProductStyle.DetailsObject = Nothing
        Me.txtSupplyAltProductStyle.DisableMoveToNextField = False
        Me.txtSupplyAltProductStyle.DoNotBrowseEmpty = False
        Me.txtSupplyAltProductStyle.ID = CType(0, Long)
        Me.txtSupplyAltProductStyle.ImageBrowseButton = Nothing
        Me.txtSupplyAltProductStyle.Location = New System.Drawing.Point(148, 54)
        Me.txtSupplyAltProductStyle.MenuName = "mnuIMS_ProductStyle_Listbox"
        Me.txtSupplyAltProductStyle.MinLength = 0
        Me.txtSupplyAltProductStyle.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtSupplyAltProductStyle.Name = "txtSupplyAltProductStyle"
        Me.txtSupplyAltProductStyle.NumericValue = CType(0, Double)
        Me.txtSupplyAltProductStyle.ParamName = ""
        Me.txtSupplyAltProductStyle.Required = False
        Me.txtSupplyAltProductStyle.SearchField1Value = ""
        Me.txtSupplyAltProductStyle.SearchField2Value = ""
        Me.txtSupplyAltProductStyle.ShowButtonTooltip = False
        Me.txtSupplyAltProductStyle.Size = New System.Drawing.Size(200, 20)
        Me.txtSupplyAltProductStyle.SuppressLookup = False
        Me.txtSupplyAltProductStyle.TabIndex = 8
        '
        'btnSupplyAltProductStyle
        '
        Me.btnSupplyAltProductStyle.Enabled = False
        Me.btnSupplyAltProductStyle.Location = New System.Drawing.Point(353, 54)
        Me.btnSupplyAltProductStyle.Name = "btnSupplyAltProductStyle"
        Me.btnSupplyAltProductStyle.Size = New System.Drawing.Size(24, 20)
        Me.btnSupplyAltProductStyle.TabIndex = 9
        Me.btnSupplyAltProductStyle.Text = "..."
        Me.btnSupplyAltProductStyle.UseVisualStyleBackColor = True
        '
        'rdoMultiSupply
        '
        Me.rdoMultiSupply.AutoCheck = False
        Me.rdoMultiSupply.Location = New System.Drawing.Point(381, 4)
        Me.rdoMultiSupply.Name = "rdoMultiSupply"
        Me.rdoMultiSupply.Size = New System.Drawing.Size(66, 20)
        Me.rdoMultiSupply.TabIndex = 3
        Me.rdoMultiSupply.Text = "Multiple"
        Me.rdoMultiSupply.UseVisualStyleBackColor = True
        Me.rdoMultiSupply.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoSupplyAltProduct
        '
        Me.rdoSupplyAltProduct.AutoCheck = False
        Me.rdoSupplyAltProduct.Checked = True
        Me.rdoSupplyAltProduct.Location = New System.Drawing.Point(32, 29)
        Me.rdoSupplyAltProduct.Name = "rdoSupplyAltProduct"
        Me.rdoSupplyAltProduct.Size = New System.Drawing.Size(108, 20)
        Me.rdoSupplyAltProduct.TabIndex = 1
        Me.rdoSupplyAltProduct.TabStop = True
        Me.rdoSupplyAltProduct.Text = "Product"
        Me.rdoSupplyAltProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoSupplyAltProduct.UseVisualStyleBackColor = True
        Me.rdoSupplyAltProduct.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoSupplyAltProdGroup
        '
        Me.rdoSupplyAltProdGroup.AutoCheck = False
        Me.rdoSupplyAltProdGroup.Location = New System.Drawing.Point(32, 4)
        Me.rdoSupplyAltProdGroup.Name = "rdoSupplyAltProdGroup"
        Me.rdoSupplyAltProdGroup.Size = New System.Drawing.Size(108, 20)
        Me.rdoSupplyAltProdGroup.TabIndex = 0
        Me.rdoSupplyAltProdGroup.Text = "Product Group"
        Me.rdoSupplyAltProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoSupplyAltProdGroup.UseVisualStyleBackColor = True
        Me.rdoSupplyAltProdGroup.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'btnBrowseSupplyAltProdGroup
        '
        Me.btnBrowseSupplyAltProdGroup.Enabled = False
        Me.btnBrowseSupplyAltProdGroup.Location = New System.Drawing.Point(353, 4)
        Me.btnBrowseSupplyAltProdGroup.Name = "btnBrowseSupplyAltProdGroup"
        Me.btnBrowseSupplyAltProdGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseSupplyAltProdGroup.TabIndex = 5
        Me.btnBrowseSupplyAltProdGroup.Text = "..."
        Me.btnBrowseSupplyAltProdGroup.UseVisualStyleBackColor = True
        '
        'txtSupplyAltProduct
        '
        Me.txtSupplyAltProduct.AlwaysExactMatch = False
        Me.txtSupplyAltProduct.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltProduct.BrowseButton = Me.btnSupplyAltProduct
        Me.txtSupplyAltProduct.BrowseButtonExist = True
        Me.txtSupplyAltProduct.Code = ""
        Me.txtSupplyAltProduct.Description = ""
        Me.txtSupplyAltProduct.DetailsObject = Nothing
        Me.txtSupplyAltProduct.DisableMoveToNextField = False
        Me.txtSupplyAltProduct.DoNotBrowseEmpty = False
        Me.txtSupplyAltProduct.ID = CType(0, Long)
        Me.txtSupplyAltProduct.ImageBrowseButton = Nothing
        Me.txtSupplyAltProduct.Location = New System.Drawing.Point(148, 29)
        Me.txtSupplyAltProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtSupplyAltProduct.MinLength = 0
        Me.txtSupplyAltProduct.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtSupplyAltProduct.Name = "txtSupplyAltProduct"
        Me.txtSupplyAltProduct.NumericValue = CType(0, Double)
        Me.txtSupplyAltProduct.ParamName = ""
        Me.txtSupplyAltProduct.ReadOnly = True
        Me.txtSupplyAltProduct.Required = False
        Me.txtSupplyAltProduct.SearchField1Value = ""
        Me.txtSupplyAltProduct.SearchField2Value = ""
        Me.txtSupplyAltProduct.ShowButtonTooltip = False
        Me.txtSupplyAltProduct.Size = New System.Drawing.Size(200, 20)
        Me.txtSupplyAltProduct.SuppressLookup = False
        Me.txtSupplyAltProduct.TabIndex = 6
        Me.txtSupplyAltProduct.TabStop = False
        '
        'btnSupplyAltProduct
        '
        Me.btnSupplyAltProduct.Location = New System.Drawing.Point(353, 29)
        Me.btnSupplyAltProduct.Name = "btnSupplyAltProduct"
        Me.btnSupplyAltProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnSupplyAltProduct.TabIndex = 7
        Me.btnSupplyAltProduct.Text = "..."
        Me.btnSupplyAltProduct.UseVisualStyleBackColor = True
        '
        'txtSupplyAltProdGroup
        '
        Me.txtSupplyAltProdGroup.AlwaysExactMatch = False
        Me.txtSupplyAltProdGroup.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltProdGroup.BrowseButton = Me.btnBrowseSupplyAltProdGroup
        Me.txtSupplyAltProdGroup.BrowseButtonExist = True
        Me.txtSupplyAltProdGroup.Code = ""
        Me.txtSupplyAltProdGroup.Description = ""
        Me.txtSupplyAltProdGroup.DetailsObject = Nothing
        Me.txtSupplyAltProdGroup.DisableMoveToNextField = False
        Me.txtSupplyAltProdGroup.DoNotBrowseEmpty = False
        Me.txtSupplyAltProdGroup.ID = CType(0, Long)
        Me.txtSupplyAltProdGroup.ImageBrowseButton = Nothing
        Me.txtSupplyAltProdGroup.Location = New System.Drawing.Point(148, 4)
        Me.txtSupplyAltProdGroup.MenuName = ""
        Me.txtSupplyAltProdGroup.MinLength = 0
        Me.txtSupplyAltProdGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtSupplyAltProdGroup.Name = "txtSupplyAltProdGroup"
        Me.txtSupplyAltProdGroup.NumericValue = CType(0, Double)
        Me.txtSupplyAltProdGroup.ParamName = "PRODUCT_GROUP"
        Me.txtSupplyAltProdGroup.ReadOnly = True
        Me.txtSupplyAltProdGroup.Required = False
        Me.txtSupplyAltProdGroup.SearchField1Value = ""
        Me.txtSupplyAltProdGroup.SearchField2Value = ""
        Me.txtSupplyAltProdGroup.ShowButtonTooltip = False
        Me.txtSupplyAltProdGroup.Size = New System.Drawing.Size(200, 20)
        Me.txtSupplyAltProdGroup.SuppressLookup = False
        Me.txtSupplyAltProdGroup.TabIndex = 4
        Me.txtSupplyAltProdGroup.TabStop = False
        '
        'txtSupplyAltQty
        '
        Me.txtSupplyAltQty.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltQty.Location = New System.Drawing.Point(255, 236)
        Me.txtSupplyAltQty.MinLength = 0
        Me.txtSupplyAltQty.Name = "txtSupplyAltQty"
        Me.txtSupplyAltQty.ReadOnly = True
        Me.txtSupplyAltQty.Required = False
        Me.txtSupplyAltQty.Size = New System.Drawing.Size(71, 20)
        Me.txtSupplyAltQty.TabIndex = 15
        Me.txtSupplyAltQty.TabStop = False
        Me.txtSupplyAltQty.Tag = "Decimal"
        '
        'chkSupplierInitiated
        '
        Me.chkSupplierInitiated.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSupplierInitiated.Location = New System.Drawing.Point(782, 184)
        Me.chkSupplierInitiated.Name = "chkSupplierInitiated"
        Me.chkSupplierInitiated.Size = New System.Drawing.Size(189, 20)
        Me.chkSupplierInitiated.TabIndex = 17
        Me.chkSupplierInitiated.Text = "Supplier initiated promotion"
        Me.chkSupplierInitiated.UseVisualStyleBackColor = True
        Me.chkSupplierInitiated.Visible = False
        '
        'txtDiscountPer
        '
        Me.txtDiscountPer.BackColor = System.Drawing.Color.LightYellow
        Me.txtDiscountPer.Location = New System.Drawing.Point(255, 211)
        Me.txtDiscountPer.MinLength = 0
        Me.txtDiscountPer.Name = "txtDiscountPer"
        Me.txtDiscountPer.ReadOnly = True
        Me.txtDiscountPer.Required = False
        Me.txtDiscountPer.Size = New System.Drawing.Size(71, 20)
        Me.txtDiscountPer.TabIndex = 10
        Me.txtDiscountPer.TabStop = False
        Me.txtDiscountPer.Tag = "Currency"
        '
        'txtSupplyAltPrice
        '
        Me.txtSupplyAltPrice.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltPrice.Location = New System.Drawing.Point(255, 185)
        Me.txtSupplyAltPrice.MinLength = 0
        Me.txtSupplyAltPrice.Name = "txtSupplyAltPrice"
        Me.txtSupplyAltPrice.ReadOnly = True
        Me.txtSupplyAltPrice.Required = False
        Me.txtSupplyAltPrice.Size = New System.Drawing.Size(71, 20)
        Me.txtSupplyAltPrice.TabIndex = 10
        Me.txtSupplyAltPrice.TabStop = False
        Me.txtSupplyAltPrice.Tag = "Currency"
        '
        'txtDiscount
        '
        Me.txtDiscount.BackColor = System.Drawing.Color.LightYellow
        Me.txtDiscount.Location = New System.Drawing.Point(195, 55)
        Me.txtDiscount.MinLength = 0
        Me.txtDiscount.Name = "txtDiscount"
        Me.txtDiscount.ReadOnly = True
        Me.txtDiscount.Required = False
        Me.txtDiscount.Size = New System.Drawing.Size(71, 20)
        Me.txtDiscount.TabIndex = 6
        Me.txtDiscount.TabStop = False
        Me.txtDiscount.Tag = "Currency"
        '
        'lblCreditClaim
        '
        Me.lblCreditClaim.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCreditClaim.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCreditClaim.Location = New System.Drawing.Point(703, 233)
        Me.lblCreditClaim.Name = "lblCreditClaim"
        Me.lblCreditClaim.Size = New System.Drawing.Size(73, 20)
        Me.lblCreditClaim.TabIndex = 21
        Me.lblCreditClaim.Text = "Credit Claim"
        Me.lblCreditClaim.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCreditClaim.Visible = False
        '
        'txtFreeQty
        '
        Me.txtFreeQty.Location = New System.Drawing.Point(116, 31)
        Me.txtFreeQty.MinLength = 0
        Me.txtFreeQty.Name = "txtFreeQty"
        Me.txtFreeQty.Required = False
        Me.txtFreeQty.Size = New System.Drawing.Size(71, 20)
        Me.txtFreeQty.TabIndex = 4
        Me.txtFreeQty.Tag = "Decimal"
        '
        'lblLeastvalue
        '
        Me.lblLeastvalue.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLeastvalue.Location = New System.Drawing.Point(198, 31)
        Me.lblLeastvalue.Name = "lblLeastvalue"
        Me.lblLeastvalue.Size = New System.Drawing.Size(191, 20)
        Me.lblLeastvalue.TabIndex = 5
        Me.lblLeastvalue.Text = "(Product with least $ value will apply)"
        Me.lblLeastvalue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSupplier
        '
        Me.lblSupplier.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSupplier.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSupplier.Location = New System.Drawing.Point(703, 207)
        Me.lblSupplier.Name = "lblSupplier"
        Me.lblSupplier.Size = New System.Drawing.Size(73, 20)
        Me.lblSupplier.TabIndex = 18
        Me.lblSupplier.Text = "Supplier"
        Me.lblSupplier.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblSupplier.Visible = False
        '
        'rdoSupplyAlt
        '
        Me.rdoSupplyAlt.Location = New System.Drawing.Point(12, 81)
        Me.rdoSupplyAlt.Name = "rdoSupplyAlt"
        Me.rdoSupplyAlt.Size = New System.Drawing.Size(276, 20)
        Me.rdoSupplyAlt.TabIndex = 2
        Me.rdoSupplyAlt.Text = "Supply alternative product at discount / free price"
        Me.rdoSupplyAlt.UseVisualStyleBackColor = True
        Me.rdoSupplyAlt.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'btnBrowseSupplyAltUOM
        '
        Me.btnBrowseSupplyAltUOM.Enabled = False
        Me.btnBrowseSupplyAltUOM.Location = New System.Drawing.Point(486, 185)
        Me.btnBrowseSupplyAltUOM.Name = "btnBrowseSupplyAltUOM"
        Me.btnBrowseSupplyAltUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseSupplyAltUOM.TabIndex = 13
        Me.btnBrowseSupplyAltUOM.Text = "..."
        Me.btnBrowseSupplyAltUOM.UseVisualStyleBackColor = True
        '
        'lblSupplyAltUOM
        '
        Me.lblSupplyAltUOM.Location = New System.Drawing.Point(328, 185)
        Me.lblSupplyAltUOM.Name = "lblSupplyAltUOM"
        Me.lblSupplyAltUOM.Size = New System.Drawing.Size(70, 20)
        Me.lblSupplyAltUOM.TabIndex = 11
        Me.lblSupplyAltUOM.Text = "UOM"
        Me.lblSupplyAltUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'rdoDiscount
        '
        Me.rdoDiscount.Location = New System.Drawing.Point(12, 55)
        Me.rdoDiscount.Name = "rdoDiscount"
        Me.rdoDiscount.Size = New System.Drawing.Size(162, 20)
        Me.rdoDiscount.TabIndex = 1
        Me.rdoDiscount.Text = "Discount per promotional unit"
        Me.rdoDiscount.UseVisualStyleBackColor = True
        Me.rdoDiscount.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'txtSupplyAltUOM
        '
        Me.txtSupplyAltUOM.AlwaysExactMatch = False
        Me.txtSupplyAltUOM.BackColor = System.Drawing.Color.LightYellow
        Me.txtSupplyAltUOM.BrowseButton = Me.btnBrowseSupplyAltUOM
        Me.txtSupplyAltUOM.BrowseButtonExist = True
        Me.txtSupplyAltUOM.Code = ""
        Me.txtSupplyAltUOM.Description = ""
        Me.txtSupplyAltUOM.DetailsObject = Nothing
        Me.txtSupplyAltUOM.DisableMoveToNextField = False
        Me.txtSupplyAltUOM.DoNotBrowseEmpty = False
        Me.txtSupplyAltUOM.ID = CType(0, Long)
        Me.txtSupplyAltUOM.ImageBrowseButton = Nothing
        Me.txtSupplyAltUOM.Location = New System.Drawing.Point(404, 185)
        Me.txtSupplyAltUOM.MenuName = "mnuProductUOM_Listbox"
        Me.txtSupplyAltUOM.MinLength = 0
        Me.txtSupplyAltUOM.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtSupplyAltUOM.Name = "txtSupplyAltUOM"
        Me.txtSupplyAltUOM.NumericValue = CType(0, Double)
        Me.txtSupplyAltUOM.ParamName = ""
        Me.txtSupplyAltUOM.ReadOnly = True
        Me.txtSupplyAltUOM.Required = False
        Me.txtSupplyAltUOM.SearchField1Value = ""
        Me.txtSupplyAltUOM.SearchField2Value = ""
        Me.txtSupplyAltUOM.ShowButtonTooltip = False
        Me.txtSupplyAltUOM.Size = New System.Drawing.Size(76, 20)
        Me.txtSupplyAltUOM.SuppressLookup = False
        Me.txtSupplyAltUOM.TabIndex = 12
        Me.txtSupplyAltUOM.TabStop = False
        '
        'lblFreeQty
        '
        Me.lblFreeQty.Location = New System.Drawing.Point(46, 31)
        Me.lblFreeQty.Name = "lblFreeQty"
        Me.lblFreeQty.Size = New System.Drawing.Size(64, 20)
        Me.lblFreeQty.TabIndex = 3
        Me.lblFreeQty.Text = "Qty"
        Me.lblFreeQty.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblSupplyAltQty
        '
        Me.lblSupplyAltQty.Location = New System.Drawing.Point(106, 236)
        Me.lblSupplyAltQty.Name = "lblSupplyAltQty"
        Me.lblSupplyAltQty.Size = New System.Drawing.Size(123, 20)
        Me.lblSupplyAltQty.TabIndex = 14
        Me.lblSupplyAltQty.Text = "Qty to apply"
        Me.lblSupplyAltQty.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'rdoSupplyFree
        '
        Me.rdoSupplyFree.Checked = True
        Me.rdoSupplyFree.Location = New System.Drawing.Point(12, 6)
        Me.rdoSupplyFree.Name = "rdoSupplyFree"
        Me.rdoSupplyFree.Size = New System.Drawing.Size(276, 20)
        Me.rdoSupplyFree.TabIndex = 0
        Me.rdoSupplyFree.TabStop = True
        Me.rdoSupplyFree.Text = "Supply qualifying product(s) free of charge"
        Me.rdoSupplyFree.UseVisualStyleBackColor = True
        Me.rdoSupplyFree.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnClear)
        Me.pnlExit.Controls.Add(Me.chkActive)
        Me.pnlExit.Controls.Add(Me.lblLastUpdatedDate)
        Me.pnlExit.Controls.Add(Me.lblLastUpdated)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 597)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(1079, 38)
        Me.pnlExit.TabIndex = 1
        '
        'btnClear
        '
        Me.btnClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClear.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(919, 6)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(72, 24)
        Me.btnClear.TabIndex = 2
        Me.btnClear.Text = "&Clear"
        '
        'chkActive
        '
        Me.chkActive.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(16, 6)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkActive.Size = New System.Drawing.Size(56, 24)
        Me.chkActive.TabIndex = 4
        Me.chkActive.TabStop = False
        Me.chkActive.Text = "Active"
        '
        'lblLastUpdatedDate
        '
        Me.lblLastUpdatedDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdatedDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdatedDate.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblLastUpdatedDate.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdatedDate.Location = New System.Drawing.Point(184, 6)
        Me.lblLastUpdatedDate.Name = "lblLastUpdatedDate"
        Me.lblLastUpdatedDate.Size = New System.Drawing.Size(184, 24)
        Me.lblLastUpdatedDate.TabIndex = 6
        Me.lblLastUpdatedDate.Tag = "DATE_AndTime"
        Me.lblLastUpdatedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLastUpdated
        '
        Me.lblLastUpdated.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblLastUpdated.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblLastUpdated.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblLastUpdated.Location = New System.Drawing.Point(88, 6)
        Me.lblLastUpdated.Name = "lblLastUpdated"
        Me.lblLastUpdated.Size = New System.Drawing.Size(72, 24)
        Me.lblLastUpdated.TabIndex = 5
        Me.lblLastUpdated.Text = "Last Updated"
        Me.lblLastUpdated.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(999, 6)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(839, 6)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 24)
        Me.btnSave.TabIndex = 1
        Me.btnSave.Text = "&Save"
        '
        'pnlProductSelection
        '
        Me.pnlProductSelection.Controls.Add(Me.rdoMultiple)
        Me.pnlProductSelection.Controls.Add(Me.rdoProductStyle)
        Me.pnlProductSelection.Controls.Add(Me.rdoProduct)
        Me.pnlProductSelection.Controls.Add(Me.rdoProductGroup)
        Me.pnlProductSelection.Controls.Add(Me.btnBrowseProductGroup)
        Me.pnlProductSelection.Controls.Add(Me.txtProductStyle)
        Me.pnlProductSelection.Controls.Add(Me.txtProduct)
        Me.pnlProductSelection.Controls.Add(Me.btnBrowseProductStyle)
        Me.pnlProductSelection.Controls.Add(Me.txtProductGroup)
        Me.pnlProductSelection.Controls.Add(Me.btnBrowseProduct)
        Me.pnlProductSelection.Location = New System.Drawing.Point(2, 169)
        Me.pnlProductSelection.Name = "pnlProductSelection"
        Me.pnlProductSelection.Size = New System.Drawing.Size(462, 78)
        Me.pnlProductSelection.TabIndex = 13
        '
        'rdoMultiple
        '
        Me.rdoMultiple.Location = New System.Drawing.Point(375, 2)
        Me.rdoMultiple.Name = "rdoMultiple"
        Me.rdoMultiple.Size = New System.Drawing.Size(84, 20)
        Me.rdoMultiple.TabIndex = 3
        Me.rdoMultiple.Text = "Multiple"
        Me.rdoMultiple.UseVisualStyleBackColor = True
        Me.rdoMultiple.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoProductStyle
        '
        Me.rdoProductStyle.Location = New System.Drawing.Point(6, 54)
        Me.rdoProductStyle.Name = "rdoProductStyle"
        Me.rdoProductStyle.Size = New System.Drawing.Size(105, 20)
        Me.rdoProductStyle.TabIndex = 7
        Me.rdoProductStyle.TabStop = True
        Me.rdoProductStyle.Text = "Product Style"
        Me.rdoProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoProductStyle.UseVisualStyleBackColor = True
        Me.rdoProductStyle.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'txtProductStyle
        '
        Me.txtProductStyle.AlwaysExactMatch = False
        Me.txtProductStyle.BackColor = System.Drawing.Color.LightYellow
        Me.txtProductStyle.BrowseButton = Me.btnBrowseProductStyle
        Me.txtProductStyle.BrowseButtonExist = True
        Me.txtProductStyle.Code = ""
        Me.txtProductStyle.Description = ""
        Me.txtProductStyle.DetailsObject = Nothing
        Me.txtProductStyle.DisableMoveToNextField = False
        Me.txtProductStyle.DoNotBrowseEmpty = False
        Me.txtProductStyle.ID = CType(0, Long)
        Me.txtProductStyle.ImageBrowseButton = Nothing
        Me.txtProductStyle.Location = New System.Drawing.Point(121, 54)
        Me.txtProductStyle.MenuName = "mnuIMS_ProductStyle_Listbox"
        Me.txtProductStyle.MinLength = 0
        Me.txtProductStyle.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProductStyle.Name = "txtProductStyle"
        Me.txtProductStyle.NumericValue = CType(0, Double)
        Me.txtProductStyle.ParamName = ""
        Me.txtProductStyle.Required = False
        Me.txtProductStyle.SearchField1Value = ""
        Me.txtProductStyle.SearchField2Value = ""
        Me.txtProductStyle.ShowButtonTooltip = False
        Me.txtProductStyle.Size = New System.Drawing.Size(219, 20)
        Me.txtProductStyle.SuppressLookup = False
        Me.txtProductStyle.TabIndex = 8
        '
        'btnBrowseProductStyle
        '
        Me.btnBrowseProductStyle.Enabled = False
        Me.btnBrowseProductStyle.Location = New System.Drawing.Point(346, 54)
        Me.btnBrowseProductStyle.Name = "btnBrowseProductStyle"
        Me.btnBrowseProductStyle.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProductStyle.TabIndex = 9
        Me.btnBrowseProductStyle.Text = "..."
        Me.btnBrowseProductStyle.UseVisualStyleBackColor = True
        '
        'pnlCustomerSelection
        '
        Me.pnlCustomerSelection.Controls.Add(Me.rdoMultiCustomer)
        Me.pnlCustomerSelection.Controls.Add(Me.rdoCustomer)
        Me.pnlCustomerSelection.Controls.Add(Me.rdoCustomerGroup)
        Me.pnlCustomerSelection.Controls.Add(Me.btnBrowseCustomerGroup)
        Me.pnlCustomerSelection.Controls.Add(Me.txtCustomer)
        Me.pnlCustomerSelection.Controls.Add(Me.txtCustomerGroup)
        Me.pnlCustomerSelection.Controls.Add(Me.btnBrowseCustomer)
        Me.pnlCustomerSelection.Location = New System.Drawing.Point(2, 109)
        Me.pnlCustomerSelection.Name = "pnlCustomerSelection"
        Me.pnlCustomerSelection.Size = New System.Drawing.Size(462, 51)
        Me.pnlCustomerSelection.TabIndex = 11
        '
        'rdoMultiCustomer
        '
        Me.rdoMultiCustomer.Location = New System.Drawing.Point(375, 3)
        Me.rdoMultiCustomer.Name = "rdoMultiCustomer"
        Me.rdoMultiCustomer.Size = New System.Drawing.Size(84, 20)
        Me.rdoMultiCustomer.TabIndex = 2
        Me.rdoMultiCustomer.Text = "Multiple"
        Me.rdoMultiCustomer.UseVisualStyleBackColor = True
        Me.rdoMultiCustomer.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'chkLimitRepeats
        '
        Me.chkLimitRepeats.Location = New System.Drawing.Point(48, 275)
        Me.chkLimitRepeats.Name = "chkLimitRepeats"
        Me.chkLimitRepeats.Size = New System.Drawing.Size(65, 20)
        Me.chkLimitRepeats.TabIndex = 20
        Me.chkLimitRepeats.Text = "Limit to"
        Me.chkLimitRepeats.UseVisualStyleBackColor = True
        '
        'grpProducts
        '
        Me.grpProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpProducts.Controls.Add(Me.grdProducts)
        Me.grpProducts.Location = New System.Drawing.Point(464, 168)
        Me.grpProducts.Name = "grpProducts"
        Me.grpProducts.Size = New System.Drawing.Size(580, 151)
        Me.grpProducts.TabIndex = 14
        Me.grpProducts.TabStop = False
        Me.grpProducts.Text = "Products / Groups"
        Me.grpProducts.Visible = False
        '
        'grdProducts
        '
        Me.grdProducts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdProducts.FieldCalculationObject = Nothing
        Me.grdProducts.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdProducts.GridColumnInfo = Nothing
        Me.grdProducts.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdProducts.Location = New System.Drawing.Point(10, 18)
        Me.grdProducts.MainView = Me.gdvProducts
        Me.grdProducts.Name = "grdProducts"
        Me.grdProducts.NextControl = Nothing
        Me.grdProducts.PreviousControl = Nothing
        Me.grdProducts.QueryObject = Nothing
        Me.grdProducts.ShowTopRow = CType(0, Long)
        Me.grdProducts.Size = New System.Drawing.Size(564, 127)
        Me.grdProducts.TabIndex = 0
        Me.grdProducts.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvProducts})
        '
        'gdvProducts
        '
        Me.gdvProducts.ActiveFilterEnabled = False
        Me.gdvProducts.AllowDetailRowResizing = True
        Me.gdvProducts.GridControl = Me.grdProducts
        Me.gdvProducts.GridInit = Nothing
        Me.gdvProducts.Name = "gdvProducts"
        Me.gdvProducts.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvProducts.OptionsCustomization.AllowFilter = False
        Me.gdvProducts.OptionsCustomization.AllowGroup = False
        Me.gdvProducts.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvProducts.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvProducts.OptionsNavigation.UseTabKey = False
        Me.gdvProducts.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvProducts.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvProducts.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvProducts.OptionsView.ShowGroupPanel = False
        Me.gdvProducts.OptionsView.ShowIndicator = False
        Me.gdvProducts.ShowBackColourOnSelectedRows = False
        '
        'grpCustExclusions
        '
        Me.grpCustExclusions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCustExclusions.Controls.Add(Me.grdCustExclusions)
        Me.grpCustExclusions.ForeColor = System.Drawing.Color.Red
        Me.grpCustExclusions.Location = New System.Drawing.Point(464, 9)
        Me.grpCustExclusions.Name = "grpCustExclusions"
        Me.grpCustExclusions.Size = New System.Drawing.Size(580, 148)
        Me.grpCustExclusions.TabIndex = 27
        Me.grpCustExclusions.TabStop = False
        Me.grpCustExclusions.Text = "Exclusions"
        Me.grpCustExclusions.Visible = False
        '
        'grdCustExclusions
        '
        Me.grdCustExclusions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdCustExclusions.FieldCalculationObject = Nothing
        Me.grdCustExclusions.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdCustExclusions.GridColumnInfo = Nothing
        Me.grdCustExclusions.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdCustExclusions.Location = New System.Drawing.Point(10, 18)
        Me.grdCustExclusions.MainView = Me.gdvCustExclusions
        Me.grdCustExclusions.Name = "grdCustExclusions"
        Me.grdCustExclusions.NextControl = Nothing
        Me.grdCustExclusions.PreviousControl = Nothing
        Me.grdCustExclusions.QueryObject = Nothing
        Me.grdCustExclusions.ShowTopRow = CType(0, Long)
        Me.grdCustExclusions.Size = New System.Drawing.Size(564, 124)
        Me.grdCustExclusions.TabIndex = 0
        Me.grdCustExclusions.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvCustExclusions})
        '
        'gdvCustExclusions
        '
        Me.gdvCustExclusions.ActiveFilterEnabled = False
        Me.gdvCustExclusions.AllowDetailRowResizing = True
        Me.gdvCustExclusions.GridControl = Me.grdCustExclusions
        Me.gdvCustExclusions.GridInit = Nothing
        Me.gdvCustExclusions.Name = "gdvCustExclusions"
        Me.gdvCustExclusions.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvCustExclusions.OptionsCustomization.AllowFilter = False
        Me.gdvCustExclusions.OptionsCustomization.AllowGroup = False
        Me.gdvCustExclusions.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvCustExclusions.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvCustExclusions.OptionsNavigation.UseTabKey = False
        Me.gdvCustExclusions.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvCustExclusions.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvCustExclusions.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvCustExclusions.OptionsView.ShowGroupPanel = False
        Me.gdvCustExclusions.OptionsView.ShowIndicator = False
        Me.gdvCustExclusions.ShowBackColourOnSelectedRows = False
        '
        'chkRestrictWarehouse
        '
        Me.chkRestrictWarehouse.Location = New System.Drawing.Point(48, 300)
        Me.chkRestrictWarehouse.Name = "chkRestrictWarehouse"
        Me.chkRestrictWarehouse.Size = New System.Drawing.Size(189, 20)
        Me.chkRestrictWarehouse.TabIndex = 23
        Me.chkRestrictWarehouse.Text = "Valid for single warehouse only"
        Me.chkRestrictWarehouse.UseVisualStyleBackColor = True
        '
        'txtCode
        '
        Me.txtCode.AlwaysExactMatch = False
        Me.txtCode.BrowseButton = Me.btnBrowseCode
        Me.txtCode.BrowseButtonExist = True
        Me.txtCode.Code = ""
        Me.txtCode.Description = ""
        Me.txtCode.DetailsObject = Nothing
        Me.txtCode.DisableMoveToNextField = False
        Me.txtCode.DoNotBrowseEmpty = False
        Me.txtCode.ID = CType(0, Long)
        Me.txtCode.ImageBrowseButton = Nothing
        Me.txtCode.Location = New System.Drawing.Point(123, 9)
        Me.txtCode.MenuName = "mnuPromotionPricing_Listbox"
        Me.txtCode.MinLength = 0
        Me.txtCode.Mode = ICS_DX_Controls.DisplayMode.Numeric
        Me.txtCode.Name = "txtCode"
        Me.txtCode.NumericValue = CType(0, Double)
        Me.txtCode.ParamName = ""
        Me.txtCode.Required = False
        Me.txtCode.SearchField1Value = ""
        Me.txtCode.SearchField2Value = ""
        Me.txtCode.ShowButtonTooltip = False
        Me.txtCode.Size = New System.Drawing.Size(124, 20)
        Me.txtCode.SuppressLookup = False
        Me.txtCode.TabIndex = 1
        '
        'btnBrowseCode
        '
        Me.btnBrowseCode.Location = New System.Drawing.Point(253, 9)
        Me.btnBrowseCode.Name = "btnBrowseCode"
        Me.btnBrowseCode.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCode.TabIndex = 2
        Me.btnBrowseCode.Text = "..."
        Me.btnBrowseCode.UseVisualStyleBackColor = True
        '
        'lblCode
        '
        Me.lblCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCode.Location = New System.Drawing.Point(6, 9)
        Me.lblCode.Name = "lblCode"
        Me.lblCode.Size = New System.Drawing.Size(108, 20)
        Me.lblCode.TabIndex = 0
        Me.lblCode.Text = "Code"
        Me.lblCode.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtEndDate
        '
        Me.txtEndDate.Location = New System.Drawing.Point(164, 84)
        Me.txtEndDate.MinLength = 0
        Me.txtEndDate.Name = "txtEndDate"
        Me.txtEndDate.Required = False
        Me.txtEndDate.Size = New System.Drawing.Size(100, 20)
        Me.txtEndDate.TabIndex = 10
        Me.txtEndDate.Tag = "DATE_Medium"
        Me.txtEndDate.Visible = False
        '
        'txtEffectiveDate
        '
        Me.txtEffectiveDate.Location = New System.Drawing.Point(168, 58)
        Me.txtEffectiveDate.MinLength = 0
        Me.txtEffectiveDate.Name = "txtEffectiveDate"
        Me.txtEffectiveDate.Required = False
        Me.txtEffectiveDate.Size = New System.Drawing.Size(100, 20)
        Me.txtEffectiveDate.TabIndex = 7
        Me.txtEffectiveDate.Tag = "DATE_Medium"
        Me.txtEffectiveDate.Visible = False
        '
        'pnlCreditorSelection
        '
        Me.pnlCreditorSelection.Controls.Add(Me.rdoCreditor)
        Me.pnlCreditorSelection.Controls.Add(Me.rdoCreditorGroup)
        Me.pnlCreditorSelection.Controls.Add(Me.btnBrowseCreditorGroup)
        Me.pnlCreditorSelection.Controls.Add(Me.txtCreditor)
        Me.pnlCreditorSelection.Controls.Add(Me.txtCreditorGroup)
        Me.pnlCreditorSelection.Controls.Add(Me.btnBrowseCreditor)
        Me.pnlCreditorSelection.Location = New System.Drawing.Point(25, 109)
        Me.pnlCreditorSelection.Name = "pnlCreditorSelection"
        Me.pnlCreditorSelection.Size = New System.Drawing.Size(388, 51)
        Me.pnlCreditorSelection.TabIndex = 11
        Me.pnlCreditorSelection.Visible = False
        '
        'rdoCreditor
        '
        Me.rdoCreditor.Checked = True
        Me.rdoCreditor.Location = New System.Drawing.Point(7, 28)
        Me.rdoCreditor.Name = "rdoCreditor"
        Me.rdoCreditor.Size = New System.Drawing.Size(108, 20)
        Me.rdoCreditor.TabIndex = 1
        Me.rdoCreditor.TabStop = True
        Me.rdoCreditor.Text = "Creditor"
        Me.rdoCreditor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoCreditor.UseVisualStyleBackColor = True
        Me.rdoCreditor.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoCreditorGroup
        '
        Me.rdoCreditorGroup.Location = New System.Drawing.Point(7, 3)
        Me.rdoCreditorGroup.Name = "rdoCreditorGroup"
        Me.rdoCreditorGroup.Size = New System.Drawing.Size(108, 20)
        Me.rdoCreditorGroup.TabIndex = 0
        Me.rdoCreditorGroup.Text = "Creditor Group"
        Me.rdoCreditorGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoCreditorGroup.UseVisualStyleBackColor = True
        Me.rdoCreditorGroup.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'btnBrowseCreditorGroup
        '
        Me.btnBrowseCreditorGroup.Enabled = False
        Me.btnBrowseCreditorGroup.Location = New System.Drawing.Point(346, 3)
        Me.btnBrowseCreditorGroup.Name = "btnBrowseCreditorGroup"
        Me.btnBrowseCreditorGroup.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseCreditorGroup.TabIndex = 3
        Me.btnBrowseCreditorGroup.Text = "..."
        Me.btnBrowseCreditorGroup.UseVisualStyleBackColor = True
        '
        'txtCreditor
        '
        Me.txtCreditor.AlwaysExactMatch = False
        Me.txtCreditor.BrowseButton = Me.btnBrowseCreditor
        Me.txtCreditor.BrowseButtonExist = True
        Me.txtCreditor.Code = ""
        Me.txtCreditor.Description = ""
        Me.txtCreditor.DetailsObject = Nothing
        Me.txtCreditor.DisableMoveToNextField = False
        Me.txtCreditor.DoNotBrowseEmpty = False
        Me.txtCreditor.ID = CType(0, Long)
        Me.txtCreditor.ImageBrowseButton = Nothing
        Me.txtCreditor.Location = New System.Drawing.Point(121, 28)
        Me.txtCreditor.MenuName = "mnuCreditor_Listbox"
        Me.txtCreditor.MinLength = 0
        Me.txtCreditor.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtCreditor.Name = "txtCreditor"
        Me.txtCreditor.NumericValue = CType(0, Double)
        Me.txtCreditor.ParamName = ""
        Me.txtCreditor.Required = False
        Me.txtCreditor.SearchField1Value = ""
        Me.txtCreditor.SearchField2Value = ""
        Me.txtCreditor.ShowButtonTooltip = False
        Me.txtCreditor.Size = New System.Drawing.Size(219, 20)
        Me.txtCreditor.SuppressLookup = False
        Me.txtCreditor.TabIndex = 4
        '
        'btnBrowseCreditor
        '
        Me.btnBrowseCreditor.Location = New System.Drawing.Point(346, 28)
        Me.btnBrowseCreditor.Name = "btnBrowseCreditor"
        Me.btnBrowseCreditor.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseCreditor.TabIndex = 5
        Me.btnBrowseCreditor.Text = "..."
        Me.btnBrowseCreditor.UseVisualStyleBackColor = True
        '
        'txtCreditorGroup
        '
        Me.txtCreditorGroup.AlwaysExactMatch = False
        Me.txtCreditorGroup.BackColor = System.Drawing.Color.LightYellow
        Me.txtCreditorGroup.BrowseButton = Me.btnBrowseCreditorGroup
        Me.txtCreditorGroup.BrowseButtonExist = True
        Me.txtCreditorGroup.Code = ""
        Me.txtCreditorGroup.Description = ""
        Me.txtCreditorGroup.DetailsObject = Nothing
        Me.txtCreditorGroup.DisableMoveToNextField = False
        Me.txtCreditorGroup.DoNotBrowseEmpty = False
        Me.txtCreditorGroup.ID = CType(0, Long)
        Me.txtCreditorGroup.ImageBrowseButton = Nothing
        Me.txtCreditorGroup.Location = New System.Drawing.Point(121, 3)
        Me.txtCreditorGroup.MenuName = ""
        Me.txtCreditorGroup.MinLength = 0
        Me.txtCreditorGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtCreditorGroup.Name = "txtCreditorGroup"
        Me.txtCreditorGroup.NumericValue = CType(0, Double)
        Me.txtCreditorGroup.ParamName = "CREDITOR_GROUP"
        Me.txtCreditorGroup.ReadOnly = True
        Me.txtCreditorGroup.Required = False
        Me.txtCreditorGroup.SearchField1Value = ""
        Me.txtCreditorGroup.SearchField2Value = ""
        Me.txtCreditorGroup.ShowButtonTooltip = False
        Me.txtCreditorGroup.Size = New System.Drawing.Size(219, 20)
        Me.txtCreditorGroup.SuppressLookup = False
        Me.txtCreditorGroup.TabIndex = 2
        '
        'grpCustomers
        '
        Me.grpCustomers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpCustomers.Controls.Add(Me.grdCustomers)
        Me.grpCustomers.Location = New System.Drawing.Point(423, 47)
        Me.grpCustomers.Name = "grpCustomers"
        Me.grpCustomers.Size = New System.Drawing.Size(580, 148)
        Me.grpCustomers.TabIndex = 12
        Me.grpCustomers.TabStop = False
        Me.grpCustomers.Text = "Customers / Groups"
        Me.grpCustomers.Visible = False
        '
        'grdCustomers
        '
        Me.grdCustomers.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdCustomers.FieldCalculationObject = Nothing
        Me.grdCustomers.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdCustomers.GridColumnInfo = Nothing
        Me.grdCustomers.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdCustomers.Location = New System.Drawing.Point(10, 18)
        Me.grdCustomers.MainView = Me.gdvCustomers
        Me.grdCustomers.Name = "grdCustomers"
        Me.grdCustomers.NextControl = Nothing
        Me.grdCustomers.PreviousControl = Nothing
        Me.grdCustomers.QueryObject = Nothing
        Me.grdCustomers.ShowTopRow = CType(0, Long)
        Me.grdCustomers.Size = New System.Drawing.Size(564, 124)
        Me.grdCustomers.TabIndex = 0
        Me.grdCustomers.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvCustomers})
        '
        'gdvCustomers
        '
        Me.gdvCustomers.ActiveFilterEnabled = False
        Me.gdvCustomers.AllowDetailRowResizing = True
        Me.gdvCustomers.GridControl = Me.grdCustomers
        Me.gdvCustomers.GridInit = Nothing
        Me.gdvCustomers.Name = "gdvCustomers"
        Me.gdvCustomers.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvCustomers.OptionsCustomization.AllowFilter = False
        Me.gdvCustomers.OptionsCustomization.AllowGroup = False
        Me.gdvCustomers.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvCustomers.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvCustomers.OptionsNavigation.UseTabKey = False
        Me.gdvCustomers.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvCustomers.OptionsSelection.EnableAppearanceFocusedRow = False
        Me.gdvCustomers.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvCustomers.OptionsView.ShowGroupPanel = False
        Me.gdvCustomers.OptionsView.ShowIndicator = False
        Me.gdvCustomers.ShowBackColourOnSelectedRows = False
        '
        'rdoAllProducts
        '
        Me.rdoAllProducts.Location = New System.Drawing.Point(268, 292)
        Me.rdoAllProducts.Name = "rdoAllProducts"
        Me.rdoAllProducts.Size = New System.Drawing.Size(106, 20)
        Me.rdoAllProducts.TabIndex = 28
        Me.rdoAllProducts.Text = "All Products"
        Me.rdoAllProducts.UseVisualStyleBackColor = True
        Me.rdoAllProducts.Visible = False
        Me.rdoAllProducts.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoAnyProducts
        '
        Me.rdoAnyProducts.Checked = True
        Me.rdoAnyProducts.Location = New System.Drawing.Point(10, 289)
        Me.rdoAnyProducts.Name = "rdoAnyProducts"
        Me.rdoAnyProducts.Size = New System.Drawing.Size(139, 20)
        Me.rdoAnyProducts.TabIndex = 28
        Me.rdoAnyProducts.TabStop = True
        Me.rdoAnyProducts.Text = "Any Products Totalling:"
        Me.rdoAnyProducts.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoAnyProducts.UseVisualStyleBackColor = True
        Me.rdoAnyProducts.Visible = False
        Me.rdoAnyProducts.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'tabDetails
        '
        Me.tabDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabDetails.Controls.Add(Me.tabQualifying)
        Me.tabDetails.Controls.Add(Me.tabDiscount)
        Me.tabDetails.Location = New System.Drawing.Point(6, 9)
        Me.tabDetails.Name = "tabDetails"
        Me.tabDetails.SelectedIndex = 0
        Me.tabDetails.Size = New System.Drawing.Size(1065, 582)
        Me.tabDetails.TabIndex = 0
        '
        'tabQualifying
        '
        Me.tabQualifying.Controls.Add(Me.grpProducts)
        Me.tabQualifying.Controls.Add(Me.lblCode)
        Me.tabQualifying.Controls.Add(Me.grpCustExclusions)
        Me.tabQualifying.Controls.Add(Me.chkRestrictWarehouse)
        Me.tabQualifying.Controls.Add(Me.rdoAllProducts)
        Me.tabQualifying.Controls.Add(Me.chkLimitRepeats)
        Me.tabQualifying.Controls.Add(Me.grpCustomers)
        Me.tabQualifying.Controls.Add(Me.pnlCustomerSelection)
        Me.tabQualifying.Controls.Add(Me.pnlCreditorSelection)
        Me.tabQualifying.Controls.Add(Me.txtCode)
        Me.tabQualifying.Controls.Add(Me.txtEffectiveDate)
        Me.tabQualifying.Controls.Add(Me.pnlProductSelection)
        Me.tabQualifying.Controls.Add(Me.txtEndDate)
        Me.tabQualifying.Controls.Add(Me.btnBrowseCode)
        Me.tabQualifying.Controls.Add(Me.lblWarehouse)
        Me.tabQualifying.Controls.Add(Me.txtRepeatLimit)
        Me.tabQualifying.Controls.Add(Me.txtWarehouse)
        Me.tabQualifying.Controls.Add(Me.lblRepeatsPerSale)
        Me.tabQualifying.Controls.Add(Me.btnBrowseWarehouse)
        Me.tabQualifying.Controls.Add(Me.txtSalesQty)
        Me.tabQualifying.Controls.Add(Me.lblEffectiveDate)
        Me.tabQualifying.Controls.Add(Me.lblSalesQty)
        Me.tabQualifying.Controls.Add(Me.dtpEffectiveDate)
        Me.tabQualifying.Controls.Add(Me.btnBrowseSalesUOM)
        Me.tabQualifying.Controls.Add(Me.lblEndDate)
        Me.tabQualifying.Controls.Add(Me.lblSalesUOM)
        Me.tabQualifying.Controls.Add(Me.lblDescription)
        Me.tabQualifying.Controls.Add(Me.txtSalesUOM)
        Me.tabQualifying.Controls.Add(Me.dtpEndDate)
        Me.tabQualifying.Controls.Add(Me.txtDescription)
        Me.tabQualifying.Controls.Add(Me.rdoAnyProducts)
        Me.tabQualifying.Location = New System.Drawing.Point(4, 22)
        Me.tabQualifying.Name = "tabQualifying"
        Me.tabQualifying.Padding = New System.Windows.Forms.Padding(3)
        Me.tabQualifying.Size = New System.Drawing.Size(1057, 556)
        Me.tabQualifying.TabIndex = 0
        Me.tabQualifying.Text = "Qualifying Conditions"
        Me.tabQualifying.UseVisualStyleBackColor = True
        '
        'tabDiscount
        '
        Me.tabDiscount.Controls.Add(Me.lblPercentage)
        Me.tabDiscount.Controls.Add(Me.lblDollar)
        Me.tabDiscount.Controls.Add(Me.pnlDiscountPer)
        Me.tabDiscount.Controls.Add(Me.pnlSupplyAltDiscountPer)
        Me.tabDiscount.Controls.Add(Me.rdoSupplyFree)
        Me.tabDiscount.Controls.Add(Me.Panel1)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltQty)
        Me.tabDiscount.Controls.Add(Me.txtCreditClaim)
        Me.tabDiscount.Controls.Add(Me.lblFreeQty)
        Me.tabDiscount.Controls.Add(Me.grpAltProducts)
        Me.tabDiscount.Controls.Add(Me.txtSupplyAltUOM)
        Me.tabDiscount.Controls.Add(Me.txtSupplier)
        Me.tabDiscount.Controls.Add(Me.rdoDiscount)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltAmount)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltUOM)
        Me.tabDiscount.Controls.Add(Me.lblSupplyAltPerc)
        Me.tabDiscount.Controls.Add(Me.btnBrowseSupplyAltUOM)
        Me.tabDiscount.Controls.Add(Me.rdoSupplyAlt)
        Me.tabDiscount.Controls.Add(Me.btnViewCreditClaim)
        Me.tabDiscount.Controls.Add(Me.lblSupplier)
        Me.tabDiscount.Controls.Add(Me.pnlAltProductSelection)
        Me.tabDiscount.Controls.Add(Me.lblLeastvalue)
        Me.tabDiscount.Controls.Add(Me.btnBrowseSupplier)
        Me.tabDiscount.Controls.Add(Me.txtFreeQty)
        Me.tabDiscount.Controls.Add(Me.txtSupplyAltQty)
        Me.tabDiscount.Controls.Add(Me.lblCreditClaim)
        Me.tabDiscount.Controls.Add(Me.chkSupplierInitiated)
        Me.tabDiscount.Controls.Add(Me.txtDiscount)
        Me.tabDiscount.Controls.Add(Me.txtDiscountPer)
        Me.tabDiscount.Controls.Add(Me.txtSupplyAltPrice)
        Me.tabDiscount.Location = New System.Drawing.Point(4, 22)
        Me.tabDiscount.Name = "tabDiscount"
        Me.tabDiscount.Padding = New System.Windows.Forms.Padding(3)
        Me.tabDiscount.Size = New System.Drawing.Size(1057, 556)
        Me.tabDiscount.TabIndex = 1
        Me.tabDiscount.Text = "Discount Details"
        Me.tabDiscount.UseVisualStyleBackColor = True
        '
        'lblPercentage
        '
        Me.lblPercentage.AutoSize = True
        Me.lblPercentage.Location = New System.Drawing.Point(271, 59)
        Me.lblPercentage.Name = "lblPercentage"
        Me.lblPercentage.Size = New System.Drawing.Size(15, 13)
        Me.lblPercentage.TabIndex = 27
        Me.lblPercentage.Text = "%"
        Me.lblPercentage.Visible = False
        '
        'pnlDiscountPer
        '
        Me.pnlDiscountPer.Controls.Add(Me.rdoPercentage)
        Me.pnlDiscountPer.Controls.Add(Me.rdoAmount)
        Me.pnlDiscountPer.Location = New System.Drawing.Point(292, 53)
        Me.pnlDiscountPer.Name = "pnlDiscountPer"
        Me.pnlDiscountPer.Size = New System.Drawing.Size(171, 24)
        Me.pnlDiscountPer.TabIndex = 26
        '
        'rdoPercentage
        '
        Me.rdoPercentage.Location = New System.Drawing.Point(80, 1)
        Me.rdoPercentage.Name = "rdoPercentage"
        Me.rdoPercentage.Size = New System.Drawing.Size(82, 20)
        Me.rdoPercentage.TabIndex = 1
        Me.rdoPercentage.Text = "Percentage"
        Me.rdoPercentage.UseVisualStyleBackColor = True
        Me.rdoPercentage.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoAmount
        '
        Me.rdoAmount.Checked = True
        Me.rdoAmount.Location = New System.Drawing.Point(7, 1)
        Me.rdoAmount.Name = "rdoAmount"
        Me.rdoAmount.Size = New System.Drawing.Size(67, 20)
        Me.rdoAmount.TabIndex = 0
        Me.rdoAmount.TabStop = True
        Me.rdoAmount.Text = "Amount"
        Me.rdoAmount.UseVisualStyleBackColor = True
        Me.rdoAmount.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'frmPromotionPrice
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(1079, 635)
        Me.Controls.Add(Me.tabDetails)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(1095, 673)
        Me.Name = "frmPromotionPrice"
        Me.Text = "Promotion Price"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlSupplyAltDiscountPer.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.grpAltProducts.ResumeLayout(False)
        CType(Me.grdDiscountProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvDiscountProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlAltProductSelection.ResumeLayout(False)
        Me.pnlAltProductSelection.PerformLayout()
        Me.pnlExit.ResumeLayout(False)
        Me.pnlProductSelection.ResumeLayout(False)
        Me.pnlProductSelection.PerformLayout()
        Me.pnlCustomerSelection.ResumeLayout(False)
        Me.pnlCustomerSelection.PerformLayout()
        Me.grpProducts.ResumeLayout(False)
        CType(Me.grdProducts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvProducts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpCustExclusions.ResumeLayout(False)
        CType(Me.grdCustExclusions, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvCustExclusions, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlCreditorSelection.ResumeLayout(False)
        Me.pnlCreditorSelection.PerformLayout()
        Me.grpCustomers.ResumeLayout(False)
        CType(Me.grdCustomers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvCustomers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tabDetails.ResumeLayout(False)
        Me.tabQualifying.ResumeLayout(False)
        Me.tabQualifying.PerformLayout()
        Me.tabDiscount.ResumeLayout(False)
        Me.tabDiscount.PerformLayout()
        Me.pnlDiscountPer.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
