' Part of a DevExpress-based form that edits product price levels: it handles construction,
' loading and the level selection grid. The constructor builds the connection-bound settings
' objects before the designer runs. Load reads rounding and client preferences and lays out the
' header controls. It then calls InitialiseTextbox, SetTableStyle, LoadDataToGrid and
' InitialiseGrid in that order, and finally lists data when a product is already set. In the
' selection grid, a 1/0 check box drives the "Selected" column. The grid's event handlers switch
' the DefaultDiscount and MarkUpPercent columns between read-only and editable using the row's
' selection, chkApplyGridPct and OriginalMarkup. Ticking a level also ticks the levels that depend
' on it through DiscountLevel.
Imports System.Data.SqlClient
Imports AdvancedTextBox
Imports DBConnector
Imports DBConnector.clsGridHandler
Imports DBStructure
Imports DBStructure.WMS_CommonFunction
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports ICS_DX_Controls
Imports ICS_Enums
Imports ManageParameters
Imports Pricing.clsProductPriceLevels

Namespace Pricing
Partial Public Class frmProductPriceLevels
    Inherits ICS_DX_Form

    ''' <summary>
    ''' Shared editor for the "Selected" column. WithEvents lets _rchCheckBoxColumn_CheckedChanged
    ''' fire for whichever row is being toggled.
    ''' </summary>
    Private WithEvents _rchCheckBoxColumn As New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit

    ''' <summary>
    ''' Both clsDefaultValueVar objects are bound to the connection before InitializeComponent. One
    ''' reads the "PRODUCT_PRICE_LEVELS" section and the other reads "INVENTORY_PRICING". Load and
    ''' InitialiseTextbox read their keys later.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnection = typConnection
        _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRODUCT_PRICE_LEVELS")
        _typDefaultInventoryPricing = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
        _typRoundingDirectionVar = New clsRoundingDirectionVariables(typConnection)
        InitializeComponent()
    End Sub

    Public Property Mode() As enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal value As enumFormOpeningMode)
            _eMode = value
            ' Only the View mode changes anything here. Any other mode leaves btnSave as it
            ' already was rather than re-enabling it.
            If _eMode = enumFormOpeningMode.View Then
                btnSave.Enabled = False
            End If
        End Set
    End Property

    Public Property SystemType() As WMS_CommonFunction.e_SystemType
        Get
            Return _eSystemType
        End Get
        Set(ByVal value As WMS_CommonFunction.e_SystemType)
            _eSystemType = value
        End Set
    End Property

    Public Property ProductID() As Long
        Get
            Return txtProduct.ID
        End Get
        Set(ByVal value As Long)
            ' _bInitialised is False only while txtProduct.ID is being assigned. It is set back to
            ' True before any details are populated.
            _bInitialised = False
            ' Each new product resets the effective date to the current date and time.
            dtpEffectiveDate.Value = Now
            txtProduct.ID = value
            _bInitialised = True
            ' A zero or negative ID only clears or stores the ID. The textbox, table style and
            ' product details are refreshed only for a real product.
            If value > 0 Then
                InitialiseTextbox()
                SetTableStyle()
                txtProduct.PopulateDetails(0)
            End If
        End Set
    End Property

    Public Property UOMID() As Long
        Get
            Return txtUOM.ID
        End Get
        Set(ByVal value As Long)
            ' Same pattern as ProductID: the flag is lowered only around the ID assignment, and
            ' details are populated only for a positive ID.
            _bInitialised = False
            txtUOM.ID = value
            _bInitialised = True
            If value > 0 Then
                txtUOM.PopulateDetails(0)
            End If
        End Set
    End Property

    Private Sub frmSalesOrderPricing_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' _bIsLoading stays True until every control and grid has been set up. It is cleared
            ' before ListData runs.
            _bIsLoading = True

            Dim oRounding As New clsRounding(_typConnection)
            _typRounding = oRounding.GetRounding()
            ' A rounding table with fewer than 10 entries only triggers a warning message. Loading
            ' carries on with whatever was returned.
            If _typRounding.Length < 10 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_4", MsgBoxStyle.Exclamation)
            End If

            ' When product attributes are enabled, the style legend and the price-by-style option
            ' are shown. Otherwise the style controls are hidden and the rows below them are moved
            ' up to close the gap.
            If clsClientPreferences.GetClientPrefDefaultID("PRODUCT_ATTRIBUTES", _typConnection) = clsYesNoVar.Yes(_typConnection) Then
                pnlLegendStyle.Visible = True
                lblLegendStyle.Visible = True
                _bUseProductStyles = True
                chkPriceByProductStyle.Visible = True
            Else
                lblProductStyle.Visible = False
                txtProductStyle.Visible = False
                btnBrowseProductStyle.Visible = False

                ' ctlLastControl is passed ByRef, so after each call it points at the lowest
                ' visible control so far. Hidden controls are skipped without leaving a gap.
                Dim ctlLastControl As Control = txtProduct
                SetControlPosition(ctlLastControl, txtUOM, lblUOM)
                SetControlPosition(ctlLastControl, txtReportGroup, lblReportGroup)
                SetControlPosition(ctlLastControl, dtpEffectiveDate, lblEffectiveDate)

                ' The list button sits 5 pixels under the last visible row, and the top panel ends
                ' 2 pixels under the button. For example, a date picker at Top 60 and Height 20
                ' puts the button at Top 85.
                btnListProducts.Top = ctlLastControl.Top + ctlLastControl.Height + 5
                picHandPointer.Top = btnListProducts.Top
                pnlTop.Height = btnListProducts.Top + btnListProducts.Height + 2
            End If

            ' Val returns 0 for a missing or non-numeric setting, so _lLastPurchaseCostID is 0
            ' rather than an error in that case.
            _lLastPurchaseCostID = CLng(Val(_typDefaultInventoryPricing.GetValue("COST_DISPLAY_TYPE", clsDefaultValueVar.EnumReturnValue.Value)))
            _iPrintObject = New clsPrintObject()

            dtpEffectiveDate.Value = Now
            ' The textboxes are initialised before the grids. InitialiseTextbox may disable
            ' chkApplyGridPct, and the grid formatting rules built by InitialiseGrid depend on
            ' that check box.
            InitialiseTextbox()
            SetTableStyle()
            LoadDataToGrid(True)
            InitialiseGrid()

            rdoIncreaseBy.Checked = True
            rdoPercents.Checked = True

            _bIsLoading = False
            _bExitOnUpdate = False

            ' With no product preset, the user is pointed at the product field. With a product,
            ' the data is listed straight away and _bExitOnUpdate is raised.
            If txtProduct.ID = 0 Then
                ShowFinger()
            Else
                _bExitOnUpdate = True
                ListData()
            End If

            ' View mode hides the method group and locks the price grid. This goes further than
            ' the Mode setter, which only disables Save.
            If _eMode = enumFormOpeningMode.View Then
                grbMethod.Enabled = False
                grbMethod.Visible = False
                grdPriceLevel.ReadOnly = True
                btnSave.Enabled = False
            End If

            ' The setting is compared with the numeric ID of "Yes". When it matches, chkActive is
            ' unchecked.
            If Val(_typDefaultValueVar.GetValue("DEFAULT_INCLUDE_INACTIVE", clsDefaultValueVar.EnumReturnValue.Value)) = CDbl(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                chkActive.Checked = False
            End If
        Catch ex As Exception
            ' Every method in this file catches its own exceptions and reports them with the
            ' method's name. A failure partway through leaves the remaining steps of that method
            ' undone.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Places ctlCurrentControl 3 pixels below ctlLastControl and aligns its label and browse
    ''' button with it, but only if it is visible. For example, a product box at Top 10 and Height
    ''' 20 puts the UOM box at Top 33. If UOM is hidden, the next visible control takes Top 33
    ''' instead.
    ''' </summary>
    Private Sub SetControlPosition(ByRef ctlLastControl As Control, ByVal ctlCurrentControl As Control, Optional ByVal lblCurrentLabel As ICS_DX_Label = Nothing)
        Try
            If clsCommonFunctions.IsControlVisible(ctlCurrentControl, _typConnection) Then
                ctlCurrentControl.Top = ctlLastControl.Top + ctlLastControl.Height + 3
                If lblCurrentLabel IsNot Nothing Then
                    lblCurrentLabel.Top = ctlCurrentControl.Top
                End If
                If TypeOf ctlCurrentControl Is ICS_DX_Textbox_Advanced AndAlso DirectCast(ctlCurrentControl, ICS_DX_Textbox_Advanced).BrowseButton IsNot Nothing Then
                    DirectCast(ctlCurrentControl, ICS_DX_Textbox_Advanced).BrowseButton.Top = ctlCurrentControl.Top
                End If
                ' Only a control that was actually placed becomes the anchor for the next call.
                ctlLastControl = ctlCurrentControl
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseGrid()
        Initialise_PriceLevelSelectionGrid()
    End Sub

    Private Sub InitialiseTextbox()
        Try
            txtProductGroup.CentralHandler = _typConnection.chlHandler

            txtProduct.CentralHandler = _typConnection.chlHandler
            txtProduct.SearchField1Value = CStr(WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, _typConnection))
            txtProduct.DetailsObject = New clsProduct()

            txtUOM.CentralHandler = _typConnection.chlHandler

            ' Val gives 0 for a missing setting. A negative value falls back to 3 and anything
            ' above 6 is capped at 6. For example, 8 becomes 6 and -1 becomes 3. The result is
            ' used directly as the combo's selected index.
            Dim iPrecision As Integer = CInt(Val(_typDefaultValueVar.GetValue("PRECISIONS_FOR_RESULT", clsDefaultValueVar.EnumReturnValue.Value)))
            Select Case iPrecision
                Case Is < 0
                    iPrecision = 3
                Case Is > 6
                    iPrecision = 6
            End Select
            cmbRoundToNoOfDecimal.SelectedIndex = iPrecision

            ' Without the edit-percentages permission the user cannot turn on grid percentages.
            ' The grid's percentage columns then stay read-only through the chkApplyGridPct checks
            ' in the handlers below.
            If Not _typConnection.chlHandler.SecurityObject.Permission("mnuProductPriceLevels_EditPercentages") Then
                chkApplyGridPct.Enabled = False
            End If

            txtReportGroup.CentralHandler = _typConnection.chlHandler

            txtProductStyle.CentralHandler = _typConnection.chlHandler
            txtProductStyle.DetailsObject = New clsProductStyle()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub Initialise_PriceLevelSelectionGrid()
        Try
            ' The grid is bound and filled first. The check-box editor and the formatting rules
            ' below need its columns to exist.
            grdPriceLevelSelect.InitialiseGrid("grdProductPriceLevelSelection", _typConnection.dbcConnector, _typConnection.chlHandler)
            grdPriceLevelSelect.RefreshData(False)
            If grdPriceLevelSelect.DataSource IsNot Nothing Then
                Mod_Common.gcmlFunction.SetDefault(CType(grdPriceLevelSelect.DataSource, DataView).Table.DataSet, "")
            End If
            ' The selection-changed flag is cleared after the refresh, so loading the data does
            ' not count as a user change.
            _bPriceLevelSelectionChanged = False

            ' The "Selected" column uses 1 for ticked and 0 for unticked, with no grayed state.
            ' This matches the "[Selected] = 1" and "<> 1" expressions in the formatting rules and
            ' the 1/0 values the handlers write.
            grdPriceLevelSelect.RepositoryItems.Add(_rchCheckBoxColumn)
            If gdvPriceLevelSelect.Columns("Selected") IsNot Nothing Then
                gdvPriceLevelSelect.Columns("Selected").ColumnEdit = _rchCheckBoxColumn
            End If

            _rchCheckBoxColumn.LookAndFeel.UseDefaultLookAndFeel = True
            _rchCheckBoxColumn.LookAndFeel.UseWindowsXPTheme = True
            _rchCheckBoxColumn.AllowGrayed = False
            _rchCheckBoxColumn.ValueChecked = 1
            _rchCheckBoxColumn.ValueUnchecked = 0
            _rchCheckBoxColumn.ValueGrayed = Nothing

            PriceLevelSelectionGrid_ApplyCellFormattingRules()

            ' The header row is 34 pixels tall and both percentage headers wrap, so their captions
            ' fit on two lines.
            gdvPriceLevelSelect.ColumnPanelRowHeight = 34
            gdvPriceLevelSelect.Columns("DefaultDiscount").AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
            gdvPriceLevelSelect.Columns("MarkUpPercent").AppearanceHeader.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub PriceLevelSelectionGrid_ApplyCellFormattingRules()
        Try
            Dim sfcCondition As New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            Dim fntGrid As Font = grdPriceLevelSelect.Font

            ' Existing conditions are cleared first, so running this method again does not stack
            ' duplicate rules.
            gdvPriceLevelSelect.FormatConditions.Clear()
            gdvPriceLevelSelect.OptionsSelection.EnableAppearanceFocusedRow = False

            ' First two rules: a percentage cell is drawn in light gray when its value is zero or
            ' positive, or when its row is not ticked.
            sfcCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            sfcCondition.Expression = "[DefaultDiscount] >= 0 OR [Selected] <> 1"
            sfcCondition.ApplyToRow = False
            sfcCondition.Column = gdvPriceLevelSelect.Columns("DefaultDiscount")
            sfcCondition.Appearance.ForeColor = Color.LightGray
            gdvPriceLevelSelect.FormatConditions.Add(sfcCondition)

            sfcCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            sfcCondition.Expression = "[MarkUpPercent] >= 0 OR [Selected] <> 1"
            sfcCondition.ApplyToRow = False
            sfcCondition.Column = gdvPriceLevelSelect.Columns("MarkUpPercent")
            sfcCondition.Appearance.ForeColor = Color.LightGray
            gdvPriceLevelSelect.FormatConditions.Add(sfcCondition)

            ' Without grid percentages only the gray rules apply. The bold, coloured rules below
            ' are added only when chkApplyGridPct is checked.
            If Not chkApplyGridPct.Checked Then Exit Sub

            ' On a ticked row, a positive discount is shown in bold on the browse-field colour.
            sfcCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            sfcCondition.Expression = "[DefaultDiscount] > 0 AND [Selected] = 1"
            sfcCondition.ApplyToRow = False
            sfcCondition.Column = gdvPriceLevelSelect.Columns("DefaultDiscount")
            sfcCondition.Appearance.ForeColor = Color.Black
            sfcCondition.Appearance.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            sfcCondition.Appearance.Options.UseBackColor = True
            sfcCondition.Appearance.Font = New Font(fntGrid.FontFamily, fntGrid.Size, FontStyle.Bold)
            gdvPriceLevelSelect.FormatConditions.Add(sfcCondition)

            ' The markup is emphasised only when there is no positive discount. For example, a
            ' ticked row with discount 0 and markup 10 highlights the markup, while discount 5 and
            ' markup 10 highlights only the discount.
            sfcCondition = New DevExpress.XtraGrid.StyleFormatCondition(DevExpress.XtraGrid.FormatConditionEnum.Expression)
            sfcCondition.Expression = "[DefaultDiscount] <= 0 AND [MarkUpPercent] > 0 AND [Selected] = 1 "
            sfcCondition.ApplyToRow = False
            sfcCondition.Column = gdvPriceLevelSelect.Columns("MarkUpPercent")
            sfcCondition.Appearance.ForeColor = Color.Black
            sfcCondition.Appearance.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            sfcCondition.Appearance.Options.UseBackColor = True
            sfcCondition.Appearance.Font = New Font(fntGrid.FontFamily, fntGrid.Size, FontStyle.Bold)
            gdvPriceLevelSelect.FormatConditions.Add(sfcCondition)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs while the box is being toggled. It writes the new 1/0 value into the row itself at
    ''' once, then sets which percentage columns can be edited for that row.
    ''' </summary>
    Private Sub _rchCheckBoxColumn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _rchCheckBoxColumn.CheckedChanged
        Try
            Dim iRow As Integer
            Dim iColumn As Integer
            Dim rchEditor As CheckEdit
            Dim bIsReadOnly As Boolean
            Dim bWasReadOnly As Boolean
            Dim iLevel As Integer
            Dim dvDataView As DataView

            iRow = grdPriceLevelSelect.CurrentRowIndex
            iColumn = grdPriceLevelSelect.CurrentCell.ColumnNumber
            rchEditor = CType(sender, CheckEdit)
            bIsReadOnly = True
            bWasReadOnly = False

            dvDataView = CType(gdvPriceLevelSelect.DataSource, DataView)

            ' The row-index check means the handler does nothing when no row is current.
            If iRow < 0 Then Exit Sub
            If grdPriceLevelSelect.DataSource Is Nothing Then Exit Sub

            If rchEditor.Checked Then
                dvDataView.Item(iRow)("Selected") = 1
            Else
                dvDataView.Item(iRow)("Selected") = 0
            End If

            ' During our column change, we should populate the dependant columns with their appropriate values.
            If rchEditor.Checked Then
                iLevel = CInt(DirectCast(grdPriceLevelSelect.DataSource, DataView).Item(grdPriceLevelSelect.CurrentRowIndex).Item("Level"))
                bWasReadOnly = True
                bIsReadOnly = False
            Else
                bWasReadOnly = False
                bIsReadOnly = True
            End If

            ' The check box overrides the row state: without grid percentages both columns stay
            ' read-only even on a ticked row.
            If Not chkApplyGridPct.Checked Then bIsReadOnly = True

            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "DefaultDiscount", bIsReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", bIsReadOnly, _typConnection)

            If bIsReadOnly = False Then
                ' A row whose OriginalMarkup is 0 or blank keeps MarkUpPercent locked even when
                ' the row is ticked. Its discount can still be edited.
                If Val(dvDataView.Item(iRow).Item("OriginalMarkup").ToString) = 0 Then
                    clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", True, _typConnection)
                End If
            End If

            ' Closes an open editor when its column has just become read-only, so the user cannot
            ' keep typing into it.
            If gdvPriceLevelSelect.ActiveEditor IsNot Nothing Then
                If bIsReadOnly Then gdvPriceLevelSelect.CloseEditor()
            End If

            ' Missing percentages on the current row are set to 0. The formatting expressions and
            ' later calculations then compare numbers rather than nulls.
            If IsDBNull(dvDataView.Item(iRow).Item("DefaultDiscount")) Then
                dvDataView.Item(iRow).Item("DefaultDiscount") = 0
            End If

            If dvDataView.Item(iRow).Item("DefaultDiscount") Is Nothing Then
                dvDataView.Item(iRow).Item("DefaultDiscount") = 0
            End If

            If IsDBNull(dvDataView.Item(iRow).Item("MarkUpPercent")) Then
                dvDataView.Item(iRow).Item("MarkUpPercent") = 0
            End If

            If dvDataView.Item(iRow).Item("MarkUpPercent") Is Nothing Then
                dvDataView.Item(iRow).Item("MarkUpPercent") = 0
            End If

            ' bWasReadOnly is True only when the box was just ticked. In that case the dependent
            ' levels of this row's Level are ticked as well.
            If bWasReadOnly Then
                iLevel = CInt(DirectCast(grdPriceLevelSelect.DataSource, DataView).Item(grdPriceLevelSelect.CurrentRowIndex).Item("Level"))
                gdvPriceLevelSelect_AutoSelectDependantPrices(iLevel)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Moving between cells re-evaluates only the markup column for the new row. The discount
    ''' column's read-only state is left as the last handler set it.
    ''' </summary>
    Private Sub grdPriceLevelSelect_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPriceLevelSelect.CurrentCellChanged
        Try
            If grdPriceLevelSelect.DataSource Is Nothing Then Exit Sub

            Dim dvDataView As DataView
            Dim iRow As Integer
            Dim bIsReadOnly As Boolean

            dvDataView = CType(gdvPriceLevelSelect.DataSource, DataView)
            iRow = grdPriceLevelSelect.CurrentRowIndex
            ' No row is current while a filter leaves the grid empty (Fill Price counting the ticked levels).
            If iRow < 0 Then Exit Sub

            ' MarkUpPercent is editable only if OriginalMarkup is non-zero, the row is ticked and
            ' grid percentages are on. For example, OriginalMarkup 12.5 on a ticked row with the
            ' check box checked makes it editable. Any single failing test locks it.
            If Val(dvDataView.Item(iRow).Item("OriginalMarkup").ToString) = 0 Or Val(dvDataView.Item(iRow).Item("Selected")) = 0 Or Not chkApplyGridPct.Checked Then
                bIsReadOnly = True
            Else
                bIsReadOnly = False
            End If

            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", bIsReadOnly, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after any cell edit, and sets the read-only state of both percentage columns from the
    ''' current row's "Selected" value and chkApplyGridPct.
    ''' </summary>
    Private Sub gdvPriceLevelSelect_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles gdvPriceLevelSelect.CellValueChanged
        Try
            Dim iRow As Integer
            Dim iColumn As Integer
            Dim bIsReadOnly As Boolean
            Dim iLevel As Integer
            Dim dvDataView As DataView

            iRow = grdPriceLevelSelect.CurrentRowIndex
            iColumn = grdPriceLevelSelect.CurrentCell.ColumnNumber
            bIsReadOnly = True

            dvDataView = CType(gdvPriceLevelSelect.DataSource, DataView)

            If iRow < 0 Then Exit Sub
            If grdPriceLevelSelect.DataSource Is Nothing Then Exit Sub

            ' During our column change, we should populate the dependant columns with their appropriate values.
            If DirectCast(grdPriceLevelSelect.DataSource, DataView).Item(grdPriceLevelSelect.CurrentRowIndex).Item("Selected") = YesNoType.Yes Then
                iLevel = CInt(DirectCast(grdPriceLevelSelect.DataSource, DataView).Item(grdPriceLevelSelect.CurrentRowIndex).Item("Level"))
                bIsReadOnly = False
            Else
                bIsReadOnly = True
            End If

            If Not chkApplyGridPct.Checked Then bIsReadOnly = True

            If gdvPriceLevelSelect.FocusedColumn.FieldName = "Selected" Then
            End If

            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "DefaultDiscount", bIsReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevelSelect, "MarkUpPercent", bIsReadOnly, _typConnection)

            If gdvPriceLevelSelect.ActiveEditor IsNot Nothing Then
                If bIsReadOnly Then gdvPriceLevelSelect.CloseEditor()
            End If

            ' As in the check-box handler, null percentages on the current row are replaced with 0
            ' after every edit.
            If IsDBNull(dvDataView.Item(iRow).Item("DefaultDiscount")) Then
                dvDataView.Item(iRow).Item("DefaultDiscount") = 0
            End If

            If dvDataView.Item(iRow).Item("DefaultDiscount") Is Nothing Then
                dvDataView.Item(iRow).Item("DefaultDiscount") = 0
            End If

            If IsDBNull(dvDataView.Item(iRow).Item("MarkUpPercent")) Then
                dvDataView.Item(iRow).Item("MarkUpPercent") = 0
            End If

            If dvDataView.Item(iRow).Item("MarkUpPercent") Is Nothing Then
                dvDataView.Item(iRow).Item("MarkUpPercent") = 0
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Ticks the row whose Level equals iLevel, then ticks every unticked row whose DiscountLevel
    ''' is at or above iLevel and whose DiscountLevel row is already ticked.
    ''' </summary>
    Private Sub gdvPriceLevelSelect_AutoSelectDependantPrices(ByVal iLevel As Integer)
        Try
            Dim iRowLevel As Integer = 0
            Dim iDiscountLevel As Integer = 0
            ' The array is indexed by Level and holds Rows_Count + 2 entries. A Level outside 0 to
            ' Rows_Count + 1 raises an error, which the Catch below reports.
            Dim iaSelectedLevels(grdPriceLevelSelect.Rows_Count + 1) As Integer

            ' Makes a single pass in view order, so a row only sees the selection of levels
            ' earlier in the view. For example, with iLevel 2 and rows Level 2, Level 3
            ' (DiscountLevel 2) and Level 4 (DiscountLevel 3), all three are ticked. If Level 4
            ' came before Level 3, it would be left unticked.
            For Each dataRowView As DataRowView In CType(grdPriceLevelSelect.DataSource, DataView)
                iRowLevel = CInt(Val(dataRowView("Level")))

                If iRowLevel = iLevel Then dataRowView("Selected") = 1
                iaSelectedLevels(iRowLevel) = CInt(dataRowView("Selected"))

                If iaSelectedLevels(iRowLevel) <> 1 Then
                    iDiscountLevel = CInt(Val(dataRowView("DiscountLevel")))
                    ' Levels that point at a DiscountLevel below iLevel are never ticked by this
                    ' cascade, even if that level is ticked.
                    If iDiscountLevel >= iLevel Then
                        If iaSelectedLevels(iDiscountLevel) = 1 Then
                            dataRowView("Selected") = 1
                            iaSelectedLevels(iRowLevel) = 1
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Editors in the two percentage columns use the same browse-field background as the bold
    ''' formatting rules. Every other column's editor gets the standard window colour.
    ''' </summary>
    Private Sub gdvPriceLevelSelect_ShownEditor(ByVal sender As Object, ByVal e As EventArgs) Handles gdvPriceLevelSelect.ShownEditor
        Try
            If gdvPriceLevelSelect.FocusedColumn.FieldName = "DefaultDiscount" Or gdvPriceLevelSelect.FocusedColumn.FieldName = "MarkUpPercent" Then
                gdvPriceLevelSelect.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
            Else
                gdvPriceLevelSelect.ActiveEditor.BackColor = System.Drawing.SystemColors.Window
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
End Namespace
