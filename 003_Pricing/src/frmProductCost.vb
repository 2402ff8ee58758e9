' Lists active products with their cost on a chosen effective date and lets the user change cost
' price and floor cost in a grid, by hand or by a bulk increase, decrease or set-to rule with
' optional rounding based on the last digit. Most filter changes only start an animated pointer;
' the grid itself is refreshed through LoadDataToGrid, which runs GetSQL_ProductPricing and
' records the loaded row count in _lMaxRows. Saving first collects the changed products, asks
' about provisional costs and checks that a cost reason is present where the client preference
' requires one. It then writes each changed row, any sales order repricing and the stock
' revaluation records inside one database transaction, and commits and reloads only if all of
' these succeed. The grid's columns depend on permissions, enquiry mode, installed modules and
' client preferences, so the table style is cleared and rebuilt whenever one of those inputs
' changes.
Imports VB = Microsoft.VisualBasic
Imports DBStructure.WMS_CommonFunction
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ICSGrid
Imports Mod_Common

Namespace Pricing
''' <summary>
''' The form is bound to one connection for its lifetime. Every database call, permission check,
''' message and error report goes through _typConnection, so the constructor must receive it before
''' anything else runs.
''' </summary>
Public Class frmProductCost
    Inherits ICS_DX_Controls.ICS_DX_Form

    'Declare constuct invariables for class
    Dim _typProductCost As cls_ProductCost
    ''' <summary>
    ''' Number of rows returned by the last load. Rows at or past this index get a read-only
    ''' CostPrice, and a value of 0 turns off the reason lookup key.
    ''' </summary>
    Dim _lMaxRows As Long = 0
    ''' <summary>
    ''' Direction of the pointer animation: True moves it right and False moves it left. The timer
    ''' flips it at the ends of its range.
    ''' </summary>
    Dim _bMovement As Boolean
    ''' <summary>
    ''' Assigned on Load. Printing reports an error if it is still Nothing.
    ''' </summary>
    Dim _iPrintObject As AdvancedSearch.iPrintInterface
    ''' <summary>
    ''' Read-only mode flag. SetTableStyle, GetSQL_ProductPricing (through LoadDataToGrid) and the
    ''' grid edit handlers all read it, so a change only takes effect on the next column rebuild or
    ''' data load.
    ''' </summary>
    Private _bEnquiry As Boolean
    ''' <summary>
    ''' Re-entrancy guard for the grid edit handlers. It is set while a handler writes ReasonID and
    ''' ReasonDesc back into the grid, so the change events those writes raise are ignored.
    ''' </summary>
    Dim _bIsLoading As Boolean
    ''' <summary>
    ''' Decides the principal ID used both to filter products in the query and to scope the product
    ''' lookup. It stays core distribution unless SystemType is assigned before the form loads.
    ''' </summary>
    Dim _eSystemType As DBStructure.WMS_CommonFunction.e_SystemType = DBStructure.WMS_CommonFunction.e_SystemType.CoreDistribution
    ''' <summary>
    ''' Default values read under the PRODUCT_COST scope; the form reads COST_PRECISION_RESULT and
    ''' UPDATE_MAKE_ITEMS from it.
    ''' </summary>
    Dim _typDefaultValueVar As DBStructure.clsDefaultValueVar
    ''' <summary>
    ''' Rounding rules indexed by the last digit of an amount, 0 to 9, so
    ''' GetCustomisedRoundingResult needs at least ten entries here.
    ''' </summary>
    Dim _typRounding() As cls_Rounding
    Dim _typConnection As DBStructure.clsConnectionVars
    ''' <summary>
    ''' Supplies the up and down direction IDs that GetCustomisedRoundingResult compares with each
    ''' rule's DirectionID.
    ''' </summary>
    Dim _typRoundingDirectionVar As clsRoundingDirectionVariables

    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        _typConnection = typConnection
        ' The connection and both helpers are in place before InitializeComponent. Nothing is read
        ' from the database until the Load event.
        _typDefaultValueVar = New DBStructure.clsDefaultValueVar(typConnection, "PRODUCT_COST")
        _typRoundingDirectionVar = New clsRoundingDirectionVariables(typConnection)

        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
 
    ''' <summary>
    ''' Must be set before Load to affect results, because InitialiseTextbox and every product query
    ''' read _eSystemType when they run.
    ''' </summary>
    Property SystemType() As DBStructure.WMS_CommonFunction.e_SystemType
        Get
            Return _eSystemType
        End Get
        Set(ByVal Value As DBStructure.WMS_CommonFunction.e_SystemType)
            _eSystemType = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting True switches the form to read-only viewing: enquiry caption, full-row selection,
    ''' and hidden pricing-method group and Save button. Setting False only stores the flag and
    ''' leaves the controls as they are.
    ''' </summary>
    Public Property EnquiryMode() As Boolean
        Get
            EnquiryMode = _bEnquiry
        End Get
        Set(ByVal Value As Boolean) ' Set Enquiry Captions, controls etc
            _bEnquiry = Value
            If Value = True Then
                Me.Text = "Product Costs Enquiry"
                grdProductCost.SelectFullRow = True
                grbMethod.Visible = False
                btnSave.Visible = False

                ' In VB, Not binds tighter than And, so the inner test means "no cost-view
                ' permission but floor-cost permission". The manufacturing cost checkbox appears
                ' for every other permission combination, placed where the hidden pricing-method
                ' group was.
                If Not (Not _typConnection.chlHandler.SecurityObject.Permission("mnuViewProductCosts") And _typConnection.chlHandler.SecurityObject.Permission("mnuViewProductFloorCost")) Then
                    chkShowManufactCost.Left = grbMethod.Left
                    chkShowManufactCost.Top = lblProdGroup.Top
                    chkShowManufactCost.Visible = True
                End If

                ' SetTableStyle builds columns only when none exist and reads _bEnquiry, so an
                ' existing style must be cleared for the enquiry column set to appear. If no style
                ' exists yet, the next Resize builds it with the new mode.
                If grdProductCost.TableStyles.Count > 0 Then
                    grdProductCost.TableStyles.Clear()
                    SetTableStyle()
                    gcmlFunction.ResizeGrid(grdProductCost, grdProductCost.ColIndex("ProductDesc"), 100)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Binds an empty table that has the cost column schema to the grid. Returns True on success,
    ''' or False after reporting the error.
    ''' </summary>
    Private Function SetInitialDataview() As Boolean

        Dim dvDataView As DataView
        Dim dtListTable As DataTable
        Dim dcDataColumns As DataColumnCollection

        SetInitialDataview = False

        Try
            dtListTable = New DataTable("Table")
            dcDataColumns = dtListTable.Columns

            dcDataColumns.Add("ProductCode", System.Type.GetType("System.String"))
            dcDataColumns.Add("ProductDesc", System.Type.GetType("System.String"))
            dcDataColumns.Add("UOM", System.Type.GetType("System.String"))
            dcDataColumns.Add("ProductCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("LabourCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("OverheadCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("MaterialCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("ExternalProcCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("PackagingCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("FloorCost", System.Type.GetType("System.Decimal"))
            dcDataColumns.Add("ReasonID", System.Type.GetType("System.Int64"))
            dcDataColumns.Add("ReasonDesc", System.Type.GetType("System.String"))

            dvDataView = New DataView(dtListTable)
            grdProductCost.DataSource = dvDataView

            SetInitialDataview = True
        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid's single table style. Columns that must stay reachable by name but not be
    ''' shown get width 0 and an empty header; which columns are visible depends on permissions,
    ''' enquiry mode, the manufacturing checkbox, installed modules and the SHOW_COST_REASON
    ''' preference.
    ''' </summary>
    Private Sub SetTableStyle()

        Dim tsDataGridView As DataGridTableStyle
        Dim txtTextCol As New DataGridTextColumn
        Dim cbcTextCol As New DataGridTextColumn
        Dim fmtProductCost As String

        Try
            ' This guard makes repeated calls, such as one from every form Resize, do nothing.
            ' Callers that need a new layout clear TableStyles first.
            If grdProductCost.TableStyles.Count > 0 Then Exit Sub

            tsDataGridView = New DataGridTableStyle()

            Dim colProductID As New DataGridSelectFullRow
            Dim colUOMID As New DataGridSelectFullRow
            Dim colProductCode As New DataGridSelectFullRow
            Dim colProductDesc As New DataGridSelectFullRow
            Dim colProductGroup As New DataGridSelectFullRow
            Dim colUOM As New DataGridSelectFullRow
            Dim colEffectiveDate As New DataGridSelectFullRow
            Dim colCostPrice As New DataGridSelectFullRow
            Dim colOrigCostPrice As New DataGridSelectFullRow
            Dim colPackagingPrice As New DataGridSelectFullRow
            Dim colLabourCost As New DataGridSelectFullRow
            Dim colExternalProcCost As New DataGridSelectFullRow
            Dim colOverheadCost As New DataGridSelectFullRow
            Dim colFloorCost As New DataGridSelectFullRow
            Dim colOrigFloorCost As New DataGridSelectFullRow
            Dim colMaterialCost As New DataGridSelectFullRow

            ' ProductID and UOMID are hidden but kept in the style so the save loop and other code
            ' can read them through ColIndex.
            gcmlFunction.SetGridCol(colProductID, "ProductID", "", 0, HorizontalAlignment.Left, "", 1)
            colProductID.ReadOnly = True

            gcmlFunction.SetGridCol(colUOMID, "UOMID", "", 0, HorizontalAlignment.Left, "", 1)
            colUOMID.ReadOnly = True

            gcmlFunction.SetGridCol(colProductCode, "ProductCode", "Product Code", 120, HorizontalAlignment.Left, "", 1)
            colProductCode.ReadOnly = True

            gcmlFunction.SetGridCol(colProductDesc, "ProductDesc", "Product Description", 100, HorizontalAlignment.Left, "", 1)
            colProductDesc.ReadOnly = True

            gcmlFunction.SetGridCol(colProductGroup, "ProductGroup", "Product Group", 100, HorizontalAlignment.Left, "", 1)
            colProductGroup.ReadOnly = True

            gcmlFunction.SetGridCol(colUOM, "UOM", "Unit", 50, HorizontalAlignment.Left, "", 1)
            colUOM.ReadOnly = True

            gcmlFunction.SetGridCol(colEffectiveDate, "EffectiveDate", "Effective Date", 80, HorizontalAlignment.Center, "", 1)
            colEffectiveDate.Format = _typConnection.chlHandler.Language.Formats("Date_Short")
            colEffectiveDate.ReadOnly = True

            ' Format key for cost columns, taken from the PRODUCT_COST setting with DecimalTwo as
            ' the fallback argument. The other cost columns use their own setting keys with this
            ' key as their fallback.
            fmtProductCost = DBStructure.clsFormat.FormatNumericValue("PRODUCT_COST", _typConnection, "DecimalTwo")

            ' A user who may see floor cost but not cost price gets a zero-width CostPrice column.
            ' The floor cost column further down is then headed Cost Price instead.
            If Not _typConnection.chlHandler.SecurityObject.Permission("mnuViewProductCosts") And _typConnection.chlHandler.SecurityObject.Permission("mnuViewProductFloorCost") Then
                gcmlFunction.SetGridCol(colCostPrice, "CostPrice", "Cost Price", 0, HorizontalAlignment.Left, "", 1)
            Else
                gcmlFunction.SetGridCol(colCostPrice, "CostPrice", "Cost Price", 70, HorizontalAlignment.Right, "", 1)
            End If

            colCostPrice.Format = _typConnection.chlHandler.Language.Formats(fmtProductCost)
            ' CostPrice is the only column made editable here. CurrentCellChanged later makes it
            ' read-only on rows at or beyond the loaded row count.
            colCostPrice.ReadOnly = False

            ' OrigCostPrice holds the cost price as loaded. GetProductUpdateList,
            ' CostReasonMessageValidated and the save loop compare against it to find edited rows.
            gcmlFunction.SetGridCol(colOrigCostPrice, "OrigCostPrice", "", 0, HorizontalAlignment.Left, "", 1)

            ' Material, labour, other and overhead costs are visible only when the checkbox is
            ' ticked in enquiry mode. Otherwise they remain as zero-width columns, so the save
            ' loop can still read their values by name.
            If chkShowManufactCost.Checked And _bEnquiry Then
                gcmlFunction.SetGridCol(colMaterialCost, "MaterialCost", "Material Cost", 85, HorizontalAlignment.Right, "", 1)
            Else
                gcmlFunction.SetGridCol(colMaterialCost, "MaterialCost", "", 0, HorizontalAlignment.Left, "", 1)
            End If
            colMaterialCost.Format = _typConnection.chlHandler.Language.Formats(DBStructure.clsFormat.FormatNumericValue("PRODUCT_COST_MATERIAL", _typConnection, fmtProductCost))

            ' Packaging cost is configured only with the checkbox ticked, in enquiry mode and with
            ' Manufacturing installed. It is added to the style further down whenever enquiry mode
            ' and Manufacturing apply.
            If chkShowManufactCost.Checked Then
                If _bEnquiry Then
                    If DBStructure.clsModulesInstalled.IsModuleInst(enumICSModules.Manufacturing, _typConnection, False) Then
                        gcmlFunction.SetGridCol(colPackagingPrice, "PackagingCost", "Packaging Cost", 85, HorizontalAlignment.Right, "", 1)
                        colPackagingPrice.Format = _typConnection.chlHandler.Language.Formats(DBStructure.clsFormat.FormatNumericValue("PRODUCT_COST_PACKAGING", _typConnection, fmtProductCost))
                    End If
                End If
            End If

            If chkShowManufactCost.Checked And _bEnquiry Then
                gcmlFunction.SetGridCol(colLabourCost, "LabourCost", "Labour Cost", 70, HorizontalAlignment.Right, "", 1)
            Else
                gcmlFunction.SetGridCol(colLabourCost, "LabourCost", "", 0, HorizontalAlignment.Left, "", 1)
            End If
            colLabourCost.Format = _typConnection.chlHandler.Language.Formats(DBStructure.clsFormat.FormatNumericValue("PRODUCT_COST_LABOUR", _typConnection, fmtProductCost))

            If chkShowManufactCost.Checked And _bEnquiry Then
                gcmlFunction.SetGridCol(colExternalProcCost, "ExternalProcCost", "Other Costs", 70, HorizontalAlignment.Right, "", 1)
            Else
                gcmlFunction.SetGridCol(colExternalProcCost, "ExternalProcCost", "", 0, HorizontalAlignment.Left, "", 1)
            End If
            colExternalProcCost.Format = _typConnection.chlHandler.Language.Formats(DBStructure.clsFormat.FormatNumericValue("PRODUCT_COST_OTHER", _typConnection, fmtProductCost))

            If chkShowManufactCost.Checked And _bEnquiry Then
                gcmlFunction.SetGridCol(colOverheadCost, "OverheadCost", "Overhead Cost", 85, HorizontalAlignment.Right, "", 1)
            Else
                gcmlFunction.SetGridCol(colOverheadCost, "OverheadCost", "", 0, HorizontalAlignment.Left, "", 1)
            End If
            colOverheadCost.Format = _typConnection.chlHandler.Language.Formats(DBStructure.clsFormat.FormatNumericValue("PRODUCT_COST_OVERHEAD", _typConnection, fmtProductCost))

            ' With both permissions the column is headed Floor Cost. With floor-cost permission
            ' alone it is headed Cost Price, because the real cost price column is hidden for that
            ' user. Without floor-cost permission it is hidden.
            If _typConnection.chlHandler.SecurityObject.Permission("mnuViewProductFloorCost") Then
                If _typConnection.chlHandler.SecurityObject.Permission("mnuViewProductCosts") Then
                    gcmlFunction.SetGridCol(colFloorCost, "FloorCost", "Floor Cost", 85, HorizontalAlignment.Right, "", 1)
                Else
                    gcmlFunction.SetGridCol(colFloorCost, "FloorCost", "Cost Price", 85, HorizontalAlignment.Right, "", 1)
                End If
            Else
                gcmlFunction.SetGridCol(colFloorCost, "FloorCost", "", 0, HorizontalAlignment.Left, "", 1)
            End If

            colFloorCost.Format = _typConnection.chlHandler.Language.Formats(DBStructure.clsFormat.FormatNumericValue("FLOOR_COST", _typConnection, fmtProductCost))

            ' OrigFloorCost is the loaded floor cost, kept hidden for change detection in the same
            ' way as OrigCostPrice.
            gcmlFunction.SetGridCol(colOrigFloorCost, "OrigFloorCost", "", 0, HorizontalAlignment.Left, "", 1)


            ' Reason columns exist only when SHOW_COST_REASON is Yes. ReasonID is hidden;
            ' ReasonDesc is editable outside enquiry mode and coloured as a browse field to signal
            ' that it supports lookup.
            If DBStructure.clsClientPreferences.GetClientPrefDefaultID("SHOW_COST_REASON", _typConnection) = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                gcmlFunction.SetGridCol(cbcTextCol, "ReasonID", "", 0, HorizontalAlignment.Left, "", 1)
                cbcTextCol.ReadOnly = True

                gcmlFunction.SetGridCol(txtTextCol, "ReasonDesc", "Update Reason", 100, HorizontalAlignment.Left, "", 1)
                txtTextCol.ReadOnly = _bEnquiry
                txtTextCol.TextBox.BackColor = DBStructure.clsSystemColour.GetBrowseFieldColour(_typConnection)
                txtTextCol.TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
            End If


            'add the coloumns to the table
            With tsDataGridView
                ' MappingName ties this style to a bound table named Table. Row headers are
                ' hidden.
                .MappingName = "Table"
                .RowHeadersVisible = False
                .GridColumnStyles.Add(colProductID)
                .GridColumnStyles.Add(colUOMID)
                .GridColumnStyles.Add(colProductCode)
                .GridColumnStyles.Add(colProductDesc)
                .GridColumnStyles.Add(colProductGroup)
                .GridColumnStyles.Add(colUOM)
                .GridColumnStyles.Add(colEffectiveDate)
                .GridColumnStyles.Add(colCostPrice)
                .GridColumnStyles.Add(colOrigCostPrice)
                .GridColumnStyles.Add(colMaterialCost)

                ' Packaging is added only in enquiry mode with Manufacturing installed, which
                ' matches the only case in which it was configured above.
                If DBStructure.clsModulesInstalled.IsModuleInst(enumICSModules.Manufacturing, _typConnection, False) Then
                    If _bEnquiry Then
                        .GridColumnStyles.Add(colPackagingPrice)
                    End If
                End If

                .GridColumnStyles.Add(colLabourCost)
                .GridColumnStyles.Add(colExternalProcCost)
                .GridColumnStyles.Add(colOverheadCost)
                .GridColumnStyles.Add(colFloorCost)
                .GridColumnStyles.Add(colOrigFloorCost)

                ' The same preference test as above, so the reason columns are added only when
                ' they were configured.
                If DBStructure.clsClientPreferences.GetClientPrefDefaultID("SHOW_COST_REASON", _typConnection) = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                    .GridColumnStyles.Add(cbcTextCol)
                    .GridColumnStyles.Add(txtTextCol)
                End If
            End With 'tsDataGridView

            'add tablestyle to the collection of tablestyles
            grdProductCost.TableStyles.Add(tsDataGridView)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Saves edited costs in this order: gather changed products, the provisional prompt, the cost
    ''' reason check, the ledger date rule, the user's confirmation, the dependent-document check,
    ''' then one transaction over all grid rows. The grid is reloaded only after a successful
    ''' commit.
    ''' </summary>
    Private Sub SaveProductCosts()
        Dim lProductID As Long
        Dim decOrigCostPrice As Decimal
        Dim decCostPrice As Decimal
        Dim decOrigFloorCost As Decimal
        Dim decFloorCost As Decimal
        Dim strSQL As String
        Dim strEffectiveDate As String
        Dim i As Integer
        Dim bSucsessfullSave As Boolean
        Dim typProductCost As New cls_ProductCost
        Dim dvProdDataView As DataView
        Dim typUpdateProductCost As DBStructure.cls_UpdateProductCost = New DBStructure.cls_UpdateProductCost()
        Dim lstProductInfo As List(Of Long)
        Dim bMakeProvisional As Boolean
        Dim bRequiredCostReasonMessage As Boolean
        Dim dtEffectiveDate As DateTime
        Dim lOrigReasonID As Long = 0

        Try

            ' This list drives the prompts and the confirmation count; the write loop below still
            ' scans every grid row itself.
            lstProductInfo = GetProductUpdateList()

            ' False means the user cancelled or an error occurred. bMakeProvisional comes back
            ' True only when the user answered No to the provisional question.
            If Not PromptForProvisionalFlag(lstProductInfo, bMakeProvisional) Then
                Exit Sub
            End If

            ' A True result means at least one changed cost price has no reason. The affected
            ' cells are already marked with errors, so saving stops here.
            If CostReasonMessageValidated(lstProductInfo, bRequiredCostReasonMessage) Then
                Exit Sub
            End If

            dtEffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)

            ' When stock values are stored in the general ledger, costs can only be saved with
            ' today's date. Any other date shows a warning and stops.
            If DBStructure.clsClientPreferences.GetClientPrefDefaultID("STORE_STOCK_VALUE_IN_GL", _typConnection) = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                If dtEffectiveDate <> Today Then
                    _typConnection.chlHandler.MLMsg_Handler("frmProductCost_5", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If


            ' The confirmation shows the number of changed products and the date. Any answer
            ' except Yes leaves through Exit Try, so only the cursor reset after the Try block
            ' runs.
            If _typConnection.chlHandler.MLMsg_Handler("frmProductCost_1", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, {CStr(lstProductInfo.Count), CStr(dtEffectiveDate)}) <> MsgBoxResult.Yes Then Exit Try

            ' Dependent documents are checked only when sales orders or manufacturing is
            ' installed. GetProductsToUpdate may let the user cancel. Otherwise
            ' typUpdateProductCost keeps its empty default and is still passed to
            ' UpdateProductCosts after the loop.
            If DBStructure.clsModulesInstalled.IsModuleInst(enumICSModules.SalesOrd, _typConnection, False) Or DBStructure.clsModulesInstalled.IsModuleInst(enumICSModules.Manufacturing, _typConnection, False) Then
                If IsUpdateNeeded(lstProductInfo) Then
                    typUpdateProductCost = DBStructure.clsUpdateProductCosts.GetProductsToUpdate(lstProductInfo, DBStructure.eUpdateDocumentType.ProductCost, False, dtEffectiveDate, _typConnection)
                    If typUpdateProductCost.CancelSave Then Exit Sub
                End If
            End If

            Cursor = Cursors.WaitCursor

            bSucsessfullSave = False

            strEffectiveDate = gcmlFunction.GetCalendarDate(dtpEffectiveDate)

            ' The bound view supplies EffectiveDate and ProvisionalFlag, which have no grid
            ' columns. It is read with the same index i as the grid, so grid row order and view
            ' row order must match.
            dvProdDataView = grdProductCost.DataSource

            With grdProductCost

                ' The bar advances once per grid row, whether or not that row changed.
                frmProgress.ProgressBarMaximum = .Rows_Count
                frmProgress.Visible = True
                frmProgress.ProgressBarValue = frmProgress.ProgressBarMinimum

                'BeginTransaction
                _typConnection.dbcConnector.BeginTransaction()

                ' Each grid row is visited, but only rows whose cost price or floor cost differs
                ' from the loaded value are written. All writes belong to the transaction begun
                ' just above.
                For i = 0 To .Rows_Count - 1
                    lProductID = CType(Val(.Item(i, .ColIndex("ProductID"))), Long)
                    decCostPrice = gcmlFunction.GetValue(.Item(i, .ColIndex("CostPrice")).ToString(), 6)
                    decOrigCostPrice = gcmlFunction.GetValue(.Item(i, .ColIndex("OrigCostPrice")).ToString(), 6)

                    decFloorCost = gcmlFunction.GetValue(.Item(i, .ColIndex("FloorCost")).ToString(), 6)
                    decOrigFloorCost = gcmlFunction.GetValue(.Item(i, .ColIndex("OrigFloorCost")).ToString(), 6)

                    ' ReasonID comes from the row only when SHOW_COST_REASON is Yes; otherwise it
                    ' stays 0 for every row.
                    If DBStructure.clsClientPreferences.GetClientPrefDefaultID("SHOW_COST_REASON", _typConnection) = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                        lOrigReasonID = CType(Val(.Item(i, .ColIndex("ReasonID"))), Long)
                    End If

                    If decOrigCostPrice <> decCostPrice Or decOrigFloorCost <> decFloorCost Then
                        typProductCost.ProductID = lProductID
                        typProductCost.CostPrice = decCostPrice
                        typProductCost.EffectiveDate = strEffectiveDate
                        typProductCost.LabourCost = gcmlFunction.GetValue(.Item(i, .ColIndex("LabourCost")).ToString(), 6)
                        typProductCost.OverheadCost = gcmlFunction.GetValue(.Item(i, .ColIndex("OverheadCost")).ToString(), 6)
                        typProductCost.MaterialCost = gcmlFunction.GetValue(.Item(i, .ColIndex("MaterialCost")).ToString(), 6)
                        typProductCost.ExternalProcCost = gcmlFunction.GetValue(.Item(i, .ColIndex("ExternalProcCost")).ToString(), 6)
                        typProductCost.ReasonID = lOrigReasonID

                        Dim bIsProvisional As Boolean = False

                        ' The new record is provisional only when it replaces a provisional cost
                        ' on the same date and the user answered No. For example, a provisional
                        ' cost already dated the chosen day plus a Yes answer gives flag No and
                        ' sets bIsProvisional, so sales order lines are repriced. A different date
                        ' or no existing cost always gives No.
                        If IsDBNull(dvProdDataView(i).Item("EffectiveDate")) OrElse strEffectiveDate <> dvProdDataView(i).Item("EffectiveDate") Then
                            typProductCost.ProvisionalFlag = DBConnector.YesNoType.No
                        ElseIf dvProdDataView(i).Item("ProvisionalFlag") = YesNoType.Yes And bMakeProvisional Then
                            typProductCost.ProvisionalFlag = DBConnector.YesNoType.Yes
                        Else
                            typProductCost.ProvisionalFlag = DBConnector.YesNoType.No
                            If dvProdDataView(i).Item("ProvisionalFlag") = YesNoType.Yes Then
                                bIsProvisional = True
                            End If
                        End If

                        ' The reference type comes from the PRODUCT_COST_TYPE parameter;
                        ' ReferenceID 0 means the record has no linked document.
                        typProductCost.ReferenceTypeID = DBStructure.clsParamVar.GetID(_typConnection, "PRODUCT_COST_TYPE", enumParameters_Types.PRODUCT_COST_TYPE, ManageParameters.ReturnTypes.NumField1, False)
                        typProductCost.ReferenceID = 0

                        typProductCost.FloorCost = gcmlFunction.GetValue(.Item(i, .ColIndex("FloorCost")).ToString(), 6)

                        ' The save SQL is built from the populated cost record. When the replaced
                        ' cost was provisional, it is executed at once so the sales order update
                        ' below can read the new row.
                        strSQL = clsProductCost.GetSQL_SaveProductCost(typProductCost, _typConnection.chlHandler, _typConnection.prmParameters)
                        If bIsProvisional Then 'update the sales orders/lines 
                            If Not _typConnection.dbcConnector.ExecTransaction(strSQL) Then
                                Exit For
                            End If
                            ' Each matching sales order line takes its unit cost and provisional
                            ' flag from the latest ProductCost on or before the despatch date, or
                            ' the order date when there is no despatch date.
                            strSQL = "UPDATE SalesOrderLine SET UnitCost = (SELECT TOP 1 CostPrice FROM ProductCost WHERE ProductID = " & lProductID
                            strSQL += " AND EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC) "
                            strSQL += ", ProductCostProvisionalFlag = (SELECT TOP 1 ProvisionalFlag FROM ProductCost WHERE ProductID = " & lProductID
                            strSQL += " AND EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC) "
                            strSQL += " FROM SalesOrderLine "
                            strSQL += " INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID "
                            ' Orders with no despatch date compare as 1900-01-01, so only orders
                            ' despatched on or after the effective date match.
                            strSQL += " WHERE ISNULL(SalesOrder.DespatchDate, '1900-01-01') >= " & _typConnection.dbcConnector.Date2SQL(CDate(strEffectiveDate))
                            strSQL += " AND SalesOrderLine.ProductID = " & lProductID
                        End If

                        ' Runs either the cost save or, for a formerly provisional cost, the sales
                        ' order repricing. A failure ends the loop early, which the check after
                        ' the loop detects.
                        If Not _typConnection.dbcConnector.ExecTransaction(strSQL) Then
                            Exit For
                        End If

                        ' One revaluation entry per changed product records the old and new cost
                        ' price, and InsertStockRevaluationForAllWarehouses writes it for all
                        ' warehouses within the same transaction.
                        Dim typStockRevalProduct As New DBStructure.cls_WMS_StockRevaluation
                        Dim bInserted As Boolean

                        typStockRevalProduct.ProductID = lProductID
                        typStockRevalProduct.UpdatedDate = Now()
                        typStockRevalProduct.UpdatedBy = _typConnection.chlHandler.UserID
                        typStockRevalProduct.NewCostPrice = decCostPrice
                        typStockRevalProduct.PrevCostPrice = decOrigCostPrice

                        bInserted = DBStructure.clsWMS_StockRevaluation.InsertStockRevaluationForAllWarehouses(typStockRevalProduct, _typConnection)

                        If Not bInserted Then
                            Exit For
                        End If
                    End If
                    ' Refresh repaints the progress bar while the loop runs, without processing other input.
                    frmProgress.ProgressBarValue += 1
                    frmProgress.Refresh()
                Next

                ' A For loop that finishes normally leaves i equal to Rows_Count. Exit For leaves
                ' it lower: with 5 rows and a failure on the third, i is 2 and the save fails.
                ' With no rows, i is 0, which equals the count, and counts as success.
                If i >= .Rows_Count Then
                    bSucsessfullSave = True
                End If

                If bSucsessfullSave Then
                    ' Dependent-document updates run last, still inside the transaction, so a
                    ' failure there also rolls back every cost written above.
                    bSucsessfullSave = DBStructure.clsUpdateProductCosts.UpdateProductCosts(typUpdateProductCost, _typConnection)
                End If

                If bSucsessfullSave Then
                    ' The commit result decides success, so a failed commit also goes through
                    ' rollback and error reporting.
                    bSucsessfullSave = _typConnection.dbcConnector.CommitTransaction
                End If

                ' On any failure the whole batch is rolled back and the connector's last error is
                ' shown.
                If Not bSucsessfullSave Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' Reloading copies the saved values into the Orig columns, so the rows no longer
                ' count as changed.
                If bSucsessfullSave Then
                    LoadDataToGrid(False)
                    _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                End If

                frmProgress.ProgressBarValue = frmProgress.ProgressBarMaximum
            End With

        Catch ex As Exception
            ' An exception anywhere in the sequence also rolls back the transaction after the
            ' error is reported.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _typConnection.dbcConnector.RollbackTransaction()
        End Try

        ' Restores the cursor after success, failure, Exit Try or an exception. The earlier Exit
        ' Sub returns all happen before the wait cursor is set.
        Cursor = System.Windows.Forms.Cursors.Default

    End Sub

    ''' <summary>
    ''' Decides whether dependent documents must be gathered before saving. More than 20 products
    ''' returns True without a query. An empty list returns False. Otherwise the answer is True only
    ''' when Manufacturing is installed and an active formula line uses one of the products.
    ''' </summary>
    Private Function IsUpdateNeeded(ByVal lstProducts As List(Of Long)) As Boolean

        Dim strSQL As String = ""
        Dim dsDataset As DataSet

        Try
            If lstProducts.Count > 20 Then
                Return True
            ElseIf lstProducts.Count = 0 Then
                Return False
            End If

            ' IDs are Long values written straight into the IN list, for example "IN(5, 12, 40 )".
            ' The active test uses the numeric value of YesNoType.Yes.
            If DBStructure.clsModulesInstalled.IsModuleInst(enumICSModules.Manufacturing, _typConnection, False) Then 'first check if this product is used in any manufacturing formulas
                strSQL = "SELECT TOP 1 FML_FormulaLine.ID FROM FML_FormulaLine "
                strSQL += " INNER JOIN FML_Formula ON FML_Formula.ID = FML_FormulaLine.FormulaID "
                strSQL += " WHERE FML_FormulaLine.ProductID IN("
                For iProd As Integer = 0 To lstProducts.Count - 1
                    If iProd > 0 Then
                        strSQL += ", "
                    End If
                    strSQL &= lstProducts(iProd)
                Next
                strSQL += " ) AND FML_Formula.Active = " & DBConnector.YesNoType.Yes
            Else
                Return False
            End If

            dsDataset = _typConnection.dbcConnector.GetDataSet(strSQL)

            ' An empty result means no formula uses the products. A query error is reported and
            ' treated as "no update needed" rather than stopping the save.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
            End Select

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the IDs of rows whose cost price or floor cost differs from the loaded value. If an
    ''' error occurs, the IDs gathered so far are still returned.
    ''' </summary>
    Private Function GetProductUpdateList() As List(Of Long)

        Dim lstProductInfo As New List(Of Long)
        Dim dvProdDataView As DataView

        Try
            dvProdDataView = CType(grdProductCost.DataSource, DataView)

            For i As Integer = 0 To dvProdDataView.Count - 1
                ' A null current value never counts as a change. Both conditions use Or, so both
                ' sides are evaluated for every row.
                If (Not IsDBNull(dvProdDataView(i).Item("CostPrice")) AndAlso dvProdDataView(i).Item("CostPrice") <> dvProdDataView(i).Item("OrigCostPrice")) _
                            Or (Not IsDBNull(dvProdDataView(i).Item("FloorCost")) AndAlso dvProdDataView(i).Item("FloorCost") <> dvProdDataView(i).Item("OrigFloorCost")) Then
                    lstProductInfo.Add(CType(dvProdDataView(i).Item("ProductID"), Long))
                End If
            Next

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return lstProductInfo

    End Function

    ''' <summary>
    ''' Counts the changed products whose current cost is provisional and dated on the chosen
    ''' effective date, and asks the user what to do with them. Returns False only on Cancel or an
    ''' error; with no such products it returns True without asking.
    ''' </summary>
    Private Function PromptForProvisionalFlag(ByVal lstProductsToUpdate As List(Of Long), ByRef bMakeProvisional As Boolean) As Boolean
        Dim dvDataView As DataView
        Dim strProductsUpdated As String = ""
        Dim iProvisionalCount As Integer
        Dim msgResult As MsgBoxResult

        Try
            'Check whether there are any provisional products to be updated
            dvDataView = New DataView(CType(CType(grdProductCost.DataSource, DataView).Table, DataTable))

            For Each lProductID As Long In lstProductsToUpdate
                dvDataView.RowFilter = "ProductID = " & lProductID
                If dvDataView.Count > 0 Then
                    If dvDataView(0).Item("ProvisionalFlag") = YesNoType.Yes Then
                        If dvDataView(0).Item("EffectiveDate") = dtpEffectiveDate.Value.Date Then
                            If strProductsUpdated <> "" Then strProductsUpdated += vbCrLf
                            ' The message lists at most ten products. When an eleventh qualifies,
                            ' "..." is appended and the scan stops, so iProvisionalCount never
                            ' goes above 10.
                            If iProvisionalCount = 10 Then
                                strProductsUpdated += "..."
                                Exit For
                            End If
                            strProductsUpdated += dvDataView(0).Item("ProductCode").ToString & " - " & dvDataView(0).Item("ProductDesc").ToString
                            iProvisionalCount += 1
                        End If
                    End If
                End If
            Next

            If iProvisionalCount > 0 Then 'there are provisional products to be processed - ask the user whether to update them.
                ' OkCancel (1) plus AbortRetryIgnore (2) gives style 3, the Yes/No/Cancel button
                ' set. Cancel aborts, No keeps matching costs provisional, and Yes leaves
                ' bMakeProvisional False.
                msgResult = _typConnection.chlHandler.MLMsg_Handler("frmProductCost_4", MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, {strProductsUpdated})
                If msgResult = MsgBoxResult.Cancel Then
                    Return False
                ElseIf msgResult = MsgBoxResult.No Then
                    bMakeProvisional = True
                End If
            End If

            Return True

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reloads the grid with the current filters and hides the progress display left visible by an
    ''' earlier save.
    ''' </summary>
    Private Sub ListData()

        Try
            LoadDataToGrid(False)
            frmProgress.Visible = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SaveProductCosts()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub btnBrowseProdGroup_Click(sender As Object, e As System.EventArgs) Handles btnBrowseProdGroup.Click
        Try
            txtProductGroup.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseProduct_Click(sender As Object, e As System.EventArgs) Handles btnBrowseProduct.Click
        Try
            txtProduct.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click
        Try
            AdvancedSearch.clsExportClass.ExportFile(Me.grdProductCost, Me.Text, False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        Try
            ' The print object is created in the Load handler. If it is missing, the thrown
            ' exception goes to the common error handler.
            If Not _iPrintObject Is Nothing Then
                _iPrintObject.Print(Me, grdProductCost, enumPaperLayoutType.Landscape, _typConnection.chlHandler, "", Nothing)
            Else
                Throw New Exception("No print object has been set")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnListProduct_Click(sender As Object, e As EventArgs) Handles btnListProducts.Click
        Try
            ListData()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnReportGroup_Click(sender As Object, e As EventArgs) Handles btnReportGroup.Click
        Try
            txtReportGroup.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnPreviewResult_Click(sender As Object, e As EventArgs) Handles btnPreviewResult.Click
        Try
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            FillPriceToGrid()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Loads the rounding rules, sets the date to today, wires the lookup boxes, binds an empty
    ''' grid and selects the default pricing method. The pointer is then shown so the user knows to
    ''' press List.
    ''' </summary>
    Private Sub frmProductCost_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim typRounding As New clsRounding(_typConnection)
            _typRounding = typRounding.GetRounding()
            ' Fewer than ten rules only triggers a warning. Custom rounding indexes rules by the
            ' digits 0 to 9, so the missing entries would fail when used.
            If _typRounding.Length < 10 Then
                _typConnection.chlHandler.MLMsg_Handler("frmProductCost_3", MsgBoxStyle.Exclamation)
            End If

            _iPrintObject = New DBStructure.clsPrintObject
            dtpEffectiveDate.Value = Now

            InitialiseTextbox()
            ' Loading mode adds the "Product.ID = -1" filter, which binds the column layout
            ' without listing every product.
            LoadDataToGrid(True)

            rdoIncreaseBy.Checked = True
            rdoDollars.Checked = True

            ' Started last because setting the date and the radio buttons above can raise handlers
            ' that also show the pointer.
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gives each lookup box the central handler, limits product lookups to the current principal,
    ''' and preselects the rounding-decimals combo from the stored precision.
    ''' </summary>
    Private Sub InitialiseTextbox()
        Try
            txtProductGroup.CentralHandler = _typConnection.chlHandler
            txtProduct.CentralHandler = _typConnection.chlHandler
            txtProduct.SearchField1Value = GetIMS_PrincipalID(_eSystemType, _typConnection)
            txtProduct.DetailsObject = New DBStructure.clsProduct
            ' The stored precision is used as the combo index, with out-of-range values clamped.
            ' For example, 8 becomes 6, -1 becomes 3, and 2 stays 2. This relies on combo item n
            ' meaning n decimals.
            Dim lDecimalMaxLength As Integer = CType(Val(_typDefaultValueVar.GetValue("COST_PRECISION_RESULT", DBStructure.clsDefaultValueVar.EnumReturnValue.ID)), Integer)
            Select Case lDecimalMaxLength
                Case Is < 0
                    lDecimalMaxLength = 3
                Case Is > 6
                    lDecimalMaxLength = 6
            End Select
            cmbRoundToNoOfDecimal.SelectedIndex = lDecimalMaxLength
            txtReportGroup.CentralHandler = _typConnection.chlHandler
            ' The hidden browse box used by LoadCostReason needs the handler before any reason
            ' lookup.
            _txtBrowseBox.CentralHandler = _typConnection.chlHandler
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking the progress display toggles the form background between black and gray,
    ''' using Tag "1" to remember the black state.
    ''' </summary>
    Private Sub frmProgress_DoubleClick(sender As Object, e As EventArgs) Handles frmProgress.DoubleClick
        Try
            If Me.Tag = "1" Then
                Me.BackColor = System.Drawing.Color.Gray
                Me.Tag = ""
            Else
                Me.BackColor = System.Drawing.Color.Black
                Me.Tag = "1"
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' SetTableStyle exits once a style exists, so only the first Resize actually builds the
    ''' columns.
    ''' </summary>
    Private Sub frmProductCost_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            SetTableStyle()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdProductCost_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdProductCost.Resize
        Try
            gcmlFunction.ResizeGrid(grdProductCost, grdProductCost.ColIndex("ProductDesc"), 100)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdProductCost_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdProductCost.CurrentCellChanged
        Try

            Dim bReadOnlyCell As Boolean
            ' Rows at or past the loaded count are not from the database, so their cost price
            ' cannot be edited. For example, with 10 loaded rows, row index 10 becomes read-only.
            bReadOnlyCell = (grdProductCost.CurrentRowIndex >= _lMaxRows)
            grdProductCost.TableStyles(0).GridColumnStyles(grdProductCost.ColIndex("CostPrice")).ReadOnly = bReadOnlyCell
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    '--------------------------------------------------------------------------
    ' Name          :   GetSQL_ProductPricing
    ' Description   :   This generates the SQL to list product pricing
    ' Modified      :   14-Jul-2010     Added Product Code
    '--------------------------------------------------------------------------
    Private Function GetSQL_ProductPricing(bIsLoading As Boolean, bEnquiry As Boolean) As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT " & vbNewLine
            strSQL += "    Product.ID As [ProductID] " & vbNewLine
            strSQL += "   ,Product.Sales_UOMID As [UOMID]  " & vbNewLine
            strSQL += "   ,Product.Code As [ProductCode] " & vbNewLine
            strSQL += "   ,Product.LongDescription As [ProductDesc] " & vbNewLine
            strSQL += "   ," & DBStructure.clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "P_ProdGroup", "P_ProdGroup_ML", "ProductGroup")
            strSQL += "   ," & DBStructure.clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "P_UOM", "P_UOM_ML", "UOM")
            strSQL += "   ,ProductCost.EffectiveDate AS [EffectiveDate] " & vbNewLine
            ' Each cost falls back to 0 when a product has no cost on or before the date, so
            ' products without a cost still appear and can be given one.
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[CostPrice]" & vbNewLine
            strSQL += "   END AS [CostPrice] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[CostPrice]" & vbNewLine
            ' The same value is returned again as OrigCostPrice, unchanged by edits, so save logic
            ' can tell which rows were changed. FloorCost and OrigFloorCost below follow the same
            ' pattern.
            strSQL += "   END AS [OrigCostPrice] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[LabourCost]" & vbNewLine
            strSQL += "   END AS [LabourCost] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[OverheadCost]" & vbNewLine
            strSQL += "   END AS [OverheadCost] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[MaterialCost]" & vbNewLine
            strSQL += "   END AS [MaterialCost] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[ExternalProcCost]" & vbNewLine
            strSQL += "   END AS [ExternalProcCost] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[PackagingCost]" & vbNewLine
            strSQL += "   END AS [PackagingCost] " & vbNewLine
            ' Products without a cost get a provisional flag of 0.
            strSQL += " , ISNULL(ProductCost.ProvisionalFlag, 0.000000) AS ProvisionalFlag " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[FloorCost]" & vbNewLine
            strSQL += "   END AS [FloorCost] " & vbNewLine
            strSQL += "   , CASE WHEN ProductCost.ProductID IS NULL THEN " & vbNewLine
            strSQL += "       0.000000 " & vbNewLine
            strSQL += "   ELSE " & vbNewLine
            strSQL += "       ProductCost.[FloorCost]" & vbNewLine
            strSQL += "   END AS [OrigFloorCost] " & vbNewLine
            ' In enquiry mode the real reason ID and its description are read from the joined
            ' reason parameter.
            If bEnquiry Then
                strSQL += "   , ReasonID " & vbNewLine
                strSQL += "   , P_ProductCostReason.Description AS ReasonDesc " & vbNewLine
            Else '#3551 always include the reasonID in the grid so even a user with no permission
                'to view the reason will not get it changed accidentally when doing a fill price 
                strSQL += "   , 0 AS ReasonID" & vbNewLine
                strSQL += "   , '' AS ReasonDesc " & vbNewLine
            End If
            strSQL += " FROM " & vbNewLine
            strSQL += "   [Product] " & vbNewLine
            ' Group and unit codes use the multilingual parameter tables for the current language,
            ' through GetSQL_MLField.
            strSQL += "   LEFT JOIN [Param] AS [P_UOM] ON Product.SOH_UOMID = P_UOM.ID " & vbNewLine
            strSQL += "   LEFT JOIN [Param_ML] AS [P_UOM_ML] ON (P_UOM.ID = P_UOM_ML.ID AND P_UOM_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            strSQL += "   LEFT JOIN [Param] AS [P_ProdGroup] ON Product.ProductGroupID = P_ProdGroup.ID "
            strSQL += "   LEFT JOIN [Param_ML] AS [P_ProdGroup_ML] ON (P_ProdGroup.ID = P_ProdGroup_ML.ID AND P_ProdGroup_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ")" & vbNewLine

            ' The inner join keeps only products in the chosen report group. Without a group, no
            ' report group filter applies.
            If txtReportGroup.ID > 0 Then '#5523
                strSQL += "   INNER JOIN [ProdReportGroup] ON "
                strSQL += "   ( "
                strSQL += "   Product.ID = ProdReportGroup.ProductID "
                strSQL += "   AND ProdReportGroup.GroupID = " & txtReportGroup.ID
                strSQL += "   ) " & vbNewLine
            End If

            strSQL += "   LEFT JOIN " & vbNewLine
            strSQL += "   ( " & vbNewLine
            ' The derived ProductCost table comes from clsProductCost.GetSQL_ProductCost for the
            ' selected date, joined one row per product.
            strSQL += clsProductCost.GetSQL_ProductCost(gcmlFunction.GetCalendarDate(dtpEffectiveDate), _typConnection) & vbNewLine
            strSQL += "   ) AS [ProductCost] ON (Product.ID = ProductCost.ProductID) " & vbNewLine
            strSQL += "   LEFT JOIN [Param] AS [P_ProductCostReason] ON ProductCost.ReasonID = P_ProductCostReason.ID "
            strSQL += " WHERE " & vbNewLine
            strSQL += "   Product.Active = " & YesNoType.Yes & vbNewLine
            strSQL += "   AND Product.PrincipalID = " & GetIMS_PrincipalID(_eSystemType, _typConnection) & vbNewLine

            If txtProductGroup.ID > 0 Then
                strSQL += "   AND Product.ProductGroupID = " & txtProductGroup.ID
            End If

            If txtProduct.ID > 0 Then
                strSQL += "   AND Product.ID = " & txtProduct.ID
            End If

            If bIsLoading Then
                strSQL += "   AND Product.ID = -1 "  'don'p show all products at start - too many!
            End If

            ' Maintenance mode hides make items unless UPDATE_MAKE_ITEMS is set to something other
            ' than No. An unset value (0) also hides them.
            If Not bEnquiry Then 'in maintenance mode if there is no setting so that make items products can be updates - only show products that can be updated.
                Dim lProdTypID As Long = CType(Val(_typDefaultValueVar.GetValue("UPDATE_MAKE_ITEMS", DBStructure.clsDefaultValueVar.EnumReturnValue.ID)), Long)
                If lProdTypID = 0L Or lProdTypID = DBStructure.clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.No, ManageParameters.ReturnTypes.ID) Then
                    strSQL += " AND Product.MakeItem = " & YesNoType.No
                End If
            End If

            strSQL += " ORDER BY Product.[Code] " & vbNewLine
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an error, whatever SQL was built so far is returned; it may be partial or empty.
        Return strSQL
    End Function

    ''' <summary>
    ''' Runs the pricing query with the current filters and mode and binds the result. It also
    ''' records the row count used by the edit checks and stops the pointer, which shows that the
    ''' grid matches the filters.
    ''' </summary>
    Private Sub LoadDataToGrid(Optional bIsLoading As Boolean = False)

        Dim dvDataView As DataView
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_ProductPricing(bIsLoading, _bEnquiry)

            dvDataView = _typConnection.dbcConnector.GetDataView(strSQL)
            If dvDataView Is Nothing OrElse _
               dvDataView.Table Is Nothing Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' The row count is taken before binding. CurrentCellChanged and colReasonDesc_Keydown
            ' depend on it.
            _lMaxRows = dvDataView.Count
            grdProductCost.DataSource = dvDataView

            HideFinger()
        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Changing a filter does not reload the grid; it only starts the pointer prompting the user to
    ''' list again.
    ''' </summary>
    Private Sub txtProductGroup_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProductGroup.ID_Changed
        Try
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Picking one product lists it at once. Clearing the product only prompts, as the other
    ''' filters do.
    ''' </summary>
    Private Sub txtProduct_ID_Changed(sender As Object, e As EventArgs) Handles txtProduct.ID_Changed
        Try
            If txtProduct.ID > 0 Then
                ListData()
            Else
                ShowFinger()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtReportGroup_ID_Changed(sender As Object, e As EventArgs) Handles txtReportGroup.ID_Changed
        Try
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub dtpEffectiveDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            ShowFinger()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The pointer signals that the filters changed since the last list. The timer drives its
    ''' movement.
    ''' </summary>
    Public Sub ShowFinger()
        Try
            picHandPointer.Visible = True
            tmrHandPointer.Enabled = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub HideFinger()
        Try
            tmrHandPointer.Enabled = False
            picHandPointer.Visible = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the pointer 2 pixels per tick between 2 and 14 pixels right of the List button. For
    ''' example, with Left 100 and Width 80 it oscillates between about 182 and 194, reversing when
    ''' it passes either end.
    ''' </summary>
    Private Sub tmrHandPointer_Tick(sender As Object, e As EventArgs) Handles tmrHandPointer.Tick
        Try
            Dim iPicPos As Integer = btnListProducts.Left + btnListProducts.Width + 2
            Dim iPicMaxPos As Integer = btnListProducts.Left + btnListProducts.Width + 14

            ' Check if we need to change the scroll Direction
            If picHandPointer.Location.X < iPicPos Then
                _bMovement = True
            ElseIf picHandPointer.Location.X > iPicMaxPos Then
                _bMovement = False
            End If

            ' Do the movement
            If _bMovement = False Then
                picHandPointer.Left = picHandPointer.Left - 2
            Else
                picHandPointer.Left = picHandPointer.Left + 2
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoIncreaseBy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoIncreaseBy.CheckedChanged
        Try
            With rdoIncreaseBy
                If .Checked Then
                    ' Each choice moves the amount box beside the selected option through
                    ' PricingMethodTypeChanged.
                    PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoDecreaseBy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoDecreaseBy.CheckedChanged
        Try
            With rdoDecreaseBy
                If .Checked Then
                    PricingMethodTypeChanged(.Top)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub rdoSetAmountTo_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoSetAmountTo.CheckedChanged
        Try
            With rdoSetAmountTo
                If .Checked Then
                    ' Set amount to passes True, which forces dollars and disables percent.
                    PricingMethodTypeChanged(.Top, True)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the pricing inputs next to the chosen method. Set amount to allows only a fixed value,
    ''' so dollars is forced and percent is disabled; the other methods re-enable percent.
    ''' </summary>
    Private Sub PricingMethodTypeChanged(ByVal iTop As Integer, Optional ByVal bIsSetAmountTo As Boolean = False)
        Try
            If bIsSetAmountTo Then 'If set amount to, then only $ can be selected - so set it and disable percents
                rdoDollars.Checked = True
                rdoPercents.Enabled = False
            Else
                rdoPercents.Enabled = True
            End If

            'shift the type panel to align accordingly to the increase/decrease price/amount type choosen
            txtAmount.Top = iTop - 2
            ' The amount box sits 2 pixels and the unit panel 14 pixels above the selected
            ' option's top.
            pnlType.Top = iTop - 14
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' When custom rounding is ticked, moves the amount's last digit to the rule's nearest value at
    ''' the same decimal place; otherwise the amount is returned unchanged. Errors are reported and
    ''' the amount computed so far is returned.
    ''' </summary>
    Private Function GetCustomisedRoundingResult(ByVal decAmount As Decimal) As Decimal
        Dim decResults As Decimal = decAmount
        Try
            Dim iRoundUp As Integer = 0
            Dim lLength As Long = 0

            If chkRounding.Checked Then 'If Customised Rounding is required then do rounding

                ' The last character of the text form is the last digit, which selects the rule.
                ' For 12.34 it is 4.
                lLength = decAmount.ToString.Length
                iRoundUp = CType(Val(decAmount.ToString.Substring(lLength - 1)), Integer)

                ' dblMod becomes one unit in the last place. For 12.34 the length is 5 and the
                ' point is at position 3, so the step is 1/10^2 = 0.01. A whole number such as 123
                ' steps by 1.
                Dim dblMod As Decimal = InStrRev(decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture), ".")
                If dblMod > 0 Then
                    dblMod = 1 / (10 ^ (lLength - dblMod))
                Else
                    dblMod = 1
                End If

                ' Worked with 12.34 (digit 4, step 0.01). Up to 9 gives 12.34 + 5 × 0.01 = 12.39.
                ' Up to 0 gives 12.34 + (10 − 4) × 0.01 = 12.40. Up to a value equal to the digit
                ' adds a full 10 steps.
                Select Case _typRounding(iRoundUp).DirectionID
                    Case _typRoundingDirectionVar._lRoundingDirectionID_Up
                        If _typRounding(iRoundUp).NearestValue <= iRoundUp Then
                            decResults = decAmount + ((10 + (_typRounding(iRoundUp).NearestValue - iRoundUp)) * dblMod)
                        ElseIf _typRounding(iRoundUp).NearestValue > iRoundUp Then
                            decResults = decAmount + ((_typRounding(iRoundUp).NearestValue - iRoundUp) * dblMod)
                        End If
                    Case _typRoundingDirectionVar._lRoundingDirectionID_Down
                        ' Down to 9 from 12.34 gives 12.34 − (10 − 5) × 0.01 = 12.29. Down to 0
                        ' gives 12.34 − 4 × 0.01 = 12.30. Down to a value equal to the digit
                        ' subtracts a full 10 steps.
                        If _typRounding(iRoundUp).NearestValue >= iRoundUp Then
                            decResults = decAmount - ((10 - (_typRounding(iRoundUp).NearestValue - iRoundUp)) * dblMod)
                        ElseIf _typRounding(iRoundUp).NearestValue < iRoundUp Then
                            decResults = decAmount + ((_typRounding(iRoundUp).NearestValue - iRoundUp) * dblMod)
                        End If
                End Select

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decResults
    End Function

    ''' <summary>
    ''' After confirmation, rewrites CostPrice on every grid row using the chosen method and amount,
    ''' rounds it to the chosen decimals and then applies custom rounding. Nothing is saved until
    ''' Save is pressed.
    ''' </summary>
    Private Sub FillPriceToGrid()
        Try
            If _typConnection.chlHandler.MLMsg_Handler("frmProductCost_2", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) <> MsgBoxResult.Yes Then Exit Sub

            ' Lets the confirmation dialog close and the form repaint before the loops run.
            Application.DoEvents()
            Dim decAmount As New Decimal(0)
            Dim intPrecision As Integer = 0
            Dim decNewPrice As New Decimal(0)

            With cmbRoundToNoOfDecimal
                ' With no decimals chosen, prices are rounded to 2 places.
                If .SelectedIndex < 0 Then
                    intPrecision = 2
                Else
                    intPrecision = .SelectedIndex
                End If

            End With

            decAmount = gcmlFunction.GetValue(txtAmount.Text, 6)

            With grdProductCost
                If rdoIncreaseBy.Checked Then
                    If rdoPercents.Checked Then
                        For i As Integer = 0 To .Rows_Count - 1
                            Dim decCurPrice As New Decimal(CType(Val(.Item(i, .ColIndex("CostPrice")).ToString()), Double))
                            ' For example, cost 10.00 increased by 15 percent at 2 decimals gives
                            ' 10 + 10 × 0.15 = 11.50 before custom rounding.
                            decNewPrice = Math.Round(decCurPrice + (decCurPrice * (decAmount / 100)), intPrecision)
                            decNewPrice = GetCustomisedRoundingResult(decNewPrice)
                            .Item(i, .ColIndex("CostPrice")) = decNewPrice
                        Next
                    ElseIf rdoDollars.Checked Then
                        For i As Integer = 0 To .Rows_Count - 1
                            ' Adds the fixed amount to each current price. For example, 10.00 plus
                            ' 2.5 gives 12.50.
                            decNewPrice = Math.Round(CDec(Val(.Item(i, .ColIndex("CostPrice")).ToString())) + decAmount, intPrecision)
                            decNewPrice = GetCustomisedRoundingResult(decNewPrice)
                            .Item(i, .ColIndex("CostPrice")) = decNewPrice
                        Next
                    End If

                ElseIf rdoDecreaseBy.Checked Then
                    If rdoPercents.Checked Then
                        For i As Integer = 0 To .Rows_Count - 1
                            Dim decCurPrice As New Decimal(CType(Val(.Item(i, .ColIndex("CostPrice")).ToString()), Double))
                            ' For example, cost 10.00 decreased by 15 percent gives 8.50. A
                            ' percentage above 100 would give a negative price, and nothing here
                            ' prevents that.
                            decNewPrice = Math.Round(decCurPrice - (decCurPrice * (decAmount / 100)), intPrecision)
                            decNewPrice = GetCustomisedRoundingResult(decNewPrice)
                            .Item(i, .ColIndex("CostPrice")) = decNewPrice
                        Next
                    ElseIf rdoDollars.Checked Then
                        For i As Integer = 0 To .Rows_Count - 1
                            ' Subtracts the fixed amount, so 10.00 minus 2.5 gives 7.50. The
                            ' result is not limited to zero or more.
                            decNewPrice = Math.Round(CDec(Val(.Item(i, .ColIndex("CostPrice")).ToString())) - decAmount, intPrecision)
                            decNewPrice = GetCustomisedRoundingResult(decNewPrice)
                            .Item(i, .ColIndex("CostPrice")) = decNewPrice
                        Next
                    End If
                ElseIf rdoSetAmountTo.Checked Then
                    For i As Integer = 0 To .Rows_Count - 1
                        ' Each row gets the same rounded amount, whatever its current price.
                        decNewPrice = Math.Round(decAmount, intPrecision)
                        decNewPrice = GetCustomisedRoundingResult(decNewPrice)
                        .Item(i, .ColIndex("CostPrice")) = decNewPrice
                    Next
                End If

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Show hide the FloorCost and the LabourCost as apporpraite
    Private Sub chkShowManufactCost_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowManufactCost.CheckedChanged
        Try
            ' Skipped until the form is visible, so the initial layout is built only once.
            ' Afterwards the style is cleared because SetTableStyle only builds when no style
            ' exists.
            If Not Me.Visible Then Exit Sub
            grdProductCost.TableStyles.Clear()
            SetTableStyle()
            gcmlFunction.ResizeGrid(grdProductCost, grdProductCost.ColIndex("ProductDesc"), 100)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub gdvProductCost_CellValueChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.CellValueChangedEventArgs) Handles gdvProductCost.CellValueChanged
        Try
            ' Ignored during enquiry mode, before data is bound, and while another handler is
            ' writing to the grid.
            If _bIsLoading Or _bEnquiry Or grdProductCost.DataSource Is Nothing Then Exit Sub
            _bIsLoading = True
            ' Closing the editor commits the typed text, so the reason handler reads the final
            ' cell value.
            If gdvProductCost.ActiveEditor IsNot Nothing Then
                gdvProductCost.CloseEditor()
            End If
            Select Case e.Column.FieldName
                Case "ReasonDesc"
                    colReasonDesc_ValueChanged(sender, New EventArgs)
            End Select
            _bIsLoading = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' A browse key pressed in the reason column opens the reason lookup. Handled is set so the
    ''' grid does not also act on the key.
    ''' </summary>
    Private Sub grdProductCost_ProcessGridKey(sender As Object, e As KeyEventArgs) Handles grdProductCost.ProcessGridKey
        Try
            If _bEnquiry Or _bIsLoading Then Exit Sub
            If Not gdvProductCost.OptionsBehavior.Editable Or gdvProductCost.OptionsBehavior.ReadOnly Then Exit Sub
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                If gdvProductCost.ActiveEditor IsNot Nothing Then
                    gdvProductCost.CloseEditor()
                End If
                _bIsLoading = True
                e.Handled = True
                Select Case gdvProductCost.FocusedColumn.FieldName
                    Case "ReasonDesc"
                        colReasonDesc_Keydown(sender, e)
                End Select
                _bIsLoading = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' The reason editor is shown in the browse colour to signal lookup support; other editors use
    ''' the normal window colour.
    ''' </summary>
    Private Sub gdvProductCost_ShownEditor(sender As Object, e As EventArgs) Handles gdvProductCost.ShownEditor
        Try
            If gdvProductCost.OptionsBehavior.ReadOnly Then Exit Sub
            Select Case gdvProductCost.FocusedColumn.FieldName
                Case "ReasonDesc"
                    gdvProductCost.ActiveEditor.BackColor = DBStructure.clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else
                    gdvProductCost.ActiveEditor.BackColor = SystemColors.Window
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colReasonDesc_Keydown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Try
            ' With no rows loaded there is nothing to attach a reason to.
            If _lMaxRows = 0 Then Exit Sub
            If Not gcmlFunction.IsBrowseKeyPressed(e) Then Exit Sub
            If grdProductCost.ReadOnly Then Exit Sub
            ' True forces the browse list, even when the typed text would match a reason directly.
            LoadCostReason(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colReasonDesc_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' A blank cell clears both the reason ID and its text, so no stale ID survives. Any
            ' other text is looked up without forcing the browse list.
            Dim strCurrCell As String = grdProductCost.Item(grdProductCost.CurrentCell).ToString
            With grdProductCost
                If strCurrCell.Trim = "" Then 'check if the cell has been blanked out
                    .Item(.CurrentRowIndex, .ColIndex("ReasonID")) = 0
                    .Item(.CurrentRowIndex, .ColIndex("ReasonDesc")) = ""
                    Exit Sub
                End If
            End With

            LoadCostReason(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' One hidden lookup box, reused for every reason lookup.
    ''' </summary>
    Dim _txtBrowseBox As New ICS_DX_Controls.ICS_DX_Textbox_Advanced
    ''' <summary>
    ''' Looks up the current cell's text as a PRODUCT_COST_REASON parameter. When a reason is found,
    ''' its ID and description are written to the current row. Otherwise the row's ReasonID is left
    ''' as it was.
    ''' </summary>
    Private Sub LoadCostReason(ByVal bAlwaysBrowse As Boolean)

        Dim strSearchText As String = ""

        Try
            strSearchText = grdProductCost.Item(grdProductCost.CurrentCell)
            _txtBrowseBox.Text = strSearchText
            _txtBrowseBox.MenuName = ""
            _txtBrowseBox.ParamName = "PRODUCT_COST_REASON"
            _txtBrowseBox.LookupCode(bAlwaysBrowse)

            If _txtBrowseBox.ID > 0 Then
                With grdProductCost
                    .Item(.CurrentRowIndex, .ColIndex("ReasonID")) = _txtBrowseBox.ID
                    .Item(.CurrentRowIndex, .ColIndex("ReasonDesc")) = _txtBrowseBox.Description
                    grdProductCost.RefreshDataSource()
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when a reason is missing, which blocks the save. With SHOW_COST_REASON set to
    ''' Yes, each changed product whose cost price differs from its original and whose ReasonID is 0
    ''' gets a cell error. A change to floor cost alone needs no reason.
    ''' </summary>
    Private Function CostReasonMessageValidated(ByVal lstProductsToUpdate As List(Of Long), ByRef bRequiredCostReasonMessage As Boolean) As Boolean
        Dim strProductsUpdated As String = ""
        Dim dvDataView As DataView
        Dim decCurrentCostPrice As Decimal
        Dim decOrigCostPrice As Decimal
        Dim lReasonID As Long

        Try
            If DBStructure.clsClientPreferences.GetClientPrefDefaultID("SHOW_COST_REASON", _typConnection) = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                dvDataView = New DataView(CType(CType(grdProductCost.DataSource, DataView).Table, DataTable))
                If dvDataView Is Nothing Then Return False

                For Each lProductID As Long In lstProductsToUpdate
                    dvDataView.RowFilter = "ProductID = " & lProductID
                    If dvDataView.Count > 0 Then
                        decCurrentCostPrice = gcmlFunction.GetValue(dvDataView(0).Item("CostPrice").ToString, 6)
                        decOrigCostPrice = gcmlFunction.GetValue(dvDataView(0).Item("OrigCostPrice").ToString, 6)
                        ' The reason ID is read through Val, so an empty or null cell becomes 0
                        ' and counts as missing.
                        lReasonID = CLng(Val(dvDataView(0).Item("ReasonID")))

                        strProductsUpdated = dvDataView(0).Item("ProductCode").ToString & " - " & dvDataView(0).Item("ProductDesc").ToString
                        ' Every product without a reason is marked, not just the first, so the
                        ' user sees all of them at once.
                        If decCurrentCostPrice <> decOrigCostPrice And lReasonID = 0 Then 'reason required but note supplied - must enter a cost reason
                            bRequiredCostReasonMessage = True
                            DBStructure.clsCommonFunctions.ShowCellError("frmProductCost_6", gdvProductCost, "ReasonDesc", dvDataView.Table.Rows.IndexOf(dvDataView(0).Row), _typConnection, {strProductsUpdated})
                        End If
                    End If
                Next

            End If

            ' bRequiredCostReasonMessage is only ever set to True here, so the caller's initial
            ' False holds when every changed product has a reason.
            Return bRequiredCostReasonMessage

        Catch Ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

End Class
End Namespace
