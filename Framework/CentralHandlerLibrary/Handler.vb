Namespace CentralHandlerLibrary
    ''' <summary>
    ''' The central handler: the signed-in user, the database, the main window and the error and
    ''' message handling that every class of the module goes through.
    ''' </summary>
    Public Class Handler
        Public Property UserID As String = ""
        Public Property UserName As String = ""
        Public Property DatabaseObject As DBConnector.iDatabaseInterface
        Public Property ApplicationObject As IApplicationObject
        ''' <summary>When set, messages and errors are logged instead of shown (runs without a person).</summary>
        Public Property SuppressMessages As Boolean
        ''' <summary>Every error handled since the start, newest last.</summary>
        Public ReadOnly Property ErrorLog As New List(Of String)

        Public Sub Err_Handler(ByVal sMethodName As String, ByVal exError As Object, Optional ByVal eStyle As MsgBoxStyle = MsgBoxStyle.Critical)
            Dim sMessage As String = If(TypeOf exError Is Exception, CType(exError, Exception).Message, CStr(exError))
            LogError(sMethodName, sMessage)
            If Not SuppressMessages Then MsgBox(sMessage, eStyle, sMethodName)
        End Sub

        Public Sub LogError(ByVal sMethodName As String, ByVal sMessage As String)
            ErrorLog.Add(sMethodName & ": " & sMessage)
            Trace.WriteLine(sMethodName & ": " & sMessage)
        End Sub
    End Class
End Namespace
