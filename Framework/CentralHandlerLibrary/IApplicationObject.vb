Namespace CentralHandlerLibrary
    ''' <summary>
    ''' The program's main window as the module sees it: it opens the screen registered under a menu key.
    ''' </summary>
    Public Interface IApplicationObject
        Property Cursor As Cursor
        Function GetMenuForm(ByVal sMenuKey As String, ByVal bShow As Boolean) As Form
        Function GetForm(ByVal sMenuKey As String) As Form
    End Interface
End Namespace
