' Builds and manages a set of tabbed rate grids for one main pricing code and, when asked, its
' associated extra-charge pricing codes, together with their right-click actions, spreadsheet
' exports and printed price lists. A caller first sets the properties (pricing code, main
' criteria, customer group, effective date, the include and retain flags, TabControl and
' OwnerForm), then calls GetAllGridsRelatedToPricingCode, which sets each code's search rules,
' creates a tab and grid per code through SpawnNewTabGrid, and loads it through PopulateGridData.
' Each grid is paired with its pricing code in _lstGrids, and its view layout is kept in
' _lstGridState under the pricing code ID, so ClearTabs, RefreshGrid and a later reload can save
' and restore it. Printing needs InitialisePrinting first, which loads the XML page templates and
' reorders the grids; PrintPriceList or PrintPriceListToFile then build page strings through
' SetPrintingPages, SetPrintingPage, BuildHeaderFromGrid and BuildLineFromGrid.
Imports DBStructure.clsCommonFunctions
Imports DBConnector
Imports Pricing
Imports ICSGrid
Imports System.IO


Namespace Pricing
''' <summary>
''' Holds all the state shared by the grid, menu, export and print members below; the caller owns
''' the TabControl and OwnerForm, while the grids, cached fonts and view-state helpers are created
''' and released here.
''' </summary>
Public Class clsManagePrintRates
    Implements IDisposable

    Private _lPricingCodeID As Long
    Private _typConnection As DBStructure.clsConnectionVars
    Private _xtabControl As DevExpress.XtraTab.XtraTabControl
    ''' <summary>
    ''' One entry per spawned tab, in spawn order until InitialisePrinting reorders it; the
    ''' FindPricingCodeToGrid overloads and the print routines all walk this list, and the grids are
    ''' matched by reference rather than by ID.
    ''' </summary>
    Private _lstGrids As New List(Of clsPricingCodeToGrid)
    ''' <summary>
    ''' Keyed by pricing code ID, not by grid, and never cleared by ClearTabs, so a grid spawned
    ''' again for the same code gets the layout saved from the previous one; only Dispose empties
    ''' it.
    ''' </summary>
    Private _lstGridState As New Dictionary(Of Long, DBStructure.clsXtraGridRefreshHelper)
    ''' <summary>
    ''' Serves as the search date in DoesDebtorHaveRates and as the date printed after "Prices at"
    ''' in the page header.
    ''' </summary>
    Private _dtEffectiveDate As Date
    Private _bRetainMainCriteria As Boolean
    Private _bRetainEffectiveDate As Boolean
    Private _bRetainQtyTo As Boolean
    Private _bIncludeNonSpecific As Boolean
    ''' <summary>
    ''' Zero means no specific main criteria: searches then omit or widen the main table, principal
    ''' lookup is skipped, and the printed header shows "All" instead of a code and description.
    ''' </summary>
    Private _lMainCriteriaID As Long
    Private _sMainCriteriaCode As String
    Private _sMainCriteriaDesc As String
    Private _OwnerForm As Form
    Private _typMainCode As Pricing.clsNewPricingCodeVariables
    Private _bIncludeAssociatedPricingCode As Boolean
    ''' <summary>
    ''' Starts True; when set False, PopulateGridData adds IncludeInactive so inactive rows are
    ''' loaded and then drawn struck through by AnyGrid_RowStyle.
    ''' </summary>
    Private _bActiveOnly As Boolean = True
    ''' <summary>
    ''' Zero means no customer group filter; a non-zero value switches
    ''' GetAllGridsRelatedToPricingCode into its criteria branch even when MainCriteriaID is zero.
    ''' </summary>
    Private _lCustomerGroupID As Long
    ''' <summary>
    ''' Background for cells whose criteria table row is inactive; SetLegend uses the same colour so
    ''' the legend matches the grid.
    ''' </summary>
    Private _colInactiveCriteria As Color = Color.LightGray
    ''' <summary>
    ''' Cache of bold strike-through fonts keyed by "font name|size"; the fonts are created and
    ''' owned here, and Dispose releases each one.
    ''' </summary>
    Private _dicInactiveFonts As New Dictionary(Of String, Font)
    ''' <summary>
    ''' Re-raised from every interactive grid's RowClick, with the grid view as sender, so one
    ''' subscription on this class covers all tabs.
    ''' </summary>
    Public Event GridRowClicked As EventHandler(Of DevExpress.XtraGrid.Views.Grid.RowClickEventArgs)
    ''' <summary>
    ''' These five flags record which columns ShowHideColumnsBeforeExport had to reveal, so
    ''' ShowHideColumnsAfterExport hides only those and leaves columns the user already showed as
    ''' they were.
    ''' </summary>
    Private _bEffDateColShown As Boolean = False
    Private _bRevDateColShown As Boolean = False
    Private _bEndDateColShown As Boolean = False
    Private _bMaxQtyTypeColShown As Boolean = False
    Private _bMaxQtyColShown As Boolean = False

    Private disposedValue As Boolean
    ''' <summary>
    ''' Print templates keyed by upper-cased CODE, filled by GetPrintFormats; a missing key reads
    ''' back as Nothing from the Hashtable.
    ''' </summary>
    Private _hstXMLFormat As New Hashtable
    ''' <summary>
    ''' Template heights under the same keys as _hstXMLFormat; the PRN_PAGE_HEADER and
    ''' PRN_MAIN_CRITERIA_INFO heights set where each page body starts.
    ''' </summary>
    Private _hstXMLHeight As New Hashtable
    ''' <summary>
    ''' Height left for rows on each page, computed by InitialisePrinting; it stays zero until then,
    ''' so any row would overflow the page test in BuildLineFromGrid.
    ''' </summary>
    Private _iPageHeight As Integer
    ''' <summary>
    ''' Subtracted once from the page height in InitialisePrinting as a bottom allowance.
    ''' </summary>
    Private _iPageMarginsY As Integer = 12
    ''' <summary>
    ''' Height of one printed data row; a code header uses four of these and a single-value summary
    ''' line uses two, and iTop advances by the same amounts.
    ''' </summary>
    Private _iLineHeight As Integer = 6

    ''' <summary>
    ''' Only stores the connection; every member reports errors through its chlHandler and reads its
    ''' database and parameter objects, so it must be supplied before anything else is called.
    ''' </summary>
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "******Properties******"

    ''' <summary>
    ''' Zero makes GetAllGridsRelatedToPricingCode and DoesDebtorHaveRates return False without
    ''' loading anything.
    ''' </summary>
    Public Property PricingCodeID() As Long
        Get
            Return _lPricingCodeID
        End Get
        Set(ByVal value As Long)
            _lPricingCodeID = value
        End Set
    End Property

    Public Property MainCriteriaID() As Long
        Get
            Return _lMainCriteriaID
        End Get
        Set(ByVal value As Long)
            _lMainCriteriaID = value
        End Set
    End Property

    ''' <summary>
    ''' Printed in the main criteria block only when MainCriteriaID is non-zero; it is HTML-encoded
    ''' before substitution.
    ''' </summary>
    Public Property MainCriteriaCode() As String
        Get
            Return _sMainCriteriaCode
        End Get
        Set(ByVal value As String)
            _sMainCriteriaCode = value
        End Set
    End Property

    Public Property MainCriteriaDesc() As String
        Get
            Return _sMainCriteriaDesc
        End Get
        Set(ByVal value As String)
            _sMainCriteriaDesc = value
        End Set
    End Property

    Public Property EffectiveDate() As Date
        Get
            Return _dtEffectiveDate
        End Get
        Set(ByVal value As Date)
            _dtEffectiveDate = value
        End Set
    End Property

    ''' <summary>
    ''' When this or OwnerForm is Nothing, SpawnNewTabGrid still builds and loads grids but does not
    ''' add their tabs, wire row events or add menus, and the parameterless FindPricingCodeToGrid
    ''' returns Nothing.
    ''' </summary>
    Public Property TabControl() As DevExpress.XtraTab.XtraTabControl
        Get
            Return _xtabControl
        End Get
        Set(ByVal value As DevExpress.XtraTab.XtraTabControl)
            _xtabControl = value
        End Set
    End Property

    ''' <summary>
    ''' Also used to show the wait cursor; when Nothing, PopulateGridData gives each grid its own
    ''' BindingContext so data can load without a shown form.
    ''' </summary>
    Public Property OwnerForm() As Form
        Get
            Return _OwnerForm
        End Get
        Set(ByVal value As Form)
            _OwnerForm = value
        End Set
    End Property

    ''' <summary>
    ''' When False and a main criteria or customer group is given, the main table type is passed as
    ''' the exclusion to GetGridColumnInfo, so its columns are left out of every grid.
    ''' </summary>
    Public Property RetainMainCriteria() As Boolean
        Get
            Return _bRetainMainCriteria
        End Get
        Set(ByVal value As Boolean)
            _bRetainMainCriteria = value
        End Set
    End Property

    ''' <summary>
    ''' Adds IncludeEffectiveDate to the grid contents flags in PopulateGridData.
    ''' </summary>
    Public Property RetainEffectiveDate() As Boolean
        Get
            Return _bRetainEffectiveDate
        End Get
        Set(ByVal value As Boolean)
            _bRetainEffectiveDate = value
        End Set
    End Property

    ''' <summary>
    ''' Adds IncludeQtyToDisplay to the grid contents flags in PopulateGridData.
    ''' </summary>
    Public Property RetainQtyTo() As Boolean
        Get
            Return _bRetainQtyTo
        End Get
        Set(ByVal value As Boolean)
            _bRetainQtyTo = value
        End Set
    End Property

    ''' <summary>
    ''' Widens criteria searches to also match zero (blank) criteria where the pricing code allows
    ''' blanks, and is passed on when loading associated codes and in DoesDebtorHaveRates.
    ''' </summary>
    Public Property IncludeNonSpecific() As Boolean
        Get
            Return _bIncludeNonSpecific
        End Get
        Set(ByVal value As Boolean)
            _bIncludeNonSpecific = value
        End Set
    End Property

    ''' <summary>
    ''' When False, GetAllGridsRelatedToPricingCode stops after the main code's tab.
    ''' </summary>
    Public Property IncludeAssociatedPricingCode() As Boolean
        Get
            Return _bIncludeAssociatedPricingCode
        End Get
        Set(ByVal value As Boolean)
            _bIncludeAssociatedPricingCode = value
        End Set
    End Property

    ''' <summary>
    ''' Overwritten by GetAllGridsRelatedToPricingCode, SetMainPricingCriteria and
    ''' DoesDebtorHaveRates, so a value set here lasts only until one of those runs; InitializeMenus
    ''' and mEditPrice_Click read its MainPricingType.
    ''' </summary>
    Public Property MainPricingCode() As Pricing.clsNewPricingCodeVariables
        Get
            Return _typMainCode
        End Get
        Set(ByVal value As Pricing.clsNewPricingCodeVariables)
            _typMainCode = value
        End Set
    End Property

    Public Property ActiveOnly() As Boolean
        Get
            Return _bActiveOnly
        End Get
        Set(ByVal value As Boolean)
            _bActiveOnly = value
        End Set
    End Property

    Public Property CustomerGroupID() As Long
        Get
            Return _lCustomerGroupID
        End Get
        Set(ByVal value As Long)
            _lCustomerGroupID = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' For each grid, the view is bound to its saved-state helper and its layout saved before the
    ''' grid is disposed, so the layout survives for the next spawn of the same pricing code; then
    ''' the list and all tab pages are cleared.
    ''' </summary>
    Public Sub ClearTabs()
        Try
            If _lstGrids IsNot Nothing Then
                For Each typCodeToGrid As clsPricingCodeToGrid In _lstGrids
                    ' Grids whose code ID has no helper are disposed without saving; a helper
                    ' always exists for grids made by SpawnNewTabGrid.
                    If _lstGridState.Keys.Contains(typCodeToGrid.PricingCode.prmPricingCode.ID) Then
                        With _lstGridState(typCodeToGrid.PricingCode.prmPricingCode.ID)
                            .GridView = typCodeToGrid.Grid.MainView
                            .SaveViewInfo()
                        End With
                    End If
                    typCodeToGrid.Grid.Dispose()
                Next
                _lstGrids.Clear()
            End If

            ' Tab pages are cleared after their grids are disposed, so no page is left holding a
            ' live grid.
            If TabControl IsNot Nothing Then TabControl.TabPages.Clear()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one tab page, grid and view for a pricing code and registers the pairing in
    ''' _lstGrids; the grid object exists before the Try, so it is returned even if a later step
    ''' fails and is reported.
    ''' </summary>
    Private Function SpawnNewTabGrid(ByRef typPricingCodeVar As clsNewPricingCodeVariables) As ICSGrid.XtraDBGrid
        Dim grdNewGrid As New ICSGrid.XtraDBGrid
        Try
            Dim xtpNewTab As New DevExpress.XtraTab.XtraTabPage
            Dim gdvView As New ICSGrid.XtraDBGridView

            Dim typCodeToGrid As New clsPricingCodeToGrid

            ' The tab shows the code's description, which ExportToCSV and ExportToXls reuse as the
            ' default file name, and the tooltip shows the code.
            xtpNewTab.Text = typPricingCodeVar.prmPricingCode.Description
            xtpNewTab.Tooltip = typPricingCodeVar.prmPricingCode.Code
            ' The page is parented to the grid in every case, but added to the tab control only in
            ' the interactive case; otherwise the grid lives on a detached page for printing or
            ' checks.
            If TabControl IsNot Nothing And OwnerForm IsNot Nothing Then TabControl.TabPages.Add(xtpNewTab)

            grdNewGrid.Parent = xtpNewTab

            ' Grouping is turned off and multi-row selection enabled so the menu actions can work
            ' on several rows at once.
            gdvView.OptionsCustomization.AllowGroup = False
            gdvView.OptionsView.ShowGroupPanel = False
            gdvView.OptionsSelection.MultiSelect = True
            gdvView.OptionsSelection.MultiSelectMode = DevExpress.XtraGrid.Views.Grid.GridMultiSelectMode.RowSelect

            grdNewGrid.ViewCollection.Add(gdvView)
            grdNewGrid.MainView = gdvView

            ' Row events, styling and the context menu are only attached when grids are shown on a
            ' form.
            If TabControl IsNot Nothing And OwnerForm IsNot Nothing Then

                AddHandler gdvView.RowClick, AddressOf AnyGrid_RowClicked
                AddHandler gdvView.MouseDown, AddressOf AnyGrid_MouseDown
                AddHandler gdvView.RowStyle, AddressOf AnyGrid_RowStyle
                AddHandler gdvView.RowCellStyle, AddressOf AnyGrid_RowCellStyle

                Call InitializeMenus(grdNewGrid)
            End If

            grdNewGrid.Dock = DockStyle.Fill
            ' The Tag holds the pricing code ID so RefreshGrid can find this grid's saved state in
            ' _lstGridState.
            grdNewGrid.Tag = typPricingCodeVar.prmPricingCode.ID

            typCodeToGrid.Grid = grdNewGrid
            typCodeToGrid.PricingCode = typPricingCodeVar

            _lstGrids.Add(typCodeToGrid)

            ' The helper is created only for the first grid of a given code ID and tracks rows by
            ' the PricingEffectiveDateID column; later spawns reuse it, and PopulateGridData
            ' rebinds it to the new view.
            If Not _lstGridState.Keys.Contains(typPricingCodeVar.prmPricingCode.ID) Then
                Dim saveGridHandler As New DBStructure.clsXtraGridRefreshHelper(_typConnection, gdvView, "PricingEffectiveDateID")
                _lstGridState.Add(typPricingCodeVar.prmPricingCode.ID, saveGridHandler)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return grdNewGrid
    End Function

    ''' <summary>
    ''' Every branch adds the same captions and menu names (mnuPricing_Edit, mnuDash1,
    ''' mnuPricing_Active, mnuPricing_Inactive and so on), which AnyGrid_MouseDown relies on when
    ''' toggling visibility; the branches differ only in the type-specific key strings passed for
    ''' the edit item and separators.
    ''' </summary>
    Private Sub InitializeMenus(ByRef grdNewGrid As ICSGrid.XtraDBGrid)
        Try
            Select Case _typMainCode.MainPricingType
                Case enumPricingType.WMS_Pricing
                    grdNewGrid.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuWMSPricing_Edit", True, AddressOf mEditPrice_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash1", "mnuPricingCode_Activate", True, "mnuWMSPricing_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Make Active", "mnuPricing_Active", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Active_Click, False, "", False)
                    grdNewGrid.AddNewMenu("Make Inactive", "mnuPricing_Inactive", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Inactive_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash2", "mnuPricingCode_Delete", True, "mnuWMSPricing_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, AddressOf mnuPricing_Delete_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash3", "", True, "mnuWMSPricing_Edit", False, False, "", False)
                Case enumPricingType.TMS_Costing
                    grdNewGrid.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnucosting_Edit", True, AddressOf mEditPrice_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash1", "mnuPricingCode_Activate", True, "mnuCosting_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Make Active", "mnuPricing_Active", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Active_Click, False, "", False)
                    grdNewGrid.AddNewMenu("Make Inactive", "mnuPricing_Inactive", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Inactive_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash2", "mnuPricingCode_Delete", True, "mnuCosting_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, AddressOf mnuPricing_Delete_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash3", "", True, "mnuCosting_Edit", False, False, "", False)
                Case enumPricingType.WMS_Costing
                    grdNewGrid.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuWMSCosting_Edit", True, AddressOf mEditPrice_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash1", "mnuPricingCode_Activate", True, "mnuWMSCosting_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Make Active", "mnuPricing_Active", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Active_Click, False, "", False)
                    grdNewGrid.AddNewMenu("Make Inactive", "mnuPricing_Inactive", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Inactive_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash2", "mnuPricingCode_Delete", True, "mnuWMSCosting_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, AddressOf mnuPricing_Delete_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash3", "", True, "mnuWMSCosting_Edit", False, False, "", False)
                Case Else
                    grdNewGrid.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuPricing_Edit", True, AddressOf mEditPrice_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash1", "mnuPricingCode_Activate", True, "mnuPricing_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Make Active", "mnuPricing_Active", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Active_Click, False, "", False)
                    grdNewGrid.AddNewMenu("Make Inactive", "mnuPricing_Inactive", "mnuPricingCode_Activate", True, AddressOf mnuPricing_Inactive_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash2", "mnuPricingCode_Delete", True, "mnuPricing_Edit", False, False, "", False)
                    grdNewGrid.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, AddressOf mnuPricing_Delete_Click, False, "", False)
                    grdNewGrid.AddNewMenu("-", "mnuDash3", "", True, "mnuPricing_Edit", False, False, "", False)

            End Select

            ' Refresh is added after the Select, so every pricing type gets it.
            grdNewGrid.AddNewMenu("Refresh grid data", "mnuRefresh", "", True, AddressOf mnuRefreshGrid_Click, False, "", False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#Region "******Control Events******"

    ''' <summary>
    ''' Resolves the grid from three kinds of sender: a menu item, through its owning
    ''' ContextMenuStrip's SourceControl; a grid view, through its GridControl; or the grid itself.
    ''' Any other sender returns Nothing.
    ''' </summary>
    Private Function GetGridFromMenuItem(ByRef sender As Object) As ICSGrid.XtraDBGrid
        Dim grdGrid As ICSGrid.XtraDBGrid = Nothing
        Try
            If TypeOf sender Is ToolStripMenuItem Then
                grdGrid = CType(CType(DirectCast(sender, ToolStripMenuItem).Owner, ContextMenuStrip).SourceControl, XtraDBGrid)
            ElseIf TypeOf sender Is ICSGrid.XtraDBGridView Then
                grdGrid = CType(CType(sender, ICSGrid.XtraDBGridView).GridControl, XtraDBGrid)
            ElseIf TypeOf sender Is ICSGrid.XtraDBGrid Then
                grdGrid = CType(sender, ICSGrid.XtraDBGrid)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return grdGrid
    End Function

    ''' <summary>
    ''' On a right click inside a row, the clicked row joins the selection (an existing
    ''' multi-selection that already includes it is kept), then the edit, separator and
    ''' active/inactive items are hidden and re-shown to suit the selection.
    ''' </summary>
    Private Sub AnyGrid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Try
            'auto select the row that has been right-clicked
            If e.Button = MouseButtons.Right Then
                Dim grdGrid As ICSGrid.XtraDBGrid = GetGridFromMenuItem(sender)
                Dim gdvView As ICSGrid.XtraDBGridView = grdGrid.DefaultView
                Dim hiRowInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = gdvView.CalcHitInfo(e.X, e.Y)

                If hiRowInfo.InRow Then
                    If Not gdvView.IsRowSelected(hiRowInfo.RowHandle) Then
                        gdvView.ClearSelection()
                        gdvView.SelectRow(hiRowInfo.RowHandle)
                    End If

                    grdGrid.SetMenuVisible("mnuPricing_Edit", False)
                    grdGrid.SetMenuVisible("mnuDash1", False)
                    grdGrid.SetMenuVisible("mnuPricing_Active", False)
                    grdGrid.SetMenuVisible("mnuPricing_Inactive", False)

                    Dim intList() As Integer
                    ' Example: three rows selected, two with Active 1 and one with Active 0, shows
                    ' both Make Inactive and Make Active and keeps Edit hidden, since editing
                    ' works on one row only.
                    If gdvView.GetSelectedRows().Count > 1 Then

                        'when one or more rows are selected in the grid, it toggles between active / inactive
                        'showing show make active option if one or more of the selected rows are inactive
                        'showing show make inactive option if one or more of the selected rows are active
                        intList = gdvView.GetSelectedRows()
                        For Each sngItem As Integer In intList
                            If gdvView.GetRowCellValue(sngItem, "Active") = 1 Then
                                grdGrid.SetMenuVisible("mnuPricing_Inactive", True)
                            Else
                                grdGrid.SetMenuVisible("mnuPricing_Active", True)
                            End If
                        Next
                    Else
                        ' Example: a single selected row with Active 1 shows Edit Pricing and Make
                        ' Inactive; with Active 0 it shows Edit Pricing and Make Active.
                        grdGrid.SetMenuVisible("mnuPricing_Edit", True)
                        grdGrid.SetMenuVisible("mnuDash1", True)
                        'When one row in the grid is clicked, display a single option to make the record active
                        'or inactive depending on its current status 
                        If gdvView.GetRowCellValue(hiRowInfo.RowHandle, "Active") = 1 Then
                            'call make pricing record inactive...
                            grdGrid.SetMenuVisible("mnuPricing_Inactive", True)
                        Else
                            'call make pricing record active...
                            grdGrid.SetMenuVisible("mnuPricing_Active", True)
                        End If

                    End If

                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub AnyGrid_RowClicked(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Grid.RowClickEventArgs)
        Try
            ' The original sender (the grid view) is passed through, so subscribers can map it
            ' back with FindPricingCodeToGrid(view).
            RaiseEvent GridRowClicked(sender, e)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a bold strike-through font of the same family and size; the cache stops style
    ''' events, which fire for every painted row and cell, from creating a new font each time.
    ''' Example key: "Tahoma|8.25". The base font's own style is not part of the key.
    ''' </summary>
    Private Function GetInactiveFont(ByVal fntBase As Font) As Font
        Dim sKey As String = fntBase.Name & "|" & fntBase.Size.ToString
        If Not _dicInactiveFonts.ContainsKey(sKey) Then _dicInactiveFonts(sKey) = New Font(fntBase.Name, fntBase.Size, FontStyle.Bold Or FontStyle.Strikeout)
        Return _dicInactiveFonts(sKey)
    End Function

    ''' <summary>
    ''' Strikes through the whole row when its Active column is 0; negative row handles, which are
    ''' not data rows, are skipped before any cell is read.
    ''' </summary>
    Private Sub AnyGrid_RowStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowStyleEventArgs)
        Try
            Dim gdvView As ICSGrid.XtraDBGridView = sender
            Dim blnGridActive As Boolean = True

            If e.RowHandle < 0 Then Exit Sub

            FindPricingCodeToGrid(gdvView)

            If gdvView.GetRowCellValue(e.RowHandle, "Active") = 0 Then blnGridActive = False

            If blnGridActive = False Then e.Appearance.Font = GetInactiveFont(e.Appearance.Font)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Greys out a single cell when its criteria table's own row is inactive: it finds the first
    ''' code table whose SQL columns include this cell's field, then reads that table's alias
    ''' followed by "Active". Columns that belong to no table are left as they are.
    ''' </summary>
    Private Sub AnyGrid_RowCellStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowCellStyleEventArgs)
        Try
            Dim gdvView As ICSGrid.XtraDBGridView = sender

            If e.RowHandle < 0 Then Exit Sub

            Dim typCodeToGrid As clsPricingCodeToGrid = Me.FindPricingCodeToGrid(gdvView)
            Dim blnGridActive As Boolean = True
            Dim blnColumnInTable As Boolean = False

            ' Example: a column owned by a table whose alias-plus-Active field holds 0 gets the
            ' inactive font and the _colInactiveCriteria background, while amount columns outside
            ' any table stay normal.
            For Each table As clsNewPricingCodeVariables.clsPricingTable In typCodeToGrid.PricingCode.lstCodeTables
                For Each col As clsNewPricingCodeVariables.clsTableSQLInfo In table.SQLColumns
                    If col.GridInfo.DBFieldName = e.Column.FieldName Then
                        blnColumnInTable = True
                        ' This Exit For leaves only the inner column loop; the outer loop then
                        ' checks the flag.
                        Exit For
                    End If
                Next
                ' Both branches end the outer loop, so only the first table that owns the column
                ' is ever tested.
                If blnColumnInTable Then
                    Dim sActiveFieldName As String = table.GetAlias & "Active"
                    If gdvView.GetRowCellValue(e.RowHandle, sActiveFieldName) = 0 Then
                        blnGridActive = False
                        Exit For
                    Else
                        Exit For
                    End If

                End If
            Next

            If blnGridActive = False Then
                e.Appearance.Font = GetInactiveFont(e.Appearance.Font)
                e.Appearance.BackColor = _colInactiveCriteria
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the entry for the selected tab by taking the page's first control as the grid, which
    ''' holds because SpawnNewTabGrid parents exactly one grid to each page; returns Nothing when
    ''' there is no tab control, no selected page or an empty page.
    ''' </summary>
    Public Function FindPricingCodeToGrid() As clsPricingCodeToGrid
        Dim typCodeToGrid As clsPricingCodeToGrid = Nothing
        Try
            If TabControl Is Nothing Then Exit Try
            If TabControl.SelectedTabPage Is Nothing Then Exit Try
            If TabControl.SelectedTabPage.Controls.Count = 0 Then Exit Try

            Dim grc As ICSGrid.XtraDBGrid = TabControl.SelectedTabPage.Controls(0)
            If grc Is Nothing Then Exit Try

            ' Matching is by object identity, so a grid from an earlier ClearTabs never matches a
            ' current entry.
            For Each clsGrids As clsPricingCodeToGrid In _lstGrids
                If clsGrids.Grid Is grc Then typCodeToGrid = clsGrids

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCodeToGrid
    End Function

    ''' <summary>
    ''' Looks up the entry that holds this exact grid instance; returns Nothing when the grid is not
    ''' registered.
    ''' </summary>
    Public Function FindPricingCodeToGrid(ByVal grdGrid As ICSGrid.XtraDBGrid) As clsPricingCodeToGrid
        Dim typCodeToGrid As clsPricingCodeToGrid = Nothing
        Try

            For Each clsGrids As clsPricingCodeToGrid In _lstGrids
                If clsGrids.Grid Is grdGrid Then typCodeToGrid = clsGrids
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCodeToGrid
    End Function

    ''' <summary>
    ''' Matches through the view's GridControl, which lets the style handlers, whose sender is the
    ''' view, reach the pricing code's tables.
    ''' </summary>
    Public Function FindPricingCodeToGrid(ByVal gdvView As ICSGrid.XtraDBGridView) As clsPricingCodeToGrid
        Dim typCodeToGrid As clsPricingCodeToGrid = Nothing
        Try

            For Each clsGrids As clsPricingCodeToGrid In _lstGrids
                If clsGrids.Grid Is gdvView.GridControl Then typCodeToGrid = clsGrids
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCodeToGrid
    End Function

    ''' <summary>
    ''' Opens the edit form for the focused row: the row is mapped to its position in the bound
    ''' DataView, its PricingEffectiveDateID and PricingHeaderID are read, the header is loaded with
    ''' that effective date attached, and the form matching the main pricing type is shown in edit
    ''' mode.
    ''' </summary>
    Private Sub mEditPrice_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim grdGrid As ICSGrid.XtraDBGrid = GetGridFromMenuItem(sender)
            Dim gdvView As ICSGrid.XtraDBGridView = grdGrid.DefaultView
            Dim myDataView As DataView = grdGrid.DataSource
            Dim lDataRowIndex = gdvView.GetDataSourceRowIndex(gdvView.FocusedRowHandle)
            ' A negative index means the focused row is not a data row, so nothing opens; the
            ' Finally still resets the cursor.
            If lDataRowIndex < 0 Then Exit Sub
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.WaitCursor

            Dim lPricingEffectiveDateID As Long = myDataView(lDataRowIndex)("PricingEffectiveDateID")
            Dim typPricingHeader As cls_PricingHeader = clsPricing.GetPricingHeader(myDataView(lDataRowIndex)("PricingHeaderID"), _typConnection)
            typPricingHeader.PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate(lPricingEffectiveDateID, _typConnection)

            Dim frmPricing As frmPricing
            ' TMS_Pricing and any other type share the same form key.
            Select Case _typMainCode.MainPricingType
                Case enumPricingType.WMS_Pricing
                    frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuWMSPricing_Edit", False)
                Case enumPricingType.WMS_Costing
                    frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuWMSCosting_Edit", False)
                Case enumPricingType.TMS_Costing
                    frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuCosting_Edit", False)
                Case enumPricingType.TMS_Pricing
                    frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnupricing_edit", False)
                Case Else
                    frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnupricing_edit", False)
            End Select


            ' The form is set up and shown only when GetMenuForm returns one.
            If Not IsNothing(frmPricing) Then
                frmPricing.PricingType = _typMainCode.MainPricingType
                frmPricing.Mode = ICS_Enums.enumFormOpeningMode.Edit
                frmPricing.PricingHeader = typPricingHeader
                frmPricing.Show()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Collects the selected rows into a Hashtable keyed by PricingEffectiveDateID, so rows sharing
    ''' an ID count once, and the later row's header wins. The count is passed to the confirmation
    ''' message, which defaults to No; the grid is refreshed only after a Yes and a successful
    ''' update.
    ''' </summary>
    Private Sub mnuPricing_Active_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim grdGrid As ICSGrid.XtraDBGrid = GetGridFromMenuItem(sender)
            Dim gdvView As ICSGrid.XtraDBGridView = grdGrid.DefaultView

            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.WaitCursor

            Dim hsPricingHeaderIDs As New Hashtable
            Dim lPricingEffectiveDateID As Long
            For Each sngSelRow As Integer In gdvView.GetSelectedRows()
                Dim typPricingHeader As New cls_PricingHeader
                lPricingEffectiveDateID = gdvView.GetRowCellValue(sngSelRow, "PricingEffectiveDateID")

                typPricingHeader.PricingCodeID = gdvView.GetRowCellValue(sngSelRow, "PricingCodeID")
                typPricingHeader.ID = gdvView.GetRowCellValue(sngSelRow, "PricingHeaderID")
                typPricingHeader.PricingEffectiveDate.EffectiveDate = gdvView.GetRowCellValue(sngSelRow, "EffectiveDate")

                ' Each header carries only the code ID, header ID and effective date read from the
                ' grid, which is what is handed to PricingMarkActive.
                hsPricingHeaderIDs(lPricingEffectiveDateID) = typPricingHeader

            Next

            ' Example: five selected rows spanning four distinct effective-date IDs ask to
            ' activate 4 entries.
            If _typConnection.chlHandler.MLMsg_Handler("frmBulkPricing_6", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, hsPricingHeaderIDs.Count) = MsgBoxResult.Yes Then
                If clsPricing.PricingMarkActive(_typConnection, hsPricingHeaderIDs, True) Then

                    Call RefreshGrid(grdGrid)
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors mnuPricing_Active_Click with its own message key and False for PricingMarkActive, so
    ''' the same de-duplication by PricingEffectiveDateID applies.
    ''' </summary>
    Private Sub mnuPricing_Inactive_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim grdGrid As ICSGrid.XtraDBGrid = GetGridFromMenuItem(sender)
            Dim gdvView As ICSGrid.XtraDBGridView = grdGrid.DefaultView

            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.WaitCursor

            Dim hsPricingHeaderIDs As New Hashtable
            Dim lPricingEffectiveDateID As Long
            For Each sngSelRow As Integer In gdvView.GetSelectedRows()
                Dim typPricingHeader As New cls_PricingHeader
                lPricingEffectiveDateID = gdvView.GetRowCellValue(sngSelRow, "PricingEffectiveDateID")

                typPricingHeader.PricingCodeID = gdvView.GetRowCellValue(sngSelRow, "PricingCodeID")
                typPricingHeader.ID = gdvView.GetRowCellValue(sngSelRow, "PricingHeaderID")
                typPricingHeader.PricingEffectiveDate.EffectiveDate = gdvView.GetRowCellValue(sngSelRow, "EffectiveDate")

                hsPricingHeaderIDs(lPricingEffectiveDateID) = typPricingHeader

            Next

            If _typConnection.chlHandler.MLMsg_Handler("frmBulkPricing_7", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, hsPricingHeaderIDs.Count) = MsgBoxResult.Yes Then
                If clsPricing.PricingMarkActive(_typConnection, hsPricingHeaderIDs, False) Then
                    Call RefreshGrid(grdGrid)
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the active/inactive actions, the Hashtable values here are the effective-date IDs
    ''' themselves, not header objects; duplicates still collapse under the same key.
    ''' </summary>
    Private Sub mnuPricing_Delete_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try

            Dim grdGrid As ICSGrid.XtraDBGrid = GetGridFromMenuItem(sender)
            Dim gdvView As ICSGrid.XtraDBGridView = grdGrid.DefaultView

            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.WaitCursor

            Dim hsPricingHeaderIDs As New Hashtable
            Dim lPricingEffectiveDateID As Long
            For Each sngSelRow As Integer In gdvView.GetSelectedRows()
                lPricingEffectiveDateID = gdvView.GetRowCellValue(sngSelRow, "PricingEffectiveDateID")
                hsPricingHeaderIDs(lPricingEffectiveDateID) = lPricingEffectiveDateID

            Next

            If _typConnection.chlHandler.MLMsg_Handler("frmBulkPricing_3", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, hsPricingHeaderIDs.Count) = MsgBoxResult.Yes Then
                If clsPricing.DeletePricing(_typConnection, hsPricingHeaderIDs) Then
                    Call RefreshGrid(grdGrid)
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Reloads only the grid the menu was opened on, keeping its layout through RefreshGrid.
    ''' </summary>
    Private Sub mnuRefreshGrid_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim grdGrid As ICSGrid.XtraDBGrid = GetGridFromMenuItem(sender)
            Call RefreshGrid(grdGrid)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Does nothing when no tab is selected or the selected page holds no registered grid.
    ''' </summary>
    Public Sub RefreshSelectedGrid()
        Try
            Dim typSelectedCodeToGrid As clsPricingCodeToGrid = FindPricingCodeToGrid()
            If Not typSelectedCodeToGrid Is Nothing Then RefreshGrid(typSelectedCodeToGrid.Grid)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads one grid while keeping its layout: the saved-state helper is found through the
    ''' pricing code ID in the grid's Tag, its view info saved, the data re-queried, then the view
    ''' info restored. A Tag with no entry makes the Dictionary indexer throw KeyNotFoundException,
    ''' which is reported through the handler.
    ''' </summary>
    Private Sub RefreshGrid(ByRef grdSource As ICSGrid.XtraDBGrid)
        Try
            Dim lGridTag As Long = grdSource.Tag
            If grdSource Is Nothing Then Exit Sub

            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.WaitCursor
            Dim grdState As DBStructure.clsXtraGridRefreshHelper = _lstGridState(lGridTag)
            If grdState IsNot Nothing Then
                grdState.SaveViewInfo()
            End If
            grdSource.RefreshData(False)
            If grdState IsNot Nothing Then grdState.LoadViewInfo()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Replaces MainPricingCode with a fresh load of PricingCodeID and returns quietly when nothing
    ''' or no tables come back.
    ''' </summary>
    Public Sub SetMainPricingCriteria()
        Try
            _typMainCode = clsPricingCode.GetPricingCodeVars(PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            If _typMainCode Is Nothing Then Exit Sub
            If _typMainCode.lstCodeTables Is Nothing Then Exit Sub

            Dim lTableCount As Integer = _typMainCode.lstCodeTables.Count
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Ties the legend button to the first grid and lists two entries: a white bold strike-through
    ''' entry for inactive rows, matching AnyGrid_RowStyle, and a grey one for inactive criteria
    ''' cells, matching AnyGrid_RowCellStyle. It does nothing before any grid exists.
    ''' </summary>
    Public Sub SetLegend(ByVal btnLegendControl As ICSGrid.LegendButton)
        Try
            If btnLegendControl Is Nothing Then Exit Sub
            If _lstGrids Is Nothing OrElse _lstGrids.Count = 0 Then Exit Sub
            btnLegendControl.LegendGrid = _lstGrids.FirstOrDefault().Grid
            btnLegendControl.ManualLegendItems.Clear()
            btnLegendControl.ManualLegendItems.Add(New LegendItem(Color.White, "Inactive pricing entries", "", FontStyle.Strikeout Or FontStyle.Bold, Color.Black))

            btnLegendControl.ManualLegendItems.Add(New LegendItem(_colInactiveCriteria, "Inactive Criteria", "", FontStyle.Strikeout Or FontStyle.Bold, Color.Black))

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the main code's grid loads and, if associated codes are wanted, every
    ''' associated grid loads too; it stops at the first grid that fails to populate, leaving tabs
    ''' already made in place.
    ''' </summary>
    Public Function GetAllGridsRelatedToPricingCode() As Boolean

        Dim blnAllGridsRetrieved As Boolean = False
        Try
            Dim lstPricingCodes As New List(Of clsNewPricingCodeVariables)
            Dim typPricingSearch As New cls_PricingSearch
            Dim grdNewTab As New ICSGrid.XtraDBGrid
            Dim eMainPricingTableType As enumPricingTableType = enumPricingTableType.Debtor
            Dim eExcludeTableType As enumPricingTableType = Nothing
            Dim lPrincipalID As Long

            ' A zero pricing code returns False with no tab made.
            If PricingCodeID = 0 Then Exit Try

            _typMainCode = clsPricingCode.GetPricingCodeVars(PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            ' A code with no tables returns False, since the first table sets the main criteria
            ' type.
            If _typMainCode.lstCodeTables Is Nothing OrElse _typMainCode.lstCodeTables.Count = 0 Then Exit Try

            ' The first code table decides which table type the main criteria ID refers to; Debtor
            ' is only the starting value.
            eMainPricingTableType = _typMainCode.lstCodeTables.First.TableTypeEnum
            ' A principal is only looked up for debtor-based codes with a specific debtor;
            ' otherwise lPrincipalID stays 0.
            If eMainPricingTableType = enumPricingTableType.Debtor AndAlso MainCriteriaID > 0 Then
                lPrincipalID = DBStructure.clsPrincipal.GetPrincipalID(MainCriteriaID, _typConnection)
            End If

            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.WaitCursor
            ' Every table is first omitted from the search; the calls below opt back in only the
            ' main, principal and customer group tables.
            _typMainCode.SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)

            ' With neither a main criteria nor a customer group, the main and principal tables
            ' stay omitted so every rate is listed, and no table's columns are excluded.
            If MainCriteriaID = 0 And _lCustomerGroupID = 0 Then
                _typMainCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                _typMainCode.SetPricingTableID(enumPricingTableType.Principal, lPrincipalID, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                eExcludeTableType = Nothing
            Else
                ' And binds the flag to the whole bracket, and AndAlso binds tighter than OrElse.
                ' Example: IncludeNonSpecific True, main table not allowing blanks, principal
                ' found and allowing blanks gives SearchAlsoForZero for both tables.
                If IncludeNonSpecific And (_typMainCode.AllowBlanks(eMainPricingTableType) OrElse lPrincipalID > 0 AndAlso _typMainCode.AllowBlanks(enumPricingTableType.Principal)) Then
                    'we will have to include non specific results
                    _typMainCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
                    _typMainCode.SetPricingTableID(enumPricingTableType.Principal, lPrincipalID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
                Else
                    'we will have to exclude non specific results
                    _typMainCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.SearchOnlyWhenNonZero)
                    _typMainCode.SetPricingTableID(enumPricingTableType.Principal, lPrincipalID, clsPricingEffectiveDate.EnumSearchSettings.SearchOnlyWhenNonZero)
                End If
                ' When the main criteria columns are not retained, the main table type is excluded
                ' from the grid columns.
                If RetainMainCriteria Then
                    eExcludeTableType = Nothing
                Else
                    eExcludeTableType = eMainPricingTableType
                End If
            End If

            ' Customer group is searched including zero when non-specific rows are wanted or a
            ' main criteria is set; otherwise it must always match _lCustomerGroupID.
            If IncludeNonSpecific Or MainCriteriaID > 0 Then
                _typMainCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _lCustomerGroupID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
            Else
                _typMainCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _lCustomerGroupID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlways)
            End If


            typPricingSearch.SearchQuantity = 1
            ' The effective date and search quantity are copied into the search object before the
            ' SQL is built from it.
            _typMainCode.AssignToPricingSearch(typPricingSearch, EffectiveDate, Nothing)
            grdNewTab = SpawnNewTabGrid(_typMainCode)

            ' If the main grid fails to load, the method returns False and no associated codes are
            ' loaded.
            If Not PopulateGridData(grdNewTab, _typMainCode, typPricingSearch, eExcludeTableType) Then Exit Try
            '"Searching for recursive codes uses BillingHead QtyTo as the criteria
            '"So eventually we will have to pass it as a parameter
            '"However currently, we are always passing billing head qty to as 1
            '"So if all rounding is consistent, so and it all works as expected
            '"there are no further issues to consider. 

            If Not IncludeAssociatedPricingCode Then
                blnAllGridsRetrieved = True
                Exit Try
            End If

            ' Associated extra-charge codes are loaded for the same date, criteria and
            ' non-specific flag, and ordered by description so their tabs follow the main tab
            ' alphabetically.
            lstPricingCodes = _typMainCode.LoadAllExtraChargePricingCodes(EffectiveDate, MainCriteriaID, IncludeNonSpecific)
            For Each typPriceCode As clsNewPricingCodeVariables In lstPricingCodes.OrderBy(Function(x) x.DescribePricingCode).ToList
                Dim grdNewPriceCodeTab As New ICSGrid.XtraDBGrid
                Dim typPriceCodeSearch As New cls_PricingSearch
                ' Same setup as the main code, with these differences: in the include branch a
                ' zero customer group is always searched, and the customer group rule below is
                ' applied only when a group is given.
                typPriceCode.SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)

                If MainCriteriaID = 0 And _lCustomerGroupID = 0 Then
                    typPriceCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                    typPriceCode.SetPricingTableID(enumPricingTableType.Principal, lPrincipalID, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                Else
                    If IncludeNonSpecific And (typPriceCode.AllowBlanks(eMainPricingTableType) OrElse lPrincipalID > 0 AndAlso typPriceCode.AllowBlanks(enumPricingTableType.Principal)) Then
                        'we will have to include non specific results
                        typPriceCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
                        typPriceCode.SetPricingTableID(enumPricingTableType.Principal, lPrincipalID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
                        If _lCustomerGroupID = 0 Then
                            typPriceCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _lCustomerGroupID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlways)
                        End If
                    Else
                        'we will have to exclude non specific results
                        typPriceCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.SearchOnlyWhenNonZero)
                        typPriceCode.SetPricingTableID(enumPricingTableType.Principal, lPrincipalID, clsPricingEffectiveDate.EnumSearchSettings.SearchOnlyWhenNonZero)
                    End If
                End If
                ' Example: group 12, no main criteria and IncludeNonSpecific False asks for
                ' SearchAlways on the group; if the code rejects that setting, the main table is
                ' also set to SearchAlways with ID 0.
                If _lCustomerGroupID > 0 Then
                    If IncludeNonSpecific Or MainCriteriaID > 0 Then
                        typPriceCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _lCustomerGroupID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
                    Else
                        If typPriceCode.SetPricingTableID(enumPricingTableType.CustomerGroup, _lCustomerGroupID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlways) = False Then
                            If MainCriteriaID = 0 Then
                                'If we are recursing from a principal and the pricing code is based on the debtor table we may well expect to eventually find
                                'rates for EDI (Which will currently fail because we will be looking for a principal based 'EDI debtor'
                                typPriceCode.SetPricingTableID(eMainPricingTableType, MainCriteriaID, clsPricingEffectiveDate.EnumSearchSettings.SearchAlways)
                            End If
                        End If
                        'ALSO, if we are really searching for a debtor specific code then blank customer group cannot be 'always searched'
                    End If
                End If

                ' Each associated code gets its own search object, so its SearchQuantity is not
                ' the 1 set on the main search.
                typPriceCode.AssignToPricingSearch(typPriceCodeSearch, EffectiveDate, Nothing)
                grdNewPriceCodeTab = SpawnNewTabGrid(typPriceCode)

                ' The main code's exclusion also applies to every associated grid, so all tabs
                ' drop the same table's columns.
                If Not PopulateGridData(grdNewPriceCodeTab, typPriceCode, typPriceCodeSearch, eExcludeTableType) Then Exit Try
            Next

            blnAllGridsRetrieved = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If OwnerForm IsNot Nothing Then OwnerForm.Cursor = Cursors.Default
        End Try
        Return blnAllGridsRetrieved
    End Function

    ''' <summary>
    ''' Builds the grid's contents flags, asks the pricing code for SQL and column info, initialises
    ''' the grid and loads it, then restores any saved layout; returns True only after the data
    ''' loads. Example: RetainEffectiveDate True and ActiveOnly False adds IncludeEffectiveDate and
    ''' IncludeInactive to the four base flags.
    ''' </summary>
    Private Function PopulateGridData(ByRef grdXtraGrid As ICSGrid.XtraDBGrid, ByRef typPriceCode As clsNewPricingCodeVariables, ByRef typPricingSearch As cls_PricingSearch, ByVal eExcludeTableTypeEnum As enumPricingTableType)
        Dim blnDataPopulated As Boolean = False
        Try
            Dim sPricingCodeSQL As String = String.Empty
            Dim eGridContents As clsNewPricingCodeVariables.eGridContents = clsNewPricingCodeVariables.eGridContents.Default
            Dim grdState As DBStructure.clsXtraGridRefreshHelper = Nothing

            eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.IncludeCriteria
            eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.IncludeAmounts
            eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.UseCombinedQtyFrom
            If typPriceCode.IsHideMinimumValue Then
                eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.HideMinimumValue
            End If

            If RetainEffectiveDate Then eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.IncludeEffectiveDate
            If RetainQtyTo Then eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.IncludeQtyToDisplay
            If Not ActiveOnly Then eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.IncludeInactive

            ' The saved-state helper is rebound to this grid's view before loading, so
            ' LoadViewInfo afterwards applies to the new grid and not a disposed one.
            If _lstGridState.Keys.Contains(typPriceCode.prmPricingCode.ID) Then
                grdState = _lstGridState(typPriceCode.prmPricingCode.ID)
                grdState.GridView = grdXtraGrid.MainView
            End If
            sPricingCodeSQL = typPriceCode.GetSQL_PricingCode(typPricingSearch, eGridContents)
            ' Empty SQL returns False and leaves the grid uninitialised, which stops
            ' GetAllGridsRelatedToPricingCode.
            If sPricingCodeSQL = String.Empty Then Exit Try

            'Sets the SQL string and grid column information
            grdXtraGrid.SQL_Statement = sPricingCodeSQL
            ' Columns of the excluded table type are dropped, and auto-filling is turned off so
            ' only this column list is used.
            grdXtraGrid.GridColumnInfo = typPriceCode.GetGridColumnInfo(eExcludeTableTypeEnum, eGridContents, 0)
            grdXtraGrid.AutoFillGridColumnInfo = False
            grdXtraGrid.ParamName = ""
            grdXtraGrid.InitialiseGrid("TestGrid", _typConnection.dbcConnector, _typConnection.chlHandler)

            ' A control that is not on a form has no inherited BindingContext in WinForms, so one
            ' is supplied and the grid forced to initialise before binding data off-screen.
            If OwnerForm Is Nothing Then
                grdXtraGrid.BindingContext = New System.Windows.Forms.BindingContext
                grdXtraGrid.ForceInitialize()
            End If

            grdXtraGrid.RefreshData(False)
            If grdState IsNot Nothing Then
                grdState.GridView = grdXtraGrid.MainView
                grdState.LoadViewInfo()
            End If
            blnDataPopulated = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnDataPopulated
    End Function

    ''' <summary>
    ''' True only when the column exists, has a positive width and is marked Visible; a missing
    ''' column gives False instead of an error.
    ''' </summary>
    Public Function IsColumnVisible(ByVal gdvView As ICSGrid.XtraDBGridView, ByVal sColumnName As String) As Boolean
        Try
            If gdvView.Columns(sColumnName) Is Nothing Then
                Return False
            ElseIf gdvView.Columns(sColumnName).Width > 0 And gdvView.Columns(sColumnName).Visible = True Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prepares the grid for export: the raw QtyFrom/QtyTo columns replace their description
    ''' columns, and the date and maximum-quantity columns are revealed if hidden, with a flag set
    ''' for each one revealed.
    ''' </summary>
    Private Sub ShowHideColumnsBeforeExport(ByVal typCodeToGrid As clsPricingCodeToGrid)
        Try
            If typCodeToGrid Is Nothing Then Exit Sub
            MakeColumnVisible(typCodeToGrid.Grid.MainView, "QtyTo", _typConnection, 0)
            MakeColumnVisible(typCodeToGrid.Grid.MainView, "QtyFrom", _typConnection, 0)
            HideColumn(typCodeToGrid.Grid.MainView, "QtyToDesc", _typConnection)
            HideColumn(typCodeToGrid.Grid.MainView, "QtyFromDesc", _typConnection)
            ' Flags are cleared first so a failed earlier export cannot make
            ' ShowHideColumnsAfterExport hide a column the user had shown.
            _bEffDateColShown = False
            _bRevDateColShown = False
            _bEndDateColShown = False
            _bMaxQtyTypeColShown = False
            _bMaxQtyColShown = False

            If Not IsColumnVisible(typCodeToGrid.Grid.MainView, "EffectiveDate") Then
                _bEffDateColShown = True
                MakeColumnVisible(typCodeToGrid.Grid.MainView, "EffectiveDate", _typConnection, 0)
            End If
            If Not IsColumnVisible(typCodeToGrid.Grid.MainView, "ReviewDate") Then
                _bRevDateColShown = True
                MakeColumnVisible(typCodeToGrid.Grid.MainView, "ReviewDate", _typConnection, 0)
            End If
            If Not IsColumnVisible(typCodeToGrid.Grid.MainView, "EndDate") Then
                _bEndDateColShown = True
                MakeColumnVisible(typCodeToGrid.Grid.MainView, "EndDate", _typConnection, 0)
            End If
            If Not IsColumnVisible(typCodeToGrid.Grid.MainView, "MaximumQty") Then
                _bMaxQtyColShown = True
                MakeColumnVisible(typCodeToGrid.Grid.MainView, "MaximumQty", _typConnection, 0)
            End If
            ' MaximumQtyTypeDesc is only revealed, and captioned "Max Qty Type", when the view has
            ' that column at all.
            If Not IsColumnVisible(typCodeToGrid.Grid.MainView, "MaximumQtyTypeDesc") Then
                Dim grdView As ICSGrid.XtraDBGridView = typCodeToGrid.Grid.MainView
                If grdView.Columns("MaximumQtyTypeDesc") IsNot Nothing Then
                    _bMaxQtyTypeColShown = True
                    MakeColumnVisible(typCodeToGrid.Grid.MainView, "MaximumQtyTypeDesc", _typConnection, 0)
                    grdView.Columns("MaximumQtyTypeDesc").Caption = "Max Qty Type"
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes the export setup: QtyFrom/QtyTo are hidden and their description columns shown again
    ''' in every case, while the other columns are hidden only if their flag says the export
    ''' revealed them; each flag is cleared as it is used.
    ''' </summary>
    Private Sub ShowHideColumnsAfterExport(ByVal typCodeToGrid As clsPricingCodeToGrid)
        Try
            If typCodeToGrid Is Nothing Then Exit Sub
            HideColumn(typCodeToGrid.Grid.MainView, "QtyFrom", _typConnection)
            HideColumn(typCodeToGrid.Grid.MainView, "QtyTo", _typConnection)

            MakeColumnVisible(typCodeToGrid.Grid.MainView, "QtyFromDesc", _typConnection, 0)
            MakeColumnVisible(typCodeToGrid.Grid.MainView, "QtyToDesc", _typConnection, 0)

            If _bEffDateColShown Then
                _bEffDateColShown = False
                HideColumn(typCodeToGrid.Grid.MainView, "EffectiveDate", _typConnection)
            End If
            If _bRevDateColShown Then
                _bRevDateColShown = False
                HideColumn(typCodeToGrid.Grid.MainView, "ReviewDate", _typConnection)
            End If
            If _bEndDateColShown Then
                _bEndDateColShown = False
                HideColumn(typCodeToGrid.Grid.MainView, "EndDate", _typConnection)
            End If
            If _bMaxQtyColShown Then
                _bMaxQtyColShown = False
                HideColumn(typCodeToGrid.Grid.MainView, "MaximumQty", _typConnection)
            End If
            If _bMaxQtyTypeColShown Then
                _bMaxQtyTypeColShown = False
                HideColumn(typCodeToGrid.Grid.MainView, "MaximumQtyTypeDesc", _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the selected tab's grid to CSV. The file name is ByRef: when empty, a save dialog is
    ''' shown with the tab's text as default name and the chosen path is written back to the caller.
    ''' Returns True only after the export call completes.
    ''' </summary>
    Public Function ExportToCSV(ByRef sToFileName As String) As Boolean
        Dim blnExportToFile As Boolean = False
        Dim typCodeToGrid As clsPricingCodeToGrid = Nothing
        Try
            typCodeToGrid = FindPricingCodeToGrid()
            If typCodeToGrid Is Nothing Then Exit Try
            Dim svdFileDialogue As New SaveFileDialog
            Dim sFilter As String = "Comma Separated Values *.csv|*.csv"
            Dim sDefaultFileName As String = TabControl.SelectedTabPage.Text

            If sToFileName = "" Then
                If Not gcmlFunction.GetSaveAsFilename(svdFileDialogue, sToFileName, sDefaultFileName, sFilter) Then Exit Try
            Else
                'We already have one so we cannot select a type
                ''Set the file type to type of the filename
                svdFileDialogue.FilterIndex = 1
            End If
            ' A cancelled or empty choice leaves the name empty and returns False.
            If sToFileName = "" Then Exit Try

            ' Columns are adjusted for export just before writing; the Finally restores them on
            ' every path, and the restore ignores a missing grid.
            Call ShowHideColumnsBeforeExport(typCodeToGrid)
            typCodeToGrid.Grid.ExportToCsv(sToFileName)
            blnExportToFile = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnExportToFile = False
        Finally
            Call ShowHideColumnsAfterExport(typCodeToGrid)
        End Try
        Return blnExportToFile
    End Function
    ''' <summary>
    ''' Exports the selected tab's grid to Excel, choosing the format from the dialog's FilterIndex:
    ''' 1 writes xls, 2 writes xlsx, and 3 (all files) writes nothing and returns False.
    ''' </summary>
    Public Function ExportToXls(ByRef sToFileName As String) As Boolean
        Dim blnExportToFile As Boolean = False
        Dim typCodeToGrid As clsPricingCodeToGrid = Nothing
        Try
            typCodeToGrid = FindPricingCodeToGrid()
            If typCodeToGrid Is Nothing Then Exit Try
            Dim svdFileDialogue As New SaveFileDialog
            Dim sFilter As String = "Excel files *.xls|*.xls|Excel 2007 files *.xlsx|*.xlsx|All files *.*|*.*"
            Dim sDefaultFileName As String = TabControl.SelectedTabPage.Text

            ' When a name is passed in, no dialog is shown and FilterIndex is set to 1, so the xls
            ' writer is used whatever extension the name has; for example "rates.xlsx" is written
            ' with ExportToXls.
            If sToFileName = "" Then
                If Not gcmlFunction.GetSaveAsFilename(svdFileDialogue, sToFileName, sDefaultFileName, sFilter) Then Exit Try
            Else
                'We already have one so we cannot select a type
                ''Set the file type to type of the filename
                svdFileDialogue.FilterIndex = 1
            End If
            If sToFileName = "" Then Exit Try

            Call ShowHideColumnsBeforeExport(typCodeToGrid)
            Select Case svdFileDialogue.FilterIndex
                Case 1
                    'We are saving to xls...
                    typCodeToGrid.Grid.ExportToXls(sToFileName)
                    blnExportToFile = True
                Case 2
                    'We are saving to xlsx...
                    typCodeToGrid.Grid.ExportToXlsx(sToFileName)
                    blnExportToFile = True
                Case Else
                    blnExportToFile = False
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnExportToFile = False
        Finally
            Call ShowHideColumnsAfterExport(typCodeToGrid)
        End Try
        Return blnExportToFile
    End Function
    ''' <summary>
    ''' Returns True when the main pricing code has any extra-charge pricing headers for the main
    ''' criteria at the effective date, searching with quantity 1 and the IncludeNonSpecific flag; a
    ''' zero pricing code or any error returns False. MainPricingCode is replaced as a side effect.
    ''' </summary>
    Public Function DoesDebtorHaveRates() As Boolean

        Try
            If PricingCodeID = 0 Then Return False
            Dim typPricingSearch As New cls_PricingSearch
            Dim eMainPricingTableType As enumPricingTableType
            Dim lstPricingHeaderIDs As List(Of Long)

            typPricingSearch.SearchDate = _dtEffectiveDate
            typPricingSearch.SearchQuantity = 1

            _typMainCode = clsPricingCode.GetPricingCodeVars(PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            _typMainCode.AssignToPricingSearch(typPricingSearch, EffectiveDate, Nothing)
            eMainPricingTableType = _typMainCode.lstCodeTables.First.TableTypeEnum

            lstPricingHeaderIDs = _typMainCode.GetExtraChargePricingHeaders(typPricingSearch, Nothing, clsNewPricingCodeVariables.eReciprocalTypes.FixedByConsignment, False, False, True, IncludeNonSpecific, _lMainCriteriaID)
            If lstPricingHeaderIDs IsNot Nothing AndAlso lstPricingHeaderIDs.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#Region "******Print Functions******"

    ''' <summary>
    ''' The grids are disposed by ClearTabs, not here. This drops the saved view states and the cached
    ''' inactive-row fonts, and detaches every GridRowClicked subscriber through the event's backing
    ''' field.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only the saved view states are dropped here; the helpers' views belong to grids
                ' that ClearTabs disposes.
                _lstGridState.Clear()
                For Each fntInactive As Font In _dicInactiveFonts.Values
                    fntInactive.Dispose()
                Next
                _dicInactiveFonts.Clear()
                If GridRowClickedEvent IsNot Nothing Then
                    For Each dlgHandler As [Delegate] In GridRowClickedEvent.GetInvocationList()
                        RemoveHandler GridRowClicked, CType(dlgHandler, EventHandler(Of DevExpress.XtraGrid.Views.Grid.RowClickEventArgs))
                    Next
                End If
            End If
        End If
        ' The flag is set even when disposing is False, so a second call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        ' Follows the standard dispose pattern so the runtime skips finalization for this object.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Must run before PrintPriceList or PrintPriceListToFile: it loads the templates and heights,
    ''' sets the page body height, and sorts the grids. Returns True only when the formats load and
    ''' at least one grid exists.
    ''' </summary>
    Public Function InitialisePrinting() As Boolean
        Dim blnSuccess As Boolean = False
        Try
            blnSuccess = GetPrintFormats()
            If Not blnSuccess Then Exit Try
            ' Example: header height 40 and criteria height 20 give 297 - 60 - 12 = 225 for rows
            ' on each page.
            _iPageHeight = 297 - (_hstXMLHeight("PRN_PAGE_HEADER") + _hstXMLHeight("PRN_MAIN_CRITERIA_INFO")) - _iPageMarginsY
            ' Descending on a Boolean puts True first, so the main pricing code prints first, then
            ' codes with more rows, then codes with more tables; SetPageHeaderAndFooter takes its
            ' criteria labels from the first grid after this sort.
            _lstGrids = _lstGrids.OrderByDescending(Function(x As clsPricingCodeToGrid) x.PricingCode.prmPricingCode.ID = PricingCodeID) _
                                 .ThenByDescending(Function(x As clsPricingCodeToGrid) CType(x.Grid.DataSource, DataView).Count) _
                                 .ThenByDescending(Function(x As clsPricingCodeToGrid) x.PricingCode.lstCodeTables.Count).ToList
            blnSuccess = _lstGrids.Count > 0
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Reads the GENERIC_PRICING_PRINT parameter rows into the two Hashtables under upper-cased
    ''' CODE keys, TextField4 as the template and NumField1 as its height. An empty dataset still
    ''' returns True with no templates, and only the Error result returns False.
    ''' </summary>
    Private Function GetPrintFormats() As Boolean
        Dim blnSuccess As Boolean = False
        Try
            Dim dstPrintFormat As DataSet = _typConnection.prmParameters.GetParamDataset("GENERIC_PRICING_PRINT", True, True)
            _hstXMLFormat.Clear()
            _hstXMLHeight.Clear()
            With _typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dstPrintFormat)
                    Case TrueFalseErrorType.False
                        With dstPrintFormat.Tables(0)
                            For iReportRow As Integer = 0 To .Rows.Count - 1
                                _hstXMLFormat(.Rows(iReportRow)("CODE").ToString.ToUpper) = .Rows(iReportRow)("TextField4").ToString
                                _hstXMLHeight(.Rows(iReportRow)("CODE").ToString.ToUpper) = .Rows(iReportRow)("NumField1")
                            Next
                        End With
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        blnSuccess = False
                        Exit Try
                End Select
            End With
            blnSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Builds the page strings, then fills the %CurPage% and %NumPages% placeholders on each page
    ''' and gathers the images it refers to before showing the preview. Example: with three pages
    ''' the second page reads 2 and 3. No pages returns False with nothing shown.
    ''' </summary>
    Public Function PrintPriceList() As Boolean
        Dim blnStockVar As Boolean = False
        Try
            Dim colImageList As New Hashtable
            Dim sPages() As String = {}
            If SetPrintingPages(sPages) = False Then Exit Try
            If sPages.Length < 1 Then Exit Try

            For iCount As Integer = 0 To sPages.Length - 1
                sPages(iCount) = sPages(iCount).Replace("%CurPage%", iCount + 1)
                sPages(iCount) = sPages(iCount).Replace("%NumPages%", sPages.Length)
                Call DBStructure.clsPrinting.GetPrintingImages(sPages(iCount), colImageList, _typConnection)
            Next
            Dim Prnt_Preview As New Print_Preview.PrintPreview(False)

            ' All four print margins are set to 5 before the preview is built.
            Print_Preview.PrintingMargin.Left = 5
            Print_Preview.PrintingMargin.Bottom = 5
            Print_Preview.PrintingMargin.Right = 5
            Print_Preview.PrintingMargin.Top = 5

            Prnt_Preview.PrintPreview(sPages, _typConnection.chlHandler.ApplicationObject, colImageList, Nothing)
            blnStockVar = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnStockVar

    End Function
    ''' <summary>
    ''' Same page building and numbering as PrintPriceList, but the pages are written to a PDF at
    ''' sFileName instead of previewed.
    ''' </summary>
    Public Function PrintPriceListToFile(ByVal sFileName As String) As Boolean
        Dim blnStockVar As Boolean = False
        Try
            Dim colImageList As New Hashtable
            Dim sPages() As String = {}
            If SetPrintingPages(sPages) = False Then Exit Try
            If sPages.Length < 1 Then Exit Try

            For iCount As Integer = 0 To sPages.Length - 1
                sPages(iCount) = sPages(iCount).Replace("%CurPage%", iCount + 1)
                sPages(iCount) = sPages(iCount).Replace("%NumPages%", sPages.Length)
                Call DBStructure.clsPrinting.GetPrintingImages(sPages(iCount), colImageList, _typConnection)
            Next
            Dim Prnt_Preview As New Print_Preview.PrintPreview(False)
            Print_Preview.PrintingMargin.Left = 5
            Print_Preview.PrintingMargin.Bottom = 5
            Print_Preview.PrintingMargin.Right = 5
            Print_Preview.PrintingMargin.Top = 5
            Prnt_Preview.PrintToPDF(sFileName, sPages, _typConnection.chlHandler.ApplicationObject, colImageList, Nothing)
            blnStockVar = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnStockVar
    End Function

    ''' <summary>
    ''' Walks the grids in their sorted order, carrying the current page text and vertical position
    ''' iTop from one code to the next, so short codes can share a page; a partial final page gets
    ''' the footer and is appended.
    ''' </summary>
    Private Function SetPrintingPages(ByRef sPages() As String) As Boolean
        Dim blnStockReturn As Boolean = False
        Try
            Dim sPageHeader As String = ""
            Dim sTermAndCondition As String = ""
            Dim sMainCriteriaInfo As String = ""
            Dim iTop As Integer = 0

            Dim sLine As String = String.Empty

            If SetPageHeaderAndFooter(sPageHeader, sMainCriteriaInfo) = False Then Exit Try

            For Each grdGrid As clsPricingCodeToGrid In _lstGrids
                If SetPrintingPage(grdGrid, sTermAndCondition, sPageHeader, sMainCriteriaInfo, sLine, sPages, iTop) = False Then Exit Try
            Next

            ''Keep this so we don't print an empty page...
            If iTop > 0 Then
                sLine &= _hstXMLFormat("PRN_PAGE_FOOTER")
                ' ReDim to the old length grows the array by one. Example: two pages become three,
                ' and the new page goes at index 2.
                ReDim Preserve sPages(sPages.Length)
                sPages(sPages.Length - 1) = sLine
                iTop = 0
            End If

            blnStockReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnStockReturn
    End Function

    ''' <summary>
    ''' Emits one PRICING_CODE_HEADER block: the code's description as a title, then a caption and
    ''' underline per visible column with widths scaled to the 196-wide print area, and adds four
    ''' line heights to iTop. Returns an empty string, leaving iTop unchanged, when the grid has no
    ''' rows or holds one row from a single-table code, which BuildLineFromGrid prints as a one-line
    ''' summary instead.
    ''' </summary>
    Private Function BuildHeaderFromGrid(ByRef grdCode As clsPricingCodeToGrid, ByRef iTop As Integer) As String
        Dim sHeader As String = String.Empty
        Try
            ''OK, Here we must draw out pricing code names, and then
            ''Field names for the grid...

            ''OK, We need to get the screen width to base the column name onto
            ''we'll use 196mm.
            Dim cvView As DevExpress.XtraGrid.Views.Base.ColumnView = grdCode.Grid.MainView
            Dim iPrintWidth As Integer = 196
            Dim iTotalWidth As Integer = 0
            Dim iLeftLoc As Integer = 0
            Dim iColWidth As Integer = 0
            Dim sHorzAlign As String = "LEFT"
            Dim sCaption As String = ""

            ''Next thing...  We need to know how wide 196mm 
            ''is in the grid's units...
            If cvView.RowCount = 0 Then Exit Try
            If cvView.RowCount = 1 And grdCode.PricingCode.lstCodeTables.Count = 1 Then Exit Try
            For Each col As DevExpress.XtraGrid.Columns.GridColumn In cvView.VisibleColumns
                iTotalWidth += col.VisibleWidth
            Next

            sCaption = grdCode.PricingCode.prmPricingCode.Description
            ' Captions are HTML-encoded so characters such as & or < cannot break the XML page
            ' template.
            sCaption = System.Web.HttpUtility.HtmlEncode(sCaption)
            sHeader &= "<PRICING_CODE_HEADER HEIGHT=""" & _iLineHeight * 4 & """ WIDTH=""210"" >" & vbNewLine
            sHeader &= "<LABEL 	X=""7"" 	Y=""0"" 	WIDTH=""196"" 	HEIGHT=""11"" ALIGN=""LEFT"" FONT-name=""Calibri""  " & _
                        " COLOR=""Black"" FONT-BOLD=""TRUE"" FONT-SIZE=""15"" FONT-ITALIC=""FALSE"" FONT-UNDERLINE=""TRUE"">" & sCaption & "</LABEL>" & vbNewLine
            sHeader &= ""

            For Each col As DevExpress.XtraGrid.Columns.GridColumn In cvView.VisibleColumns

                ' Each column's share of the grid's visible width becomes its share of 196.
                ' Example: visible widths 100, 50 and 50 (total 200) print as 98, 49 and 49; three
                ' columns of 75 each give 65.33, stored as 65.
                iColWidth = (col.VisibleWidth / iTotalWidth) * iPrintWidth
                Select Case col.AppearanceCell.TextOptions.HAlignment
                    Case DevExpress.Utils.HorzAlignment.Center : sHorzAlign = "CENTER"
                    Case DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.HorzAlignment.Near : sHorzAlign = "LEFT"
                    Case DevExpress.Utils.HorzAlignment.Far : sHorzAlign = "RIGHT"
                End Select

                sCaption = col.Caption
                sCaption = System.Web.HttpUtility.HtmlEncode(sCaption)

                sHeader &= "<LABEL  X=""" & 7 + iLeftLoc & """ 	Y=""10"" 		WIDTH=""" & iColWidth & """ 	HEIGHT=""6"" 	ALIGN=""" & sHorzAlign & """ font-name=""Calibri"" COLOR=""Black"" FONT-BOLD=""TRUE"" FONT-SIZE=""7"">" & sCaption & "</LABEL>" & vbNewLine
                ' The underline sits at Y 16, under the caption placed at Y 10 with height 6, and
                ' spans exactly that column's scaled width.
                sHeader &= "<LINE X1=""" & 7 + iLeftLoc & """ 	Y1=""16"" X2=""" & iLeftLoc + iColWidth + 7 & """  Y2=""16""/> " & vbNewLine

                iLeftLoc += iColWidth
            Next

            sHeader &= ""
            sHeader &= "</PRICING_CODE_HEADER>" & vbNewLine
            iTop += _iLineHeight * 4
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sHeader
    End Function

    ''' <summary>
    ''' Appends the code's rows to the current page text and returns it. A single row from a
    ''' single-table code prints as one summary line; otherwise each row prints as scaled columns,
    ''' and the page is split mid-code when it overflows.
    ''' </summary>
    Private Function BuildLineFromGrid(ByRef grdCode As clsPricingCodeToGrid, ByRef sCurrentPage As String, ByRef sPages() As String, ByVal sPageHeader As String, ByVal sMainCriteriaInfo As String, ByRef iTop As Integer) As String
        Dim sDataLine As String = sCurrentPage
        Try
            ''OK, Here we must draw out pricing code names, and then
            ''Field names for the grid...

            ''OK, We need to get the screen width to base the column name onto
            ''we'll use 196mm.
            Dim cvView As DevExpress.XtraGrid.Views.Base.ColumnView = grdCode.Grid.MainView
            Dim iPrintWidth As Integer = 196
            Dim iTotalWidth As Integer = 0
            Dim iLeftLoc As Integer = 0
            Dim iColWidth As Integer = 0
            Dim sHorzAlign As String = ""
            Dim sTemp As String = ""
            Dim sCaption As String = ""

            If cvView.RowCount = 1 AndAlso grdCode.PricingCode.lstCodeTables.Count = 1 Then
                ' Chooses which single value to show. With FlagField1 equal to 1 it shows
                ' ValuePerUnit, or FixedValue when ValuePerUnit is 0; otherwise FixedValue, or
                ' MinimumValue when FixedValue is 0. The zero fallback pairs with TextField1 and
                ' the normal case with TextField2. Example: FlagField1 0, FixedValue 0 and
                ' MinimumValue 25 prints the MinimumValue display text with TextField1.
                Dim blnMinValueFlag As Boolean = (grdCode.PricingCode.prmPricingCode.FlagField1 = 1)
                Dim sDescription As String
                ' The new column object only carries the FieldName to read; changing FieldName
                ' switches which value is read for row 0.
                Dim colValue As New DevExpress.XtraGrid.Columns.GridColumn
                Dim sCodeDesc As String = ""
                If blnMinValueFlag Then
                    colValue.FieldName = "ValuePerUnit"
                    If cvView.GetRowCellValue(0, colValue) = 0 Then
                        colValue.FieldName = "FixedValue"
                        sTemp = cvView.GetRowCellDisplayText(0, colValue)
                        sTemp = System.Web.HttpUtility.HtmlEncode(sTemp)
                        sDescription = grdCode.PricingCode.prmPricingCode.TextField1
                    Else
                        sTemp = cvView.GetRowCellDisplayText(0, colValue)
                        sTemp = System.Web.HttpUtility.HtmlEncode(sTemp)
                        sDescription = grdCode.PricingCode.prmPricingCode.TextField2
                    End If

                Else
                    colValue.FieldName = "FixedValue"
                    If cvView.GetRowCellValue(0, colValue) = 0 Then
                        colValue.FieldName = "MinimumValue"
                        sTemp = cvView.GetRowCellDisplayText(0, colValue)
                        sTemp = System.Web.HttpUtility.HtmlEncode(sTemp)
                        sDescription = grdCode.PricingCode.prmPricingCode.TextField1
                    Else
                        sTemp = cvView.GetRowCellDisplayText(0, colValue)
                        sTemp = System.Web.HttpUtility.HtmlEncode(sTemp)
                        sDescription = grdCode.PricingCode.prmPricingCode.TextField2
                    End If

                End If

                ' The summary line is two line heights tall, with the description label at X 7 and
                ' the value label at X 100.
                sDataLine &= "<PRICING_LINE_DETAIL HEIGHT=""" & _iLineHeight * 2 & """>" & vbNewLine
                sCodeDesc = grdCode.PricingCode.prmPricingCode.Description & " " & sDescription
                sCodeDesc = System.Web.HttpUtility.HtmlEncode(sCodeDesc.Trim)

                Dim iColumnOffset As Integer = 7
                sDataLine &= "<LABEL  X=""" & iColumnOffset & """ 	Y=""" & _iLineHeight & """ 		WIDTH=""100"" 	HEIGHT=""6"" 	ALIGN=""LEFT"" font-name=""Calibri"" COLOR=""Black"" FONT-BOLD=""TRUE"" FONT-SIZE=""10"">" & sCodeDesc & "</LABEL>" & vbNewLine
                sDataLine &= "<LABEL  X=""" & 100 & """ 	Y=""" & _iLineHeight & """ 		WIDTH=""30"" 	HEIGHT=""6"" 	ALIGN=""LEFT"" font-name=""Calibri"" COLOR=""Black"" " & _
                            " FONT-BOLD=""TRUE""  FONT-SIZE=""10"">" & sTemp & "</LABEL>" & vbNewLine
                sDataLine &= "</PRICING_LINE_DETAIL>" & vbNewLine
                iTop += _iLineHeight * 2
            Else
                ' Column widths here are scaled exactly as in BuildHeaderFromGrid, so each value
                ' lines up under its caption.
                For Each col As DevExpress.XtraGrid.Columns.GridColumn In cvView.VisibleColumns
                    iTotalWidth += col.VisibleWidth
                Next

                ''Now Insert all the data...
                For iCounter As Integer = 0 To cvView.RowCount - 1
                    sDataLine &= "<PRICING_CODE_DETAIL HEIGHT=""" & _iLineHeight & """>" & vbNewLine
                    For Each col As DevExpress.XtraGrid.Columns.GridColumn In cvView.VisibleColumns
                        sTemp = cvView.GetRowCellDisplayText(iCounter, col)
                        sTemp = System.Web.HttpUtility.HtmlEncode(sTemp)

                        iColWidth = (col.VisibleWidth / iTotalWidth) * iPrintWidth
                        Select Case col.AppearanceCell.TextOptions.HAlignment
                            Case DevExpress.Utils.HorzAlignment.Center : sHorzAlign = "CENTER"
                            Case DevExpress.Utils.HorzAlignment.Default, DevExpress.Utils.HorzAlignment.Near : sHorzAlign = "LEFT"
                            Case DevExpress.Utils.HorzAlignment.Far : sHorzAlign = "RIGHT"
                            ' An unlisted alignment keeps the previous column's alignment, because
                            ' sHorzAlign is not reset between columns.
                            Case Else
                        End Select

                        sDataLine &= "<LABEL  X=""" & 7 + iLeftLoc & """ 	Y=""0"" 		WIDTH=""" & iColWidth & """ 	HEIGHT=""6"" 	ALIGN=""" & sHorzAlign & """ font-name=""Calibri"" COLOR=""Black"" FONT-SIZE=""7"">" & sTemp & "</LABEL>" & vbNewLine
                        iLeftLoc += iColWidth
                    Next
                    sDataLine &= "</PRICING_CODE_DETAIL>" & vbNewLine
                    iTop += _iLineHeight
                    iLeftLoc = 0
                    ' A page is split only when iTop passes the page height and more rows remain;
                    ' the last row's overflow is left for SetPrintingPage to close. Example: page
                    ' height 225, iTop reaches 228 after row 10 of 20, so rows 11 onward start a
                    ' new page with its header, criteria block and this code's column captions
                    ' repeated.
                    Select Case iTop > _iPageHeight And iCounter < cvView.RowCount - 1
                        Case True
                            sDataLine &= _hstXMLFormat("PRN_PAGE_FOOTER")

                            ReDim Preserve sPages(sPages.Length)
                            sPages(sPages.Length - 1) = sDataLine

                            sDataLine = sPageHeader & sMainCriteriaInfo
                            iTop = _hstXMLHeight("PRN_PAGE_HEADER") + _hstXMLHeight("PRN_MAIN_CRITERIA_INFO")
                            sDataLine &= BuildHeaderFromGrid(grdCode, iTop)
                        Case Else

                    End Select

                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sDataLine
    End Function

    ''' <summary>
    ''' Starts a new page when iTop is 0 by placing the page header and criteria block and setting
    ''' iTop to their heights, then appends this code's header and rows. If the code ends past the
    ''' page height, the page is closed with the footer and iTop reset, so the next code begins on a
    ''' fresh page.
    ''' </summary>
    Private Function SetPrintingPage(ByRef grdCode As clsPricingCodeToGrid, ByVal sTermAndCondition As String, ByVal sPageHeader As String, ByVal sMainCriteriaInfo As String, ByRef sPage As String, ByRef sPages() As String, ByRef iTop As Integer) As Boolean
        Dim blnStockReturn As Boolean = False
        Try
            Dim sDataLine As String = String.Empty

            If iTop = 0 Then ''New page, so add header...
                sPage = sPageHeader & sMainCriteriaInfo
                iTop = _hstXMLHeight("PRN_PAGE_HEADER") + _hstXMLHeight("PRN_MAIN_CRITERIA_INFO")
            End If

            ''Add the title bars and add data to the current page
            sPage &= BuildHeaderFromGrid(grdCode, iTop)

            ' The returned string replaces sPage, because BuildLineFromGrid may already have
            ' pushed full pages and restarted the page text.
            sPage = BuildLineFromGrid(grdCode, sPage, sPages, sPageHeader, sMainCriteriaInfo, iTop)

            If iTop > _iPageHeight Then
                sPage &= _hstXMLFormat("PRN_PAGE_FOOTER")
                ReDim Preserve sPages(sPages.Length)
                sPages(sPages.Length - 1) = sPage
                sPage = String.Empty
                iTop = 0
            End If
            blnStockReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnStockReturn
    End Function

    ''' <summary>
    ''' Fills the page header and main criteria templates. Company information and ABN come from the
    ''' SQL_COMPANY_INFO template run with the current language ID, and %CorrectAt% becomes "Prices
    ''' at" plus the effective date as dd-MMM-yyyy. The criteria labels come from the first grid's
    ''' first code table.
    ''' </summary>
    Private Function SetPageHeaderAndFooter(ByRef sPageHeader As String, ByRef sMainCriteriaInfo As String) As Boolean
        Dim blnSuccess As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dstCompanyInfo As DataSet
            Dim sCodeCode As String = ""
            Dim sCodeDesc As String = ""

            sPageHeader = _hstXMLFormat("PRN_PAGE_HEADER")
            sMainCriteriaInfo = _hstXMLFormat("PRN_MAIN_CRITERIA_INFO")

            ' A missing template reads back as Nothing from the Hashtable, so the exception stops
            ' printing with a False result.
            If sPageHeader Is Nothing Then Throw New Exception("Essential print format SQL_COMPANY_INFO is missing.")
            If sMainCriteriaInfo Is Nothing Then Throw New Exception("Essential print format PRN_MAIN_CRITERIA_INFO is missing.")

            ' A missing SQL_COMPANY_INFO template makes Replace on Nothing throw, which is
            ' reported and returns False.
            sSQL = _hstXMLFormat("SQL_COMPANY_INFO")
            sSQL = sSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)

            dstCompanyInfo = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstCompanyInfo)
                Case TrueFalseErrorType.False
                    With dstCompanyInfo.Tables(0)
                        sPageHeader = sPageHeader.Replace("%COMPANY_INFORMATION%", System.Web.HttpUtility.HtmlEncode(.Rows(0)("Company_Information").ToString))
                        sPageHeader = sPageHeader.Replace("%COMPANY_ABN%", System.Web.HttpUtility.HtmlEncode(.Rows(0)("Company_ABN").ToString))
                        sPageHeader = sPageHeader.Replace("%CorrectAt%", "Prices at " & Format(_dtEffectiveDate, "dd-MMM-yyyy"))
                    End With
                ' A query error is reported but processing continues, so the company placeholders
                ' stay unreplaced while the method still returns True.
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            sCodeCode = _lstGrids.First.PricingCode.lstCodeTables.First.TableEnumParamClass.TextField1
            sCodeDesc = _lstGrids.First.PricingCode.lstCodeTables.First.TableEnumParamClass.TextField2

            ' An empty label falls back to the line type description from
            ' DescribePricingLineType(1); for example, a result "X" gives the labels "X Code" and
            ' "X Desc".
            If sCodeCode = "" Then
                sCodeCode = _lstGrids.First.PricingCode.DescribePricingLineType(1)
                sCodeCode &= " Code"
            End If
            If sCodeDesc = "" Then
                sCodeDesc = _lstGrids.First.PricingCode.DescribePricingLineType(1)
                sCodeDesc &= " Desc"
            End If

            sCodeCode = System.Web.HttpUtility.HtmlEncode(sCodeCode)
            sCodeDesc = System.Web.HttpUtility.HtmlEncode(sCodeDesc)

            sMainCriteriaInfo = sMainCriteriaInfo.Replace("%MainCriteriaCodeLabel%", sCodeCode)
            sMainCriteriaInfo = sMainCriteriaInfo.Replace("%MainCriteriaDescLabel%", sCodeDesc)
            ' With no main criteria the code and description both print as "All".
            If MainCriteriaID = 0 Then
                sMainCriteriaInfo = sMainCriteriaInfo.Replace("%MainCriteriaCode%", "All")
                sMainCriteriaInfo = sMainCriteriaInfo.Replace("%MainCriteriaDesc%", "All")
            Else
                sMainCriteriaInfo = sMainCriteriaInfo.Replace("%MainCriteriaCode%", System.Web.HttpUtility.HtmlEncode(MainCriteriaCode))
                sMainCriteriaInfo = sMainCriteriaInfo.Replace("%MainCriteriaDesc%", System.Web.HttpUtility.HtmlEncode(MainCriteriaDesc))
            End If
            blnSuccess = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

#End Region

#Region "******Sub Classes******"

    ''' <summary>
    ''' Pairs one grid with the pricing code it shows; entries are created only in SpawnNewTabGrid
    ''' and looked up by grid identity.
    ''' </summary>
    Public Class clsPricingCodeToGrid
        Public Grid As ICSGrid.XtraDBGrid
        Public PricingCode As clsNewPricingCodeVariables
    End Class

#End Region

End Class
End Namespace
