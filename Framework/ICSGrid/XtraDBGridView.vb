Imports DevExpress.XtraGrid.Views.Grid

Namespace ICSGrid
    ''' <summary>
    ''' The view of an XtraDBGrid: a grid view with the grid's layout options and its row colours.
    ''' </summary>
    Public Class XtraDBGridView
        Inherits GridView

        ''' <summary>Runs after the grid has built this view's columns (to adjust them).</summary>
        Public Property GridInit As Action(Of XtraDBGridView)

        Public Sub New()
            AddHandler RowStyle, AddressOf OnRowStyle
        End Sub

        ''' <summary>With the grid's ColourRows, a row takes the colour its ColourField value has in ColourCache.</summary>
        Private Sub OnRowStyle(ByVal sender As Object, ByVal e As RowStyleEventArgs)
            Dim grdGrid As XtraDBGrid = TryCast(GridControl, XtraDBGrid)
            If grdGrid Is Nothing OrElse Not grdGrid.ColourRows OrElse grdGrid.ColourField = "" OrElse e.RowHandle < 0 Then Exit Sub
            Dim clrRow As Color
            If grdGrid.ColourCache.TryGetValue(CStr(GetRowCellValue(e.RowHandle, grdGrid.ColourField) & ""), clrRow) Then e.Appearance.BackColor = clrRow
        End Sub

        ''' <summary>Rows can be resized by dragging.</summary>
        Public Property AllowDetailRowResizing As Boolean
            Get
                Return OptionsCustomization.AllowRowSizing
            End Get
            Set(ByVal bAllow As Boolean)
                OptionsCustomization.AllowRowSizing = bAllow
            End Set
        End Property

        ''' <summary>The selected row is shown in the selection colour, not only the focused cell.</summary>
        Public Property ShowBackColourOnSelectedRows As Boolean
            Get
                Return OptionsSelection.EnableAppearanceFocusedRow
            End Get
            Set(ByVal bShow As Boolean)
                OptionsSelection.EnableAppearanceFocusedRow = bShow
            End Set
        End Property

        ''' <summary>When False the columns are stretched to fill the grid's width.</summary>
        Public Property DontAutoResizeGridConfig As Boolean
            Get
                Return Not OptionsView.ColumnAutoWidth
            End Get
            Set(ByVal bDont As Boolean)
                OptionsView.ColumnAutoWidth = Not bDont
            End Set
        End Property
    End Class
End Namespace
