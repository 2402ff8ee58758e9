Namespace Pricing
Partial Class frmProductPriceLevels
    Inherits ICS_DX_Controls.ICS_DX_Form

    Friend WithEvents rdoIncreaseBy As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents pnlType As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoDollars As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoPercents As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents lblReportGroup As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseReportGroup As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents txtReportGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseUOM As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblUOM As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtUOM As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents chkActive As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents grdPriceLevelSelect As ICSGrid.XtraDBGrid
    Friend WithEvents gdvPriceLevelSelect As ICSGrid.XtraDBGridView
    Friend WithEvents chkApplyGridPct As ICS_DX_Controls.ICS_DX_Checkbox
    Private WithEvents pnlLegendStyle As ICS_DX_Controls.ICS_DX_Panel
    Private WithEvents lblLegendStyle As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents btnBrowseProductStyle As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblProductStyle As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtProductStyle As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents pnlTop As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents splLeft As ICS_DX_Controls.ICS_DX_Splitter
    Friend WithEvents splRight As ICS_DX_Controls.ICS_DX_Splitter
    Friend WithEvents chkPriceByProductStyle As ICS_DX_Controls.ICS_DX_Checkbox
    Friend WithEvents grdPriceLevel As ICSGrid.XtraDBGrid
    Friend WithEvents gdvPriceLevel As ICSGrid.XtraDBGridView
    Friend WithEvents chkRounding As ICS_DX_Controls.ICS_DX_Checkbox
End Class
End Namespace
