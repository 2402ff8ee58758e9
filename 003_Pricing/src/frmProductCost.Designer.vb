Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProductCost
    Inherits ICS_DX_Controls.ICS_DX_Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtProductGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblProdGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseProdGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnExport As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnPrint As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents frmProgress As AdvancedTextBox.frmProgressBar
    Friend WithEvents btnListProducts As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents picHandPointer As ICS_DX_Controls.ICS_DX_Picturebox
    Friend WithEvents tmrHandPointer As System.Windows.Forms.Timer
    Friend WithEvents cmbRoundToNoOfDecimal As ICS_DX_Controls.ICS_DX_Combobox
    Friend WithEvents lblRoundResult As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents grbMethod As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents btnPreviewResult As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtAmount As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents rdoSetAmountTo As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoDecreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoIncreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents pnlType As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoDollars As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoPercents As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents lblReportGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnReportGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtReportGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents chkRounding As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents grdProductCost As ICSGrid.XtraDBGrid
    Friend WithEvents gdvProductCost As ICSGrid.XtraDBGridView
    Friend WithEvents chkShowManufactCost As ICS_DX_Controls.ICS_DX_Checkbox

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProductCost))
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnPrint = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExport = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.frmProgress = New AdvancedTextBox.frmProgressBar()
        Me.dtpEffectiveDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtProductGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblProdGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseProdGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnListProducts = New ICS_DX_Controls.ICS_DX_Button()
        Me.picHandPointer = New ICS_DX_Controls.ICS_DX_Picturebox()
        Me.tmrHandPointer = New System.Windows.Forms.Timer(Me.components)
        Me.cmbRoundToNoOfDecimal = New ICS_DX_Controls.ICS_DX_Combobox()
        Me.lblRoundResult = New ICS_DX_Controls.ICS_DX_Label()
        Me.grbMethod = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.chkRounding = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.btnPreviewResult = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtAmount = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.rdoSetAmountTo = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoDecreaseBy = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoIncreaseBy = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.pnlType = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoDollars = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoPercents = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.txtReportGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.lblReportGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnReportGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.chkShowManufactCost = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.grdProductCost = New ICSGrid.XtraDBGrid()
        Me.gdvProductCost = New ICSGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout
        CType(Me.picHandPointer,System.ComponentModel.ISupportInitialize).BeginInit
        Me.grbMethod.SuspendLayout
        Me.pnlType.SuspendLayout
        CType(Me.grdProductCost,System.ComponentModel.ISupportInitialize).BeginInit
        CType(Me.gdvProductCost,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnPrint)
        Me.pnlExit.Controls.Add(Me.btnExport)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Controls.Add(Me.frmProgress)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 504)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(839, 40)
        Me.pnlExit.TabIndex = 15
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnPrint.Location = New System.Drawing.Point(678, 8)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 24)
        Me.btnPrint.TabIndex = 2
        Me.btnPrint.Text = "&Print"
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnExport.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnExport.Location = New System.Drawing.Point(596, 8)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(76, 24)
        Me.btnExport.TabIndex = 1
        Me.btnExport.Text = "&Export"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnExit.Location = New System.Drawing.Point(760, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.btnSave.Location = New System.Drawing.Point(514, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'frmProgress
        '
        Me.frmProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.frmProgress.ClientSize = New System.Drawing.Size(500, 32)
        Me.frmProgress.ControlBox = false
        Me.frmProgress.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.frmProgress.LabelAlignment = AdvancedTextBox.EnumLabelAlignment.Left
        Me.frmProgress.LabelWidth = 60
        Me.frmProgress.Location = New System.Drawing.Point(6, 8)
        Me.frmProgress.MinimumSize = New System.Drawing.Size(105, 32)
        Me.frmProgress.Name = "frmProgress"
        Me.frmProgress.ProgressBarMaximum = 100
        Me.frmProgress.ProgressBarMinimum = 0
        Me.frmProgress.ProgressBarValue = 0
        Me.frmProgress.TabStop = false
        Me.frmProgress.Text = "frmProgressBar"
        Me.frmProgress.Visible = false
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = false
        Me.dtpEffectiveDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(115, 86)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(143, 20)
        Me.dtpEffectiveDate.TabIndex = 10
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(22, 87)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(85, 24)
        Me.lblEffectiveDate.TabIndex = 9
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = false
        Me.txtProduct.BrowseButton = Nothing
        Me.txtProduct.BrowseButtonExist = true
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = false
        Me.txtProduct.DoNotBrowseEmpty = false
        Me.txtProduct.ID = CType(0,Long)
        Me.txtProduct.ImageBrowseButton = Nothing
        Me.txtProduct.Location = New System.Drawing.Point(115, 38)
        Me.txtProduct.MaxLength = 20
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.MinLength = 0
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0.0R
        Me.txtProduct.ParamName = ""
        Me.txtProduct.Required = false
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.ShowButtonTooltip = false
        Me.txtProduct.ShowTextBoxTooltip = true
        Me.txtProduct.Size = New System.Drawing.Size(143, 20)
        Me.txtProduct.SuppressLookup = false
        Me.txtProduct.TabIndex = 4
        '
        'lblProduct
        '
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblProduct.Location = New System.Drawing.Point(15, 36)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(92, 24)
        Me.lblProduct.TabIndex = 3
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(263, 38)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 5
        Me.btnBrowseProduct.Text = "..."
        '
        'txtProductGroup
        '
        Me.txtProductGroup.AlwaysExactMatch = false
        Me.txtProductGroup.BrowseButton = Nothing
        Me.txtProductGroup.BrowseButtonExist = true
        Me.txtProductGroup.Code = ""
        Me.txtProductGroup.Description = ""
        Me.txtProductGroup.DetailsObject = Nothing
        Me.txtProductGroup.DisableMoveToNextField = false
        Me.txtProductGroup.DoNotBrowseEmpty = false
        Me.txtProductGroup.ID = CType(0,Long)
        Me.txtProductGroup.ImageBrowseButton = Nothing
        Me.txtProductGroup.Location = New System.Drawing.Point(115, 14)
        Me.txtProductGroup.MaxLength = 20
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.MinLength = 0
        Me.txtProductGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = 0.0R
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.Required = false
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.ShowButtonTooltip = false
        Me.txtProductGroup.ShowTextBoxTooltip = true
        Me.txtProductGroup.Size = New System.Drawing.Size(143, 20)
        Me.txtProductGroup.SuppressLookup = false
        Me.txtProductGroup.TabIndex = 1
        '
        'lblProdGroup
        '
        Me.lblProdGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblProdGroup.Location = New System.Drawing.Point(15, 12)
        Me.lblProdGroup.Name = "lblProdGroup"
        Me.lblProdGroup.Size = New System.Drawing.Size(92, 24)
        Me.lblProdGroup.TabIndex = 0
        Me.lblProdGroup.Text = "Product Group"
        Me.lblProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseProdGroup
        '
        Me.btnBrowseProdGroup.Location = New System.Drawing.Point(263, 14)
        Me.btnBrowseProdGroup.Name = "btnBrowseProdGroup"
        Me.btnBrowseProdGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProdGroup.TabIndex = 2
        Me.btnBrowseProdGroup.Text = "..."
        '
        'btnListProducts
        '
        Me.btnListProducts.Location = New System.Drawing.Point(115, 117)
        Me.btnListProducts.Name = "btnListProducts"
        Me.btnListProducts.Size = New System.Drawing.Size(97, 24)
        Me.btnListProducts.TabIndex = 12
        Me.btnListProducts.Text = "&List Products"
        '
        'picHandPointer
        '
        Me.picHandPointer.Image = CType(resources.GetObject("picHandPointer.Image"),System.Drawing.Image)
        Me.picHandPointer.Location = New System.Drawing.Point(220, 120)
        Me.picHandPointer.Name = "picHandPointer"
        Me.picHandPointer.Size = New System.Drawing.Size(28, 16)
        Me.picHandPointer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picHandPointer.TabIndex = 52
        Me.picHandPointer.TabStop = false
        Me.picHandPointer.Visible = false
        '
        'tmrHandPointer
        '
        Me.tmrHandPointer.Interval = 75
        '
        'cmbRoundToNoOfDecimal
        '
        Me.cmbRoundToNoOfDecimal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRoundToNoOfDecimal.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        Me.cmbRoundToNoOfDecimal.Location = New System.Drawing.Point(164, 104)
        Me.cmbRoundToNoOfDecimal.MaxDropDownItems = 7
        Me.cmbRoundToNoOfDecimal.Name = "cmbRoundToNoOfDecimal"
        Me.cmbRoundToNoOfDecimal.Size = New System.Drawing.Size(48, 21)
        Me.cmbRoundToNoOfDecimal.TabIndex = 6
        '
        'lblRoundResult
        '
        Me.lblRoundResult.Location = New System.Drawing.Point(19, 105)
        Me.lblRoundResult.Name = "lblRoundResult"
        Me.lblRoundResult.Size = New System.Drawing.Size(136, 19)
        Me.lblRoundResult.TabIndex = 5
        Me.lblRoundResult.Text = "Round results to precision"
        Me.lblRoundResult.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grbMethod
        '
        Me.grbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.grbMethod.Controls.Add(Me.chkRounding)
        Me.grbMethod.Controls.Add(Me.btnPreviewResult)
        Me.grbMethod.Controls.Add(Me.txtAmount)
        Me.grbMethod.Controls.Add(Me.rdoSetAmountTo)
        Me.grbMethod.Controls.Add(Me.rdoDecreaseBy)
        Me.grbMethod.Controls.Add(Me.rdoIncreaseBy)
        Me.grbMethod.Controls.Add(Me.pnlType)
        Me.grbMethod.Controls.Add(Me.cmbRoundToNoOfDecimal)
        Me.grbMethod.Controls.Add(Me.lblRoundResult)
        Me.grbMethod.Location = New System.Drawing.Point(296, 5)
        Me.grbMethod.Name = "grbMethod"
        Me.grbMethod.Size = New System.Drawing.Size(535, 133)
        Me.grbMethod.TabIndex = 13
        Me.grbMethod.TabStop = false
        Me.grbMethod.Text = "Method"
        '
        'chkRounding
        '
        Me.chkRounding.Location = New System.Drawing.Point(220, 106)
        Me.chkRounding.Name = "chkRounding"
        Me.chkRounding.Size = New System.Drawing.Size(98, 17)
        Me.chkRounding.TabIndex = 7
        Me.chkRounding.Text = "Use Rounding"
        '
        'btnPreviewResult
        '
        Me.btnPreviewResult.Location = New System.Drawing.Point(326, 102)
        Me.btnPreviewResult.Name = "btnPreviewResult"
        Me.btnPreviewResult.Size = New System.Drawing.Size(104, 24)
        Me.btnPreviewResult.TabIndex = 8
        Me.btnPreviewResult.Text = "Fill &Price"
        '
        'txtAmount
        '
        Me.txtAmount.Location = New System.Drawing.Point(124, 65)
        Me.txtAmount.MaxLength = 20
        Me.txtAmount.MinLength = 0
        Me.txtAmount.Name = "txtAmount"
        Me.txtAmount.Required = false
        Me.txtAmount.Size = New System.Drawing.Size(86, 20)
        Me.txtAmount.TabIndex = 3
        Me.txtAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rdoSetAmountTo
        '
        Me.rdoSetAmountTo.Location = New System.Drawing.Point(15, 67)
        Me.rdoSetAmountTo.Name = "rdoSetAmountTo"
        Me.rdoSetAmountTo.Size = New System.Drawing.Size(118, 16)
        Me.rdoSetAmountTo.TabIndex = 2
        Me.rdoSetAmountTo.Text = "Set amount to"
        Me.rdoSetAmountTo.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoDecreaseBy
        '
        Me.rdoDecreaseBy.Location = New System.Drawing.Point(15, 45)
        Me.rdoDecreaseBy.Name = "rdoDecreaseBy"
        Me.rdoDecreaseBy.Size = New System.Drawing.Size(118, 16)
        Me.rdoDecreaseBy.TabIndex = 1
        Me.rdoDecreaseBy.Text = "Decrease by"
        Me.rdoDecreaseBy.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoIncreaseBy
        '
        Me.rdoIncreaseBy.Location = New System.Drawing.Point(15, 22)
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
        Me.pnlType.Location = New System.Drawing.Point(219, 51)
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
        'txtReportGroup
        '
        Me.txtReportGroup.AlwaysExactMatch = false
        Me.txtReportGroup.BrowseButton = Nothing
        Me.txtReportGroup.BrowseButtonExist = true
        Me.txtReportGroup.Code = ""
        Me.txtReportGroup.Description = ""
        Me.txtReportGroup.DetailsObject = Nothing
        Me.txtReportGroup.DisableMoveToNextField = false
        Me.txtReportGroup.DoNotBrowseEmpty = false
        Me.txtReportGroup.ID = CType(0,Long)
        Me.txtReportGroup.ImageBrowseButton = Nothing
        Me.txtReportGroup.Location = New System.Drawing.Point(115, 62)
        Me.txtReportGroup.MaxLength = 20
        Me.txtReportGroup.MenuName = ""
        Me.txtReportGroup.MinLength = 0
        Me.txtReportGroup.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtReportGroup.Name = "txtReportGroup"
        Me.txtReportGroup.NumericValue = 0.0R
        Me.txtReportGroup.ParamName = "PRODUCT_REPORTING_GROUP"
        Me.txtReportGroup.Required = false
        Me.txtReportGroup.SearchField1Value = ""
        Me.txtReportGroup.SearchField2Value = ""
        Me.txtReportGroup.ShowButtonTooltip = false
        Me.txtReportGroup.ShowTextBoxTooltip = true
        Me.txtReportGroup.Size = New System.Drawing.Size(143, 20)
        Me.txtReportGroup.SuppressLookup = false
        Me.txtReportGroup.TabIndex = 7
        '
        'lblReportGroup
        '
        Me.lblReportGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lblReportGroup.Location = New System.Drawing.Point(15, 60)
        Me.lblReportGroup.Name = "lblReportGroup"
        Me.lblReportGroup.Size = New System.Drawing.Size(92, 24)
        Me.lblReportGroup.TabIndex = 6
        Me.lblReportGroup.Text = "Report Group"
        Me.lblReportGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnReportGroup
        '
        Me.btnReportGroup.Location = New System.Drawing.Point(263, 62)
        Me.btnReportGroup.Name = "btnReportGroup"
        Me.btnReportGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnReportGroup.TabIndex = 8
        Me.btnReportGroup.Text = "..."
        '
        'chkShowManufactCost
        '
        Me.chkShowManufactCost.Checked = true
        Me.chkShowManufactCost.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkShowManufactCost.Location = New System.Drawing.Point(2, 117)
        Me.chkShowManufactCost.Name = "chkShowManufactCost"
        Me.chkShowManufactCost.Size = New System.Drawing.Size(158, 20)
        Me.chkShowManufactCost.TabIndex = 11
        Me.chkShowManufactCost.Text = "Show Manufacture Costs"
        Me.chkShowManufactCost.Visible = false
        '
        'grdProductCost
        '
        Me.grdProductCost.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.grdProductCost.ColourCache = CType(resources.GetObject("grdProductCost.ColourCache"),System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdProductCost.FieldCalculationObject = Nothing
        Me.grdProductCost.GetDataTime = 0D
        Me.grdProductCost.GridColumnInfo = Nothing
        Me.grdProductCost.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdProductCost.Location = New System.Drawing.Point(5, 144)
        Me.grdProductCost.MainView = Me.gdvProductCost
        Me.grdProductCost.Name = "grdProductCost"
        Me.grdProductCost.NextControl = Nothing
        Me.grdProductCost.PreviousControl = Nothing
        Me.grdProductCost.QueryObject = Nothing
        Me.grdProductCost.ReadOnly = false
        Me.grdProductCost.ShowTopRow = CType(0,Long)
        Me.grdProductCost.Size = New System.Drawing.Size(826, 350)
        Me.grdProductCost.TabIndex = 14
        Me.grdProductCost.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvProductCost})
        '
        'gdvProductCost
        '
        Me.gdvProductCost.AllowDetailRowResizing = true
        Me.gdvProductCost.DontAutoResizeGridConfig = false
        Me.gdvProductCost.GridControl = Me.grdProductCost
        Me.gdvProductCost.GridInit = Nothing
        Me.gdvProductCost.Name = "gdvProductCost"
        Me.gdvProductCost.OptionsBehavior.FocusLeaveOnTab = true
        Me.gdvProductCost.OptionsCustomization.AllowFilter = false
        Me.gdvProductCost.OptionsCustomization.AllowGroup = false
        Me.gdvProductCost.OptionsCustomization.AllowQuickHideColumns = false
        Me.gdvProductCost.OptionsNavigation.EnterMoveNextColumn = true
        Me.gdvProductCost.OptionsNavigation.UseTabKey = false
        Me.gdvProductCost.OptionsView.ShowGroupPanel = false
        Me.gdvProductCost.OptionsView.ShowIndicator = false
        Me.gdvProductCost.ShowBackColourOnSelectedRows = false
        '
        'frmProductCost
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(839, 544)
        Me.Controls.Add(Me.grdProductCost)
        Me.Controls.Add(Me.txtReportGroup)
        Me.Controls.Add(Me.txtProductGroup)
        Me.Controls.Add(Me.txtProduct)
        Me.Controls.Add(Me.dtpEffectiveDate)
        Me.Controls.Add(Me.chkShowManufactCost)
        Me.Controls.Add(Me.lblReportGroup)
        Me.Controls.Add(Me.btnReportGroup)
        Me.Controls.Add(Me.grbMethod)
        Me.Controls.Add(Me.picHandPointer)
        Me.Controls.Add(Me.btnListProducts)
        Me.Controls.Add(Me.lblProdGroup)
        Me.Controls.Add(Me.btnBrowseProdGroup)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.btnBrowseProduct)
        Me.Controls.Add(Me.lblEffectiveDate)
        Me.Controls.Add(Me.pnlExit)
        Me.MinimumSize = New System.Drawing.Size(847, 577)
        Me.Name = "frmProductCost"
        Me.Text = "Product Costs Maintenance"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(false)
        CType(Me.picHandPointer,System.ComponentModel.ISupportInitialize).EndInit
        Me.grbMethod.ResumeLayout(false)
        Me.grbMethod.PerformLayout
        Me.pnlType.ResumeLayout(false)
        CType(Me.grdProductCost,System.ComponentModel.ISupportInitialize).EndInit
        CType(Me.gdvProductCost,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub

End Class
End Namespace
