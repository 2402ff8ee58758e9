' Loads a stored pricing record into the pricing form, looks one up by effective date, and
' validates and writes the form's contents back to the database. BrowseEffectiveDate lets the user
' pick an effective-date row and then calls RateSearch(True), which fetches the header, its detail
' and quantity breaks into _typPricing, keeps a clone in _typOrig_PricingHeader, and hands off to
' LoadPricingToForm and SetSaveMode. SavePricing runs ValidateEntry and the Collect and Reset
' steps as a chain where each Boolean result gates the next, then builds SQL and executes it in
' one transaction. After a successful save it logs the differences against the clone and clears
' the form. _bIsLoading is raised around every value the code itself writes into the date pickers.
Imports CentralHandlerLibrary

Imports DBConnector
Imports DBStructure
Imports ICS_Enums

Imports ICS_DX_Controls

Imports ICSGrid

Imports Mod_Common
Imports DevExpress.XtraEditors

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Form

    ' Private Methods
    Private Sub LoadPricingToForm(ByVal typPricing As cls_Pricing)
        ' Any exception is handled in the Catch, which also lowers _bIsLoading so a failure
        ' part-way through a date assignment does not leave the form stuck in loading state.
        Try
            With typPricing.Pricing.PricingEffectiveDate

                ' The effective date reaches the picker only when it is a valid date and the
                ' picker is checked. Otherwise _dteOrgEffectiveDate is cleared, so there is no
                ' original date to compare with later.
                If gcmlFunction.ValidDate(.EffectiveDate) Then
                    If dtpEffectiveDate.Checked Then
                        _bIsLoading = True
                        _dteOrgEffectiveDate = .EffectiveDate
                        dtpEffectiveDate.Value = .EffectiveDate
                        _bIsLoading = False
                    Else
                        _dteOrgEffectiveDate = Nothing
                    End If
                Else
                    _dteOrgEffectiveDate = Nothing
                End If

                ' End dates are handled only when the pricing code has FlagField3 = 1. With any
                ' other value, _dteOrgEndDate keeps whatever it held before this load.
                If typPricing.PricingCodeInfo.FlagField3 = 1 Then
                    If gcmlFunction.ValidDate(.EndDate) Then
                        If dtpEndDate.Checked Then
                            _bIsLoading = True
                            ' The picker and _dteOrgEndDate both hold the stored EndDate minus one
                            ' day, so the displayed end date is one day earlier than the stored
                            ' value.
                            _dteOrgEndDate = .EndDate.AddDays(-1)
                            dtpEndDate.Value = .EndDate.AddDays(-1)
                            _bIsLoading = False
                        Else
                            _dteOrgEndDate = Nothing
                        End If
                    Else
                        _dteOrgEndDate = Nothing
                    End If
                End If

                ' For a Date, Nothing is Date.MinValue, so this is true for any review date that
                ' has actually been set.
                If .ReviewDate > Nothing Then
                    gcmlFunction.SetCalendarDate(dtpReviewDate, .ReviewDate)
                End If

                ' AddProcess
                txtFixedValue.Text = .FixedValue
                txtMinimumValue.Text = .MinimumValue

                ' An UpdatedByID of zero or less means the record was never updated. In that case
                ' both labels get the created-only message. Otherwise the overload that takes both
                ' creator and updater is used.
                If .UpdatedByID <= 0 Then
                    clsCommonFunctions.ShowLastUpdatedMessage(_ttpLastUpdated,
                                                  .CreatedByID,
                                                  .DateCreated,
                                                  lblLastUpdated, True, _typConnection)

                    clsCommonFunctions.ShowLastUpdatedMessage(_ttpLastUpdated,
                                                  .CreatedByID,
                                                  .DateCreated,
                                                  lblLastUpdatedDate, True, _typConnection)
                Else
                    clsCommonFunctions.ShowLastUpdatedMessage(_ttpLastUpdated,
                                                  .CreatedByID,
                                                  .UpdatedByID,
                                                  .DateCreated,
                                                  .DateUpdated,
                                                  lblLastUpdated, _typConnection,
                                                  False, False)

                    clsCommonFunctions.ShowLastUpdatedMessage(_ttpLastUpdated,
                                              .CreatedByID,
                                              .UpdatedByID,
                                              .DateCreated,
                                              .DateUpdated,
                                              lblLastUpdatedDate, _typConnection,
                                              False, False)
                End If

                ' The label is hidden first and shown again only when a real date exists. Year >
                ' 1900 rejects Date.MinValue (year 1) and other placeholder dates. If neither date
                ' passes, lblLastUpdatedDate keeps the text and visibility it already had.
                Me.lblLastUpdated.Visible = False

                If .DateUpdated.Year > 1900 Then
                    Me.lblLastUpdatedDate.Text = _typConnection.mlpProcessor.FormatDate(.DateUpdated, Me.lblLastUpdatedDate.Tag)
                    Me.lblLastUpdated.Visible = True
                    Me.lblLastUpdatedDate.Visible = True
                ElseIf .DateCreated.Year > 1900 Then
                    Me.lblLastUpdatedDate.Text = _typConnection.mlpProcessor.FormatDate(.DateCreated, Me.lblLastUpdatedDate.Tag)
                    Me.lblLastUpdated.Visible = True
                    Me.lblLastUpdatedDate.Visible = True
                End If

                chkActive.Checked = .Active = YesNoType.Yes

                ' A leading CR+LF pair is two characters, so Substring(2) removes exactly that
                ' prefix. A notes value of "\r\nAbc" is shown as "Abc".
                If .Notes.StartsWith(vbCrLf) Then
                    txtNotes.Text = .Notes.Substring(2)
                Else
                    txtNotes.Text = .Notes
                End If

                ' The supplier box is ticked only for a positive SupplierID. The ID is still
                ' assigned and PopulateDetails is still called when it is zero.
                chkSupplierInit.Checked = .SupplierID > 0
                txtSupplier.ID = .SupplierID
                txtSupplier.PopulateDetails()

                txtClaimAmount.Text = _typConnection.mlpProcessor.FormatNumber(CDbl(.ClaimAmount), "Currency")
                txtMaximumQty.Text = _typConnection.mlpProcessor.FormatNumber(CDbl(.MaximumQty), "Decimal")

                ' Finds the PRICING_MAX_VALUE_TYPE parameter row whose NumField1 equals the stored
                ' MaximumQtyTypeEnum and uses that row's NumField6 as the control's ID.
                ' InitialiseQtyBreakGrid runs the lookup the other way, from NumField1 to Code.
                txtMaximumQtyType.ID = clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ManageParameters.ReturnTypes.NumField1, .MaximumQtyTypeEnum, ManageParameters.ReturnTypes.NumField6)

                txtMaximumQtyType.PopulateDetails()

                ' The quantity-break grid is filled only while it is visible. PricingCodeID is
                ' copied from the pricing code control first so SetGrid sees the current code. The
                ' grid uses the form field _typPricing, not the typPricing argument, and the
                ' effective-date ID from the With block.
                If grdQtyBreak.Visible Then
                    _typPricing.Pricing.PricingCodeID = txtPricingCode.ID
                    clsPricingQuantityBreak.SetGrid(grdQtyBreak, .ID, _typPricing, _bShowQtyToCol, _typConnection)

                    ' Get the columns in the Grid
                    _iColQty = grdQtyBreak.ColIndex("QtyFrom")
                    ' The column positions are cached for use elsewhere in the form.
                    ' InitialiseQtyBreakGrid runs only when QtyFrom was found, meaning its index
                    ' is not negative.
                    _iColToQty = grdQtyBreak.ColIndex("QtyToDesc")
                    _iColFixedValue = grdQtyBreak.ColIndex("FixedValue")
                    _iColValuePerUnit = grdQtyBreak.ColIndex("ValuePerUnit")

                    If _iColQty >= 0 Then
                        InitialiseQtyBreakGrid()
                    End If
                End If

            End With

            ' The audit log grid is rebuilt and refilled for the current pricing ID on every load,
            ' and its caption label follows the grid's visibility.
            clsPricingAuditLog.SetGrid(_typConnection, grdPricingAuditLog)
            clsPricingAuditLog.RefreshGridData(_typConnection, grdPricingAuditLog, _typPricing.Pricing.ID, True)

            Me.lblPricingAuditLog.Visible = Me.grdPricingAuditLog.Visible

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            _bIsLoading = False
        End Try
    End Sub

    Private Sub InitialiseQtyBreakGrid()
        Try

            ' A hidden grid needs no set-up, so the method exits before touching any of its
            ' columns.
            If Me.grdQtyBreak.Visible = False Then Exit Sub

            ' QtyFrom, FixedValue and ValuePerUnit are made editable and resizable, then the
            ' columns are auto-sized to fit.
            clsCommonFunctions.ChangeReadOnlyColumn(Me.gdvQtyBreak, "QtyFrom", False, _typConnection)
            Me.gdvQtyBreak.Columns.Item("QtyFrom").OptionsColumn.FixedWidth = False

            clsCommonFunctions.ChangeReadOnlyColumn(Me.gdvQtyBreak, "FixedValue", False, _typConnection)
            Me.gdvQtyBreak.Columns.Item("FixedValue").OptionsColumn.FixedWidth = False

            clsCommonFunctions.ChangeReadOnlyColumn(Me.gdvQtyBreak, "ValuePerUnit", False, _typConnection)
            Me.gdvQtyBreak.Columns.Item("ValuePerUnit").OptionsColumn.FixedWidth = False

            Me.gdvQtyBreak.OptionsView.ColumnAutoWidth = True
            Me.gdvQtyBreak.BestFitColumns(True)

            ' A blank row is added and committed, so the user always has an empty row to type
            ' into.
            Me.gdvQtyBreak.AddNewRow()
            Me.gdvQtyBreak.UpdateCurrentRow()

            Dim strValue As String

            ' A row count of 1 after the add means the grid held no breaks before. Only then is
            ' the single row seeded: QtyToDesc gets the Code of the maximum-quantity-type
            ' parameter whose NumField1 matches the control's numeric value, and the three value
            ' cells get 0. When breaks already exist, the new row is left blank.
            If Me.gdvQtyBreak.RowCount = 1 Then
                strValue = clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ManageParameters.ReturnTypes.NumField1, Val(txtMaximumQtyType.NumericValue), ManageParameters.ReturnTypes.Code)

                Me.gdvQtyBreak.SetRowCellValue(0, "QtyToDesc", strValue)
                Me.gdvQtyBreak.SetRowCellValue(0, "QtyFrom", 0)
                Me.gdvQtyBreak.SetRowCellValue(0, "FixedValue", 0)
                Me.gdvQtyBreak.SetRowCellValue(0, "ValuePerUnit", 0)

                Me.gdvQtyBreak.UpdateCurrentRow()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Passing True means the effective-date ID has already been placed on _typPricing.Pricing, as
    ''' BrowseEffectiveDate does. The default passes the header's PricingEffectiveDate.ID instead.
    ''' </summary>
    Private Sub RateSearch(Optional ByVal bFromBrowseOrSearchButton As Boolean = False)
        Try
            ' CollectPricingHeader runs first so _typPricingHeader and the pricing key fields
            ' reflect the controls before the lookup.
            CollectPricingHeader()

            With _typPricing
                .Pricing.PricingEffectiveDate.EffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)

                If bFromBrowseOrSearchButton Then
                    .Pricing = clsPricing.GetPricing(_typPricing.Pricing, _typConnection)
                Else
                    .Pricing = clsPricing.GetPricing(_typPricing.Pricing, _typConnection, _typPricingHeader.PricingEffectiveDate.ID)
                End If

                ' Detail and quantity breaks are loaded only when the lookup found an
                ' effective-date row (ID > 0). The breaks are converted to a sorted list keyed as
                ' that helper defines.
                If .Pricing.PricingEffectiveDate.ID > 0 Then
                    ' NEW PRICING CLASS
                    .Pricing = clsPricing.GetPricingDetail_WithPricingEffectiveDateID(_typPricing.Pricing, _typConnection)
                    .Pricing.PricingEffectiveDate.QuantityBreak = clsPricingQuantityBreak.ConvertArrayToSortedList(_typConnection, clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(.Pricing.PricingEffectiveDate.ID, _typConnection))
                End If
                ' GetPricing replaces .Pricing with a new object, so the picker's effective date
                ' is applied again afterwards.
                .Pricing.PricingEffectiveDate.EffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)

                ' This clone is the "before" image that SavePricing passes to
                ' ExamineAndLogPricingChanges. Making it after every search keeps the change log
                ' relative to what was last loaded.
                _typOrig_PricingHeader = CType(_typPricing.Pricing.Clone, cls_PricingHeader)

                ' A missing pricing record only shows a warning. The form is still loaded with the
                ' empty result and switched to Save mode.
                If _typPricing.Pricing.ID < 1 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPricing_4", MsgBoxStyle.Exclamation)
                End If

                LoadPricingToForm(_typPricing)

                SetSaveMode(EnumSaveMode.Save)
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Private Sub BrowseEffectiveDate()
        Try
            CollectPricingHeader()

            _typPricing.Pricing.PricingEffectiveDate.EffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)

            ' The dialog receives the pricing type and the current pricing so it can list the
            ' effective dates for that pricing.
            Dim fBrowse As New frmEffectiveDate_Listbox(_typConnection)

            fBrowse.PricingType = _ePricingType
            fBrowse.PricingInfo = _typPricing.Pricing

            fBrowse.ShowDialog(Me)

            If fBrowse.Selected Then

                ' The pickers are set with _bIsLoading raised, then the chosen ID is stored before
                ' RateSearch(True) reads it.
                _bIsLoading = True
                gcmlFunction.SetCalendarDate(dtpEffectiveDate, fBrowse.SelectedDate)
                gcmlFunction.SetCalendarDate(dtpEndDate, fBrowse.SelectedEndDate)
                _typPricing.Pricing.PricingEffectiveDate.ID = fBrowse.SelectedID
                _bIsLoading = False

                RateSearch(True)
            End If

            ' The dialog is disposed whether or not a row was chosen. An exception before this
            ' point skips the disposal.
            fBrowse.Dispose()
            fBrowse = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Private Sub SetSaveMode(ByVal eSaveMode As EnumSaveMode)
        Try

            ' Save and Save As New are mutually exclusive; exactly one button is visible.
            If eSaveMode = EnumSaveMode.Save Then
                Me.btnSave.Visible = True
                Me.btnSaveAsNew.Visible = False
            Else
                Me.btnSave.Visible = False
                Me.btnSaveAsNew.Visible = True

                ' In Save As New mode both the pricing ID and the effective-date ID are zeroed, so
                ' the data on the form is no longer tied to the rows it was loaded from.
                _typPricing.Pricing.ID = 0
                _typPricing.Pricing.PricingEffectiveDate.ID = 0
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    Private Function SavePricing(ByVal eSaveMode As EnumSaveMode) As Boolean

        ' The function returns False unless every step in the chain succeeds.
        SavePricing = False

        Try
            Dim typChk As New clsCheckPricingCode(_typConnection)
            Dim strSQL As String = ""


            With _typPricing.Pricing
                ' Each step below runs only if all earlier steps returned True. The first failure
                ' stops the chain, and that step is expected to have already told the user why.
                SavePricing = ValidateEntry()

                ' For Save As New the ID is zeroed even if validation failed, and before the
                ' header is collected.
                If eSaveMode = EnumSaveMode.SaveAsNew Then
                    .ID = 0
                End If

                If SavePricing Then
                    SavePricing = CollectPricingHeader()
                End If

                If SavePricing Then
                    SavePricing = ValidatePricingHeader()
                End If

                If SavePricing Then
                    SavePricing = CollectPricingEffectiveDate()
                End If

                If SavePricing Then
                    SavePricing = CollectQtyBreak()
                End If

                If SavePricing Then
                    SavePricing = ResetQtyTo()
                End If

                If SavePricing Then

                    ' FlagField4 = 1 on the pricing code selects the multiple-range SQL builder.
                    ' Any other value uses the single-range one.
                    If _typPricing.PricingCodeInfo.FlagField4 = 1 Then
                        strSQL = clsPricing.GetSQL_SavePricingMultipleRanges(_typPricing, _typConnection)
                    Else
                        strSQL = clsPricing.GetSQL_SavePricing(_typPricing, _typConnection)
                    End If

                    ' An empty SQL string is treated as a failure without a message here.
                    If strSQL = "" Then
                        SavePricing = False
                    Else
                        ' bTransStarted records whether BeginTransaction succeeded, so the outer
                        ' rollback in the Catch below runs only for a transaction that exists.
                        Dim bTransStarted As Boolean = False
                        Try
                            Dim bSaved As Boolean = False
                            With _typConnection.chlHandler.DatabaseObject
                                bTransStarted = .BeginTransaction
                                bSaved = .ExecTransaction(strSQL)
                                ' A commit is attempted only after a successful execute. If either
                                ' step fails, the transaction is rolled back and the database's
                                ' own error exception is reported.
                                If bSaved Then bSaved = .CommitTransaction()

                                If bSaved Then
                                    _typConnection.chlHandler.MLMsg_Handler("frmPricing_1", MsgBoxStyle.Information)
                                Else
                                    .RollbackTransaction()
                                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                                End If
                            End With
                            SavePricing = bSaved

                        Catch ex As Exception
                            If bTransStarted Then
                                _typConnection.dbcConnector.RollbackTransaction()
                            End If
                            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
                            SavePricing = False
                        End Try

                        ' When no search has produced a snapshot, the current data is cloned so
                        ' the change logger still has a "before" image.
                        If _typOrig_PricingHeader Is Nothing Then
                            _typOrig_PricingHeader = CType(_typPricing.Pricing.Clone, cls_PricingHeader)
                        End If

                        ' Change logging, criteria correction and deletion run only after the
                        ' commit. If one of them fails, the function returns False even though the
                        ' pricing rows are already saved.
                        If SavePricing Then
                            SavePricing = clsPricing.ExamineAndLogPricingChanges(_typConnection, _typOrig_PricingHeader, _typPricing.Pricing)
                        End If

                        If SavePricing Then
                            SavePricing = typChk.CorrectTableTypeCriteria()
                        End If

                        ' DELETE CRITERIA WITH CRITERIAMETHOD=2 AND NO CHARGECODES
                        If SavePricing Then
                            SavePricing = clsPricing.DeletePricing(_typConnection, Nothing)
                        End If

                        ' On full success the in-memory header is replaced, the screen is cleared
                        ' and the form returns to Save mode, ready for the next record.
                        If SavePricing Then
                            _typPricing.Pricing = New cls_PricingHeader()
                            ClearScreen(False)
                            SetSaveMode(EnumSaveMode.Save)
                        End If

                    End If
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            SavePricing = False
        End Try

    End Function

    Private Function ValidateEntry() As Boolean

        ' Checks run in screen order. The first failing check shows a message, focuses its control
        ' and returns False. An exception also leaves the result False.
        ValidateEntry = False

        Try
            ' Pricing Code Information
            If txtPricingCode.ID = 0 Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingCode.Text})
                txtPricingCode.Focus()
                Exit Function
            End If

            ' Each of the twelve pricing table controls must resolve to an exact match; partial or
            ' unmatched text fails.
            If Not txtPricingTable_1.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_1.Text})
                txtPricingTable_1.Focus()
                Exit Function
            End If

            If Not txtPricingTable_2.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_2.Text})
                txtPricingTable_2.Focus()
                Exit Function
            End If

            If Not txtPricingTable_3.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_3.Text})
                txtPricingTable_3.Focus()
                Exit Function
            End If

            If Not txtPricingTable_4.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_4.Text})
                txtPricingTable_4.Focus()
                Exit Function
            End If

            If Not txtPricingTable_5.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_5.Text})
                txtPricingTable_5.Focus()
                Exit Function
            End If

            If Not txtPricingTable_6.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_6.Text})
                txtPricingTable_6.Focus()
                Exit Function
            End If

            If Not txtPricingTable_7.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_7.Text})
                txtPricingTable_7.Focus()
                Exit Function
            End If

            If Not txtPricingTable_8.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_8.Text})
                txtPricingTable_8.Focus()
                Exit Function
            End If

            If Not txtPricingTable_9.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_9.Text})
                txtPricingTable_9.Focus()
                Exit Function
            End If

            If Not txtPricingTable_10.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_10.Text})
                txtPricingTable_10.Focus()
                Exit Function
            End If

            If Not txtPricingTable_11.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_11.Text})
                txtPricingTable_11.Focus()
                Exit Function
            End If
            If Not txtPricingTable_12.IsExactMatch() Then
                _typConnection.chlHandler.MLMsg_Handler("stdInvalid",
                                                        MsgBoxStyle.Exclamation,
                                                        New String() {lblPricingTable_12.Text})
                txtPricingTable_12.Focus()
                Exit Function
            End If

            ' An unchecked effective-date picker has no date, so saving stops.
            If Not dtpEffectiveDate.Checked Then
                _typConnection.chlHandler.MLMsg_Handler("frmPricing_DateUnchecked")
                dtpEffectiveDate.Focus()
                Exit Function
            End If

            ' The end date is required only while its picker is visible. It must be checked and
            ' must not be earlier than the effective date; equal dates pass.
            With Me.dtpEndDate
                If .Visible Then
                    If Not .Checked Then
                        _typConnection.chlHandler.MLMsg_Handler("frmPricing_EndDateUnchecked")
                        .Focus()
                        Exit Function
                    ElseIf dtpEndDate.Value < dtpEffectiveDate.Value Then
                        _typConnection.chlHandler.MLMsg_Handler("frmPricing_7")
                        .Focus()
                        Exit Function
                    End If
                End If
            End With

            ' Supplier and claim amount are validated only when the supplier box is ticked.
            If chkSupplierInit.Checked Then
                If Not clsCommonFunctions.ValidateAdvText(txtSupplier, lblSupplier.Text, eValAdvText.cAVT_ID, _typConnection) Then Exit Function
                If Not clsCommonFunctions.ValidateNumeric(txtClaimAmount, lblClaimAmount.Text, True, _typConnection) Then Exit Function
            End If

            ' Only advanced textboxes placed directly on PanelMain are checked; controls nested
            ' inside other containers are not visited.
            For Each col As ICS_DX_Textbox_Advanced In PanelMain.Controls.OfType(Of ICS_DX_Textbox_Advanced)()
                ' A selected commodity flagged as non-chargeable needs explicit confirmation. The
                ' question defaults to the second button, and any answer other than Yes aborts the
                ' save with that control focused.
                If col.ParamName = "COMMODITY" AndAlso col.ID > 0 AndAlso CommodityIsNonChargeable(col.ID) Then
                    If _typConnection.chlHandler.MLMsg_Handler("frmPricing_10", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, New String() {col.Code, col.Description}) <> MsgBoxResult.Yes Then
                        col.Focus()
                        Exit Function
                    End If
                End If

                ' The alternative-chargeable check runs without the ID > 0 guard, so an empty
                ' commodity control relies on the lookup returning no alternative.
                If col.ParamName = "COMMODITY" AndAlso CommodityHasAlternativeChargeable(col.ID) Then
                    If _typConnection.chlHandler.MLMsg_Handler("frmPricing_11", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, New String() {col.Code, col.Description}) <> MsgBoxResult.Yes Then
                        col.Focus()
                        Exit Function
                    End If
                End If
            Next

            ' This is reached only after every check has passed or been confirmed.
            ValidateEntry = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function


    Private Function CommodityIsNonChargeable(ByVal lCommodityID As Long) As Boolean
        CommodityIsNonChargeable = False
        Try
            ' Finds the COMMODITY parameter whose NumField9 equals the commodity ID and reads its
            ' NumField6. Val turns empty or non-numeric text into 0, which counts as chargeable. A
            ' value of "1" makes the commodity non-chargeable.
            If Val(clsParamVar.GetValue(_typConnection, "COMMODITY", "[NumField9] = " & lCommodityID, ManageParameters.ReturnTypes.NumField6)) > 0 Then Return True
            Return False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Private Function CommodityHasAlternativeChargeable(ByVal lCommodityID As Long) As Boolean
        Try
            Dim typParamsClass As ManageParameters.cls_Param
            ' The parameter row is fetched by its own ID. A commodity has an alternative when
            ' NumField3 is positive and points at a different row. With ID 12 and NumField3 12 the
            ' result is False; with NumField3 15 it is True. Any exception, such as no row
            ' returned, yields False.
            typParamsClass = clsParamVar.GetClass(_typConnection, "COMMODITY", lCommodityID)
            Return typParamsClass.NumField3 > 0 And typParamsClass.NumField3 <> typParamsClass.ID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function


End Class
End Namespace
