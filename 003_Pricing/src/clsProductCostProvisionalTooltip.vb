' Shows a fixed tooltip when the mouse is over a non-empty cell in any grid column whose field
' name ends in "ProvisionalCode". Initialise stores the grid and connection and subscribes to the
' grid's MouseMove. The handler hit-tests the main view and tracks whether a tip is showing and
' for which row. It hides the tip when the pointer leaves such a cell or changes row, and shows it
' just below the cell. HideAllTips hides the tip on request. The shared HideProvisionalFields
' hides the same columns instead.
Imports ICSGrid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid

Namespace Pricing
Public Class clsProductCostProvisionalTooltip

#Region "Class Level Declarations"

    Private _grdXtraGrid As XtraDBGrid
    Private _typConnection As DBStructure.clsConnectionVars
    Private _ttpTooltip As New System.Windows.Forms.ToolTip
    ''' <summary>
    ''' True while a tip is on screen; the handler uses it to avoid reshowing on every mouse move.
    ''' </summary>
    Private _bShowingTooltip As Boolean
    ''' <summary>
    ''' Filled once, on the first tip, from the multilingual message lookup and reused afterwards.
    ''' </summary>
    Private _sMessage As String = ""
    ''' <summary>
    ''' Row handle of the row whose tip is showing, or -1 when no tip is shown.
    ''' </summary>
    Private _iLastRow As Integer = -1

#End Region

#Region "Initialise"

    Public Sub Initialise(grdGrid As XtraDBGrid, typConnection As DBStructure.clsConnectionVars)

        Try
            _typConnection = typConnection
            _grdXtraGrid = grdGrid
            AddHandler _grdXtraGrid.MouseMove, AddressOf _grdXtraGrid_MouseMove

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Methods"

    Private Sub _grdXtraGrid_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim xGrid As XtraDBGridView
        Dim GridHI As GridHitInfo
        Dim bShowTip As Boolean
        Dim iOffsetY As Integer
        Dim iOffsetX As Integer

        Try
            xGrid = _grdXtraGrid.MainView
            GridHI = xGrid.CalcHitInfo(e.X, e.Y)

            ' Only data rows qualify: the handle must be 0 or more and below the grid's row count,
            ' so negative handles never show a tip.
            If (_grdXtraGrid.DataSource IsNot Nothing AndAlso GridHI.InRowCell) And GridHI.RowHandle >= 0 AndAlso GridHI.RowHandle < _grdXtraGrid.Rows_Count Then

                If GridHI.Column.FieldName.EndsWith("ProvisionalCode") Then
                    ' The data source is cast to a DataView, and the row handle is mapped to its
                    ' data source index so the value is read from the displayed row even after
                    ' sorting or filtering. An empty or DBNull value shows no tip.
                    If CType(_grdXtraGrid.DataSource, DataView).Item(xGrid.GetDataSourceRowIndex(GridHI.RowHandle)).Item(GridHI.Column.FieldName).ToString <> "" Then

                        bShowTip = True
                    End If
                End If
            End If

            ' Hides the tip when the pointer leaves a qualifying cell or moves to another row, and
            ' resets _iLastRow so the next block can show it again for the new row.
            If Not bShowTip Or _iLastRow <> GridHI.RowHandle Then
                If _bShowingTooltip Then
                    _ttpTooltip.Hide(_grdXtraGrid)
                    _bShowingTooltip = False
                    _iLastRow = -1
                End If
            End If

            ' The tip is shown only if none is showing or the row has changed, so moving within
            ' the same cell does not restart it.
            If bShowTip AndAlso (Not _bShowingTooltip Or _iLastRow <> GridHI.RowHandle) Then

                If _sMessage = "" Then
                    _sMessage = _typConnection.chlHandler.GetMLMessage("clsProductCostProvisionalTooltip")
                End If

                Dim cellInfo As GridCellInfo = DirectCast(xGrid.GetViewInfo(), GridViewInfo).GetGridCellInfo(GridHI)
                If GridHI IsNot Nothing Then
                    ' The tip sits 10 pixels right of the cell's left edge on its bottom edge; a
                    ' cell at X=100, Y=40 with height 20 gives the point (110, 59).
                    iOffsetX = cellInfo.Bounds.X + 10
                    iOffsetY = cellInfo.Bounds.Y + cellInfo.Bounds.Height - 1
                End If
                ' The tooltip stays up for 10000 ms, that is 10 seconds.
                _ttpTooltip.Show(_sMessage, _grdXtraGrid, New System.Drawing.Point(iOffsetX, iOffsetY), 10000)
                _bShowingTooltip = True
                _iLastRow = GridHI.RowHandle
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Sub HideAllTips()
        Try
            ' _iLastRow is not reset, but because _bShowingTooltip becomes False, the next move
            ' over a qualifying cell shows the tip again even on the same row.
            _ttpTooltip.Hide(_grdXtraGrid)
            _bShowingTooltip = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub HideProvisionalFields(grdGrid As XtraDBGrid, typConnection As DBStructure.clsConnectionVars)
        Dim xGrid As XtraDBGridView

        Try
            xGrid = grdGrid.MainView
            ' A grid with no columns exits at once.
            If xGrid.Columns.Count = 0 Then Exit Sub

            For Each xCol As DevExpress.XtraGrid.Columns.GridColumn In xGrid.Columns
                ' The same "ProvisionalCode" suffix rule used for the tooltip picks the columns to
                ' hide.
                If xCol.FieldName.EndsWith("ProvisionalCode") Then

                    DBStructure.clsCommonFunctions.HideColumn(grdGrid, xCol.FieldName, typConnection)
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
End Namespace
