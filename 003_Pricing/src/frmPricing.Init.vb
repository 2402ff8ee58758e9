' Runs the pricing entry and edit form: it sets the form's identity, prepares the lookup boxes and
' menus, and loads default date intervals and any existing pricing header. It then reacts to
' changes of pricing code, pricing tables and dates. Shared state is the pricing object
' _typPricing, the header _typPricingHeader, the _bIsLoading guard and the interval fields read in
' Load. Every change handler ends by choosing a save mode: Save when the dates match the
' originals, SaveAsNew otherwise. Set PricingType before Mode and before the form loads, because
' the caption lookup and the pricing code filter both read _ePricingType.
Imports CommonLibrary.CommonLibraryFunctions
Imports AdvancedTextBox
Imports ICS_DX_Controls
Imports CommonLibrary

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region "Init"
    ''' <summary>
    ''' Opening mode of the form. The setter also renames the form and sets its caption, so it has
    ''' side effects beyond storing the value.
    ''' </summary>
    Public Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(ByVal Value As ICS_Enums.enumFormOpeningMode)
            _eMode = Value
            Dim strFormText As String = "frmPricing"
            Dim strFormNameSuffix As String = ""
            ' Only Edit gets "_Edit"; every other mode, including any added later, falls to
            ' "_Entry". The Name becomes "frmPricing_Edit" or "frmPricing_Entry".
            Select Case _eMode
                Case ICS_Enums.enumFormOpeningMode.Edit
                    strFormNameSuffix = "_Edit"
                Case Else
                    strFormNameSuffix = "_Entry"
            End Select
            ' The caption comes from the PRICINGCODE_TYPE parameter whose NumField1 matches the
            ' current pricing type, so the pricing type must already be assigned when Mode is set.
            Dim PricingCodeType As ManageParameters.cls_Param = DBStructure.clsParamVar.GetClass(_typConnection, "PRICINGCODE_TYPE", ManageParameters.ReturnTypes.NumField1, _ePricingType, False)
            ' When no parameter matches, Text keeps whatever caption it already had.
            If PricingCodeType IsNot Nothing Then
                Me.Text = PricingCodeType.Description
            End If

            Me.Name = strFormText & strFormNameSuffix
        End Set
    End Property

    ''' <summary>
    ''' Header of the pricing record being edited. In Edit mode Load copies it onto the form, and
    ''' Load may rewrite and save its twelve table type IDs.
    ''' </summary>
    Public Property PricingHeader() As cls_PricingHeader
        Get
            Return _typPricingHeader
        End Get
        Set(ByVal Value As cls_PricingHeader)
            _typPricingHeader = Value
        End Set
    End Property

    ''' <summary>
    ''' Pricing type used by the Mode setter's caption lookup and by the pricing code search filter
    ''' in InitialiseTextBoxes; neither is refreshed if this changes later.
    ''' </summary>
    Public Property PricingType() As enumPricingType
        Get
            Return _ePricingType
        End Get

        Set(ByVal value As enumPricingType)
            _ePricingType = value
        End Set
    End Property

    ''' <summary>
    ''' When this is greater than 0 at load time, the pricing code box is preset to this ID and its
    ''' controls are hidden, which locks the form to one code.
    ''' </summary>
    Public Property PricingCodeID() As Long
        Get
            Return _lPricingCodeID
        End Get

        Set(ByVal value As Long)
            _lPricingCodeID = value
        End Set
    End Property

    ''' <summary>
    ''' Adds a "View detail" item to the audit log grid's menu, with clicks routed to
    ''' mViewDetail_Click.
    ''' </summary>
    Private Sub InitialiseMenus()
        Try
            grdPricingAuditLog.AddNewMenu("View detail", "mnuViewDetail", "mnuPricing_Edit", True, New DevExpress.XtraBars.ItemClickEventHandler(AddressOf mViewDetail_Click), False, "", False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the audit log grid and the click arguments to clsPricingAuditLog.DoubleClick, so the
    ''' menu item reuses that routine instead of having its own.
    ''' </summary>
    Private Sub mViewDetail_Click(sender As Object, e As System.EventArgs)
        Try
            clsPricingAuditLog.DoubleClick(grdPricingAuditLog, e)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gives every lookup box the connection's central handler. It also restricts the pricing code
    ''' search and sets the supplier fields' read-only state. Load runs it first, before any value
    ''' is placed in these boxes.
    ''' </summary>
    Private Sub InitialiseTextBoxes()
        Try

            txtPricingCode.CentralHandler = _typConnection.chlHandler
            ' Only pricing codes whose TextField3 equals the numeric pricing type are offered. For
            ' a type whose value is 2, Val gives 2, and Str2SQL turns it into the SQL literal
            ' appended after " TextField3 = ".
            txtPricingCode.SearchCondition("INNERSQL") = " TextField3 = " & _typConnection.chlHandler.DatabaseObject.Str2SQL(Val(_ePricingType))

            txtPricingTable_1.CentralHandler = _typConnection.chlHandler

            txtPricingTable_2.CentralHandler = _typConnection.chlHandler

            txtPricingTable_3.CentralHandler = _typConnection.chlHandler

            txtPricingTable_4.CentralHandler = _typConnection.chlHandler

            txtPricingTable_5.CentralHandler = _typConnection.chlHandler

            txtPricingTable_6.CentralHandler = _typConnection.chlHandler

            txtPricingTable_7.CentralHandler = _typConnection.chlHandler

            txtPricingTable_8.CentralHandler = _typConnection.chlHandler

            txtPricingTable_9.CentralHandler = _typConnection.chlHandler

            txtPricingTable_10.CentralHandler = _typConnection.chlHandler

            txtPricingTable_11.CentralHandler = _typConnection.chlHandler

            txtPricingTable_12.CentralHandler = _typConnection.chlHandler

            txtSupplier.CentralHandler = _typConnection.chlHandler
            ' The supplier box needs a creditor details object to resolve the supplier it shows.
            txtSupplier.DetailsObject = New DBStructure.clsCreditor

            ' Supplier and claim amount are read-only while chkSupplierInit is unchecked and
            ' editable once it is checked. Here the state is read once, at load.
            DBStructure.clsCommonFunctions.ChangeReadonlyAdvTextbox(txtSupplier, Not chkSupplierInit.Checked, _typConnection)
            DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtClaimAmount, Not chkSupplierInit.Checked, _typConnection)

            txtMaximumQtyType.CentralHandler = _typConnection.chlHandler
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the last-updated tooltip, clearing its entries before disposing it.
    ''' </summary>
    Private Sub frmPricing_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try

            _ttpLastUpdated.RemoveAll()
            _ttpLastUpdated.Dispose()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. Text boxes and menus are set up first. Default intervals are read before
    ''' any date handler can use them. The grid and visibility are reset, then the form starts as
    ''' SaveAsNew with dates disabled. Only after that is an existing header or preset code loaded,
    ''' and finally the header's table types are synchronised.
    ''' </summary>
    Private Sub frmPricing_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            InitialiseTextBoxes()
            InitialiseMenus()
            ' Defaults are read from the "PRICING" set. Val turns a missing or non-numeric value
            ' into 0.
            _typDefaultValueVar = New DBStructure.clsDefaultValueVar(_typConnection, "PRICING")
            ' These interval IDs are compared in dtpEffectiveDate_ValueChanged against the Day,
            ' Week, Month and Year interval IDs to choose how end and review dates are derived.
            _lReviewDate_IntervalID = Val(_typDefaultValueVar.GetValue("REVIEW_DATE_INTERVAL", DBStructure.clsDefaultValueVar.EnumReturnValue.ID))
            _lEndDate_IntervalID = Val(_typDefaultValueVar.GetValue("END_DATE_INTERVAL", DBStructure.clsDefaultValueVar.EnumReturnValue.ID))

            ' Number of interval units to add, for example 1 with a Month interval or 2 with a
            ' Week interval.
            _iReviewDate_IntervalValue = Val(_typDefaultValueVar.GetValue("REVIEW_DATE_VALUE", DBStructure.clsDefaultValueVar.EnumReturnValue.ID))
            _iEndDate_IntervalValue = Val(_typDefaultValueVar.GetValue("END_DATE_VALUE", DBStructure.clsDefaultValueVar.EnumReturnValue.ID))

            ' Builds the quantity break grid before any pricing code is chosen;
            ' txtPricingCode_ID_Changed makes the same call again after a code is picked.
            clsPricingQuantityBreak.SetGrid(grdQtyBreak, 0, _typPricing, _bShowQtyToCol, _typConnection)
            ShowHideObject()
            ' A fresh form saves as a new record. Dates stay disabled until a pricing code ID
            ' above 0 is chosen.
            SetSaveMode(EnumSaveMode.SaveAsNew)
            EnableDisableDate(False)
            txtPricingCode.Focus()
            ' The last-updated label starts hidden.
            lblLastUpdated.Visible = False
            ' Only Edit mode copies the supplied header onto the form. In entry mode the boxes
            ' stay empty.
            If _eMode = ICS_Enums.enumFormOpeningMode.Edit Then
                LoadPricingHeaderToForm()
            End If

            ' A preset code fills the code box and checks "retain", then hides the code controls
            ' so the user cannot pick another code.
            If _lPricingCodeID > 0 Then
                With txtPricingCode
                    .ID = _lPricingCodeID
                    .PopulateDetails(0)
                End With
                chkRetainPricingCode.Checked = True
                ShowHidePricingCode(False)
            End If
            ' If a saved header exists (ID > 0) and the pricing object has a first table type, the
            ' twelve table type IDs are compared. If any slot differs, all twelve are copied from
            ' the pricing object onto the header and the header is saved. For example, header
            ' types 5,0,... against pricing types 5,7,... differ in slot 2, so every slot is
            ' overwritten and Update_PricingHeader runs.
            Dim typPricingCache As cls_PricingHeader
            typPricingCache = _typPricing.Pricing
            ' And, not AndAlso, so both IDs are always read.
            If _typPricingHeader.ID > 0 And typPricingCache.PricingTableTypeID_1 > 0 Then
                If _typPricingHeader.PricingTableTypeID_1 <> typPricingCache.PricingTableTypeID_1 Or _
               _typPricingHeader.PricingTableTypeID_2 <> typPricingCache.PricingTableTypeID_2 Or _
               _typPricingHeader.PricingTableTypeID_3 <> typPricingCache.PricingTableTypeID_3 Or _
               _typPricingHeader.PricingTableTypeID_4 <> typPricingCache.PricingTableTypeID_4 Or _
               _typPricingHeader.PricingTableTypeID_5 <> typPricingCache.PricingTableTypeID_5 Or _
               _typPricingHeader.PricingTableTypeID_6 <> typPricingCache.PricingTableTypeID_6 Or _
               _typPricingHeader.PricingTableTypeID_7 <> typPricingCache.PricingTableTypeID_7 Or _
               _typPricingHeader.PricingTableTypeID_8 <> typPricingCache.PricingTableTypeID_8 Or _
               _typPricingHeader.PricingTableTypeID_9 <> typPricingCache.PricingTableTypeID_9 Or _
               _typPricingHeader.PricingTableTypeID_10 <> typPricingCache.PricingTableTypeID_10 Or _
               _typPricingHeader.PricingTableTypeID_11 <> typPricingCache.PricingTableTypeID_11 Or _
               _typPricingHeader.PricingTableTypeID_12 <> typPricingCache.PricingTableTypeID_12 Then

                    _typPricingHeader.PricingTableTypeID_1 = typPricingCache.PricingTableTypeID_1
                    _typPricingHeader.PricingTableTypeID_2 = typPricingCache.PricingTableTypeID_2
                    _typPricingHeader.PricingTableTypeID_3 = typPricingCache.PricingTableTypeID_3
                    _typPricingHeader.PricingTableTypeID_4 = typPricingCache.PricingTableTypeID_4
                    _typPricingHeader.PricingTableTypeID_5 = typPricingCache.PricingTableTypeID_5
                    _typPricingHeader.PricingTableTypeID_6 = typPricingCache.PricingTableTypeID_6
                    _typPricingHeader.PricingTableTypeID_7 = typPricingCache.PricingTableTypeID_7
                    _typPricingHeader.PricingTableTypeID_8 = typPricingCache.PricingTableTypeID_8
                    _typPricingHeader.PricingTableTypeID_9 = typPricingCache.PricingTableTypeID_9
                    _typPricingHeader.PricingTableTypeID_10 = typPricingCache.PricingTableTypeID_10
                    _typPricingHeader.PricingTableTypeID_11 = typPricingCache.PricingTableTypeID_11
                    _typPricingHeader.PricingTableTypeID_12 = typPricingCache.PricingTableTypeID_12

                    ' Writes the corrected header straight to the database during load, before the
                    ' user saves anything.
                    clsPricing.Update_PricingHeader(_typPricingHeader, True, _typConnection)
                End If
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Procedures..."
    ''' <summary>
    ''' Shows or hides the four pricing code controls as a group, so they are never partly visible.
    ''' </summary>
    Private Sub ShowHidePricingCode(ByVal bVisible As Boolean)
        Try
            chkRetainPricingCode.Visible = bVisible
            lblPricingCode.Visible = bVisible
            txtPricingCode.Visible = bVisible
            btnBrowsePricingCode.Visible = bVisible
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the header onto the form. Each lookup gets its ID and then PopulateDetails(0) to show
    ''' the matching description, the pricing code first and then tables 1 to 12. Next the
    ''' effective, end and review dates are set, and finally RateSearch(False) runs on the loaded
    ''' values.
    ''' </summary>
    Private Sub LoadPricingHeaderToForm()
        Try
            With _typPricingHeader
                txtPricingCode.ID = .PricingCodeID
                txtPricingCode.PopulateDetails(0)
                txtPricingTable_1.ID = .PricingTableID_1
                txtPricingTable_1.PopulateDetails(0)
                txtPricingTable_2.ID = .PricingTableID_2
                txtPricingTable_2.PopulateDetails(0)
                txtPricingTable_3.ID = .PricingTableID_3
                txtPricingTable_3.PopulateDetails(0)
                txtPricingTable_4.ID = .PricingTableID_4
                txtPricingTable_4.PopulateDetails(0)
                txtPricingTable_5.ID = .PricingTableID_5
                txtPricingTable_5.PopulateDetails(0)
                txtPricingTable_6.ID = .PricingTableID_6
                txtPricingTable_6.PopulateDetails(0)
                txtPricingTable_7.ID = .PricingTableID_7
                txtPricingTable_7.PopulateDetails(0)
                txtPricingTable_8.ID = .PricingTableID_8
                txtPricingTable_8.PopulateDetails(0)
                txtPricingTable_9.ID = .PricingTableID_9
                txtPricingTable_9.PopulateDetails(0)
                txtPricingTable_10.ID = .PricingTableID_10
                txtPricingTable_10.PopulateDetails(0)
                txtPricingTable_11.ID = .PricingTableID_11
                txtPricingTable_11.PopulateDetails(0)
                txtPricingTable_12.ID = .PricingTableID_12
                txtPricingTable_12.PopulateDetails(0)

                ' SetCalendarDate is used for every date instead of assigning Value directly.
                Call gcmlFunction.SetCalendarDate(dtpEffectiveDate, .PricingEffectiveDate.EffectiveDate)
                ' For codes whose PricingCodeInfo.FlagField3 is 1, a real stored end date (year
                ' above 1, meaning not the empty minimum date) is shown one day earlier. A stored
                ' end on the first of a month therefore appears as the last day of the previous
                ' month. Year 1 is passed through unchanged.
                If _typPricing.PricingCodeInfo.FlagField3 = 1 AndAlso .PricingEffectiveDate.EndDate.Year > 1 Then
                    Call gcmlFunction.SetCalendarDate(dtpEndDate, .PricingEffectiveDate.EndDate.AddDays(-1))
                Else
                    Call gcmlFunction.SetCalendarDate(dtpEndDate, .PricingEffectiveDate.EndDate)
                End If
                Call gcmlFunction.SetCalendarDate(dtpReviewDate, .PricingEffectiveDate.ReviewDate)


            End With
            RateSearch(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Ignored while _bIsLoading is True. Returning to the original effective date switches to
    ''' Save. Any other date clears the effective-date record ID and switches to SaveAsNew. End and
    ''' review dates that the user has not checked are then derived from the new effective date
    ''' using the intervals read in Load.
    ''' </summary>
    Private Sub dtpEffectiveDate_ValueChanged(sender As System.Object, e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            If _bIsLoading = False Then
                If dtpEffectiveDate.Value = _dteOrgEffectiveDate Then
                    SetSaveMode(EnumSaveMode.Save)
                Else
                    ' An ID of 0 marks the effective-date record as new, matching the SaveAsNew
                    ' mode set next.
                    _typPricing.Pricing.PricingEffectiveDate.ID = 0
                    SetSaveMode(EnumSaveMode.SaveAsNew)

                End If
                ' Only an unchecked end date is recomputed, so a date the user chose by checking
                ' the box is kept.
                If Not dtpEndDate.Checked Then
                    Select Case _lEndDate_IntervalID
                        ' Interval IDs are looked up on every change. When _lEndDate_IntervalID
                        ' matches none of the four, the end date keeps its value but is still
                        ' unchecked below.
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Day, _typConnection, ManageParameters.ReturnTypes.ID))
                            ' The Day interval adds N days with no one-day subtraction. With N =
                            ' 3, the end is three days after the effective date.
                            dtpEndDate.Value = dtpEffectiveDate.Value.AddDays(_iEndDate_IntervalValue)
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Week, _typConnection, ManageParameters.ReturnTypes.ID))
                            ' Week, Month and Year end one day before the next period starts. With
                            ' N = 1 month, an effective date on the 1st gives an end date on the
                            ' last day of that month.
                            dtpEndDate.Value = dtpEffectiveDate.Value.AddDays(7 * _iEndDate_IntervalValue).AddDays(-1)
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Month, _typConnection, ManageParameters.ReturnTypes.ID))
                            dtpEndDate.Value = dtpEffectiveDate.Value.AddMonths(_iEndDate_IntervalValue).AddDays(-1)
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Year, _typConnection, ManageParameters.ReturnTypes.ID))
                            dtpEndDate.Value = dtpEffectiveDate.Value.AddYears(_iEndDate_IntervalValue).AddDays(-1)
                    End Select
                    ' Checked is reset to False so the derived end date still counts as unchosen
                    ' and is recomputed on the next effective-date change. When the value actually
                    ' changes, setting it also raises dtpEndDate_ValueChanged, whose comparison
                    ' with the original end date decides the final save mode.
                    dtpEndDate.Checked = False
                End If

                ' Review date follows the same rules as the end date, using the review interval ID
                ' and value.
                If Not dtpReviewDate.Checked Then
                    Select Case _lReviewDate_IntervalID
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Day, _typConnection, ManageParameters.ReturnTypes.ID))
                            dtpReviewDate.Value = dtpEffectiveDate.Value.AddDays(_iReviewDate_IntervalValue)
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Week, _typConnection, ManageParameters.ReturnTypes.ID))
                            dtpReviewDate.Value = dtpEffectiveDate.Value.AddDays(7 * _iReviewDate_IntervalValue).AddDays(-1)
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Month, _typConnection, ManageParameters.ReturnTypes.ID))
                            dtpReviewDate.Value = dtpEffectiveDate.Value.AddMonths(_iReviewDate_IntervalValue).AddDays(-1)
                        Case Val(DBStructure.clsIntervalVar.GetValue(DBStructure.EnumIntervalType.Year, _typConnection, ManageParameters.ReturnTypes.ID))
                            dtpReviewDate.Value = dtpEffectiveDate.Value.AddYears(_iReviewDate_IntervalValue).AddDays(-1)
                    End Select
                    ' Kept unchecked so later effective-date changes keep recomputing the review
                    ' date.
                    dtpReviewDate.Checked = False
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Same rule as the effective date. The original end date means Save; any other end date clears
    ''' the effective-date record ID and forces SaveAsNew. Nothing happens while _bIsLoading is
    ''' True.
    ''' </summary>
    Private Sub dtpEndDate_ValueChanged(sender As System.Object, e As System.EventArgs) Handles dtpEndDate.ValueChanged
        Try
            If _bIsLoading = False Then
                If dtpEndDate.Value = _dteOrgEndDate Then
                    SetSaveMode(EnumSaveMode.Save)
                Else
                    _typPricing.Pricing.PricingEffectiveDate.ID = 0
                    SetSaveMode(EnumSaveMode.SaveAsNew)
                End If
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Events..."
    ''' <summary>
    ''' A new pricing code starts a new record. The fields are cleared, the code's PRICING_CODE
    ''' parameter is loaded, and the effective-date ID, fixed value and minimum value are zeroed.
    ''' Then the grid, visibility and form are rebuilt for the new code.
    ''' </summary>
    Private Sub txtPricingCode_ID_Changed(sender As Object, e As System.EventArgs) Handles txtPricingCode.ID_Changed
        Try
            With _typPricing
                ClearFields(True)
                .PricingCodeInfo = DBStructure.clsParamVar.GetClass(_typConnection, "PRICING_CODE", txtPricingCode.ID, False)
                ' Zeroing these stops a previous code's effective-date record or values from
                ' carrying over to the new code.
                .Pricing.PricingEffectiveDate.ID = 0
                .Pricing.PricingEffectiveDate.FixedValue = 0
                .Pricing.PricingEffectiveDate.MinimumValue = 0
            End With
            clsPricingQuantityBreak.SetGrid(grdQtyBreak, 0, _typPricing, _bShowQtyToCol, _typConnection)
            ShowHideObject()

            ' Runs after the grid and visibility are rebuilt, so the loaded values go into
            ' controls already shaped for the new code.
            LoadPricingToForm(_typPricing)
            SetSaveMode(EnumSaveMode.SaveAsNew)
            ' Dates are enabled only when a code is selected (ID > 0). Clearing the code disables
            ' them again.
            EnableDisableDate((txtPricingCode.ID > 0))
            ' Unchecking the effective date leaves it marked as not yet chosen for the new code.
            dtpEffectiveDate.Checked = False

            ' These four flags are recomputed after the form is loaded, so they reflect the newly
            ' chosen code's configuration.
            _bPricingCodeHasSubcontractorZone = DoesCodeHaveSubcontractorZones()

            _bPricingCodeHasProductAndUOM = DoesCodeHaveProductAndUOM()

            _bPricingCodeHasTotalCubicRange = DoesCodeHaveTotalCubicRange()

            _bPricingCodeHasTotalItemRange = DoesCodeHaveTotalItemRange()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Shared handler for all twelve pricing table boxes. It does nothing while loading. Otherwise
    ''' any table change forces SaveAsNew and refreshes the subcontractor zone, total cubic range
    ''' and total item range filters.
    ''' </summary>
    Private Sub txtPricingTable_Changed(sender As Object, e As System.EventArgs) Handles txtPricingTable_1.ID_Changed,
        txtPricingTable_2.ID_Changed, txtPricingTable_3.ID_Changed, txtPricingTable_4.ID_Changed, txtPricingTable_5.ID_Changed,
        txtPricingTable_6.ID_Changed, txtPricingTable_7.ID_Changed, txtPricingTable_8.ID_Changed, txtPricingTable_9.ID_Changed,
        txtPricingTable_10.ID_Changed, txtPricingTable_11.ID_Changed, txtPricingTable_12.ID_Changed
        Try
            If _bIsLoading = True Then Exit Sub
            ' The sender is always one of the twelve advanced text boxes listed in the Handles
            ' clause, which is what makes this cast hold.
            Dim typTextBox As ICS_DX_Controls.ICS_DX_Textbox_Advanced = sender
            SetSaveMode(EnumSaveMode.SaveAsNew)
            SetSubcontractorZoneFilter()
            SetTotalCubicRangeFilter()
            SetTotalItemRangeFilter()

            ' The product and unit-of-measure filter is refreshed only for the box whose name ends
            ' with _iProductFieldNum. With a value of 3, a change in txtPricingTable_3 refreshes
            ' it.
            If typTextBox.Name.EndsWith(_iProductFieldNum.ToString) Then
                SetProductUOMFilter()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the pricing code lookup, passing True to LookupCode.
    ''' </summary>
    Private Sub btnBrowsePricingCode_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowsePricingCode.Click
        Try
            txtPricingCode.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each table button opens the lookup of its own box. The twelve handlers differ only in which
    ''' box they use.
    ''' </summary>
    Private Sub btnPricingTable_1_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_1.Click
        Try
            txtPricingTable_1.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_2_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_2.Click
        Try
            txtPricingTable_2.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_3_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_3.Click
        Try
            txtPricingTable_3.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_4_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_4.Click
        Try
            txtPricingTable_4.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_5_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_5.Click
        Try
            txtPricingTable_5.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_6_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_6.Click
        Try
            txtPricingTable_6.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_7_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_7.Click
        Try
            txtPricingTable_7.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_8_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_8.Click
        Try
            txtPricingTable_8.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_9_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_9.Click
        Try
            txtPricingTable_9.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_10_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_10.Click
        Try
            txtPricingTable_10.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_11_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_11.Click
        Try
            txtPricingTable_11.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPricingTable_12_Click(sender As System.Object, e As System.EventArgs) Handles btnPricingTable_12.Click
        Try
            txtPricingTable_12.LookupCode(True)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to BrowseEffectiveDate. Errors from it are reported under this handler's name.
    ''' </summary>
    Private Sub btnBrowseEffectiveDate_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseEffectiveDate.Click
        Try
            BrowseEffectiveDate()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
End Namespace
