' Handles lookups and row upkeep for three editable grids on the promotion-price form: the
' customer lines (delivery run and customer group), the customer exclusion lines, and the product
' lines. A browse key or a cell edit is routed by the column's field name. Edits go to a
' ValueChanged method, which clears the row's stored ID, checks the one-choice-per-row rule and,
' if a code remains, calls the matching Load...Dets method without forcing a browse. The Load
' methods configure the shared _txtBrowseBox, run LookupCode, copy the ID, code and description
' into the current DataView row, refresh the grid and append a blank trailing line. The shared
' _bIsLoading flag stops the writes made during a lookup from re-entering the CellValueChanged
' handlers.
Imports CentralHandlerLibrary

Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Imports ICSGrid

Namespace Pricing
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

#Region "Customers Grid"
    ''' <summary>
    ''' Resolves the Delivery Run code in the focused customer line. The browse-key path passes True
    ''' to force the lookup list. A typed code arrives with False. The row is only updated when the
    ''' lookup returns an ID above zero.
    ''' </summary>
    Private Sub LoadDeliveryRunDets(ByVal bAlwaysBrowse As Boolean)

        Try

            Dim dvPromoPrice_Cust As DataView = CType(grdCustomers.DataSource, DataView)

            ' A line may hold only one of customer, customer group or delivery run. Val of an
            ' empty or DBNull cell is 0, so blank IDs pass. For example, if CustomerGroupID is 7,
            ' the message is shown, the typed run code is blanked and no lookup runs.
            If Val(dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)("CustomerGroupID").ToString()) > 0 Or Val(dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)("CustomerID").ToString()) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)("DeliveryRunCode") = ""
                Return
            End If

            ' _txtBrowseBox is shared by every lookup on the form, so all four settings are
            ' reassigned here. Otherwise the ParamName, menu or details object from the previous
            ' lookup would carry over.
            _txtBrowseBox.Text = gdvCustomers.GetFocusedRowCellValue("DeliveryRunCode").ToString()
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuDeliveryRun_Listbox"
            _txtBrowseBox.DetailsObject = New DBStructure.clsDeliveryRun

            ' LookupCode leaves its result in ID, Code and Description. An ID of 0 or less means
            ' nothing was chosen or found, and the row is left as it was.
            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then

                With dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)
                    .Item("DeliveryRunID") = _txtBrowseBox.ID
                    .Item("DeliveryRunCode") = _txtBrowseBox.Code
                End With

                ' The open editor still shows what the user typed. Replacing its text keeps the
                ' editor in step with the code just written into the row when it is closed.
                If gdvCustomers.ActiveEditor IsNot Nothing Then gdvCustomers.ActiveEditor.Text = _txtBrowseBox.Code

                'Having a specific customer or customer group entered against a specific line will 
                'disable the ability for the user to set the Delivery Run at that line.
                txtCustomer.Text = ""
                txtCustomerGroup.Text = ""

            End If

            ' Values were written straight into the DataView, so the grid is refreshed before a
            ' trailing line is considered.
            grdCustomers.RefreshDataSource()
            AddNewCustomerLine()

        Catch ex As Exception
            ' Errors are reported with the method name and swallowed, so a failed lookup never
            ' escapes into the grid's event processing.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a customer-group code is edited in the customer lines. The ID and description are
    ''' cleared first, so a changed or blanked code never keeps the old group's ID. An unresolved
    ''' code also ends with ID 0.
    ''' </summary>
    Private Sub CustomerGroupCode_ValueChanged()

        Dim sCustGroup As String = ""

        Try
            Dim dvPromoPrice_Cust As DataView = CType(grdCustomers.DataSource, DataView)

            sCustGroup = Me.gdvCustomers.GetFocusedRowCellValue("CustomerGroupCode").ToString()

            With dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)
                .Item("CustomerGroupID") = 0
                .Item("CustomerGroupDesc") = ""

                ' The conflict check comes after the clearing, so even a rejected entry leaves
                ' CustomerGroupID at 0 before the code is blanked.
                If Val(.Item("CustomerID").ToString()) > 0 Or Val(.Item("DeliveryRunID").ToString()) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                    .Item("CustomerGroupCode") = ""

                    Exit Sub
                End If
            End With

            ' A blank code only clears the group; there is nothing to look up.
            If sCustGroup.Trim = "" Then
                Exit Sub
            End If

            LoadCustomerGroupDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Customer-group lookup works by parameter name ("CUSTOMER_GROUP") with no menu or details
    ''' object, unlike the delivery-run and customer lookups. It also copies the description.
    ''' </summary>
    Private Sub LoadCustomerGroupDets(ByVal bAlwaysBrowse As Boolean)

        Try
            Dim dvPromoPrice_Cust As DataView = CType(grdCustomers.DataSource, DataView)

            ' The same one-choice rule is checked again here, because the browse-key path reaches
            ' this method without going through CustomerGroupCode_ValueChanged.
            If Val(dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)("CustomerID").ToString()) > 0 Or Val(dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)("DeliveryRunID").ToString()) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)("CustomerGroupCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvCustomers.GetFocusedRowCellValue("CustomerGroupCode").ToString()
            _txtBrowseBox.ParamName = "CUSTOMER_GROUP"
            _txtBrowseBox.MenuName = ""
            _txtBrowseBox.DetailsObject = Nothing

            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then

                With dvPromoPrice_Cust.Item(grdCustomers.CurrentRowIndex)
                    .Item("CustomerGroupID") = _txtBrowseBox.ID
                    .Item("CustomerGroupCode") = _txtBrowseBox.Code
                    .Item("CustomerGroupDesc") = _txtBrowseBox.Description
                End With

                If gdvCustomers.ActiveEditor IsNot Nothing Then gdvCustomers.ActiveEditor.Text = _txtBrowseBox.Code

                'Having a specific customer or customer group entered against a specific line will 
                'disable the ability for the user to set the Delivery Run at that line.
                txtCustomer.Text = ""
                txtCustomerGroup.Text = ""

            End If

            grdCustomers.RefreshDataSource()
            AddNewCustomerLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Exclusion Customers Grid"
    ''' <summary>
    ''' Keeps one empty line at the end of the exclusion grid so the user can always enter another
    ''' exclusion.
    ''' </summary>
    Private Sub AddNewExcludeCustLine()

        Dim dvPromoPrice_ExclCust As DataView
        Dim bAdd As Boolean

        Try
            dvPromoPrice_ExclCust = CType(grdCustExclusions.DataSource, DataView)

            'If there is no data source then don't try to do anything!
            If grdCustExclusions.DataSource Is Nothing Then Exit Sub

            ' In view mode the grid gets no extra line.
            If _eMode = ICS_Enums.enumFormOpeningMode.VIEW Then Exit Sub

            ' The view is empty, for example on a new promotion, so a first line is added.
            If dvPromoPrice_ExclCust.Count = 0 Then
                'Add New Line
                bAdd = True
            Else
                ' Only the last line of the view is examined. A line created by NewRow holds
                ' DBNull IDs, which Val reads as 0, so an untouched blank line does not cause a
                ' second one. For example, a last line with DeliveryRunID 5 triggers an add; a
                ' last line with all three IDs empty does not.
                With dvPromoPrice_ExclCust(dvPromoPrice_ExclCust.Count - 1)

                    If Val(.Item("CustomerID").ToString()) > 0 OrElse Val(.Item("CustomerGroupID").ToString()) > 0 OrElse Val(.Item("DeliveryRunID").ToString()) > 0 Then
                        bAdd = True
                    End If

                End With
            End If

            If bAdd Then
                ' The row is added to the underlying table, not to the view.
                dvPromoPrice_ExclCust.Table.Rows.Add(dvPromoPrice_ExclCust.Table.NewRow)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the lookup for the focused exclusion column when the browse key is pressed.
    ''' </summary>
    Private Sub grdCustExclusions_ProcessGridKey(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles grdCustExclusions.ProcessGridKey
        'Handles new code, alterations, deletions and searches for a code

        Try

            ' No browsing in view mode, while a lookup is already running, or when the grid view
            ' is not editable.
            If _eMode = ICS_Enums.enumFormOpeningMode.VIEW _
            Or _bIsLoading _
            Or gdvCustExclusions.OptionsBehavior.Editable = False Or gdvCustExclusions.OptionsBehavior.ReadOnly = True Then
                Exit Sub
            End If

            If Mod_Common.gcmlFunction.IsBrowseKeyPressed(e) Then
                'user is searching for existing code
                _bIsLoading = True
                e.Handled = True

                Dim sKey As String = gdvCustExclusions.FocusedColumn.FieldName

                ' Any other focused column does nothing except toggle the flag.
                Select Case sKey
                    Case ("CustomerCode")
                        LoadCustExclCustomerDets(True)

                    Case ("CustomerGroupCode")
                        LoadCustExclCustomerGroupDets(True)

                    Case ("DeliveryRunCode")
                        LoadCustExclDeliveryRunDets(True)

                End Select


                _bIsLoading = False

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a changed exclusion cell to the method for its column.
    ''' </summary>
    Private Sub gdvCustExclusions_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvCustExclusions.CellValueChanged

        Try
            ' Exit Sub here leaves _bIsLoading untouched, so an edit made by a running lookup does
            ' not clear the flag that lookup set.
            If _bIsLoading _
            Or _eMode = ICS_Enums.enumFormOpeningMode.VIEW _
            Or grdCustExclusions.DataSource Is Nothing Then Exit Sub

            ' Set before dispatching, because the ValueChanged and Load methods write into the
            ' same row and would otherwise re-enter this handler.
            _bIsLoading = True

            Dim sKey As String = e.Column.FieldName

            Select Case sKey
                Case "CustomerCode"
                    CustExclCustomerCode_ValueChanged()
                Case "CustomerGroupCode"
                    CustExclCustomerGroupCode_ValueChanged()
                Case "DeliveryRunCode"
                    CustExclDeliveryRunCode_ValueChanged()
            End Select

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Placed after the Try block, so the flag is also cleared when an exception was caught.
        _bIsLoading = False

    End Sub

    ''' <summary>
    ''' Colours the editor of the three lookup columns so they stand out from plain fields.
    ''' </summary>
    Private Sub gdvCustExclusions_ShownEditor(sender As Object, e As EventArgs) Handles gdvCustExclusions.ShownEditor

        'Change colour of browse fields when clicked into

        Try
            If gdvCustExclusions.OptionsBehavior.ReadOnly = True Then Exit Sub

            Dim sKey As String = gdvCustExclusions.FocusedColumn.FieldName

            Select Case sKey
                Case "CustomerCode", "CustomerGroupCode", "DeliveryRunCode"
                    gdvCustExclusions.ActiveEditor.BackColor = DBStructure.clsSystemColour.GetBrowseFieldColour(_typConnection)
            End Select

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    ''' <summary>
    ''' Runs after a customer code is edited in an exclusion line. The stored ID and description are
    ''' cleared before anything else.
    ''' </summary>
    Private Sub CustExclCustomerCode_ValueChanged()

        Dim sCustomerCode As String = ""

        Try
            Dim dvPromoPrice_ExclCust As DataView = CType(grdCustExclusions.DataSource, DataView)

            sCustomerCode = Me.gdvCustExclusions.GetFocusedRowCellValue("CustomerCode").ToString()

            With dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)
                .Item("CustomerID") = 0
                .Item("CustomerDesc") = ""

                ' A customer cannot be set on a line that already has a customer group or delivery
                ' run. The typed code is blanked and the message is shown.
                If Val(.Item("CustomerGroupID").ToString()) > 0 Or Val(.Item("DeliveryRunID").ToString()) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                    .Item("CustomerCode") = ""
                    Exit Sub
                End If

            End With

            If sCustomerCode.Trim = "" Then
                Exit Sub
            End If

            ' False lets LookupCode resolve the typed code instead of opening the list first.
            LoadCustExclCustomerDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the customer in the focused exclusion line, using the debtor list menu and a
    ''' clsDebtor details object. It fills ID, code and description.
    ''' </summary>
    Private Sub LoadCustExclCustomerDets(ByVal bAlwaysBrowse As Boolean)

        Try
            Dim dvPromoPrice_ExclCust As DataView = CType(grdCustExclusions.DataSource, DataView)

            ' The rule is repeated here because the browse-key path calls this method directly.
            If Val(dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("CustomerGroupID").ToString()) > 0 Or Val(dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("DeliveryRunID").ToString()) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("CustomerCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvCustExclusions.GetFocusedRowCellValue("CustomerCode").ToString()
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuDebtor_Listbox"
            _txtBrowseBox.DetailsObject = New DBStructure.clsDebtor

            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then

                With dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)
                    .Item("CustomerID") = _txtBrowseBox.ID
                    .Item("CustomerCode") = _txtBrowseBox.Code
                    .Item("CustomerDesc") = _txtBrowseBox.Description
                End With

                If gdvCustExclusions.ActiveEditor IsNot Nothing Then gdvCustExclusions.ActiveEditor.Text = _txtBrowseBox.Code

            End If

            grdCustExclusions.RefreshDataSource()
            AddNewExcludeCustLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the customer group in the focused exclusion line by parameter name. It fills ID,
    ''' code and description, then ensures a trailing blank line.
    ''' </summary>
    Private Sub LoadCustExclCustomerGroupDets(ByVal bAlwaysBrowse As Boolean)

        Try
            Dim dvPromoPrice_ExclCust As DataView = CType(grdCustExclusions.DataSource, DataView)

            ' This check covers both CustomerID and DeliveryRunID. A line with a delivery run that
            ' gets a typed group code therefore passes CustExclCustomerGroupCode_ValueChanged but
            ' is stopped here, and the code is blanked.
            If Val(dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("CustomerID").ToString()) > 0 Or Val(dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("DeliveryRunID").ToString()) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("CustomerGroupCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvCustExclusions.GetFocusedRowCellValue("CustomerGroupCode").ToString()
            _txtBrowseBox.ParamName = "CUSTOMER_GROUP"
            _txtBrowseBox.MenuName = ""
            _txtBrowseBox.DetailsObject = Nothing

            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then

                With dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)
                    .Item("CustomerGroupID") = _txtBrowseBox.ID
                    .Item("CustomerGroupCode") = _txtBrowseBox.Code
                    .Item("CustomerGroupDesc") = _txtBrowseBox.Description
                End With

                If gdvCustExclusions.ActiveEditor IsNot Nothing Then gdvCustExclusions.ActiveEditor.Text = _txtBrowseBox.Code

            End If

            grdCustExclusions.RefreshDataSource()

            AddNewExcludeCustLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the delivery run in the focused exclusion line. Only the ID and code are stored; no
    ''' description is copied.
    ''' </summary>
    Private Sub LoadCustExclDeliveryRunDets(ByVal bAlwaysBrowse As Boolean)

        Try
            Dim dvPromoPrice_ExclCust As DataView = CType(grdCustExclusions.DataSource, DataView)

            ' Blocks the delivery run when the line already names a customer or customer group.
            If Val(dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("CustomerID").ToString()) > 0 Or Val(dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("CustomerGroupID").ToString()) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)("DeliveryRunCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvCustExclusions.GetFocusedRowCellValue("DeliveryRunCode").ToString()
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnudeliveryrun_Listbox"
            _txtBrowseBox.DetailsObject = New DBStructure.clsDeliveryRun

            _txtBrowseBox.LookupCode(bAlwaysBrowse)
            If _txtBrowseBox.ID > 0 Then

                With dvPromoPrice_ExclCust.Item(grdCustExclusions.CurrentRowIndex)
                    .Item("DeliveryRunID") = _txtBrowseBox.ID
                    .Item("DeliveryRunCode") = _txtBrowseBox.Code
                End With

                If gdvCustExclusions.ActiveEditor IsNot Nothing Then gdvCustExclusions.ActiveEditor.Text = _txtBrowseBox.Code

            End If

            grdCustExclusions.RefreshDataSource()
            AddNewExcludeCustLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a delivery-run code is edited in an exclusion line. Only DeliveryRunID is
    ''' cleared, because this grid keeps no description for delivery runs.
    ''' </summary>
    Private Sub CustExclDeliveryRunCode_ValueChanged()

        Dim sDeliveryRun As String = ""

        Try
            Dim dvPromoPrice_Cust As DataView = CType(grdCustExclusions.DataSource, DataView)

            sDeliveryRun = Me.gdvCustExclusions.GetFocusedRowCellValue("DeliveryRunCode").ToString()

            With dvPromoPrice_Cust.Item(grdCustExclusions.CurrentRowIndex)
                .Item("DeliveryRunID") = 0

                ' Example: a line with CustomerID 12 that gets a run code shows the message and
                ' ends with an empty run code and DeliveryRunID 0.
                If Val(.Item("CustomerGroupID").ToString()) > 0 Or Val(.Item("CustomerID").ToString()) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                    .Item("DeliveryRunCode") = ""
                    Exit Sub
                End If
            End With

            If sDeliveryRun.Trim = "" Then
                Exit Sub
            End If

            LoadCustExclDeliveryRunDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a customer-group code is edited in an exclusion line. It clears the stored ID and
    ''' description first.
    ''' </summary>
    Private Sub CustExclCustomerGroupCode_ValueChanged()

        Dim sCustGroup As String = ""

        Try
            Dim dvPromoPrice_Cust As DataView = CType(grdCustExclusions.DataSource, DataView)

            sCustGroup = Me.gdvCustExclusions.GetFocusedRowCellValue("CustomerGroupCode").ToString()

            With dvPromoPrice_Cust.Item(grdCustExclusions.CurrentRowIndex)
                .Item("CustomerGroupID") = 0
                .Item("CustomerGroupDesc") = ""

                ' Only a customer blocks the group at this point. A delivery-run conflict is
                ' caught later by LoadCustExclCustomerGroupDets, so a blank code on such a line
                ' simply clears the group.
                If Val(.Item("CustomerID").ToString()) > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_2", MsgBoxStyle.Exclamation)
                    .Item("CustomerGroupCode") = ""
                    Exit Sub
                End If
            End With

            If sCustGroup.Trim = "" Then
                Exit Sub
            End If

            LoadCustExclCustomerGroupDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Product Grid"
    ''' <summary>
    ''' Keeps one empty line at the end of the product grid, following the same rule as
    ''' AddNewExcludeCustLine.
    ''' </summary>
    Private Sub AddNewProductLine()

        Dim dvPromoPrice_Prod As DataView
        Dim bAdd As Boolean

        Try
            dvPromoPrice_Prod = CType(grdProducts.DataSource, DataView)

            'If there is no data source then don't try to do anything!
            If grdProducts.DataSource Is Nothing Then Exit Sub

            If _eMode = ICS_Enums.enumFormOpeningMode.VIEW Then Exit Sub

            If dvPromoPrice_Prod.Count = 0 Then
                'Add New Line
                bAdd = True
            Else
                With dvPromoPrice_Prod(dvPromoPrice_Prod.Count - 1)

                    ' Only product, product group or product style count as filled. A last line
                    ' holding just a UOM does not trigger a new line.
                    If Val(.Item("ProductID").ToString()) > 0 OrElse Val(.Item("ProductGroupID").ToString()) > 0 OrElse Val(.Item("ProductstyleID").ToString()) > 0 Then
                        bAdd = True
                    End If

                End With
            End If

            If bAdd Then
                dvPromoPrice_Prod.Table.Rows.Add(dvPromoPrice_Prod.Table.NewRow)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Routes the browse key to the lookup for the focused product column, with _bIsLoading set
    ''' during the lookup and the key marked handled.
    ''' </summary>
    Private Sub grdProducts_ProcessGridKey(sender As Object, e As KeyEventArgs) Handles grdProducts.ProcessGridKey
        'Handles new code, alterations, deletions and searches for a code

        Try
            ' Same guards as the exclusion grid: no browsing in view mode, during a lookup, or
            ' when the view cannot be edited.
            If _eMode = ICS_Enums.enumFormOpeningMode.VIEW _
            Or _bIsLoading _
            Or gdvProducts.OptionsBehavior.Editable = False Or gdvProducts.OptionsBehavior.ReadOnly = True Then
                Exit Sub
            End If

            If Mod_Common.gcmlFunction.IsBrowseKeyPressed(e) Then
                'user is searching for existing code

                _bIsLoading = True
                e.Handled = True

                Dim sColName As String = gdvProducts.FocusedColumn.FieldName

                Select Case sColName

                    Case ("ProductCode")
                        LoadProductDets(True)

                    Case ("ProductGroupCode")
                        LoadProductGroupDets(True)

                    Case ("UOMCode")
                        LoadUOMDets(True)

                    Case ("ProductStyleCode")
                        LoadProductStyleDets(True)

                End Select

                _bIsLoading = False

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Routes a changed product cell to its column's handler, guarded by _bIsLoading in the same
    ''' way as the exclusion grid.
    ''' </summary>
    Private Sub gdvProducts_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvProducts.CellValueChanged

        Dim sColName As String

        Try

            ' An early exit skips the reset at the end, so a lookup that is already running keeps
            ' its flag.
            If _bIsLoading _
            Or _eMode = ICS_Enums.enumFormOpeningMode.VIEW _
            Or grdProducts.DataSource Is Nothing Then Exit Sub

            _bIsLoading = True

            sColName = e.Column.FieldName

            Select Case sColName
                Case "ProductCode"
                    ProductCode_ValueChanged()
                Case "ProductGroupCode"
                    ProductGroupCode_ValueChanged()
                Case "UOMCode"
                    UOM_ValueChanged()
                Case "ProductStyleCode"
                    ProductStyleCode_ValueChanged()
            End Select


        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Cleared outside the Try block so the flag is released even after a caught exception.
        _bIsLoading = False
    End Sub
#End Region

End Class
End Namespace
