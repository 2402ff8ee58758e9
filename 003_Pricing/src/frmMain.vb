Namespace Pricing
    ''' <summary>
    ''' The main window: its menu lists each screen of the module under its menu key, and it opens the
    ''' screen registered under a key for the screens that open one another.
    ''' </summary>
    Public Class frmMain
        Inherits Form
        Implements CentralHandlerLibrary.IApplicationObject

        Public ReadOnly Property Handler As CentralHandlerLibrary.Handler
        Private ReadOnly _cmlFunction As CommonLibrary.CommonFunctions
        Private ReadOnly _prmParameters As ManageParameters.clsManageParameters
        Private ReadOnly _mnuPricing As New ToolStripMenuItem("&Pricing")

        ''' <summary>Menu key and caption of each screen on the menu, in menu order.</summary>
        Public Shared ReadOnly MenuScreens As String(,) = New String(-1, 1) {}

        Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal cmlFunction As CommonLibrary.CommonFunctions, ByVal prmParameters As ManageParameters.clsManageParameters)
            Handler = chlHandler
            _cmlFunction = cmlFunction
            _prmParameters = prmParameters

            Text = "Pricing"
            IsMdiContainer = True
            Size = New Size(1024, 720)
            WindowState = FormWindowState.Maximized
            Dim mnsMain As New MenuStrip
            mnsMain.Items.Add(_mnuPricing)
            For iScreen As Integer = 0 To MenuScreens.GetUpperBound(0)
                Dim sKey As String = MenuScreens(iScreen, 0)
                Dim mnuItem As New ToolStripMenuItem(MenuScreens(iScreen, 1)) With {.Name = sKey}
                AddHandler mnuItem.Click, Sub() GetMenuForm(sKey, True)
                _mnuPricing.DropDownItems.Add(mnuItem)
            Next
            MainMenuStrip = mnsMain
            Controls.Add(mnsMain)
        End Sub

        Public Property CursorOfApplication As Cursor Implements CentralHandlerLibrary.IApplicationObject.Cursor
            Get
                Return Cursor
            End Get
            Set(ByVal value As Cursor)
                Cursor = value
            End Set
        End Property

        ''' <summary>
        ''' A new form for the menu key, or Nothing for a key that opens no screen of this module.
        ''' With bShow the form opens inside the main window at once.
        ''' </summary>
        Public Function GetMenuForm(ByVal sMenuKey As String, ByVal bShow As Boolean) As Form Implements CentralHandlerLibrary.IApplicationObject.GetMenuForm
            Dim frmScreen As Form = CreateForm(sMenuKey)
            If frmScreen IsNot Nothing Then
                frmScreen.MdiParent = Me
                If bShow Then frmScreen.Show()
            End If
            Return frmScreen
        End Function

        Public Function GetForm(ByVal sMenuKey As String) As Form Implements CentralHandlerLibrary.IApplicationObject.GetForm
            Return GetMenuForm(sMenuKey, False)
        End Function

        Private Function CreateForm(ByVal sMenuKey As String) As Form
            Select Case sMenuKey.ToLowerInvariant()
            End Select
            Return Nothing
        End Function

    End Class
End Namespace
