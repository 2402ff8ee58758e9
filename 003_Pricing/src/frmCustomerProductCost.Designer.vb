Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomerProductCost
    Inherits ICS_DX_Controls.ICS_DX_Form

    <DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCustomerProductCost))
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnPrint = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExport = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.frmProgress = New AdvancedTextBox.frmProgressBar()
        Me.txtProductGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProdGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.dtpEffectiveDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.picHandPointer = New ICS_DX_Controls.ICS_DX_Picturebox()
        Me.btnListProducts = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblProdGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.grbMethod = New ICS_DX_Controls.ICS_DX_Groupbox()
        Me.btnCopyFromProductCost = New ICS_DX_Controls.ICS_DX_Button()
        Me.chkRounding = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.btnFillPrice = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtAmount = New ICS_DX_Controls.ICS_DX_Textbox()
        Me.rdoSetAmountTo = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoDecreaseBy = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoIncreaseBy = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.pnlType = New ICS_DX_Controls.ICS_DX_Panel()
        Me.rdoDollars = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.rdoPercents = New ICS_DX_Controls.ICS_DX_RadioButton()
        Me.cmbRoundToNoOfDecimal = New ICS_DX_Controls.ICS_DX_Combobox()
        Me.lblRoundResult = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseCustomer = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblCustomer = New ICS_DX_Controls.ICS_DX_Label()
        Me.tmrHandPointer = New System.Windows.Forms.Timer(Me.components)
        Me.grdProductCost = New ICSGrid.XtraDBGrid()
        Me.gdvProductCost = New ICSGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout()
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grbMethod.SuspendLayout()
        Me.pnlType.SuspendLayout()
        CType(Me.grdProductCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvProductCost, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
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
        Me.pnlExit.Size = New System.Drawing.Size(831, 40)
        Me.pnlExit.TabIndex = 13
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrint.Location = New System.Drawing.Point(670, 8)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 24)
        Me.btnPrint.TabIndex = 2
        Me.btnPrint.Text = "&Print"
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExport.Location = New System.Drawing.Point(588, 8)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(76, 24)
        Me.btnExport.TabIndex = 1
        Me.btnExport.Text = "&Export"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(752, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(506, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'frmProgress
        '
        Me.frmProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmProgress.ClientSize = New System.Drawing.Size(492, 32)
        Me.frmProgress.ControlBox = False
        Me.frmProgress.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.frmProgress.LabelAlignment = AdvancedTextBox.EnumLabelAlignment.Left
        Me.frmProgress.LabelWidth = 60
        Me.frmProgress.Location = New System.Drawing.Point(6, 8)
        Me.frmProgress.MinimumSize = New System.Drawing.Size(105, 32)
        Me.frmProgress.Name = "frmProgress"
        Me.frmProgress.ProgressBarMaximum = 100
        Me.frmProgress.ProgressBarMinimum = 0
        Me.frmProgress.ProgressBarValue = 0
        Me.frmProgress.TabStop = False
        Me.frmProgress.Text = "frmProgressBar"
        Me.frmProgress.Visible = False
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
        Me.txtProductGroup.Location = New System.Drawing.Point(113, 35)
        Me.txtProductGroup.MaxLength = 20
        Me.txtProductGroup.MenuName = ""
        Me.txtProductGroup.MinLength = 0
        Me.txtProductGroup.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtProductGroup.Name = "txtProductGroup"
        Me.txtProductGroup.NumericValue = 0R
        Me.txtProductGroup.ParamName = "PRODUCT_GROUP"
        Me.txtProductGroup.Required = False
        Me.txtProductGroup.SearchField1Value = ""
        Me.txtProductGroup.SearchField2Value = ""
        Me.txtProductGroup.ShowButtonTooltip = False
        Me.txtProductGroup.ShowTextBoxTooltip = True
        Me.txtProductGroup.Size = New System.Drawing.Size(143, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 4
        '
        'btnBrowseProdGroup
        '
        Me.btnBrowseProdGroup.Location = New System.Drawing.Point(261, 35)
        Me.btnBrowseProdGroup.Name = "btnBrowseProdGroup"
        Me.btnBrowseProdGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProdGroup.TabIndex = 5
        Me.btnBrowseProdGroup.Text = "..."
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
        Me.txtProduct.Location = New System.Drawing.Point(113, 60)
        Me.txtProduct.MaxLength = 20
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.MinLength = 0
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0R
        Me.txtProduct.ParamName = ""
        Me.txtProduct.Required = False
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.ShowButtonTooltip = False
        Me.txtProduct.ShowTextBoxTooltip = True
        Me.txtProduct.Size = New System.Drawing.Size(143, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 7
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(261, 60)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 8
        Me.btnBrowseProduct.Text = "..."
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(113, 85)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(143, 20)
        Me.dtpEffectiveDate.TabIndex = 10
        '
        'picHandPointer
        '
        Me.picHandPointer.Image = CType(resources.GetObject("picHandPointer.Image"), System.Drawing.Image)
        Me.picHandPointer.Location = New System.Drawing.Point(218, 119)
        Me.picHandPointer.Name = "picHandPointer"
        Me.picHandPointer.Size = New System.Drawing.Size(28, 16)
        Me.picHandPointer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picHandPointer.TabIndex = 66
        Me.picHandPointer.TabStop = False
        Me.picHandPointer.Visible = False
        '
        'btnListProducts
        '
        Me.btnListProducts.Location = New System.Drawing.Point(113, 116)
        Me.btnListProducts.Name = "btnListProducts"
        Me.btnListProducts.Size = New System.Drawing.Size(97, 24)
        Me.btnListProducts.TabIndex = 11
        Me.btnListProducts.Text = "&List Products"
        '
        'lblProdGroup
        '
        Me.lblProdGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdGroup.Location = New System.Drawing.Point(13, 35)
        Me.lblProdGroup.Name = "lblProdGroup"
        Me.lblProdGroup.Size = New System.Drawing.Size(92, 20)
        Me.lblProdGroup.TabIndex = 3
        Me.lblProdGroup.Text = "Product Group"
        Me.lblProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblProduct
        '
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProduct.Location = New System.Drawing.Point(13, 60)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(92, 20)
        Me.lblProduct.TabIndex = 6
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(20, 85)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(85, 20)
        Me.lblEffectiveDate.TabIndex = 9
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'grbMethod
        '
        Me.grbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grbMethod.Controls.Add(Me.btnCopyFromProductCost)
        Me.grbMethod.Controls.Add(Me.chkRounding)
        Me.grbMethod.Controls.Add(Me.btnFillPrice)
        Me.grbMethod.Controls.Add(Me.txtAmount)
        Me.grbMethod.Controls.Add(Me.rdoSetAmountTo)
        Me.grbMethod.Controls.Add(Me.rdoDecreaseBy)
        Me.grbMethod.Controls.Add(Me.rdoIncreaseBy)
        Me.grbMethod.Controls.Add(Me.pnlType)
        Me.grbMethod.Controls.Add(Me.cmbRoundToNoOfDecimal)
        Me.grbMethod.Controls.Add(Me.lblRoundResult)
        Me.grbMethod.Location = New System.Drawing.Point(296, 5)
        Me.grbMethod.Name = "grbMethod"
        Me.grbMethod.Size = New System.Drawing.Size(528, 133)
        Me.grbMethod.TabIndex = 12
        Me.grbMethod.TabStop = False
        Me.grbMethod.Text = "Method"
        '
        'btnCopyFromProductCost
        '
        Me.btnCopyFromProductCost.Location = New System.Drawing.Point(326, 75)
        Me.btnCopyFromProductCost.Name = "btnCopyFromProductCost"
        Me.btnCopyFromProductCost.Size = New System.Drawing.Size(148, 24)
        Me.btnCopyFromProductCost.TabIndex = 8
        Me.btnCopyFromProductCost.Text = "&Copy from Product Cost"
        '
        'chkRounding
        '
        Me.chkRounding.Location = New System.Drawing.Point(220, 106)
        Me.chkRounding.Name = "chkRounding"
        Me.chkRounding.Size = New System.Drawing.Size(98, 17)
        Me.chkRounding.TabIndex = 7
        Me.chkRounding.Text = "Use Rounding"
        '
        'btnFillPrice
        '
        Me.btnFillPrice.Location = New System.Drawing.Point(326, 102)
        Me.btnFillPrice.Name = "btnFillPrice"
        Me.btnFillPrice.Size = New System.Drawing.Size(104, 24)
        Me.btnFillPrice.TabIndex = 9
        Me.btnFillPrice.Text = "Fill &Price"
        '
        'txtAmount
        '
        Me.txtAmount.Location = New System.Drawing.Point(124, 65)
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
        Me.rdoSetAmountTo.Location = New System.Drawing.Point(15, 67)
        Me.rdoSetAmountTo.Name = "rdoSetAmountTo"
        Me.rdoSetAmountTo.Size = New System.Drawing.Size(118, 16)
        Me.rdoSetAmountTo.TabIndex = 2
        Me.rdoSetAmountTo.Text = "Set amount to"
        Me.rdoSetAmountTo.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        '
        'rdoDecreaseBy
        '
        Me.rdoDecreaseBy.Location = New System.Drawing.Point(15, 45)
        Me.rdoDecreaseBy.Name = "rdoDecreaseBy"
        Me.rdoDecreaseBy.Size = New System.Drawing.Size(118, 16)
        Me.rdoDecreaseBy.TabIndex = 1
        Me.rdoDecreaseBy.Text = "Decrease by"
        Me.rdoDecreaseBy.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        '
        'rdoIncreaseBy
        '
        Me.rdoIncreaseBy.Location = New System.Drawing.Point(15, 22)
        Me.rdoIncreaseBy.Name = "rdoIncreaseBy"
        Me.rdoIncreaseBy.Size = New System.Drawing.Size(118, 16)
        Me.rdoIncreaseBy.TabIndex = 0
        Me.rdoIncreaseBy.Text = "Increase by"
        Me.rdoIncreaseBy.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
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
        Me.rdoDollars.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        '
        'rdoPercents
        '
        Me.rdoPercents.Location = New System.Drawing.Point(11, 25)
        Me.rdoPercents.Name = "rdoPercents"
        Me.rdoPercents.Size = New System.Drawing.Size(80, 16)
        Me.rdoPercents.TabIndex = 1
        Me.rdoPercents.Text = "Percent"
        Me.rdoPercents.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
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
        Me.txtCustomer.Location = New System.Drawing.Point(113, 10)
        Me.txtCustomer.MaxLength = 20
        Me.txtCustomer.MenuName = "mnuDebtor_Listbox"
        Me.txtCustomer.MinLength = 0
        Me.txtCustomer.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtCustomer.Name = "txtCustomer"
        Me.txtCustomer.NumericValue = 0R
        Me.txtCustomer.ParamName = ""
        Me.txtCustomer.Required = False
        Me.txtCustomer.SearchField1Value = ""
        Me.txtCustomer.SearchField2Value = ""
        Me.txtCustomer.ShowButtonTooltip = False
        Me.txtCustomer.ShowTextBoxTooltip = True
        Me.txtCustomer.Size = New System.Drawing.Size(143, 20)
        Me.txtCustomer.SuppressLookup = False
        Me.txtCustomer.TabIndex = 1
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(261, 10)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomer.TabIndex = 2
        Me.btnBrowseCustomer.Text = "..."
        '
        'lblCustomer
        '
        Me.lblCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomer.Location = New System.Drawing.Point(13, 10)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(92, 20)
        Me.lblCustomer.TabIndex = 0
        Me.lblCustomer.Text = "Customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tmrHandPointer
        '
        Me.tmrHandPointer.Interval = 75
        '
        'grdProductCost
        '
        Me.grdProductCost.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdProductCost.ColourCache = CType(resources.GetObject("grdProductCost.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdProductCost.FieldCalculationObject = Nothing
        Me.grdProductCost.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdProductCost.GridColumnInfo = Nothing
        Me.grdProductCost.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdProductCost.Location = New System.Drawing.Point(6, 148)
        Me.grdProductCost.MainView = Me.gdvProductCost
        Me.grdProductCost.Name = "grdProductCost"
        Me.grdProductCost.NextControl = Nothing
        Me.grdProductCost.PreviousControl = Nothing
        Me.grdProductCost.QueryObject = Nothing
        Me.grdProductCost.ReadOnly = False
        Me.grdProductCost.ShowTopRow = CType(0, Long)
        Me.grdProductCost.Size = New System.Drawing.Size(818, 350)
        Me.grdProductCost.TabIndex = 13
        Me.grdProductCost.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvProductCost})
        '
        'gdvProductCost
        '
        Me.gdvProductCost.AllowDetailRowResizing = True
        Me.gdvProductCost.DontAutoResizeGridConfig = False
        Me.gdvProductCost.GridControl = Me.grdProductCost
        Me.gdvProductCost.GridInit = Nothing
        Me.gdvProductCost.Name = "gdvProductCost"
        Me.gdvProductCost.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvProductCost.OptionsCustomization.AllowFilter = False
        Me.gdvProductCost.OptionsCustomization.AllowGroup = False
        Me.gdvProductCost.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvProductCost.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvProductCost.OptionsNavigation.UseTabKey = False
        Me.gdvProductCost.OptionsView.ShowGroupPanel = False
        Me.gdvProductCost.OptionsView.ShowIndicator = False
        Me.gdvProductCost.ShowBackColourOnSelectedRows = False
        '
        'frmCustomerProductCost
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(831, 544)
        Me.Controls.Add(Me.grdProductCost)
        Me.Controls.Add(Me.txtCustomer)
        Me.Controls.Add(Me.lblCustomer)
        Me.Controls.Add(Me.btnBrowseCustomer)
        Me.Controls.Add(Me.grbMethod)
        Me.Controls.Add(Me.txtProductGroup)
        Me.Controls.Add(Me.txtProduct)
        Me.Controls.Add(Me.dtpEffectiveDate)
        Me.Controls.Add(Me.picHandPointer)
        Me.Controls.Add(Me.btnListProducts)
        Me.Controls.Add(Me.lblProdGroup)
        Me.Controls.Add(Me.btnBrowseProdGroup)
        Me.Controls.Add(Me.lblProduct)
        Me.Controls.Add(Me.btnBrowseProduct)
        Me.Controls.Add(Me.lblEffectiveDate)
        Me.Controls.Add(Me.pnlExit)
        Me.Name = "frmCustomerProductCost"
        Me.Text = "Customer Product Cost Maintenance"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(False)
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grbMethod.ResumeLayout(False)
        Me.grbMethod.PerformLayout()
        Me.pnlType.ResumeLayout(False)
        CType(Me.grdProductCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvProductCost, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnPrint As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnExport As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents frmProgress As AdvancedTextBox.frmProgressBar
    Friend WithEvents txtProductGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents picHandPointer As ICS_DX_Controls.ICS_DX_Picturebox
    Friend WithEvents btnListProducts As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblProdGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseProdGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents grbMethod As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents chkRounding As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents btnFillPrice As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtAmount As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents rdoSetAmountTo As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoDecreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoIncreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents pnlType As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoDollars As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoPercents As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents cmbRoundToNoOfDecimal As ICS_DX_Controls.ICS_DX_Combobox
    Friend WithEvents lblRoundResult As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblCustomer As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseCustomer As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents tmrHandPointer As System.Windows.Forms.Timer
    Friend WithEvents btnCopyFromProductCost As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents grdProductCost As ICSGrid.XtraDBGrid
    Friend WithEvents gdvProductCost As ICSGrid.XtraDBGridView
End Class
End Namespace
