Namespace ICS_DX_Controls
    ''' <summary>Colour scheme of a form (the skin of the suite).</summary>
    Public Enum enumTheme
        Blue = 0
        Black = 1
    End Enum

    ''' <summary>
    ''' The base of the module's screens: a themed form with the grid-column helpers the screens call
    ''' unqualified (they go through the common functions, gcmlFunction).
    ''' </summary>
    Public Class ICS_DX_Form
        Inherits DevExpress.XtraEditors.XtraForm

        Private _eTheme As enumTheme = enumTheme.Blue
        Private ReadOnly _cmlFunction As New CommonLibrary.CommonFunctions

        Public Sub New()
            Theme = enumTheme.Blue
        End Sub

        Public Property Theme As enumTheme
            Get
                Return _eTheme
            End Get
            Set(ByVal eTheme As enumTheme)
                _eTheme = eTheme
                ' Child controls take the form's colours unless they set their own.
                If eTheme = enumTheme.Black Then
                    BackColor = Color.FromArgb(45, 45, 48)
                    ForeColor = Color.WhiteSmoke
                Else
                    BackColor = Color.FromArgb(223, 233, 245)
                    ForeColor = Color.Black
                End If
            End Set
        End Property

        ''' <summary>
        ''' Styles a grid column (mapping name, caption, width 0 = hidden, alignment, null text) and adds it
        ''' to table style iTableStyle (1 = the first) of the grid.
        ''' </summary>
        Public Sub SetGridCol(ByVal colStyle As DataGridColumnStyle, ByVal sMappingName As String, ByVal sHeaderText As String,
                              ByVal iWidth As Integer, ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal eAlignment As HorizontalAlignment,
                              ByVal sNullText As String, ByVal iTableStyle As Integer)
            _cmlFunction.SetGridCol(colStyle, sMappingName, sHeaderText, iWidth, grdGrid, eAlignment, sNullText, iTableStyle)
        End Sub

        Public Function GetCalendarDate(ByVal dtpDate As ICS_DX_DateEdit) As Date
            Return _cmlFunction.GetCalendarDate(dtpDate)
        End Function

        Public Sub ResizeGrid(ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal iColumn As Integer, ByVal iMinWidth As Integer)
            _cmlFunction.ResizeGrid(grdGrid, iColumn, iMinWidth)
        End Sub

        Public Function GetValue(ByVal sValue As String, ByVal iDecimals As Integer) As Decimal
            Return _cmlFunction.GetValue(sValue, iDecimals)
        End Function
    End Class
End Namespace
