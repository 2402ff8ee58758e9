Namespace Pricing
Partial Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form

    Friend WithEvents txtPricingTable_6 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_9 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPricingTable_8 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnPricingTable_6 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnPricingTable_8 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPricingTable_7 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblPricingTable_9 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnPricingTable_7 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPricingTable_6 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblNotes As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtNotes As ICS_DX_Controls.ICS_DX_Memobox
    Friend WithEvents lblQtyBreak As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtSupplier As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSupplier As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblSupplier As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblClaimAmount As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtClaimAmount As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents chkSupplierInit As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents grdQtyBreak As ICSGrid.XtraDBGrid
    Friend WithEvents gdvQtyBreak As ICSGrid.XtraDBGridView
    Friend WithEvents grdPricingAuditLog As ICSGrid.XtraDBGrid
    Friend WithEvents gdvPricingAuditLog As ICSGrid.XtraDBGridView
    Friend WithEvents lblPricingAuditLog As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblMaximumQtyType As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseMaximumQtyType As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtMaximumQtyType As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblMaximumValue As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtMaximumQty As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents chkRetain12 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtPricingTable_12 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_12 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPricingTable_12 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkRetain11 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtPricingTable_11 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_11 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPricingTable_11 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkRetain10 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtPricingTable_10 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnPricingTable_10 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPricingTable_10 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkRetainEffectiveDate As ICS_DX_Controls.ICS_DX_Checkbox

End Class
End Namespace
