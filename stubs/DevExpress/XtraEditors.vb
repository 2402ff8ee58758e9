' Stand-in for DevExpress.XtraEditors (commercial WinForms suite, not to be had here): each editor is the
' plain WinForms control closest to it, with the suite's members that the pricing module and the
' Framework call (Properties, Appearance, EditValue ...).
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors

    Public Enum ImageAlignToText
        None
        LeftTop
        LeftCenter
        LeftBottom
        RightTop
        RightCenter
        RightBottom
        TopLeft
        TopCenter
        TopRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Enum ImageLocation
        [Default]
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Enum LabelAutoSizeMode
        [Default]
        None
        Horizontal
        Vertical
    End Enum

#Region "Buttons and labels"

    ''' <summary>Image settings of a button: Image is shown on the button, the rest is kept.</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class SimpleButtonImageOptions
        Friend _btnOwner As ButtonBase

        ''' <summary>
        ''' Kept but not applied, so the button lays its image out as a WinForms button does; the
        ''' suite places the image against the caption by this and by Location.
        ''' </summary>
        Public Property ImageToTextAlignment As ImageAlignToText
        Public Property Location As ImageLocation

        Public Property Image As Image
            Get
                Return _btnOwner.Image
            End Get
            Set(value As Image)
                _btnOwner.Image = value
            End Set
        End Property
    End Class

    Partial Public Class SimpleButton
        Inherits Button

        Private ReadOnly _apAppearance As New AppearanceObject
        Private ReadOnly _typImageOptions As New SimpleButtonImageOptions

        Public Sub New()
            _typImageOptions._btnOwner = Me
            AddHandler _apAppearance.Changed, Sub() _apAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _apAppearance
            End Get
        End Property

        Public ReadOnly Property ImageOptions As SimpleButtonImageOptions
            Get
                Return _typImageOptions
            End Get
        End Property
    End Class

    Partial Public Class LabelControl
        Inherits Label

        Private ReadOnly _apAppearance As New AppearanceObject
        Private _eAutoSizeMode As LabelAutoSizeMode

        Public Sub New()
            AddHandler _apAppearance.Changed, Sub() _apAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _apAppearance
            End Get
        End Property

        ''' <summary>None keeps the set size; Default and Horizontal size the label to its text.</summary>
        Public Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return _eAutoSizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                _eAutoSizeMode = value
                ' Vertical turns AutoSize off here, so the label keeps its set size. In the suite,
                ' Vertical keeps the width, wraps the text and grows the height.
                AutoSize = (value = LabelAutoSizeMode.Default OrElse value = LabelAutoSizeMode.Horizontal)
            End Set
        End Property

        ''' <summary>
        ''' Kept only; the label draws the same for any value. The suite aligns the label's image
        ''' against its text by this setting.
        ''' </summary>
        Public Property ImageAlignToText As ImageAlignToText
    End Class

#End Region

#Region "Text editors"

    Partial Public Class TextEdit
        Inherits TextBox
        Implements ISupportInitialize

        Private ReadOnly _riProperties As RepositoryItemTextEdit
        Private _oEditValue As Object

        Public Sub New()
            _riProperties = CreateRepositoryItem()
            _riProperties.SetOwner(Me)
        End Sub

        Protected Overridable Function CreateRepositoryItem() As RepositoryItemTextEdit
            Return New RepositoryItemTextEdit
        End Function

        Public ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return _riProperties
            End Get
        End Property

        ''' <summary>The value edited: the object last set while the text still shows it, else the text.</summary>
        Public Property EditValue As Object
            Get
                ' With Nothing or DBNull set, this returns the text, an empty string. The suite
                ' returns the null or DBNull that was set.
                If _oEditValue IsNot Nothing AndAlso Convert.ToString(_oEditValue) = Text Then Return _oEditValue
                Return Text
            End Get
            Set(value As Object)
                _oEditValue = If(TypeOf value Is DBNull, Nothing, value)
                Text = Convert.ToString(_oEditValue)
            End Set
        End Property

        Protected Overrides Sub OnReadOnlyChanged(e As EventArgs)
            _riProperties.SyncReadOnly(MyBase.ReadOnly)
            MyBase.OnReadOnlyChanged(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _riProperties.BeginInit()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _riProperties.EndInit()
        End Sub
    End Class

    Partial Public Class ButtonEdit
        Inherits TextEdit

        Protected Overrides Function CreateRepositoryItem() As RepositoryItemTextEdit
            Return New RepositoryItemButtonEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemButtonEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemButtonEdit)
            End Get
        End Property
    End Class

    Partial Public Class MemoEdit
        Inherits TextEdit

        Public Sub New()
            Multiline = True
            AcceptsReturn = True
            WordWrap = True
            ScrollBars = ScrollBars.Vertical
        End Sub

        Protected Overrides Function CreateRepositoryItem() As RepositoryItemTextEdit
            Return New RepositoryItemMemoEdit
        End Function

        Public Shadows ReadOnly Property Properties As RepositoryItemMemoEdit
            Get
                Return DirectCast(MyBase.Properties, RepositoryItemMemoEdit)
            End Get
        End Property
    End Class

#End Region

#Region "Check editor"

    ''' <summary>A check box; with CheckBoxOptions.Style Radio its glyph is drawn round.</summary>
    Partial Public Class CheckEdit
        Inherits CheckBox
        Implements ISupportInitialize

        Private ReadOnly _riProperties As New RepositoryItemCheckEdit

        Public Sub New()
            _riProperties.SetOwner(Me)
            AddHandler _riProperties.PropertiesChanged, Sub() Invalidate()
        End Sub

        Public ReadOnly Property Properties As RepositoryItemCheckEdit
            Get
                Return _riProperties
            End Get
        End Property

        ''' <summary>ValueChecked / ValueUnchecked / ValueGrayed of Properties, by the check state.</summary>
        Public Property EditValue As Object
            Get
                Return _riProperties.GetValue(CheckState)
            End Get
            Set(value As Object)
                CheckState = _riProperties.GetCheckState(value)
            End Set
        End Property

        ''' <summary>A read-only editor keeps its state when clicked.</summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            If _riProperties.ReadOnly AndAlso AutoCheck Then
                AutoCheck = False
                Try
                    MyBase.OnClick(e)
                Finally
                    AutoCheck = True
                End Try
            Else
                MyBase.OnClick(e)
            End If
        End Sub

        Protected Overrides Sub OnCheckedChanged(e As EventArgs)
            MyBase.OnCheckedChanged(e)
            _riProperties.RaiseCheckedChanged(Me)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If _riProperties.CheckBoxOptions.Style <> Global.DevExpress.XtraEditors.Controls.CheckBoxStyle.Radio Then
                MyBase.OnPaint(e)
                Exit Sub
            End If
            ' The radio look: a round glyph on the check side, then the caption.
            e.Graphics.Clear(If(Parent IsNot Nothing AndAlso BackColor = Color.Transparent, Parent.BackColor, BackColor))
            Dim iGlyph As Integer = 13
            Dim bRight As Boolean = (RightToLeft = RightToLeft.Yes)
            Dim iTop As Integer = (Height - iGlyph) \ 2
            Dim rctGlyph As New Rectangle(If(bRight, Width - iGlyph - 2, 1), iTop, iGlyph, iGlyph)
            Dim eState As ButtonState = If(Checked, ButtonState.Checked, ButtonState.Normal) Or If(Enabled, ButtonState.Normal, ButtonState.Inactive)
            ControlPaint.DrawRadioButton(e.Graphics, rctGlyph, eState)
            Dim rctText As New Rectangle(If(bRight, 0, iGlyph + 4), 0, Width - iGlyph - 4, Height)
            Dim eFlags As TextFormatFlags = TextFormatFlags.VerticalCenter Or If(bRight, TextFormatFlags.Right, TextFormatFlags.Left)
            TextRenderer.DrawText(e.Graphics, Text, Font, rctText, If(Enabled, ForeColor, SystemColors.GrayText), eFlags)
            If Focused AndAlso ShowFocusCues Then ControlPaint.DrawFocusRectangle(e.Graphics, rctText)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _riProperties.BeginInit()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _riProperties.EndInit()
        End Sub
    End Class

#End Region

#Region "Date editor"

    ''' <summary>
    ''' A date picker. EditValue Nothing leaves it empty (blank text, Checked False) until a date is set
    ''' or picked; dates outside what the picker takes are held to its range.
    ''' </summary>
    Partial Public Class DateEdit
        Inherits DateTimePicker
        Implements ISupportInitialize

        Private ReadOnly _riProperties As New RepositoryItemDateEdit
        Private _bEmpty As Boolean
        Private _bSetting As Boolean
        Private _bReadOnlyApplied As Boolean
        Private _eFormat As DateTimePickerFormat = DateTimePickerFormat.Long
        Private _sCustomFormat As String

        Public Sub New()
            _riProperties.SetOwner(Me)
        End Sub

        Public ReadOnly Property Properties As RepositoryItemDateEdit
            Get
                Return _riProperties
            End Get
        End Property

        ''' <summary>The date, or Nothing when empty.</summary>
        Public Property EditValue As Object
            Get
                If _bEmpty Then Return Nothing
                Return Value
            End Get
            Set(value As Object)
                If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value).Trim = "") Then
                    SetEmpty(True)
                    Checked = False
                Else
                    Me.Value = CDate(value)
                    Checked = True
                End If
            End Set
        End Property

        ''' <summary>The date; Date.MinValue when empty.</summary>
        Public Property DateTime As Date
            Get
                Return If(_bEmpty, Date.MinValue, Value)
            End Get
            Set(value As Date)
                EditValue = If(value = Date.MinValue, Nothing, CObj(value))
            End Set
        End Property

        ''' <summary>Date.MinValue empties the editor; other dates are held within MinDate..MaxDate.</summary>
        Public Shadows Property Value As Date
            Get
                Return MyBase.Value
            End Get
            Set(value As Date)
                If value = Date.MinValue Then
                    SetEmpty(True)
                    Exit Property
                End If
                If value < MinDate Then value = MinDate
                If value > MaxDate Then value = MaxDate
                _bSetting = True
                Try
                    MyBase.Value = value
                Finally
                    _bSetting = False
                End Try
                SetEmpty(False)
            End Set
        End Property

        Public Shadows Property MaxDate As Date
            Get
                Return MyBase.MaxDate
            End Get
            Set(value As Date)
                MyBase.MaxDate = If(value > DateTimePicker.MaximumDateTime OrElse value = Date.MinValue, DateTimePicker.MaximumDateTime, value)
            End Set
        End Property

        Public Shadows Property Format As DateTimePickerFormat
            Get
                Return _eFormat
            End Get
            Set(value As DateTimePickerFormat)
                _eFormat = value
                If Not _bEmpty Then MyBase.Format = value
            End Set
        End Property

        Public Shadows Property CustomFormat As String
            Get
                Return _sCustomFormat
            End Get
            Set(value As String)
                _sCustomFormat = value
                If Not _bEmpty Then MyBase.CustomFormat = value
            End Set
        End Property

        ''' <summary>The date as shown; "" when empty (setting "" empties the editor).</summary>
        Public Overrides Property Text As String
            Get
                Return If(_bEmpty, "", MyBase.Text)
            End Get
            Set(value As String)
                If String.IsNullOrWhiteSpace(value) Then
                    EditValue = Nothing
                Else
                    MyBase.Text = value
                End If
            End Set
        End Property

        ''' <summary>Read-only stops the user changing the date (the picker is disabled).</summary>
        Public Shadows Property [ReadOnly] As Boolean
            Get
                Return _riProperties.ReadOnly
            End Get
            Set(value As Boolean)
                _riProperties.ReadOnly = value
            End Set
        End Property

        ''' <summary>Empty shows a blank text; leaving it puts the set format back.</summary>
        Private Sub SetEmpty(bEmpty As Boolean)
            If _bEmpty = bEmpty Then Exit Sub
            _bEmpty = bEmpty
            If bEmpty Then
                MyBase.Format = DateTimePickerFormat.Custom
                MyBase.CustomFormat = " "
            Else
                MyBase.CustomFormat = _sCustomFormat
                MyBase.Format = _eFormat
            End If
        End Sub

        Protected Overrides Sub OnValueChanged(e As EventArgs)
            If Not _bSetting Then
                SetEmpty(False)
                ' A date the user picks or types is entered (Checked), as in a ticked date box.
                If Not Checked Then
                    _bSetting = True
                    Try
                        Checked = True
                    Finally
                        _bSetting = False
                    End Try
                End If
            End If
            MyBase.OnValueChanged(e)
        End Sub

        ''' <summary>Puts the Properties in force: mask as display format, latest date, read-only.</summary>
        Friend Sub ApplyProperties(riProperties As RepositoryItemDateEdit)
            If riProperties.Mask.EditMask <> "" Then
                CustomFormat = riProperties.Mask.EditMask
                Format = DateTimePickerFormat.Custom
            End If
            If riProperties.MaxValue <> Date.MinValue Then MaxDate = riProperties.MaxValue
            If riProperties.ReadOnly <> _bReadOnlyApplied Then
                _bReadOnlyApplied = riProperties.ReadOnly
                ' Disabling greys the picker and takes it out of focus. The suite's read-only
                ' DateEdit stays enabled and focusable and only refuses changes.
                MyBase.Enabled = Not riProperties.ReadOnly
            End If
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _riProperties.BeginInit()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _riProperties.EndInit()
        End Sub
    End Class

#End Region

#Region "Lists"

    Partial Public Class ComboBoxEdit
        Inherits ComboBox
        Implements ISupportInitialize

        Private ReadOnly _riProperties As New RepositoryItemComboBox

        Public Sub New()
            _riProperties.SetOwner(Me)
        End Sub

        Public ReadOnly Property Properties As RepositoryItemComboBox
            Get
                Return _riProperties
            End Get
        End Property

        ''' <summary>The selected item, or the typed text when no item is selected.</summary>
        Public Property EditValue As Object
            Get
                If SelectedItem IsNot Nothing Then Return SelectedItem
                Return Text
            End Get
            Set(value As Object)
                Dim iIndex As Integer = If(value Is Nothing, -1, Items.IndexOf(value))
                SelectedIndex = iIndex
                If iIndex < 0 AndAlso DropDownStyle <> ComboBoxStyle.DropDownList Then Text = Convert.ToString(value)
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _riProperties.BeginInit()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            _riProperties.EndInit()
        End Sub
    End Class

    Partial Public Class CheckedListBoxControl
        Inherits CheckedListBox
    End Class

#End Region

#Region "Containers, pictures and forms"

    Partial Public Class PanelControl
        Inherits Panel
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout()
        End Sub
    End Class

    Partial Public Class GroupControl
        Inherits GroupBox
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout()
        End Sub
    End Class

    ''' <summary>
    ''' Two panels with a splitter. Horizontal (the default) puts them side by side; SplitterPosition is
    ''' the size of Panel1, which keeps it when the control is resized.
    ''' </summary>
    Partial Public Class SplitContainerControl
        Inherits SplitContainer

        Private _iSplitterPosition As Integer = -1

        Public Sub New()
            FixedPanel = FixedPanel.Panel1
        End Sub

        Public Property Horizontal As Boolean
            Get
                Return Orientation = Orientation.Vertical
            End Get
            Set(value As Boolean)
                Orientation = If(value, Orientation.Vertical, Orientation.Horizontal)
                ApplySplitterPosition()
            End Set
        End Property

        Public Property SplitterPosition As Integer
            Get
                Return SplitterDistance
            End Get
            Set(value As Integer)
                _iSplitterPosition = value
                ApplySplitterPosition()
            End Set
        End Property

        ''' <summary>Sets the splitter once the control is large enough to hold it there.</summary>
        Private Sub ApplySplitterPosition()
            If _iSplitterPosition < 0 Then Exit Sub
            Dim iRoom As Integer = If(Orientation = Orientation.Vertical, Width, Height) - SplitterWidth - Panel2MinSize
            If _iSplitterPosition >= Panel1MinSize AndAlso _iSplitterPosition <= iRoom Then
                SplitterDistance = _iSplitterPosition
                _iSplitterPosition = -1
            End If
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            ApplySplitterPosition()
        End Sub
    End Class

    Partial Public Class PictureEdit
        Inherits PictureBox

        Private ReadOnly _riProperties As New RepositoryItemPictureEdit

        Public Sub New()
            _riProperties.SetOwner(Me)
        End Sub

        Public ReadOnly Property Properties As RepositoryItemPictureEdit
            Get
                Return _riProperties
            End Get
        End Property
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class FormIconOptions
        Friend _frmOwner As Form

        Public Property Icon As Icon
            Get
                Return _frmOwner.Icon
            End Get
            Set(value As Icon)
                _frmOwner.Icon = value
            End Set
        End Property
    End Class

    Partial Public Class XtraForm
        Inherits Form

        Private ReadOnly _apAppearance As New AppearanceObject
        Private ReadOnly _typIconOptions As New FormIconOptions

        Public Sub New()
            _typIconOptions._frmOwner = Me
            AddHandler _apAppearance.Changed, Sub() _apAppearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _apAppearance
            End Get
        End Property

        Public ReadOnly Property IconOptions As FormIconOptions
            Get
                Return _typIconOptions
            End Get
        End Property
    End Class

#End Region

End Namespace
