Namespace Multilingual
    ''' <summary>
    ''' The language settings of the signed-in user: the default language, the user's language and
    ''' the display formats of that language by name (tables Language, LanguageFormat, SystemUser).
    ''' </summary>
    Public Class Language
        Private ReadOnly _chlHandler As CentralHandlerLibrary.Handler
        Private _lDefaultLanguageID As Long = -1
        Private _lCurrentLanguageID As Long = -1
        Private ReadOnly _dicFormats As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler)
            _chlHandler = chlHandler
        End Sub

        ''' <summary>The language marked IsDefault in table Language.</summary>
        Public ReadOnly Property DefaultLanguageID As Long
            Get
                If _lDefaultLanguageID < 0 Then
                    _lDefaultLanguageID = CLng(Val(_chlHandler.ReadValue("SELECT [ID] FROM [Language] WHERE [IsDefault] = 1 ORDER BY [ID]")))
                End If
                Return _lDefaultLanguageID
            End Get
        End Property

        ''' <summary>The signed-in user's language (SystemUser.LanguageID), else the default language.</summary>
        Public ReadOnly Property CurrentLanguageID As Long
            Get
                If _lCurrentLanguageID < 0 Then
                    Dim lLanguageID As Long = CLng(Val(_chlHandler.ReadValue("SELECT [LanguageID] FROM [SystemUser] WHERE [ID] = @p0", CLng(Val(_chlHandler.UserID)))))
                    _lCurrentLanguageID = If(lLanguageID > 0, lLanguageID, DefaultLanguageID)
                End If
                Return _lCurrentLanguageID
            End Get
        End Property

        ''' <summary>
        ''' The .NET format string of a named display format (Decimal, Currency, Date_Short ...) in the
        ''' current language, else in the default language; "" (general format) for an unknown name.
        ''' </summary>
        Public Function Formats(ByVal sFormatName As String) As String
            If sFormatName Is Nothing Then sFormatName = ""
            Dim sFormat As String = Nothing
            If Not _dicFormats.TryGetValue(sFormatName, sFormat) Then
                Dim oFormat As Object = _chlHandler.ReadValue("SELECT [FormatString] FROM [LanguageFormat] WHERE [FormatName] = @p0 AND [LanguageID] IN (@p1, @p2) ORDER BY CASE WHEN [LanguageID] = @p1 THEN 0 ELSE 1 END", sFormatName, CurrentLanguageID, DefaultLanguageID)
                sFormat = If(oFormat Is Nothing OrElse IsDBNull(oFormat), "", CStr(oFormat))
                _dicFormats(sFormatName) = sFormat
            End If
            Return sFormat
        End Function
    End Class

    ''' <summary>
    ''' Formats numbers and dates for display with the named formats of the user's language
    ''' (the handler's MultiLingualObject, the connection's mlpProcessor).
    ''' </summary>
    Public Class MLProcessor
        Private ReadOnly _typLanguage As Language

        Public Sub New(ByVal typLanguage As Language)
            _typLanguage = typLanguage
        End Sub

        Public Function FormatNumber(ByVal dblValue As Double, ByVal sFormatName As String) As String
            Dim sFormat As String = _typLanguage.Formats(sFormatName)
            Return If(sFormat = "", dblValue.ToString, dblValue.ToString(sFormat))
        End Function

        Public Function FormatDate(ByVal dteValue As Date, ByVal sFormatName As String) As String
            Dim sFormat As String = _typLanguage.Formats(sFormatName)
            Return If(sFormat = "", dteValue.ToShortDateString, dteValue.ToString(sFormat))
        End Function
    End Class
End Namespace
