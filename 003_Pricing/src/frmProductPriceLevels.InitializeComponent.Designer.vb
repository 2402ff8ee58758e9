Namespace Pricing
Partial Class frmProductPriceLevels
    Inherits ICS_DX_Controls.ICS_DX_Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProductPriceLevels))
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.pnlLegendStyle = New ICS_DX_Controls.ICS_DX_Panel()
        Me.lblLegendStyle = New ICS_DX_Controls.ICS_DX_Label()
        Me.chkActive = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.btnPrint = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExport = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.frmProgress = New AdvancedTextBox.frmProgressBar()
        Me.chkSelectAll = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkUnselectAll = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.dtpEffectiveDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtProductGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProdGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblProdGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnListProducts = New ICS_DX_Controls.ICS_DX_Button()
        Me.picHandPointer = New ICS_DX_Controls.ICS_DX_Picturebox()
        Me.tmrHandPointer = New System.Windows.Forms.Timer(Me.components)
        Me.cmbRoundToNoOfDecimal = New ICS_DX_Controls.ICS_DX_Combobox()
        Me.lblRoundResult = New ICS_DX_Controls.ICS_DX_Label()
        Me.grbMethod = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.chkPriceByProductStyle = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkApplyGridPct = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkRounding = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.btnPreviewResult = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtAmount = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.rdoSetAmountTo = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoDecreaseBy = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoIncreaseBy = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.pnlType = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoDollars = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoPercents = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.grdPriceLevelSelect = New ICSGrid.XtraDBGrid()
        Me.gdvPriceLevelSelect = New ICSGrid.XtraDBGridView()
        Me.txtReportGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseReportGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblReportGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProductStyle = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblProductStyle = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtProductStyle = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.pnlTop = New ICS_DX_Controls.ICS_DX_Panel()
        Me.splLeft = New ICS_DX_Controls.ICS_DX_Splitter()
        Me.splRight = New ICS_DX_Controls.ICS_DX_Splitter()
        Me.grdPriceLevel = New ICSGrid.XtraDBGrid()
        Me.gdvPriceLevel = New ICSGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout()
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbMethod.SuspendLayout()
        Me.pnlType.SuspendLayout()
        CType(Me.grdPriceLevelSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPriceLevelSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTop.SuspendLayout()
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(774, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.pnlLegendStyle)
        Me.pnlExit.Controls.Add(Me.lblLegendStyle)
        Me.pnlExit.Controls.Add(Me.chkActive)
        Me.pnlExit.Controls.Add(Me.btnPrint)
        Me.pnlExit.Controls.Add(Me.btnExport)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Controls.Add(Me.frmProgress)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 504)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(1099, 40)
        Me.pnlExit.TabIndex = 20
        '
        'pnlLegendStyle
        '
        Me.pnlLegendStyle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlLegendStyle.BackColor = System.Drawing.Color.Beige
        Me.pnlLegendStyle.Location = New System.Drawing.Point(641, 9)
        Me.pnlLegendStyle.Name = "pnlLegendStyle"
        Me.pnlLegendStyle.Size = New System.Drawing.Size(22, 22)
        Me.pnlLegendStyle.TabIndex = 14
        Me.pnlLegendStyle.Visible = False
        '
        'lblLegendStyle
        '
        Me.lblLegendStyle.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLegendStyle.Location = New System.Drawing.Point(669, 9)
        Me.lblLegendStyle.Name = "lblLegendStyle"
        Me.lblLegendStyle.Size = New System.Drawing.Size(98, 22)
        Me.lblLegendStyle.TabIndex = 15
        Me.lblLegendStyle.Text = "Product Style"
        Me.lblLegendStyle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblLegendStyle.Visible = False
        '
        'chkActive
        '
        Me.chkActive.Checked = True
        Me.chkActive.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkActive.Location = New System.Drawing.Point(5, 8)
        Me.chkActive.Name = "chkActive"
        Me.chkActive.Size = New System.Drawing.Size(91, 24)
        Me.chkActive.TabIndex = 10
        Me.chkActive.Text = "Active Only"
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrint.Location = New System.Drawing.Point(938, 8)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 24)
        Me.btnPrint.TabIndex = 2
        Me.btnPrint.Text = "&Print"
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExport.Location = New System.Drawing.Point(856, 8)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(76, 24)
        Me.btnExport.TabIndex = 1
        Me.btnExport.Text = "&Export"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(1020, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'frmProgress
        '
        Me.frmProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmProgress.ClientSize = New System.Drawing.Size(535, 32)
        Me.frmProgress.ControlBox = False
        Me.frmProgress.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.frmProgress.LabelAlignment = AdvancedTextBox.EnumLabelAlignment.Left
        Me.frmProgress.LabelWidth = 60
        Me.frmProgress.Location = New System.Drawing.Point(97, 8)
        Me.frmProgress.MinimumSize = New System.Drawing.Size(105, 32)
        Me.frmProgress.Name = "frmProgress"
        Me.frmProgress.ProgressBarMaximum = 100
        Me.frmProgress.ProgressBarMinimum = 0
        Me.frmProgress.ProgressBarValue = 0
        Me.frmProgress.TabStop = False
        Me.frmProgress.Text = "frmProgressBar"
        Me.frmProgress.Visible = False
        '
        'chkSelectAll
        '
        Me.chkSelectAll.Location = New System.Drawing.Point(388, 52)
        Me.chkSelectAll.Name = "chkSelectAll"
        Me.chkSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkSelectAll.Size = New System.Drawing.Size(98, 16)
        Me.chkSelectAll.TabIndex = 8
        Me.chkSelectAll.Text = "Select All"
        '
        'chkUnselectAll
        '
        Me.chkUnselectAll.Location = New System.Drawing.Point(388, 68)
        Me.chkUnselectAll.Name = "chkUnselectAll"
        Me.chkUnselectAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkUnselectAll.Size = New System.Drawing.Size(98, 16)
        Me.chkUnselectAll.TabIndex = 9
        Me.chkUnselectAll.Text = "Unselect All"
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(97, 116)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(143, 20)
        Me.dtpEffectiveDate.TabIndex = 16
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(8, 116)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(81, 20)
        Me.lblEffectiveDate.TabIndex = 15
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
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
        Me.txtProduct.Location = New System.Drawing.Point(97, 28)
        Me.txtProduct.MaxLength = 20
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.MinLength = 0
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0.0R
        Me.txtProduct.ParamName = ""
        Me.txtProduct.Required = False
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.ShowButtonTooltip = False
        Me.txtProduct.ShowTextBoxTooltip = True
        Me.txtProduct.Size = New System.Drawing.Size(116, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 4
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(217, 28)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 5
        Me.btnBrowseProduct.Text = "..."
        '
        'lblProduct
        '
        Me.lblProduct.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProduct.Location = New System.Drawing.Point(8, 28)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(81, 20)
        Me.lblProduct.TabIndex = 3
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProductGroup
        '
        Me.txtProductGroup.AlwaysExactMatch = False
        Me.txtProductGroup.BrowseButton = Me.btnBrowseProdGroup
        Me.txtProductGroup.BrowseButtonExist = True
        Me.txtProductGroup.Code = ""
        Me.txtProductGroup.Description = ""
        Me.txtProductGroup.DetailsObject = Nothing
        Me.txtProductGroup.DisableMoveToNextField = False
        Me.txtProductGroup.DoNotBrowseEmpty = False
        Me.txtProductGroup.ID = CType(0, Long)
        Me.txtProductGroup.ImageBrowseButton = Nothing
        Me.txtProductGroup.Location = New System.Drawing.Point(97, 6)
        Me.txtProductGroup.MaxLength = 20
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.MinLength = 0
        Me.txtProductGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = 0.0R
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.Required = False
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.ShowButtonTooltip = False
        Me.txtProductGroup.ShowTextBoxTooltip = True
        Me.txtProductGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 1
        '
        'btnBrowseProdGroup
        '
        Me.btnBrowseProdGroup.Location = New System.Drawing.Point(217, 6)
        Me.btnBrowseProdGroup.Name = "btnBrowseProdGroup"
        Me.btnBrowseProdGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProdGroup.TabIndex = 2
        Me.btnBrowseProdGroup.Text = "..."
        '
        'lblProdGroup
        '
        Me.lblProdGroup.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdGroup.Location = New System.Drawing.Point(8, 6)
        Me.lblProdGroup.Name = "lblProdGroup"
        Me.lblProdGroup.Size = New System.Drawing.Size(81, 20)
        Me.lblProdGroup.TabIndex = 0
        Me.lblProdGroup.Text = "Product Group"
        Me.lblProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnListProducts
        '
        Me.btnListProducts.Location = New System.Drawing.Point(97, 141)
        Me.btnListProducts.Name = "btnListProducts"
        Me.btnListProducts.Size = New System.Drawing.Size(97, 24)
        Me.btnListProducts.TabIndex = 17
        Me.btnListProducts.Text = "&List Products"
        '
        'picHandPointer
        '
        Me.picHandPointer.Image = CType(resources.GetObject("picHandPointer.Image"), System.Drawing.Image)
        Me.picHandPointer.Location = New System.Drawing.Point(202, 144)
        Me.picHandPointer.Name = "picHandPointer"
        Me.picHandPointer.Size = New System.Drawing.Size(28, 16)
        Me.picHandPointer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picHandPointer.TabIndex = 52
        Me.picHandPointer.TabStop = False
        Me.picHandPointer.Visible = False
        '
        'tmrHandPointer
        '
        Me.tmrHandPointer.Interval = 75
        '
        'cmbRoundToNoOfDecimal
        '
        Me.cmbRoundToNoOfDecimal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRoundToNoOfDecimal.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        Me.cmbRoundToNoOfDecimal.Location = New System.Drawing.Point(158, 118)
        Me.cmbRoundToNoOfDecimal.MaxDropDownItems = 7
        Me.cmbRoundToNoOfDecimal.Name = "cmbRoundToNoOfDecimal"
        Me.cmbRoundToNoOfDecimal.Size = New System.Drawing.Size(48, 21)
        Me.cmbRoundToNoOfDecimal.TabIndex = 6
        '
        'lblRoundResult
        '
        Me.lblRoundResult.Location = New System.Drawing.Point(3, 119)
        Me.lblRoundResult.Name = "lblRoundResult"
        Me.lblRoundResult.Size = New System.Drawing.Size(146, 19)
        Me.lblRoundResult.TabIndex = 5
        Me.lblRoundResult.Text = "Round results to precision"
        Me.lblRoundResult.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grbMethod
        '
        Me.grbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbMethod.Controls.Add(Me.chkPriceByProductStyle)
        Me.grbMethod.Controls.Add(Me.chkApplyGridPct)
        Me.grbMethod.Controls.Add(Me.chkRounding)
        Me.grbMethod.Controls.Add(Me.btnPreviewResult)
        Me.grbMethod.Controls.Add(Me.txtAmount)
        Me.grbMethod.Controls.Add(Me.rdoSetAmountTo)
        Me.grbMethod.Controls.Add(Me.rdoDecreaseBy)
        Me.grbMethod.Controls.Add(Me.rdoIncreaseBy)
        Me.grbMethod.Controls.Add(Me.pnlType)
        Me.grbMethod.Controls.Add(Me.cmbRoundToNoOfDecimal)
        Me.grbMethod.Controls.Add(Me.lblRoundResult)
        Me.grbMethod.Controls.Add(Me.chkSelectAll)
        Me.grbMethod.Controls.Add(Me.chkUnselectAll)
        Me.grbMethod.Location = New System.Drawing.Point(252, 5)
        Me.grbMethod.Name = "grbMethod"
        Me.grbMethod.Size = New System.Drawing.Size(835, 149)
        Me.grbMethod.TabIndex = 18
        Me.grbMethod.TabStop = False
        Me.grbMethod.Text = "Method"
        '
        'chkPriceByProductStyle
        '
        Me.chkPriceByProductStyle.Checked = True
        Me.chkPriceByProductStyle.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPriceByProductStyle.Location = New System.Drawing.Point(331, 12)
        Me.chkPriceByProductStyle.Name = "chkPriceByProductStyle"
        Me.chkPriceByProductStyle.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkPriceByProductStyle.Size = New System.Drawing.Size(155, 18)
        Me.chkPriceByProductStyle.TabIndex = 12
        Me.chkPriceByProductStyle.Text = "Price by Product Style"
        Me.chkPriceByProductStyle.Visible = False
        '
        'chkApplyGridPct
        '
        Me.chkApplyGridPct.Location = New System.Drawing.Point(331, 85)
        Me.chkApplyGridPct.Name = "chkApplyGridPct"
        Me.chkApplyGridPct.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkApplyGridPct.Size = New System.Drawing.Size(155, 18)
        Me.chkApplyGridPct.TabIndex = 10
        Me.chkApplyGridPct.Text = "Apply Percents From List"
        '
        'chkRounding
        '
        Me.chkRounding.Location = New System.Drawing.Point(214, 120)
        Me.chkRounding.Name = "chkRounding"
        Me.chkRounding.Size = New System.Drawing.Size(98, 17)
        Me.chkRounding.TabIndex = 7
        Me.chkRounding.Text = "Use Rounding"
        '
        'btnPreviewResult
        '
        Me.btnPreviewResult.Location = New System.Drawing.Point(367, 116)
        Me.btnPreviewResult.Name = "btnPreviewResult"
        Me.btnPreviewResult.Size = New System.Drawing.Size(104, 24)
        Me.btnPreviewResult.TabIndex = 11
        Me.btnPreviewResult.Text = "Fill &Price"
        '
        'txtAmount
        '
        Me.txtAmount.Location = New System.Drawing.Point(118, 65)
        Me.txtAmount.MaxLength = 20
        Me.txtAmount.MinLength = 0
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.Required = False
        Me.txtAmount.Size = New System.Drawing.Size(86, 20)
        Me.txtAmount.TabIndex = 3
        Me.txtAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rdoSetAmountTo
        '
        Me.rdoSetAmountTo.Location = New System.Drawing.Point(9, 67)
        Me.rdoSetAmountTo.Name = "rdoSetAmountTo"
        Me.rdoSetAmountTo.Size = New System.Drawing.Size(118, 16)
        Me.rdoSetAmountTo.TabIndex = 2
        Me.rdoSetAmountTo.Text = "Set amount to"
        Me.rdoSetAmountTo.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoDecreaseBy
        '
        Me.rdoDecreaseBy.Location = New System.Drawing.Point(9, 45)
        Me.rdoDecreaseBy.Name = "rdoDecreaseBy"
        Me.rdoDecreaseBy.Size = New System.Drawing.Size(118, 16)
        Me.rdoDecreaseBy.TabIndex = 1
        Me.rdoDecreaseBy.Text = "Decrease by"
        Me.rdoDecreaseBy.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoIncreaseBy
        '
        Me.rdoIncreaseBy.Location = New System.Drawing.Point(9, 22)
        Me.rdoIncreaseBy.Name = "rdoIncreaseBy"
        Me.rdoIncreaseBy.Size = New System.Drawing.Size(118, 16)
        Me.rdoIncreaseBy.TabIndex = 0
        Me.rdoIncreaseBy.Text = "Increase by"
        Me.rdoIncreaseBy.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'pnlType
        '
        Me.pnlType.Controls.Add(Me.rdoDollars)
        Me.pnlType.Controls.Add(Me.rdoPercents)
        Me.pnlType.Location = New System.Drawing.Point(213, 47)
        Me.pnlType.Name = "pnlType"
        Me.pnlType.Size = New System.Drawing.Size(101, 48)
        Me.pnlType.TabIndex = 4
        '
        'rdoDollars
        '
        Me.rdoDollars.Location = New System.Drawing.Point(11, 8)
        Me.rdoDollars.Name = "rdoDollars"
        Me.rdoDollars.Size = New System.Drawing.Size(80, 16)
        Me.rdoDollars.TabIndex = 0
        Me.rdoDollars.Text = "Amount"
        Me.rdoDollars.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoPercents
        '
        Me.rdoPercents.Location = New System.Drawing.Point(11, 25)
        Me.rdoPercents.Name = "rdoPercents"
        Me.rdoPercents.Size = New System.Drawing.Size(80, 16)
        Me.rdoPercents.TabIndex = 1
        Me.rdoPercents.Text = "Percent"
        Me.rdoPercents.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'grdPriceLevelSelect
        '
        Me.grdPriceLevelSelect.AllowSorting = False
        Me.grdPriceLevelSelect.ColourCache = CType(resources.GetObject("grdPriceLevelSelect.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPriceLevelSelect.FieldCalculationObject = Nothing
        Me.grdPriceLevelSelect.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPriceLevelSelect.GridColumnInfo = Nothing
        Me.grdPriceLevelSelect.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPriceLevelSelect.Location = New System.Drawing.Point(748, 17)
        Me.grdPriceLevelSelect.MainView = Me.gdvPriceLevelSelect
        Me.grdPriceLevelSelect.Name = "grdPriceLevelSelect"
        Me.grdPriceLevelSelect.NextControl = Nothing
        Me.grdPriceLevelSelect.PreviousControl = Nothing
        Me.grdPriceLevelSelect.QueryObject = Nothing
        Me.grdPriceLevelSelect.ReadOnly = False
        Me.grdPriceLevelSelect.ShowTopRow = CType(0, Long)
        Me.grdPriceLevelSelect.Size = New System.Drawing.Size(314, 131)
        Me.grdPriceLevelSelect.TabIndex = 19
        Me.grdPriceLevelSelect.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPriceLevelSelect})
        '
        'gdvPriceLevelSelect
        '
        Me.gdvPriceLevelSelect.AllowDetailRowResizing = True
        Me.gdvPriceLevelSelect.ColumnPanelRowHeight = 36
        Me.gdvPriceLevelSelect.DontAutoResizeGridConfig = False
        Me.gdvPriceLevelSelect.GridControl = Me.grdPriceLevelSelect
        Me.gdvPriceLevelSelect.GridInit = Nothing
        Me.gdvPriceLevelSelect.Name = "gdvPriceLevelSelect"
        Me.gdvPriceLevelSelect.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowColumnMoving = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowColumnResizing = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowFilter = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowGroup = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPriceLevelSelect.OptionsCustomization.AllowSort = False
        Me.gdvPriceLevelSelect.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPriceLevelSelect.OptionsNavigation.UseTabKey = False
        Me.gdvPriceLevelSelect.OptionsView.ShowFilterPanelMode = DevExpress.XtraGrid.Views.Base.ShowFilterPanelMode.Never
        Me.gdvPriceLevelSelect.OptionsView.ShowGroupPanel = False
        Me.gdvPriceLevelSelect.OptionsView.ShowIndicator = False
        Me.gdvPriceLevelSelect.ShowBackColourOnSelectedRows = False
        '
        'txtReportGroup
        '
        Me.txtReportGroup.AlwaysExactMatch = False
        Me.txtReportGroup.BrowseButton = Me.btnBrowseReportGroup
        Me.txtReportGroup.BrowseButtonExist = True
        Me.txtReportGroup.Code = ""
        Me.txtReportGroup.Description = ""
        Me.txtReportGroup.DetailsObject = Nothing
        Me.txtReportGroup.DisableMoveToNextField = False
        Me.txtReportGroup.DoNotBrowseEmpty = False
        Me.txtReportGroup.ID = CType(0, Long)
        Me.txtReportGroup.ImageBrowseButton = Nothing
        Me.txtReportGroup.Location = New System.Drawing.Point(97, 94)
        Me.txtReportGroup.MaxLength = 20
        Me.txtReportGroup.MenuName = ""
        Me.txtReportGroup.MinLength = 0
        Me.txtReportGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtReportGroup.Name = "txtReportGroup"
        Me.txtReportGroup.NumericValue = 0.0R
        Me.txtReportGroup.ParamName = "PRODUCT_REPORTING_GROUP"
        Me.txtReportGroup.Required = False
        Me.txtReportGroup.SearchField1Value = ""
        Me.txtReportGroup.SearchField2Value = ""
        Me.txtReportGroup.ShowButtonTooltip = False
        Me.txtReportGroup.ShowTextBoxTooltip = True
        Me.txtReportGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtReportGroup.SuppressLookup = False
        Me.txtReportGroup.TabIndex = 13
        '
        'btnBrowseReportGroup
        '
        Me.btnBrowseReportGroup.Location = New System.Drawing.Point(217, 94)
        Me.btnBrowseReportGroup.Name = "btnBrowseReportGroup"
        Me.btnBrowseReportGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseReportGroup.TabIndex = 14
        Me.btnBrowseReportGroup.Text = "..."
        '
        'lblReportGroup
        '
        Me.lblReportGroup.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReportGroup.Location = New System.Drawing.Point(8, 94)
        Me.lblReportGroup.Name = "lblReportGroup"
        Me.lblReportGroup.Size = New System.Drawing.Size(81, 20)
        Me.lblReportGroup.TabIndex = 12
        Me.lblReportGroup.Text = "Report Group"
        Me.lblReportGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.Location = New System.Drawing.Point(217, 72)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUOM.TabIndex = 11
        Me.btnBrowseUOM.Text = "..."
        '
        'lblUOM
        '
        Me.lblUOM.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUOM.Location = New System.Drawing.Point(8, 72)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(81, 20)
        Me.lblUOM.TabIndex = 9
        Me.lblUOM.Text = "UOM"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtUOM
        '
        Me.txtUOM.AlwaysExactMatch = False
        Me.txtUOM.BrowseButton = Me.btnBrowseUOM
        Me.txtUOM.BrowseButtonExist = True
        Me.txtUOM.Code = ""
        Me.txtUOM.Description = ""
        Me.txtUOM.DetailsObject = Nothing
        Me.txtUOM.DisableMoveToNextField = False
        Me.txtUOM.DoNotBrowseEmpty = False
        Me.txtUOM.ID = CType(0, Long)
        Me.txtUOM.ImageBrowseButton = Nothing
        Me.txtUOM.Location = New System.Drawing.Point(97, 72)
        Me.txtUOM.MaxLength = 20
        Me.txtUOM.MenuName = ""
        Me.txtUOM.MinLength = 0
        Me.txtUOM.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtUOM.Name = "txtUOM"
        Me.txtUOM.NumericValue = 0.0R
        Me.txtUOM.ParamName = "UNIT_OF_MEASURE"
        Me.txtUOM.Required = False
        Me.txtUOM.SearchField1Value = ""
        Me.txtUOM.SearchField2Value = ""
        Me.txtUOM.ShowButtonTooltip = False
        Me.txtUOM.ShowTextBoxTooltip = True
        Me.txtUOM.Size = New System.Drawing.Size(116, 20)
        Me.txtUOM.SuppressLookup = False
        Me.txtUOM.TabIndex = 10
        '
        'btnBrowseProductStyle
        '
        Me.btnBrowseProductStyle.Location = New System.Drawing.Point(217, 50)
        Me.btnBrowseProductStyle.Name = "btnBrowseProductStyle"
        Me.btnBrowseProductStyle.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProductStyle.TabIndex = 8
        Me.btnBrowseProductStyle.Text = "..."
        '
        'lblProductStyle
        '
        Me.lblProductStyle.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProductStyle.Location = New System.Drawing.Point(8, 50)
        Me.lblProductStyle.Name = "lblProductStyle"
        Me.lblProductStyle.Size = New System.Drawing.Size(81, 20)
        Me.lblProductStyle.TabIndex = 6
        Me.lblProductStyle.Text = "Product Style"
        Me.lblProductStyle.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProductStyle
        '
        Me.txtProductStyle.AlwaysExactMatch = False
        Me.txtProductStyle.BrowseButton = Me.btnBrowseProductStyle
        Me.txtProductStyle.BrowseButtonExist = True
        Me.txtProductStyle.Code = ""
        Me.txtProductStyle.Description = ""
        Me.txtProductStyle.DetailsObject = Nothing
        Me.txtProductStyle.DisableMoveToNextField = False
        Me.txtProductStyle.DoNotBrowseEmpty = False
        Me.txtProductStyle.ID = CType(0, Long)
        Me.txtProductStyle.ImageBrowseButton = Nothing
        Me.txtProductStyle.Location = New System.Drawing.Point(97, 50)
        Me.txtProductStyle.MaxLength = 20
        Me.txtProductStyle.MenuName = "mnuIMS_ProductStyle_Listbox"
        Me.txtProductStyle.MinLength = 0
        Me.txtProductStyle.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProductStyle.Name = "txtProductStyle"
        Me.txtProductStyle.NumericValue = 0.0R
        Me.txtProductStyle.ParamName = ""
        Me.txtProductStyle.Required = False
        Me.txtProductStyle.SearchField1Value = ""
        Me.txtProductStyle.SearchField2Value = ""
        Me.txtProductStyle.ShowButtonTooltip = False
        Me.txtProductStyle.ShowTextBoxTooltip = True
        Me.txtProductStyle.Size = New System.Drawing.Size(116, 20)
        Me.txtProductStyle.SuppressLookup = False
        Me.txtProductStyle.TabIndex = 7
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.txtReportGroup)
        Me.pnlTop.Controls.Add(Me.grdPriceLevelSelect)
        Me.pnlTop.Controls.Add(Me.lblReportGroup)
        Me.pnlTop.Controls.Add(Me.btnBrowseReportGroup)
        Me.pnlTop.Controls.Add(Me.grbMethod)
        Me.pnlTop.Controls.Add(Me.picHandPointer)
        Me.pnlTop.Controls.Add(Me.txtProductGroup)
        Me.pnlTop.Controls.Add(Me.txtUOM)
        Me.pnlTop.Controls.Add(Me.txtProductStyle)
        Me.pnlTop.Controls.Add(Me.txtProduct)
        Me.pnlTop.Controls.Add(Me.dtpEffectiveDate)
        Me.pnlTop.Controls.Add(Me.btnListProducts)
        Me.pnlTop.Controls.Add(Me.lblProdGroup)
        Me.pnlTop.Controls.Add(Me.lblUOM)
        Me.pnlTop.Controls.Add(Me.btnBrowseProdGroup)
        Me.pnlTop.Controls.Add(Me.lblProductStyle)
        Me.pnlTop.Controls.Add(Me.btnBrowseUOM)
        Me.pnlTop.Controls.Add(Me.btnBrowseProductStyle)
        Me.pnlTop.Controls.Add(Me.lblProduct)
        Me.pnlTop.Controls.Add(Me.btnBrowseProduct)
        Me.pnlTop.Controls.Add(Me.lblEffectiveDate)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(1099, 169)
        Me.pnlTop.TabIndex = 0
        '
        'splLeft
        '
        Me.splLeft.Enabled = False
        Me.splLeft.Location = New System.Drawing.Point(0, 169)
        Me.splLeft.Name = "splLeft"
        Me.splLeft.Size = New System.Drawing.Size(10, 335)
        Me.splLeft.TabIndex = 56
        Me.splLeft.TabStop = False
        '
        'splRight
        '
        Me.splRight.Dock = System.Windows.Forms.DockStyle.Right
        Me.splRight.Enabled = False
        Me.splRight.Location = New System.Drawing.Point(1089, 169)
        Me.splRight.Name = "splRight"
        Me.splRight.Size = New System.Drawing.Size(10, 335)
        Me.splRight.TabIndex = 57
        Me.splRight.TabStop = False
        '
        'grdPriceLevel
        '
        Me.grdPriceLevel.ColourCache = CType(resources.GetObject("grdPriceLevel.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPriceLevel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdPriceLevel.FieldCalculationObject = Nothing
        Me.grdPriceLevel.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdPriceLevel.GridColumnInfo = Nothing
        Me.grdPriceLevel.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPriceLevel.Location = New System.Drawing.Point(10, 169)
        Me.grdPriceLevel.MainView = Me.gdvPriceLevel
        Me.grdPriceLevel.Name = "grdPriceLevel"
        Me.grdPriceLevel.NextControl = Nothing
        Me.grdPriceLevel.PreviousControl = Nothing
        Me.grdPriceLevel.QueryObject = Nothing
        Me.grdPriceLevel.ReadOnly = False
        Me.grdPriceLevel.ShowTopRow = CType(0, Long)
        Me.grdPriceLevel.Size = New System.Drawing.Size(1079, 335)
        Me.grdPriceLevel.TabIndex = 19
        Me.grdPriceLevel.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvPriceLevel})
        '
        'gdvPriceLevel
        '
        Me.gdvPriceLevel.AllowDetailRowResizing = True
        Me.gdvPriceLevel.DontAutoResizeGridConfig = False
        Me.gdvPriceLevel.GridControl = Me.grdPriceLevel
        Me.gdvPriceLevel.GridInit = Nothing
        Me.gdvPriceLevel.Name = "gdvPriceLevel"
        Me.gdvPriceLevel.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvPriceLevel.OptionsCustomization.AllowFilter = False
        Me.gdvPriceLevel.OptionsCustomization.AllowGroup = False
        Me.gdvPriceLevel.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvPriceLevel.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvPriceLevel.OptionsNavigation.UseTabKey = False
        Me.gdvPriceLevel.OptionsView.ShowGroupPanel = False
        Me.gdvPriceLevel.OptionsView.ShowIndicator = False
        Me.gdvPriceLevel.ShowBackColourOnSelectedRows = False
        '
        'frmProductPriceLevels
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1099, 544)
        Me.Controls.Add(Me.grdPriceLevel)
        Me.Controls.Add(Me.splRight)
        Me.Controls.Add(Me.splLeft)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(847, 577)
        Me.Name = "frmProductPriceLevels"
        Me.Text = "Product Price Levels"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(False)
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbMethod.ResumeLayout(False)
        Me.grbMethod.PerformLayout()
        Me.pnlType.ResumeLayout(False)
        CType(Me.grdPriceLevelSelect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPriceLevelSelect, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
