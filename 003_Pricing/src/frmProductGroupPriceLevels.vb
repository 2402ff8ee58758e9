' Lets a user view and bulk-edit price-level prices for each product group and unit of measure as
' of an effective date, then saves every row in one database transaction. The grid starts with six
' fixed columns (group ID, UOM ID, code, description, UOM, date), followed by one column per price
' level. As a result, a level's position in _typPriceLevel is also its index in the checked list
' and its offset into the last N grid columns. SetTableStyle, run from the Resize handler, is the
' only place that fills _typPriceLevel, and the query builder, fill routines and save all read it
' afterwards. Fill and Preview only change cells in memory, passing each new price through the
' digit-based rounding table, and nothing is written until Save runs.
Option Explicit On
Imports CentralHandlerLibrary.CentralHandler
Imports DBStructure
Imports CentralHandlerLibrary

Namespace Pricing
''' <summary>
''' Keeps the state the screen shares: the connection, the price level list that shapes both the
''' grid columns and the checked list, the rounding rules indexed by a price's final digit, and the
''' loaded row count that limits which rows may be edited.
''' </summary>
Public Class frmProductGroupPriceLevels


#Region " Class Level Declaration "
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Class level variable for Product Price Levels array
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private _typPriceLevel() As cls_PriceLevel
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Class level variable for maximum no of Rows
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private _lMaxRows As Long = 0
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Class level variable for the Finger flag
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private _bMovement As Boolean
    ''' <summary>
    ''' btnPrint_Click prints through this object. It is created in Load, and printing while it is
    ''' still Nothing is reported as an error.
    ''' </summary>
    Private _iPrintObject As AdvancedSearch.iPrintInterface
    ''' <summary>
    ''' Passed to GetIMS_PrincipalID each time the grid query is built, so it decides which
    ''' principal's products supply the units of measure. A caller must set SystemType before a load
    ''' for it to take effect; it defaults to IMS.
    ''' </summary>
    Private _eSystemType As WMS_CommonFunction.e_SystemType = WMS_CommonFunction.e_SystemType.IMS
    ''' <summary>
    ''' InitialiseTextbox reads PRECISIONS_FOR_RESULT from this defaults object for the
    ''' PRODUCT_PRICE_LEVELS section.
    ''' </summary>
    Private _typDefaultValueVar As clsDefaultValueVar
    Private _typDefaultInventoryPricing As clsDefaultValueVar
    ''' <summary>
    ''' Rounding rules looked up by a price's last digit in GetCustomisedRoundingResult, so entries
    ''' 0 to 9 are expected. Load warns when fewer than ten are returned.
    ''' </summary>
    Private _typRounding() As cls_Rounding
    ''' <summary>
    ''' Shared connection that provides the database connector and the message and error handler
    ''' used by every method here.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Holds the IDs for the up and down directions, which each rounding entry's DirectionID is
    ''' compared against.
    ''' </summary>
    Private _typRoundingDirectionVar As clsRoundingDirectionVariables
#End Region

#Region " Constructor "
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Constructor for frmProductGroupPriceLevels form
    ''' </summary>
    ''---------------------------------------------------------------------------
    Sub New(ByVal typConnection As DBStructure.clsConnectionVars)

        ' The connection and helpers are assigned before InitializeComponent, so any handler
        ' raised while the designer builds the form already has a handler to report errors
        ' through.
        _typConnection = typConnection
        ' Each defaults object reads the stored settings of the section named here, over the same
        ' connection.
        _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRODUCT_PRICE_LEVELS")
        _typDefaultInventoryPricing = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
        _typRoundingDirectionVar = New clsRoundingDirectionVariables(typConnection)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
#End Region

#Region " Property Set & Get "
    ''' <summary>
    ''' Chooses the system type used to resolve the principal ID in the product filter. The value is
    ''' read every time GetSQL_ProductGroupPricing builds its query, not only once.
    ''' </summary>
    Public Property SystemType() As WMS_CommonFunction.e_SystemType
        Get
            Return _eSystemType
        End Get
        Set(ByVal value As WMS_CommonFunction.e_SystemType)
            _eSystemType = value
        End Set
    End Property
#End Region

#Region " Set Background & Form Events "
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Load event for frmProductGroupPriceLevels form	
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub frmProductGroupPriceLevels_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The rounding table is loaded first because every fill or preview that has rounding
            ' ticked looks up a rule by the final digit of the price.
            Dim typRoundingAction As clsRounding = New clsRounding(_typConnection)

            _typRounding = typRoundingAction.GetRounding()

            ' With fewer than ten rules, some digits have no entry. The user is warned but loading
            ' goes on, and rounding a price that ends in such a digit raises an index error, which
            ' the rounding method reports before returning the amount unchanged.
            If _typRounding.Length < 10 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_4", MsgBoxStyle.Exclamation)
            End If

            ' Without this object the Print button only reports an error.
            _iPrintObject = New clsPrintObject

            ' The picker's value is used both by the query's price level join and by the save, so
            ' the grid shows and stores prices for this date.
            dtpEffectiveDate.Value = Now

            'Initialise textbox 
            InitialiseTextbox()
            ' Loading mode adds an ID = -1 condition, so the grid is bound with the full column
            ' layout but no data rows until the user lists groups. This relies on _typPriceLevel
            ' having been filled by SetTableStyle before this point.
            LoadDataToGrid(True)

            ' Items are added in _typPriceLevel order, which ties checked index i to the i-th
            ' price level column. For example, code A with a 10 percent default discount shows as
            ' "A (10%)".
            For Each typPriceLevel As cls_PriceLevel In _typPriceLevel
                lstPriceLevel.Items.Add(typPriceLevel.Code & " (" & typPriceLevel.DefaultDiscount & "%)", False)
            Next

            ' Increase By is checked before Percents, so its handler re-enables rdoPercents and
            ' moves the amount box beside it before Percents is selected.
            rdoIncreaseBy.Checked = True
            rdoPercents.Checked = True

            ' The moving finger points at the list button to prompt the user to load groups.
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Resize event for frmProductGroupPriceLevels form	
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub frmProductGroupPriceLevels_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' After the first successful call, SetTableStyle returns at once, so later resizes
            ' only cost a style count check.
            SetTableStyle()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Subs and Functions "

#Region "Private Subs & Functions"
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise textbox 
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub InitialiseTextbox()
        Try
            ' The lookup textboxes get the shared handler before the user can pick a group or UOM
            ' with them.
            txtProductGroup.CentralHandler = _typConnection.chlHandler
            txtUOM.CentralHandler = _typConnection.chlHandler

            ' Val turns a missing or non-numeric setting into 0. The value is then clamped: below
            ' 0 becomes 3 and above 6 becomes 6, so "8" gives 6 and "-1" gives 3. This keeps it
            ' within the 0 to 6 range used as the combo index.
            Dim iDefaultDecimal As Integer = CInt(Val(_typDefaultValueVar.GetValue("PRECISIONS_FOR_RESULT")))
            Select Case iDefaultDecimal
                Case Is < 0
                    iDefaultDecimal = 3
                Case Is > 6
                    iDefaultDecimal = 6
            End Select

            ' The selected index doubles as the number of decimal places that Fill and Preview
            ' round to.
            cmbRoundToNoOfDecimal.SelectedIndex = iDefaultDecimal
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Set the table style
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub SetTableStyle()
        Try
            ' Existing styles mean the columns were already built. Returning here keeps the price
            ' level columns and _typPriceLevel from being rebuilt on every resize.
            If grdPriceLevel.TableStyles.Count() > 0 Then Exit Sub

            Dim tsTextColumn1 As New ICSGrid.DataGridTextColumn
            Dim tsTextColumn2 As New ICSGrid.DataGridTextColumn
            Dim tsTextColumn3 As New ICSGrid.DataGridTextColumn
            Dim tsTextColumn4 As New ICSGrid.DataGridTextColumn
            Dim tsTextColumn5 As New ICSGrid.DataGridTextColumn
            Dim tsTextColumn6 As New ICSGrid.DataGridTextColumn

            ' The two ID columns get width 0 but stay in the table style, because Save reads them
            ' by ColIndex for every row.
            gcmlFunction.SetGridCol(tsTextColumn1, "ProductGroupID", "", 0, grdPriceLevel, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(tsTextColumn2, "UOMID", "", 0, grdPriceLevel, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(tsTextColumn3, "ProdGroupCode", "Product Group", 100, grdPriceLevel, HorizontalAlignment.Left)
            tsTextColumn3.ReadOnly = True
            gcmlFunction.SetGridCol(tsTextColumn4, "ProdGroupDesc", "Description", 150, grdPriceLevel, HorizontalAlignment.Left)
            tsTextColumn4.ReadOnly = True
            gcmlFunction.SetGridCol(tsTextColumn5, "UOMCode", "UOM", 60, grdPriceLevel, HorizontalAlignment.Left)
            tsTextColumn5.ReadOnly = True
            gcmlFunction.SetGridCol(tsTextColumn6, "EffectiveDate", "Effective Date", 80, grdPriceLevel, HorizontalAlignment.Center)
            tsTextColumn6.ReadOnly = True
            ' Dates are shown in the current language's short date format.
            tsTextColumn6.Format = _typConnection.chlHandler.Language.Formats("DATE_Short")

            ' Get Price Levels
            _typPriceLevel = clsPriceLevel.GetPriceLevels(_typConnection)

            ' Create Table Style for Each Price Levels
            Dim tsPriceLevelColumn As ICSGrid.DataGridTextColumn
            ' Each level's column mapping name is its ID as text, which matches the [ID] alias in
            ' the query; Save parses the name back into the ID. Building the columns in list order
            ' makes them the last N columns of the grid.
            For Each PriceLevel As cls_PriceLevel In _typPriceLevel
                tsPriceLevelColumn = New ICSGrid.DataGridTextColumn

                gcmlFunction.SetGridCol(tsPriceLevelColumn, CStr(PriceLevel.ID), PriceLevel.Code, 60, grdPriceLevel, HorizontalAlignment.Right)
                ' Price level cells are shown in the six-decimal currency format, matching the
                ' Decimal(18,6) zeros the query returns for missing prices.
                tsPriceLevelColumn.Format = _typConnection.chlHandler.Language.Formats("CurrencySix")
            Next
            ' With sorting off, clicking a header cannot reorder rows, so rows stay in the query's
            ' group code order.
            grdPriceLevel.TableStyles(0).AllowSorting = False
            grdPriceLevel.ReApplyGridColumnStyles()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Browse and load product groups to the grid
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub LoadDataToGrid(Optional ByVal bIsLoading As Boolean = False)
        Dim _dvGridData As DataView
        Dim _strSQL As String = ""
        Try
            ' This comes back empty when building the SQL fails.
            _strSQL = GetSQL_ProductGroupPricing(bIsLoading)
            _dvGridData = _typConnection.dbcConnector.GetDataView(_strSQL)
            ' A failed query reports the connector's stored error and leaves the grid bound to its
            ' previous data.
            If _dvGridData Is Nothing OrElse _dvGridData.Table Is Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' CurrentCellChanged locks the price columns for any row index equal to or beyond this
            ' count. For example, with 5 loaded rows, index 5 is read-only.
            _lMaxRows = _dvGridData.Count

            grdPriceLevel.DataSource = _dvGridData
            ' The first cell becomes current after every reload.
            grdPriceLevel.CurrentCell = New DataGridCell(0, 0)

            ' The grid now matches the filters and date, so the prompt to list groups is removed
            ' and any progress bar left from a save is hidden.
            HideFinger()
            frmProgress.Visible = False

            ' Price columns are opened for editing, and CurrentCellChanged may lock them again
            ' depending on the current row.
            SetGridColumnsReadOnly(False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Get the sql to get the product group
    ''' </summary>
    ''' <returns>sql</returns>
    ''---------------------------------------------------------------------------
    Private Function GetSQL_ProductGroupPricing(bIsLoading As Boolean) As String
        ' The function returns an empty string if any step below throws.
        GetSQL_ProductGroupPricing = ""

        Try

            Dim strSQL As New System.Text.StringBuilder

            strSQL.AppendLine(" SELECT ")
            strSQL.AppendLine("     ProductGroup.ID As [ProductGroupID]")
            strSQL.AppendLine("   , ProductGroup.UOMID")
            strSQL.AppendLine("   , ProductGroup.ProdGroupCode ")
            strSQL.AppendLine("   , ProductGroup.ProdGroupDesc ")
            ' Localised text for the current language is used when present, falling back to the
            ' base code otherwise.
            strSQL.AppendLine("   , ISNULL(P_UOM_ML.Code, P_UOM.Code) AS UOMCode ")
            strSQL.AppendLine("   ,ProdPriceLevel.EffectiveDate AS [EffectiveDate] ")

            ' One column is added per price level, aliased to its ID; for example, level ID 3
            ' becomes column [3]. When no stored price row matches a group and UOM, the column
            ' holds 0 as Decimal(18,6) instead of NULL.
            For lCount As Integer = 0 To _typPriceLevel.Length - 1
                strSQL.Append("   , CASE WHEN ProdPriceLevel.ProductGroupID IS NULL THEN CAST(0 AS Decimal(18,6))")
                strSQL.AppendLine(" ELSE ProdPriceLevel.[" & _typPriceLevel(lCount).ID & "] END AS [" & _typPriceLevel(lCount).ID & "] ")
            Next

            strSQL.AppendLine(" FROM (")
            strSQL.AppendLine("   SELECT ")
            strSQL.AppendLine("         P_ProdGroup.ID ")
            strSQL.AppendLine("       , ISNULL(P_ProdGroup_ML.Code, P_ProdGroup.Code) AS ProdGroupCode  ")
            strSQL.AppendLine("       , ISNULL(P_ProdGroup_ML.Description, P_ProdGroup.Description) AS ProdGroupDesc  ")

            strSQL.AppendLine("       , UnitsOfMeasure.UOMID ")

            ' The inner set is the active Param rows whose Param is PRODUCT_GROUP, with their
            ' localised code and description.
            strSQL.AppendLine("   FROM Param AS P_ProdGroup ")
            strSQL.Append("   LEFT JOIN Param_ML AS P_ProdGroup_ML ON P_ProdGroup_ML.ParamID = P_ProdGroup.ID")
            strSQL.AppendLine("  AND P_ProdGroup_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID)
            ' OUTER APPLY returns each distinct saleable, active alternative UOM of the group's
            ' active, saleable products for this principal. A group therefore yields one row per
            ' such UOM, or a single row with a NULL UOMID when it has none.
            strSQL.AppendLine("   OUTER APPLY (SELECT ProdAltUOM.UOMID")
            strSQL.AppendLine("   FROM Product ")
            strSQL.Append("   INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID")
            strSQL.AppendLine(" AND ProdAltUOM.Saleable = " & 1 & " AND ProdAltUOM.Active = " & 1)
            strSQL.AppendLine("   WHERE Product.Active = 1 AND Product.ProductGroupID = P_ProdGroup.ID ")
            strSQL.AppendLine("   AND Product.PrincipalID = " & WMS_CommonFunction.GetIMS_PrincipalID(_eSystemType, _typConnection))
            strSQL.AppendLine("   AND Product.NonSaleableItem = 0 ")
            strSQL.AppendLine("   GROUP BY ProdAltUOM.UOMID) AS UnitsOfMeasure ")
            strSQL.AppendLine("   WHERE P_ProdGroup.Param = " & _typConnection.dbcConnector.Str2SQL("PRODUCT_GROUP"))
            strSQL.AppendLine("   AND P_ProdGroup.Active = 1 ")
            strSQL.AppendLine(" ) AS ProductGroup ")

            ' UOM codes are resolved the same localised-first way as the group text.
            strSQL.AppendLine(" LEFT JOIN Param AS P_UOM ON P_UOM.ID = ProductGroup.UOMID ")
            strSQL.AppendLine(" LEFT JOIN Param_ML AS P_UOM_ML ON P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID)

            strSQL.AppendLine("   LEFT JOIN ( ")
            ' The price level subquery for the picker's date is matched on both group and UOM, so
            ' each grid row gets the prices for that exact pair.
            strSQL.AppendLine(clsProductPriceLevel.GetSQL_ProductGroupPriceLevels(_typPriceLevel, gcmlFunction.GetCalendarDate(dtpEffectiveDate), _typConnection))
            strSQL.AppendLine("   ) AS [ProdPriceLevel] ON (ProductGroup.ID = ProdPriceLevel.ProductGroupID AND ProductGroup.UOMID = ProdPriceLevel.UOMID) ")

            ' Removes groups that had no qualifying UOM.
            strSQL.AppendLine("WHERE ProductGroup.UOMID IS NOT NULL ")

            ' An ID of 0 or below means no filter. Since the ID is compared as a number, it is
            ' appended directly.
            If txtProductGroup.ID > 0 Then
                strSQL.AppendLine(" AND ProductGroup.ID = " & txtProductGroup.ID)
            End If

            If txtUOM.ID > 0 Then
                strSQL.AppendLine("AND ProductGroup.UOMID = " & txtUOM.ID)
            End If

            ' In loading mode this extra condition makes the result empty unless a group has ID
            ' -1, while the columns stay the same.
            If bIsLoading Then
                strSQL.AppendLine(" AND ProductGroup.ID = -1 ")
            End If

            ' Rows are ordered by group code; with grid sorting disabled, this is the order the
            ' user sees.
            strSQL.AppendLine(" ORDER BY ProductGroup.[ProdGroupCode] ")

            GetSQL_ProductGroupPricing = strSQL.ToString()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Load the price level to the list
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub LoadPriceLevelToList()
        Try
            With lstPriceLevel
                For lCount As Integer = 0 To _typPriceLevel.Length - 1
                    ' Uses the same "Code (Discount%)" text as the Load handler, in _typPriceLevel
                    ' order.
                    lstPriceLevel.Items.Add(_typPriceLevel(lCount).Code & " (" & _typPriceLevel(lCount).DefaultDiscount & "%)", False)
                Next
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Save the product price levels
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub SaveProductGroupPriceLevels()
        Dim lIndex_Row As Integer
        Dim strSQL As String = ""
        Dim lProductGroupID As Long
        Dim lPriceLevelID, lUnitOfMeasure As Long
        Dim strDate As String = ""
        Dim decProductPriceLevelValue As Decimal
        Try

            ' The confirmation shows the grid's row count and the effective date. Any answer other
            ' than Yes jumps to the label that only restores the cursor.
            If Me._typConnection.chlHandler.MLMsg_Handler("frmProductGroupPriceLevels_1", MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, New String() {grdPriceLevel.Rows_Count, gcmlFunction.GetCalendarDate(dtpEffectiveDate)}) <> MsgBoxResult.Yes Then GoTo ExitSaveProductPriceLevel

            Cursor = Cursors.WaitCursor
            ' The date is converted to SQL text once and reused in every statement.
            strDate = Me._typConnection.dbcConnector.Date2SQL(gcmlFunction.GetCalendarDate(dtpEffectiveDate))

            With grdPriceLevel
                ' Frmprogress for save checking
                frmProgress.ProgressBarMaximum = .Rows_Count
                frmProgress.Visible = True

                Dim bResultStatus As Boolean = False
                ' All rows run inside one transaction, so a failure in any row can be rolled back
                ' without leaving some groups saved.
                bResultStatus = Me._typConnection.dbcConnector.BeginTransaction

                If bResultStatus = True Then
                    ' Each row becomes one batch: one statement per price level column, joined
                    ' with CR LF and sent in a single ExecTransaction call.
                    For lIndex_Row = 0 To .Rows_Count - 1
                        strSQL = ""
                        ' The price level columns are the last N columns, where N is the number of
                        ' levels. For example, 6 fixed columns and 4 levels give columns 6 to 9.
                        For lIndex_Col As Integer = .Columns_Count - _typPriceLevel.Length To .Columns_Count - 1
                            lProductGroupID = CLng(Val(.Item(lIndex_Row, .ColIndex("ProductGroupID"))))
                            ' The mapping name is the level ID as text, set in SetTableStyle.
                            lPriceLevelID = CLng(Val(.TableStyles(0).GridColumnStyles(lIndex_Col).MappingName))
                            lUnitOfMeasure = CLng(Val(.Item(lIndex_Row, .ColIndex("UOMID"))))
                            ' Val reads an empty or non-numeric cell as 0, so that cell is saved
                            ' as a zero price.
                            decProductPriceLevelValue = CDec(Val(.Item(lIndex_Row, lIndex_Col).ToString))

                            strSQL &= clsProductPriceLevel.GetSQL_SaveProductGroupPriceLevel(lProductGroupID, _
                                                                lUnitOfMeasure, lPriceLevelID, strDate, decProductPriceLevelValue, Me._typConnection) & ControlChars.CrLf
                        Next
                        ' A false result stops the loop, so later rows are never sent.
                        bResultStatus = Me._typConnection.dbcConnector.ExecTransaction(strSQL)
                        If bResultStatus = False Then
                            Exit For
                        Else
                            frmProgress.ProgressBarValue = lIndex_Row + 1
                            ' This lets the progress bar repaint between rows without
                            ' processing other input while the save is running.
                            frmProgress.Refresh()
                        End If
                    Next
                End If

                ' The commit is attempted only when the begin and every row succeeded. A false
                ' from the begin, any row or the commit itself leads to a rollback and shows the
                ' connector's error.
                If bResultStatus = True Then
                    bResultStatus = _typConnection.dbcConnector.CommitTransaction()
                End If
                If bResultStatus = False Then
                    Me._typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                If bResultStatus = True Then
                    ' The reload uses the current filters rather than loading mode, so the grid
                    ' shows what is now stored for the date.
                    LoadDataToGrid() ' Load data to Grid after saving
                    _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                End If

                ' The bar is set to full at the end whether the save succeeded or failed.
                frmProgress.ProgressBarValue = frmProgress.ProgressBarMaximum
            End With

        Catch ex As Exception
            ' An exception part-way through the save also rolls back before it is reported.
            _typConnection.dbcConnector.RollbackTransaction()
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

ExitSaveProductPriceLevel:
        ' Reached on every path, including a No answer, so the wait cursor never stays on.
        Cursor = Cursors.Default

    End Sub
#End Region

#Region "Finger Pointer Subs & Function"
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Show the finger
    ''' </summary>
    ''---------------------------------------------------------------------------
    Public Sub ShowFinger()
        Try
            ' The finger is shown and its timer started together, so the finger moves while
            ' visible.
            picHandPointer.Visible = True
            tmrHandPointer.Enabled = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Hide the finger
    ''' </summary>
    ''---------------------------------------------------------------------------
    Public Sub HideFinger()
        Try
            ' The timer is stopped before the finger is hidden, so no tick moves a hidden picture.
            tmrHandPointer.Enabled = False
            picHandPointer.Visible = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Tick event for tmrHandPointer timer
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub tmrHandPointer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrHandPointer.Tick
        Dim L As Integer
        Dim R As Integer

        Try
            ' The finger moves back and forth in a 12-pixel band to the right of the list button,
            ' from 2 to 14 pixels past its right edge. For example, Left 100 and Width 80 give 182
            ' to 194, with a step of 2 pixels per tick.
            L = btnListGroups.Left + btnListGroups.Width + 2
            R = btnListGroups.Left + btnListGroups.Width + 14

            ' _bMovement flips only when the finger is outside the band, so inside it the finger
            ' keeps its direction; True means it is moving right.
            If picHandPointer.Location.X < L Then
                _bMovement = True
            ElseIf picHandPointer.Location.X > R Then
                _bMovement = False
            End If

            If _bMovement = False Then
                picHandPointer.Left = picHandPointer.Left - 2
            Else
                picHandPointer.Left = picHandPointer.Left + 2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#End Region

#Region "Button Click Events"
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Load Product Group
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnListGroups_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnListGroups.Click
        Try
            ' Reloads with the current group and UOM filters and the picker's date, replacing any
            ' unsaved edits in the grid.
            LoadDataToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Click event for btnExit button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Click event for btnSave button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SaveProductGroupPriceLevels()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Click event for btnFill button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnFill_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFill.Click
        Try
            ' The cursor is reset after the Try block, so it is restored even when the fill fails.
            Cursor = Cursors.WaitCursor
            FillDefaultDiscountToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Click event for btnExport button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Try
            ' The export receives the grid together with the form caption.
            AdvancedSearch.clsExportClass.ExportFile(grdPriceLevel, Me.Text)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Click event for btnPrint button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            If Not _iPrintObject Is Nothing Then
                _iPrintObject.Print(Me, grdPriceLevel, ICS_Enums.enumPaperLayoutType.Portrait, _typConnection.chlHandler)
            Else
                ' A missing print object is raised as an exception, so it is reported through the
                ' same handler as other errors.
                Throw New Exception("No print object has been set")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the btnPreviewResult button clicked event
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub btnPreviewResult_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPreviewResult.Click
        Try
            Cursor = Cursors.WaitCursor
            ' Preview only changes the grid cells; nothing is stored until Save.
            FillPriceToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Cursor = Cursors.Default
    End Sub
#End Region

#Region " Grid Events "
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Grid Resize event
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub grdPriceLevel_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPriceLevel.Resize
        Try
            ' ResizeGrid receives the description column's index along with the grid.
            gcmlFunction.ResizeGrid(grdPriceLevel, grdPriceLevel.ColIndex("ProdGroupDesc"))
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Current Cell Changed event
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub grdPriceLevel_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPriceLevel.CurrentCellChanged
        Try
            ' Rows at or beyond the loaded count get locked price columns, so values cannot be
            ' typed into a row that did not come from the query.
            Dim bIsReadOnly As Boolean = grdPriceLevel.CurrentRowIndex >= _lMaxRows
            SetGridColumnsReadOnly(bIsReadOnly)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean)
        Try
            ' set read-only for the a row, if it is still available in grid
            With grdPriceLevel.TableStyles(0).GridColumnStyles
                ' Only the last N column styles, the price levels, are changed; the fixed columns
                ' keep the ReadOnly flags set in SetTableStyle.
                For lColIndex As Integer = .Count - _typPriceLevel.Length To .Count - 1
                    .Item(lColIndex).ReadOnly = bReadOnly
                Next
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region

#Region " Textbox and Combobox Events (Price Levels)"
    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the ID Changed event for txtProductGroup textbox
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub txtProductGroup_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProductGroup.ID_Changed
        Try
            ' Choosing a group reloads at once. Clearing it only shows the prompt, so the grid
            ' keeps the previously filtered rows until the list button is pressed.
            If txtProductGroup.ID > 0 Then
                LoadDataToGrid()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the ID Changed event for txtUOM textbox
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub txtUOM_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUOM.ID_Changed
        Try
            ' Same rule as the group filter: a chosen UOM reloads at once, and clearing it only
            ' prompts.
            If txtUOM.ID > 0 Then
                LoadDataToGrid()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the ValueChanged event for dtpEffectiveDate datepicker
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub dtpEffectiveDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            ' A new date does not reload the grid; the prompt shows that the grid still holds
            ' prices for the previous date until groups are listed again.
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Checked Change event for chkSelectAll check box
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub chkSelectAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSelectAll.CheckedChanged
        Try
            ' Only checking acts. Unchecking the other box fires its handler, which does nothing
            ' because that box is now unchecked.
            If chkSelectAll.Checked = True Then
                chkUnselectAll.Checked = False
                ChangeCheckStatus()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Checked Change event for chkUnselectAll check box
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub chkUnselectAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkUnselectAll.CheckedChanged
        Try
            ' Mirror of Select All: it acts only when checked and clears the opposite box first.
            If chkUnselectAll.Checked = True Then
                chkSelectAll.Checked = False
                ChangeCheckStatus()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Mouse Up event for lstCheckStatus
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub lstCheckStatus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstPriceLevel.MouseUp
        Try
            ' A left click in the list clears both boxes, because the items may no longer be all
            ' checked or all unchecked.
            If e.Button = MouseButtons.Left Then
                chkSelectAll.Checked = False
                chkUnselectAll.Checked = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Check or uncheck all the price levels in the list
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub ChangeCheckStatus()
        Try
            Dim lCount As Integer
            With lstPriceLevel
                ' Select All takes priority; if neither box is checked, the items are left as they
                ' are.
                If chkSelectAll.Checked = True Then
                    For lCount = 0 To .Items.Count - 1
                        .SetItemChecked(lCount, True)
                    Next
                ElseIf chkUnselectAll.Checked = True Then
                    For lCount = 0 To .Items.Count - 1
                        .SetItemChecked(lCount, False)
                    Next
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Checked Change event for rdoIncreaseBy radio button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub rdoIncreaseBy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoIncreaseBy.CheckedChanged
        Try
            With rdoIncreaseBy
                If .Checked = True Then
                    ' Passing False keeps Percents available, and the button's Top positions the
                    ' amount box beside this option.
                    PricingMethodTypeChanged(.Top, False)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Checked Change event for rdoDecreaseBy radio button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub rdoDecreaseBy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoDecreaseBy.CheckedChanged
        Try
            With rdoDecreaseBy
                If .Checked = True Then
                    ' Decrease By allows percent or currency, like Increase By.
                    PricingMethodTypeChanged(.Top, False)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Handle the Checked Change event for rdoSetAmountTo radio button
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub rdoSetAmountTo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoSetAmountTo.CheckedChanged
        Try
            With rdoSetAmountTo
                If .Checked = True Then
                    ' Set Amount works only as a currency amount, so the next method forces
                    ' Dollars and disables Percents.
                    PricingMethodTypeChanged(.Top, True)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Price Method Type Changed
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub PricingMethodTypeChanged(ByVal iTop As Integer, Optional ByVal bIsSetAmountTo As Boolean = False)
        Try
            If bIsSetAmountTo Then
                rdoDollars.Checked = True
                ' Percents is disabled only after Dollars is checked, so the type panel never has
                ' a disabled option selected.
                rdoPercents.Enabled = False
            Else
                rdoPercents.Enabled = True
            End If

            ' The amount box sits 2 pixels above the selected radio's top and the type panel 14
            ' pixels above, so both line up beside the chosen option.
            txtAmount.Top = iTop - 2
            pnlType.Top = iTop - 14
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Fill Price to the grid
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub FillPriceToGrid()
        Try
            ' Nothing changes unless at least one price level is checked and the user confirms the
            ' overwrite.
            If lstPriceLevel.CheckedIndices.Count < 1 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_1", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If _typConnection.chlHandler.MLMsg_Handler( _
                "frmProductPriceLevels_2", MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) _
             <> MsgBoxResult.Yes Then Exit Sub

            ' Pending window messages are processed so the form repaints after the dialog closes,
            ' before the cell loop starts.
            Application.DoEvents()

            ' This is used to store Price Level Index on the Grid
            Dim lPriceLevelIndex As Integer
            Dim decPercent As Decimal = 0
            Dim iRoundToDecimal As Integer = 0
            Dim decPrice As Decimal = 0
            Dim aryPriceLevelIndex(-1) As Integer

            ' This is used to transfer Price Level index from Checked List Box to Array
            With lstPriceLevel
                ' The checked indices are copied into an array that grows by one per item. Each
                ' index is both a position in _typPriceLevel and an offset into the price level
                ' columns.
                For Each iChecked As Integer In .CheckedIndices
                    ReDim Preserve aryPriceLevelIndex(aryPriceLevelIndex.Length)
                    aryPriceLevelIndex(aryPriceLevelIndex.GetUpperBound(0)) = iChecked
                Next
            End With

            With cmbRoundToNoOfDecimal
                ' With no selection, prices are rounded to 2 decimals.
                If .SelectedIndex < 0 Then
                    iRoundToDecimal = 2
                Else
                    iRoundToDecimal = .SelectedIndex
                End If
            End With

            ' The typed amount is read once and used as a percent or a currency amount, depending
            ' on the options selected.
            decPercent = gcmlFunction.GetValue(txtAmount.Text)

            For lPriceLevelArrayIndex As Integer = 0 To aryPriceLevelIndex.Length - 1

                ' Checked index i maps to grid column Columns_Count - N + i. For example, 10
                ' columns and 4 levels put the second level (i = 1) at column 7.
                lPriceLevelIndex = grdPriceLevel.Columns_Count - _typPriceLevel.Length + aryPriceLevelIndex(lPriceLevelArrayIndex)

                With grdPriceLevel
                    ' Each cell is scaled from its own current value. For example, 20 increased by
                    ' 10 percent becomes 20 + 2 = 22, then is rounded to the chosen decimals and
                    ' passed through the digit rounding.
                    If rdoIncreaseBy.Checked Then
                        If rdoPercents.Checked Then
                            For lIndex_Row As Integer = 0 To .Rows_Count - 1
                                Dim decProdDefaultPrice As Decimal = CDec(Val(.Item(lIndex_Row, lPriceLevelIndex).ToString))
                                decPrice = Math.Round(decProdDefaultPrice + (decProdDefaultPrice * (decPercent / 100)), iRoundToDecimal)
                                decPrice = GetCustomisedRoundingResult(decPrice)
                                .Item(lIndex_Row, lPriceLevelIndex) = decPrice
                            Next
                        ElseIf rdoDollars.Checked Then
                            For lIndex_Row As Integer = 0 To .Rows_Count - 1
                                ' Adds the amount to each cell; for example, 20 with 1.5 gives
                                ' 21.5 before rounding.
                                decPrice = Math.Round(CDec(Val(.Item(lIndex_Row, lPriceLevelIndex).ToString)) + decPercent, iRoundToDecimal)
                                decPrice = GetCustomisedRoundingResult(decPrice)
                                .Item(lIndex_Row, lPriceLevelIndex) = decPrice
                            Next
                        End If

                    ElseIf rdoDecreaseBy.Checked Then
                        If rdoPercents.Checked Then
                            For lIndex_Row As Integer = 0 To .Rows_Count - 1
                                Dim decProdDefaultPrice As Decimal = CDec(Val(.Item(lIndex_Row, lPriceLevelIndex).ToString))
                                ' Reduces each cell by a share of itself; for example, 20
                                ' decreased by 10 percent gives 18.
                                decPrice = Math.Round(decProdDefaultPrice - (decProdDefaultPrice * (decPercent / 100)), iRoundToDecimal)
                                decPrice = GetCustomisedRoundingResult(decPrice)
                                .Item(lIndex_Row, lPriceLevelIndex) = decPrice
                            Next
                        ElseIf rdoDollars.Checked Then
                            For lIndex_Row As Integer = 0 To .Rows_Count - 1
                                ' Subtracts the amount from each cell. A result below zero is kept
                                ' as is; for example, 1 minus 1.5 gives -0.5.
                                decPrice = Math.Round(CDec(Val(.Item(lIndex_Row, lPriceLevelIndex).ToString)) - decPercent, iRoundToDecimal)
                                decPrice = GetCustomisedRoundingResult(decPrice)
                                .Item(lIndex_Row, lPriceLevelIndex) = decPrice
                            Next
                        End If

                    ElseIf rdoSetAmountTo.Checked Then
                        For lIndex_Row As Integer = 0 To .Rows_Count - 1
                            ' Every row gets the same rounded amount, regardless of what the cell
                            ' held before.
                            decPrice = Math.Round(decPercent, iRoundToDecimal)
                            decPrice = GetCustomisedRoundingResult(decPrice)
                            .Item(lIndex_Row, lPriceLevelIndex) = decPrice
                        Next
                    End If
                End With
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Fill Default Discount to the Grid
    ''' </summary>
    ''---------------------------------------------------------------------------
    Private Sub FillDefaultDiscountToGrid()
        Try
            ' Same guard and confirmation as Preview: at least one checked level and a Yes answer
            ' are required.
            If lstPriceLevel.CheckedIndices.Count < 1 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_1", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If _typConnection.chlHandler.MLMsg_Handler( _
                "frmProductPriceLevels_2", MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo) _
             <> MsgBoxResult.Yes Then Exit Sub

            Application.DoEvents()

            ' This is used to store Price Level Index on the Grid
            Dim lPriceLevelIndex As Integer
            Dim decRatio As Decimal
            Dim iRoundToDecimal As Integer = 0
            Dim decPrice As Decimal
            Dim aryPriceLevelIndex(-1) As Integer

            ' This is used to transfer Price Level index from Checked List Box to Array
            With lstPriceLevel
                For Each iChecked As Integer In .CheckedIndices
                    ReDim Preserve aryPriceLevelIndex(aryPriceLevelIndex.Length)
                    aryPriceLevelIndex(aryPriceLevelIndex.GetUpperBound(0)) = iChecked
                Next
            End With

            With cmbRoundToNoOfDecimal
                If .SelectedIndex < 0 Then
                    iRoundToDecimal = 2
                Else
                    iRoundToDecimal = .SelectedIndex
                End If
            End With

            Dim iBaseItemPriceCol As Integer

            With grdPriceLevel
                ' Validation is turned off while the cells are overwritten.
                .CausesValidation = False
                ' The first price level column is treated as the base price that every checked
                ' level is discounted from.
                iBaseItemPriceCol = .TableStyles(0).GridColumnStyles.Count - _typPriceLevel.Length
                For lPriceLevelArrayIndex As Integer = 0 To aryPriceLevelIndex.Length - 1
                    lPriceLevelIndex = .Columns_Count - _typPriceLevel.Length + aryPriceLevelIndex(lPriceLevelArrayIndex)
                    ' Uses the default discount of the level at the checked index; for example, 15
                    ' gives a ratio of 0.15.
                    decRatio = CDec(_typPriceLevel(aryPriceLevelIndex(lPriceLevelArrayIndex)).DefaultDiscount / 100)
                    For lIndex_Row As Integer = 0 To .Rows_Count - 1
                        ' For example, a base of 100 with a ratio of 0.15 gives 100 - 15 = 85,
                        ' which is then rounded to the chosen decimals and by digit.
                        Dim decBasePrice As Decimal = .Item(lIndex_Row, iBaseItemPriceCol)
                        decPrice = Math.Round(decBasePrice - (decBasePrice * decRatio), iRoundToDecimal)
                        decPrice = GetCustomisedRoundingResult(decPrice)
                        .Item(lIndex_Row, lPriceLevelIndex) = decPrice
                    Next
                Next
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''---------------------------------------------------------------------------
    ''' <summary>
    ''' Get customised rounding result
    ''' </summary>
    ''' <returns>Result Of furthest place value</returns>
    ''---------------------------------------------------------------------------
    Private Function GetCustomisedRoundingResult(ByVal decAmount As Decimal) As Decimal
        ' The input is the result until a rule applies, so an unticked Rounding box, an unknown
        ' direction or a caught error returns the amount unchanged.
        GetCustomisedRoundingResult = decAmount
        Try
            Dim iLeastSignificantDigit As Integer = 0

            ' Check if use rounding is ticked
            If chkRounding.Checked = True Then
                ' Get least significant digit from decAmount
                Dim lLength As Long = decAmount.ToString().Length
                ' The last character of the amount's text is taken as its final digit; for 12.34
                ' that is 4.
                iLeastSignificantDigit = CInt(Val(decAmount.ToString.Substring(lLength - 1)))

                ' Get where is the current decimal place point 
                Dim decCurrentDecimalPlacePoint As Decimal = InStrRev(decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture), ".")
                Dim decTwoSignificantFigures As Decimal
                If decCurrentDecimalPlacePoint > 0 Then
                    ' The value of one unit in the last shown place. For 12.34, the length is 5
                    ' and the point is at 3, so the unit is 1/10^2 = 0.01; a whole number uses 1.
                    decTwoSignificantFigures = CDec(1 / (10 ^ (lLength - decCurrentDecimalPlacePoint)))
                Else
                    decTwoSignificantFigures = 1
                End If

                ' The rule is chosen by the final digit. A digit beyond the table's end throws,
                ' and the catch below reports it.
                With _typRounding(iLeastSignificantDigit)
                    Select Case .DirectionID
                        ' Up moves to the next larger value ending in NearestValue. For 12.34,
                        ' nearest 9 adds 5 units to give 12.39, and nearest 0 adds 6 units to give
                        ' 12.40. An equal digit adds ten units, so 12.34 with nearest 4 gives
                        ' 12.44.
                        Case _typRoundingDirectionVar._lRoundingDirectionID_Up
                            Select Case .NearestValue
                                Case Is <= iLeastSignificantDigit
                                    GetCustomisedRoundingResult = decAmount + ((10 + (.NearestValue - iLeastSignificantDigit)) * decTwoSignificantFigures)
                                Case Is > iLeastSignificantDigit
                                    GetCustomisedRoundingResult = decAmount + ((.NearestValue - iLeastSignificantDigit) * decTwoSignificantFigures)
                            End Select
                        ' Down moves to the next smaller value ending in NearestValue. For 12.34,
                        ' nearest 9 subtracts 5 units to give 12.29, and nearest 0 subtracts 4
                        ' units to give 12.30. An equal digit subtracts ten units, so 12.34 with
                        ' nearest 4 gives 12.24.
                        Case _typRoundingDirectionVar._lRoundingDirectionID_Down
                            Select Case .NearestValue
                                Case Is >= iLeastSignificantDigit
                                    GetCustomisedRoundingResult = decAmount - ((10 - (.NearestValue - iLeastSignificantDigit)) * decTwoSignificantFigures)
                                Case Is < iLeastSignificantDigit
                                    GetCustomisedRoundingResult = decAmount + ((.NearestValue - iLeastSignificantDigit) * decTwoSignificantFigures)
                            End Select
                    End Select
                End With
            End If
        Catch ex As Exception
            ' The error is reported, and the function returns whatever value it held when the
            ' exception was raised, which is the unchanged amount if no rule had yet applied.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region


End Class
End Namespace
