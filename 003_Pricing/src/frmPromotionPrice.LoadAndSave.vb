' Loads a promotion price record into the form, saves the form back to the database, and validates
' the form's entries. LoadPromotionPrice checks and takes the record lock in edit mode, reads the
' record through clsPromotionPrice into _typPromotionPrice, and then calls LoadClassToForm.
' LoadClassToForm copies every field to the controls and refreshes four grids keyed by the record
' ID. SavePromotionPrice runs SaveFormToClass, re-checks the lock, rejects duplicate codes,
' inserts or updates depending on _eMode, then releases the lock and reloads a blank record. All
' of these share _typPromotionPrice, _eMode, _lLockTypeID and _typConnection, and LoadClassToForm
' also raises _bIsLoading while it runs.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports CommonLibrary.PromotionPrice
Imports DBConnector
Imports CommonLibrary.Receiving
Imports ICS_Enums
Imports DBStructure
Imports ManageParameters
Imports CentralHandlerLibrary
Imports ICS_DX_Controls
Imports Mod_Common


Namespace Pricing
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Form
    Implements IDocumentID

#Region "Declarations"

    ''' <summary>
    ''' Loads details into class and form from database
    ''' </summary>
    ''' <param name="lPromotionPriceID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function LoadPromotionPrice(lPromotionPriceID As Long) As Boolean

        ' Returns True only when the record was read and shown. Every failure path returns False,
        ' including exceptions, which are reported through Err_Handler.
        Try

            Dim strReturnCode As String = ""

            If _eMode = enumFormOpeningMode.Edit Then
                ' Any result other than False, whether the record is locked elsewhere or
                ' the check errors, stops the load. The lock held on the record already shown is
                ' then kept and the form is left unchanged.
                If clsRecordLock.CheckLock(_lLockTypeID, lPromotionPriceID, False, _typConnection, strReturnCode, "", 0) <> TrueFalseErrorType.False Then
                    ' The text that CheckLock placed in strReturnCode is passed into the
                    ' locked-record message.
                    _typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strReturnCode)
                    Return False
                End If
            End If


            'Do not unlock until after re-loaded
            If _eMode = enumFormOpeningMode.Edit And _typPromotionPrice.ID > 0 Then
                ' The lock on the record shown so far is released only after the new record has
                ' passed the lock check above. The ID > 0 test skips the release when no record
                ' has been loaded yet.
                clsRecordLock.UnLockRecord(_lLockTypeID, _typPromotionPrice.ID, _typConnection)
            End If

            ' The class is replaced before the new lock is taken, because LockRecord is given the
            ' new record's Code.
            _typPromotionPrice = clsPromotionPrice.GetPromotionPrice(lPromotionPriceID, _typConnection)

            If _eMode = enumFormOpeningMode.Edit Then
                ' If the lock cannot be taken, the class is reset to an empty cls_PromotionPrice
                ' and the form is not reloaded. The controls then still show the earlier record,
                ' whose lock was already released above.
                If clsRecordLock.LockRecord(_lLockTypeID, lPromotionPriceID, _typConnection, _typPromotionPrice.Code) = True Then
                    LoadClassToForm()
                Else
                    _typPromotionPrice = New cls_PromotionPrice
                    Return False
                End If
            Else
                ' Entry and View modes load without any locking.
                LoadClassToForm()
            End If

            Return True

        Catch ex As Exception
            ' The error is reported under this method's name and the load counts as failed.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Load details from class into form
    ''' </summary>
    ''' <param name="bDoNotLoadCode">Optional - Don't load code</param>
    ''' <remarks></remarks>
    Private Sub LoadClassToForm(Optional bDoNotLoadCode As Boolean = False)

        ' _bIsLoading stays raised for the whole copy. It is cleared after the Try block, so it is
        ' reset even when an exception was caught.
        Try
            _bIsLoading = True

            If _eMode = enumFormOpeningMode.View Then
                ' In view mode the controls are made writable for the copy, then made read-only
                ' again at the end, after the grids have been refreshed.
                ChangeReadonly(False)
            End If

            With _typPromotionPrice

                'General 
                txtCode.ID = .ID
                ' With bDoNotLoadCode set, whatever code is in txtCode is kept while every other
                ' field is overwritten.
                If bDoNotLoadCode = False Then txtCode.Code = .Code
                If _eMode = enumFormOpeningMode.Edit Then
                    ' Browsing and lookup on the code are turned off in edit mode.
                    ' SavePromotionPrice turns both back on after a successful save.
                    btnBrowseCode.Visible = False
                    txtCode.SuppressLookup = True
                End If

                txtDescription.Text = .Description

                ' Each date goes to a calendar control and also to a text box, formatted with the
                ' format held in that text box's Tag.
                gcmlFunction.SetCalendarDate(dtpEffectiveDate, .EffectiveDate)
                txtEffectiveDate.Text = _typConnection.mlpProcessor.FormatDate(.EffectiveDate, txtEffectiveDate.Tag)

                gcmlFunction.SetCalendarDate(dtpEndDate, .EndDate)
                txtEndDate.Text = _typConnection.mlpProcessor.FormatDate(.EndDate, txtEndDate.Tag)

                ' Customer scope precedence: the multiple-customers flag wins, then a
                ' CustomerGroupID > 0, otherwise single customer. For example, flag No with
                ' CustomerGroupID 5 selects rdoCustomerGroup.
                If .MultipleCustomersFlag = YesNoType.Yes Then
                    clsCommonFunctions.SetRadioButtonValue(rdoMultiCustomer, True, _typConnection)

                ElseIf .CustomerGroupID > 0 Then
                    clsCommonFunctions.SetRadioButtonValue(rdoCustomerGroup, True, _typConnection)

                Else
                    clsCommonFunctions.SetRadioButtonValue(rdoCustomer, True, _typConnection)

                End If

                ' Every lookup control is filled from its stored ID whichever radio is selected,
                ' so the unselected lookups still show their stored values.
                txtCustomerGroup.ID = .CustomerGroupID
                txtCustomerGroup.PopulateDetails(0)

                ' The creditor group is chosen when CreditorGroupID > 0; otherwise the single
                ' creditor radio is selected.
                If .CreditorGroupID > 0 Then

                    clsCommonFunctions.SetRadioButtonValue(rdoCreditorGroup, True, _typConnection)

                Else
                    clsCommonFunctions.SetRadioButtonValue(rdoCreditor, True, _typConnection)
                End If

                txtCreditor.ID = .CreditorID
                txtCreditor.PopulateDetails(0)

                txtCreditorGroup.ID = .CreditorGroupID
                txtCreditorGroup.PopulateDetails(0)

                txtCustomer.ID = .CustomerID
                txtCustomer.PopulateDetails(0)


                ' Product scope precedence: multiple, then group, then style, otherwise single
                ' product. For example, ProductGroupID 0 with ProductStyleID 3 selects
                ' rdoProductStyle.
                If .MultipleProductsFlag = YesNoType.Yes Then
                    clsCommonFunctions.SetRadioButtonValue(rdoMultiple, True, _typConnection)

                ElseIf .ProductGroupID > 0 Then
                    clsCommonFunctions.SetRadioButtonValue(rdoProductGroup, True, _typConnection)

                ElseIf .ProductStyleID > 0 Then
                    clsCommonFunctions.SetRadioButtonValue(rdoProductStyle, True, _typConnection)

                Else
                    clsCommonFunctions.SetRadioButtonValue(rdoProduct, True, _typConnection)

                End If

                txtProductGroup.ID = .ProductGroupID
                txtProductGroup.PopulateDetails(0)

                txtProduct.ID = .ProductID
                txtProduct.PopulateDetails(0)

                txtProductStyle.ID = .ProductStyleID
                txtProductStyle.PopulateDetails(0)

                ' Numbers are formatted using the format stored in each text box's Tag, the same
                ' way as the dates.
                txtSalesQty.Text = _typConnection.mlpProcessor.FormatNumber(.Qty, txtSalesQty.Tag)
                txtSalesUOM.ID = .UOMID
                ' The UOM text is filled by searching the UNIT_OF_MEASURE parameter list by the
                ' stored ID.
                _typConnection.prmParameters.SearchParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, txtSalesUOM, txtSalesUOM.ID)
                chkLimitRepeats.Checked = (.LimitRepeatFlag = YesNoType.Yes)
                If chkLimitRepeats.Checked Then
                    ' When repeats are not limited, the box is left blank instead of showing the
                    ' stored MaxRepeats.
                    txtRepeatLimit.Text = _typConnection.mlpProcessor.FormatNumber(.MaxRepeats, txtRepeatLimit.Tag)
                Else
                    txtRepeatLimit.Text = ""
                End If
                ' The warehouse restriction has no flag of its own. A WarehouseID > 0 is what
                ' turns it on.
                chkRestrictWarehouse.Checked = (.WarehouseID > 0)
                txtWarehouse.ID = .WarehouseID
                txtWarehouse.PopulateDetails(0)

                ' PromotionTypeID is mapped to a PromotionTypes value through the PROMOTION_TYPE
                ' parameter. A value matching none of the three cases leaves the promotion-type
                ' radios as they were.
                Select Case clsParamVar.GetEnum(_typConnection, "PROMOTION_TYPE", .PromotionTypeID, ReturnTypes.ID, False)
                    Case PromotionTypes.SupplyFree
                        clsCommonFunctions.SetRadioButtonValue(rdoSupplyFree, True, _typConnection)
                    Case PromotionTypes.Discount
                        clsCommonFunctions.SetRadioButtonValue(rdoDiscount, True, _typConnection)
                    Case PromotionTypes.SupplyAlt
                        clsCommonFunctions.SetRadioButtonValue(rdoSupplyAlt, True, _typConnection)
                End Select

                If .IsPercentageDiscount = YesNoType.Yes Then
                    clsCommonFunctions.SetRadioButtonValue(rdoPercentage, True, _typConnection)
                Else
                    clsCommonFunctions.SetRadioButtonValue(rdoAmount, True, _typConnection)
                End If

                txtFreeQty.Text = _typConnection.mlpProcessor.FormatNumber(.FreeQty, txtFreeQty.Tag)
                txtDiscount.Text = _typConnection.mlpProcessor.FormatNumber(.Discount, txtDiscount.Tag)

                ' The alternative product uses the same precedence as the sales product: multiple,
                ' then group, then style, otherwise single product.
                If .MultipleAltProductsFlag = YesNoType.Yes Then
                    clsCommonFunctions.SetRadioButtonValue(rdoMultiSupply, True, _typConnection)

                ElseIf .SupplyAltProdGroupID > 0 Then
                    clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltProdGroup, True, _typConnection)

                ElseIf .SupplyAltProductStyleID > 0 Then
                    clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltProductStyle, True, _typConnection)

                Else
                    clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltProduct, True, _typConnection)

                End If


                txtSupplyAltProdGroup.ID = .SupplyAltProdGroupID
                txtSupplyAltProdGroup.PopulateDetails(0)

                txtSupplyAltProduct.ID = .SupplyAltProductID
                txtSupplyAltProduct.PopulateDetails(0)

                txtSupplyAltProductStyle.ID = .SupplyAltProductStyleID
                txtSupplyAltProductStyle.PopulateDetails(0)

                txtSupplyAltPrice.Text = _typConnection.mlpProcessor.FormatNumber(.SupplyAltPrice, txtSupplyAltPrice.Tag)


                'Swap to discount per uom if appropriate

                If .SupplyAltPrice <> 0 Then
                    ' A nonzero SupplyAltPrice selects price per UOM. Otherwise discount per UOM
                    ' is chosen only for a supply-alt promotion with a nonzero SupplyAltDiscount.
                    ' When both values are zero, these radios are left as they were.
                    clsCommonFunctions.SetRadioButtonValue(rdoPricePerUOM, True, _typConnection)

                ElseIf rdoSupplyAlt.Checked And .SupplyAltDiscount <> 0 Then
                    ' rdoSupplyAlt.Checked here reflects the promotion-type selection made further
                    ' up, so that step has to stay earlier in the method.
                    clsCommonFunctions.SetRadioButtonValue(rdoDiscountPerUOM, True, _typConnection)

                End If


                If .SupplyAltDiscountPercFlag = YesNoType.Yes Then
                    clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltPercentage, True, _typConnection)
                Else
                    clsCommonFunctions.SetRadioButtonValue(rdoSupplyAltAmount, True, _typConnection)
                End If

                txtDiscountPer.Text = _typConnection.mlpProcessor.FormatNumber(.SupplyAltDiscount, txtDiscountPer.Tag)

                txtSupplyAltUOM.ID = .SupplyAltUOMID
                ' The alternative UOM is filled by the same UNIT_OF_MEASURE lookup as the sales
                ' UOM.
                _typConnection.prmParameters.SearchParamID("UNIT_OF_MEASURE", SearchParam_Types.ID, txtSupplyAltUOM, txtSupplyAltUOM.ID)

                txtSupplyAltQty.Text = _typConnection.mlpProcessor.FormatNumber(.SupplyAltQty, txtSupplyAltQty.Tag)

                chkActive.Checked = (.Active = YesNoType.Yes)

                lblLastUpdatedDate.Text = _typConnection.mlpProcessor.FormatDate(.LastUpdated, lblLastUpdatedDate.Tag)

                ' The same entered/updated details are attached through _ttpLastUpdated to both
                ' last-updated labels.
                clsCommonFunctions.ShowLastUpdatedMessage(_ttpLastUpdated, .EnteredByID, .LastUpdatedByID, .EnteredDate, .LastUpdated, lblLastUpdated, _typConnection, False, False)
                clsCommonFunctions.ShowLastUpdatedMessage(_ttpLastUpdated, .EnteredByID, .LastUpdatedByID, .EnteredDate, .LastUpdated, lblLastUpdatedDate, _typConnection, False, False)

                chkSupplierInitiated.Checked = (.SupplierInitiatedFlag = YesNoType.Yes)
                txtSupplier.ID = .SupplierID
                txtSupplier.PopulateDetails(0)

                txtCreditClaim.ID = .SupplierCreditClaimID
                txtCreditClaim.PopulateDetails(0)

                ' Both radios are set from the one flag so that exactly one ends up checked: Yes
                ' selects all products, any other value selects any products.
                rdoAllProducts.Checked = (.AllProductsFlag = YesNoType.Yes)
                rdoAnyProducts.Checked = (.AllProductsFlag <> YesNoType.Yes)

            End With

            'Populate Delivery Runs, Customers, Products based on the ID
            grdCustExclusions.SQLVariables("%PromotionPriceID%") = _typPromotionPrice.ID
            ' Each grid's query takes %PromotionPriceID% from the class ID. After refreshing, the
            ' grid's DataSet is passed to gcmlFunction.SetDefault whenever the grid has a data
            ' source.
            grdCustExclusions.RefreshData(False)
            If grdCustExclusions.DataSource IsNot Nothing Then gcmlFunction.SetDefault(DirectCast(grdCustExclusions.DataSource, DataView).Table.DataSet, "")

            ' The blank entry line is added only after the data has been refreshed and the
            ' defaults applied.
            AddNewExcludeCustLine()

            grdProducts.SQLVariables("%PromotionPriceID%") = _typPromotionPrice.ID
            grdProducts.RefreshData(False)
            If grdProducts.DataSource IsNot Nothing Then gcmlFunction.SetDefault(DirectCast(grdProducts.DataSource, DataView).Table.DataSet, "")

            ' The blank product line follows the same refresh-then-add order.
            AddNewProductLine()

            grdCustomers.SQLVariables("%PromotionPriceID%") = _typPromotionPrice.ID
            grdCustomers.RefreshData(False)
            If grdCustomers.DataSource IsNot Nothing Then gcmlFunction.SetDefault(DirectCast(grdCustomers.DataSource, DataView).Table.DataSet, "")

            ' The blank customer line follows the same refresh-then-add order.
            AddNewCustomerLine()

            grdDiscountProducts.SQLVariables("%PromotionPriceID%") = _typPromotionPrice.ID
            grdDiscountProducts.RefreshData(False)
            If grdDiscountProducts.DataSource IsNot Nothing Then gcmlFunction.SetDefault(DirectCast(grdDiscountProducts.DataSource, DataView).Table.DataSet, "")
            ' The blank alternative-product line follows the same refresh-then-add order.
            AddNewAltProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' This sits outside the Try block, so view mode is made read-only again even if the copy
        ' failed partway.
        If _eMode = enumFormOpeningMode.View Then ChangeReadonly(True)

        _bIsLoading = False

    End Sub

    ''' <summary>
    ''' Saves class to database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SavePromotionPrice()

        ' Nothing is written unless three things hold: SaveFormToClass succeeds, the lock is still
        ' held in edit mode, and the code is not already used.
        Try
            Dim bResult As Boolean

            ' A False result from SaveFormToClass ends the save before any lock or database check.
            If SaveFormToClass() = False Then Exit Sub

            'Re-check lock
            If _eMode = enumFormOpeningMode.Edit Then
                ' In edit mode the save proceeds only if the lock check returns True. Any
                ' other result aborts before anything is written.
                If clsRecordLock.CheckLock(_lLockTypeID,
                                                _typPromotionPrice.ID, True, _typConnection, "", "", 0) <> TrueFalseErrorType.True Then
                    _typConnection.chlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If

            ' The code and the record's own ID are both passed to DoesPromotionCodeExist. On a
            ' match, the message uses the code label's text and focus returns to txtCode.
            If clsPromotionPrice.DoesPromotionCodeExist(_typPromotionPrice.Code, _typPromotionPrice.ID, _typConnection) Then
                _typConnection.chlHandler.MLMsg_Handler("stdCodeExists", MsgBoxStyle.Critical, lblCode.Text)
                clsCommonFunctions.SetControlFocus(txtCode, _typConnection)
                Exit Sub
            End If

            'Update/Insert Data
            If _eMode = enumFormOpeningMode.Entry Then
                ' Entry mode inserts; any other mode reaching this point updates.
                bResult = clsPromotionPrice.InsertPromotionPrice(_typPromotionPrice, _typConnection)
            Else
                bResult = clsPromotionPrice.UpdatePromotionPrice(_typPromotionPrice, _typConnection)
            End If

            ' If the write fails, the lock is kept and the form keeps its data unchanged.
            If bResult = True Then

                ' The lock is released only after a successful write.
                If _eMode = enumFormOpeningMode.Edit Then clsRecordLock.UnLockRecord(_lLockTypeID, _typPromotionPrice.ID, _typConnection)

                'Reload form/class
                _typPromotionPrice = New cls_PromotionPrice
                ' Loading a fresh cls_PromotionPrice clears the form and its grids. Because _eMode
                ' is unchanged, LoadClassToForm hides browsing again in edit mode, so browsing and
                ' lookup are turned back on afterwards.
                LoadClassToForm()
                txtCode.SuppressLookup = False
                btnBrowseCode.Visible = True
                clsCommonFunctions.SetControlFocus(txtCode, _typConnection)

            End If

        Catch ex As Exception
            ' Any exception abandons the save, and the form is left as it was at the point of
            ' failure.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Validates form compulsory/required fields have been entered etc
    ''' </summary>
    ''' <returns>TRUE if valid, FALSE otherwise</returns>
    ''' <remarks></remarks>
    Private Function ValidateForm() As Boolean

        ' The checks run in order, and each chained check is skipped once bResult is False, so
        ' only the first failure is reported. The grid, repeat-limit and all-products checks
        ' instead return False directly with their own messages.
        Try
            Dim bResult As Boolean

            ' The code is checked with cAVT_ID and the description with cSVT_ID.
            bResult = clsCommonFunctions.ValidateAdvText(txtCode, lblCode.Text, eValAdvText.cAVT_ID, _typConnection, False)

            If bResult Then bResult = clsCommonFunctions.ValidateStdText(txtDescription, lblDescription.Text, eValStdText.cSVT_ID, _typConnection)

            ' The customer group and customer checks do not depend on which customer radio is
            ' checked, unlike the creditor and product checks below.
            If bResult Then bResult = clsCommonFunctions.ValidateAdvText(txtCustomerGroup, rdoCustomerGroup.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            If bResult Then bResult = clsCommonFunctions.ValidateAdvText(txtCustomer, rdoCustomer.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)

            ' Creditor checks apply only when the radio is both visible and checked.
            If rdoCreditor.Visible And rdoCreditor.Checked Then
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtCreditor, rdoCreditor.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If

            If rdoCreditorGroup.Visible And rdoCreditorGroup.Checked Then
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtCreditorGroup, rdoCreditorGroup.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If

            ' This check runs even after an earlier failure. It needs at least one grid row with a
            ' customer, customer group or delivery run ID > 0. For example, a grid holding only
            ' the blank entry line fails with frmPromotionPrice_10.
            If rdoMultiCustomer.Checked Then

                Dim dtView As DataView
                Dim bLinesExist As Boolean

                dtView = DirectCast(grdCustomers.DataSource, DataView)
                bLinesExist = False

                'Check for at least one non-blank line
                If dtView IsNot Nothing AndAlso dtView.Table IsNot Nothing AndAlso dtView.Count > 0 Then

                    ' A new DataView over the underlying table is filtered here, so the grid's own
                    ' view and filter are not changed.
                    dtView = New DataView(dtView.Table)
                    dtView.RowFilter = "CustomerID > 0 OR CustomerGroupID > 0 OR DeliveryRunID > 0 "
                    If dtView.Count > 0 Then bLinesExist = True

                End If

                If bLinesExist = False Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_10", MsgBoxStyle.Exclamation)
                    clsCommonFunctions.SetControlFocus(grdCustomers, _typConnection)
                    Return False
                End If

            End If

            ' Only the lookup belonging to the checked product radio is validated.
            If rdoProductGroup.Checked Then
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtProductGroup, rdoProductGroup.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If
            If rdoProduct.Checked Then
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtProduct, rdoProduct.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If
            If rdoProductStyle.Checked Then
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtProductStyle, rdoProductStyle.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If

            ' Multiple products need at least one row with a product, group or style ID > 0,
            ' checked the same way as the customers grid.
            If rdoMultiple.Checked = True Then

                Dim dtView As DataView
                Dim bLinesExist As Boolean

                dtView = DirectCast(grdProducts.DataSource, DataView)
                bLinesExist = False

                'Check for at least one non-blank line
                If dtView IsNot Nothing AndAlso dtView.Table IsNot Nothing AndAlso dtView.Count > 0 Then

                    dtView = New DataView(dtView.Table)
                    dtView.RowFilter = "ProductID > 0 OR ProductGroupID > 0 OR ProductStyleID > 0 "
                    If dtView.Count > 0 Then bLinesExist = True

                End If

                If bLinesExist = False Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_9", MsgBoxStyle.Exclamation)
                    clsCommonFunctions.SetControlFocus(grdProducts, _typConnection)
                    Return False
                End If

            End If

            ' The sales quantity is always validated, while the sales UOM is validated only when
            ' its control is visible.
            If bResult Then bResult = clsCommonFunctions.ValidateNumeric(txtSalesQty, lblSalesQty.Text, True, _typConnection)
            If clsCommonFunctions.IsControlVisible(txtSalesUOM, _typConnection) Then
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtSalesUOM, lblSalesUOM.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If

            ' After the numeric check passes, a blank repeat limit is still rejected separately
            ' with stdEmptyInvalid.
            If chkLimitRepeats.Checked And bResult Then
                bResult = clsCommonFunctions.ValidateNumeric(txtRepeatLimit, lblRepeatsPerSale.Text, False, _typConnection)
                If bResult And txtRepeatLimit.Text.Trim = "" Then
                    _typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, lblRepeatsPerSale.Text)
                    clsCommonFunctions.SetControlFocus(txtRepeatLimit, _typConnection)
                    Return False
                End If
            End If

            If chkRestrictWarehouse.Checked And bResult Then bResult = clsCommonFunctions.ValidateAdvText(txtWarehouse, lblWarehouse.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)

            ' Free quantity is validated only for supply-free promotions, and the discount only
            ' for discount promotions.
            If rdoSupplyFree.Checked And bResult Then
                bResult = clsCommonFunctions.ValidateNumeric(txtFreeQty, lblFreeQty.Text, True, _typConnection)
            End If

            If rdoDiscount.Checked And bResult Then
                bResult = clsCommonFunctions.ValidateNumeric(txtDiscount, rdoDiscount.Text, True, _typConnection)
            End If

            ' For supply-alt, only the lookup of the checked alternative scope radio is validated.
            ' Multi-supply validates no lookup and skips the UOM.
            If rdoSupplyAlt.Checked And bResult Then

                If rdoSupplyAltProdGroup.Checked Then
                    If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtSupplyAltProdGroup, rdoSupplyAltProdGroup.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
                ElseIf rdoSupplyAltProduct.Checked Then
                    If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtSupplyAltProduct, rdoSupplyAltProduct.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
                ElseIf rdoSupplyAltProductStyle.Checked Then
                    If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtSupplyAltProductStyle, rdoSupplyAltProductStyle.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
                End If

                If rdoMultiSupply.Checked = False Then
                    If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtSupplyAltUOM, lblSupplyAltUOM.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
                End If

                ' The price-per-UOM box is validated whether price or discount per UOM is
                ' selected.
                If bResult = True Then bResult = clsCommonFunctions.ValidateNumeric(txtSupplyAltPrice, rdoPricePerUOM.Text, False, _typConnection)

                If bResult = True Then
                    ' The alternative quantity is validated last within the supply-alt branch.
                    bResult = clsCommonFunctions.ValidateNumeric(txtSupplyAltQty, lblSupplyAltQty.Text, True, _typConnection)
                End If

            End If

            If chkSupplierInitiated.Checked And bResult Then
                ' The supplier is required only when the promotion is marked as supplier
                ' initiated.
                If bResult = True Then bResult = clsCommonFunctions.ValidateAdvText(txtSupplier, lblSupplier.Text, eValAdvText.cAVT_AnyNonZero, _typConnection, False)
            End If

            'Check supply free is not selected for all products. However need special error message to indicate which entry has failed.
            If rdoAllProducts.Checked And rdoSupplyFree.Checked Then
                ' This combination is rejected even when every other check passed. The message is
                ' given rdoSupplyFree's text, and focus moves to that radio.
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_11", MsgBoxStyle.Exclamation, rdoSupplyFree.Text)
                clsCommonFunctions.SetControlFocus(rdoSupplyFree, _typConnection)
                Return False
            End If

            ' The result reflects the first chained check that failed, or True if none did.
            Return bResult

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception counts as invalid, so the caller never treats a failed validation as
            ' passed.
            Return False
        End Try

    End Function

#End Region


End Class
End Namespace
