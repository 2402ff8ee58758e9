Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProductCostListing
	Inherits AdvancedSearch.Listing

	'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
	Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblProduct = New ICS_DX_Controls.ICS_DX_Label()
        Me.txtProduct = New ICS_DX_Controls.ICS_DX_Textbox_Advanced()
        Me.btnBrowseProduct = New ICS_DX_Controls.ICS_DX_Button()
        Me.GBoxSearch.SuspendLayout()
        Me.pnButtons.SuspendLayout()
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GBoxSearch
        '
        Me.GBoxSearch.Controls.Add(Me.btnBrowseProduct)
        Me.GBoxSearch.Controls.Add(Me.txtProduct)
        Me.GBoxSearch.Controls.Add(Me.lblProduct)
        Me.GBoxSearch.Name = "GBoxSearch"
        Me.GBoxSearch.Controls.SetChildIndex(Me.lblProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.btnBrowseProduct, 0)
        Me.GBoxSearch.Controls.SetChildIndex(Me.txtSearch, 0)
        '
        'txtSearch
        '
        Me.txtSearch.Name = "txtSearch"
        '
        'btnSelect
        '
        Me.btnSelect.Name = "btnSelect"
        '
        'btnExport
        '
        Me.btnExport.Name = "btnExport"
        '
        'btnReport
        '
        Me.btnReport.Name = "btnReport"
        '
        'btnExit
        '
        Me.btnExit.Name = "btnExit"
        '
        'pnButtons
        '
        Me.pnButtons.Name = "pnButtons"
        '
        'dgListing
        '
        Me.dgListing.Name = "dgListing"
        '
        'lblProduct
        '
        Me.lblProduct.Location = New System.Drawing.Point(6, 66)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(61, 20)
        Me.lblProduct.TabIndex = 52
        Me.lblProduct.Text = "Product"
        Me.lblProduct.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtProduct
        '
        Me.txtProduct.AlwaysExactMatch = False
        Me.txtProduct.Code = ""
        Me.txtProduct.Description = ""
        Me.txtProduct.DetailsObject = Nothing
        Me.txtProduct.DisableMoveToNextField = False
        Me.txtProduct.ID = CType(0, Long)
        Me.txtProduct.Location = New System.Drawing.Point(73, 66)
        Me.txtProduct.MenuName = "mnuIMS_Product_Listbox"
        Me.txtProduct.Mode = ICS_DX_Controls.DisplayMode.Text
        Me.txtProduct.Name = "txtProduct"
        Me.txtProduct.NumericValue = 0R
        Me.txtProduct.ParamName = ""
        Me.txtProduct.SearchField1Value = ""
        Me.txtProduct.SearchField2Value = ""
        Me.txtProduct.Size = New System.Drawing.Size(287, 20)
        Me.txtProduct.SuppressLookup = False
        Me.txtProduct.TabIndex = 53
        Me.txtProduct.Text = ""
        '
        'btnBrowseProduct
        '
        Me.btnBrowseProduct.Location = New System.Drawing.Point(366, 66)
        Me.btnBrowseProduct.Name = "btnBrowseProduct"
        Me.btnBrowseProduct.Size = New System.Drawing.Size(23, 20)
        Me.btnBrowseProduct.TabIndex = 54
        Me.btnBrowseProduct.Text = "..."
        '
        'frmProductCostListing
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(837, 492)
        Me.Name = "frmProductCostListing"
        Me.GBoxSearch.ResumeLayout(False)
        Me.pnButtons.ResumeLayout(False)
        CType(Me.dgListing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
