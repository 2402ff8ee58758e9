Namespace ICSGrid
    ''' <summary>Type of a grid column's values (format and alignment of the cells).</summary>
    Public Enum FieldTypeEnum
        Text = 0
        Number = 1
        [Date] = 2
    End Enum

    ''' <summary>Whether a column is offered as a search criterion of a listing.</summary>
    Public Enum Search_CategoryType
        None = 0
        Criteria = 1
    End Enum

    ''' <summary>The comparison a listing's search uses on a column.</summary>
    Public Enum BuiltInConditionEnum
        cbEqual = 0
        cbLIKE = 1
    End Enum

    ''' <summary>How one column of a grid is shown (from a grid definition or built by the code).</summary>
    Public Structure TB_GridColumnInfoType
        Public DBFieldName As String
        Public HeaderText As String
        Public ColWidth As Integer
        Public Alignment As HorizontalAlignment
        Public FieldType As FieldTypeEnum
        Public Format As String
        Public Position As Integer
        Public ReadonlyFlag As DBConnector.YesNoType
        Public FixedWidth As DBConnector.YesNoType
        Public Visible As Boolean
        ''' <summary>The column takes the width the other columns leave.</summary>
        Public IsWideColumn As Boolean
        Public Search_Category As Search_CategoryType
        Public Search_Type As BuiltInConditionEnum
        Public Search_IsDefault As Boolean
    End Structure

    ''' <summary>The listing a grid belongs to builds the WHERE part of the grid's query.</summary>
    Public Interface iQueryGeneration
        ''' <summary>
        ''' The filter without the WHERE keyword ("" = none); a listing may instead fill the grid's
        ''' %GenerateWhere% SQL variable and return "".
        ''' </summary>
        Function Generate_Where() As String
    End Interface

    ''' <summary>The table styles of a grid (DataGrid-style column layout, applied to its view).</summary>
    Public Class GridTableStyleCollection
        Inherits System.Collections.ObjectModel.Collection(Of DataGridTableStyle)

        Private ReadOnly _grdOwner As XtraDBGrid

        Friend Sub New(ByVal grdOwner As XtraDBGrid)
            _grdOwner = grdOwner
        End Sub

        Protected Overrides Sub InsertItem(ByVal iIndex As Integer, ByVal tsStyle As DataGridTableStyle)
            MyBase.InsertItem(iIndex, tsStyle)
            _grdOwner.ReApplyGridColumnStyles()
        End Sub
    End Class

    ''' <summary>The module's earlier grid (a plain data grid, before XtraDBGrid), still named by an old print interface.</summary>
    Public Class StdGrid
        Inherits DataGrid
    End Class

    ''' <summary>A text column that selects the whole row (no cell cursor).</summary>
    Public Class DataGridSelectFullRow
        Inherits DataGridTextBoxColumn
    End Class

    ''' <summary>A plain editable text column.</summary>
    Public Class DataGridTextColumn
        Inherits DataGridTextBoxColumn
    End Class

    ''' <summary>A column that never opens an editor; clicking it selects the row.</summary>
    Public Class DataGridNoActiveCellColumn_SelectRow
        Inherits DataGridTextBoxColumn

        Public Sub New()
            [ReadOnly] = True
        End Sub
    End Class

    ''' <summary>A check-box column (values TrueValue / FalseValue / NullValue).</summary>
    Public Class DataGridBoolCol
        Inherits DataGridBoolColumn
    End Class

    ''' <summary>A check-box column that selects the whole row.</summary>
    Public Class DataGridBoolSelectFullRow
        Inherits DataGridBoolColumn
    End Class

    ''' <summary>One line of a grid legend: a colour swatch, its text and the row font it stands for.</summary>
    Public Class LegendItem
        Public ReadOnly BackColor As Color
        Public ReadOnly Text As String
        Public ReadOnly Description As String
        Public ReadOnly FontStyle As FontStyle
        Public ReadOnly ForeColor As Color

        Public Sub New(ByVal clrBack As Color, ByVal sText As String, ByVal sDescription As String, ByVal eFontStyle As FontStyle, ByVal clrFore As Color)
            BackColor = clrBack
            Text = sText
            Description = sDescription
            FontStyle = eFontStyle
            ForeColor = clrFore
        End Sub
    End Class

    ''' <summary>A button that shows what the row colours of its grid mean.</summary>
    Public Class LegendButton
        Inherits ICS_DX_Controls.ICS_DX_Button

        Public Property LegendGrid As XtraDBGrid
        Public ReadOnly Property ManualLegendItems As New List(Of LegendItem)

        Public Sub New()
            Text = "Legend"
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            MyBase.OnClick(e)
            Dim mnuLegend As New ContextMenuStrip With {.ShowImageMargin = False}
            For Each itmLegend As LegendItem In ManualLegendItems
                Dim sText As String = itmLegend.Text & If(itmLegend.Description <> "", " - " & itmLegend.Description, "")
                mnuLegend.Items.Add(New ToolStripLabel(sText) With {.BackColor = itmLegend.BackColor, .ForeColor = itmLegend.ForeColor,
                                                                   .Font = New Font(Font, itmLegend.FontStyle)})
            Next
            If LegendGrid IsNot Nothing AndAlso LegendGrid.ColourRows Then
                For Each kvpColour As KeyValuePair(Of String, Color) In LegendGrid.ColourCache
                    mnuLegend.Items.Add(New ToolStripLabel(LegendGrid.ColourField & " = " & kvpColour.Key) With {.BackColor = kvpColour.Value})
                Next
            End If
            mnuLegend.Show(Me, New Point(0, Height))
        End Sub
    End Class
End Namespace
