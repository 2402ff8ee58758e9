' Handles the alternative-products part of the promotion price form: the discount-products grid
' (gdvDiscountProducts, bound to a DataView) and several radio-button groups. Editing a product,
' product group, UOM or product style code goes first to a ValueChanged routine, which clears the
' row's stale ID and description, rejects combinations that cannot coexist, and, if a code
' remains, calls a matching Load routine. Each Load routine sets up the shared _txtBrowseBox
' lookup, writes the resolved ID, code and description (and sometimes a default UOM) into the
' current DataView row, then refreshes the grid and calls AddNewAltProductLine. The radio handlers
' switch labels, columns and read-only text boxes, and exceptions go to
' _typConnection.chlHandler.Err_Handler.
Imports ICS_DX_Controls.ICSGridView
Imports DBStructure
Imports CentralHandlerLibrary
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Repository
Imports ICS_Enums
Imports DevExpress.Data
Imports DevExpress.XtraEditors
Imports AdvancedTextBox
Imports AdvancedSearch
Imports ICSGrid

Namespace Pricing
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

#Region " Grid Events "
    ''' <summary>
    ''' Gives the open in-cell editor the browse-field colour, but only for the four code columns
    ''' that resolve through a lookup. A read-only view is left as it is, since nothing in it can be
    ''' looked up.
    ''' </summary>
    Private Sub gdvDiscountProducts_ShownEditor(ByVal sender As Object, ByVal e As System.EventArgs) Handles gdvDiscountProducts.ShownEditor
        Try
            If gdvDiscountProducts.OptionsBehavior.ReadOnly = True Then Exit Sub

            Select Case gdvDiscountProducts.FocusedColumn.FieldName
                Case "ProductCode", "ProductGroupCode", "UOMCode", "ProductStyleCode"
                    gdvDiscountProducts.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Advanced Search Product Code "
    ''' <summary>
    ''' Runs after a product code is edited. ProductID and ProductDesc are cleared before any check,
    ''' so the row never keeps an ID that belongs to an older code, even when the new code is
    ''' rejected. A row may hold a product or a product group but not both, so an existing group
    ''' blanks the code and shows message frmPromotionPrice_5.
    ''' </summary>
    Private Sub AltProductCode_ValueChanged()
        Try
            Dim sFocusedCode As String = ""

            ' CurrentRowIndex is used as the position in the bound DataView, so the row written
            ' here is the one the grid shows as current.
            Dim dvView As DataView = grdDiscountProducts.DataSource
            sFocusedCode = gdvDiscountProducts.GetFocusedRowCellValue("ProductCode").ToString
            Dim drowView As DataRowView
            drowView = dvView(grdDiscountProducts.CurrentRowIndex)
            drowView.Item("ProductID") = 0
            drowView.Item("ProductDesc") = ""
            ' Val on the ToString of the cell makes DBNull or an empty cell count as 0 (no group).
            ' For example, DBNull gives "" and Val("") gives 0, so the check passes.
            If Val(drowView.Item("ProductGroupID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                drowView.Item("ProductCode") = ""
                Exit Sub
            End If
            drowView = Nothing

            ' A blank code stops here and leaves the row cleared, with no lookup, refresh or new
            ' line.
            If sFocusedCode.Trim = "" Then Exit Sub
            LoadAltProductDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the focused row's product code through the shared browse box. bAlwaysBrowse is
    ''' passed on to LookupCode. The group check is repeated here so it still holds when this
    ''' routine runs without the ValueChanged step.
    ''' </summary>
    Private Sub LoadAltProductDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dvView As DataView = grdDiscountProducts.DataSource

            If Val(dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductGroupID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("ProductCode").ToString
            ' Every lookup setting is assigned again because _txtBrowseBox is shared by the
            ' product, group, UOM and style lookups. Without this, a setting left by the previous
            ' lookup could carry into this one.
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_Product_Listbox"
            _txtBrowseBox.DetailsObject = New DBStructure.clsProduct
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            ' An ID above 0 means the lookup found a product. If it did not, the row stays as
            ' ValueChanged left it, but the refresh and AddNewAltProductLine below still run.
            If _txtBrowseBox.ID > 0 Then
                ' The product record is loaded only to default the row's UOM to the product's
                ' sales UOM. UOMCode is then turned from that ID into a code through the
                ' UNIT_OF_MEASURE parameter.
                Dim objProduct As DBStructure.cls_Product = clsProduct.GetProduct(_typConnection, _txtBrowseBox.ID, False, True)

                With dvView(grdDiscountProducts.CurrentRowIndex)
                    .Item("ProductID") = _txtBrowseBox.ID
                    .Item("ProductCode") = _txtBrowseBox.Code
                    .Item("ProductDesc") = _txtBrowseBox.Description
                    .Item("UOMID") = objProduct.Sales_UOMID
                    .Item("UOMCode") = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, objProduct.Sales_UOMID, ManageParameters.ReturnTypes.Code, False, False)
                End With

                ' Ends in-cell editing once the row holds the looked-up values.
                If gdvDiscountProducts.ActiveEditor Is Nothing = False Then gdvDiscountProducts.CloseEditor()

                ' Choosing a product in the grid clears the three supply-alternative text boxes.
                Me.txtSupplyAltProdGroup.Text = ""
                Me.txtSupplyAltProduct.Text = ""
                Me.txtSupplyAltProductStyle.Text = ""
            End If

            ' The refresh makes the grid show the DataView changes. AddNewAltProductLine then
            ' follows every completed lookup, whether or not it found a match.
            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Advanced Search Product Group Code "
    ''' <summary>
    ''' Same steps as the product-code routine, with the roles swapped. ProductGroupID and
    ''' ProductGroupDesc are cleared first, and an existing ProductID blanks the group code with
    ''' message frmPromotionPrice_5.
    ''' </summary>
    Private Sub AltProductGroupCode_ValueChanged()
        Try
            Dim sFocusedCode As String = ""

            Dim dvView As DataView = grdDiscountProducts.DataSource
            sFocusedCode = gdvDiscountProducts.GetFocusedRowCellValue("ProductGroupCode").ToString
            Dim drowView As DataRowView
            drowView = dvView(grdDiscountProducts.CurrentRowIndex)
            drowView.Item("ProductGroupID") = 0
            drowView.Item("ProductGroupDesc") = ""
            If Val(drowView.Item("ProductID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                drowView.Item("ProductGroupCode") = ""
                Exit Sub
            End If
            drowView = Nothing

            If sFocusedCode.Trim = "" Then Exit Sub
            LoadAltProductGroupDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a product group through parameter PRODUCT_GROUP. It uses no menu and no details
    ''' object, unlike the product lookup. Unlike the product path, it sets no default UOM.
    ''' </summary>
    Private Sub LoadAltProductGroupDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dvView As DataView = grdDiscountProducts.DataSource

            If Val(dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_5", MsgBoxStyle.Exclamation)
                dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductGroupCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("ProductGroupCode").ToString
            _txtBrowseBox.ParamName = "PRODUCT_GROUP"
            _txtBrowseBox.MenuName = ""
            _txtBrowseBox.DetailsObject = Nothing
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then
                With dvView(grdDiscountProducts.CurrentRowIndex)
                    .Item("ProductGroupID") = _txtBrowseBox.ID
                    .Item("ProductGroupCode") = _txtBrowseBox.Code
                    .Item("ProductGroupDesc") = _txtBrowseBox.Description
                End With

                If gdvDiscountProducts.ActiveEditor Is Nothing = False Then gdvDiscountProducts.CloseEditor()
                Me.txtSupplyAltProdGroup.Text = ""
                Me.txtSupplyAltProduct.Text = ""
                Me.txtSupplyAltProductStyle.Text = ""
            End If

            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Advanced Search UOM Code "
    ''' <summary>
    ''' Clears UOMID but keeps the typed UOMCode, so the lookup below searches by that text. A blank
    ''' code leaves UOMID at 0.
    ''' </summary>
    Private Sub AltUOM_ValueChanged()
        Try
            Dim dvView As DataView = grdDiscountProducts.DataSource
            Dim strUOMCode As String = gdvDiscountProducts.GetFocusedRowCellValue("UOMCode").ToString
            dvView(grdDiscountProducts.CurrentRowIndex).Item("UOMID") = 0

            If strUOMCode.Trim = "" Then Exit Sub
            LoadAltUOMDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The UOM list depends on the row's product or group. If both are 0, it exits before any
    ''' lookup, refresh or new line. Both IDs are read straight into Long rather than through Val,
    ''' so both cells must hold numbers.
    ''' </summary>
    Private Sub LoadAltUOMDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dvView As DataView = grdDiscountProducts.DataSource
            Dim lProductID As Long = dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductID")
            Dim lProductGroupID As Long = dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductGroupID")

            If lProductID = 0 And lProductGroupID = 0 Then Exit Sub

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("UOMCode").ToString
            _txtBrowseBox.ParamName = ""
            ' When both IDs are set, the product takes priority. The product UOM list is filtered
            ' through SearchCondition("ProductID"), while the group UOM list is filtered through
            ' SearchField1Value (the group ID) with SearchField2Value set to -1.
            If lProductID > 0 Then
                _txtBrowseBox.MenuName = "mnuProductUOM_Listbox"
                _txtBrowseBox.SearchCondition("ProductID") = lProductID
                _txtBrowseBox.SearchField1Value = ""
                _txtBrowseBox.SearchField2Value = ""
            Else
                _txtBrowseBox.MenuName = "mnuProductGroupUOM_Listbox"
                _txtBrowseBox.SearchField1Value = lProductGroupID
                _txtBrowseBox.SearchField2Value = -1
            End If
            _txtBrowseBox.DetailsObject = Nothing
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then
                With dvView(grdDiscountProducts.CurrentRowIndex)
                    ' For the product UOM list, the UOM ID stored in the row comes from
                    ' NumericValue rather than ID. The group list stores ID directly.
                    If lProductID > 0 Then
                        .Item("UOMID") = _txtBrowseBox.NumericValue
                    Else
                        .Item("UOMID") = _txtBrowseBox.ID
                    End If

                    .Item("UOMCode") = _txtBrowseBox.Code

                    ' Puts the resolved code into the still-open editor, so the cell text matches
                    ' the row value.
                    If gdvDiscountProducts.ActiveEditor Is Nothing = False Then gdvDiscountProducts.ActiveEditor.Text = _txtBrowseBox.Code
                End With
            End If

            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Advanced Search Product Style Code "
    ''' <summary>
    ''' Runs after a product style code is edited. Style ID and description are cleared first. A
    ''' style cannot sit on a row that already has a product or a product group, so either of these
    ''' blanks the style code and shows message frmPromotionPrice_12.
    ''' </summary>
    Private Sub AltProductStyleCode_ValueChanged()
        Try
            Dim sFocusedCode As String = ""

            Dim dvView As DataView = grdDiscountProducts.DataSource
            sFocusedCode = gdvDiscountProducts.GetFocusedRowCellValue("ProductStyleCode").ToString
            Dim drowView As DataRowView
            drowView = dvView(grdDiscountProducts.CurrentRowIndex)
            drowView.Item("ProductStyleID") = 0
            drowView.Item("ProductStyleDesc") = ""
            If Val(drowView.Item("ProductID").ToString) > 0 Or Val(drowView.Item("ProductGroupID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                drowView.Item("ProductStyleCode") = ""
                Exit Sub
            End If
            drowView = Nothing

            If sFocusedCode.Trim = "" Then Exit Sub
            LoadAltProductStyleDets(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the style through the product-style menu with a style details object. Before the
    ''' lookup it checks ProductID only.
    ''' </summary>
    Private Sub LoadAltProductStyleDets(ByVal bAlwaysBrowse As Boolean)
        Try
            Dim dvView As DataView = grdDiscountProducts.DataSource

            If Val(dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductID").ToString) > 0 Then
                _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_12", MsgBoxStyle.Exclamation)
                dvView(grdDiscountProducts.CurrentRowIndex).Item("ProductStyleCode") = ""
                Exit Sub
            End If

            _txtBrowseBox.Text = gdvDiscountProducts.GetFocusedRowCellValue("ProductStyleCode").ToString
            _txtBrowseBox.ParamName = ""
            _txtBrowseBox.MenuName = "mnuIMS_ProductStyle_Listbox"
            _txtBrowseBox.DetailsObject = New DBStructure.clsProductStyle
            _txtBrowseBox.SearchField1Value = ""
            _txtBrowseBox.SearchField2Value = ""
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then
                With dvView(grdDiscountProducts.CurrentRowIndex)
                    .Item("ProductStyleID") = _txtBrowseBox.ID
                    .Item("ProductStyleCode") = _txtBrowseBox.Code
                    .Item("ProductStyleDesc") = _txtBrowseBox.Description

                    ' Updates the open editor and clears the supply-alternative boxes in the same
                    ' way as the other lookups.
                    If gdvDiscountProducts.ActiveEditor Is Nothing = False Then gdvDiscountProducts.ActiveEditor.Text = _txtBrowseBox.Code
                    Me.txtSupplyAltProdGroup.Text = ""
                    Me.txtSupplyAltProduct.Text = ""
                    Me.txtSupplyAltProductStyle.Text = ""

                    ' The row's UOM defaults to the style's sales UOM. The code is then read from
                    ' UNIT_OF_MEASURE using the UOMID just stored.
                    .Item("UOMID") = clsProductStyle.GetProductStyleSalesUOM(_txtBrowseBox.ID, _typConnection)
                    .Item("UOMCode") = clsParamVar.GetValue(_typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, .Item("UOMID"), ManageParameters.ReturnTypes.Code, False, False)
                End With
            End If

            grdDiscountProducts.RefreshDataSource()
            AddNewAltProductLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " SUPPLY ALTERNATIVE PREFERENCES "
    ''' <summary>
    ''' Shows the amount label when amount is chosen. Only the checked state is handled, because the
    ''' other button's own CheckedChanged event fires and handles the swap.
    ''' </summary>
    Private Sub rdoSupplyAltAmount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoSupplyAltAmount.CheckedChanged
        Try
            If rdoSupplyAltAmount.Checked = True Then
                lblSupplyAltAmount.Visible = True
                lblSupplyAltPerc.Visible = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the amount handler: shows the percentage label and hides the amount label.
    ''' </summary>
    Private Sub rdoSupplyAltPercentage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoSupplyAltPercentage.CheckedChanged
        Try
            If rdoSupplyAltPercentage.Checked = True Then
                lblSupplyAltAmount.Visible = False
                lblSupplyAltPerc.Visible = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Supply Alt Preference "
    ''' <summary>
    ''' Price-per-UOM and discount-per-UOM swap which of txtSupplyAltPrice and txtDiscountPer is
    ''' editable. One box gets False and the other True on each switch.
    ''' </summary>
    Private Sub rdoPricePerUOM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoPricePerUOM.CheckedChanged
        Try
            If rdoPricePerUOM.Checked = True Then
                clsCommonFunctions.ChangeReadonlyTextbox(Me.txtSupplyAltPrice, False, _typConnection)
                clsCommonFunctions.ChangeReadonlyTextbox(Me.txtDiscountPer, True, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reverse of the price-per-UOM handler: txtDiscountPer becomes editable and txtSupplyAltPrice
    ''' becomes read-only.
    ''' </summary>
    Private Sub rdoDiscountPerUOM_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoDiscountPerUOM.CheckedChanged
        Try
            If Me.rdoDiscountPerUOM.Checked = True Then
                clsCommonFunctions.ChangeReadonlyTextbox(Me.txtDiscountPer, False, _typConnection)
                clsCommonFunctions.ChangeReadonlyTextbox(Me.txtSupplyAltPrice, True, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Radiobutton changes"
    ''' <summary>
    ''' Unlike the other radio handlers, this one acts on both checking and unchecking. "Any
    ''' products" shows the Multiplier column and hides Quantity. Otherwise Quantity is shown and
    ''' Multiplier hidden, and the group box title follows in each case.
    ''' </summary>
    Private Sub rdoAnyProducts_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoAnyProducts.CheckedChanged
        Try
            If rdoAnyProducts.Checked = True Then
                clsCommonFunctions.MakeColumnVisible(Me.gdvProducts, "Multiplier", _typConnection, 0)
                clsCommonFunctions.HideColumn(Me.gdvProducts, "Quantity", _typConnection)
                grpProducts.Text = _typConnection.chlHandler.GetMLMessage("frmPromotionPrice_AnyProducts")
            Else
                clsCommonFunctions.HideColumn(Me.gdvProducts, "Multiplier", _typConnection)
                clsCommonFunctions.MakeColumnVisible(Me.gdvProducts, "Quantity", _typConnection, 0)
                grpProducts.Text = _typConnection.chlHandler.GetMLMessage("frmPromotionPrice_AllProducts")
            End If
            ' The read-only flag for txtSalesQty is the opposite of rdoAnyProducts.Checked. In
            ' View mode it is left unchanged, so this handler cannot make the box editable there.
            If _eMode <> enumFormOpeningMode.View Then clsCommonFunctions.ChangeReadonlyTextbox(Me.txtSalesQty, Not (rdoAnyProducts.Checked), _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the dollar label and hides the percentage label when amount is chosen. The unchecked
    ''' side is handled by rdoPercentage's own event.
    ''' </summary>
    Private Sub rdoAmount_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoAmount.CheckedChanged
        Try
            If rdoAmount.Checked = True Then
                lblDollar.Visible = True
                lblPercentage.Visible = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of rdoAmount: the percentage label replaces the dollar label.
    ''' </summary>
    Private Sub rdoPercentage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoPercentage.CheckedChanged
        Try
            If rdoPercentage.Checked = True Then
                lblDollar.Visible = False
                lblPercentage.Visible = True
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
End Namespace
