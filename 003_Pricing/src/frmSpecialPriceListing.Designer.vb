Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSpecialPriceListing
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

    Friend WithEvents chkActive As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomer As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblCustomer As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkActive = New ICS_DX_Controls.ICS_DX_Checkbox()
        Me.txtCustomer = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.txtUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseCustomer = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblCustomer = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnReport
        '
        '
        'btnExit
        '
        '
        'btnExport
        '
        '
        'btnSelect
        '
        '
        'pnButtons
        '
        Me.pnButtons.Controls.Add(Me.chkActive)
        Me.pnButtons.Controls.SetChildIndex(Me.btnReport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExit, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnExport, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.btnSelect, 0)
        Me.pnButtons.Controls.SetChildIndex(Me.chkActive, 0)
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.txtCustomer)
        Me.GBoxSearch.Controls.Add(Me.txtUOM)
        Me.GBoxSearch.Controls.Add(Me.txtProduct)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseCustomer)
        Me.GBoxSearch.Controls.Add(Me.lblCustomer)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseUOM)
        Me.GBoxSearch.Controls.Add(Me.lblUOM)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseProduct)
        Me.GBoxSearch.Controls.Add(Me.lblProduct)
        Me.GBoxSearch.Size = New System.Drawing.Size(821, 123)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnClrAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lstCondition, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblCustomer, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseCustomer, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtCustomer, 0)
        '
        'dgListing
        '
        Me.dgListing.Location = New System.Drawing.Point(8, 123)
        Me.dgListing.Size = New System.Drawing.Size(821, 304)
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
        Me.txtCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtCustomer.ID = CType(0, Long)
        Me.txtCustomer.Location = New System.Drawing.Point(136, 47)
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
        Me.txtCustomer.TabIndex = 53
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
        Me.txtUOM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtUOM.ID = CType(0, Long)
        Me.txtUOM.Location = New System.Drawing.Point(136, 95)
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
        Me.txtUOM.TabIndex = 59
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
        Me.txtProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.txtProduct.ID = CType(0, Long)
        Me.txtProduct.Location = New System.Drawing.Point(136, 71)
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
        Me.txtProduct.TabIndex = 56
        '
        'btnBrowseCustomer
        '
        Me.btnBrowseCustomer.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseCustomer.Location = New System.Drawing.Point(316, 47)
        Me.btnBrowseCustomer.Name = "btnBrowseCustomer"
        Me.btnBrowseCustomer.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseCustomer.TabIndex = 54
        Me.btnBrowseCustomer.Text = "..."
        '
        'lblCustomer
        '
        Me.lblCustomer.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblCustomer.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblCustomer.Location = New System.Drawing.Point(15, 47)
        Me.lblCustomer.Name = "lblCustomer"
        Me.lblCustomer.Size = New System.Drawing.Size(110, 20)
        Me.lblCustomer.TabIndex = 52
        Me.lblCustomer.Text = "Customer"
        Me.lblCustomer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseUOM.Location = New System.Drawing.Point(316, 95)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUOM.TabIndex = 60
        Me.btnBrowseUOM.Text = "..."
        '
        'lblUOM
        '
        Me.lblUOM.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblUOM.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblUOM.Location = New System.Drawing.Point(15, 95)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(110, 20)
        Me.lblUOM.TabIndex = 58
        Me.lblUOM.Text = "Unit of Measure"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseProduct.Location = New System.Drawing.Point(316, 71)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseProduct.TabIndex = 57
        Me.btnBrowseProduct.Text = "..."
        '
        'lblProduct
        '
        Me.lblProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblProduct.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.lblProduct.Location = New System.Drawing.Point(15, 71)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(110, 20)
        Me.lblProduct.TabIndex = 55
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmSpecialPriceListing
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(837, 492)
        Me.Name = "frmSpecialPriceListing"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
