' Form event handlers for the promotion-price form that keep its input boxes consistent with the
' user's radio-button and checkbox choices, making one lookup box editable and locking or clearing
' the others. Customer, creditor, product and alternate-supply options each act as a set: the
' checked member unlocks its own box and locks its siblings. The multiple-product and
' multiple-customer switches also swap grids and labels. When grid lines would be discarded, they
' ask the user first and re-check the option if the user declines. Most handlers return early in
' FormDesigner mode, and every handler passes exceptions to the shared error handler together with
' its own method name.
#Region " Imports "

Imports System.Windows.Forms
Imports CentralHandlerLibrary.CHL_Enums
Imports DBStructure.DBStructure
Imports DBStructure.clsCommonFunctions

#End Region

Namespace Pricing
    Partial Public Class frmPromotionPrice
        Inherits ICS_DX_Controls.ICS_DX_Form
        Implements CentralHandlerLibrary.IDocumentID

#Region " Control Events "

        ''' <summary>
        ''' Acts only on the event raised for the newly checked button, so the unchecking event from
        ''' its partner changes nothing. Here the customer-group box becomes editable and the
        ''' single-customer box is locked.
        ''' </summary>
        Private Sub rdoCustomerGroup_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoCustomerGroup.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoCustomerGroup.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtCustomerGroup, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtCustomer, True, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Counterpart of the customer-group handler: the single-customer box becomes editable and
        ''' the group box is locked.
        ''' </summary>
        Private Sub rdoCustomer_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoCustomer.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoCustomer.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtCustomerGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtCustomer, False, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Creditor group and creditor form an exclusive pair in the same way as the customer pair:
        ''' the group box opens and the creditor box is locked.
        ''' </summary>
        Private Sub rdoCreditorGroup_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoCreditorGroup.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoCreditorGroup.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtCreditorGroup, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtCreditor, True, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the creditor box and locks the creditor-group box, mirroring the creditor-group
        ''' handler.
        ''' </summary>
        Private Sub rdoCreditor_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoCreditor.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoCreditor.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtCreditor, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtCreditorGroup, True, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Product group, product and product style form a set of three; exactly one of their boxes
        ''' is left editable.
        ''' </summary>
        Private Sub rdoProductGroup_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoProductGroup.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoProductGroup.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtProductGroup, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProduct, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProductStyle, True, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Leaves only the product box editable; the group and style boxes are locked.
        ''' </summary>
        Private Sub rdoProduct_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoProduct.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoProduct.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtProductGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProductStyle, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProduct, False, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Leaves only the style box editable; the group and product boxes are locked.
        ''' </summary>
        Private Sub rdoProductStyle_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoProductStyle.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoProductStyle.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtProductGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProductStyle, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProduct, True, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Unlike the single-choice handlers, this one has no FormDesigner guard, so the grid and
        ''' label layout below also runs in designer mode; only the bundle-deal reset checks the
        ''' mode.
        ''' </summary>
        Private Sub rdoMultiple_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoMultiple.CheckedChanged
            Try
                ' The check for lost rows applies only when leaving multiple mode outside form
                ' loading, and only when the grid already has a data source.
                If Not _bIsLoading AndAlso Not rdoMultiple.Checked AndAlso Not grdProducts.DataSource Is Nothing Then
                    Dim dv As DataView = CType(grdProducts.DataSource, DataView)
                    ' A separate view over the same table is built so that the RowFilter does not
                    ' change the view the grid is displaying.
                    dv = New DataView(dv.Table)
                    dv.RowFilter = "ProductID > 0 OR ProductGroupID > 0 OR ProductStyleID > 0" 'If any rows were previously added, warn user that rows will be lost
                    ' Blank lines, with no product, group or style above zero, don't count. So
                    ' a grid holding only its empty starting line switches without a prompt.
                    If dv.Count > 0 Then
                        ' A No answer re-checks the multiple option, which undoes the user's
                        ' switch. The early exit then skips the layout code, so the product grid
                        ' stays visible.
                        If _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_6", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                            Call SetRadioButtonValue(rdoMultiple, True, _typConnection)
                            Exit Sub
                        Else
                            ' Clear removes the rows and AcceptChanges leaves the table with no
                            ' pending changes. AddNewProductLine then puts a fresh line back, so
                            ' the grid is not left with zero rows.
                            dv.Table.Rows.Clear()
                            dv.Table.AcceptChanges()
                            AddNewProductLine()
                        End If
                    End If
                End If
                ' The product grid and the single sales-UOM controls are alternatives: exactly one
                ' of them is visible for any state of the option.
                grpProducts.Visible = rdoMultiple.Checked
                lblSalesUOM.Visible = Not rdoMultiple.Checked
                txtSalesUOM.Visible = Not rdoMultiple.Checked
                btnBrowseSalesUOM.Visible = Not rdoMultiple.Checked
                ' The all-products and any-products radios are shown only when the
                ' SHOW_BUNDLE_DEAL_OPTIONS default is yes. They are placed on the same row as the
                ' sales-quantity label, which they replace in multiple mode.
                If _typSalesOrderPriceDefaults.GetValue_DefaultValue("SHOW_BUNDLE_DEAL_OPTIONS") = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                    rdoAllProducts.Top = lblSalesQty.Top
                    rdoAllProducts.Visible = rdoMultiple.Checked
                    lblSalesQty.Visible = Not rdoMultiple.Checked
                    rdoAnyProducts.Visible = rdoMultiple.Checked
                    rdoAnyProducts.Top = lblSalesQty.Top
                    If rdoMultiple.Checked Then
                        ' The quantity box is shifted to 3 pixels right of the any-products radio;
                        ' for example, with Left 20 and Width 80 the box moves to 103. Outside
                        ' multiple mode it returns to the fixed position 126.
                        txtSalesQty.Left = rdoAnyProducts.Left + rdoAnyProducts.Width + 3
                    Else
                        txtSalesQty.Left = 126
                    End If
                    ' Leaving multiple mode resets the choice to any-products, so a hidden
                    ' all-products choice cannot remain selected.
                    If _eMode <> ICS_Enums.enumFormOpeningMode.FormDesigner And Not rdoMultiple.Checked Then
                        Call SetRadioButtonValue(rdoAnyProducts, True, _typConnection)
                    End If
                End If
                ' In multiple mode the grid is shown instead of the single product-group and
                ' product boxes, so those boxes are locked.
                If rdoMultiple.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtProductGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtProduct, True, _typConnection)
                End If
                ' Calls the any-products handler directly so that its dependent state is refreshed
                ' after the visibility changes above, even when its Checked value did not change
                ' and no event would fire.
                rdoAnyProducts_CheckedChanged(rdoAnyProducts, New EventArgs)
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The customers grid and the exclusions grid are alternatives, so switching mode in either
        ''' direction can discard the lines of the grid being hidden. Each direction has its own
        ''' prompt.
        ''' </summary>
        Private Sub rdoMultiCustomer_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoMultiCustomer.CheckedChanged
            Try
                ' Prompts are skipped while the form is loading, so filling the form from saved
                ' data does not ask the user or clear rows.
                If Not _bIsLoading Then
                    If Not rdoMultiCustomer.Checked AndAlso Not grdCustomers.DataSource Is Nothing Then
                        Dim dv As DataView = CType(grdCustomers.DataSource, DataView)
                        dv = New DataView(dv.Table)
                        ' Blank customer lines, with no customer, group or delivery run above
                        ' zero, are not counted as data.
                        dv.RowFilter = "CustomerID > 0 OR CustomerGroupID > 0 OR DeliveryRunID > 0" 'If any rows were previously added, warn user that rows will be lost
                        If dv.Count > 0 Then
                            If _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_7", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                Call SetRadioButtonValue(rdoMultiCustomer, True, _typConnection)
                                Exit Sub
                            Else
                                dv.Table.Rows.Clear()
                                dv.Table.AcceptChanges()
                                ' The customers grid is emptied and given one new line, following
                                ' the same reset pattern as the product grid.
                                AddNewCustomerLine()
                            End If
                        End If
                    ElseIf rdoMultiCustomer.Checked AndAlso Not grdCustExclusions.DataSource Is Nothing Then
                        ' Entering multi-customer mode hides the exclusions grid, so any exclusion
                        ' lines with data are checked for here.
                        Dim dv As DataView = CType(grdCustExclusions.DataSource, DataView)
                        dv = New DataView(dv.Table)
                        dv.RowFilter = "CustomerID > 0 OR CustomerGroupID > 0 OR DeliveryRunID > 0" 'If any rows were previously added, warn user that rows will be lost
                        If dv.Count > 0 Then
                            If _typConnection.chlHandler.MLMsg_Handler("frmPromotionPrice_8", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                ' A No answer checks the single-customer option, which moves the
                                ' selection off multi-customer so the exclusions grid and its rows
                                ' stay in place.
                                Call SetRadioButtonValue(rdoCustomer, True, _typConnection)
                                Exit Sub
                            Else
                                dv.Table.Rows.Clear()
                                dv.Table.AcceptChanges()
                                AddNewExcludeCustLine()
                            End If
                        End If
                    End If
                End If
                ' The customers grid is moved to the position of the exclusions grid, so the two
                ' share one area of the form and only one of them is shown at a time.
                grpCustomers.Location = grpCustExclusions.Location
                grpCustomers.Visible = rdoMultiCustomer.Checked
                grpCustExclusions.Visible = Not rdoMultiCustomer.Checked
                ' Multi-customer mode locks both single customer boxes. Leaving the mode does not
                ' unlock them here; the customer or group handler does that when its button is
                ' checked.
                If rdoMultiCustomer.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtCustomerGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtCustomer, True, _typConnection)
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
        
        ''' <summary>
        ''' The repeat-limit box is editable only while the checkbox is ticked. Unticking it also
        ''' clears the box, so no old limit remains once the option is off.
        ''' </summary>
        Private Sub chkLimitRepeats_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles chkLimitRepeats.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                Call ChangeReadonlyTextbox(txtRepeatLimit, Not chkLimitRepeats.Checked, _typConnection)
                If chkLimitRepeats.Checked = False Then
                    txtRepeatLimit.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Follows the same pattern as the repeat limit: the warehouse box is editable only while
        ''' the restriction is ticked and is emptied when it is unticked.
        ''' </summary>
        Private Sub chkRestrictWarehouse_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles chkRestrictWarehouse.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                Call ChangeReadonlyAdvTextbox(txtWarehouse, Not chkRestrictWarehouse.Checked, _typConnection)
                If chkRestrictWarehouse.Checked = False Then
                    txtWarehouse.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Free supply, discount and alternate supply are exclusive reward modes. Choosing free
        ''' supply opens only the free-quantity box and locks every alternate-supply and discount
        ''' input.
        ''' </summary>
        Private Sub rdoSupplyFree_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoSupplyFree.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoSupplyFree.Checked Then
                    Call ChangeReadonlyTextbox(txtFreeQty, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProduct, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltUOM, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtDiscount, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtSupplyAltPrice, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtSupplyAltQty, True, _typConnection)
                    ' With AutoCheck off, clicks on the alternate-supply sub-options and per-UOM
                    ' options no longer change them, so they cannot be changed while another
                    ' reward mode is active.
                    rdoSupplyAltProdGroup.AutoCheck = False
                    rdoSupplyAltProduct.AutoCheck = False
                    rdoMultiSupply.AutoCheck = False
                    rdoPricePerUOM.AutoCheck = False
                    rdoDiscountPerUOM.AutoCheck = False
                    ' Values typed under another mode are cleared so they do not remain in hidden
                    ' or locked fields.
                    txtDiscount.Text = ""
                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProduct.Text = ""
                    txtSupplyAltProductStyle.Text = ""
                    txtSupplyAltPrice.Text = ""
                    txtDiscountPer.Text = ""
                    txtSupplyAltQty.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Choosing discount opens only the discount box. It then locks the free-quantity and
        ''' alternate-supply inputs, freezes their sub-options and clears their text.
        ''' </summary>
        Private Sub rdoDiscount_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoDiscount.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoDiscount.Checked Then
                    Call ChangeReadonlyTextbox(txtDiscount, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProduct, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltUOM, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtFreeQty, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtSupplyAltPrice, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtSupplyAltQty, True, _typConnection)
                    ' The sub-option is reset to product group so that a later switch to alternate
                    ' supply starts from that choice.
                    Call SetRadioButtonValue(rdoSupplyAltProdGroup, True, _typConnection)
                    ' When the product-group sub-option did not end up checked, rdoSupplyAlt is
                    ' checked directly as a fallback.
                    If Not rdoSupplyAltProdGroup.Checked Then
                        Call SetRadioButtonValue(rdoSupplyAlt, True, _typConnection)
                    End If
                    ' Checking the product-group sub-option can run its handler, which unlocks
                    ' txtSupplyAltProdGroup, so the box is locked again after that call.
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, True, _typConnection)
                    rdoSupplyAltProdGroup.AutoCheck = False
                    rdoSupplyAltProduct.AutoCheck = False
                    rdoMultiSupply.AutoCheck = False
                    rdoPricePerUOM.AutoCheck = False
                    rdoDiscountPerUOM.AutoCheck = False
                    txtFreeQty.Text = ""
                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProduct.Text = ""
                    txtSupplyAltProductStyle.Text = ""
                    txtSupplyAltPrice.Text = ""
                    txtDiscountPer.Text = ""
                    txtSupplyAltQty.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Alternate supply restores AutoCheck on the sub-options so the user can pick among them
        ''' again. It then unlocks the inputs that match the current picks and locks and clears the
        ''' discount and free-quantity boxes.
        ''' </summary>
        Private Sub rdoSupplyAlt_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoSupplyAlt.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoSupplyAlt.Checked Then
                    rdoSupplyAltProdGroup.AutoCheck = True
                    rdoSupplyAltProduct.AutoCheck = True
                    rdoMultiSupply.AutoCheck = True
                    ' Only one of the price and discount-per inputs is unlocked, chosen by
                    ' whichever per-UOM option is checked. The other box keeps its current
                    ' read-only state.
                    If rdoPricePerUOM.Checked Then
                        Call ChangeReadonlyTextbox(txtSupplyAltPrice, False, _typConnection)
                    Else
                        Call ChangeReadonlyTextbox(txtDiscountPer, False, _typConnection)
                    End If
                    rdoPricePerUOM.AutoCheck = True
                    rdoDiscountPerUOM.AutoCheck = True
                    Call ChangeReadonlyTextbox(txtSupplyAltQty, False, _typConnection)
                    ' The target box that opens follows the checked sub-option. When neither group
                    ' nor style is checked, the product box is used as the default.
                    If rdoSupplyAltProdGroup.Checked Then
                        Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, False, _typConnection)
                    ElseIf rdoSupplyAltProductStyle.Checked Then
                        Call ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, False, _typConnection)
                    Else
                        Call ChangeReadonlyAdvTextbox(txtSupplyAltProduct, False, _typConnection)
                    End If
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltUOM, False, _typConnection)
                    ' The discount and free-quantity boxes belong to the other two reward modes,
                    ' so they are locked and emptied.
                    Call ChangeReadonlyTextbox(txtDiscount, True, _typConnection)
                    Call ChangeReadonlyTextbox(txtFreeQty, True, _typConnection)
                    txtDiscount.Text = ""
                    txtFreeQty.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Each alternate-supply sub-option opens its own target box, locks the other two and
        ''' clears their text, so at most one alternate target value remains filled in.
        ''' </summary>
        Private Sub rdoSupplyAltProdGroup_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoSupplyAltProdGroup.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoSupplyAltProdGroup.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProduct, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, True, _typConnection)
                    txtSupplyAltProduct.Text = ""
                    txtSupplyAltProductStyle.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the alternate product box and clears the group and style values, following the
        ''' same pattern as the group sub-option.
        ''' </summary>
        Private Sub rdoSupplyAltProduct_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoSupplyAltProduct.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoSupplyAltProduct.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProduct, False, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, True, _typConnection)
                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProductStyle.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The supplier box is editable only while the supplier-initiated box is ticked. Unlike the
        ''' repeat and warehouse boxes, it keeps its text when the box is unticked.
        ''' </summary>
        Private Sub chkSupplierInitiated_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles chkSupplierInitiated.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                Call ChangeReadonlyAdvTextbox(txtSupplier, Not chkSupplierInitiated.Checked, _typConnection)

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the alternate style box and clears the group and product values, completing the
        ''' set of three sub-options.
        ''' </summary>
        Private Sub rdoSupplyAltProductStyle_CheckedChanged(ByVal sender As System.Object, ByVal e As system.EventArgs) Handles rdoSupplyAltProductStyle.CheckedChanged
            Try
                If _eMode = ICS_Enums.enumFormOpeningMode.FormDesigner Then Exit Sub

                If rdoSupplyAltProductStyle.Checked Then
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProdGroup, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProduct, True, _typConnection)
                    Call ChangeReadonlyAdvTextbox(txtSupplyAltProductStyle, False, _typConnection)
                    txtSupplyAltProdGroup.Text = ""
                    txtSupplyAltProduct.Text = ""
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

#End Region

    End Class

End Namespace
