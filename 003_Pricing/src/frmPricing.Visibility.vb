' Lays out the pricing form by showing or hiding each field group according to the flags and
' number fields of the selected pricing code. ShowHideObject is the entry point: it works through
' the groups top to bottom, calling ShowOrHide for each one and passing along the same last label
' and textbox variables. The helper routines for maximum quantity and supplier claims take those
' variables by reference, so they continue the same chain. SetPricingTableReference binds each
' visible pricing table box to its parameter lookup, and EnableDisableDate switches the date
' inputs on or off without changing their visibility.
Imports System.Reflection
Imports System.Web.UI
Imports CommonLibrary
Imports ICS_DX_Controls
Imports Enums
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports AdvancedTextBox
Imports ManageParameters
Imports DBStructure

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Form

    ''' <summary>
    ''' Rebuilds visibility and lookup bindings from _typPricing.PricingCodeInfo. Any exception is
    ''' passed to the connection's error handler and is not rethrown, so every step after the
    ''' failing one is skipped for that pass.
    ''' </summary>
    Private Sub ShowHideObject()
        Try
            ' These two variables start at the pricing code controls and are handed to every
            ' ShowOrHide call below in order. The helpers that receive them declare them ByRef.
            Dim ctlLastLabel As Object = lblPricingCode
            Dim ctlLastTextbox As Object = txtPricingCode
            ' Maximum quantity is shown when FlagField5 is 0, or whenever the effective date's
            ' maximum type is not Infinite. For example, FlagField5 = 1 with type Infinite hides
            ' it, while FlagField5 = 1 with any other type shows it.
            Dim bMaximumQtyVisible As Boolean = _typPricing.PricingCodeInfo.FlagField5 = 0
            If _typPricing.Pricing.PricingEffectiveDate.MaximumQtyTypeEnum <> clsPricingEffectiveDate.enumMaximumValueType.Infinite Then bMaximumQtyVisible = True

            With _typPricing.PricingCodeInfo

                'Show/Hide Pricing Tables
                ShowOrHide(.NumField1 > 0, lblPricingTable_1, .TextField1, txtPricingTable_1, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_1, chkRetain1)
                ' Each table row is visible only when its pricing code number field is positive.
                ' Rows 10 to 12 read NumField11 to NumField13, and the same fields drive
                ' SetPricingTableReference further down.
                ShowOrHide(.NumField2 > 0, lblPricingTable_2, .TextField1, txtPricingTable_2, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_2, chkRetain2)
                ShowOrHide(.NumField3 > 0, lblPricingTable_3, .TextField1, txtPricingTable_3, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_3, chkRetain3)
                ShowOrHide(.NumField4 > 0, lblPricingTable_4, .TextField1, txtPricingTable_4, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_4, chkRetain4)
                ShowOrHide(.NumField5 > 0, lblPricingTable_5, .TextField1, txtPricingTable_5, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_5, chkRetain5)
                ShowOrHide(.NumField6 > 0, lblPricingTable_6, .TextField1, txtPricingTable_6, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_6, chkRetain6)
                ShowOrHide(.NumField7 > 0, lblPricingTable_7, .TextField1, txtPricingTable_7, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_7, chkRetain7)
                ShowOrHide(.NumField8 > 0, lblPricingTable_8, .TextField1, txtPricingTable_8, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_8, chkRetain8)
                ShowOrHide(.NumField9 > 0, lblPricingTable_9, .TextField1, txtPricingTable_9, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_9, chkRetain9)
                ShowOrHide(.NumField11 > 0, lblPricingTable_10, .TextField1, txtPricingTable_10, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_10, chkRetain10)
                ShowOrHide(.NumField12 > 0, lblPricingTable_11, .TextField1, txtPricingTable_11, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_11, chkRetain11)
                ShowOrHide(.NumField13 > 0, lblPricingTable_12, .TextField1, txtPricingTable_12, ctlLastLabel, ctlLastTextbox, True, btnPricingTable_12, chkRetain12)

                'Show/Hide Dates
                ShowOrHide(True, lblEffectiveDate, lblEffectiveDate.Text, dtpEffectiveDate, ctlLastLabel, ctlLastTextbox, True, btnBrowseEffectiveDate, chkRetainEffectiveDate)
                ' Placed after the effective date row is laid out, so the rate search button picks
                ' up the browse button's current vertical position.
                btnRateSearch.Top = btnBrowseEffectiveDate.Top
                ' The end date row appears only when FlagField3 is 1. The effective and review
                ' date rows around it are always shown.
                ShowOrHide(_typPricing.PricingCodeInfo.FlagField3 = 1, lblEndDate, lblEndDate.Text, dtpEndDate, ctlLastLabel, ctlLastTextbox, True, Nothing, chkRetainEndDate)
                ShowOrHide(True, lblReviewDate, lblReviewDate.Text, dtpReviewDate, ctlLastLabel, ctlLastTextbox, True, Nothing, chkRetainReviewDate)

                'Set Pricing Table References
                SetPricingTableReference(lblPricingTable_1, txtPricingTable_1, .NumField1)
                SetPricingTableReference(lblPricingTable_2, txtPricingTable_2, .NumField2)
                SetPricingTableReference(lblPricingTable_3, txtPricingTable_3, .NumField3)
                SetPricingTableReference(lblPricingTable_4, txtPricingTable_4, .NumField4)
                SetPricingTableReference(lblPricingTable_5, txtPricingTable_5, .NumField5)
                SetPricingTableReference(lblPricingTable_6, txtPricingTable_6, .NumField6)
                SetPricingTableReference(lblPricingTable_7, txtPricingTable_7, .NumField7)
                SetPricingTableReference(lblPricingTable_8, txtPricingTable_8, .NumField8)
                SetPricingTableReference(lblPricingTable_9, txtPricingTable_9, .NumField9)
                SetPricingTableReference(lblPricingTable_10, txtPricingTable_10, .NumField11)
                SetPricingTableReference(lblPricingTable_11, txtPricingTable_11, .NumField12)
                SetPricingTableReference(lblPricingTable_12, txtPricingTable_12, .NumField13)

                'Show/Hide Fixed Value/Minimum Price
                If .ID > 0 Then

                    If _typPricing.PricingCodeInfo.FlagField1 = 1 Then
                        ShowOrHide(False, lblFixedValue, lblFixedValue.Text, txtFixedValue, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)

                        ShowOrHide(_typPricing.PricingCodeInfo.FlagField2 = 0, lblMinimumValue, lblMinimumValue.Text, txtMinimumValue, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)

                        SetMaximumQtyPositionVisible(bMaximumQtyVisible, ctlLastLabel, ctlLastTextbox)
                        'Show/Hide Header Table
                        ShowOrHide(True, lblQtyBreak, lblQtyBreak.Text, grdQtyBreak, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)
                    Else
                        ShowOrHide(False, lblQtyBreak, lblQtyBreak.Text, grdQtyBreak, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)

                        ShowOrHide(True, lblFixedValue, lblFixedValue.Text, txtFixedValue, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)

                        ShowOrHide(_typPricing.PricingCodeInfo.FlagField2 = 0, lblMinimumValue, lblMinimumValue.Text, txtMinimumValue, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)

                        SetMaximumQtyPositionVisible(bMaximumQtyVisible, ctlLastLabel, ctlLastTextbox)
                    End If

                Else

                    ShowOrHide(False, lblFixedValue, lblFixedValue.Text, txtFixedValue, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)
                    ShowOrHide(_typPricing.PricingCodeInfo.FlagField2 = 0, lblMinimumValue, lblMinimumValue.Text, txtMinimumValue, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)
                    ShowOrHide(False, lblQtyBreak, lblQtyBreak.Text, grdQtyBreak, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)
                    SetMaximumQtyPositionVisible(bMaximumQtyVisible, ctlLastLabel, ctlLastTextbox)

                End If

                'Show/Hide Notes
                ShowOrHide(True, lblNotes, lblNotes.Text, txtNotes, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)

                'Reset Pricing Table IDs
                With _typPricing.Pricing
                    ' All twelve table IDs on the pricing record are cleared whenever the layout
                    ' is rebuilt. Any value chosen under the previous pricing code is therefore
                    ' dropped.
                    .PricingTableID_1 = 0
                    .PricingTableID_2 = 0
                    .PricingTableID_3 = 0
                    .PricingTableID_4 = 0
                    .PricingTableID_5 = 0
                    .PricingTableID_6 = 0
                    .PricingTableID_7 = 0
                    .PricingTableID_8 = 0
                    .PricingTableID_9 = 0
                    .PricingTableID_10 = 0
                    .PricingTableID_11 = 0
                    .PricingTableID_12 = 0
                End With

                ' The supplier claim rows are hidden first, so they stay hidden unless both
                ' conditions in the next check hold.
                SetSupplierClaimVisibility(False, ctlLastLabel, ctlLastTextbox)

                ' Supplier claims are shown only when the USE_SUPPLIER_CLAIMS default equals the
                ' connection's Yes value and the current pricing code's ID matches the ID found
                ' for the code GRP_SPEC_PRC. The looked-up ID is converted with CDbl before the
                ' comparison.
                If (_typDefaultValueVar.GetValue_DefaultValue("USE_SUPPLIER_CLAIMS") = clsYesNoVar.Yes(_typConnection)) AndAlso txtPricingCode.ID = CDbl(clsParamVar.GetValue(_typConnection, "PRICING_CODE", ReturnTypes.Code, "GRP_SPEC_PRC", ReturnTypes.ID, False, False)) Then
                    SetSupplierClaimVisibility(True, ctlLastLabel, ctlLastTextbox)
                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides the supplier initialise checkbox, the supplier row with its browse button,
    ''' and the claim amount row as one unit, continuing the shared last label and textbox chain.
    ''' </summary>
    Private Sub SetSupplierClaimVisibility(ByVal bVisible As Boolean, ByRef ctlLastLabel As System.Windows.Forms.Control, ByRef ctlLastTextbox As System.Windows.Forms.Control)
        Try
            ' Only the retain checkbox slot is filled here. The label, caption and control
            ' arguments are passed as Nothing.
            ShowOrHide(bVisible, Nothing, Nothing, Nothing, ctlLastLabel, ctlLastTextbox, False, Nothing, chkSupplierInit)
            ShowOrHide(bVisible, lblSupplier, lblSupplier.Text, txtSupplier, ctlLastLabel, ctlLastTextbox, True, btnBrowseSupplier, Nothing)
            ShowOrHide(bVisible, lblClaimAmount, lblClaimAmount.Text, txtClaimAmount, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Lays out the maximum quantity row, then moves the maximum quantity type label, box and
    ''' browse button onto the same line.
    ''' </summary>
    Private Sub SetMaximumQtyPositionVisible(ByVal bVisible As Boolean, ByRef ctlLastLabel As System.Windows.Forms.Control, ByRef ctlLastTextbox As System.Windows.Forms.Control)
        Try
            ShowOrHide(bVisible, lblMaximumValue, lblMaximumValue.Text, txtMaximumQty, ctlLastLabel, ctlLastTextbox, False, Nothing, Nothing)
            ' These run after ShowOrHide, so they read the label's Top as it stands after that
            ' call has positioned it.
            lblMaximumQtyType.Top = lblMaximumValue.Top
            txtMaximumQtyType.Top = lblMaximumValue.Top
            btnBrowseMaximumQtyType.Top = lblMaximumValue.Top
            ' The type controls share the row's visibility flag but are not passed through
            ' ShowOrHide, so they do not change the shared last label and textbox variables.
            lblMaximumQtyType.Visible = bVisible
            txtMaximumQtyType.Visible = bVisible
            btnBrowseMaximumQtyType.Visible = bVisible
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Changes only the Enabled state of the date controls and the rate search button. The end date
    ''' picker is switched as well, whether or not FlagField3 has hidden its row.
    ''' </summary>
    Private Sub EnableDisableDate(ByVal bEnable As Boolean)
        Try
            dtpEffectiveDate.Enabled = bEnable
            btnBrowseEffectiveDate.Enabled = bEnable
            dtpEndDate.Enabled = bEnable
            dtpReviewDate.Enabled = bEnable
            btnRateSearch.Enabled = bEnable
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' For a positive reference, this loads the PRICING_TABLE parameter with that ID and copies it
    ''' onto the row. Its Description becomes the label text, TextField1 becomes the menu name and
    ''' TextField2 becomes the parameter name.
    ''' </summary>
    Private Sub SetPricingTableReference(ByRef lblLabel As ICS_DX_Label, ByRef txtTextbox As ICS_DX_Textbox_Advanced, ByVal lRefID As Long)
        Try

            If lRefID > 0 Then

                'Get Menu
                Dim typPricingTable As New cls_Param
                typPricingTable = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", lRefID, False)
                lblLabel.Text = typPricingTable.Description
                txtTextbox.MenuName = typPricingTable.TextField1
                txtTextbox.ParamName = typPricingTable.TextField2
                ' Exactly one lookup source is kept. When the parameter name is blank, a details
                ' object built from the table's Code is attached; otherwise any details object is
                ' removed.
                If txtTextbox.ParamName = "" Then txtTextbox.DetailsObject = New clsGetDetails(typPricingTable.Code, _typConnection) Else txtTextbox.DetailsObject = Nothing

                typPricingTable = Nothing
            Else
                ' For a zero or negative reference, only the menu and parameter names are cleared.
                ' The label text and any existing details object are left unchanged.
                With txtTextbox
                    .MenuName = ""
                    .ParamName = ""
                End With
            End If

        Catch ex As Exception
            ' Errors are reported under this method's name and swallowed, so the calling layout
            ' pass goes on to the next table row.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
End Namespace
