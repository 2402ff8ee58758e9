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
        ''' <summary>Every message given to the user (shown or suppressed), newest last.</summary>
        Public ReadOnly Property MessageLog As New List(Of String)

        Private _typLanguage As Multilingual.Language
        Private _mlpProcessor As Multilingual.MLProcessor
        Private _typSecurity As clsSecurity

#Region "User, language and security"
        ''' <summary>The user's language and its display formats.</summary>
        Public ReadOnly Property Language As Multilingual.Language
            Get
                If _typLanguage Is Nothing Then _typLanguage = New Multilingual.Language(Me)
                Return _typLanguage
            End Get
        End Property

        ''' <summary>Formats numbers and dates in the user's language.</summary>
        Public ReadOnly Property MultiLingualObject As Multilingual.MLProcessor
            Get
                If _mlpProcessor Is Nothing Then _mlpProcessor = New Multilingual.MLProcessor(Language)
                Return _mlpProcessor
            End Get
        End Property

        ''' <summary>The signed-in user's rights.</summary>
        Public ReadOnly Property SecurityObject As clsSecurity
            Get
                If _typSecurity Is Nothing Then _typSecurity = New clsSecurity(Me)
                Return _typSecurity
            End Get
        End Property

        ''' <summary>The first value of a query (values bound as @p0, @p1 ...), Nothing when there is no row.</summary>
        Friend Function ReadValue(ByVal sSQL As String, ByVal ParamArray oValues() As Object) As Object
            If DatabaseObject Is Nothing Then Throw New InvalidOperationException("The handler has no DatabaseObject")
            Dim dstData As DataSet = DatabaseObject.GetDataSet(sSQL, oValues)
            Select Case DatabaseObject.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.False
                    Return dstData.Tables(0).Rows(0)(0)
                Case DBConnector.TrueFalseErrorType.Error
                    Err_Handler("Handler.ReadValue", DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' A select-list item that shows a column in the user's language: the translation from the
        ''' _ML table (alias sMLAlias, joined on its ParamID/…ID) where the current language has one,
        ''' else the column of the base table; followed by a comma.
        ''' </summary>
        Public Function GenerateMLFieldStatement(ByVal sField As String, ByVal sTableAlias As String, ByVal sMLAlias As String, ByVal sAsName As String) As String
            Dim sBase As String = "[" & sTableAlias & "].[" & sField & "]"
            If Language.CurrentLanguageID = Language.DefaultLanguageID Then Return sBase & " AS [" & sAsName & "],"
            Return "ISNULL(CASE WHEN [" & sMLAlias & "].[LanguageID] = " & Language.CurrentLanguageID & " THEN [" & sMLAlias & "].[" & sField & "] END, " & sBase & ") AS [" & sAsName & "],"
        End Function
#End Region

#Region "Errors"
        Public Sub Err_Handler(ByVal sMethodName As String, ByVal exError As Object, Optional ByVal eStyle As MsgBoxStyle = MsgBoxStyle.Critical)
            Dim sMessage As String = If(TypeOf exError Is Exception, CType(exError, Exception).Message, CStr(exError))
            LogError(sMethodName, sMessage)
            If Not SuppressMessages Then MsgBox(sMessage, eStyle, sMethodName)
        End Sub

        ''' <summary>An error of the database layer: the exception with the connector's own error, if it has one.</summary>
        Public Sub Admn_Err_Handler(ByVal exError As Exception, ByVal dbcDatabase As Object)
            Dim sMessage As String = exError.Message
            Dim dbcConnector As DBConnector.iDatabaseInterface = TryCast(dbcDatabase, DBConnector.iDatabaseInterface)
            If dbcConnector IsNot Nothing AndAlso dbcConnector.GetErrorException IsNot Nothing Then sMessage &= vbNewLine & dbcConnector.GetErrorException.Message
            Err_Handler(If(exError.TargetSite Is Nothing, "Admn_Err_Handler", exError.TargetSite.Name), sMessage, MsgBoxStyle.Critical)
        End Sub

        Public Sub LogError(ByVal sMethodName As String, ByVal sMessage As String)
            ErrorLog.Add(sMethodName & ": " & sMessage)
            Trace.WriteLine(sMethodName & ": " & sMessage)
        End Sub
#End Region

#Region "Messages"
        ''' <summary>Shows a message; with SuppressMessages it is only logged and the default button's answer returned.</summary>
        Public Function Msg_Handler(ByVal sMessage As String, Optional ByVal eStyle As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
            MessageLog.Add(sMessage)
            If SuppressMessages Then Return DefaultButtonResult(eStyle)
            Return MsgBox(sMessage, eStyle)
        End Function

        ''' <summary>Shows the message stored under a key, with its arguments (%1, %2 ...) filled in.</summary>
        Public Function MLMsg_Handler(ByVal sMessageKey As String, Optional ByVal eStyle As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal oArgument As Object = Nothing) As MsgBoxResult
            Return Msg_Handler(GetMLMessage(sMessageKey, Arguments(oArgument)), eStyle)
        End Function

        ''' <summary>
        ''' The text of a message in the user's language (table MLMessage, else the default language)
        ''' with %1, %2 ... replaced by the arguments. An unknown key is logged as an error and the key
        ''' and arguments are returned.
        ''' </summary>
        Public Function GetMLMessage(ByVal sMessageKey As String, ByVal ParamArray oArguments() As Object) As String
            Dim sArguments() As String = Arguments(If(oArguments IsNot Nothing AndAlso oArguments.Length = 1, oArguments(0), oArguments))
            Dim oText As Object = Nothing
            Try
                oText = ReadValue("SELECT [MessageText] FROM [MLMessage] WHERE [MessageKey] = @p0 AND [LanguageID] IN (@p1, @p2) ORDER BY CASE WHEN [LanguageID] = @p1 THEN 0 ELSE 1 END", sMessageKey, Language.CurrentLanguageID, Language.DefaultLanguageID)
            Catch ex As Exception
                LogError("GetMLMessage", ex.Message)
            End Try
            If oText Is Nothing OrElse IsDBNull(oText) Then
                LogError("GetMLMessage", "No message text for key " & sMessageKey)
                Return sMessageKey & If(sArguments.Length > 0, ": " & String.Join(", ", sArguments), "")
            End If
            Dim sText As String = CStr(oText)
            For iArgument As Integer = sArguments.Length To 1 Step -1
                sText = sText.Replace("%" & iArgument, sArguments(iArgument - 1))
            Next
            Return sText
        End Function

        ''' <summary>Shows a line on the main window's status bar (and logs it); without one, it is only logged.</summary>
        Public Sub ShowMsgOnStatusBar(ByVal sMessage As String)
            MessageLog.Add(sMessage)
            Dim frmMain As Form = TryCast(ApplicationObject, Form)
            If frmMain Is Nothing Then Return
            Dim stsBar As StatusStrip = frmMain.Controls.OfType(Of StatusStrip).FirstOrDefault
            If stsBar Is Nothing OrElse stsBar.Items.Count = 0 Then Return
            stsBar.Items(0).Text = sMessage
        End Sub

        ''' <summary>A message's arguments as text: an array (String(), Object() ...), one value, or none.</summary>
        Private Function Arguments(ByVal oArgument As Object) As String()
            If oArgument Is Nothing Then Return New String() {}
            If TypeOf oArgument Is String OrElse Not TypeOf oArgument Is IEnumerable Then Return New String() {ArgumentText(oArgument)}
            Return (From oItem As Object In CType(oArgument, IEnumerable) Select ArgumentText(oItem)).ToArray
        End Function

        ''' <summary>An argument as text; a date in the user's short date format.</summary>
        Private Function ArgumentText(ByVal oItem As Object) As String
            If oItem Is Nothing OrElse IsDBNull(oItem) Then Return ""
            If TypeOf oItem Is Date Then Return MultiLingualObject.FormatDate(CDate(oItem), "Date_Short")
            Return CStr(oItem)
        End Function

        ''' <summary>The answer of a message box's default button (DefaultButton1/2/3 of its buttons).</summary>
        Private Shared Function DefaultButtonResult(ByVal eStyle As MsgBoxStyle) As MsgBoxResult
            Dim eButtons() As MsgBoxResult
            Select Case eStyle And 7
                Case MsgBoxStyle.OkCancel : eButtons = {MsgBoxResult.Ok, MsgBoxResult.Cancel}
                Case MsgBoxStyle.AbortRetryIgnore : eButtons = {MsgBoxResult.Abort, MsgBoxResult.Retry, MsgBoxResult.Ignore}
                Case MsgBoxStyle.YesNoCancel : eButtons = {MsgBoxResult.Yes, MsgBoxResult.No, MsgBoxResult.Cancel}
                Case MsgBoxStyle.YesNo : eButtons = {MsgBoxResult.Yes, MsgBoxResult.No}
                Case MsgBoxStyle.RetryCancel : eButtons = {MsgBoxResult.Retry, MsgBoxResult.Cancel}
                Case Else : eButtons = {MsgBoxResult.Ok}
            End Select
            Dim iDefault As Integer = (eStyle And &H300) \ &H100
            Return eButtons(Math.Min(iDefault, eButtons.Length - 1))
        End Function
#End Region
    End Class

    ''' <summary>The signed-in user's rights (tables SystemUser and UserMenuPermission).</summary>
    Public Class clsSecurity
        Private ReadOnly _chlHandler As Handler
        Private _bIsSuperUser As Boolean?

        Public Sub New(ByVal chlHandler As Handler)
            _chlHandler = chlHandler
        End Sub

        Public ReadOnly Property IsSuperUser As Boolean
            Get
                If Not _bIsSuperUser.HasValue Then
                    _bIsSuperUser = Val(_chlHandler.ReadValue("SELECT [IsSuperUser] FROM [SystemUser] WHERE [ID] = @p0", CLng(Val(_chlHandler.UserID)))) = 1
                End If
                Return _bIsSuperUser.Value
            End Get
        End Property

        ''' <summary>Whether the user may use the menu entry (screen or action) with this key.</summary>
        Public Function Permission(ByVal sMenuKey As String) As Boolean
            If IsSuperUser Then Return True
            Return Val(_chlHandler.ReadValue("SELECT [Allowed] FROM [UserMenuPermission] WHERE [UserID] = @p0 AND [MenuKey] = @p1", CLng(Val(_chlHandler.UserID)), sMenuKey)) = 1
        End Function
    End Class

    ''' <summary>A screen that shows one document, by its ID.</summary>
    Public Interface IDocumentID
        Property DocumentID As Long
    End Interface
End Namespace
