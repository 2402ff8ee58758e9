' Copies the promotion price form's header controls and four grid-backed line lists into
' _typPromotionPrice so the object can be saved. SaveFormToClass first validates the form and
' checks the record mode. It then fills the scalar fields and calls SaveCustomerExclusions,
' SaveProducts, SaveCustomers and SaveAltProducts in that order, stopping at the first one that
' returns False. Each Save method clears its collection, walks the grid's DataView, checks each
' row with its matching line validator (which marks the bad cell through ShowCellError), and keeps
' only rows with a non-zero ID. Every method reports exceptions through chlHandler.Err_Handler and
' returns False.
Imports CommonLibrary
Imports System.ComponentModel
Imports DBConnector
Imports ICS_DX_Controls.ICS_DX_Form
Imports ICS_Enums
Imports DBStructure.clsDBStructure
Imports DBStructure.clsDBGrid
Imports DBStructure
Imports DBStructure.Mod_Enums
Imports ManageParameters
Imports DBStructure.clsCommonFunctions
Imports DevExpress.XtraGrid.Views.Base

Imports DevExpress.XtraPrinting
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports System.Drawing
Imports DevExpress.XtraEditors
Imports Multilingual.Language
Imports DevExpress.XtraEditors.Repository
Imports DBStructure.Mod_Enums.tbl_Promotion_Price

Namespace Pricing
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

#Region "Constants"

#End Region

#Region "Private Sub Routines"

    ''' <summary>
    '''   Saves the form to class.
    ''' </summary>
    Private Function SaveFormToClass() As Boolean

        Try

            ' ValidateForm runs before anything is written, so when it fails this method leaves
            ' _typPromotionPrice untouched.
            If ValidateForm() = False Then
                Return False
            End If

            ' Entry mode forces ID to 0 so the object is treated as a new record. In any other
            ' mode an ID of 0 means no loaded record to update, so the save is refused with the
            ' "stdAddInvalid" message.
            Select Case _eMode
                Case ICS_Enums.enumFormOpeningMode.Entry
                    _typPromotionPrice.ID = 0
                Case Else
                    If _typPromotionPrice.ID = 0 Then
                        Dim param As String = ""
                        ' The message argument is fetched from the parameter store by the name
                        ' RECORD_LOCK_TYPE and the value 204, sorted by description.
                        param = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.Param_Name, CStr(204), ManageParameters.SearchParam_SortByTypes.PRM_SORT_BY_DESC)
                        _typConnection.chlHandler.MLMsg_Handler("stdAddInvalid", vbExclamation, param)
                        Return False
                    End If
            End Select

            With _typPromotionPrice

                .Code = txtCode.Text
                .Description = txtDescription.Text

                ' Both dates are read through gcmlFunction.GetCalendarDate rather than directly
                ' from the picker controls.
                .EffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)
                .EndDate = gcmlFunction.GetCalendarDate(dtpEndDate)

                ' Customer and creditor fields are mutually exclusive. A SalesOrder price type
                ' keeps the customer IDs and zeroes the creditor ones; any other type does the
                ' reverse, so IDs typed on the hidden side are never stored.
                If _ePriceType = ePromotionPriceType.SalesOrder Then
                    .CustomerGroupID = txtCustomerGroup.ID
                    .CustomerID = txtCustomer.ID
                    .CreditorGroupID = 0
                    .CreditorID = 0
                Else
                    .CreditorGroupID = txtCreditorGroup.ID
                    .CreditorID = txtCreditor.ID
                    .CustomerGroupID = 0
                    .CustomerID = 0
                End If

                ' Each boolean option is stored as a YesNo value through BooleanToYesNo, which is
                ' also given the connection.
                .MultipleCustomersFlag = clsCommonFunctions.BooleanToYesNo(rdoMultiCustomer.Checked, _typConnection)

                .ProductGroupID = txtProductGroup.ID
                .ProductID = txtProduct.ID
                .ProductStyleID = txtProductStyle.ID
                .MultipleProductsFlag = clsCommonFunctions.BooleanToYesNo(rdoMultiple.Checked, _typConnection)

                ' Numeric text goes through gcmlFunction.GetValue with the target database type
                ' before Convert. If a returned value cannot be converted, the exception lands in
                ' the Catch and the save fails.
                .Qty = Convert.ToDouble(gcmlFunction.GetValue(txtSalesQty.Text, senDBDataTypes.DB_Dbl))
                .UOMID = txtSalesUOM.ID
                .LimitRepeatFlag = clsCommonFunctions.BooleanToYesNo(chkLimitRepeats.Checked, _typConnection)
                ' MaxRepeats is stored whether or not the repeat limit checkbox is ticked;
                ' LimitRepeatFlag is what tells the two apart.
                .MaxRepeats = Convert.ToInt32(gcmlFunction.GetValue(txtRepeatLimit.Text, senDBDataTypes.DB_Int))
                .WarehouseID = txtWarehouse.ID

                ' The promotion type is picked by radio button: supply free uses entry 1, discount
                ' uses 2 and supply alternative uses 3 of the PROMOTION_TYPE parameters, returning
                ' NumField1. If none is checked, PromotionTypeID keeps whatever value it already
                ' had.
                If rdoSupplyFree.Checked = True Then
                    .PromotionTypeID = clsParamVar.GetID(_typConnection, "PROMOTION_TYPE", 1, ManageParameters.ReturnTypes.NumField1, False)
                ElseIf rdoDiscount.Checked = True Then
                    .PromotionTypeID = clsParamVar.GetID(_typConnection, "PROMOTION_TYPE", 2, ManageParameters.ReturnTypes.NumField1, False)
                ElseIf rdoSupplyAlt.Checked = True Then
                    .PromotionTypeID = clsParamVar.GetID(_typConnection, "PROMOTION_TYPE", 3, ManageParameters.ReturnTypes.NumField1, False)
                End If

                ' FreeQty, Discount and the percentage flag are written whatever promotion type is
                ' chosen.
                .FreeQty = Convert.ToDouble(gcmlFunction.GetValue(txtFreeQty.Text, senDBDataTypes.DB_Dbl))
                .Discount = Convert.ToDouble(gcmlFunction.GetValue(txtDiscount.Text, senDBDataTypes.DB_Dbl))
                .IsPercentageDiscount = clsCommonFunctions.BooleanToYesNo(rdoPercentage.Checked, _typConnection)

                ' The alternative product header fields and quantity are copied for every
                ' promotion type, not only supply alternative.
                .SupplyAltProdGroupID = txtSupplyAltProdGroup.ID
                .SupplyAltProductID = txtSupplyAltProduct.ID
                .SupplyAltProductStyleID = txtSupplyAltProductStyle.ID
                .SupplyAltUOMID = txtSupplyAltUOM.ID
                .SupplyAltQty = Convert.ToDouble(gcmlFunction.GetValue(txtSupplyAltQty.Text, senDBDataTypes.DB_Dbl))
                .MultipleAltProductsFlag = clsCommonFunctions.BooleanToYesNo(rdoMultiSupply.Checked, _typConnection)

                ' Only a supply-alternative promotion keeps an alternative price or discount, and
                ' only one of the two. Price per UOM stores the price and zeroes the discount and
                ' its flag. Otherwise the discount from txtDiscountPer is stored, the price is
                ' zeroed and the flag follows rdoSupplyAltPercentage. Any other promotion type
                ' zeroes all three.
                If rdoSupplyAlt.Checked = True Then
                    If rdoPricePerUOM.Checked = True Then
                        'Price Per Sales Order UOM
                        .SupplyAltPrice = Convert.ToDouble(gcmlFunction.GetValue(txtSupplyAltPrice.Text, senDBDataTypes.DB_Dbl))
                        .SupplyAltDiscount = 0
                        .SupplyAltDiscountPercFlag = YesNoType.No
                    Else
                        'Discount at %
                        .SupplyAltDiscount = Convert.ToDouble(gcmlFunction.GetValue(txtDiscountPer.Text, senDBDataTypes.DB_Dbl))
                        .SupplyAltPrice = 0

                        If rdoSupplyAltPercentage.Checked = True Then
                            .SupplyAltDiscountPercFlag = YesNoType.Yes
                        Else
                            .SupplyAltDiscountPercFlag = YesNoType.No
                        End If
                    End If
                Else
                    .SupplyAltDiscount = 0
                    .SupplyAltDiscountPercFlag = YesNoType.No
                    .SupplyAltPrice = 0
                End If

                ' A new entry is always saved active; only in other modes does the Active checkbox
                ' decide.
                If _eMode = enumFormOpeningMode.Entry Then _
                    .Active = YesNoType.Yes _
                Else .Active = BooleanToYesNo(chkActive.Checked, _typConnection)


                ' PriceType takes the same _ePriceType that chose customer versus creditor fields
                ' above, so the two stay consistent.
                .PriceType = _ePriceType
                .SupplierInitiatedFlag = clsCommonFunctions.BooleanToYesNo(chkSupplierInitiated.Checked, _typConnection)
                .SupplierID = txtSupplier.ID
                .AllProductsFlag = clsCommonFunctions.BooleanToYesNo(rdoAllProducts.Checked, _typConnection)
            End With

            ' The line collections are built after the header because SaveCustomerExclusions reads
            ' CustomerID and CustomerGroupID set above. When one step fails, the collections after
            ' it are neither cleared nor rebuilt.
            If SaveCustomerExclusions() = False Then
                Return False
            End If

            If SaveProducts() = False Then
                Return False
            End If

            If SaveCustomers() = False Then
                Return False
            End If

            If SaveAltProducts() = False Then
                Return False
            End If

            ' True is returned only after the header and all four line collections have been
            ' filled.
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Determines whether [is exclude cust line valid] [the specified row handle].
    ''' </summary>
    ''' <param name="dtvLines">The DataView object.</param>
    ''' <param name="iRow">The row handle.</param>
    ''' <returns>
    '''   <c>true</c> if [is exclude cust line valid] [the specified row handle]; otherwise, <c>false</c>.
    ''' </returns>
    Private Function IsExcludeCustLineValid(ByVal iRow As Integer, ByVal dtvLines As DataView) As Boolean

        ' A line is invalid when a code was typed but its ID is still 0, meaning the code never
        ' resolved to a record. Delivery run is not checked here.
        Try

            'customer ID
            If dtvLines(iRow)("CustomerCode").ToString() <> "" _
                And dtvLines(iRow)("CustomerID") = 0 Then
                ' iRow is an index into the DataView, so GetRowHandle converts it to the grid's
                ' row handle before the error is attached to the cell.
                ShowCellError("stdInvalid", gdvCustExclusions, "CustomerCode", gdvCustExclusions.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            'customer group
            If dtvLines(iRow)("CustomerGroupCode").ToString() <> "" _
                And dtvLines(iRow)("CustomerGroupID") = 0 Then
                ShowCellError("stdInvalid", gdvCustExclusions, "CustomerGroupCode", gdvCustExclusions.GetRowHandle(iRow), _typConnection)
                Return False
            End If


            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Saves the customer exclusions.
    ''' </summary>
    ''' <returns>Is Customer exclusions saved.</returns>
    Private Function SaveCustomerExclusions() As Boolean

        Try

            ' The collection is cleared first, so a repeated save rebuilds it from the grid
            ' instead of appending duplicates.
            _typPromotionPrice.CustExclusions.Clear()
            ' A grid with no data source counts as no exclusions and succeeds.
            If grdCustExclusions.DataSource Is Nothing Then
                Return True
            End If

            Dim dtvLines As DataView = CType(grdCustExclusions.DataSource, DataView)
            ' MakeDefault is applied to the whole DataSet behind the grid before any row is read
            ' or checked.
            gcmlFunction.MakeDefault(dtvLines.Table.DataSet, "")

            Dim typCustExclusion As cls_PromotionPriceCustExclusion
            ' The first invalid row aborts the save; rows already added stay in CustExclusions
            ' until the next clear.
            For recCount As Integer = 0 To dtvLines.Count - 1
                If IsExcludeCustLineValid(recCount, dtvLines) = False Then
                    Return False
                End If

                ' Blank rows are skipped. A row is kept when any of its customer, customer group
                ' or delivery run IDs is above 0, for example a row with only DeliveryRunID 7.
                If dtvLines(recCount)("CustomerID") > 0 _
                    OrElse dtvLines(recCount)("CustomerGroupID") > 0 _
                    OrElse dtvLines(recCount)("DeliveryRunID") > 0 Then

                    typCustExclusion = clsPromotionPriceCustExclusion.Populate_PromotionPriceCustExclusion(dtvLines, recCount, _typConnection)

                    _typPromotionPrice.CustExclusions.Add(typCustExclusion)
                End If
            Next

            ' Exclusions are refused when the header names a single customer (message
            ' frmPromotionPrice_3). When the header names a customer group, no exclusion row may
            ' itself be a customer group (message frmPromotionPrice_4).
            If _typPromotionPrice.CustExclusions.Count > 0 Then
                If _typPromotionPrice.CustomerID > 0 Then
                    _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_3", MsgBoxStyle.Exclamation)
                    Return False
                End If

                If _typPromotionPrice.CustomerGroupID > 0 Then
                    ' A fresh DataView over the table is filtered, so the grid's own view and its
                    ' sort or filter are left unchanged by this check.
                    dtvLines = New DataView(dtvLines.Table)
                    dtvLines.RowFilter = "CustomerGroupID > 0 "
                    If dtvLines.Count > 0 Then
                        _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_4", MsgBoxStyle.Exclamation)
                        Return False
                    End If
                End If


            End If
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Determines whether [is product line valid] [the specified row handle].
    ''' </summary>
    ''' <param name="iRow">The row handle.</param>
    ''' <param name="dtvLines">The DataView object.</param>
    ''' <returns>
    '''   <c>true</c> if [is product line valid] [the specified row handle]; otherwise, <c>false</c>.
    ''' </returns>
    Private Function IsProductLineValid(ByVal iRow As Integer, ByVal dtvLines As DataView) As Boolean

        Try
            ' Same code-without-ID checks as the exclusion lines, applied to the four product
            ' columns of gdvProducts.
            Dim dtvRow As DataRowView = dtvLines(iRow)

            ' product
            If dtvRow("ProductCode").ToString <> "" _
                And dtvRow("ProductID") = 0 Then
                ShowCellError("stdInvalid", gdvProducts, "ProductCode", gdvProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' prodcut group
            If dtvRow("ProductGroupCode").ToString <> "" _
                And dtvRow("ProductGroupID") = 0 Then
                ShowCellError("stdInvalid", gdvProducts, "ProductGroupCode", gdvProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' product style
            If dtvRow("ProductStyleCode").ToString <> "" _
                And dtvRow("ProductStyleID") = 0 Then
                ShowCellError("stdInvalid", gdvProducts, "ProductStyleCode", gdvProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' UOM
            If dtvRow("UOMCode").ToString <> "" _
                And dtvRow("UOMID") = 0 Then
                ShowCellError("stdInvalid", gdvProducts, "UOMCode", gdvProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' Naming a product, group or style makes a UOM mandatory. For example, ProductID 15
            ' with UOMID 0 raises "stdEmptyInvalid" on UOMCode, while a completely blank row
            ' passes.
            If (dtvRow("ProductGroupID") > 0 Or dtvRow("ProductID") > 0 Or dtvRow("ProductStyleID") > 0) _
                AndAlso dtvRow("UOMID") = 0 Then ' Check if uom is empty

                ShowCellError("stdEmptyInvalid", gdvProducts, "UOMCode", gdvProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            dtvRow = Nothing
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Saves the products.
    ''' </summary>
    ''' <returns>
    ''' Is products saved.
    ''' </returns>
    Private Function SaveProducts() As Boolean

        Try

            ' Cleared before any early return, so switching from multiple products to a single
            ' product also empties the saved product list.
            _typPromotionPrice.Products.Clear()
            If grdProducts.DataSource Is Nothing Then
                Return True
            End If

            ' Product lines are read only when the multiple-products option is selected; otherwise
            ' the single product in the header fields applies and Products stays empty.
            If rdoMultiple.Checked = False Then
                Return True
            End If
            Dim dtvLines As DataView = CType(grdProducts.DataSource, DataView)
            gcmlFunction.MakeDefault(dtvLines.Table.DataSet, "")

            Dim typProduct As cls_PromotionPriceProduct
            For recCount As Integer = 0 To dtvLines.Count - 1
                If IsProductLineValid(recCount, dtvLines) = False Then
                    Return False
                End If

                ' A row is added when any of product, group or style ID is above 0. Validation
                ' above has already ensured such a row also has a UOM.
                If dtvLines(recCount)("ProductID") > 0 OrElse _
                    dtvLines(recCount)("ProductGroupID") > 0 Or dtvLines(recCount)("ProductStyleID") > 0 Then

                    ' The line object is built from the DataView row by clsPromotionPriceProduct,
                    ' then appended to the promotion's Products collection.
                    typProduct = clsPromotionPriceProduct.Populate_PromotionPriceProduct(dtvLines, recCount, _typConnection)

                    _typPromotionPrice.Products.Add(typProduct)
                End If
            Next
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Determines whether [is customer line valid] [the specified row handle].
    ''' </summary>
    ''' <param name="iRow">The row handle.</param>
    ''' <param name="dtvLines">View object.</param>
    ''' <returns>
    '''   <c>true</c> if [is customer line valid] [the specified row handle]; otherwise, <c>false</c>.
    ''' </returns>
    Private Function IsCustomerLineValid(ByVal dtvLines As DataView, ByVal iRow As Integer) As Boolean

        Try
            ' Unlike the other line validators, this one takes the DataView first and the row
            ' index second.
            Dim dtvRow As DataRowView = dtvLines.Item(iRow)

            ' CustomerCode
            If dtvRow("CustomerCode").ToString() <> "" And dtvRow("CustomerID") = 0 Then
                ' Same unresolved-code rule as the exclusion lines, but errors are shown on
                ' gdvCustomers.
                ShowCellError("stdInvalid", gdvCustomers, "CustomerCode", gdvCustomers.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' customer group
            If dtvRow("CustomerGroupCode").ToString() <> "" And dtvRow("CustomerGroupID") = 0 Then
                ShowCellError("stdInvalid", gdvCustomers, "CustomerGroupCode", gdvCustomers.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            dtvRow = Nothing
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' Here the False is returned inside the Catch, while the other validators fall through
            ' to a Return False after the Try.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Saves the customers.
    ''' </summary>
    ''' <returns>
    ''' Is save successful or not.
    ''' </returns>
    Private Function SaveCustomers() As Boolean

        Try
            ' The cast yields Nothing when the grid has no data source, so the check below handles
            ' both a missing source and an empty view.
            Dim dtvLines As DataView = CType(grdCustomers.DataSource, DataView)

            ' delete all the lines
            _typPromotionPrice.Customers.Clear()

            ' Unlike the product and alternative product savers, customer lines are not gated by a
            ' radio button and MakeDefault is not applied first.
            If dtvLines Is Nothing OrElse dtvLines.Count = 0 Then
                Return True
            End If

            ' save all the lines
            Dim tblCustExclusion As cls_PromotionPriceCustomer
            ' Each row is validated before any object is built from it, and the first invalid row
            ' stops the save.
            For iRow As Integer = 0 To dtvLines.Count - 1

                If IsCustomerLineValid(dtvLines, iRow) = False _
                Then
                    Return False
                End If

                ' The line object is built for every valid row and kept only if one of its IDs is
                ' above 0. The check here is on the populated object rather than on the DataView
                ' row as in the other savers.
                tblCustExclusion = clsPromotionPriceCustomer.Populate_PromotionPriceCustomer(dtvLines, iRow, _typConnection)

                If (tblCustExclusion.CustomerID > 0 Or tblCustExclusion.CustomerGroupID > 0 Or tblCustExclusion.DeliveryRunID > 0) Then
                    _typPromotionPrice.Customers.Add(tblCustExclusion)
                End If

            Next

            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Determines whether [is alternate product line valid] [the specified row handle].
    ''' </summary>
    ''' <param name="iRow">The row handle.</param>
    ''' <param name="dtvLines">The DataView object.</param>
    ''' <returns>
    '''  <c>true</c> if [is alternate product line valid] [the specified row handle]; otherwise, <c>false</c>.
    ''' </returns>
    Private Function IsAltProductLineValid(ByVal iRow As Integer, ByVal dtvLines As DataView) As Boolean

        Try
            ' Same checks as product lines, but errors are shown on gdvDiscountProducts, the grid
            ' behind the alternative products.
            Dim dtvRow As DataRowView = dtvLines(iRow)

            ' product
            If dtvRow("ProductCode").ToString <> "" _
                And dtvRow("ProductID") = 0 Then
                ShowCellError("stdInvalid", gdvDiscountProducts, "ProductCode", gdvDiscountProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' prodcut group
            If dtvRow("ProductGroupCode").ToString <> "" _
                And dtvRow("ProductGroupID") = 0 Then
                ShowCellError("stdInvalid", gdvDiscountProducts, "ProductGroupCode", gdvDiscountProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' product style
            If dtvRow("ProductStyleCode").ToString <> "" _
                And dtvRow("ProductStyleID") = 0 Then
                ShowCellError("stdInvalid", gdvDiscountProducts, "ProductStyleCode", gdvDiscountProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' UOM
            If dtvRow("UOMCode").ToString <> "" _
                And dtvRow("UOMID") = 0 Then
                ShowCellError("stdInvalid", gdvDiscountProducts, "UOMCode", gdvDiscountProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            ' An alternative product, group or style without a UOM is rejected with
            ' "stdEmptyInvalid", just as for the main product lines.
            If (dtvRow("ProductGroupID") > 0 Or dtvRow("ProductID") > 0 Or dtvRow("ProductStyleID") > 0) _
                AndAlso dtvRow("UOMID") = 0 Then ' Check if uom is empty

                ShowCellError("stdEmptyInvalid", gdvDiscountProducts, "UOMCode", gdvDiscountProducts.GetRowHandle(iRow), _typConnection)
                Return False
            End If

            dtvRow = Nothing
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Saves the alt products.
    ''' </summary>
    ''' <returns>
    ''' Is Save Successful or not.
    ''' </returns>
    Private Function SaveAltProducts() As Boolean

        Try

            ' Cleared before the early returns, so unticking the multiple-supply option removes
            ' previously saved alternative lines.
            _typPromotionPrice.AltProducts.Clear()
            If grdDiscountProducts.DataSource Is Nothing Then
                Return True
            End If

            ' Alternative product lines are collected only when multiple supply products are
            ' selected; otherwise the single alternative in the header fields applies.
            If rdoMultiSupply.Checked = False Then
                Return True
            End If

            Dim dtvLines As DataView = CType(grdDiscountProducts.DataSource, DataView)
            ' The default-filling step runs on the alternative products' DataSet before
            ' validation, as it does for products and exclusions.
            gcmlFunction.MakeDefault(dtvLines.Table.DataSet, "")

            Dim typAltProduct As cls_PromotionPriceAltProduct
            For recCount As Integer = 0 To dtvLines.Count - 1
                If IsAltProductLineValid(recCount, dtvLines) = False Then
                    Return False
                End If

                ' A row is kept when any of its product, group or style IDs is above 0; blank rows
                ' are skipped.
                If dtvLines(recCount)("ProductID") > 0 OrElse dtvLines(recCount)("ProductGroupID") > 0 Or dtvLines(recCount)("ProductStyleID") > 0 Then

                    typAltProduct = clsPromotionPriceAltProduct.Populate_PromotionPriceAltProduct(dtvLines, recCount, _typConnection)

                    _typPromotionPrice.AltProducts.Add(typAltProduct)
                End If
            Next
            ' Reaching this return means every row passed validation, so AltProducts holds all
            ' non-blank grid lines.
            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False

    End Function

#End Region

End Class

End Namespace
