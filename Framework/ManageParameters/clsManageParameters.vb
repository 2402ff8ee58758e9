Namespace ManageParameters
    ''' <summary>
    ''' Reads the Param table: parameter rows by group, code and ID.
    ''' </summary>
    Public Class clsManageParameters
        Public Property CentralHandler As CentralHandlerLibrary.Handler
    End Class
End Namespace
