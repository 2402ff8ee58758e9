' Stand-in for DevExpress.XtraEditors.Repository, .Controls and .Mask (commercial WinForms suite, not to be
' had here): the "Properties" objects of the editors and the editors a grid column uses.
Imports System.ComponentModel
Imports DevExpress.Utils

Namespace DevExpress.XtraEditors.Controls

    ''' <summary>
    ''' Editor settings objects here push each change straight onto the plain WinForms control that
    ''' owns them through ApplyToOwner, and raise PropertiesChanged for grid columns that use them.
    ''' BeginInit and EndInit hold those updates back until the last EndInit. The enums define fewer
    ''' kinds than the suite does; for example, it also has spin buttons.
    ''' </summary>
    Public Enum CheckBoxStyle
        [Default]
        Standard
        Radio
        Custom
    End Enum

    Public Enum ButtonPredefines
        Glyph
        Close
        Right
        Left
        Up
        Down
        Ellipsis
        Combo
        Plus
        Minus
        OK
        Delete
        Search
        Clear
    End Enum

    ''' <summary>A button of a button editor (kept in Properties.Buttons; the date editor draws its own drop-down).</summary>
    Partial Public Class EditorButton
        Public ReadOnly Property Kind As ButtonPredefines

        Public Sub New(eKind As ButtonPredefines)
            Kind = eKind
        End Sub
    End Class

    Partial Public Class EditorButtonCollection
        Inherits System.Collections.ObjectModel.Collection(Of EditorButton)

        Public Sub AddRange(aButtons() As EditorButton)
            For Each btnButton As EditorButton In aButtons
                Add(btnButton)
            Next
        End Sub
    End Class

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class CheckBoxOptions
        Friend _riOwner As Repository.RepositoryItem

        Private _eStyle As CheckBoxStyle
        ''' <summary>Radio draws the glyph round (the owner repaints).</summary>
        Public Property Style As CheckBoxStyle
            Get
                Return _eStyle
            End Get
            Set(value As CheckBoxStyle)
                _eStyle = value
                _riOwner?.OnPropertiesChanged()
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Mask

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class MaskProperties
        Friend _riOwner As Repository.RepositoryItem
        Private _sEditMask As String = ""
        Private _bUseMaskAsDisplayFormat As Boolean

        Public Property EditMask As String
            Get
                Return _sEditMask
            End Get
            Set(value As String)
                _sEditMask = If(value, "")
                _riOwner?.OnPropertiesChanged()
            End Set
        End Property

        Public Property UseMaskAsDisplayFormat As Boolean
            Get
                Return _bUseMaskAsDisplayFormat
            End Get
            Set(value As Boolean)
                _bUseMaskAsDisplayFormat = value
                _riOwner?.OnPropertiesChanged()
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>
    ''' Settings of an editor: either of a standalone editor (its Properties, Owner set) or an in-place
    ''' editor of grid columns (ColumnEdit). A change is put in force on the owner at once.
    ''' </summary>
    Partial Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Private _ctlOwner As Control
        Private _bReadOnly As Boolean
        Private _iInit As Integer
        Private ReadOnly _apAppearance As New AppearanceObject
        Private ReadOnly _lafLookAndFeel As New LookAndFeel.UserLookAndFeel

        ''' <summary>Raised when a setting changes, so grid columns using this item rebuild their cells.</summary>
        Friend Event PropertiesChanged As EventHandler

        Public Sub New()
            AddHandler _apAppearance.Changed, Sub() OnPropertiesChanged()
        End Sub

        ''' <summary>The standalone editor these are the properties of (Nothing for a grid's in-place item).</summary>
        Friend ReadOnly Property OwnerEdit As Control
            Get
                Return _ctlOwner
            End Get
        End Property

        Friend Sub SetOwner(ctlOwner As Control)
            _ctlOwner = ctlOwner
        End Sub

        Public ReadOnly Property Appearance As AppearanceObject
            Get
                Return _apAppearance
            End Get
        End Property

        Public ReadOnly Property LookAndFeel As LookAndFeel.UserLookAndFeel
            Get
                Return _lafLookAndFeel
            End Get
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _bReadOnly
            End Get
            Set(value As Boolean)
                If _bReadOnly = value Then Exit Property
                _bReadOnly = value
                OnPropertiesChanged()
            End Set
        End Property

        ''' <summary>Sets the flag from the owner without echoing it back.</summary>
        Friend Sub SyncReadOnly(bValue As Boolean)
            _bReadOnly = bValue
        End Sub

        Friend Sub OnPropertiesChanged()
            If _iInit > 0 Then Exit Sub
            If _ctlOwner IsNot Nothing Then ApplyToOwner(_ctlOwner)
            RaiseEvent PropertiesChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Puts the settings in force on the standalone editor.</summary>
        Protected Overridable Sub ApplyToOwner(ctlOwner As Control)
            _apAppearance.ApplyTo(ctlOwner)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _iInit += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If _iInit > 0 Then _iInit -= 1
            If _iInit = 0 Then OnPropertiesChanged()
        End Sub
    End Class

    Partial Public Class RepositoryItemTextEdit
        Inherits RepositoryItem

        Private _iMaxLength As Integer
        Private ReadOnly _typMask As New Mask.MaskProperties

        Public Sub New()
            _typMask._riOwner = Me
        End Sub

        Public ReadOnly Property Mask As Mask.MaskProperties
            Get
                Return _typMask
            End Get
        End Property

        ''' <summary>Most characters the editor takes; 0 means no limit.</summary>
        Public Property MaxLength As Integer
            Get
                If TypeOf OwnerEdit Is TextBoxBase Then
                    Dim iLen As Integer = DirectCast(OwnerEdit, TextBoxBase).MaxLength
                    Return If(iLen = 32767, 0, iLen)
                End If
                Return _iMaxLength
            End Get
            Set(value As Integer)
                _iMaxLength = value
                ' On a WinForms text box, a limit of 0 is stored as 32767, the box's default. Text
                ' is therefore capped there, and an explicit 32767 reads back as 0, whereas in the
                ' suite 0 means no limit at all.
                If TypeOf OwnerEdit Is TextBoxBase Then DirectCast(OwnerEdit, TextBoxBase).MaxLength = If(value > 0, value, 32767)
                OnPropertiesChanged()
            End Set
        End Property

        Protected Overrides Sub ApplyToOwner(ctlOwner As Control)
            MyBase.ApplyToOwner(ctlOwner)
            If TypeOf ctlOwner Is TextBoxBase Then DirectCast(ctlOwner, TextBoxBase).ReadOnly = [ReadOnly]
        End Sub
    End Class

    Partial Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit

        Public ReadOnly Property Buttons As New Controls.EditorButtonCollection
    End Class

    Partial Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
    End Class

    Partial Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
    End Class

    Partial Public Class RepositoryItemDateEdit
        Inherits RepositoryItemButtonEdit

        Private _dteMaxValue As Date = Date.MinValue

        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit

        ''' <summary>Latest date the editor takes; Date.MinValue means no limit.</summary>
        Public Property MaxValue As Date
            Get
                Return _dteMaxValue
            End Get
            Set(value As Date)
                _dteMaxValue = value
                OnPropertiesChanged()
            End Set
        End Property

        Protected Overrides Sub ApplyToOwner(ctlOwner As Control)
            Appearance.ApplyTo(ctlOwner)
            Dim dteOwner As DateEdit = TryCast(ctlOwner, DateEdit)
            If dteOwner Is Nothing Then Exit Sub
            dteOwner.ApplyProperties(Me)
        End Sub
    End Class

    Partial Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem

        Private _sCaption As String = ""
        Private ReadOnly _typCheckBoxOptions As New Controls.CheckBoxOptions

        ''' <summary>Raised when the check state of an editor using these properties changes; sender is the editor.</summary>
        Public Event CheckedChanged As EventHandler

        Public Sub New()
            _typCheckBoxOptions._riOwner = Me
        End Sub

        Public Property Caption As String
            Get
                If OwnerEdit IsNot Nothing Then Return OwnerEdit.Text
                Return _sCaption
            End Get
            Set(value As String)
                _sCaption = If(value, "")
                If OwnerEdit IsNot Nothing Then OwnerEdit.Text = _sCaption
            End Set
        End Property

        Public ReadOnly Property CheckBoxOptions As Controls.CheckBoxOptions
            Get
                Return _typCheckBoxOptions
            End Get
        End Property

        ''' <summary>
        ''' These auto-properties never call OnPropertiesChanged, so a CheckBox owner's ThreeState
        ''' follows AllowGrayed only at the next change that does. The suite refreshes its editors
        ''' when such a setting changes.
        ''' </summary>
        Public Property GlyphVerticalAlignment As VertAlignment = VertAlignment.Center
        Public Property AllowGrayed As Boolean
        Public Property ValueChecked As Object = True
        Public Property ValueUnchecked As Object = False
        Public Property ValueGrayed As Object

        Friend Sub RaiseCheckedChanged(oEditor As Object)
            RaiseEvent CheckedChanged(oEditor, EventArgs.Empty)
        End Sub

        ''' <summary>The check state that an edit value stands for.</summary>
        Public Function GetCheckState(oValue As Object) As CheckState
            If SameValue(oValue, ValueChecked) Then Return CheckState.Checked
            If AllowGrayed AndAlso SameValue(oValue, ValueGrayed) Then Return CheckState.Indeterminate
            Return CheckState.Unchecked
        End Function

        ''' <summary>The edit value that a check state stands for.</summary>
        Public Function GetValue(eState As CheckState) As Object
            Select Case eState
                Case CheckState.Checked : Return ValueChecked
                Case CheckState.Indeterminate : Return ValueGrayed
                Case Else : Return ValueUnchecked
            End Select
        End Function

        ''' <summary>Compares values across types (1 = 1L = 1D = "1", True = "True").</summary>
        Friend Shared Function SameValue(oA As Object, oB As Object) As Boolean
            Dim bNullA As Boolean = oA Is Nothing OrElse TypeOf oA Is DBNull
            Dim bNullB As Boolean = oB Is Nothing OrElse TypeOf oB Is DBNull
            If bNullA OrElse bNullB Then Return bNullA AndAlso bNullB
            If TypeOf oA Is Boolean OrElse TypeOf oB Is Boolean Then
                Dim bA, bB As Boolean
                If Boolean.TryParse(oA.ToString, bA) = False Then bA = IsNumeric(oA) AndAlso CDec(oA) <> 0
                If Boolean.TryParse(oB.ToString, bB) = False Then bB = IsNumeric(oB) AndAlso CDec(oB) <> 0
                Return bA = bB
            End If
            If IsNumeric(oA) AndAlso IsNumeric(oB) Then Return CDec(oA) = CDec(oB)
            Return String.Equals(oA.ToString, oB.ToString, StringComparison.OrdinalIgnoreCase)
        End Function

        Protected Overrides Sub ApplyToOwner(ctlOwner As Control)
            MyBase.ApplyToOwner(ctlOwner)
            If TypeOf ctlOwner Is CheckBox Then
                With DirectCast(ctlOwner, CheckBox)
                    If Appearance.Options.UseTextOptions Then .TextAlign = Appearance.TextOptions.ToContentAlignment()
                    .ThreeState = AllowGrayed
                    .Invalidate()
                End With
            End If
        End Sub
    End Class

    Partial Public Class RepositoryItemComboBox
        Inherits RepositoryItemButtonEdit
    End Class

    Partial Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem
    End Class

    ''' <summary>The in-place editors registered with a grid.</summary>
    Partial Public Class RepositoryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of RepositoryItem)

        Public Sub AddRange(aItems() As RepositoryItem)
            For Each riItem As RepositoryItem In aItems
                Add(riItem)
            Next
        End Sub
    End Class

End Namespace
