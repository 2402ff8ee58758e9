' Sets up and drives a product price-level grid: fixed read-only product columns, then one price
' column per level and, when the GST display setting is Yes, a GST-inclusive partner column.
' SetTableStyle stores the levels in _typPriceLevel, which the cell-change handler later uses to
' recognise price columns, so it has to run before any edit. An edit flows from
' gdvPriceLevel_CellValueChanged to Price_ValueChanged, which writes the converted amount into the
' partner column of the same DataView row. _bIsLoading is shared state that stops that write from
' setting off another conversion. Filter controls either re-list rows with ListData or call
' ShowFinger, and the buttons hand off to save, preview, export and print routines.
Option Explicit On

Imports CentralHandlerLibrary.cCentral
Imports DBConnector.cConnect
Imports System.Linq
Imports ICS_Enums

Namespace Pricing
Partial Public Class frmProductPriceLevels
    Inherits ICS_DX_Controls.ICS_DX_Form


    ''' <summary>
    ''' Builds every grid column. Fixed columns are set ReadOnly one by one before SetGridCol adds
    ''' them, and grdPriceLevel.ReApplyGridColumnStyles is called last, after all columns and row
    ''' colouring are in place.
    ''' </summary>
    Private Sub SetTableStyle()
        Try
            Dim gcolCol As ICSGrid.DataGridTextColumn
            Dim lstrLegendStyleColour As String = ""

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            ' ProductID and UOMID are bound with zero width and no caption, so the row keeps its
            ' keys without showing them.
            gcmlFunction.SetGridCol(gcolCol, "ProductID", "", 0, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "UOMID", "", 0, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "ProductCode", "Product Code", 100, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "ProductDesc", "Product Description", 130, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "ProductGroup", "Product Group", 90, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "UOM", "Unit", 60, grdPriceLevel, HorizontalAlignment.Left, "", 1)

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "EffectiveDate", "Effective Date", 80, grdPriceLevel, HorizontalAlignment.Center, "", 1)
            gcolCol.Format = _typConnection.chlHandler.Language.Formats("Date_Short")

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "LastCost", "Last Cost", 60, grdPriceLevel, HorizontalAlignment.Right, "", 1)
            gcolCol.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")
            gcolCol.NullText = ""

            gcolCol = New ICSGrid.DataGridTextColumn
            With gcolCol
                .ReadOnly = True
            End With
            gcmlFunction.SetGridCol(gcolCol, "ProductCost", "Std Cost", 60, grdPriceLevel, HorizontalAlignment.Right, "", 1)
            gcolCol.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")
            gcolCol.NullText = ""

            ' Price columns use the level's ID as field name and its Code as caption. A level with
            ' ID 3 gives field "3" and, with GST display on, "3_GSTInc"; Price_ValueChanged tells
            ' the two apart by that underscore.
            _typPriceLevel = clsPriceLevel.GetPriceLevels(_typConnection)
            For i As Integer = 0 To _typPriceLevel.Length - 1
                ' Unlike the fixed columns, price columns are not marked ReadOnly, because these
                ' are the cells the user edits.
                gcolCol = New ICSGrid.DataGridTextColumn
                gcmlFunction.SetGridCol(gcolCol, _typPriceLevel(i).ID, _typPriceLevel(i).Code, 60, grdPriceLevel, HorizontalAlignment.Right, "", 1)
                gcolCol.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")

                ' The GST setting is checked once per level inside the loop, so either every level
                ' gets a GST-inclusive partner column or none does.
                If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                    gcolCol = New ICSGrid.DataGridTextColumn
                    ' The partner caption is the level code with "GST Inc" appended and no space
                    ' between.
                    gcmlFunction.SetGridCol(gcolCol, _typPriceLevel(i).ID & "_GSTInc", _typPriceLevel(i).Code & "GST Inc", 80, grdPriceLevel, HorizontalAlignment.Right, "", 1)
                    gcolCol.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")
                End If
            Next i

            ' Rows whose IsProductStyle value is "1" are coloured. The colour comes from a system
            ' parameter, and "Beige" is used when that parameter is empty. The legend panel is
            ' given the same colour so it matches the rows.
            If _bUseProductStyles Then
                lstrLegendStyleColour = _typConnection.prmParameters.GetParamID("LANTAVIA_SYSTEM_COLOUR", ManageParameters.SearchParam_Types.Colour, "PRICE_LEVELS_PRODUCT_STYLE", ManageParameters.SearchParam_SortByTypes.SortByDefault)
                If lstrLegendStyleColour = vbNullString Then
                    lstrLegendStyleColour = "Beige"
                End If
                pnlLegendStyle.BackColor = gcmlFunction.GetColour(lstrLegendStyleColour)
                grdPriceLevel.ColourField = "IsProductStyle"
                grdPriceLevel.SetColourValues("1", lstrLegendStyleColour)
                grdPriceLevel.ColourRows = True
            End If

            grdPriceLevel.ReApplyGridColumnStyles()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdPriceLevel_Resize(sender As Object, e As System.EventArgs) Handles grdPriceLevel.Resize
        Try
            gcmlFunction.ResizeGrid(grdPriceLevel, grdPriceLevel.ColIndex("ProductDesc"), 100)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdPriceLevel_CurrentCellChanged(sender As Object, e As System.EventArgs) Handles grdPriceLevel.CurrentCellChanged
        Try
            ' The grid is switched to read-only when the current row index is at or beyond
            ' _lMaxRows. For example, with _lMaxRows at 50, rows 0 to 49 stay editable and row 50
            ' onward become read-only.
            DBStructure.clsCommonFunctions.ChangeReadonlyGrid(grdPriceLevel, grdPriceLevel.CurrentRowIndex >= _lMaxRows, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub gdvPriceLevel_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvPriceLevel.CellValueChanged
        Try
            ' Does nothing while loading, in email mode, or before any data is bound. Otherwise it
            ' raises _bIsLoading itself, because Price_ValueChanged writes into another cell. That
            ' write fires this handler again, and the flag makes the nested call return at once
            ' instead of converting back and forth.
            If _bIsLoading Or _eMode = enumFormOpeningMode.EmailMode Or grdPriceLevel.DataSource Is Nothing Then
                Exit Sub
            Else
                _bIsLoading = True
            End If
            ' Closes any open editor first, so that the value Price_ValueChanged reads from the
            ' current cell is the committed one.
            If gdvPriceLevel.ActiveEditor IsNot Nothing Then gdvPriceLevel.CloseEditor()

            Dim lstPriceFieldList As New List(Of String)
            Dim lstVatFieldList As New List(Of String)
            ' Both lists are rebuilt from _typPriceLevel on each edit. Levels 3 and 7 give
            ' {"3","7"} and {"3_GSTInc","7_GSTInc"}. A field name can match only one list, so at
            ' most one conversion runs per edit.
            lstPriceFieldList.AddRange(_typPriceLevel.Select(Function(typLine) typLine.ID.ToString).ToList)
            lstVatFieldList.AddRange(_typPriceLevel.Select(Function(typLine) typLine.ID.ToString & "_GSTInc").ToList)

            If lstPriceFieldList.Contains(e.Column.FieldName) Then
                Price_ValueChanged(sender, New System.EventArgs)
            End If
            If lstVatFieldList.Contains(e.Column.FieldName) Then
                Price_ValueChanged(sender, New System.EventArgs)
            End If
            ' The flag is cleared on the normal path and again in Catch, so a failed conversion
            ' does not leave later edits ignored.
            _bIsLoading = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub

    Private Sub Price_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ' Without a current row there is no row to write the partner value into.
            If grdPriceLevel.CurrentRowIndex < 0 Then
                Exit Sub
            End If

            'Precisions Sort
            Dim intPrecisions As Integer = CInt(_typDefaultValueVar.GetValue_DefaultValue("PRECISIONS_FOR_RESULT"))
            ' A precision setting of 0 is treated as unset, and results are rounded to 2 places
            ' instead.
            If intPrecisions = 0 Then
                intPrecisions = 2
            End If

            ' Despite its name, this holds the value just entered in the current cell, read from
            ' the cell text.
            Dim theOldValue As Decimal = gcmlFunction.GetValue(grdPriceLevel.Item(grdPriceLevel.CurrentCell).ToString, 6)

            ' The focused column's field name decides which way the conversion goes and which
            ' column receives the result.
            Dim strPriceFieldName As String = CType(Me.gdvPriceLevel.FocusedColumn, DevExpress.XtraGrid.Columns.GridColumn).FieldName

            ' This first result is always replaced in one of the two branches below.
            Dim decNewValue As Decimal = gcmlFunction.RoundNumber((theOldValue / (1 + (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) / 100))), intPrecisions)

            Dim strVatFieldName As String
            ' A field with an underscore after its first character is a GST-inclusive column. Its
            ' value is divided by (1 + rate/100) and written to the field before the underscore.
            ' With a 10% rate, entering 110 in "3_GSTInc" writes 100 into "3". Entering 100 in "3"
            ' takes the other branch and writes 110 into "3_GSTInc". Both results are rounded to
            ' intPrecisions.
            If strPriceFieldName.IndexOf("_") > 0 Then
                decNewValue = gcmlFunction.RoundNumber((theOldValue / (1 + (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) / 100))), intPrecisions)
                strVatFieldName = strPriceFieldName.Substring(0, strPriceFieldName.IndexOf("_"))
            Else
                decNewValue = gcmlFunction.RoundNumber((theOldValue * (1 + (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) / 100))), intPrecisions)
                strVatFieldName = strPriceFieldName & "_GSTInc"
            End If

            ' Writes straight into the bound DataView row at the current index, so the partner
            ' cell updates without another editor edit.
            CType(grdPriceLevel.DataSource, DataView).Item(grdPriceLevel.CurrentRowIndex)(strVatFieldName) = decNewValue

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SaveProductPriceLevels()
            ' When _bExitOnUpdate is set, closing goes through btnExit's click so it follows the
            ' same path as the Exit button.
            If _bExitOnUpdate Then btnExit.PerformClick()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPreviewResult_Click(sender As Object, e As EventArgs) Handles btnPreviewResult.Click
        Try
            Me.Cursor = Cursors.WaitCursor
            ' The cursor is reset after the Try block, so it returns to normal even when
            ' FillPriceToGrid throws.
            FillPriceToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Try
            ' Exports the price grid as shown, passing the form's caption along with it.
            AdvancedSearch.clsExportClass.ExportFile(grdPriceLevel, Me.Text, False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            ' A missing print object is raised as an exception so it is reported through the same
            ' error handler as any print failure. Printing is always landscape.
            If _iPrintObject IsNot Nothing Then
                _iPrintObject.Print(Me, Me.grdPriceLevel, enumPaperLayoutType.Landscape, _typConnection.chlHandler, "", Nothing)
            Else
                Throw New Exception("No print object has been set")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnListProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnListProducts.Click
        Try
            ListData()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both the product and product-style pickers, but only txtProduct.ID is tested. With a
    ''' product chosen, the rows are re-listed at once; otherwise ShowFinger is called.
    ''' </summary>
    Private Sub txtProduct_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed, txtProductStyle.ID_Changed
        Try
            If txtProduct.ID > 0 Then
                ListData()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtProductGroup_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProductGroup.ID_Changed
        Try
            ' A group change only calls ShowFinger and does not reload the grid.
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtReportGroup_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtReportGroup.ID_Changed
        Try
            ' As with product group, only ShowFinger is called here.
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtUOM_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUOM.ID_Changed
        Try
            ' Follows the same rule as the product picker: re-list when a product is chosen,
            ' otherwise call ShowFinger.
            If txtProduct.ID > 0 Then
                ListData()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkSelectAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectAll.CheckedChanged
        Try
            ' Select-all and unselect-all exclude each other. Unchecking either one does nothing,
            ' so the rows keep their current Selected values.
            If chkSelectAll.Checked Then
                chkUnselectAll.Checked = False
                ChangeCheckStatus()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkUnselectAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUnselectAll.CheckedChanged
        Try
            If chkUnselectAll.Checked Then
                chkSelectAll.Checked = False
                ChangeCheckStatus()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkPriceByProductStyle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPriceByProductStyle.CheckedChanged
        Try
            ' The legend follows the checkbox. Rows are re-listed only when the grid already holds
            ' rows, so toggling before the first listing loads nothing.
            pnlLegendStyle.Visible = chkPriceByProductStyle.Checked
            lblLegendStyle.Visible = chkPriceByProductStyle.Checked
            If grdPriceLevel.DataSource IsNot Nothing AndAlso CType(grdPriceLevel.DataSource, DataView).Count > 0 Then
                ListData()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub ChangeCheckStatus()
        Try
            ' Each row's Selected value is set from chkSelectAll alone. When this is called from
            ' the unselect handler, select-all has just been cleared, so every row gets 0.
            For Each drvRow As DataRowView In CType(grdPriceLevelSelect.DataSource, IEnumerable)
                If chkSelectAll.Checked Then
                    drvRow("Selected") = 1
                Else
                    drvRow("Selected") = 0
                End If
            Next

            ' The select grid is refreshed after the loop so it shows the new values.
            grdPriceLevelSelect.RefreshDataSource()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoIncreaseBy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoIncreaseBy.CheckedChanged
        Try
            ' CheckedChanged fires for the radio being unchecked as well, so only the newly
            ' checked one moves the controls. Its Top lines the amount box up beside it.
            With rdoIncreaseBy
                If .Checked Then
                    Me.PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoDecreaseBy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoDecreaseBy.CheckedChanged
        Try
            With rdoDecreaseBy
                If .Checked Then
                    PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoSetAmountTo_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoSetAmountTo.CheckedChanged
        Try
            With rdoSetAmountTo
                If .Checked Then
                    PricingMethodTypeChanged(.Top, True)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Overloads Sub PricingMethodTypeChanged(ByVal iTop As Integer, Optional ByVal bIsSetAmountTo As Boolean = False)
        Try
            ' Setting an amount allows only dollars, so percent is forced off and disabled.
            ' Choosing increase or decrease enables percent again.
            If bIsSetAmountTo Then
                rdoDollars.Checked = True
                rdoPercents.Enabled = False
            Else
                rdoPercents.Enabled = True
            End If

            ' Offsets are relative to the chosen radio: a radio at Top 40 puts txtAmount at 38 and
            ' pnlType at 26.
            txtAmount.Top = iTop - 2
            pnlType.Top = iTop - 14
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub lstCheckStatus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            ' A left-click in the status list clears both bulk checkboxes, so neither shows as
            ' active once rows are picked by hand.
            If e.Button = Windows.Forms.MouseButtons.Left Then
                chkSelectAll.Checked = False
                chkUnselectAll.Checked = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub dtpEffectiveDate_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmProgress_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmProgress.DoubleClick
        ' The form's Tag acts as a toggle flag. "1" means the background is black, and each
        ' double-click flips between black and gray.
        If Me.Tag = "1" Then
            Me.BackColor = System.Drawing.Color.Gray
            Me.Tag = ""
        Else
            Me.BackColor = System.Drawing.Color.Black
            Me.Tag = "1"
        End If
    End Sub

End Class
End Namespace
