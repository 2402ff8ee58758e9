' Stand-in for DevExpress.XtraTab and DevExpress.XtraBars (commercial WinForms suite, not to be had here):
' tab pages on the WinForms TabControl, and the click handler type of the grid menus.
Namespace DevExpress.XtraTab

    Partial Public Class XtraTabControl
        Inherits TabControl

        Public Sub New()
            ShowToolTips = True
        End Sub

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(value As XtraTabPage)
                SelectedTab = value
            End Set
        End Property
    End Class

    Partial Public Class XtraTabPage
        Inherits TabPage

        ''' <summary>The hint shown over the page's tab.</summary>
        Public Property Tooltip As String
            Get
                Return ToolTipText
            End Get
            Set(value As String)
                ToolTipText = value
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraBars

    ''' <summary>Arguments of a menu item click: the item clicked and the link (menu entry) it was clicked through.</summary>
    Partial Public Class ItemClickEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As Object
        Public ReadOnly Property Link As Object

        Public Sub New(oItem As Object, oLink As Object)
            Item = oItem
            Link = oLink
        End Sub
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

End Namespace
