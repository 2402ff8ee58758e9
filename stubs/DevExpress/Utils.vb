' Stand-in for DevExpress.Utils and DevExpress.LookAndFeel (commercial WinForms suite, not to be had here):
' the appearance objects that the DevExpress controls carry, applied to plain WinForms controls.
Imports System.ComponentModel

Namespace DevExpress.Utils

    ''' <summary>
    ''' Appearance settings here are copied onto standard WinForms controls and DataGridView cell
    ''' styles, and each change to a font, colour or option raises Changed on the owning
    ''' AppearanceObject. The suite instead draws these settings with its own painters.
    ''' </summary>
    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

    Public Enum VertAlignment
        [Default]
        Top
        Center
        Bottom
    End Enum

    Public Enum WordWrap
        [Default]
        Wrap
        NoWrap
    End Enum

    ''' <summary>Which of an AppearanceObject's settings are in force.</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class AppearanceOptions
        Friend _apOwner As AppearanceObject
        Private _bUseFont, _bUseForeColor, _bUseBackColor, _bUseTextOptions As Boolean

        Public Property UseFont As Boolean
            Get
                Return _bUseFont
            End Get
            Set(value As Boolean)
                _bUseFont = value : _apOwner?.OnChanged()
            End Set
        End Property

        Public Property UseForeColor As Boolean
            Get
                Return _bUseForeColor
            End Get
            Set(value As Boolean)
                _bUseForeColor = value : _apOwner?.OnChanged()
            End Set
        End Property

        Public Property UseBackColor As Boolean
            Get
                Return _bUseBackColor
            End Get
            Set(value As Boolean)
                _bUseBackColor = value : _apOwner?.OnChanged()
            End Set
        End Property

        Public Property UseTextOptions As Boolean
            Get
                Return _bUseTextOptions
            End Get
            Set(value As Boolean)
                _bUseTextOptions = value : _apOwner?.OnChanged()
            End Set
        End Property
    End Class

    ''' <summary>Text alignment and wrapping of an AppearanceObject.</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class TextOptions
        Friend _apOwner As AppearanceObject
        Private _eHAlignment As HorzAlignment
        Private _eVAlignment As VertAlignment
        Private _eWordWrap As WordWrap

        Public Property HAlignment As HorzAlignment
            Get
                Return _eHAlignment
            End Get
            Set(value As HorzAlignment)
                _eHAlignment = value : _apOwner?.OnChanged()
            End Set
        End Property

        Public Property VAlignment As VertAlignment
            Get
                Return _eVAlignment
            End Get
            Set(value As VertAlignment)
                _eVAlignment = value : _apOwner?.OnChanged()
            End Set
        End Property

        Public Property WordWrap As WordWrap
            Get
                Return _eWordWrap
            End Get
            Set(value As WordWrap)
                _eWordWrap = value : _apOwner?.OnChanged()
            End Set
        End Property

        ''' <summary>The WinForms ContentAlignment for these options (Default counts as Near / Center).</summary>
        Public Function ToContentAlignment() As ContentAlignment
            Dim iCol As Integer = If(_eHAlignment = HorzAlignment.Center, 1, If(_eHAlignment = HorzAlignment.Far, 2, 0))
            Dim iRow As Integer = If(_eVAlignment = VertAlignment.Top, 0, If(_eVAlignment = VertAlignment.Bottom, 2, 1))
            Dim aAlign() As ContentAlignment = {ContentAlignment.TopLeft, ContentAlignment.TopCenter, ContentAlignment.TopRight,
                                                ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight,
                                                ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight}
            Return aAlign(iRow * 3 + iCol)
        End Function

        Public Function ToHorizontalAlignment() As HorizontalAlignment
            Return If(_eHAlignment = HorzAlignment.Center, HorizontalAlignment.Center, If(_eHAlignment = HorzAlignment.Far, HorizontalAlignment.Right, HorizontalAlignment.Left))
        End Function
    End Class

    ''' <summary>
    ''' Font, colours and text options of a control or grid element. Setting a font or colour switches
    ''' its Use flag on, as the suite does; Changed tells the owner to apply the look.
    ''' </summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class AppearanceObject
        Private _fntFont As Font
        Private _clrForeColor As Color = Color.Empty
        Private _clrBackColor As Color = Color.Empty
        Private ReadOnly _typOptions As New AppearanceOptions
        Private ReadOnly _typTextOptions As New TextOptions

        Public Event Changed As EventHandler

        Public Sub New()
            _typOptions._apOwner = Me
            _typTextOptions._apOwner = Me
        End Sub

        Public Property Font As Font
            Get
                ' An unset font reads as Nothing in this stub, unlike the suite, whose
                ' AppearanceObject returns its default font.
                Return _fntFont
            End Get
            Set(value As Font)
                _fntFont = value
                If value IsNot Nothing Then _typOptions.UseFont = True Else OnChanged()
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return _clrForeColor
            End Get
            Set(value As Color)
                _clrForeColor = value
                _typOptions.UseForeColor = Not value.IsEmpty
            End Set
        End Property

        Public Property BackColor As Color
            Get
                Return _clrBackColor
            End Get
            Set(value As Color)
                _clrBackColor = value
                _typOptions.UseBackColor = Not value.IsEmpty
            End Set
        End Property

        Public ReadOnly Property Options As AppearanceOptions
            Get
                Return _typOptions
            End Get
        End Property

        Public ReadOnly Property TextOptions As TextOptions
            Get
                Return _typTextOptions
            End Get
        End Property

        Friend Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Puts the settings in force on a control (font, colours, text alignment where it has one).</summary>
        Public Sub ApplyTo(ctlTarget As Control)
            If ctlTarget Is Nothing Then Exit Sub
            If _typOptions.UseFont AndAlso _fntFont IsNot Nothing Then ctlTarget.Font = _fntFont
            If _typOptions.UseForeColor AndAlso Not _clrForeColor.IsEmpty Then ctlTarget.ForeColor = _clrForeColor
            If _typOptions.UseBackColor AndAlso Not _clrBackColor.IsEmpty Then ctlTarget.BackColor = _clrBackColor
            If Not _typOptions.UseTextOptions Then Exit Sub
            If TypeOf ctlTarget Is TextBox Then
                DirectCast(ctlTarget, TextBox).TextAlign = _typTextOptions.ToHorizontalAlignment()
            ElseIf TypeOf ctlTarget Is Label Then
                DirectCast(ctlTarget, Label).TextAlign = _typTextOptions.ToContentAlignment()
            ElseIf TypeOf ctlTarget Is ButtonBase Then
                DirectCast(ctlTarget, ButtonBase).TextAlign = _typTextOptions.ToContentAlignment()
            End If
        End Sub

        ''' <summary>Puts the settings in force on a grid cell style.</summary>
        Public Sub ApplyTo(stlCell As DataGridViewCellStyle)
            If _typOptions.UseFont AndAlso _fntFont IsNot Nothing Then stlCell.Font = _fntFont
            If _typOptions.UseForeColor AndAlso Not _clrForeColor.IsEmpty Then stlCell.ForeColor = _clrForeColor
            If _typOptions.UseBackColor AndAlso Not _clrBackColor.IsEmpty Then
                stlCell.BackColor = _clrBackColor
                Dim clrHighlight As Color = SystemColors.Highlight
                stlCell.SelectionBackColor = Color.FromArgb((CInt(_clrBackColor.R) + clrHighlight.R) \ 2, (CInt(_clrBackColor.G) + clrHighlight.G) \ 2, (CInt(_clrBackColor.B) + clrHighlight.B) \ 2)
            End If
            If _typOptions.UseTextOptions AndAlso _typTextOptions.HAlignment <> HorzAlignment.Default Then
                stlCell.Alignment = CType([Enum].Parse(GetType(DataGridViewContentAlignment), _typTextOptions.ToContentAlignment().ToString), DataGridViewContentAlignment)
            End If
            If _typTextOptions.WordWrap = WordWrap.Wrap Then stlCell.WrapMode = DataGridViewTriState.True
        End Sub

        ''' <summary>Takes the font and colours of a cell style, so handlers can read and change them.</summary>
        Friend Sub LoadFrom(stlCell As DataGridViewCellStyle)
            _fntFont = stlCell.Font
            _clrForeColor = stlCell.ForeColor
            _clrBackColor = stlCell.BackColor
        End Sub
    End Class

End Namespace

Namespace DevExpress.LookAndFeel

    ''' <summary>The look-and-feel switches of an editor; the stand-in draws with the system look, so they are kept only.</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class UserLookAndFeel
        Public Property UseDefaultLookAndFeel As Boolean = True
        Public Property UseWindowsXPTheme As Boolean
    End Class

End Namespace
