' Recalculates the price-level columns of grdPriceLevel for each level ticked in the price-level
' selection grid. A level's prices come either from its stored default discount or markup
' (grid-percent mode) or from the amount in txtAmount, applied as an increase, a decrease or a
' fixed value, in percent or dollars. Each result is rounded to the chosen number of decimals,
' then passed through the optional last-digit rounding table, and also written to a tax-inclusive
' column when prices are shown including GST. The checkbox handler switches between the two modes
' by enabling or clearing the manual controls, and FillPriceToGrid expects that state to be set
' before it runs.
Imports CommonLibrary
Imports DBStructure
Imports DBConnector
Imports ICS_Enums

Imports System.Reflection
Imports DevExpress.XtraEditors.Repository

Namespace Pricing
Partial Public Class frmProductPriceLevels
    Inherits ICS_DX_Controls.ICS_DX_Form

    ''' <summary>
    ''' Writes new prices into grdPriceLevel for every selected level; _bIsLoading is raised only
    ''' once the user goes ahead and is lowered after the Try block, so it is also reset when an
    ''' error is caught.
    ''' </summary>
    Private Sub FillPriceToGrid()
        Dim int_Counter As Integer
        Dim int_PriceToAdjust As Integer
        Dim int_ProductPriceLineCtr As Integer
        Dim int_GridCommand As Integer
        Dim int_DecimalPlaces As Integer = 0
        Dim decTotal As Decimal = 0D
        Dim decOldTotal As Decimal = 0D

        Dim dcmDefaultDiscount As Decimal
        Dim decMarkUpPercentage As Decimal
        Dim decCostPrice As Decimal

        Try

            ' The row filter is used only to count selected levels; every exit path sets it back
            ' to empty so the selection grid shows all rows again.
            With CType(gdvPriceLevelSelect.DataSource, DataView)
                .RowFilter = "Selected = 1"
                If .Count < 1 Then
                    .RowFilter = ""
                    Call _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_1", MsgBoxStyle.Exclamation)
                Else

                    ' Read here and again after the confirmation; in manual mode this is the
                    ' percent or dollar amount, while grid-percent mode does not use it.
                    decOldTotal = gcmlFunction.GetValue(txtAmount.Text, 6)

                    ' OrElse short-circuits, so the Yes/No prompt (No is the default button)
                    ' appears only in manual mode; grid-percent mode proceeds without asking.
                    If chkApplyGridPct.Checked = True OrElse _
                        _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_2", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2) = MsgBoxResult.Yes Then
                        Application.DoEvents()

                        ' The selected index is used directly as the decimal count, so list item 0
                        ' must mean 0 decimals, item 1 one decimal, and so on; with nothing
                        ' selected 2 decimals are used.
                        If cmbRoundToNoOfDecimal.SelectedIndex < 0 Then
                            int_DecimalPlaces = 2
                        Else
                            int_DecimalPlaces = cmbRoundToNoOfDecimal.SelectedIndex
                        End If

                        _bIsLoading = True
                        decOldTotal = gcmlFunction.GetValue(txtAmount.Text, 6)
                        int_PriceToAdjust = 0
                        int_ProductPriceLineCtr = 0
                        ' Column index of ProductCost, the base price for the markup path.
                        int_GridCommand = grdPriceLevel.ColIndex("ProductCost")

                        ' Each row's own Selected value is tested, so rows are skipped correctly
                        ' whether or not the filter applies to this data source.
                        For Each dr As DataRowView In grdPriceLevelSelect.DataSource
                            If dr.Item("Selected") <> 0 Then
                                ' Level is 1-based while _typPriceLevel is 0-based; DiscountLevel
                                ' is used unchanged as an index and picks the level whose prices
                                ' are the base for a discount.
                                int_PriceToAdjust = dr.Item("Level") - 1
                                int_ProductPriceLineCtr = dr.Item("DiscountLevel")
                                ' A missing or non-numeric value makes the cast throw, and the
                                ' level is then treated as having no discount; the markup below is
                                ' read the same way.
                                Try
                                    dcmDefaultDiscount = CType(dr.Item("DefaultDiscount"), Decimal)
                                Catch ex As Exception
                                    dcmDefaultDiscount = 0D
                                End Try

                                Try
                                    decMarkUpPercentage = CType(dr.Item("MarkUpPercent"), Decimal)
                                Catch ex As Exception
                                    decMarkUpPercentage = 0D
                                End Try

                                With grdPriceLevel
                                    If chkApplyGridPct.Checked Then
                                        ' With neither a discount nor a markup, the level's prices
                                        ' are left as they are; when both are set, the discount
                                        ' wins.
                                        If dcmDefaultDiscount = 0 And decMarkUpPercentage = 0 Then
                                            ' Do Nothing

                                        ElseIf dcmDefaultDiscount <> 0 Then

                                            For int_Counter = 0 To .Rows_Count - 1
                                                ' Discount path: the base is the price held in the
                                                ' DiscountLevel column, and the result goes into the
                                                ' target Level column. For example, a base of 50.00
                                                ' with a 10 discount and 2 decimals gives 50 - 5 =
                                                ' 45.00.
                                                decCostPrice = gcmlFunction.GetValue(.Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_ProductPriceLineCtr).ID)).ToString(), 6)

                                                decTotal = Math.Round((decCostPrice - (decCostPrice * (dcmDefaultDiscount / 100))), int_DecimalPlaces)
                                                decTotal = GetCustomisedRoundingResult(decTotal)
                                                ' A zero result is not written, so a row with no
                                                ' base price keeps its existing target price.
                                                If decTotal <> 0 Then
                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                        ' The tax-inclusive figure is built from the already
                                                        ' rounded net price. For example, 45.00 at a default
                                                        ' rate of 10 gives 49.50. It is rounded only to the
                                                        ' decimal count and does not pass through the
                                                        ' last-digit table.
                                                        decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                        .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                    End If
                                                End If
                                            Next int_Counter

                                        Else
                                            For int_Counter = 0 To .Rows_Count - 1
                                                ' Markup path: Val gives 0 for a blank or
                                                ' non-numeric cost, and the zero check below then
                                                ' leaves the row unchanged. For example, a cost of
                                                ' 20 with a markup of 25 gives 25.00.
                                                decTotal = Val(.Item(int_Counter, int_GridCommand).ToString())

                                                decTotal = Math.Round(decTotal + (decTotal * (decMarkUpPercentage / 100)), int_DecimalPlaces)
                                                decTotal = GetCustomisedRoundingResult(decTotal)

                                                If decTotal <> 0 Then
                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                        decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                        .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                    End If
                                                End If

                                            Next int_Counter
                                        End If
                                    Else

                                        ' Manual mode adjusts each row's current price in the
                                        ' target level by decOldTotal; unlike grid-percent mode,
                                        ' zero results are written too.
                                        If rdoIncreaseBy.Checked = True Then

                                            If rdoPercents.Checked = True Then
                                                ' Percentage
                                                For int_Counter = 0 To .Rows_Count - 1
                                                    decTotal = Val(.Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)).ToString())

                                                    ' For example, 80.00 increased by 10 percent gives
                                                    ' 88.00.
                                                    decTotal = Math.Round((decTotal + (decTotal * (decOldTotal / 100))), int_DecimalPlaces)
                                                    decTotal = GetCustomisedRoundingResult(decTotal)

                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                        decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                        .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                    End If

                                                Next int_Counter
                                            ElseIf rdoDollars.Checked = True Then
                                                ' Dollars
                                                For int_Counter = 0 To .Rows_Count - 1
                                                    ' For example, 80.00 plus 5 gives 85.00.
                                                    decTotal = Math.Round(Val(.Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)).ToString()) + decOldTotal, int_DecimalPlaces)
                                                    decTotal = GetCustomisedRoundingResult(decTotal)
                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                        decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                        .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                    End If
                                                Next int_Counter
                                            End If
                                        ElseIf rdoDecreaseBy.Checked = True Then
                                            If rdoPercents.Checked = True Then
                                                ' Percentage
                                                For int_Counter = 0 To .Rows_Count - 1
                                                    decTotal = Val(.Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)).ToString())

                                                    ' For example, 80.00 decreased by 10 percent gives
                                                    ' 72.00.
                                                    decTotal = Math.Round((decTotal - (decTotal * (decOldTotal / 100))), int_DecimalPlaces)
                                                    decTotal = GetCustomisedRoundingResult(decTotal)
                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                        decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                        .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                    End If
                                                Next int_Counter
                                            ElseIf rdoDollars.Checked = True Then
                                                ' Dollars
                                                For int_Counter = 0 To .Rows_Count - 1
                                                    ' For example, 80.00 minus 5 gives 75.00.
                                                    decTotal = Math.Round(Val(.Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)).ToString()) - decOldTotal, int_DecimalPlaces)
                                                    decTotal = GetCustomisedRoundingResult(decTotal)
                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                    If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                        decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                        .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                    End If
                                                Next int_Counter
                                            End If
                                        ElseIf rdoSetAmountTo.Checked = True Then
                                            ' Set Amount To
                                            For int_Counter = 0 To .Rows_Count - 1
                                                ' Every row gets the same value, whatever its
                                                ' current price.
                                                decTotal = Math.Round(decOldTotal, int_DecimalPlaces)
                                                decTotal = GetCustomisedRoundingResult(decTotal)
                                                .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID)) = decTotal
                                                If _typDefaultValueVar.GetValue_DefaultValue("SHOW_PRICES_INCLUDING_GST") = clsYesNoVar.Yes(_typConnection) Then
                                                    decTotal = gcmlFunction.RoundNumber((decTotal * (1 + (clsTax.GetDefaultTaxRate(_typConnection) / 100))), int_DecimalPlaces)
                                                    .Item(int_Counter, grdPriceLevel.ColIndex(_typPriceLevel(int_PriceToAdjust).ID & "_GSTInc")) = decTotal
                                                End If
                                            Next int_Counter
                                        End If

                                    End If
                                End With
                            End If
                        Next
                        .RowFilter = ""
                    Else
                        ' The user answered No, so only the filter is reset.
                        .RowFilter = ""
                    End If
                End If
            End With
        Catch ex As Exception
            ' The type check keeps this cleanup from throwing if the selection grid is not bound
            ' to a DataView.
            If TypeOf gdvPriceLevelSelect.DataSource Is DataView Then CType(gdvPriceLevelSelect.DataSource, DataView).RowFilter = ""
            Call _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        _bIsLoading = False
    End Sub


    ''' <summary>
    ''' Returns the amount unchanged unless chkRounding is ticked. When it is, the last character of
    ''' the amount's text picks an entry in _typRounding, and the amount is moved up or down so that
    ''' its last digit becomes that entry's NearestValue, stepping in units of the last decimal
    ''' place. Only the two directions handled below change the amount.
    ''' </summary>
    Private Function GetCustomisedRoundingResult(decAmount As Decimal) As Decimal
        GetCustomisedRoundingResult = decAmount
        Try
            Dim intDecimals As Integer = 0
            If chkRounding.Checked Then
                ' intDecimals is the value of the last character of the amount's text, between 0
                ' and 9, so _typRounding needs an entry for each of those digits.
                Dim longDigits = CLng(decAmount.ToString.Length)
                intDecimals = Val(decAmount.ToString.Substring(longDigits - 1))

                ' 1-based position of the decimal point, or 0 when the text has none.
                Dim longDecimalPos As Decimal = InStrRev(decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture), ".", , CompareMethod.Binary)
                Dim decSubtract As Decimal

                If longDecimalPos > 0 Then
                    ' The step is one unit in the last place shown. For example, "12.34" has
                    ' length 5 and the point at 3, so the step is 1/10^2 = 0.01.
                    decSubtract = 1 / (10 ^ (longDigits - longDecimalPos))
                Else
                    ' A whole number with no point is adjusted in steps of 1.
                    decSubtract = 1
                End If

                With _typRounding(intDecimals)
                Select Case .DirectionID
                    Case _typRoundingDirectionVar._lRoundingDirectionID_Up

                        Select Case .NearestValue
                            ' Up when the target digit is not above the current one: wraps to the
                            ' next ten. For example, 12.37 with NearestValue 5 adds (10 + 5 - 7) *
                            ' 0.01 = 0.08, giving 12.45. An equal digit also moves up a full ten,
                            ' so 12.34 with 4 gives 12.44.
                            Case Is <= intDecimals
                                GetCustomisedRoundingResult = decAmount + ((10 + (.NearestValue - intDecimals)) * decSubtract)

                            Case Is > intDecimals
                                ' Up to a higher digit in the same ten. For example, 12.34 with
                                ' NearestValue 9 adds 5 * 0.01, giving 12.39.
                                GetCustomisedRoundingResult = decAmount + ((.NearestValue - intDecimals) * decSubtract)
                        End Select

                    Case _typRoundingDirectionVar._lRoundingDirectionID_Down

                        Select Case .NearestValue
                            Case Is >= intDecimals
                                ' Down when the target digit is not below the current one: drops
                                ' into the previous ten. For example, 12.34 with NearestValue 9
                                ' subtracts (10 - 5) * 0.01, giving 12.29. An equal digit drops a
                                ' full ten, so 12.34 with 4 gives 12.24.
                                GetCustomisedRoundingResult = decAmount - ((10 - (.NearestValue - intDecimals)) * decSubtract)

                            Case Is < intDecimals
                                ' The added term is negative here. For example, 12.37 with
                                ' NearestValue 5 adds -2 * 0.01, giving 12.35.
                                GetCustomisedRoundingResult = decAmount + ((.NearestValue - intDecimals) * decSubtract)
                        End Select


                End Select
                End With
            End If
        Catch ex As Exception
            ' The result was set to the input first, so after a reported error the caller receives
            ' the amount unrounded.
            Call _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Sub chkActive_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkActive.CheckedChanged
        ShowFinger()
    End Sub

    ''' <summary>
    ''' Grid-percent mode disables the manual amount controls. Turning it back off re-enables them
    ''' but does not restore the values that were cleared.
    ''' </summary>
    Private Sub chkApplyGridPct_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkApplyGridPct.CheckedChanged
        Try
            Dim bEnabled As Boolean = True
            If chkApplyGridPct.Checked = True Then bEnabled = False
            If Not bEnabled Then
                ' _bInitialised is lowered while the radio buttons and amount are cleared and
                ' raised again afterwards.
                _bInitialised = False
                rdoIncreaseBy.Checked = False
                rdoDecreaseBy.Checked = False
                txtAmount.Text = ""
                _bInitialised = True
            End If
            rdoDecreaseBy.Enabled = bEnabled
            rdoIncreaseBy.Enabled = bEnabled
            rdoSetAmountTo.Enabled = bEnabled
            rdoPercents.Enabled = bEnabled
            rdoDollars.Enabled = bEnabled
            txtAmount.Enabled = bEnabled
            ' Re-applies the selection grid's cell formatting rules after each mode change.
            PriceLevelSelectionGrid_ApplyCellFormattingRules()

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
End Namespace
