' Stand-in for DevExpress.XtraEditors (commercial WinForms suite, not to be had here).
Namespace DevExpress.XtraEditors
End Namespace
