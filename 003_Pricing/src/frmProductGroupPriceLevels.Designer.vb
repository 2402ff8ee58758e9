Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmProductGroupPriceLevels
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProductGroupPriceLevels))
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
        Me.cmbRoundToNoOfDecimal = New ICS_DX_Controls.ICS_DX_Combobox()
        Me.lblRoundResult = New ICS_DX_Controls.ICS_DX_Label()
        Me.chkSelectAll = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.chkUnselectAll = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.btnFill = New ICS_DX_Controls.ICS_DX_Button()
        Me.lstPriceLevel = New ICS_DX_Controls.ICS_DX_CheckedListBox()
        Me.lblSelect = New ICS_DX_Controls.ICS_DX_Label()
        Me.picHandPointer = New ICS_DX_Controls.ICS_DX_Picturebox()
        Me.txtProductGroup = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProdGroup = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.dtpEffectiveDate = New ICS_DX_Controls.ICS_DX_DateEdit()
        Me.btnListGroups = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblProdGroup = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.lblEffectiveDate = New ICS_DX_Controls.ICS_DX_Label()
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnPrint = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExport = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.frmProgress = New AdvancedTextBox.frmProgressBar()
        Me.tmrHandPointer = New System.Windows.Forms.Timer(Me.components)
        Me.grdPriceLevel = New ICSGrid.XtraDBGrid()
        Me.gdvPriceLevel = New ICSGrid.XtraDBGridView()
        Me.grbMethod.SuspendLayout()
        Me.pnlType.SuspendLayout()
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlExit.SuspendLayout()
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grbMethod
        '
        Me.grbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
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
        Me.grbMethod.Controls.Add(Me.btnFill)
        Me.grbMethod.Controls.Add(Me.lstPriceLevel)
        Me.grbMethod.Controls.Add(Me.lblSelect)
        Me.grbMethod.Location = New System.Drawing.Point(252, 3)
        Me.grbMethod.Name = "grbMethod"
        Me.grbMethod.Size = New System.Drawing.Size(574, 133)
        Me.grbMethod.TabIndex = 9
        Me.grbMethod.TabStop = False
        Me.grbMethod.Text = "Method"
        '
        'chkRounding
        '
        Me.chkRounding.Location = New System.Drawing.Point(214, 106)
        Me.chkRounding.Name = "chkRounding"
        Me.chkRounding.Size = New System.Drawing.Size(98, 17)
        Me.chkRounding.TabIndex = 7
        Me.chkRounding.Text = "Use Rounding"
        '
        'btnPreviewResult
        '
        Me.btnPreviewResult.Location = New System.Drawing.Point(314, 102)
        Me.btnPreviewResult.Name = "btnPreviewResult"
        Me.btnPreviewResult.Size = New System.Drawing.Size(104, 24)
        Me.btnPreviewResult.TabIndex = 8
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
        Me.txtAmount.TabIndex = 1
        Me.txtAmount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rdoSetAmountTo
        '
        Me.rdoSetAmountTo.Location = New System.Drawing.Point(9, 67)
        Me.rdoSetAmountTo.Name = "rdoSetAmountTo"
        Me.rdoSetAmountTo.Size = New System.Drawing.Size(118, 16)
        Me.rdoSetAmountTo.TabIndex = 4
        Me.rdoSetAmountTo.Text = "Set amount to"
        Me.rdoSetAmountTo.Properties.CheckBoxOptions.Style = CType(2, DevExpress.XtraEditors.Controls.CheckBoxStyle)
        '
        'rdoDecreaseBy
        '
        Me.rdoDecreaseBy.Location = New System.Drawing.Point(9, 45)
        Me.rdoDecreaseBy.Name = "rdoDecreaseBy"
        Me.rdoDecreaseBy.Size = New System.Drawing.Size(118, 16)
        Me.rdoDecreaseBy.TabIndex = 3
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
        Me.pnlType.Location = New System.Drawing.Point(213, 51)
        Me.pnlType.Name = "pnlType"
        Me.pnlType.Size = New System.Drawing.Size(101, 48)
        Me.pnlType.TabIndex = 2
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
        'cmbRoundToNoOfDecimal
        '
        Me.cmbRoundToNoOfDecimal.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbRoundToNoOfDecimal.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        Me.cmbRoundToNoOfDecimal.Location = New System.Drawing.Point(158, 104)
        Me.cmbRoundToNoOfDecimal.MaxDropDownItems = 7
        Me.cmbRoundToNoOfDecimal.Name = "cmbRoundToNoOfDecimal"
        Me.cmbRoundToNoOfDecimal.Size = New System.Drawing.Size(48, 21)
        Me.cmbRoundToNoOfDecimal.TabIndex = 6
        '
        'lblRoundResult
        '
        Me.lblRoundResult.Location = New System.Drawing.Point(3, 105)
        Me.lblRoundResult.Name = "lblRoundResult"
        Me.lblRoundResult.Size = New System.Drawing.Size(146, 19)
        Me.lblRoundResult.TabIndex = 5
        Me.lblRoundResult.Text = "Round results to precision"
        Me.lblRoundResult.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'chkSelectAll
        '
        Me.chkSelectAll.Location = New System.Drawing.Point(321, 26)
        Me.chkSelectAll.Name = "chkSelectAll"
        Me.chkSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkSelectAll.Size = New System.Drawing.Size(98, 16)
        Me.chkSelectAll.TabIndex = 9
        Me.chkSelectAll.Text = "Select All"
        '
        'chkUnselectAll
        '
        Me.chkUnselectAll.Location = New System.Drawing.Point(321, 42)
        Me.chkUnselectAll.Name = "chkUnselectAll"
        Me.chkUnselectAll.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkUnselectAll.Size = New System.Drawing.Size(98, 16)
        Me.chkUnselectAll.TabIndex = 10
        Me.chkUnselectAll.Text = "Unselect All"
        '
        'btnFill
        '
        Me.btnFill.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnFill.Location = New System.Drawing.Point(425, 102)
        Me.btnFill.Name = "btnFill"
        Me.btnFill.Size = New System.Drawing.Size(141, 24)
        Me.btnFill.TabIndex = 13
        Me.btnFill.Text = "&Fill Default Price"
        '
        'lstPriceLevel
        '
        Me.lstPriceLevel.CheckOnClick = True
        Me.lstPriceLevel.Location = New System.Drawing.Point(425, 26)
        Me.lstPriceLevel.Name = "lstPriceLevel"
        Me.lstPriceLevel.Size = New System.Drawing.Size(141, 64)
        Me.lstPriceLevel.TabIndex = 12
        '
        'lblSelect
        '
        Me.lblSelect.Location = New System.Drawing.Point(423, 8)
        Me.lblSelect.Name = "lblSelect"
        Me.lblSelect.Size = New System.Drawing.Size(119, 16)
        Me.lblSelect.TabIndex = 11
        Me.lblSelect.Text = "Select Price To Fill"
        Me.lblSelect.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'picHandPointer
        '
        Me.picHandPointer.Image = CType(resources.GetObject("picHandPointer.Image"), System.Drawing.Image)
        Me.picHandPointer.Location = New System.Drawing.Point(201, 89)
        Me.picHandPointer.Name = "picHandPointer"
        Me.picHandPointer.Size = New System.Drawing.Size(28, 16)
        Me.picHandPointer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picHandPointer.TabIndex = 65
        Me.picHandPointer.TabStop = False
        Me.picHandPointer.Visible = False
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
        Me.txtProductGroup.Location = New System.Drawing.Point(96, 8)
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
        Me.txtProductGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtProductGroup.SuppressLookup = False
        Me.txtProductGroup.TabIndex = 1
        '
        'btnBrowseProdGroup
        '
        Me.btnBrowseProdGroup.Location = New System.Drawing.Point(216, 8)
        Me.btnBrowseProdGroup.Name = "btnBrowseProdGroup"
        Me.btnBrowseProdGroup.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProdGroup.TabIndex = 2
        Me.btnBrowseProdGroup.Text = "..."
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
        Me.txtUOM.Location = New System.Drawing.Point(96, 34)
        Me.txtUOM.MaxLength = 20
        Me.txtUOM.MenuName = ""
        Me.txtUOM.MinLength = 0
        Me.txtUOM.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtUOM.Name = "txtUOM"
        Me.txtUOM.NumericValue = 0R
        Me.txtUOM.ParamName = "UNIT_OF_MEASURE"
        Me.txtUOM.Required = False
        Me.txtUOM.SearchField1Value = ""
        Me.txtUOM.SearchField2Value = ""
        Me.txtUOM.ShowButtonTooltip = False
        Me.txtUOM.ShowTextBoxTooltip = True
        Me.txtUOM.Size = New System.Drawing.Size(116, 20)
        Me.txtUOM.SuppressLookup = False
        Me.txtUOM.TabIndex = 4
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.Location = New System.Drawing.Point(216, 34)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUOM.TabIndex = 5
        Me.btnBrowseUOM.Text = "..."
        '
        'dtpEffectiveDate
        '
        Me.dtpEffectiveDate.Checked = False
        Me.dtpEffectiveDate.CustomFormat = "ddd, dd MMM yyyy"
        Me.dtpEffectiveDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpEffectiveDate.Location = New System.Drawing.Point(96, 60)
        Me.dtpEffectiveDate.Name = "dtpEffectiveDate"
        Me.dtpEffectiveDate.Size = New System.Drawing.Size(143, 20)
        Me.dtpEffectiveDate.TabIndex = 7
        '
        'btnListGroups
        '
        Me.btnListGroups.Location = New System.Drawing.Point(96, 86)
        Me.btnListGroups.Name = "btnListGroups"
        Me.btnListGroups.Size = New System.Drawing.Size(97, 24)
        Me.btnListGroups.TabIndex = 8
        Me.btnListGroups.Text = "&List Products"
        '
        'lblProdGroup
        '
        Me.lblProdGroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdGroup.Location = New System.Drawing.Point(7, 8)
        Me.lblProdGroup.Name = "lblProdGroup"
        Me.lblProdGroup.Size = New System.Drawing.Size(81, 20)
        Me.lblProdGroup.TabIndex = 0
        Me.lblProdGroup.Text = "Product Group"
        Me.lblProdGroup.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUOM
        '
        Me.lblUOM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUOM.Location = New System.Drawing.Point(7, 34)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(81, 20)
        Me.lblUOM.TabIndex = 3
        Me.lblUOM.Text = "UOM"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblEffectiveDate
        '
        Me.lblEffectiveDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEffectiveDate.Location = New System.Drawing.Point(7, 60)
        Me.lblEffectiveDate.Name = "lblEffectiveDate"
        Me.lblEffectiveDate.Size = New System.Drawing.Size(81, 20)
        Me.lblEffectiveDate.TabIndex = 6
        Me.lblEffectiveDate.Text = "Effective Date"
        Me.lblEffectiveDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnPrint)
        Me.pnlExit.Controls.Add(Me.btnExport)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Controls.Add(Me.frmProgress)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 499)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(835, 40)
        Me.pnlExit.TabIndex = 11
        '
        'btnPrint
        '
        Me.btnPrint.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrint.Location = New System.Drawing.Point(674, 8)
        Me.btnPrint.Name = "btnPrint"
        Me.btnPrint.Size = New System.Drawing.Size(76, 24)
        Me.btnPrint.TabIndex = 2
        Me.btnPrint.Text = "&Print"
        '
        'btnExport
        '
        Me.btnExport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExport.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExport.Location = New System.Drawing.Point(592, 8)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(76, 24)
        Me.btnExport.TabIndex = 1
        Me.btnExport.Text = "&Export"
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(756, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 3
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(510, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 24)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "&Save"
        '
        'frmProgress
        '
        Me.frmProgress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.frmProgress.ClientSize = New System.Drawing.Size(496, 32)
        Me.frmProgress.ControlBox = False
        Me.frmProgress.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.frmProgress.LabelAlignment = AdvancedTextBox.EnumLabelAlignment.centre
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
        'tmrHandPointer
        '
        Me.tmrHandPointer.Interval = 75
        '
        'grdPriceLevel
        '
        Me.grdPriceLevel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdPriceLevel.ColourCache = CType(resources.GetObject("grdPriceLevel.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdPriceLevel.FieldCalculationObject = Nothing
        Me.grdPriceLevel.GetDataTime = CType(0, Decimal)
        Me.grdPriceLevel.GridColumnInfo = Nothing
        Me.grdPriceLevel.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdPriceLevel.Location = New System.Drawing.Point(3, 145)
        Me.grdPriceLevel.MainView = Me.gdvPriceLevel
        Me.grdPriceLevel.Name = "grdPriceLevel"
        Me.grdPriceLevel.NextControl = Nothing
        Me.grdPriceLevel.PreviousControl = Nothing
        Me.grdPriceLevel.QueryObject = Nothing
        Me.grdPriceLevel.ReadOnly = False
        Me.grdPriceLevel.ShowTopRow = CType(0, Long)
        Me.grdPriceLevel.Size = New System.Drawing.Size(827, 350)
        Me.grdPriceLevel.TabIndex = 10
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
        'frmProductGroupPriceLevels
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(835, 539)
        Me.Controls.Add(Me.grdPriceLevel)
        Me.Controls.Add(Me.grbMethod)
        Me.Controls.Add(Me.picHandPointer)
        Me.Controls.Add(Me.txtProductGroup)
        Me.Controls.Add(Me.txtUOM)
        Me.Controls.Add(Me.dtpEffectiveDate)
        Me.Controls.Add(Me.btnListGroups)
        Me.Controls.Add(Me.lblProdGroup)
        Me.Controls.Add(Me.lblUOM)
        Me.Controls.Add(Me.btnBrowseProdGroup)
        Me.Controls.Add(Me.btnBrowseUOM)
        Me.Controls.Add(Me.lblEffectiveDate)
        Me.Controls.Add(Me.pnlExit)
        Me.Name = "frmProductGroupPriceLevels"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Product Group Price Levels"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.grbMethod.ResumeLayout(False)
        Me.grbMethod.PerformLayout()
        Me.pnlType.ResumeLayout(False)
        CType(Me.picHandPointer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlExit.ResumeLayout(False)
        CType(Me.grdPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvPriceLevel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents grbMethod As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents chkRounding As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents btnPreviewResult As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtAmount As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents rdoSetAmountTo As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoDecreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoIncreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents pnlType As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoDollars As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoPercents As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents cmbRoundToNoOfDecimal As ICS_DX_Controls.ICS_DX_Combobox
    Friend WithEvents lblRoundResult As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkSelectAll As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkUnselectAll As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents btnFill As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lstPriceLevel As ICS_DX_Controls.ICS_DX_CheckedListBox
    Friend WithEvents lblSelect As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents picHandPointer As ICS_DX_Controls.ICS_DX_Picturebox
    Friend WithEvents txtProductGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProdGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents btnListGroups As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblProdGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnPrint As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnExport As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents frmProgress As AdvancedTextBox.frmProgressBar
    Friend WithEvents tmrHandPointer As System.Windows.Forms.Timer
    Friend WithEvents grdPriceLevel As ICSGrid.XtraDBGrid
    Friend WithEvents gdvPriceLevel As ICSGrid.XtraDBGridView

End Class
End Namespace
