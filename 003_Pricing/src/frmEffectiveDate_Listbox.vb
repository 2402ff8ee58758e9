' Shows the effective-date rows for one pricing header in a grid and lets the user pick one with
' the Select button, a double-click or the Enter key. Loading the form queries the rows with
' whatever PricingInfo holds at that moment, so the caller sets it before showing the form. A pick
' stores the row's dates and ID, sets Selected and closes the form, and Exit clears Selected and
' closes. The caller reads these properties after the form closes. Every handler reports
' exceptions through the connection's error handler and then returns instead of rethrowing.
Namespace Pricing
Public Class frmEffectiveDate_Listbox
    'Private variables
    Private _typPricingInfo As cls_PricingHeader    'holds pricing header info
    ''' <summary>
    ''' True only after SelectPricing accepts a row, and False after Exit; closing the form any
    ''' other way leaves the earlier value, which starts as False.
    ''' </summary>
    Private _bSelected As Boolean                   'holds whether something was selected
    Private _dteSelectedDate As Date                'holds value of selected date
    Private _dteSelectedEndDate As Date             'holds value of selected end date
    ''' <summary>
    ''' Stays 0 until a row is picked.
    ''' </summary>
    Private _lSelectedID As Long = 0                'holds id of selected record
    ''' <summary>
    ''' Supplies the data connection, the error handler used by every catch block and the language
    ''' formats for the grid.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars
    Private _ePricingType As enumPricingType      'holds the pricing type

    'Constructor builds a new form
    Public Sub New(typConnection As DBStructure.clsConnectionVars)
        MyBase.New()

        ' Stored before InitializeComponent so it is already there if sizing the form in that call
        ' raises Resize, whose handler uses it.
        _typConnection = typConnection
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property PricingInfo() As cls_PricingHeader
        Get
            PricingInfo = _typPricingInfo
        End Get
        Set(Value As cls_PricingHeader)
            _typPricingInfo = Value
        End Set
    End Property

    Public Property Selected() As Boolean
        Get
            Selected = _bSelected
        End Get
        Set(Value As Boolean)
            _bSelected = Value
        End Set
    End Property

    Public Property SelectedDate() As Date
        Get
            SelectedDate = _dteSelectedDate
        End Get
        Set(Value As Date)
            _dteSelectedDate = Value
        End Set
    End Property

    Public Property SelectedEndDate() As Date
        Get
            SelectedEndDate = _dteSelectedEndDate
        End Get
        Set(Value As Date)
            _dteSelectedEndDate = Value
        End Set
    End Property

    Public Property SelectedID() As Long
        Get
            SelectedID = _lSelectedID
        End Get
        Set(Value As Long)
            _lSelectedID = Value
        End Set
    End Property

    Public Property PricingType() As enumPricingType
        Get
            PricingType = _ePricingType
        End Get
        Set(Value As enumPricingType)
            _ePricingType = Value
        End Set
    End Property

    '******************************************************************************
    'Deals with the event when the Exit button is clicked
    '******************************************************************************
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            ' Cleared explicitly so a cancel after an earlier pick still shows as no selection.
            _bSelected = False
            Me.Close()
        Catch excError As Exception
            ' Only reports the error; the form stays open.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    '******************************************************************************
    'Deals with the event when the Select button is clicked
    '******************************************************************************
    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Try
            Call SelectPricing()
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    '******************************************************************************
    'Deals with loading the form
    '******************************************************************************
    Private Sub frmEffectiveDate_Listbox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Call LoadEffectiveDate()
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    '******************************************************************************
    'Deals with the resize of the form
    '******************************************************************************
    Private Sub frmEffectiveDate_Listbox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' Resize fires many times, so the style is built only once; without this check each
            ' resize would add another style for the same table.
            If grdEffectiveDate.TableStyles.Count < 1 Then
                Call SetTableStyle(grdEffectiveDate)
            End If
            Call gcmlFunction.ResizeGrid(grdEffectiveDate, 2, 100)
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    '******************************************************************************
    'Selects the current pricing row and saves it for the breakdown form
    '******************************************************************************
    Private Sub SelectPricing()
        Try
            With grdEffectiveDate
                ' A negative index means there is no current row, for example when the grid is
                ' empty; nothing changes and the form stays open.
                If .CurrentRowIndex < 0 Then
                    Exit Sub
                End If
                ' Column 0 is DateFrom because of the order in SetTableStyle, so rows without a
                ' date there are ignored and the form stays open.
                If IsDate(.Item(.CurrentRowIndex, 0)) Then
                    ' The fields are read by column name rather than position. They are assigned
                    ' before the flag, so a conversion failure here leaves Selected unchanged and
                    ' the form open.
                    _dteSelectedDate = .Item(.CurrentRowIndex, .ColIndex("DateFrom"))
                    _dteSelectedEndDate = .Item(.CurrentRowIndex, .ColIndex("DateTo"))
                    _lSelectedID = .Item(.CurrentRowIndex, .ColIndex("ID"))
                    _bSelected = True
                    ' Closed only after the flag and values are set, so the caller reads a
                    ' complete selection.
                    Me.Close()
                End If
            End With
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    '******************************************************************************
    'Loads the data into the grid
    '******************************************************************************
    Private Sub LoadEffectiveDate()
        Try
            With grdEffectiveDate


                ' The grid binds to whatever GetPricingEffectiveDate returns for the current
                ' header and connection.
                grdEffectiveDate.DataSource = clsPricingEffectiveDate.GetPricingEffectiveDate(_typPricingInfo, _typConnection)
                ' This must match the table style's MappingName "Table", or the custom column
                ' styles are not applied.
                grdEffectiveDate.DataMember = "Table"

            End With
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    '******************************************************************************
    'This sets the style of the grid
    '******************************************************************************
    Friend Sub SetTableStyle(ByVal grdGrid As ICSGrid.XtraDBGrid)
        Try
            Dim tabUsage As New System.Windows.Forms.DataGridTableStyle
            Dim DateFrom As New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim DateTo As New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim QtyBreak As New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim UnitValue As New ICSGrid.DataGridNoActiveCellColumn_SelectRow
            Dim colActive As New ICSGrid.DataGridBoolSelectFullRow
            Dim lngID As New ICSGrid.DataGridNoActiveCellColumn_SelectRow

            Call gcmlFunction.SetGridCol(DateFrom, "DateFrom", "Date From", 90, HorizontalAlignment.Center, "", 1)
            Call gcmlFunction.SetGridCol(DateTo, "DateTo", "Date To", 90, HorizontalAlignment.Center, "", 1)
            Call gcmlFunction.SetGridCol(QtyBreak, "QtyBreak", "Qty Break", 90, HorizontalAlignment.Center, "", 1)
            Call gcmlFunction.SetGridCol(UnitValue, "UnitValue", "Value", 90, HorizontalAlignment.Right, "", 1)
            ' The Value column uses the two-decimal format from the current language settings.
            UnitValue.Format = _typConnection.chlHandler.Language.Formats("DecimalTwo")
            Call gcmlFunction.SetGridCol(colActive, "Active", "Active", 45, HorizontalAlignment.Center, "", 1)
            ' Active is held as 0 or 1; a null shows as 0 (unticked) rather than an undetermined
            ' state.
            colActive.AllowNull = False
            colActive.NullValue = 0
            colActive.FalseValue = 0
            colActive.TrueValue = 1
            ' A width of 0 hides the ID, while SelectPricing can still read it by name.
            Call gcmlFunction.SetGridCol(lngID, "ID", "", 0, HorizontalAlignment.Left, "", 1)

            tabUsage.MappingName = "Table"
            tabUsage.RowHeadersVisible = False
            ' Sorting is allowed, and SelectPricing reads from the current row as displayed.
            tabUsage.AllowSorting = True

            'Add  the above cols to the table style
            With tabUsage
                ' The order of adding sets the column order, and DateFrom must stay first for the
                ' IsDate check in SelectPricing.
                .GridColumnStyles.Add(DateFrom)
                .GridColumnStyles.Add(DateTo)
                .GridColumnStyles.Add(QtyBreak)
                .GridColumnStyles.Add(UnitValue)

                .GridColumnStyles.Add(colActive)
                .GridColumnStyles.Add(lngID)

            End With
            grdGrid.TableStyles.Add(tabUsage)
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' A double-click on the grid makes the same pick as the Select button.
    ''' </summary>
    Private Sub grdEffectiveDate_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdEffectiveDate.DoubleClick
        Try
            Call SelectPricing()
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub

    Private Sub grdEffectiveDate_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdEffectiveDate.KeyDown
        Try
            ' Only Enter triggers a pick; other keys pass through to normal grid navigation.
            If e.KeyCode = Windows.Forms.Keys.Enter Then
                Call SelectPricing()
            End If
        Catch excError As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, vbCritical)
            Exit Sub
        End Try
    End Sub


End Class
End Namespace
