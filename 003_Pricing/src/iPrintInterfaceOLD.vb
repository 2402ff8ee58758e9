' Declares a print contract taking a parent form, a StdGrid and a paper layout, returning a
' Boolean.
Imports ICSGrid

Namespace Pricing
Public Interface iPrintInterfaceOLD
    Function Print(frmParentForm As System.Windows.Forms.Form,
                   dgrDataGrid As StdGrid,
                   paperLayout As ICS_Enums.enumPaperLayoutType) As Boolean
End Interface
End Namespace
