Imports System.Configuration

Namespace Pricing
    ''' <summary>
    ''' The program's start: reads App.config, creates the handler, the database connection, the
    ''' parameters and the common functions, and runs the main window.
    ''' </summary>
    Public Module modStart

        Public Sub Main()
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(CreateMainWindow())
        End Sub

        ''' <summary>
        ''' Builds the real objects of a session as App.config names them; the main window becomes the
        ''' handler's application object.
        ''' </summary>
        Public Function CreateMainWindow() As frmMain
            Dim chlHandler As New CentralHandlerLibrary.Handler
            chlHandler.UserID = ConfigurationManager.AppSettings("UserID")
            chlHandler.UserName = ConfigurationManager.AppSettings("UserName")

            Dim prmParameters As New ManageParameters.clsManageParameters
            prmParameters.CentralHandler = chlHandler

            Dim frmMainWindow As New frmMain(chlHandler, New CommonLibrary.CommonFunctions, prmParameters)
            chlHandler.ApplicationObject = frmMainWindow
            Return frmMainWindow
        End Function

    End Module
End Namespace
