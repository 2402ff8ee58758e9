Namespace ICS_DX_Controls
    ''' <summary>What a look-up box (ICS_DX_Textbox_Advanced) shows and allows.</summary>
    Public Enum DisplayMode
        ''' <summary>Shows the record's code; typing a code looks the record up.</summary>
        Code = 0
        ''' <summary>Shows the record's description; typing looks up by code, then by description.</summary>
        Text = 1
        ''' <summary>Shows and looks up the record's code like Code; the code's number is also in NumericValue.</summary>
        Numeric = 2
        ''' <summary>Shows the record's code and cannot be changed.</summary>
        NoUpdate = 3
    End Enum

    Public Class ICS_DX_Button
        Inherits DevExpress.XtraEditors.SimpleButton
    End Class

    Public Class ICS_DX_Label
        Inherits DevExpress.XtraEditors.LabelControl
    End Class

    Public Class ICS_DX_Checkbox
        Inherits DevExpress.XtraEditors.CheckEdit
    End Class

    ''' <summary>
    ''' A check edit drawn as a radio button: checking one clears the other radio buttons of the same
    ''' container, and clicking a checked one leaves it checked.
    ''' </summary>
    Public Class ICS_DX_RadioButton
        Inherits DevExpress.XtraEditors.CheckEdit

        Public Sub New()
            Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            If AutoCheck AndAlso Checked Then Exit Sub
            MyBase.OnClick(e)
        End Sub

        Protected Overrides Sub OnCheckedChanged(ByVal e As EventArgs)
            If Checked AndAlso Parent IsNot Nothing Then
                For Each ctlSibling As Control In Parent.Controls
                    If ctlSibling IsNot Me AndAlso TypeOf ctlSibling Is ICS_DX_RadioButton Then CType(ctlSibling, ICS_DX_RadioButton).Checked = False
                Next
            End If
            MyBase.OnCheckedChanged(e)
        End Sub
    End Class

    Public Class ICS_DX_Panel
        Inherits DevExpress.XtraEditors.PanelControl
    End Class

    Public Class ICS_DX_Groupbox
        Inherits DevExpress.XtraEditors.GroupControl
    End Class

    Public Class ICS_DX_DateEdit
        Inherits DevExpress.XtraEditors.DateEdit
    End Class

    Public Class ICS_DX_Combobox
        Inherits DevExpress.XtraEditors.ComboBoxEdit
    End Class

    ''' <summary>A splitter bar docked beside a panel (width 10 in the screens), left by default.</summary>
    Public Class ICS_DX_Splitter
        Inherits Splitter
    End Class

    Public Class ICS_DX_Picturebox
        Inherits DevExpress.XtraEditors.PictureEdit
    End Class

    Public Class ICS_DX_CheckedListBox
        Inherits DevExpress.XtraEditors.CheckedListBoxControl
    End Class

    Public Class ICS_DX_Tab
        Inherits DevExpress.XtraTab.XtraTabControl
    End Class

    Public Class ICS_DX_TabPage
        Inherits DevExpress.XtraTab.XtraTabPage
    End Class

    ''' <summary>
    ''' A text box that moves to the next field on Enter (unless DisableMoveToNextField) and raises
    ''' EnterKey_Pressed, and marks itself when it is Required and empty or shorter than MinLength.
    ''' </summary>
    Public Class ICS_DX_Textbox
        Inherits DevExpress.XtraEditors.TextEdit

        Public Event EnterKey_Pressed(ByVal sender As Object)

        Public Property MinLength As Integer
        Public Property Required As Boolean
        Public Property DisableMoveToNextField As Boolean

        ''' <summary>Enter belongs to the box (not to the form's default button).</summary>
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Return keyData = Keys.Enter OrElse MyBase.IsInputKey(keyData)
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            MyBase.OnKeyDown(e)
            If e.KeyCode = Keys.Enter AndAlso Not e.Handled Then
                e.SuppressKeyPress = True
                OnEnterKey()
                RaiseEvent EnterKey_Pressed(Me)
                If Not DisableMoveToNextField AndAlso FindForm() IsNot Nothing Then FindForm().SelectNextControl(Me, True, True, True, True)
            End If
        End Sub

        ''' <summary>Runs on Enter before EnterKey_Pressed is raised.</summary>
        Protected Overridable Sub OnEnterKey()
        End Sub

        Protected Overrides Sub OnValidated(ByVal e As EventArgs)
            MyBase.OnValidated(e)
            modTextCheck.MarkText(Me, Required, MinLength)
        End Sub
    End Class

    Public Class ICS_DX_Memobox
        Inherits DevExpress.XtraEditors.MemoEdit

        Public Property MinLength As Integer
        Public Property Required As Boolean

        Protected Overrides Sub OnValidated(ByVal e As EventArgs)
            MyBase.OnValidated(e)
            modTextCheck.MarkText(Me, Required, MinLength)
        End Sub
    End Class

    ''' <summary>Marks a text control whose text is missing or too short (an error icon beside it).</summary>
    Friend Module modTextCheck
        Private ReadOnly _errProvider As New ErrorProvider With {.BlinkStyle = ErrorBlinkStyle.NeverBlink}

        Friend Sub MarkText(ByVal ctlText As Control, ByVal bRequired As Boolean, ByVal iMinLength As Integer)
            Dim iLength As Integer = ctlText.Text.Trim.Length
            If bRequired AndAlso iLength = 0 Then
                _errProvider.SetError(ctlText, "A value is required.")
            ElseIf iLength > 0 AndAlso iLength < iMinLength Then
                _errProvider.SetError(ctlText, "At least " & iMinLength & " characters are required.")
            Else
                _errProvider.SetError(ctlText, "")
            End If
        End Sub
    End Module
End Namespace

Namespace ICS_DX_Controls.ICS_DevExpress_Controls.Constants_and_Enumerators
    ''' <summary>A Yes/No flag that may also be left unspecified (None: take it from the settings).</summary>
    Public Enum BooleanFlags
        None = -1
    End Enum
End Namespace
