Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProductListPriceDateListing
    Inherits AdvancedSearch.Listing

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.lblUOM = New ICS_DX_Controls.ICS_DX_Label()
        Me.btnBrowseUOM = New ICS_DX_Controls.ICS_DX_Button()
        Me.txtUOM = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.pnButtons.SuspendLayout()
        Me.GBoxSearch.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.lblUOM)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseUOM)
        Me.GBoxSearch.Controls.Add(Me.txtUOM)
        Me.GBoxSearch.Controls.Add(Me.btnBrowseProduct)
        Me.GBoxSearch.Controls.Add(Me.txtProduct)
        Me.GBoxSearch.Controls.Add(Me.lblProduct)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnClrAdvSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lstCondition, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseUOM, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblUOM, 0)
        '
        'lblProduct
        '
        Me.lblProduct.Location = New System.Drawing.Point(6, 43)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(90, 20)
        Me.lblProduct.TabIndex = 52
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = False
        Me.txtProduct.BrowseButton = Me.btnBrowseProduct
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = False
        Me.txtProduct.ID = CType(0, Long)
        Me.txtProduct.Location = New System.Drawing.Point(93, 43)
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = CType(0, Double)
        Me.txtProduct.ParamName = ""
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.Size = New System.Drawing.Size(263, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 53
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(360, 43)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseProduct.TabIndex = 54
        Me.btnBrowseProduct.Text = "..."
        '
        'lblUOM
        '
        Me.lblUOM.Location = New System.Drawing.Point(2, 67)
        Me.lblUOM.Name = "lblUOM"
        Me.lblUOM.Size = New System.Drawing.Size(90, 20)
        Me.lblUOM.TabIndex = 59
        Me.lblUOM.Text = "UOM"
        Me.lblUOM.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnBrowseUOM
        '
        Me.btnBrowseUOM.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.btnBrowseUOM.Location = New System.Drawing.Point(172, 67)
        Me.btnBrowseUOM.Name = "btnBrowseUOM"
        Me.btnBrowseUOM.Size = New System.Drawing.Size(24, 20)
        Me.btnBrowseUOM.TabIndex = 58
        Me.btnBrowseUOM.Text = "..."
        '
        'txtUOM
        '
        Me.txtUOM.AlwaysExactMatch = False
        Me.txtUOM.BrowseButton = Me.btnBrowseUOM
        Me.txtUOM.Code = ""
        Me.txtUOM.Description = ""
        Me.txtUOM.DetailsObject = Nothing
        Me.txtUOM.DisableMoveToNextField = False
        Me.txtUOM.ID = CType(0, Long)
        Me.txtUOM.Location = New System.Drawing.Point(93, 68)
        Me.txtUOM.MenuName = ""
        Me.txtUOM.Mode = ICS_DX_Controls.DisplayMode.Code
        Me.txtUOM.Name = "txtUOM"
        Me.txtUOM.NumericValue = CType(0, Double)
        Me.txtUOM.ParamName = "UNIT_OF_MEASURE"
        Me.txtUOM.SearchField1Value = ""
        Me.txtUOM.SearchField2Value = ""
        Me.txtUOM.Size = New System.Drawing.Size(77, 20)
        Me.txtUOM.SuppressLookup = False
        Me.txtUOM.TabIndex = 57
        '
        'frmProductListPriceDateListing
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(837, 492)
        Me.Name = "frmProductListPriceDateListing"
        Me.Text = "Product List Price Date"
        Me.pnButtons.ResumeLayout(False)
        Me.GBoxSearch.ResumeLayout(False)
        Me.GBoxSearch.PerformLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
