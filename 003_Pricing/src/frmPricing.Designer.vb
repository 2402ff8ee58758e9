Namespace Pricing
Partial Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form

    Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents txtPricingTable_3 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_4 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_5 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_2 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_1 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblPricingTable_4 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblPricingTable_3 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblPricingTable_5 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblPricingTable_2 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblPricingTable_1 As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnPricingTable_5 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnPricingTable_2 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnPricingTable_4 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnPricingTable_3 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnPricingTable_1 As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblFixedValue As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtFixedValue As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents btnRateSearch As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnSaveAsNew As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnBrowseEffectiveDate As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents btnClear As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblMinimumValue As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtMinimumValue As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents chkRetain1 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain2 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain3 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain4 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain5 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetainPricingCode As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetainEndDate As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents dtpEndDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblEndDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkRetainReviewDate As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents dtpReviewDate As ICS_DX_Controls.ICS_DX_DateEdit
    Friend WithEvents lblReviewDate As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkRetain9 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain8 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain7 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents chkRetain6 As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtPricingTable_7 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_8 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents txtPricingTable_9 As ICS_DX_Controls.ICS_DX_Textbox_Advanced
End Class
End Namespace
