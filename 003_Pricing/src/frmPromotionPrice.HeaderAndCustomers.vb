' Runs the header and customer-tab behaviour of the promotion price form: read-only switching, the
' Save/Clear/Exit/credit-claim buttons, loading a promotion from its code, and keeping the
' product, product group and product style selectors in step with their unit-of-measure lookups.
' The customer grid lets each row target one customer, customer group or delivery run, resolves
' typed codes through a shared browse box, and keeps one blank row at the end for entry. Most
' handlers share the _bIsLoading flag as a re-entry guard: it is set True before code changes
' another control, so that control's change handler does not cascade back. Handlers also read
' _eMode, _typPromotionPrice and _typConnection, and a record lock is released before
' _typPromotionPrice is replaced.
Imports DBStructure
Imports ICS_Enums

Namespace Pricing
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region "Private Methods"

#Region "Form Level"

    ''' <summary>
    ''' Applies read-only state to the whole form, then to both date pickers. Going read-only, it
    ''' re-enables the code lookup, browse button and credit-claim viewer so a user can still pick
    ''' another promotion or view its claim. Going editable, it locks the unused half of each paired
    ''' input and any input whose enabling checkbox or option is off.
    ''' </summary>
    Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)

        Try
            clsCommonFunctions.ChangeReadonlyForm(Me, bMakeReadonly, _typConnection)

            clsCommonFunctions.ChangeReadonlyDatePicker(dtpEffectiveDate, txtEffectiveDate, bMakeReadonly, _typConnection)
            clsCommonFunctions.ChangeReadonlyDatePicker(dtpEndDate, txtEndDate, bMakeReadonly, _typConnection)

            ' Passing False here unlocks the code box even though the rest of the form was just
            ' locked.
            If bMakeReadonly = True Then
                clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCode, False, _typConnection) 'Dont think this bit is working because of the lookup code property
                txtCode.SuppressLookup = False
                btnBrowseCode.Visible = True
                btnViewCreditClaim.Enabled = True 'The Add/Update functions will be diabled in ChangeReadonlyForm
            Else

                ' Each radio button picks one of two mutually exclusive inputs and the other one
                ' stays locked. For example, with rdoCreditor checked, txtCreditorGroup is locked
                ' and txtCreditor stays editable.
                If rdoCreditor.Checked Then
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCreditorGroup, True, _typConnection)
                Else
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCreditor, True, _typConnection)
                End If

                If rdoCustomer.Checked Then
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCustomerGroup, True, _typConnection)
                Else
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtCustomer, True, _typConnection)
                End If

                ' Only product and product group are switched here. txtProductStyle is left in
                ' whatever state ChangeReadonlyForm gave it.
                If rdoProductGroup.Checked Then
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtProduct, True, _typConnection)

                Else
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtProductGroup, True, _typConnection)
                End If

                ' Dependent value boxes stay locked unless the checkbox or option that enables
                ' them is on.
                If chkLimitRepeats.Checked = False Then
                    clsCommonFunctions.ChangeReadonlyTextbox(txtRepeatLimit, True, _typConnection)
                End If

                If chkRestrictWarehouse.Checked = False Then
                    clsCommonFunctions.ChangeReadonlyAdvTextbox(txtWarehouse, True, _typConnection)
                End If

                If rdoSupplyFree.Checked = False Then
                    clsCommonFunctions.ChangeReadonlyTextbox(txtFreeQty, True, _typConnection)
                End If

                If rdoDiscount.Checked = False Then
                    clsCommonFunctions.ChangeReadonlyTextbox(txtDiscount, True, _typConnection)
                End If

            End If

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region

#Region "Button and Menu Clicks"

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        Try

            SavePromotionPrice()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClear.Click
        Try
            ' The lock is released only for an existing record (ID > 0) opened in Edit mode. The
            ' record must be unlocked before _typPromotionPrice is replaced, because its ID is
            ' lost afterwards.
            If _typPromotionPrice.ID > 0 And _eMode = enumFormOpeningMode.Edit Then
                clsRecordLock.UnLockRecord(_lLockTypeID, _typPromotionPrice.ID, _typConnection)
            End If
            ' A fresh empty promotion is pushed to the form, and the code lookup is restored so
            ' the user can enter or browse a code again.
            _typPromotionPrice = New cls_PromotionPrice
            LoadClassToForm(False)
            btnBrowseCode.Visible = True
            txtCode.SuppressLookup = False
            clsCommonFunctions.SetControlFocus(txtCode, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnViewCreditClaim_Click(sender As Object, e As EventArgs) Handles btnViewCreditClaim.Click

        Try
            ' No claim is linked, so there is nothing to open.
            If txtCreditClaim.ID = Nothing Then
                Exit Sub
            End If

            ' The form is obtained by its menu name and given the claim's ID through IDocumentID
            ' before Show, so it opens on that claim. If the form does not implement IDocumentID,
            ' the cast throws and the error goes to Err_Handler.
            Dim fForm As Form = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuCreditorAdjustment_View", False)
            CType(fForm, CentralHandlerLibrary.IDocumentID).DocumentID = txtCreditClaim.ID
            fForm.Show()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Procedures relating to top level setup"

    ''' <summary>
    ''' Whenever a product is set, the sales UOM lookup is pointed at that product's units. Only on
    ''' a user change does it also default the UOM to the product's sales UOM and clear group and
    ''' style, since a line uses just one of the three.
    ''' </summary>
    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtProduct.ID_Changed
        Try
            If txtProduct.ID > 0 Then
                txtSalesUOM.MenuName = "mnuProductUOM_Listbox"
                txtSalesUOM.SearchCondition("ProductID") = txtProduct.ID
            End If

            If Not _bIsLoading Then

                If txtProduct.ID > 0 Then
                    ' Setting txtSalesUOM.ID raises its ID_Changed event, and the flag stops
                    ' txtSalesUOM_ID_Changed from acting on that change.
                    _bIsLoading = True

                    Dim typProduct As cls_Product
                    typProduct = clsProduct.GetProduct(_typConnection, txtProduct.ID, False, True)
                    txtSalesUOM.ID = typProduct.Sales_UOMID
                    ' Resolves the display of the UOM box from the ID just assigned.
                    _typConnection.prmParameters.SearchParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, txtSalesUOM, txtSalesUOM.ID)

                    _bIsLoading = False
                End If

                ' Clearing the group and style texts fires their handlers. Without the flag, those
                ' handlers would in turn clear txtProduct.
                _bIsLoading = True
                txtProductGroup.Text = ""
                txtProductStyle.Text = ""
                _bIsLoading = False

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A product group lists its UOMs through SearchField1Value, with SearchField2Value set to -1.
    ''' Unlike a product, no default UOM is picked.
    ''' </summary>
    Private Sub txtProductGroup_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtProductGroup.ID_Changed
        Try
            If txtProductGroup.ID > 0 Then
                txtSalesUOM.MenuName = "mnuProductGroupUOM_Listbox"
                txtSalesUOM.SearchField1Value = txtProductGroup.ID
                txtSalesUOM.SearchField2Value = -1
            End If

            ' Clearing the product and style texts is guarded so their handlers do not clear the
            ' group just chosen.
            If Not _bIsLoading Then
                _bIsLoading = True
                txtProduct.Text = ""
                txtProductStyle.Text = ""
                _bIsLoading = False

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only SearchField1Value is set for a style. SearchField2Value keeps whatever value it already
    ''' had.
    ''' </summary>
    Private Sub txtProductStyle_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtProductStyle.ID_Changed
        Try
            If txtProductStyle.ID > 0 Then
                txtSalesUOM.MenuName = "mnuProductStyleUOM_Listbox"
                txtSalesUOM.SearchField1Value = txtProductStyle.ID
            End If
            If Not _bIsLoading Then
                _bIsLoading = True
                txtProduct.Text = ""
                txtProductGroup.Text = ""
                _bIsLoading = False

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' On a user change with rdoProduct checked, the ID is reassigned from the box's NumericValue.
    ''' Assigning ID raises this event again, so the flag makes that nested call do nothing.
    ''' </summary>
    Private Sub txtSalesUOM_ID_Changed(sender As Object, e As EventArgs) Handles txtSalesUOM.ID_Changed
        Try
            If _bIsLoading = False Then
                If rdoProduct.Checked = True Then
                    _bIsLoading = True
                    txtSalesUOM.ID = CLng(txtSalesUOM.NumericValue)
                    _bIsLoading = False
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

    ''' <summary>
    ''' Mirrors txtProduct_ID_Changed for the supply-alternative product, its UOM box and its group
    ''' and style boxes.
    ''' </summary>
    Private Sub txtSupplyAltProduct_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtSupplyAltProduct.ID_Changed
        Try
            If txtSupplyAltProduct.ID > 0 Then
                txtSupplyAltUOM.MenuName = "mnuProductUOM_Listbox"
                txtSupplyAltUOM.SearchCondition("ProductID") = txtSupplyAltProduct.ID
            End If

            If Not _bIsLoading Then

                If txtSupplyAltProduct.ID > 0 Then
                    _bIsLoading = True

                    Dim typProduct As cls_Product
                    typProduct = clsProduct.GetProduct(_typConnection, txtSupplyAltProduct.ID, False, True)
                    txtSupplyAltUOM.ID = typProduct.Sales_UOMID
                    _typConnection.prmParameters.SearchParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, txtSupplyAltUOM, txtSupplyAltUOM.ID)

                    _bIsLoading = False
                End If

                _bIsLoading = True
                txtSupplyAltProdGroup.Text = ""
                txtSupplyAltProductStyle.Text = ""
                _bIsLoading = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors txtProductGroup_ID_Changed for the supply-alternative selectors.
    ''' </summary>
    Private Sub txtSupplyAltProdGroup_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtSupplyAltProdGroup.ID_Changed
        Try
            If txtSupplyAltProdGroup.ID > 0 Then
                txtSupplyAltUOM.MenuName = "mnuProductGroupUOM_Listbox"
                txtSupplyAltUOM.SearchField1Value = txtSupplyAltProdGroup.ID
                txtSupplyAltUOM.SearchField2Value = -1
            End If

            If Not _bIsLoading Then
                _bIsLoading = True
                txtSupplyAltProduct.Text = ""
                txtSupplyAltProductStyle.Text = ""
                _bIsLoading = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the main style handler, this one filters the UOM list by a ProductStyleID search
    ''' condition. On a user change it also defaults the UOM from the style's own sales UOM.
    ''' </summary>
    Private Sub txtSupplyAltProductStyle_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtSupplyAltProductStyle.ID_Changed
        Try
            If txtSupplyAltProductStyle.ID > 0 Then
                txtSupplyAltUOM.MenuName = "mnuproductstyleuom_listbox"
                txtSupplyAltUOM.SearchCondition("ProductStyleID") = txtSupplyAltProductStyle.ID
            End If

            If Not _bIsLoading Then
                If txtSupplyAltProductStyle.ID > 0 Then
                    _bIsLoading = True
                    txtSupplyAltUOM.ID = clsProductStyle.GetProductStyleSalesUOM(txtSupplyAltProductStyle.ID, _typConnection)
                    _typConnection.prmParameters.SearchParamID("UNIT_OF_MEASURE", ManageParameters.SearchParam_Types.ID, txtSupplyAltUOM, txtSupplyAltUOM.ID)
                    _bIsLoading = False
                End If

                _bIsLoading = True
                txtSupplyAltProdGroup.Text = ""
                txtSupplyAltProduct.Text = ""
                _bIsLoading = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same NumericValue reassignment as txtSalesUOM_ID_Changed. Note that it is also keyed on
    ''' rdoProduct.
    ''' </summary>
    Private Sub txtSupplyAltUOM_ID_Changed(sender As Object, e As EventArgs) Handles txtSupplyAltUOM.ID_Changed
        Try
            If _bIsLoading = False Then
                If rdoProduct.Checked = True Then
                    _bIsLoading = True
                    txtSupplyAltUOM.ID = CLng(txtSupplyAltUOM.NumericValue)
                    _bIsLoading = False
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Sub

#End Region

#Region "Code Procedures"

    ''' <summary>
    ''' Loads the promotion whose code was chosen. Changes made during loading are ignored. A
    ''' cleared code is ignored unless the form is in View mode. In Edit mode the user must confirm
    ''' before the current record is abandoned.
    ''' </summary>
    Private Sub txtCode_ID_Changed(sender As Object, e As EventArgs) Handles txtCode.ID_Changed
        Try
            If _bIsLoading = True Then Exit Sub
            If txtCode.ID = 0 And _eMode <> enumFormOpeningMode.View Then Exit Sub
            If _eMode = enumFormOpeningMode.Edit AndAlso _typConnection.chlHandler.MLMsg_Handler("stdLoadSelected", vbYesNo + vbQuestion) = vbNo Then
                ' Assigning Nothing sets the ID to 0, which raises this event again. In Edit mode
                ' that nested call leaves at the ID = 0 check, so only the code text is restored
                ' to the current promotion's code.
                txtCode.ID = Nothing
                txtCode.Code = _typPromotionPrice.Code
                Exit Sub
            End If
            ' Releases the lock taken on the previous record before a different one is loaded.
            If _eMode = enumFormOpeningMode.Edit And _typPromotionPrice.ID > 0 Then 'Issue 11836 To unlock record previously locked in Browse
                clsRecordLock.UnLockRecord(_lLockTypeID, _typPromotionPrice.ID, _typConnection)
            End If
            ' An ID of 0 only gets this far in View mode, where it shows a blank promotion.
            If txtCode.ID = 0 Then
                _typPromotionPrice = New cls_PromotionPrice
                LoadClassToForm(True)
            Else
                ' If the load fails, the code box is put back to the promotion that is still held.
                If LoadPromotionPrice(txtCode.ID) = False Then
                    txtCode.ID = Nothing
                    txtCode.Code = _typPromotionPrice.Code
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Customer tab stuff"

    ''' <summary>
    ''' A customer and a customer group are mutually exclusive. Only a real selection (ID &gt; 0)
    ''' clears the other one, so clearing this box leaves the group alone.
    ''' </summary>
    Private Sub txtCustomer_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtCustomer.ID_Changed
        Try
            If _bIsLoading Then Exit Sub

            If txtCustomer.ID > 0 Then
                txtCustomerGroup.Text = ""
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The reverse of txtCustomer_ID_Changed: choosing a group clears the single customer.
    ''' </summary>
    Private Sub txtCustomerGroup_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtCustomerGroup.ID_Changed
        Try
            If _bIsLoading Then Exit Sub

            If txtCustomerGroup.ID > 0 Then
                txtCustomer.Text = ""
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps exactly one blank row at the end of the customer grid for new entries. A row is added
    ''' when the view is empty, or when the last row already targets a customer, customer group or
    ''' delivery run.
    ''' </summary>
    Private Sub AddNewCustomerLine()
        Try

            Dim dvCustomerView As DataView = grdCustomers.DataSource
            Dim bIsNewLineNeeded As Boolean

            If grdCustomers.DataSource Is Nothing Then Exit Sub
            If _eMode = enumFormOpeningMode.View Then Exit Sub

            If dvCustomerView.Count = 0 Then
                bIsNewLineNeeded = True
            Else
                With dvCustomerView(dvCustomerView.Count - 1)
                    ' Val of ToString turns DBNull or empty cells into 0. A last row with
                    ' CustomerID 15 therefore gets a new blank row after it, while an all-empty
                    ' last row does not, so repeated calls never stack blank rows.
                    If Val(.Item("CustomerID").ToString) > 0 OrElse Val(.Item("CustomerGroupID").ToString) > 0 OrElse Val(.Item("DeliveryRunID").ToString) > 0 Then bIsNewLineNeeded = True
                End With
            End If

            If bIsNewLineNeeded = True Then
                ' The row is added to the underlying table, and the DataView shows it from there.
                dvCustomerView.Table.Rows.Add(dvCustomerView.Table.NewRow)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A browse key on one of the three code columns opens the matching lookup dialog. e.Handled
    ''' stops the grid from also processing the key.
    ''' </summary>
    Private Sub grdCustomer_ProcessGridKey(sender As Object, e As KeyEventArgs) Handles grdCustomers.ProcessGridKey

        Try
            If _eMode = enumFormOpeningMode.View Or _bIsLoading Or gdvCustomers.OptionsBehavior.Editable = False Or gdvCustomers.OptionsBehavior.ReadOnly = True Then Exit Sub

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                ' Filling the row from the lookup changes cells. The flag stops
                ' gdvCustomers_CellValueChanged from validating those changes again.
                _bIsLoading = True
                e.Handled = True

                Select Case gdvCustomers.FocusedColumn.FieldName
                    Case "CustomerCode"
                        LoadCustomerDets(True)
                    Case "CustomerGroupCode"
                        LoadCustomerGroupDets(True)
                    Case "DeliveryRunCode"
                        LoadDeliveryRunDets(True)
                End Select

                _bIsLoading = False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an edited code cell to its column's handler. The flag is set first so that the row
    ''' updates those handlers make do not re-enter this event.
    ''' </summary>
    Private Sub gdvCustomers_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvCustomers.CellValueChanged

        Try
            If _bIsLoading Or _eMode = enumFormOpeningMode.View Or grdCustomers.DataSource Is Nothing Then Exit Sub

            _bIsLoading = True

            Select Case e.Column.FieldName
                Case "CustomerCode"
                    CustomerCode_ValueChanged()

                Case "CustomerGroupCode"
                    CustomerGroupCode_ValueChanged()

                Case "DeliveryRunCode"
                    DeliveryRunCode_ValueChanged()

            End Select


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The flag is reset outside the Try, so it is cleared even after an error has been
        ' reported.
        _bIsLoading = False
    End Sub

    Private Sub gdvCustomers_ShownEditor(sender As Object, e As EventArgs) Handles gdvCustomers.ShownEditor
        Try
            If gdvCustomers.OptionsBehavior.ReadOnly Then Exit Sub

            Select Case gdvCustomers.FocusedColumn.FieldName
                ' Colours the editor so the user can see that the field supports browsing.
                Case "CustomerCode", "CustomerGroupCode", "DeliveryRunCode" 'Highlight when a Browse Field is activated
                    gdvCustomers.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a typed customer code. The stored ID and description are cleared first so a changed
    ''' code never keeps a stale customer. The code is then rejected if the row already targets a
    ''' group or delivery run, and otherwise resolved without forcing the browse dialog.
    ''' </summary>
    Private Sub CustomerCode_ValueChanged()
        Try
            Dim strNewCustomerCode As String = ""

            Dim dataView1 As DataView
            dataView1 = grdCustomers.DataSource

            strNewCustomerCode = gdvCustomers.GetFocusedRowCellValue("CustomerCode").ToString

            Dim dvRow As DataRowView = dataView1(grdCustomers.CurrentRowIndex)
            dvRow.Item("CustomerID") = 0
            dvRow.Item("CustomerDesc") = ""

            ' A row may target only one of customer, customer group or delivery run. A conflicting
            ' code is blanked after the warning.
            If Val(dvRow("CustomerGroupID").ToString) > 0 Or Val(dvRow("DeliveryRunID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", vbExclamation + vbOKOnly)
                dvRow.Item("CustomerCode") = ""
                Exit Sub
            End If

            dvRow = Nothing

            ' An empty code simply leaves the row with no customer.
            If strNewCustomerCode.Trim = "" Then Exit Sub

            LoadCustomerDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the focused row's customer code through the shared _txtBrowseBox. With
    ''' bAlwaysBrowse True the list dialog is always shown; with False a matching code can resolve
    ''' directly. It repeats the one-target check because the browse key calls it without going
    ''' through CustomerCode_ValueChanged.
    ''' </summary>
    Private Sub LoadCustomerDets(ByVal bAlwaysBrowse As Boolean)

        Try
            Dim dataView1 As DataView
            dataView1 = grdCustomers.DataSource
            If Val(dataView1(grdCustomers.CurrentRowIndex)("CustomerGroupID").ToString) > 0 _
                Or Val(dataView1(grdCustomers.CurrentRowIndex)("DeliveryRunID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", vbExclamation + vbOKOnly)
                dataView1(grdCustomers.CurrentRowIndex)("CustomerCode") = ""
                Exit Sub
            End If

            ' Set format for Browse Parameter dialog
            _txtBrowseBox.Text = gdvCustomers.GetFocusedRowCellValue("CustomerCode").ToString
            ' Menu name and details object must be set before LookupCode runs, so the browse box
            ' searches debtors rather than what it was last used for.
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuDebtor_Listbox"
            _txtBrowseBox.DetailsObject = New clsDebtor
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            ' An ID of 0 means the code was not resolved, and the row keeps the ID and description
            ' cleared by the caller.
            If _txtBrowseBox.ID > 0 Then
                Dim drwNewRow As DataRowView = dataView1(grdCustomers.CurrentRowIndex)
                drwNewRow.Item("CustomerID") = _txtBrowseBox.ID
                drwNewRow.Item("CustomerCode") = _txtBrowseBox.Code
                drwNewRow.Item("CustomerDesc") = _txtBrowseBox.Description
                ' Updates the open editor's text too, so that committing the editor does not write
                ' the typed text back over the resolved code.
                If Not gdvCustomers.ActiveEditor Is Nothing Then
                    gdvCustomers.ActiveEditor.Text = _txtBrowseBox.Code
                End If

                ' Clear the Parameter box
                txtCustomer.Text = ""
                ' The grid and the single customer or group boxes are alternatives, so those boxes
                ' are emptied once a grid customer is resolved.
                txtCustomerGroup.Text = ""
            End If

            ' The grid is refreshed on every path through this method, and a blank row is added if
            ' needed.
            grdCustomers.RefreshDataSource()
            AddNewCustomerLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as CustomerCode_ValueChanged for the delivery run column: it clears
    ''' the ID, enforces one target per row, and resolves non-empty codes. No description column is
    ''' cleared here.
    ''' </summary>
    Private Sub DeliveryRunCode_ValueChanged()
        Try
            Dim strNewDeliveryRunCode As String = ""
            Dim dataView1 As DataView
            dataView1 = grdCustomers.DataSource

            strNewDeliveryRunCode = gdvCustomers.GetFocusedRowCellValue("DeliveryRunCode").ToString

            Dim dvRow As DataRowView = dataView1(grdCustomers.CurrentRowIndex)
            dvRow.Item("DeliveryRunID") = 0

            ' The conflict check here tests customer group and customer, the two targets other
            ' than delivery run.
            If Val(dvRow("CustomerGroupID").ToString) > 0 Or Val(dvRow("CustomerID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", vbExclamation + vbOKOnly)
                dvRow.Item("DeliveryRunCode") = ""
                Exit Sub
            End If

            dvRow = Nothing

            If strNewDeliveryRunCode.Trim = "" Then Exit Sub

            LoadDeliveryRunDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace
