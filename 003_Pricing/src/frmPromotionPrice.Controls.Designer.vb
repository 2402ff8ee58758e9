Namespace Pricing
Partial Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form

    Friend WithEvents lblWarehouse As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtWarehouse As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseWarehouse As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCustomerGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomerGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCustomer As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCustomer As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents rdoCustomerGroup As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoCustomer As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents dtpEndDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEndDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblDescription As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtDescription As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents rdoProduct As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents btnBrowseProductGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents rdoProductGroup As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtProductGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSalesUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblSalesUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtSalesUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtSalesQty As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents lblSalesQty As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblRepeatsPerSale As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtRepeatLimit As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents rdoDiscount As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoSupplyFree As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents txtFreeQty As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents lblLeastvalue As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnClear As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents chkActive As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents lblLastUpdatedDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblLastUpdated As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtDiscount As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents rdoSupplyAlt As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents txtSupplyAltPrice As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents btnBrowseSupplyAltUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblSupplyAltUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtSupplyAltUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtSupplyAltQty As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents lblSupplyAltQty As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents pnlProductSelection As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents pnlCustomerSelection As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents chkLimitRepeats As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents pnlAltProductSelection As ICS_DX_Controls.ICS_DX_Panel
End Class
End Namespace
