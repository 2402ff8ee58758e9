' Handles the promotion-price form's product grids: the editor colour and tooltips on the main
' products grid, and lookups that turn a typed product, product group, product style or
' unit-of-measure code into IDs, descriptions and a default unit on the focused row. Each
' *_ValueChanged method clears the stored ID for the edited code and checks that the row holds
' only one of product, group or style. It then calls the matching Load*Dets method, which
' reconfigures the shared _txtBrowseBox, runs LookupCode and writes the result back through the
' grid's DataView at CurrentRowIndex. Every load then refreshes the grid and calls
' AddNewProductLine, whether or not the lookup found a match. The alternative-products grid uses
' the shared _bIsLoading flag so that its own writes do not trigger its handlers again, and the
' multi-supply radio decides whether that grid is shown at all. Each handler passes any exception
' to the connection's Err_Handler along with its own method name.
Option Explicit On
Imports DBStructure
Imports ICSGrid
Imports ManageParameters
Imports System.ComponentModel
Imports ICS_DX_Controls
Imports ICS_Enums

Namespace Pricing
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Form

    Private Sub gdvProducts_ShownEditor(ByVal sender As Object, ByVal e As System.EventArgs) Handles gdvProducts.ShownEditor
        Try

            ' A read-only grid keeps its normal editor colour, because none of its cells can be
            ' looked up.
            If gdvProducts.OptionsBehavior.ReadOnly Then Exit Sub

            ' Only the four code columns that have a lookup get the browse colour, so the user can
            ' see which cells can be looked up from the list.
            Select Case gdvProducts.FocusedColumn.FieldName

                Case "ProductCode", "ProductGroupCode", "UOMCode", "ProductStyleCode"
                    gdvProducts.ActiveEditor.BackColor = DBStructure.clsSystemColour.GetBrowseFieldColour(_typConnection)

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub gdvProducts_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gdvProducts.MouseMove
        Try

            ' These hold the tooltip's screen position, which is set later from the bounds of the
            ' cell under the mouse.
            Dim iColumnToolTipCol As Integer = 0
            Dim iColumnToolTipRow As Integer = 0
            Dim sToolTipMessage As String = ""

            Dim bookmark As DevExpress.XtraGrid.Views.Grid.GridView = CType(Me.gdvProducts, DevExpress.XtraGrid.Views.Grid.GridView)
            Dim hi As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo
            ' The hit test is done in grid coordinates, so e.X and e.Y can be used without
            ' conversion.
            hi = bookmark.CalcHitInfo(New Point(e.X, e.Y))

            Dim bShowTooltip As Boolean = False
            Dim bMakeShowCall, bMakeHideCall As Boolean

            With grdProducts

                ' A tooltip is wanted only when data is bound, the pointer is over a real data row
                ' inside the bound range, and the column is Multiplier or MinOrderDays.
                bShowTooltip = CBool(Not .DataSource Is Nothing) AndAlso _
                                CBool(hi.InRowCell) AndAlso _
                                CBool(hi.RowHandle >= 0) AndAlso _
                                CBool(hi.RowHandle < .Rows_Count) AndAlso _
                                 (CBool(hi.Column.FieldName = "Multiplier") Or CBool(hi.Column.FieldName = "MinOrderDays"))

                ' A fresh show is needed when the pointer has moved to another row, or to another
                ' column in the same row, since the last tooltip; otherwise the current tooltip
                ' stays as it is.
                bMakeShowCall = CBool(hi.RowHandle <> _iLastToolTipRow)

                If Not bMakeShowCall AndAlso Not hi.Column Is Nothing Then
                    bMakeShowCall = CBool(hi.Column.FieldName <> _sLastTooltipCol)
                End If
                ' The row is recorded on every move, but _sLastTooltipCol is only updated when a
                ' tooltip is actually shown.
                _iLastToolTipRow = hi.RowHandle

            End With

            ' Four cases: a tooltip moving to a new cell is hidden and then shown again; one on
            ' the same cell is left alone; a new one is shown; and one that is no longer wanted is
            ' hidden and its flag is cleared.
            Select Case True
                Case CBool(bShowTooltip And bMakeShowCall And _bToolTipDisplayed) 'Hide then show
                    _ttpLastUpdated.Hide(Me.grdProducts)
                    bMakeHideCall = True
                Case CBool(bShowTooltip And _bToolTipDisplayed)
                Case CBool(bShowTooltip And Not _bToolTipDisplayed) 'Show
                    bMakeHideCall = True
                Case CBool(Not bShowTooltip And _bToolTipDisplayed)
                    _ttpLastUpdated.Hide(Me.grdProducts)
                    _bToolTipDisplayed = False
                Case Else
                    _ttpLastUpdated.Hide(Me.grdProducts)
            End Select

            ' bMakeHideCall is the flag that causes the tooltip to be placed and shown in the
            ' block below.
            If bMakeHideCall Then

                Dim cell As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridCellInfo = DirectCast(gdvProducts.GetViewInfo, DevExpress.XtraGrid.Views.Grid.ViewInfo.GridViewInfo).GetGridCellInfo(hi)

                If Not hi Is Nothing Then

                    ' The tip is placed 10 pixels in from the cell's left edge, on its bottom row
                    ' of pixels. For example, bounds of X=120, Y=40 and Height=20 give the point
                    ' (130, 59).
                    iColumnToolTipCol = cell.Bounds.X + 10
                    iColumnToolTipRow = cell.Bounds.Y + cell.Bounds.Height - 1

                End If

                With grdProducts

                    ' Only two columns can reach this point, so anything other than Multiplier
                    ' gets the minimum-order message.
                    If hi.Column.FieldName = "Multiplier" Then
                        sToolTipMessage = _sMultiplierMessage
                    Else
                        sToolTipMessage = _sMinOrderMessage
                    End If

                    ' 10000 is passed as the display duration. The column is remembered so that
                    ' the next move over the same cell does not show the tooltip again.
                    _ttpLastUpdated.Show(sToolTipMessage, grdProducts, New Point(iColumnToolTipCol, iColumnToolTipRow), CInt(10000))
                    _bToolTipDisplayed = True
                    _sLastTooltipCol = hi.Column.FieldName

                End With

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the ProductCode cell changes. It clears the old product link before any lookup, so
    ''' a code that does not match leaves the row with ProductID 0 instead of the previous product.
    ''' </summary>
    Private Sub ProductCode_ValueChanged()
        Try
            Dim dv As DataView
            Dim sProductCode As String = ""

            dv = grdProducts.DataSource

            sProductCode = gdvProducts.GetFocusedRowCellValue("ProductCode").ToString

            With dv(grdProducts.CurrentRowIndex)

                .Item("ProductID") = 0
                .Item("ProductDesc") = ""

                ' A row can point to a product or to a product group, not both. If a group is
                ' already set, the typed code is blanked and the user is warned.
                If Val(.Item("ProductGroupID").ToString) > 0 Then

                    Call _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                    .Item("ProductCode") = ""
                    Exit Sub

                End If

            End With

            ' A code cleared to blank simply leaves the product unset; no lookup is run.
            If sProductCode.Trim = "" Then Exit Sub

            Call LoadProductDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the focused row's ProductCode through _txtBrowseBox. bAlwaysBrowse is passed to
    ''' LookupCode; ProductCode_ValueChanged passes False.
    ''' </summary>
    Private Sub LoadProductDets(ByVal bAlwaysBrowse As Boolean)
        Try

            Dim dv As DataView
            dv = grdProducts.DataSource

            With dv(grdProducts.CurrentRowIndex)

                ' The group check is repeated here, so callers that come in directly get the same
                ' product-or-group rule.
                If Val(.Item("ProductGroupID").ToString) > 0 Then
                    Call _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                    .Item("ProductCode") = ""
                    Exit Sub
                End If

            End With

            _txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductCode").ToString
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_Product_Listbox"
            ' Product lookups use the product listbox menu with a clsProduct details object, and
            ' no parameter name.
            _txtBrowseBox.DetailsObject = New clsProduct
            _txtBrowseBox.SearchField1Value = ""    'needed as the value in situ is remembered by the control
            _txtBrowseBox.SearchField2Value = ""    'needed as the value in situ is remembered by the control

            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            ' An ID of 0 means no product was chosen, so the row is left as it is apart from the
            ' refresh and the new-line check below.
            If _txtBrowseBox.ID > 0 Then

                Dim objProduct As cls_Product
                objProduct = clsProduct.GetProduct(_typConnection, _txtBrowseBox.ID, False, True)

                With dv(grdProducts.CurrentRowIndex)

                    .Item("ProductID") = _txtBrowseBox.ID
                    .Item("ProductCode") = _txtBrowseBox.Code
                    .Item("ProductDesc") = _txtBrowseBox.Description
                    ' The row's unit defaults to the product's sales unit. Its code is found by
                    ' looking up the UNIT_OF_MEASURE parameter from ID to Code.
                    .Item("UOMID") = objProduct.Sales_UOMID
                    .Item("UOMCode") = DBStructure.clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, objProduct.Sales_UOMID, ReturnTypes.Code)

                End With

                ' The open cell editor still shows the typed text, so it is overwritten with the
                ' resolved code; otherwise closing the editor could write the typed text back.
                If Not gdvProducts.ActiveEditor Is Nothing Then
                    gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
                End If

                ' The two header text boxes are cleared once a row has been filled from the grid.
                Me.txtProduct.Text = ""
                Me.txtProductGroup.Text = ""

            End If

            Me.grdProducts.RefreshDataSource()
            Call AddNewProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Group version of ProductCode_ValueChanged: it clears the group link, rejects the code if a
    ''' product is already set on the row, and skips the lookup when the code is blank.
    ''' </summary>
    Private Sub ProductGroupCode_ValueChanged()
        Try
            Dim dv As DataView
            Dim sProductGroupCode As String = ""

            dv = grdProducts.DataSource

            sProductGroupCode = gdvProducts.GetFocusedRowCellValue("ProductGroupCode").ToString

            With dv(grdProducts.CurrentRowIndex)

                .Item("ProductGroupID") = 0
                .Item("ProductGroupDesc") = ""

                If Val(.Item("ProductID").ToString) > 0 Then

                    Call _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                    .Item("ProductGroupCode") = ""
                    Exit Sub

                End If

            End With

            If sProductGroupCode.Trim = "" Then Exit Sub

            Call LoadProductGroupDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a product group by code. It uses the PRODUCT_GROUP parameter list instead of a
    ''' menu, so MenuName and DetailsObject are cleared, which drops the values left by a product or
    ''' style lookup.
    ''' </summary>
    Private Sub LoadProductGroupDets(ByVal bAlwaysBrowse As Boolean)
        Try

            Dim dv As DataView
            dv = grdProducts.DataSource

            With dv(grdProducts.CurrentRowIndex)

                If Val(.Item("ProductID").ToString) > 0 Then
                    Call _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                    .Item("ProductGroupCode") = ""
                    Exit Sub
                End If

            End With

            _txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductGroupCode").ToString
            _txtBrowseBox.ParamName = "PRODUCT_GROUP"
            _txtBrowseBox.MenuName = ""
            _txtBrowseBox.DetailsObject = Nothing
            _txtBrowseBox.SearchField1Value = ""    'needed as the value in situ is remembered by the control
            _txtBrowseBox.SearchField2Value = ""    'needed as the value in situ is remembered by the control

            _txtBrowseBox.LookupCode(bAlwaysBrowse)


            ' Unlike a product lookup, a group does not set a default unit; UOMID and UOMCode are
            ' left as they were.
            If _txtBrowseBox.ID > 0 Then

                With dv(grdProducts.CurrentRowIndex)

                    .Item("ProductGroupID") = _txtBrowseBox.ID
                    .Item("ProductGroupCode") = _txtBrowseBox.Code
                    .Item("ProductGroupDesc") = _txtBrowseBox.Description

                End With

                If Not gdvProducts.ActiveEditor Is Nothing Then
                    gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
                End If

                Me.txtProduct.Text = ""
                Me.txtProductGroup.Text = ""

            End If

            Me.grdProducts.RefreshDataSource()
            Call AddNewProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only UOMID is reset here; the typed UOMCode stays in the cell for the lookup to resolve.
    ''' </summary>
    Private Sub UOM_ValueChanged()
        Try
            Dim dv As DataView
            Dim sUOMCode As String

            dv = grdProducts.DataSource

            sUOMCode = gdvProducts.GetFocusedRowCellValue("UOMCode").ToString
            dv(grdProducts.CurrentRowIndex).Item("UOMID") = 0

            If sUOMCode.Trim = "" Then Exit Sub

            Call LoadUOMDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a unit of measure limited to the row's product, style or group, checked in that
    ''' order. For example, ProductID 0, ProductStyleID 7 and ProductGroupID 3 use the style list
    ''' with SearchField1Value 7.
    ''' </summary>
    Private Sub LoadUOMDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dv As DataView
            Dim lID As Long
            Dim lGroupID As Long
            Dim lProductStyleID As Long

            dv = grdProducts.DataSource

            ' The row values are converted to Long directly, so these columns are expected to hold
            ' numbers rather than DBNull.
            lID = dv(grdProducts.CurrentRowIndex).Item("ProductID")
            lGroupID = dv(grdProducts.CurrentRowIndex).Item("ProductGroupID")
            lProductStyleID = dv(grdProducts.CurrentRowIndex).Item("ProductStyleID")

            ' A unit cannot be chosen until the row has a product, group or style, so the lookup
            ' is skipped.
            If lID = 0 And lGroupID = 0 And lProductStyleID = 0 Then Exit Sub 'Leave option

            _txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("UOMCode").ToString
            _txtBrowseBox.ParamName = ""

            If lID > 0 Then
                _txtBrowseBox.MenuName = "mnuProductUOM_Listbox"
                ' The product unit list is filtered through SearchCondition on ProductID, while
                ' the style and group lists take the ID in SearchField1Value with -1 in
                ' SearchField2Value.
                _txtBrowseBox.SearchCondition("ProductID") = lID
                _txtBrowseBox.SearchField1Value = ""    'needed as the value in situ is remembered by the control
                _txtBrowseBox.SearchField2Value = ""    'needed as the value in situ is remembered by the control
            ElseIf lProductStyleID > 0 Then
                _txtBrowseBox.MenuName = "mnuProductStyleUOM_Listbox"
                _txtBrowseBox.SearchField1Value = lProductStyleID
                _txtBrowseBox.SearchField2Value = -1
            Else
                _txtBrowseBox.MenuName = "mnuProductGroupUOM_Listbox"
                _txtBrowseBox.SearchField1Value = lGroupID  'needed as the value in situ is remembered by the control
                _txtBrowseBox.SearchField2Value = -1    'needed as the value in situ is remembered by the control
            End If

            _txtBrowseBox.DetailsObject = Nothing
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then

                With dv(grdProducts.CurrentRowIndex)

                    ' For a product unit, the UOM's ID is read from NumericValue, while ID is only
                    ' used above to tell whether a match was found; style and group lists return
                    ' the UOM ID directly in ID.
                    If lID > 0 Then
                        .Item("UOMID") = _txtBrowseBox.NumericValue
                    Else
                        .Item("UOMID") = _txtBrowseBox.ID
                    End If
                    .Item("UOMCode") = _txtBrowseBox.Code

                End With

                If Not gdvProducts.ActiveEditor Is Nothing Then
                    gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
                End If

            End If

            Me.grdProducts.RefreshDataSource()
            Call AddNewProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A style excludes both a product and a group, so it is rejected, with message 12, if either
    ''' is already set; the typed style code is then blanked.
    ''' </summary>
    Private Sub ProductStyleCode_ValueChanged()
        Try
            Dim dv As DataView
            Dim sProductStyleCode As String = ""

            dv = grdProducts.DataSource

            sProductStyleCode = gdvProducts.GetFocusedRowCellValue("ProductStyleCode").ToString

            With dv(grdProducts.CurrentRowIndex)

                .Item("ProductStyleID") = 0
                .Item("ProductStyleDesc") = ""

                If Val(.Item("ProductGroupID").ToString) > 0 Or Val(.Item("ProductID").ToString) > 0 Then

                    Call _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                    .Item("ProductStyleCode") = ""
                    Exit Sub

                End If

            End With

            If sProductStyleCode.Trim = "" Then Exit Sub

            Call LoadProductStyleDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a product style and fills its ID, code and description, defaulting the unit to the
    ''' style's sales UOM.
    ''' </summary>
    Private Sub LoadProductStyleDets(ByVal bAlwaysBrowse As Boolean)
        Try

            Dim dv As DataView
            dv = grdProducts.DataSource

            ' The same exclusion is checked again before browsing; here the row's style code is
            ' not blanked.
            If Val(dv(grdProducts.CurrentRowIndex).Item("ProductGroupID").ToString) > 0 Or Val(dv(grdProducts.CurrentRowIndex)("ProductID").ToString) > 0 Then

                Call _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                Exit Sub

            End If

            _txtBrowseBox.Text = gdvProducts.GetFocusedRowCellValue("ProductStyleCode").ToString
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_ProductStyle_Listbox"
            _txtBrowseBox.DetailsObject = New clsProductStyle
            _txtBrowseBox.SearchField1Value = ""    'needed as the value in situ is remembered by the control
            _txtBrowseBox.SearchField2Value = ""    'needed as the value in situ is remembered by the control

            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then

                With dv(grdProducts.CurrentRowIndex)

                    .Item("ProductStyleID") = _txtBrowseBox.ID
                    .Item("ProductStyleCode") = _txtBrowseBox.Code
                    .Item("ProductStyleDesc") = _txtBrowseBox.Description
                    .Item("UOMID") = clsProductStyle.GetProductStyleSalesUOM(_txtBrowseBox.ID, _typConnection)
                    ' The unit code is resolved from the UOMID set on the previous line, so those
                    ' two lines must stay in this order.
                    .Item("UOMCode") = DBStructure.clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, .Item("UOMID"), ReturnTypes.Code)

                    If Not gdvProducts.ActiveEditor Is Nothing Then
                        gdvProducts.ActiveEditor.Text = _txtBrowseBox.Code
                    End If

                    Me.txtProduct.Text = ""
                    Me.txtProductGroup.Text = ""

                End With

            End If

            Me.grdProducts.RefreshDataSource()
            Call AddNewProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Leaving multi-supply while alternative products, groups or styles exist needs confirmation.
    ''' Answering No restores the radio and exits before any visibility change.
    ''' </summary>
    Private Sub rdoMultiSupply_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoMultiSupply.CheckedChanged

        ' A separate view is built on the alternatives table so that the filter counts every row
        ' in the table without changing the grid's own view.
        Dim dvAlts As DataView

        Try

            ' While the form is loading, the question and the radio defaults are skipped, but the
            ' visibility changes below still run so the layout matches the loaded value.
            If _bIsLoading = False Then
                If Me.rdoMultiSupply.Checked = False AndAlso Me.grdDiscountProducts.DataSource IsNot Nothing Then
                    'changed from multi-supply to single supply
                    dvAlts = grdDiscountProducts.DataSource
                    ' The filter is applied to a new view, so the grid's bound DataView keeps its
                    ' own filter and sort.
                    dvAlts = New DataView(dvAlts.Table)
                    ' Product, group or style rows count. Any of them triggers the question.
                    dvAlts.RowFilter = "ProductID > 0 OR ProductGroupID > 0 OR ProductStyleID > 0"
                    If dvAlts.Count > 0 Then
                        'there's product, group and/or style data
                        If _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_6", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            'answer is no so change back to multi-supply
                            clsCommonFunctions.SetRadioButtonValue(rdoMultiSupply, True, _typConnection)
                            ' Exiting here also skips the visibility changes, because restoring
                            ' the radio keeps the layout as it is.
                            Exit Sub
                        Else
                            'def want to change from single supply so remove all records
                            dvAlts.Table.Rows.Clear()
                            ' AcceptChanges after clearing commits the emptied table, so no row
                            ' changes remain pending; AddNewAltProductLine then adds back the
                            ' blank entry row.
                            dvAlts.Table.AcceptChanges()
                            Call AddNewAltProductLine()
                        End If
                    End If
                End If

                ' Choosing multi-supply defaults to a discount per UOM and turns off the
                ' alternative-amount option.
                If Me.rdoMultiSupply.Checked = True Then
                    'Changed to multi-supply
                    clsCommonFunctions.SetRadioButtonValue(Me.rdoDiscountPerUOM, True, _typConnection)
                    clsCommonFunctions.SetRadioButtonValue(Me.rdoSupplyAltAmount, False, _typConnection)
                End If
            End If

            ' The alternatives grid and the single alternative-UOM fields are never shown at the
            ' same time.
            Me.grpAltProducts.Visible = Me.rdoMultiSupply.Checked

            Me.lblSupplyAltUOM.Visible = Not (Me.rdoMultiSupply.Checked)
            Me.txtSupplyAltUOM.Visible = Not (Me.rdoMultiSupply.Checked)
            Me.btnBrowseSupplyAltUOM.Visible = Not (Me.rdoMultiSupply.Checked)


            ' In multi-supply mode the single-alternative text boxes are made read-only, since the
            ' grid takes their place.
            If Me.rdoMultiSupply.Checked = True Then
                clsCommonFunctions.ChangeReadonlyAdvTextbox(Me.txtSupplyAltProdGroup, True, _typConnection)
                clsCommonFunctions.ChangeReadonlyAdvTextbox(Me.txtSupplyAltProduct, True, _typConnection)
                clsCommonFunctions.ChangeReadonlyAdvTextbox(Me.txtSupplyAltProductStyle, True, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps one blank row at the end of the alternatives grid. A row is added when the table is
    ''' empty, or when its last row already has a product, group or style; a last row with only a
    ''' UOM does not count.
    ''' </summary>
    Private Sub AddNewAltProductLine()
        Dim dvAlts As DataView
        Dim dr As DataRowView

        Try

            dvAlts = CType(Me.grdDiscountProducts.DataSource, DataView)

            ' Nothing is added when there is no bound view or the form is only being viewed.
            If Me.grdDiscountProducts.DataSource Is Nothing OrElse _eMode = enumFormOpeningMode.View Then Exit Sub

            Dim blnAdd As Boolean
            If dvAlts.Count = 0 Then
                blnAdd = True
            Else
                dr = dvAlts(dvAlts.Count - 1)
                ' For example, a last row with ProductID 0, ProductGroupID 0 and ProductStyleID 5
                ' gives True, so a new blank row is appended.
                blnAdd = CBool((Val(dr.Item("ProductID").ToString) > 0 OrElse Val(dr.Item("ProductGroupID").ToString) > 0)) Or Val(dr.Item("ProductStyleID").ToString) > 0
            End If

            'we know something has been set on current line so add a new line
            If blnAdd = True Then
                dvAlts.Table.Rows.Add(dvAlts.Table.NewRow)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the lookup list for the focused code column when the browse key is pressed in the
    ''' alternatives grid.
    ''' </summary>
    Private Sub grdDiscountProducts_ProcessGridKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdDiscountProducts.ProcessGridKey
        Try
            ' Lookups are blocked in view mode, during a load, or when the grid cannot be edited.
            If _eMode = enumFormOpeningMode.View Or _bIsLoading Or Not gdvDiscountProducts.OptionsBehavior.Editable Or gdvDiscountProducts.OptionsBehavior.ReadOnly Then Exit Sub

            'F2 or w/e pricing uses to load browse...
            If gcmlFunction.IsBrowseKeyPressed(e) Then

                ' The flag is set so that the cell writes made by the lookup do not start
                ' gdvDiscountProducts_CellValueChanged again.
                _bIsLoading = True

                ' Marking the key as handled stops the grid from also processing it.
                e.Handled = True
                Select Case gdvDiscountProducts.FocusedColumn.FieldName

                    Case "ProductCode"
                        ' True forces the list to open even when the typed code would match on its
                        ' own.
                        Call LoadAltProductDets(True)

                    Case "ProductGroupCode"
                        Call LoadAltProductGroupDets(True)
                    Case "UOMCode"
                        Call LoadAltUOMDets(True)
                    Case "ProductStyleCode"
                        Call LoadAltProductStyleDets(True)

                End Select

                _bIsLoading = False

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends edits in the alternatives grid to the matching handler for each code column; other
    ''' columns are ignored.
    ''' </summary>
    Private Sub gdvDiscountProducts_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvDiscountProducts.CellValueChanged
        Try
            ' The _bIsLoading check stops the handler from running again when a lookup writes back
            ' into the grid's cells.
            If _bIsLoading Or _eMode = enumFormOpeningMode.View Or Me.grdDiscountProducts.DataSource Is Nothing Then Exit Sub

            _bIsLoading = True

            Select Case e.Column.FieldName
                Case "ProductCode"
                    Call AltProductCode_ValueChanged()

                Case "ProductGroupCode"
                    Call AltProductGroupCode_ValueChanged()
                Case "UOMCode"
                    Call AltUOM_ValueChanged()
                Case "ProductStyleCode"
                    Call AltProductStyleCode_ValueChanged()

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The flag is reset after the Try block, so it is cleared even when a handler throws.
        _bIsLoading = False
    End Sub

End Class
End Namespace
