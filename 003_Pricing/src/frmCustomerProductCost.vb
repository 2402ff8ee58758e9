' Shows one customer's cost prices for a filtered set of products as of a chosen effective date,
' lets the user edit or bulk-adjust those prices in the grid, and saves them. The customer,
' product group, product and date selections feed GetSQL_CustomerProductPricing, whose query
' LoadDataToGrid runs and binds to the grid. FillPriceToGrid, with GetCustomisedRoundingResult,
' and CopyProductCostToCustomer rewrite the CostPrice column in memory and set _bValueChanged,
' which the selection handlers, the list button and form closing check before discarding edits.
' SaveCustomerProductCosts writes each row that has a product ID and then updates related formula
' costs, all inside one database transaction that is committed only if every step succeeds.
Imports DBStructure
Imports CentralHandlerLibrary
Imports Mod_Common.gcmlFunction
Imports AdvancedSearch
Imports AdvancedTextBox
Imports ICSGrid
Namespace Pricing
Public Class frmCustomerProductCost
    Inherits ICS_DX_Controls.ICS_DX_Form

    ''' <summary>
    ''' Shared connection bundle that supplies the database connector, the message and error
    ''' handler, language formats and parameters used throughout the form.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars
    Private _typCustomerProductCost As cls_CustomerProductCost

    ''' <summary>
    ''' Number of rows returned by the last LoadDataToGrid; grdProductCost_CurrentCellChanged makes
    ''' CostPrice read-only on any row index at or beyond it.
    ''' </summary>
    Private _lMaxRows As Long = 0
    ''' <summary>
    ''' Direction of the pointer animation: True moves the picture right and False moves it left;
    ''' tmrHandPointer_Tick flips it at the boundaries.
    ''' </summary>
    Private _bMovement As Boolean
    ''' <summary>
    ''' Created in the Load handler; the print button raises an error through the handler while it
    ''' is still Nothing.
    ''' </summary>
    Private _iPrintObject As iPrintInterface
    Private _bEnquiry As Boolean
    ''' <summary>
    ''' The three _lLast* IDs hold the selection to restore when the user refuses to discard unsaved
    ''' edits; ShowFinger and LoadDataToGrid refresh them.
    ''' </summary>
    Private _lLastCustomerID As Long
    Private _lLastProductID As Long
    Private _lLastProdGroupID As Long
    ''' <summary>
    ''' Decimal places passed to the formula cost update on save, read from the
    ''' COST_PRECISION_RESULT default and kept in the range 1 to 6 by InitialiseTextbox.
    ''' </summary>
    Private _iNumDigitsRounding As Integer
    ''' <summary>
    ''' Set by a CostPrice cell edit or a bulk fill or copy; cleared by LoadDataToGrid and by a
    ''' successful save.
    ''' </summary>
    Private _bValueChanged As Boolean
    ''' <summary>
    ''' Set while a selection control is being reset in code so that its ID_Changed handler returns
    ''' at once instead of prompting again.
    ''' </summary>
    Private _bIsLoading As Boolean
    Private _eSystemType As WMS_CommonFunction.e_SystemType
    Private _typDefaultValueVar As clsDefaultValueVar
    ''' <summary>
    ''' Rounding rules indexed by an amount's last digit, 0 to 9, loaded when the form opens and
    ''' read by GetCustomisedRoundingResult.
    ''' </summary>
    Private _typRounding() As cls_Rounding
    ''' <summary>
    ''' Supplies the Up and Down direction IDs that each rounding rule's DirectionID is compared
    ''' with.
    ''' </summary>
    Private _typRoundingDirectionVar As clsRoundingDirectionVariables

    ''' <summary>
    ''' Fields are assigned before InitializeComponent so they are already set if designer code
    ''' raises events; the default-value lookup is scoped to "PRODUCT_COST".
    ''' </summary>
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        MyBase.New()

        ' IMS is the default system type; the SystemType property can replace it before the form
        ' loads, and it decides the principal ID that filters products.
        _eSystemType = WMS_CommonFunction.e_SystemType.ICS_IMS
        _typConnection = typConnection
        _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRODUCT_COST")
        _typRoundingDirectionVar = New clsRoundingDirectionVariables(typConnection)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " Property "
    Public Property SystemType() As WMS_CommonFunction.e_SystemType
        Get
            SystemType = _eSystemType
        End Get
        Set(ByVal Value As WMS_CommonFunction.e_SystemType)
            _eSystemType = Value
        End Set
    End Property

    ''' <summary>
    ''' Turning enquiry mode on hides the adjustment group and Save button and forces full-row
    ''' selection; setting it back to False does not undo these changes.
    ''' </summary>
    Public Property EnquiryMode() As Boolean
        Get
            Return _bEnquiry
        End Get
        Set(ByVal Value As Boolean)
            _bEnquiry = Value

            If Value = True Then

                Me.Text = "Customer Product Costs Enquiry"

                grdProductCost.SelectFullRow = True
                grbMethod.Visible = False
                btnSave.Visible = False

                ' SetTableStyle exits early once styles exist and reads _bEnquiry when it builds
                ' the CostPrice style, so the styles are cleared and rebuilt here for the
                ' read-only setting to take effect.
                If grdProductCost.TableStyles.Count() > 0 Then
                    grdProductCost.TableStyles.Clear()
                    SetTableStyle()
                    ResizeGrid(grdProductCost, grdProductCost.ColIndex("ProductDesc"), 100)
                End If
            End If

        End Set
    End Property
#End Region
    ''' <summary>
    ''' Binds an empty view that has only the listed columns to the grid; returns True unless an
    ''' exception is reported through the handler.
    ''' </summary>
    Private Function SetInitialDataview() As Boolean
        Dim bOK As Boolean = False


        Try

            Dim dvProduct As DataView
            Dim dtProduct As New DataTable("Table")
            With dtProduct.Columns
                .Add("CustomerID", GetType(Long))
                .Add("CustomerCode", GetType(String))
                .Add("CustomerDesc", GetType(String))
                .Add("ProductCode", GetType(String))
                .Add("ProductDesc", GetType(String))
                .Add("UOM", GetType(String))
                .Add("ProductCost", GetType(Decimal))
            End With

            dvProduct = New DataView(dtProduct)

            grdProductCost.DataSource = dvProduct

            bOK = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Builds the grid's column styles once; the early exit lets the form's Resize handler call
    ''' this repeatedly without rebuilding. CostPrice is the only column whose style can be
    ''' editable.
    ''' </summary>
    Private Sub SetTableStyle()

        Try
            If grdProductCost.TableStyles.Count() > 0 Then Exit Sub

            Dim txtCustomerID As New DataGridSelectFullRow
            Dim txtCustomerCode As New DataGridSelectFullRow
            Dim txtCustomerDesc As New DataGridSelectFullRow
            Dim txtProductID As New DataGridSelectFullRow
            Dim txtUOMID As New DataGridSelectFullRow
            Dim txtProductCode As New DataGridSelectFullRow
            Dim txtProductDesc As New DataGridSelectFullRow
            Dim txtProductGroup As New DataGridSelectFullRow
            Dim txtUOM As New DataGridSelectFullRow
            Dim txtEffectiveDate As New DataGridSelectFullRow
            Dim txtCostPrice As New DataGridSelectFullRow
            Dim txtProductCost As New DataGridSelectFullRow
            Dim txtCostDate As New DataGridSelectFullRow

            ' Zero-width columns keep the ID values in the bound view without showing them; the
            ' save reads ProductID from the view, not from a visible cell.
            SetGridCol(txtCustomerID, "CustomerID", "", 0, grdProductCost, HorizontalAlignment.Left, "", 1)
            SetGridCol(txtCustomerCode, "CustomerCode", "Customer", 80, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtCustomerCode.ReadOnly = True
            SetGridCol(txtCustomerDesc, "CustomerDesc", "Customer Name", 120, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtCustomerDesc.ReadOnly = True
            SetGridCol(txtProductID, "ProductID", "", 0, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtProductID.ReadOnly = True
            SetGridCol(txtUOMID, "UOMID", "", 0, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtUOMID.ReadOnly = True
            SetGridCol(txtProductCode, "ProductCode", "Product Code", 120, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtProductCode.ReadOnly = True
            SetGridCol(txtProductDesc, "ProductDesc", "Product Description", 150, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtProductDesc.ReadOnly = True
            SetGridCol(txtProductGroup, "ProductGroup", "Product Group", 100, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtProductGroup.ReadOnly = True
            SetGridCol(txtUOM, "UOM", "Unit", 50, grdProductCost, HorizontalAlignment.Left, "", 1)
            txtUOM.ReadOnly = True
            SetGridCol(txtEffectiveDate, "EffectiveDate", "Effective Date", 80, grdProductCost, HorizontalAlignment.Center, "", 1)
            txtEffectiveDate.Format = _typConnection.chlHandler.Language.Formats("DATE_Short")
            txtEffectiveDate.ReadOnly = True
            SetGridCol(txtCostPrice, "CostPrice", "Customer Cost", 80, grdProductCost, HorizontalAlignment.Right, "", 1)
            txtCostPrice.Format = _typConnection.chlHandler.Language.Formats("Decimal")
            ' CostPrice is editable here unless in enquiry mode; grdProductCost_CurrentCellChanged
            ' then narrows this for each row as the current cell moves.
            txtCostPrice.ReadOnly = _bEnquiry
            SetGridCol(txtProductCost, "ProductCost", "Product Cost", 70, grdProductCost, HorizontalAlignment.Right, "", 1)
            txtProductCost.Format = _typConnection.chlHandler.Language.Formats("Decimal")
            txtProductCost.ReadOnly = True
            SetGridCol(txtCostDate, "ProductCostDate", "Cost Date", 80, grdProductCost, HorizontalAlignment.Center, "", 1)
            txtCostDate.Format = _typConnection.chlHandler.Language.Formats("DATE_Short")
            txtCostDate.ReadOnly = True

            ' Applies the newly added styles to the grid so they take effect straight away.
            grdProductCost.ReApplyGridColumnStyles()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Only edits to CostPrice count as unsaved changes; other columns are read-only.
    ''' </summary>
    Private Sub gdvProductCost_CellValueChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvProductCost.CellValueChanged
        Try
            Dim strFieldName As String
            strFieldName = e.Column.FieldName
            If strFieldName = "CostPrice" Then
                _bValueChanged = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Saves every grid row that has a positive ProductID as a cost record for the selected
    ''' customer at the chosen effective date, then updates dependent formula costs, in one
    ''' transaction. The form reloads from the database only when the save succeeds.
    ''' </summary>
    Private Sub SaveCustomerProductCosts()
        Dim bOK As Boolean
        Dim iMaxRow As Integer
        Dim dvProductCost As DataView
        Dim i As Integer
        Dim strSQL As String
        Dim strEffectiveDate As String
        Dim lProductID As Long
        Dim decCostPrice As Decimal
        Dim lstNewCostPrice As List(Of cls_CustomerProductCost)
        Dim typNewCostPrice As cls_CustomerProductCost

        Try

            ' iMaxRow is used only for the confirmation count and the progress bar maximum; the
            ' save loop itself walks the whole view.
            iMaxRow = grdProductCost.Rows_Count
            bOK = False
            strSQL = ""

            lstNewCostPrice = New List(Of cls_CustomerProductCost)
            typNewCostPrice = New cls_CustomerProductCost

            dvProductCost = grdProductCost.DataSource
            'Don't save the last row
            If iMaxRow > 1 Then
                ' A trailing row with a null or zero ProductID is left out of the count; for
                ' example 5 rows whose last is blank give a count of 4. The loop skips such rows
                ' anyway.
                If IsDBNull(dvProductCost(dvProductCost.Count - 1).Item("ProductID")) OrElse dvProductCost(dvProductCost.Count - 1).Item("ProductID") = 0 Then
                    iMaxRow -= 1
                End If
            End If

            'Ensure that the customer has been filled in.
            If Not clsCommonFunctions.ValidateAdvText(txtCustomer, lblCustomer.Text, ICS_Enums.eValAdvText.cAVT_ID, _
                                                      _typConnection, False) Then
                Exit Sub
            End If

            'Ensure that the user actually want to do this
            strEffectiveDate = GetCalendarDate(dtpEffectiveDate)
            ' The confirmation shows the row count and the effective date in short format; any
            ' answer but Yes leaves through Exit Try, so the cursor reset at the end still runs.
            If _typConnection.chlHandler.MLMsg_Handler("frmProductCost_1", MsgBoxStyle.Question + MsgBoxStyle.YesNo + _
                        MsgBoxStyle.DefaultButton2, New String() {CStr(iMaxRow), _typConnection.mlpProcessor.FormatDate(strEffectiveDate, "DATE_Short")}) <> MsgBoxResult.Yes Then
                Exit Try
            End If

            ' Set only after the customer check and the confirmation, so the wait cursor is never
            ' shown while a message box is open.
            Cursor = Cursors.WaitCursor

            'Max entries for progress bar
            frmProgress.ProgressBarMaximum = iMaxRow

            'Initialise
            frmProgress.Visible = True
            ' Every record insert, the formula cost update and the commit share this transaction,
            ' so a failure at any step rolls back all rows.
            _typConnection.dbcConnector.BeginTransaction()
            ' The loop counter is also read after the loop to tell whether every row was
            ' processed.
            For i = 0 To dvProductCost.Count - 1

                'Save first
                lProductID = Val(dvProductCost(i).Item("ProductID").ToString)
                ' Val returns 0 for blank or non-numeric text, so rows without a product are
                ' skipped here.
                If lProductID > 0 Then
                    decCostPrice = Mod_Common.gcmlFunction.GetValue(dvProductCost(i).Item("CostPrice").ToString, 6)

                    ' Each record takes the customer from the textbox and the single effective
                    ' date chosen on the form; it is also kept in the list passed to the formula
                    ' cost update after the loop.
                    typNewCostPrice = New cls_CustomerProductCost()
                    typNewCostPrice.CustomerID = txtCustomer.ID
                    typNewCostPrice.ProductID = lProductID
                    typNewCostPrice.CostPrice = decCostPrice
                    typNewCostPrice.EffectiveDate = strEffectiveDate
                    lstNewCostPrice.Add(typNewCostPrice)

                    ' The insert statement is built by clsCustomerProductCost from the record and
                    ' the connection's handler and parameters.
                    strSQL = clsCustomerProductCost.GetSQL_SaveCustomerProductCost(typNewCostPrice, _typConnection.chlHandler, _typConnection.prmParameters)

                    ' A failed statement leaves the loop early, so i stays below the row count and
                    ' the check after the loop treats the save as failed.
                    If Not _typConnection.dbcConnector.ExecTransaction(strSQL) Then
                        Exit For
                    End If

                    frmProgress.ProgressBarValue = i + 1
                    ' Lets the progress bar repaint between statements without processing other input.
                    frmProgress.Refresh()
                End If
            Next

            ' A For loop that completes leaves i equal to the row count; for example, 3 rows leave
            ' i at 3. An empty view leaves i at 0, which also passes, so the save proceeds with an
            ' empty list.
            If i >= dvProductCost.Count Then
                bOK = True
            End If

            If bOK Then
                ' Runs inside the same transaction, so formula costs change only together with the
                ' customer costs they depend on.
                bOK = clsCustomerProductCost.UpdateRelatedFormulaCosts(lstNewCostPrice, _iNumDigitsRounding, _typConnection)
            End If

            If bOK Then
                ' A failed commit also leads to the rollback and error report below.
                bOK = _typConnection.dbcConnector.CommitTransaction()
            End If

            ' The connector keeps the last database error; it is reported and then cleared so that
            ' a later call does not report it again.
            If Not bOK Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                _typConnection.dbcConnector.ClearErrorException()
            End If

            ' Clearing the flag before reloading means the reload never asks about unsaved edits;
            ' the reload shows the stored values for the chosen date.
            If bOK Then
                _bValueChanged = False
                'Reload info.
                LoadDataToGrid()
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            End If


            ' Moves the bar to its end on every path past the confirmation, including a failed
            ' save.
            frmProgress.ProgressBarValue = frmProgress.ProgressBarMaximum
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception anywhere in the save also rolls back, so no partial set of rows is left
            ' committed.
            _typConnection.dbcConnector.RollbackTransaction()
        End Try

        ' Outside the Try so the cursor is reset on every path, including the early exits.
        Cursor = Cursors.Default
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try

            SaveCustomerProductCosts()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Try
            AdvancedSearch.clsExportClass.ExportFile(grdProductCost, Me.Text, False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the grid in landscape through the print object created when the form loads.
    ''' </summary>
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            'Handles the printing of the grid.
            If _iPrintObject IsNot Nothing Then
                _iPrintObject.Print(Me, grdProductCost, ICS_Enums.enumPaperLayoutType.Landscape, _
                                    _typConnection.chlHandler, "", Nothing)
            Else
                ' Raising the error here sends a missing print object through the same error
                ' handler as a failed print.
                Throw New Exception("No print object has been set")
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the grid for the current selection and date, asking first when there are unsaved
    ''' edits.
    ''' </summary>
    Private Sub btnListProducts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnListProducts.Click
        Try
            If _bValueChanged Then
                If _typConnection.chlHandler.MLMsg_Handler("frmCustomerProductCost_3", MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
            End If
            Me.LoadDataToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Both bulk buttons reset the cursor after their Try blocks, so it returns to normal even when
    ''' the operation fails or is declined.
    ''' </summary>
    Private Sub btnFillPrice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFillPrice.Click
        Try
            Cursor = Cursors.WaitCursor
            FillPriceToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Cursor = Cursors.Default
    End Sub

    Private Sub btnCopyFromProductCost_Click(sender As Object, e As EventArgs) Handles btnCopyFromProductCost.Click
        Try
            Cursor = Cursors.WaitCursor
            CopyProductCostToCustomer()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Order matters: the rounding rules, print object and date are set first, InitialiseTextbox
    ''' sets up the search controls and rounding digits, and LoadDataToGrid(True) binds an empty
    ''' result so the grid has its columns but no rows until the user lists products.
    ''' </summary>
    Private Sub frmCustomerProductCost_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim clsRounding As clsRounding

            clsRounding = New clsRounding(_typConnection)
            _typRounding = clsRounding.GetRounding()

            ' GetCustomisedRoundingResult indexes the rules by a last digit from 0 to 9, so fewer
            ' than ten rules triggers a warning, although loading continues.
            If _typRounding.Length < 10 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductCost_3", MsgBoxStyle.Exclamation)
            End If

            _iPrintObject = New clsPrintObject()

            ' The effective date defaults to now; changing it later only shows the pointer until
            ' the list is reloaded.
            dtpEffectiveDate.Value = Now

            Me.InitialiseTextbox()
            Me.LoadDataToGrid(True)
            rdoIncreaseBy.Checked = True
            rdoDollars.Checked = True

            ' The animated pointer beside the list button prompts the user to load products, since
            ' the grid starts empty.
            Me.ShowFinger()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Connects the search textboxes to the handler and sets the rounding precision used by the
    ''' bulk fill and the save.
    ''' </summary>
    Private Sub InitialiseTextbox()
        Try

            txtProductGroup.CentralHandler = _typConnection.chlHandler

            txtProduct.CentralHandler = _typConnection.chlHandler
            ' Product searches are limited to the principal for the current system type, the same
            ' principal the grid query filters on.
            txtProduct.SearchField1Value = WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, _typConnection)
            txtProduct.DetailsObject = New clsProduct

            Dim intNumDigitsRounding As Integer

            ' Val turns a missing or non-numeric default into 0, which the Select below replaces
            ' with 3.
            intNumDigitsRounding = Val(_typDefaultValueVar.GetValue("COST_PRECISION_RESULT", clsDefaultValueVar.EnumReturnValue.Value))

            ' For example, 0 or a negative value becomes 3, 8 becomes 6, and 4 stays 4, so the
            ' precision is always between 1 and 6.
            Select Case intNumDigitsRounding
                Case Is <= 0
                    intNumDigitsRounding = 3
                Case Is > 6
                    intNumDigitsRounding = 6
            End Select

            ' The combo's index doubles as the number of decimals, so the item at position n
            ' stands for n decimal places; FillPriceToGrid reads it back the same way.
            cmbRoundToNoOfDecimal.SelectedIndex = intNumDigitsRounding
            _iNumDigitsRounding = intNumDigitsRounding

            txtCustomer.CentralHandler = _typConnection.chlHandler
            txtCustomer.DetailsObject = New clsDebtor

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each double-click toggles the form's back colour between black and gray, using the form's
    ''' Tag of "1" to remember the current colour.
    ''' </summary>
    Private Sub frmProgress_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles frmProgress.DoubleClick
        Try
            If Me.Tag = "1" Then
                Me.BackColor = Color.Gray
                Me.Tag = ""
            Else
                Me.BackColor = Color.Black
                Me.Tag = "1"
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every form resize, but SetTableStyle builds the styles only the first time.
    ''' </summary>
    Private Sub frmProductCost_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            SetTableStyle()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resizes the grid's columns around the ProductDesc column each time the grid changes size.
    ''' </summary>
    Private Sub grdProductCost_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdProductCost.Resize
        Try
            ResizeGrid(grdProductCost, grdProductCost.ColIndex("ProductDesc"), 100)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only an explicit No keeps the form open; with no unsaved edits the form closes without
    ''' asking.
    ''' </summary>
    Private Sub frmCustomerProductCost_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            If _bValueChanged Then
                If _typConnection.chlHandler.MLMsg_Handler("frmCustomerProductCost_4", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Runs each time the current cell moves, so the editability of the shared CostPrice column
    ''' style follows the row the user is on.
    ''' </summary>
    Private Sub grdProductCost_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdProductCost.CurrentCellChanged
        Try
            Dim bCantEdit As Boolean

            ' In enquiry mode, and on row indexes at or past the loaded count (for example a new-row line), the cost cannot be edited.
            bCantEdit = _bEnquiry OrElse (grdProductCost.CurrentRowIndex >= _lMaxRows)
            ' Changes the single CostPrice column style for the whole grid, so the setting is
            ' correct only for the current row.
            grdProductCost.TableStyles(0).GridColumnStyles(grdProductCost.ColIndex("CostPrice")).ReadOnly = bCantEdit
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the pricing query, binds the result, and marks the current selection as the state to
    ''' restore if later edits are kept. bIsLoading returns only the column set, with no rows.
    ''' </summary>
    Private Sub LoadDataToGrid(Optional ByVal bIsLoading As Boolean = False)
        Try
            Dim strSQL As String
            Dim dvProductCost As DataView

            strSQL = ""

            strSQL = GetSQL_CustomerProductPricing(bIsLoading, _bEnquiry)

            dvProductCost = _typConnection.dbcConnector.GetDataView(strSQL)
            ' Stores the loaded row count so the current-cell handler can block editing on rows
            ' past the data.
            _lMaxRows = dvProductCost.Count

            grdProductCost.DataSource = dvProductCost
            ' Moves the current cell to the top-left, which also fires the current-cell handler
            ' for the new data.
            grdProductCost.CurrentCell = New DataGridCell(0, 0)

            Me.HideFinger()

            frmProgress.Visible = False
            _bValueChanged = False
            ' The selections just listed become the values restored when the user later refuses to
            ' discard edits.
            _lLastCustomerID = txtCustomer.ID
            _lLastProdGroupID = txtProductGroup.ID
            _lLastProductID = txtProduct.ID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row per active, non-make product of the current principal whose group has
    ''' FlagField5 = 0, with the customer's cost and the general product cost as of the effective
    ''' date. Optional filters on group, customer and product are added only when their IDs are
    ''' positive.
    ''' </summary>
    Private Function GetSQL_CustomerProductPricing(bIsLoading As Boolean, bEnquiry As Boolean) As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT " & vbNewLine
            strSQL &= "    Product.ID As [ProductID] " & vbNewLine
            ' The selected customer ID is written into every row as a constant, so rows with no
            ' stored customer cost still carry it.
            strSQL &= "   ," & txtCustomer.ID & " AS CustomerID " & vbNewLine
            strSQL &= "   ," & clsCommonFunctions.GetSQL_MLField(_typConnection, "DebtorNo", "Debtor", "Debtor_ML", "CustomerCode")
            strSQL &= "   ," & clsCommonFunctions.GetSQL_MLField(_typConnection, "DebtorName", "Debtor", "Debtor_ML", "CustomerDesc")
            strSQL &= "   ,Product.Sales_UOMID As [UOMID]  " & vbNewLine
            strSQL &= "   ,Product.Code As [ProductCode] " & vbNewLine
            strSQL &= "   ,Product.LongDescription As [ProductDesc] " & vbNewLine
            strSQL &= "   ," & clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "P_ProdGroup", "P_ProdGroup_ML", "ProductGroup")
            strSQL &= "   ," & clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "P_UOM", "P_UOM_ML", "UOM")
            strSQL &= "   ,CustomerProductCost.EffectiveDate AS [EffectiveDate] " & vbNewLine
            ' Products without a customer cost at the chosen date show a cost of 0 instead of
            ' null, so they can be edited and saved like the rest.
            strSQL &= "   , CASE WHEN CustomerProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL &= "       0.000000 " & vbNewLine
            strSQL &= "   ELSE " & vbNewLine
            strSQL &= "       CustomerProductCost.[CostPrice]" & vbNewLine
            strSQL &= "   END AS [CostPrice] " & vbNewLine
            ' The general cost and its date come from a separate subquery and are shown for
            ' reference; CopyProductCostToCustomer copies this value into CostPrice.
            strSQL &= "   , [ProductCost].CostPrice AS ProductCost "
            strSQL &= "   , [ProductCost].EffectiveDate AS ProductCostDate "
            strSQL &= " FROM " & vbNewLine
            strSQL &= "   [Product] " & vbNewLine
            strSQL &= "   LEFT JOIN [Param] AS [P_UOM] ON Product.SOH_UOMID = P_UOM.ID " & vbNewLine
            strSQL &= "   LEFT JOIN [Param_ML] AS [P_UOM_ML] ON (P_UOM.ID = P_UOM_ML.ID AND P_UOM_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            strSQL &= "   LEFT JOIN [Param] AS [P_ProdGroup] ON Product.ProductGroupID = P_ProdGroup.ID "
            strSQL &= "   LEFT JOIN [Param_ML] AS [P_ProdGroup_ML] ON (P_ProdGroup.ID = P_ProdGroup_ML.ID AND P_ProdGroup_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ")" & vbNewLine
            strSQL &= "   LEFT JOIN " & vbNewLine
            strSQL &= "   ( " & vbNewLine
            ' The customer cost subquery is built by clsCustomerProductCost for the effective date
            ' and then matched to the selected customer in the ON clause.
            strSQL &= clsCustomerProductCost.GetSQL_CustomerProductCost(GetCalendarDate(dtpEffectiveDate), _typConnection) & vbNewLine
            strSQL &= "   ) AS [CustomerProductCost] ON (Product.ID = CustomerProductCost.ProductID AND CustomerProductCost.CustomerID = " & txtCustomer.ID & ") " & vbNewLine
            strSQL &= "   LEFT JOIN " & vbNewLine
            strSQL &= "   ( " & vbNewLine
            strSQL &= clsProductCost.GetSQL_ProductCost(GetCalendarDate(dtpEffectiveDate), _typConnection) & vbNewLine
            strSQL &= "   ) AS [ProductCost] ON (Product.ID = ProductCost.ProductID) " & vbNewLine
            ' The customer code and name are joined through the customer cost row, so they stay
            ' null on products that have no cost for this customer.
            strSQL &= " LEFT JOIN Debtor ON Debtor.ID = CustomerProductCost.CustomerID " & vbNewLine
            strSQL &= " LEFT JOIN Debtor_ML ON Debtor_ML.DebtorID = Debtor.ID AND Debtor_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            strSQL &= " WHERE " & vbNewLine
            strSQL &= "   Product.Active = " & 1 & vbNewLine
            strSQL &= "   AND Product.PrincipalID = " & WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, _typConnection) & vbNewLine
            ' This condition on a LEFT JOINed table drops every product whose group row is
            ' missing, because a null FlagField5 does not equal 0.
            strSQL &= "   AND P_ProdGroup.FlagField5 = 0 "
            If txtProductGroup.ID > 0 Then
                strSQL &= "   AND Product.ProductGroupID = " & txtProductGroup.ID
            End If

            If txtCustomer.ID > 0 Then
                ' With a customer selected, products assigned to that customer or to customer 0
                ' are kept; other customers' products are excluded.
                strSQL &= " AND (Product.CustomerID = " & txtCustomer.ID & " OR Product.CustomerID = 0) "
            End If

            If txtProduct.ID > 0 Then
                strSQL &= "   AND Product.ID = " & txtProduct.ID
            End If

            ' Used by the first load: it matches only a product whose ID is -1, so the grid
            ' receives the column set without data.
            If bIsLoading Then
                strSQL &= "   AND Product.ID = -1 "
            End If
            ' Excludes make items, so only products with MakeItem = 0 are listed.
            strSQL &= " AND Product.MakeItem = " & 0

            strSQL &= " ORDER BY Product.[Code] " & vbNewLine
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' A group change only shows the pointer and does not reload; with unsaved edits the user may
    ''' refuse and the previous group is restored.
    ''' </summary>
    Private Sub txtProductGroup_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProductGroup.ID_Changed
        Try
            If _bIsLoading Then Exit Sub

            If _bValueChanged Then
                If _typConnection.chlHandler.MLMsg_Handler("frmCustomerProductCost_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    ' The flag stops the restore below from re-entering this handler and asking
                    ' again; PopulateDetails(0) refreshes the control's displayed details after
                    ' the ID is reset.
                    _bIsLoading = True
                    txtProductGroup.ID = _lLastProdGroupID
                    txtProductGroup.PopulateDetails(0)
                    _bIsLoading = False
                    Exit Sub
                End If
                ' Accepting the change makes the new group the value to restore on a later
                ' refusal.
                _lLastProdGroupID = txtProductGroup.ID
            End If
            Me.ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same discard check as the group handler; the grid reloads at once only when both a product
    ''' and a customer are selected.
    ''' </summary>
    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed
        Try
            If _bIsLoading Then Exit Sub

            If _bValueChanged Then
                If _typConnection.chlHandler.MLMsg_Handler("frmCustomerProductCost_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    _bIsLoading = True
                    txtProduct.ID = _lLastProductID
                    txtProduct.PopulateDetails(0)
                    _bIsLoading = False
                    Exit Sub
                End If
                _lLastProductID = txtProduct.ID
            End If
            If txtProduct.ID > 0 And txtCustomer.ID > 0 Then
                Me.LoadDataToGrid()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Same discard check; selecting a customer reloads the grid at once, while clearing it only
    ''' shows the pointer.
    ''' </summary>
    Private Sub txtCustomer_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomer.ID_Changed
        Try
            If _bIsLoading Then Exit Sub

            If _bValueChanged Then
                If _typConnection.chlHandler.MLMsg_Handler("frmCustomerProductCost_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    _bIsLoading = True
                    txtCustomer.ID = _lLastCustomerID
                    txtCustomer.PopulateDetails(0)
                    _bIsLoading = False
                    Exit Sub
                End If
                _lLastCustomerID = txtCustomer.ID
            End If
            If txtCustomer.ID > 0 Then
                Me.LoadDataToGrid()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Costs depend on the date, but a date change only prompts for a reload through the pointer
    ''' and does not reload by itself.
    ''' </summary>
    Private Sub dtpEffectiveDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            ShowFinger()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Besides starting the pointer animation, records the current selections as the values to
    ''' restore, so a later refusal goes back to these.
    ''' </summary>
    Sub ShowFinger()
        Try
            picHandPointer.Visible = True
            tmrHandPointer.Enabled = True

            _lLastCustomerID = txtCustomer.ID
            _lLastProdGroupID = txtProductGroup.ID
            _lLastProductID = txtProduct.ID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer before hiding the picture so that no tick moves it while it is hidden.
    ''' </summary>
    Sub HideFinger()
        Try
            tmrHandPointer.Enabled = False
            picHandPointer.Visible = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the pointer 2 pixels per tick between 2 and 14 pixels to the right of the list
    ''' button's right edge. For example, a button at Left 100 with Width 80 gives bounds 182 to
    ''' 194; at X 180 the picture starts moving right.
    ''' </summary>
    Private Sub tmrHandPointer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrHandPointer.Tick
        Try

            Dim LowerBoundary As Integer
            Dim UPPERBoundary As Integer

            ' Recomputed on every tick, so the bounds follow the button if the layout changes.
            LowerBoundary = btnListProducts.Left + btnListProducts.Width + 2
            UPPERBoundary = btnListProducts.Left + btnListProducts.Width + 14

            If picHandPointer.Location.X < LowerBoundary Then
                _bMovement = True
            ElseIf picHandPointer.Location.X > UPPERBoundary Then
                _bMovement = False
            End If


            ' Between the bounds the direction is kept, so the picture travels to one bound before
            ' turning back.
            If _bMovement = False Then
                picHandPointer.Left -= 2
            Else
                picHandPointer.Left += 2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The three method radios move the amount box and units panel next to whichever one is
    ''' checked.
    ''' </summary>
    Private Sub rdoIncreaseBy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoIncreaseBy.CheckedChanged
        Try
            With rdoIncreaseBy
                If .Checked Then
                    PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoDecreaseBy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoDecreaseBy.CheckedChanged
        Try
            With rdoDecreaseBy
                If .Checked Then
                    Me.PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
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
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Aligns the amount box and units panel with the radio at iTop. Setting an amount forces
    ''' dollars and disables percent, since a percentage has no meaning for a fixed value.
    ''' </summary>
    Private Sub PricingMethodTypeChanged(ByVal iTop As Integer, Optional ByVal bIsSetAmountTo As Boolean = False)
        Try
            If bIsSetAmountTo Then
                rdoDollars.Checked = True
                rdoPercents.Enabled = False
            Else
                rdoPercents.Enabled = True
            End If

            ' The offsets place the textbox 2 pixels and the panel 14 pixels above the radio's top
            ' edge.
            txtAmount.Top = iTop - 2
            pnlType.Top = iTop - 14

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the amount unchanged unless the rounding box is checked. Otherwise the last digit of
    ''' the amount's text selects a rule, and the amount is moved up or down in its last decimal
    ''' place until that digit equals the rule's NearestValue.
    ''' </summary>
    Private Function GetCustomisedRoundingResult(decAmount As Decimal) As Decimal
        GetCustomisedRoundingResult = decAmount

        Try
            Dim strAmount As String
            Dim lStringLength As Long
            Dim iLastDigit As Integer = 0
            Dim iInStrRev As Integer
            Dim decStep As Decimal
            Dim typRounding As cls_Rounding

            ' Rule directions other than Up and Down leave the amount unchanged.
            If chkRounding.Checked Then
                ' The invariant culture always writes "." as the separator, so the InStrRev search
                ' below finds it whatever the system settings are.
                strAmount = decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)

                lStringLength = strAmount.Length()
                ' The digit examined is the last one in the decimal's own text, which follows the
                ' value's stored scale.
                iLastDigit = Val(strAmount.Substring(lStringLength - 1))

                ' The separator is searched for as "."; the amount is written with the invariant
                ' culture, so the point is found whatever the system separator is.
                iInStrRev = InStrRev(strAmount, ".")

                If iInStrRev > 0 Then
                    ' decStep is one unit in the last written place; for example "12.34" has
                    ' length 5 with the point at position 3, so the step is 1/10^2 = 0.01. Without
                    ' a point the step is 1.
                    decStep = 1 / (10 ^ (lStringLength - iInStrRev))
                Else
                    decStep = 1
                End If

                ' Assumes at least ten loaded rules, which the Load handler warns about when fewer
                ' are present.
                typRounding = _typRounding(iLastDigit)
                ' Worked for 12.34, digit 4, step 0.01: Up to 9 adds 5 steps giving 12.39; Up to 0
                ' adds 6 steps giving 12.40.
                Select Case typRounding.DirectionID
                    Case _typRoundingDirectionVar._lRoundingDirectionID_Up
                        ' When the target is not above the digit, rounding up wraps into the next
                        ' higher place: 10 plus the difference, in steps.
                        If typRounding.NearestValue <= iLastDigit Then
                            GetCustomisedRoundingResult = decAmount + ((10 + (typRounding.NearestValue - iLastDigit)) * decStep)
                        ElseIf typRounding.NearestValue > iLastDigit Then
                            GetCustomisedRoundingResult = decAmount + ((typRounding.NearestValue - iLastDigit) * decStep)
                        End If

                    Case _typRoundingDirectionVar._lRoundingDirectionID_Down
                        If typRounding.NearestValue >= iLastDigit Then
                            ' Down to 5 from digit 4 subtracts (10 - 1) steps, giving 12.25; a
                            ' target equal to the digit subtracts a full 10 steps.
                            GetCustomisedRoundingResult = decAmount - ((10 - (typRounding.NearestValue - iLastDigit)) * decStep)
                        ElseIf typRounding.NearestValue < iLastDigit Then
                            ' Down to 0 from digit 4 adds a negative difference of 4 steps, giving
                            ' 12.30.
                            GetCustomisedRoundingResult = decAmount + ((typRounding.NearestValue - iLastDigit) * decStep)
                        End If

                End Select
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites CostPrice in every grid row according to the chosen method, rounds to the chosen
    ''' decimals, then applies the custom rounding. Changes stay in the grid until saved.
    ''' </summary>
    Private Sub FillPriceToGrid()
        Try
            ' The default button is No, so pressing Enter leaves the grid unchanged.
            If _typConnection.chlHandler.MLMsg_Handler("frmProductCost_2", MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            ' Lets the form repaint after the message box closes, before the grid is updated.
            System.Windows.Forms.Application.DoEvents()

            Dim decAdjustPrice As Decimal = 0
            Dim intNumDecimal As Integer = 0
            Dim decResult As Decimal = 0
            Dim decCurrentValue As Decimal = 0

            ' With nothing selected, two decimals are used; otherwise the combo index is the
            ' number of decimals.
            With cmbRoundToNoOfDecimal
                If .SelectedIndex < 0 Then
                    intNumDecimal = 2
                Else
                    intNumDecimal = .SelectedIndex
                End If
            End With

            ' The adjustment is read from the amount textbox; its meaning depends on the method
            ' and on the percent or dollar option.
            decAdjustPrice = GetValue(txtAmount.Text, 6)

            With grdProductCost
                If rdoIncreaseBy.Checked Then
                    If rdoPercents.Checked Then
                        For intSourceRow = 0 To .Rows_Count - 1
                            decCurrentValue = Val(.Item(intSourceRow, .ColIndex("CostPrice")).ToString())
                            ' Percent increase: for example 10.00 with 15 at 2 decimals gives 10 +
                            ' 1.5 = 11.50 before custom rounding.
                            decResult = System.Math.Round((decCurrentValue) + (decCurrentValue * (decAdjustPrice / 100)), intNumDecimal)

                            decResult = GetCustomisedRoundingResult(decResult)

                            .Item(intSourceRow, .ColIndex("CostPrice")) = decResult
                        Next
                    ElseIf rdoDollars.Checked Then
                        For intSourceRow = 0 To .Rows_Count - 1
                            ' Dollar increase adds the amount to each row's current cost before
                            ' rounding.
                            decResult = System.Math.Round(CDec(Val(.Item(intSourceRow, .ColIndex("CostPrice")).ToString())) + decAdjustPrice, intNumDecimal)

                            decResult = GetCustomisedRoundingResult(decResult)

                            .Item(intSourceRow, .ColIndex("CostPrice")) = decResult
                        Next
                    End If
                ElseIf rdoDecreaseBy.Checked Then
                    If rdoPercents.Checked Then
                        For intSourceRow = 0 To .Rows_Count - 1
                            decCurrentValue = Val(.Item(intSourceRow, .ColIndex("CostPrice")).ToString())
                            ' Percent decrease mirrors the increase: 10.00 less 15 percent gives
                            ' 8.50.
                            decResult = System.Math.Round((decCurrentValue) - (decCurrentValue * (decAdjustPrice / 100)), intNumDecimal)

                            decResult = GetCustomisedRoundingResult(decResult)

                            .Item(intSourceRow, .ColIndex("CostPrice")) = decResult
                        Next
                    ElseIf rdoDollars.Checked Then
                        For intSourceRow = 0 To .Rows_Count - 1
                            ' A dollar decrease can produce a negative cost when the amount
                            ' exceeds a row's current cost.
                            decResult = System.Math.Round(CDec(Val(.Item(intSourceRow, .ColIndex("CostPrice")).ToString())) - decAdjustPrice, intNumDecimal)

                            decResult = GetCustomisedRoundingResult(decResult)

                            .Item(intSourceRow, .ColIndex("CostPrice")) = decResult
                        Next
                    End If
                ElseIf rdoSetAmountTo.Checked Then
                    For intSourceRow = 0 To .Rows_Count - 1
                        ' Set-to writes the same rounded amount into every row, whatever its
                        ' current cost.
                        decResult = System.Math.Round(decAdjustPrice, intNumDecimal)
                        decResult = GetCustomisedRoundingResult(decResult)
                        .Item(intSourceRow, .ColIndex("CostPrice")) = decResult
                    Next
                End If
            End With
            ' Marks unsaved changes even when no method branch ran.
            _bValueChanged = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the general product cost into CostPrice for each row that has a product ID and a
    ''' product cost; rows without a product cost keep their customer cost.
    ''' </summary>
    Private Sub CopyProductCostToCustomer()
        Try
            Dim dvProductCost As DataView = grdProductCost.DataSource

            ' Nothing is done unless a view is bound to the grid.
            If dvProductCost Is Nothing OrElse dvProductCost.Table Is Nothing Then Exit Sub

            If _typConnection.chlHandler.MLMsg_Handler("frmCustomerProductCost_1", MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            For intSourceRow = 0 To dvProductCost.Count - 1
                If Not IsDBNull(dvProductCost(intSourceRow).Item("ProductID")) _
                            AndAlso Not IsDBNull(dvProductCost(intSourceRow).Item("ProductCost")) Then
                    ' Writes through the bound view, so the grid shows the copied values at once
                    ' and the save reads them from the same view.
                    dvProductCost(intSourceRow).Item("CostPrice") = dvProductCost(intSourceRow).Item("ProductCost")
                End If
            Next
            ' Marks unsaved changes so that a reload, a selection change or closing asks before
            ' discarding the copied values.
            _bValueChanged = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
End Namespace
