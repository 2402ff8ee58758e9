' Moves the pricing entry form's values into the shared _typPricing object, checks them, and
' resets the form for the next entry. CollectPricingHeader fills _typPricing.Pricing from the
' pricing code and the twelve table boxes. ValidatePricingHeader reads those stored values, so it
' must run after the collect. CollectPricingEffectiveDate fills the effective date record and
' empties its QuantityBreak collection, so CollectQtyBreak, which adds grid rows to that
' collection, has to come after it. ResetQtyTo chains QtyTo over whatever breaks are present, and
' ClearScreen calls ClearFields after blanking the value boxes, honouring each retain checkbox.
Imports CommonLibrary
Imports DBConnector
Imports DBStructure
Imports System.Math

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region "  Private Class Variables  "

#End Region

#Region "  Controls  "

#End Region

#Region "    Private Functions    "

    ''' <summary>
    ''' Copies four things into _typPricing.Pricing: the selected pricing code ID, the table type
    ''' IDs held in the pricing code's numeric fields, the ID chosen in each of the twelve table
    ''' boxes, and the form's pricing type. ValidatePricingHeader later treats a table ID of 0 as no
    ''' entry, so the boxes' IDs are stored without any check here.
    ''' </summary>
    Private Function CollectPricingHeader() As Boolean

        Dim bReturnValue As Boolean = False

        Try
            With _typPricing.Pricing
                .PricingCodeID = txtPricingCode.ID
                .PricingTableTypeID_1 = _typPricing.PricingCodeInfo.NumField1
                .PricingTableTypeID_2 = _typPricing.PricingCodeInfo.NumField2
                .PricingTableTypeID_3 = _typPricing.PricingCodeInfo.NumField3
                .PricingTableTypeID_4 = _typPricing.PricingCodeInfo.NumField4
                .PricingTableTypeID_5 = _typPricing.PricingCodeInfo.NumField5
                .PricingTableTypeID_6 = _typPricing.PricingCodeInfo.NumField6
                .PricingTableTypeID_7 = _typPricing.PricingCodeInfo.NumField7
                .PricingTableTypeID_8 = _typPricing.PricingCodeInfo.NumField8
                .PricingTableTypeID_9 = _typPricing.PricingCodeInfo.NumField9
                .PricingTableTypeID_10 = _typPricing.PricingCodeInfo.NumField11
                .PricingTableTypeID_11 = _typPricing.PricingCodeInfo.NumField12
                .PricingTableTypeID_12 = _typPricing.PricingCodeInfo.NumField13
                .PricingTableID_1 = txtPricingTable_1.ID
                .PricingTableID_2 = txtPricingTable_2.ID
                .PricingTableID_3 = txtPricingTable_3.ID
                .PricingTableID_4 = txtPricingTable_4.ID
                .PricingTableID_5 = txtPricingTable_5.ID
                .PricingTableID_6 = txtPricingTable_6.ID
                .PricingTableID_7 = txtPricingTable_7.ID
                .PricingTableID_8 = txtPricingTable_8.ID
                .PricingTableID_9 = txtPricingTable_9.ID
                .PricingTableID_10 = txtPricingTable_10.ID
                .PricingTableID_11 = txtPricingTable_11.ID
                .PricingTableID_12 = txtPricingTable_12.ID
                .PricingTypeID = CInt(_ePricingType)
            End With

            bReturnValue = True

        Catch ex As Exception
            ' Exceptions are shown through Err_Handler instead of being raised, and the function
            ' then returns False, so callers must test the result before going on.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Checks each of the twelve table slots that the pricing code uses. In a slot where the code
    ''' does not allow blanks for that table type, a table ID of 0 adds a frmPricing_8 line naming
    ''' the box's label. All gaps are gathered into one message instead of stopping at the first.
    ''' For example, with slots 2 and 5 in use, not allowing blanks and both empty, two lines are
    ''' shown and focus ends on box 5, since each Focus call replaces the previous one.
    ''' </summary>
    Private Function ValidatePricingHeader() As Boolean

        Dim bReturnValue As Boolean = True
        Dim strMessage As String = ""
        Try

            With _typPricing.Pricing
                ' A type ID of 0 means the pricing code does not use this slot, so it is skipped
                ' before the AllowBlanks flag is looked up.
                If .PricingTableTypeID_1 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_1, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_1 = 0 Then
                            ' The label text is passed into the message so the user can tell which
                            ' table box is empty.
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_1.Text) & vbNewLine
                            txtPricingTable_1.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_2 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_2, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_2 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_2.Text) & vbNewLine
                            txtPricingTable_2.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_3 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_3, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_3 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_3.Text) & vbNewLine
                            txtPricingTable_3.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_4 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_4, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_4 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_4.Text) & vbNewLine
                            txtPricingTable_4.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_5 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_5, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_5 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_5.Text) & vbNewLine
                            txtPricingTable_5.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_6 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_6, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_6 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_6.Text) & vbNewLine
                            txtPricingTable_6.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_7 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_7, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_7 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_7.Text) & vbNewLine
                            txtPricingTable_7.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_8 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_8, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_8 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_8.Text) & vbNewLine
                            txtPricingTable_8.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_9 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_9, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_9 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_9.Text) & vbNewLine
                            txtPricingTable_9.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_10 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_10, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_10 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_10.Text) & vbNewLine
                            txtPricingTable_10.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_11 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_11, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_11 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_11.Text) & vbNewLine
                            txtPricingTable_11.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
                If .PricingTableTypeID_12 > 0 Then
                    If Not clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, .PricingCodeID, .PricingTableTypeID_12, clsPricingCode.enumPricingTableFeature.AllowBlanks) Then
                        If .PricingTableID_12 = 0 Then
                            strMessage &= _typConnection.chlHandler.GetMLMessage("frmPricing_8", lblPricingTable_12.Text) & vbNewLine
                            txtPricingTable_12.Focus()
                            bReturnValue = False
                        End If
                    End If
                End If
            End With

            ' Super users may accept the gaps: answering Yes to the frmPricing_9 prompt, which
            ' carries the gathered lines, turns the result back to True. Other users only see the
            ' lines as a warning, and the function returns False.
            If strMessage <> "" Then
                If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    If _typConnection.chlHandler.MLMsg_Handler("frmPricing_9", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question, strMessage) = MsgBoxResult.Yes Then
                        bReturnValue = True
                    End If
                Else
                    _typConnection.chlHandler.Msg_Handler(strMessage, MsgBoxStyle.Exclamation)

                End If

            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Fills the PricingEffectiveDate record from the date pickers, the value boxes and the
    ''' supplier lookup, and returns True when every field was set without an exception.
    ''' </summary>
    Private Function CollectPricingEffectiveDate() As Boolean

        Dim bReturnValue As Boolean = False

        Try
            With _typPricing.Pricing.PricingEffectiveDate
                .EffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)


                ' FlagField3 of the pricing code decides whether an end date is entered. When it
                ' is 1, the picked end date is moved on one day. For example, 31 March at 09:15
                ' becomes 1 April at 09:15, and once the time is removed afterwards it is 1 April
                ' at midnight, which lies after any time on 31 March.
                If _typPricing.PricingCodeInfo.FlagField3 = 1 Then

                    .EndDate = gcmlFunction.GetCalendarDate(dtpEndDate)

                    .EndDate = .EndDate.AddDays(1) 'Add Day to overcome time discrepancy

                    ._UseEndDate = True
                Else
                    'Use arbitrary future date e.g. dateadd(year, 100, effectivedate)
                    'This is to ensure no discrepancies will arise from the time entered when the actual end date was not set and hence need to be the same time as the effective date start time.
                    .EndDate = .EffectiveDate.AddYears(100)
                    ' EndDate is filled on both branches, so _UseEndDate is what records whether
                    ' it came from the user or is the 100-year filler.
                    ._UseEndDate = False
                End If

                'Remove time from end date
                .EndDate = New Date(.EndDate.Year, .EndDate.Month, .EndDate.Day)

                .ReviewDate = gcmlFunction.GetCalendarDate(dtpReviewDate)
                If chkActive.Checked Then
                    .Active = YesNoType.Yes
                Else
                    .Active = YesNoType.No
                End If
                ' Val reads only a leading number and gives 0 for blank or non-numeric text, so
                ' "12.5kg" becomes 12.5 and "" becomes 0.
                .FixedValue = Val(txtFixedValue.Text)
                .MinimumValue = Val(txtMinimumValue.Text)
                .Notes = txtNotes.Text
                .SupplierID = txtSupplier.ID
                .ClaimAmount = gcmlFunction.GetValue(txtClaimAmount.Text, -1)
                .MaximumQty = gcmlFunction.GetValue(txtMaximumQty.Text, -1)
                .MaximumQtyTypeEnum = CInt(txtMaximumQtyType.NumericValue)
                ' The breaks collection is emptied here, so CollectQtyBreak must be called after
                ' this function or the rows it adds are lost.
                .QuantityBreak.Clear()
                ._SQL_ReferenceID = ""
            End With

            bReturnValue = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Runs only when the pricing code's FlagField1 is 1; otherwise it returns True without
    ''' touching the breaks. It forces FixedValue to 0, replacing the value
    ''' CollectPricingEffectiveDate took from txtFixedValue, and reads the minimum value again. It
    ''' then builds one break per grid row that has a quantity and finally chains their QtyTo
    ''' values.
    ''' </summary>
    Private Function CollectQtyBreak() As Boolean

        Dim bReturnValue As Boolean = False

        Try

            If _typPricing.PricingCodeInfo.FlagField1 = 1 Then

                Dim typQtyBreak As cls_PricingQuantityBreak
                Dim typQtyTo As cls_PricingQuantityBreak

                With _typPricing.Pricing.PricingEffectiveDate
                    .FixedValue = 0
                    .MinimumValue = Val(txtMinimumValue.Text)

                    For i As Integer = 0 To grdQtyBreak.Rows_Count - 1

                        ' Rows with no quantity are skipped entirely, so empty rows add no break.
                        If Not IsDBNull(grdQtyBreak.Item(i, _iColQty)) Then

                            ' Breaks are keyed by quantity, so a second row with the same quantity
                            ' is refused. The frmPricing_3 message is shown, the QtyFrom cell of
                            ' that row gets focus, and False is returned. The breaks from earlier
                            ' rows stay in the collection with their QtyTo not yet set.
                            If Not IsNothing(.QuantityBreak.Item(gcmlFunction.GetValue(grdQtyBreak.Item(i, _iColQty).ToString, -1))) Then
                                _typConnection.chlHandler.MLMsg_Handler("frmPricing_3", MsgBoxStyle.Exclamation)
                                clsCommonFunctions.SetCellFocus(Me.gdvQtyBreak, "QtyFrom", i, _typConnection)
                                Return bReturnValue
                            End If

                            typQtyBreak = New cls_PricingQuantityBreak
                            With typQtyBreak
                                .QtyFrom = gcmlFunction.GetValue(grdQtyBreak.Item(i, _iColQty).ToString, 6)
                                If IsDBNull(grdQtyBreak.Item(i, _iColFixedValue)) Then
                                    .FixedValue = 0
                                Else
                                    ' Converting with the invariant culture writes decimals with a
                                    ' period, the only decimal separator Val reads; text such as
                                    ' "2,5" from a comma culture would be read by Val as 2.
                                    .FixedValue = Val(Convert.ToString(grdQtyBreak.Item(i, _iColFixedValue), System.Globalization.CultureInfo.InvariantCulture))
                                End If
                                If IsDBNull(grdQtyBreak.Item(i, _iColQty)) Then
                                    .ValuePerUnit = 0
                                Else
                                    .ValuePerUnit = Val(Convert.ToString(grdQtyBreak.Item(i, _iColValuePerUnit), System.Globalization.CultureInfo.InvariantCulture))
                                End If
                            End With
                            .QuantityBreak.Add(typQtyBreak.QtyFrom, typQtyBreak)

                        End If

                    Next i

                    ' Reset Quantity To
                    With .QuantityBreak
                        ' Each break ends where the next one in index order starts, and the last
                        ' is left open at Integer.MaxValue. For breaks starting at 1, 10 and 50 in
                        ' that index order, QtyTo becomes 10, 50 and 2147483647.
                        For i As Integer = 0 To .Count - 1
                            typQtyBreak = .GetByIndex(i)
                            If i < .Count - 1 Then
                                typQtyTo = .GetByIndex(i + 1)
                                typQtyBreak.QtyTo = typQtyTo.QtyFrom
                            Else
                                typQtyBreak.QtyTo = 2147483647
                            End If
                        Next
                    End With

                End With

            End If

            bReturnValue = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Rebuilds the QtyTo chain on the breaks already in the collection without reading the grid,
    ''' using the same rule as the end of CollectQtyBreak. With no breaks it changes nothing; with a
    ''' single break, that break runs to 2147483647.
    ''' </summary>
    Private Function ResetQtyTo() As Boolean

        Dim bReturnValue As Boolean = False
        Try

            With _typPricing.Pricing.PricingEffectiveDate

                If .QuantityBreak.Count > 1 Then
                    For i As Integer = 1 To .QuantityBreak.Count - 1
                        ' Each break ends at the start of the one after it. With starts 5 and 20,
                        ' the first gets QtyTo 20, and the last, set just after the loop, gets
                        ' 2147483647.
                        CType(.QuantityBreak.GetByIndex(i - 1), cls_PricingQuantityBreak).QtyTo = CType(.QuantityBreak.GetByIndex(i), cls_PricingQuantityBreak).QtyFrom
                    Next
                    CType(.QuantityBreak.GetByIndex(.QuantityBreak.Count - 1), cls_PricingQuantityBreak).QtyTo = 2147483647
                ElseIf .QuantityBreak.Count = 1 Then
                    CType(.QuantityBreak.GetByIndex(.QuantityBreak.Count - 1), cls_PricingQuantityBreak).QtyTo = 2147483647
                End If

            End With

            bReturnValue = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Resets the form for the next entry. bFromClearButton marks a call from the Clear button,
    ''' which overrides the retain-pricing-code box. Without it, a ticked box keeps the pricing code
    ''' and reloads the quantity break grid through SetGrid and InitialiseQtyBreakGrid.
    ''' </summary>
    Private Sub ClearScreen(Optional ByVal bFromClearButton As Boolean = False)
        Try
            ' The next rate typed here is a new one: no earlier rate for the change log to compare.
            _typOrig_PricingHeader = Nothing

            If chkRetainPricingCode.Checked = True And Not bFromClearButton Then
                ' The code stays on screen, so its ID is copied back into _typPricing before
                ' SetGrid, which is passed that object.
                _typPricing.Pricing.PricingCodeID = txtPricingCode.ID
                clsPricingQuantityBreak.SetGrid(grdQtyBreak, 0, _typPricing, _bShowQtyToCol, _typConnection)
                Call InitialiseQtyBreakGrid()
            Else
                If bFromClearButton Then
                    With chkRetainPricingCode
                        ' Only a visible box is unticked. A hidden box that is ticked stays
                        ' ticked, and ClearFields below then still keeps the pricing code.
                        If .Visible Then
                            .Checked = False
                        End If
                    End With
                End If
                ' For these three pricing types the pricing code text is left in place both here
                ' and in ClearFields.
                Select Case _ePricingType
                    Case enumPricingType.CombinedPricingItems, enumPricingType.SOPPricingItems, enumPricingType.SupplierProductPricing
                        'CR15398
                    Case Else
                        txtPricingCode.Text = ""
                End Select
            End If

            txtFixedValue.Text = ""
            txtMinimumValue.Text = ""
            txtNotes.Text = ""
            lblLastUpdatedDate.Text = ""
            lblLastUpdated.Visible = False
            ' ClearFields runs with its default argument, so it clears the pricing code again
            ' unless the retain box is ticked. It also blanks every table box whose own retain box
            ' is clear.
            ClearFields()
            ShowHideObject()

            ' A visible date picker is unchecked unless its retain box is ticked; hidden pickers
            ' keep whatever state they had.
            With dtpEffectiveDate
                If .Visible And Not chkRetainEffectiveDate.Checked Then
                    .Checked = False
                End If
            End With

            With dtpEndDate
                If .Visible And Not chkRetainEndDate.Checked Then
                    .Checked = False
                End If
            End With
            With dtpReviewDate
                If .Visible And Not chkRetainReviewDate.Checked Then
                    .Checked = False
                End If
            End With

            SetFocus()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Blanks the pricing code and the twelve table lookup boxes while keeping any the user marked
    ''' to retain. bLeavePricingCode lets a caller keep the code whatever the checkbox says. For
    ''' each box, the text, both search field values and the INNERSQL search condition are cleared
    ''' together, so a cleared box keeps none of the previous entry's search settings.
    ''' </summary>
    Private Sub ClearFields(Optional ByVal bLeavePricingCode As Boolean = False)
        Try
            If bLeavePricingCode = False AndAlso Not chkRetainPricingCode.Checked Then
                Select Case _ePricingType
                    Case enumPricingType.CombinedPricingItems, enumPricingType.SOPPricingItems, enumPricingType.SupplierProductPricing
                        'CR15398
                    Case Else
                        txtPricingCode.Text = ""
                End Select
            End If
            ''<------------------------- pricing table 1 -------------------------------------->
            If Not chkRetain1.Checked Then
                ' Slots 2 to 12 below repeat this pattern, each tied to its own chkRetain box. A
                ' ticked box keeps both the text and its search settings, ready for the next
                ' entry.
                With txtPricingTable_1
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 2 -------------------------------------->
            If Not chkRetain2.Checked Then
                With txtPricingTable_2
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 3 -------------------------------------->
            If Not chkRetain3.Checked Then
                With txtPricingTable_3
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 4 -------------------------------------->
            If Not chkRetain4.Checked Then
                With txtPricingTable_4
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 5 -------------------------------------->
            If Not chkRetain5.Checked Then
                With txtPricingTable_5
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 6 -------------------------------------->
            If Not chkRetain6.Checked Then
                With txtPricingTable_6
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 7 -------------------------------------->
            If Not chkRetain7.Checked Then
                With txtPricingTable_7
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 8 -------------------------------------->
            If Not chkRetain8.Checked Then
                With txtPricingTable_8
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 9 -------------------------------------->
            If Not chkRetain9.Checked Then
                With txtPricingTable_9
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 10 -------------------------------------->
            If Not chkRetain10.Checked Then
                With txtPricingTable_10
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 11 -------------------------------------->
            If Not chkRetain11.Checked Then
                With txtPricingTable_11
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If
            ''<------------------------- pricing table 12 -------------------------------------->
            If Not chkRetain12.Checked Then
                With txtPricingTable_12
                    .Text = ""
                    .SearchField1Value = ""
                    .SearchField2Value = ""
                    .SearchCondition("INNERSQL") = ""
                End With
            End If

        Catch ex As Exception
            ' Errors go to Err_Handler. Boxes cleared before the failing step stay cleared, and
            ' the ones after it keep their old values.
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
End Namespace
