Namespace Pricing
Partial Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

    Friend WithEvents rdoSupplyAltProduct As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoSupplyAltProdGroup As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents btnBrowseSupplyAltProdGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtSupplyAltProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnSupplyAltProduct As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtSupplyAltProdGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents chkRestrictWarehouse As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents lblFreeQty As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtEndDate As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents txtEffectiveDate As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents pnlCreditorSelection As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoCreditor As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoCreditorGroup As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents btnBrowseCreditorGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCreditor As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCreditor As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtCreditorGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents lblDollar As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents chkSupplierInitiated As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents txtCode As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseCode As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblCode As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtSupplier As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseSupplier As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblSupplier As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblCreditClaim As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtCreditClaim As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnViewCreditClaim As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents grpCustExclusions As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents grdCustExclusions As ICSGrid.XtraDBGrid
    Friend WithEvents gdvCustExclusions As ICSGrid.XtraDBGridView
    Friend WithEvents grpProducts As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents grdProducts As ICSGrid.XtraDBGrid
    Friend WithEvents gdvProducts As ICSGrid.XtraDBGridView
    Friend WithEvents rdoMultiple As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents grpCustomers As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents grdCustomers As ICSGrid.XtraDBGrid
    Friend WithEvents gdvCustomers As ICSGrid.XtraDBGridView
    Friend WithEvents rdoMultiCustomer As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents grpAltProducts As ICS_DX_Controls.ICS_DX_Groupbox
    Friend WithEvents grdDiscountProducts As ICSGrid.XtraDBGrid
    Friend WithEvents gdvDiscountProducts As ICSGrid.XtraDBGridView
    Friend WithEvents rdoMultiSupply As ICS_DX_Controls.ICS_DX_RadioButton
End Class
End Namespace
