Imports ICS_Enums
Imports DBStructure
Imports ManageParameters

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form

    Private Enum EnumSaveMode
        Save = 1
        SaveAsNew
    End Enum

#Region "Code Type Checks"
    ''' <summary>
    ''' Scans the pricing code's NumFields. Each holds a PRICING_TABLE ID, whose NumField1 points to
    ''' a PRICING_TABLE_TYPE_ENUM entry, whose NumField1 is the field type.
    ''' </summary>
    Private Function DoesCodeHaveTotalCubicRange() As Boolean

        'Purpose: Return true if Range Field is Total Subtype Cubic

        Dim bReturn As Boolean = False
        Dim iRangeTable As Long

        Try

            ' Index i selects the table at position i; positions 10 to 12 are held in NumField11 to
            ' NumField13.
            For i = 1 To 12
                'get the num field that holds the range table key
                Select Case i
                    Case 0
                        'do nothing
                    Case 1
                        iRangeTable = _typPricing.PricingCodeInfo.NumField1
                    Case 2
                        iRangeTable = _typPricing.PricingCodeInfo.NumField2
                    Case 3
                        iRangeTable = _typPricing.PricingCodeInfo.NumField3
                    Case 4
                        iRangeTable = _typPricing.PricingCodeInfo.NumField4
                    Case 5
                        iRangeTable = _typPricing.PricingCodeInfo.NumField5
                    Case 6
                        iRangeTable = _typPricing.PricingCodeInfo.NumField6
                    Case 7
                        iRangeTable = _typPricing.PricingCodeInfo.NumField7
                    Case 8
                        iRangeTable = _typPricing.PricingCodeInfo.NumField8
                    Case 9
                        iRangeTable = _typPricing.PricingCodeInfo.NumField9
                    Case 10
                        iRangeTable = _typPricing.PricingCodeInfo.NumField11
                    Case 11
                        iRangeTable = _typPricing.PricingCodeInfo.NumField12
                    Case 12
                        iRangeTable = _typPricing.PricingCodeInfo.NumField13
                End Select

                'Process the range table
                Dim typCode As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ReturnTypes.ID, iRangeTable, False)

                'get param_code for the table/cell
                Dim typCodeForCell As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.ID, typCode.NumField1, False)

                'Is this field a Total Cubic Range?
                If typCodeForCell.NumField1 = clsPricingCodeInfo.enumFieldType.TotalCubicRange Then
                    ' Stops at the first match. Later fields are not looked up.
                    bReturn = True
                    Exit For
                End If

            Next

        Catch ex As Exception
            ' On error the failure is reported and the result found so far is returned, which is
            ' False unless a match came first.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Same scan as DoesCodeHaveTotalCubicRange, matching TotalItemRange.
    ''' </summary>
    Private Function DoesCodeHaveTotalItemRange() As Boolean

        'Purpose: Return true if Range Field is Total Subtype Item

        Dim bReturn As Boolean = False
        Dim iRangeTable As Long

        Try

            For i = 1 To 12
                'get the num field that holds the range table key
                Select Case i
                    Case 0
                        'do nothing
                    Case 1
                        iRangeTable = _typPricing.PricingCodeInfo.NumField1
                    Case 2
                        iRangeTable = _typPricing.PricingCodeInfo.NumField2
                    Case 3
                        iRangeTable = _typPricing.PricingCodeInfo.NumField3
                    Case 4
                        iRangeTable = _typPricing.PricingCodeInfo.NumField4
                    Case 5
                        iRangeTable = _typPricing.PricingCodeInfo.NumField5
                    Case 6
                        iRangeTable = _typPricing.PricingCodeInfo.NumField6
                    Case 7
                        iRangeTable = _typPricing.PricingCodeInfo.NumField7
                    Case 8
                        iRangeTable = _typPricing.PricingCodeInfo.NumField8
                    Case 9
                        iRangeTable = _typPricing.PricingCodeInfo.NumField9
                    Case 10
                        iRangeTable = _typPricing.PricingCodeInfo.NumField11
                    Case 11
                        iRangeTable = _typPricing.PricingCodeInfo.NumField12
                    Case 12
                        iRangeTable = _typPricing.PricingCodeInfo.NumField13
                End Select

                'Process the range table
                Dim typCode As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ReturnTypes.ID, iRangeTable, False)

                'get param_code for the table/cell
                Dim typCodeForCell As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.ID, typCode.NumField1, False)

                'Is this field a Total Item Range?
                If typCodeForCell.NumField1 = clsPricingCodeInfo.enumFieldType.TotalItemRange Then
                    bReturn = True
                    Exit For
                End If


            Next


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Same scan, matching SubContrZone.
    ''' </summary>
    Private Function DoesCodeHaveSubcontractorZones() As Boolean

        'Purpose: Return true if Range Field is Subcontractor ZONE

        Dim bReturn As Boolean = False
        Dim iRangeTable As Long

        Try


            For i = 1 To 12
                'get the num field that holds the range table key
                Select Case i
                    Case 0
                        'do nothing
                    Case 1
                        iRangeTable = _typPricing.PricingCodeInfo.NumField1
                    Case 2
                        iRangeTable = _typPricing.PricingCodeInfo.NumField2
                    Case 3
                        iRangeTable = _typPricing.PricingCodeInfo.NumField3
                    Case 4
                        iRangeTable = _typPricing.PricingCodeInfo.NumField4
                    Case 5
                        iRangeTable = _typPricing.PricingCodeInfo.NumField5
                    Case 6
                        iRangeTable = _typPricing.PricingCodeInfo.NumField6
                    Case 7
                        iRangeTable = _typPricing.PricingCodeInfo.NumField7
                    Case 8
                        iRangeTable = _typPricing.PricingCodeInfo.NumField8
                    Case 9
                        iRangeTable = _typPricing.PricingCodeInfo.NumField9
                    Case 10
                        iRangeTable = _typPricing.PricingCodeInfo.NumField11
                    Case 11
                        iRangeTable = _typPricing.PricingCodeInfo.NumField12
                    Case 12
                        iRangeTable = _typPricing.PricingCodeInfo.NumField13
                End Select

                'Process the range table
                Dim typCode As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ReturnTypes.ID, iRangeTable, False)

                'get param_code for the table/cell
                Dim typCodeForCell As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.ID, typCode.NumField1, False)

                'Is this field a Subcontractor Zone?
                If typCodeForCell.NumField1 = clsPricingCodeInfo.enumFieldType.SubContrZone Then
                    bReturn = True
                    Exit For
                End If


            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function
    ''' <summary>
    ''' Besides the result, this records which field numbers hold the product and its UOM quantity.
    ''' Later product and qty column clicks use them to pick the UOM.
    ''' </summary>
    Private Function DoesCodeHaveProductAndUOM() As Boolean

        'Purpose: Return true if Range Field is Product AND UOM are present

        Dim bReturn As Boolean = False
        Dim iRangeTable As Long

        Try

            ' Both are reset first, so values from a previously loaded code do not carry over. 0
            ' means not found.
            _iProductFieldNum = 0
            _iUOMFieldNum = 0

            For i = 0 To 9
                'get the num field that holds the range table key
                Select Case i
                    Case 0
                        'do nothing
                    Case 1
                        iRangeTable = _typPricing.PricingCodeInfo.NumField1
                    Case 2
                        iRangeTable = _typPricing.PricingCodeInfo.NumField2
                    Case 3
                        iRangeTable = _typPricing.PricingCodeInfo.NumField3
                    Case 4
                        iRangeTable = _typPricing.PricingCodeInfo.NumField4
                    Case 5
                        iRangeTable = _typPricing.PricingCodeInfo.NumField5
                    Case 6
                        iRangeTable = _typPricing.PricingCodeInfo.NumField6
                    Case 7
                        iRangeTable = _typPricing.PricingCodeInfo.NumField7
                    Case 8
                        iRangeTable = _typPricing.PricingCodeInfo.NumField8
                    Case 9
                        iRangeTable = _typPricing.PricingCodeInfo.NumField9
                    Case 10
                        iRangeTable = _typPricing.PricingCodeInfo.NumField11
                    Case 11
                        iRangeTable = _typPricing.PricingCodeInfo.NumField12
                    Case 12
                        iRangeTable = _typPricing.PricingCodeInfo.NumField13
                End Select

                'Process the range table
                Dim typCode As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ReturnTypes.ID, iRangeTable, False)

                'get param_code for the table/cell
                Dim typCodeForCell As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.ID, typCode.NumField1, False)

                'Is this field a Product?
                If typCodeForCell.NumField1 = clsPricingCodeInfo.enumFieldType.Product Then

                    'We found the Product field. Now store the field num so after, when the user clicks the product col, we'll know
                    ' which UOM to retrieve for the UOM lookup
                    _iProductFieldNum = i

                    ' True only once both fields are found, in either order.
                    If ((_iProductFieldNum) > 0) And (_iUOMFieldNum > 0) Then
                        'Found both now
                        bReturn = True
                    End If
                End If

                'Is this field a UOM?
                If typCodeForCell.NumField1 = clsPricingCodeInfo.enumFieldType.ProductUOMQty Then

                    'Store the field num so after, when the user clicks the qty col, we'll know
                    ' which UOM to retrieve
                    _iUOMFieldNum = i

                    If ((_iProductFieldNum) > 0) And (_iUOMFieldNum > 0) Then
                        'Found both now
                        bReturn = True
                    End If
                End If

                ' The scan ends as soon as both are known. If only one is found, its number stays
                ' set and the result is False.
                If bReturn = True Then Exit For
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region

    ''' <summary>
    ''' Runs only for user edits to QtyFrom. _bIsLoading blocks the re-entry caused by the
    ''' SetRowCellValue calls below. It also stops txtMaximumQty_TextChanged from writing the max
    ''' value back into the grid while this handler sets it.
    ''' </summary>
    Private Sub gdvQtyBreak_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvQtyBreak.CellValueChanged
        Try
            If _bIsLoading = True Then Exit Sub
            Dim myGridView As ICSGrid.XtraDBGridView = CType(sender, ICSGrid.XtraDBGridView)
            ' Handles with no data source row give a negative index, and the check below leaves on
            ' those.
            Dim iRowIndex As Integer = myGridView.GetDataSourceRowIndex(myGridView.FocusedRowHandle)

            Dim iRowHandle As Integer = myGridView.FocusedRowHandle

            'catch any blanks
            If iRowIndex < 0 Then Exit Sub

            If Not e.Column.FieldName = "QtyFrom" Then
                Exit Sub
            Else
                ' The flag is set before any cell is written, so the writes below do not fire this
                ' handler again.
                _bIsLoading = True
            End If

            Dim QtyFrom As Double
            'save for later
            QtyFrom = Val(myGridView.GetRowCellValue(e.RowHandle, "QtyFrom").ToString)

            'initialize the symbol
            Dim strSymbol As String

            strSymbol = DBStructure.clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ReturnTypes.NumField1, Val(txtMaximumQtyType.NumericValue), ReturnTypes.TextField1, False, False)

            'put the symbol on the last data row
            If myGridView.RowCount - iRowIndex <= 2 Then
                myGridView.SetRowCellValue(iRowIndex, "QtyToDesc", strSymbol)
            End If

            'close the up or down symbol on the prior row
            If iRowIndex > 0 Then
                ' Chains the ranges. The prior row's upper bound becomes this row's QtyFrom. For
                ' example, entering 10 on row 1 makes row 0 read "to 10".
                myGridView.SetRowCellValue(iRowIndex - 1, "QtyToDesc", QtyFrom)
            End If
            myGridView.UpdateCurrentRow()

            'if the user is entering data into the last row, then add a new data row
            If (QtyFrom > 0 Or iRowIndex = 0) AndAlso iRowIndex + 1 = myGridView.RowCount Then
                myGridView.AddNewRow()
                myGridView.UpdateCurrentRow()
                myGridView.FocusedRowHandle = iRowHandle
                myGridView.FocusedColumn = myGridView.Columns("ValuePerUnit")
                ' The editor is not opened when the form does not allow updates.
                If Mode <> enumFormOpeningMode.View Then
                    myGridView.ShowEditor()
                End If
            End If

            'Max UOM Qty should be the same as the last cell with value
            Dim iMaxType As clsPricingEffectiveDate.enumMaximumValueType = CType(CInt(txtMaximumQtyType.NumericValue), clsPricingEffectiveDate.enumMaximumValueType)
            ' For AMOUNT and QTY types, the max field mirrors the latest QtyFrom. Other types
            ' leave it unchanged.
            If iMaxType = clsPricingEffectiveDate.enumMaximumValueType.Capped Or iMaxType = clsPricingEffectiveDate.enumMaximumValueType.Limited Then
                txtMaximumQty.Text = _typConnection.mlpProcessor.FormatNumber(QtyFrom, "Decimal")
            End If

            _bIsLoading = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the max value typed by the user into QtyFrom of the row before the trailing row. Grid
    ''' edits trigger gdvQtyBreak_CellValueChanged, which sets this text with _bIsLoading raised, so
    ''' the two handlers do not loop.
    ''' </summary>
    Private Sub txtMaximumQty_TextChanged(sender As Object, e As EventArgs) Handles txtMaximumQty.TextChanged

        Try

            If _bIsLoading = True Then Exit Sub

            If Not grdQtyBreak.Visible Then Exit Sub

            'following code fix for Pricing defect 373
            If Val(txtMaximumQty.Text) <= 0 Then Exit Sub

            Dim iGridHandle As Integer

            Dim iMaxType As clsPricingEffectiveDate.enumMaximumValueType = CType(txtMaximumQtyType.NumericValue, clsPricingEffectiveDate.enumMaximumValueType)

            'default range type is count

            If iMaxType = clsPricingEffectiveDate.enumMaximumValueType.Infinite Then Exit Sub

            ' With two rows the target is handle 1. With more rows it is Rows_Count - 2, for
            ' example handle 3 of 5. Fewer than two rows are left alone.
            If grdQtyBreak.Rows_Count = 2 Then
                iGridHandle = 1
                gdvQtyBreak.FocusedRowHandle = iGridHandle
                gdvQtyBreak.SetRowCellValue(iGridHandle, "QtyFrom", Val(txtMaximumQty.Text))
            ElseIf grdQtyBreak.Rows_Count > 2 Then
                iGridHandle = CInt(grdQtyBreak.Rows_Count) - 2
                gdvQtyBreak.FocusedRowHandle = iGridHandle
                gdvQtyBreak.SetRowCellValue(iGridHandle, "QtyFrom", Val(txtMaximumQty.Text))
            Else
                Exit Sub
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Max type changed. The symbol and the numeric type are looked up here by ID, while the grid
    ''' handler looks up the symbol by NumField.
    ''' </summary>
    Private Sub txtMaximumQtyType_ID_Changed(sender As Object, e As EventArgs) Handles txtMaximumQtyType.ID_Changed

        Try

            Dim strSymbol As String
            Dim iMaxType As Integer

            strSymbol = CType(DBStructure.clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ReturnTypes.ID, txtMaximumQtyType.ID, ReturnTypes.TextField1, False, False), String)
            iMaxType = CInt(DBStructure.clsParamVar.GetValue(_typConnection, "PRICING_MAX_VALUE_TYPE", ReturnTypes.ID, txtMaximumQtyType.ID, ReturnTypes.NumField1, False, False))

            'update the last cell
            gdvQtyBreak.SetRowCellValue(gdvQtyBreak.RowCount - 2, "QtyToDesc", strSymbol)

            ' Type 0 blanks the max field and makes it read-only. Any other type makes it editable
            ' again.
            If iMaxType = 0 Then
                txtMaximumQty.Text = ""
                DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtMaximumQty, True, _typConnection)
            Else
                DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtMaximumQty, False, _typConnection)

                'defect 11427 - if an item has no splits yet no prices then we should automatically copy the from range to the max field
                If Val(txtMaximumQty.Text) = 0 And gdvQtyBreak.RowCount > 1 Then
                    'take the last lower range value, (range above the last)
                    Dim dblLastLoweRangeValue As Double = CDbl(gdvQtyBreak.GetRowCellValue(gdvQtyBreak.RowCount - 2, "QtyFrom"))

                    _bIsLoading = True

                    txtMaximumQty.Text = _typConnection.mlpProcessor.FormatNumber(dblLastLoweRangeValue, "Decimal")
                    _bIsLoading = False
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


End Class
End Namespace
