' Shows pricing as a chain of four grids: pricing codes, then the pricing tables behind the chosen
' code, then the effective dates for the chosen table row, then the quantity breaks for the chosen
' date. Each grid is filled from the current row of the grid before it, and ListPricingCode,
' ListTables, ListEffectiveDate and ListQtyBreak each call the next step, so one change at the top
' refreshes everything below it. The CurrentCellChanged handlers start the same chain partway
' down. The PricingType property must be set after construction, because it sets the title, the
' form name and the grid menus. Edit opens a separate pricing form built from the selected rows,
' and Delete removes the selected effective-date row and then relists the dates.
#Region " Imports "
Imports CentralHandlerLibrary
Imports ManageParameters
Imports DBStructure
Imports Enums = ICS_Enums
#End Region

#Region " Constants "
#End Region

Namespace Pricing
Public Class frmPricing_Listing
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region " Declarations "
    ''' <summary>
    ''' Parameter ID of the "CUSTOMER" entry under "PRICING_TABLE", read once in the Load handler.
    ''' It is passed to the grid-fill helpers for the pricing-code grid and, during load, for the
    ''' effective-date grid.
    ''' </summary>
    Private _lCustomerTableID As Long

    ''' <summary>
    ''' Stays True until the Load handler finishes its first ListPricingCode call. ListEffectiveDate
    ''' reads it to choose how it queries dates. If Load throws before the flag is cleared, the flag
    ''' stays True and that method keeps using its load-time query.
    ''' </summary>
    Private bIsLoadingForm As Boolean = True

    ''' <summary>Connection Variables for this form</summary>
    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Set only through PricingType. It chooses the menus, the form name, which edit form is
    ''' opened, and the PricingTypeID put on the header passed to that form.
    ''' </summary>
    Private _ePricingType As enumPricingType
#End Region

#Region " Properties "
#End Region

#Region " Constructor "
    ''' <summary>
    ''' InitializeComponent runs after the connection is stored. Code that uses both the connection
    ''' and the controls, such as the PricingType setter, is therefore only valid once the
    ''' constructor has returned.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnection = typConnection
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region

#Region " Public Property PricingType() As enumPricingType "
    ''' <summary>
    ''' Stores the pricing type and sets this form's title, Name and grid menus from it. Set it once
    ''' after creating the form and before showing it.
    ''' </summary>
    Public Property PricingType() As enumPricingType
        Get
            Return _ePricingType
        End Get
        Set(ByVal value As enumPricingType)
            _ePricingType = value

            Dim sFormName As String = "frmPricing"
            Dim sListingFormNameSuffix As String = "_Listing"
            ' Looks up the PRICINGCODE_TYPE parameter whose NumField1 equals the pricing type, and
            ' uses its description as the title when one is found.
            Dim formTitle As cls_Param = clsParamVar.GetClass(_typConnection,
                                                              "PRICINGCODE_TYPE",
                                                              ReturnTypes.NumField1,
                                                              _ePricingType,
                                                              False)
            If Not formTitle Is Nothing Then
                Me.Text = formTitle.Description
            Else
                Me.Text = "Pricing Listing"
            End If
            ' Only the JbCard, JbCategory and JbSubCategory types keep the looked-up title, and
            ' they switch the name prefix to frmCosting. Every other type has its title reset to
            ' "Pricing Listing", whatever the lookup returned.
            Select Case _ePricingType
                Case enumPricingType.JbCard, enumPricingType.JbCategory, enumPricingType.JbSubCategory
                    sFormName = "frmCosting"
                Case Else
                    Me.Text = "Pricing Listing"
            End Select

            ' Builds either "frmCosting_Listing" or "frmPricing_Listing", so the form's Name
            ' depends on the type that was set.
            Me.Name = sFormName & sListingFormNameSuffix

            'initialise the menus 
            InitialiseMenus()
        End Set
    End Property
#End Region

#Region "Private Sub InitialiseMenus() "
    ''' <summary>
    ''' Adds Edit and Delete menu entries to the effective-date grid. Both entries use the same
    ''' handlers for every type. WMS_Pricing differs only in the third argument of the Edit entry,
    ''' which matches the menu key mEditPricing_Click passes to GetMenuForm for that type.
    ''' </summary>
    Private Sub InitialiseMenus()
        Try
            Select Case _ePricingType
                Case enumPricingType.WMS_Pricing
                    grdEffectiveDate.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuWMSPricing_Edit", True, AddressOf mEditPricing_Click, False, "", False)
                    grdEffectiveDate.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, AddressOf mnuPricing_Delete_Click, False, "", False)

                Case Else
                    grdEffectiveDate.AddNewMenu("Edit Pricing", "mnuPricing_Edit", "mnuPricing_Edit", True, AddressOf mEditPricing_Click, False, "", False)
                    grdEffectiveDate.AddNewMenu("Delete Pricing", "mnuPricing_Delete", "mnuPricingCode_Delete", True, AddressOf mnuPricing_Delete_Click, False, "", False)
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub mEditPricing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Opens the pricing edit form in Edit mode for the selected effective date. The header it
    ''' passes combines the pricing code from grdPricingCode, the table IDs and types from the
    ''' current grdTables row, and the date from the first column of grdEffectiveDate.
    ''' </summary>
    Private Sub mEditPricing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Show the edit pricing screen.
        Try
            Cursor = Cursors.WaitCursor

            With grdEffectiveDate
                ' A row must be current and its first column must be non-empty, so an empty grid
                ' or a blank row opens nothing.
                If .CurrentRowIndex > -1 AndAlso .Item(.CurrentRowIndex, 0).ToString <> "" Then
                    Dim frmPricing As Pricing.frmPricing
                    Dim typPricingHeader As cls_PricingHeader = New cls_PricingHeader

                    Select Case _ePricingType
                        Case enumPricingType.WMS_Pricing
                            ' The menu key is chosen to match the one registered for this pricing
                            ' type in InitialiseMenus. If GetMenuForm returns Nothing, no form is
                            ' shown.
                            frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnuWMSPricing_Edit",
                                                                                                 False)
                        Case Else
                            frmPricing = _typConnection.chlHandler.ApplicationObject.GetMenuForm("mnupricing_edit",
                                                                                                 False)
                    End Select
                    If Not IsNothing(frmPricing) Then
                        ' Starts from GetPricingHeaderDetail, which always returns an object. If
                        ' no table row is selected, that object carries only the pricing code ID.
                        typPricingHeader = GetPricingHeaderDetail()
                        typPricingHeader.PricingEffectiveDate.EffectiveDate = GetSelectedEffectiveDate()
                        frmPricing.PricingType = Me._ePricingType
                        frmPricing.Mode = Enums.enumFormOpeningMode.Edit
                        frmPricing.PricingHeader = typPricingHeader

                        frmPricing.Show()
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Runs in Finally, so the wait cursor is cleared even when building or showing the
            ' edit form fails.
            Cursor = Cursors.Default
        End Try
    End Sub
#End Region

#Region "Private Sub mnuPricing_Delete_Click(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Exceptions that escape DeletePricing are reported here through the central handler.
    ''' DeletePricing also catches its own errors.
    ''' </summary>
    Private Sub mnuPricing_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'delete the selected pricing.
        Try

            DeletePricing()

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub DeletePricing()"
    ''' <summary>
    ''' Deletes the pricing row that is current in the effective-date grid, after the user confirms.
    ''' The helper takes a hashtable of IDs, so a single row is passed as a table with one entry.
    ''' </summary>
    Private Sub DeletePricing()
        Dim htbPricingToDelete As New Hashtable
        Try
            Cursor = Cursors.WaitCursor
            ' DoEvents lets the wait cursor be drawn before the blocking work that follows.
            Application.DoEvents()

            With Me.grdEffectiveDate
                ' Exit Try jumps to the cursor reset after End Try. Every early exit, and every
                ' caught error, still restores the default cursor.
                If .CurrentRowIndex < 0 Then
                    Exit Try
                End If

                ' Val parses the leading number in the ID cell's text and gives 0 when there is
                ' none. A blank cell, for example, becomes 0 and nothing is deleted.
                Dim lngPricingID As Long = CLng(Val(.Item(.CurrentRowIndex, .get_ColIndex("ID")).ToString))
                If lngPricingID = 0 Then
                    Exit Try
                End If

                ' The ID is both key and value, so adding the same ID twice still leaves one
                ' entry. Here the count is always 1.
                htbPricingToDelete.Item(lngPricingID) = lngPricingID
            End With

            ' Message "frmBulkPricing_3" is shown with the row count as its argument.
            ' DefaultButton2 makes No the default, so anything other than an explicit Yes cancels.
            If _typConnection.chlHandler.MLMsg_Handler("frmBulkPricing_3", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2,
                                                       New String() {htbPricingToDelete.Count}) <> MsgBoxResult.Yes Then
                Exit Try
            End If

            Application.DoEvents()
            ' The date list is refreshed only when the delete helper reports success. Otherwise
            ' the grid keeps showing the rows it had.
            If clsPricing.DeletePricing(_typConnection, htbPricingToDelete) = True Then
                ListEffectiveDate()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Cursor = Cursors.Default
    End Sub
#End Region

#Region "Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click"
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub txtPricingRef_ID_Changed(byval Sender As System.Object, ByVal e As System.Eventargs) Handles txtPricingRef.ID_Changed"
    ''' <summary>
    ''' A new pricing reference in the text box restarts the whole chain from the pricing-code grid.
    ''' </summary>
    Private Sub txtPricingRef_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPricingRef.ID_Changed
        Try
            ListPricingCode()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub ListQtyBreak()"
    ''' <summary>
    ''' Fills the quantity-break grid for the effective-date row that is current. With no row it
    ''' passes ID 0, and SetGrid_QtyBreak decides what an ID of 0 shows.
    ''' </summary>
    Private Sub ListQtyBreak()
        Try
            Dim lPricingCodeId As Long
            With grdEffectiveDate
                If .CurrentRowIndex < 0 Then
                    lPricingCodeId = 0
                Else
                    ' The cell value is converted implicitly to Long. A value that cannot convert
                    ' raises an error, which goes to the handler below.
                    lPricingCodeId = .Item(.CurrentRowIndex, .get_ColIndex("ID"))
                End If
            End With

            Call clsPricing_Listing.SetGrid_QtyBreak(grdQtyBreak, lPricingCodeId, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub SelectEffectiveDate()"
    ''' <summary>
    ''' Selects the current row again so it stays highlighted. The LostFocus handler and
    ''' ListEffectiveDate call this after the grid content changes.
    ''' </summary>
    Private Sub SelectEffectiveDate()
        Try
            With grdEffectiveDate
                If .CurrentRowIndex > -1 Then
                    .Select(.CurrentRowIndex)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub SelectPricingCode()"
    ''' <summary>
    ''' Same row reselection as SelectEffectiveDate, for the pricing-code grid. It is used after a
    ''' relist and when that grid loses focus.
    ''' </summary>
    Private Sub SelectPricingCode()
        Try
            With grdPricingCode
                If .CurrentRowIndex > -1 Then
                    .Select(.CurrentRowIndex)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub SelectTable()"
    ''' <summary>
    ''' Same row reselection, for the pricing-table grid. ListTables calls it before it rebuilds
    ''' that grid.
    ''' </summary>
    Private Sub SelectTable()
        Try
            With grdTables
                If .CurrentRowIndex > -1 Then
                    .Select(.CurrentRowIndex)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub grdPricingCode_CurrentCellChanged(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Moving to another pricing code rebuilds the table grid, and through it the date and
    ''' quantity-break grids.
    ''' </summary>
    Private Sub grdPricingCode_CurrentCellChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles grdPricingCode.CurrentCellChanged
        Try
            ListTables()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub grdEffectiveDate_CurrentCellChanged(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Moving to another effective date refreshes only the quantity-break grid, which is the last
    ''' grid in the chain.
    ''' </summary>
    Private Sub grdEffectiveDate_CurrentCellChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles grdEffectiveDate.CurrentCellChanged

        Try
            ListQtyBreak()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub grdEffectiveDate_LostFocus(byval Sender As System.Object, ByVal e As System.EventArgs)"
    Private Sub grdEffectiveDate_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
Handles grdEffectiveDate.LostFocus

        Try
            SelectEffectiveDate()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub grdPricingCode_LostFocus(byval Sender As System.Object, ByVal e As System.EventArgs)"
    Private Sub grdPricingCode_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) _
Handles grdPricingCode.LostFocus

        Try
            SelectPricingCode()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub grdTables_CurrentCellChanged(byval Sender As System.Object, ByVal e As System.EventArgs) Handles grdTables.CurrentCellChanged"
    ''' <summary>
    ''' Moving to another table row relists the effective dates. After load those dates come from
    ''' the newly current table row.
    ''' </summary>
    Private Sub grdTables_CurrentCellChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
       Handles grdTables.CurrentCellChanged
        Try
            ListEffectiveDate()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub ListPricingCode()"
    ''' <summary>
    ''' Fills the pricing-code grid for the chosen mode and then continues the chain with
    ''' ListTables. Standard mode passes reference 0. Customer mode passes the selected customer
    ''' reference.
    ''' </summary>
    Private Sub ListPricingCode()
        Try
            If rdoStandard.Checked Then
                'Add in any tables that are not used as Customer tables
                'Any others will be inserted into the grid as UsedPricingCodeInfo
                Call clsPricing_Listing.SetGrid_UsedPricingCode(grdPricingCode, _lCustomerTableID, 0, _ePricingType, _typConnection)
            Else
                ' With no customer chosen, the rows of the DataView's underlying table are cleared
                ' instead of querying. This assumes the grid's DataSource is a DataView; anything
                ' else throws, and the error goes to the handler.
                If txtPricingRef.ID = 0 Then
                    CType(grdPricingCode.DataSource, DataView).Table.Rows.Clear()
                Else
                    Call clsPricing_Listing.SetGrid_UsedPricingCode(grdPricingCode, _lCustomerTableID, txtPricingRef.ID, _ePricingType, _typConnection)
                End If
            End If

            'Move the selection
            SelectPricingCode()

            ListTables()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub ListTables()"
    ''' <summary>
    ''' Rebuilds the pricing-table grid for the current pricing code, from SQL generated by the
    ''' code's variables, then relists the effective dates.
    ''' </summary>
    Private Sub ListTables()
        Try
            Dim lCodeId As Long
            With grdPricingCode
                If .CurrentRowIndex < 0 Then
                    lCodeId = 0
                Else
                    ' Reads the same PricingCodeID column that GetPricingCodeID reads.
                    ' ListEffectiveDate later uses that function, so both steps see the same code.
                    lCodeId = .Item(.CurrentRowIndex, .get_ColIndex("PricingCodeID"))
                End If
            End With

            SelectTable()

            Cursor = Cursors.WaitCursor

            ' With no pricing code, the three downstream grids are unbound and the method stops.
            ' The Finally block still resets the cursor.
            If lCodeId = 0 Then
                grdTables.DataSource = Nothing
                grdEffectiveDate.DataSource = Nothing
                grdQtyBreak.DataSource = Nothing
                Exit Try
            End If

            'Get the PricingCode Variables
            Dim PricingCodeVars As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCodeId,
                                                                                                  _typConnection.chlHandler,
                                                                                                  _typConnection.prmParameters,
                                                                                                  False)

            Dim tblSearch As New Pricing.cls_PricingSearch

            'SQL statement to be used in the grid
            Dim sSQL As String = ""

            'Contents eg. Tables, Criteria and Inactive Codes
            Dim enmGridContent As clsNewPricingCodeVariables.eGridContents
            ' Assigning Nothing gives the enum's zero value. That value is passed to
            ' GetGridColumnInfo unless the customer check below changes it.
            Dim enmEditTable As enumPricingTableType = Nothing

            'ALL Table Type IDs
            enmGridContent = clsNewPricingCodeVariables.eGridContents.IncludeAllTableTypeIDs
            ' The flags are combined bitwise. With Active Only ticked the content is
            ' IncludeAllTableTypeIDs Or IncludeCriteria. Unticked, IncludeInactive is added as
            ' well.
            enmGridContent = enmGridContent Or clsNewPricingCodeVariables.eGridContents.IncludeCriteria

            If chkActiveOnly.Checked = False Then
                enmGridContent = enmGridContent Or clsNewPricingCodeVariables.eGridContents.IncludeInactive
            End If

            'Set the Pricing Table Search Criteria to Only when Non-Zero
            'Used on the Listing only so users can view details of customers.
            PricingCodeVars.SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.SearchOnlyWhenNonZero)

            ' In customer mode the Debtor table is limited to the chosen customer. In standard
            ' mode its ID is set to 0, which leaves debtors unfiltered under the
            ' SearchOnlyWhenNonZero setting applied above.
            If rdoCustomer.Checked Then
                'Set the Debtor To the pricing record wanted
                PricingCodeVars.SetPricingTableID(enumPricingTableType.Debtor, txtPricingRef.ID)

                'Check if there are any other pricingtables than Debtor, if not then display just debtors.
                If txtPricingRef.ID > 0 _
                AndAlso (PricingCodeVars.lstCodeTables.Count - (From x As clsNewPricingCodeVariables.clsPricingTable In PricingCodeVars.lstCodeTables
                                                                Where x.TableTypeEnum = enumPricingTableType.Debtor).ToList.Count) > 0 Then
                    'Includes Others, show all
                    enmEditTable = enumPricingTableType.Debtor
                End If
            Else
                ' Together with the SearchOnlyWhenNonZero setting, a Debtor ID of 0 keeps the
                ' debtor criterion out of the search.
                PricingCodeVars.SetPricingTableID(enumPricingTableType.Debtor, 0)
            End If

            ' Copies the code's table settings into tblSearch, using today's date with no time
            ' part.
            Call PricingCodeVars.AssignToPricingSearch(tblSearch, Now.Date, enumPricingTableType.Debtor)

            ' Shows the second panel of splitPrices only for codes that use quantity breaks. Both
            ' Visible and Show/Hide are applied to the panel.
            If PricingCodeVars.IsQuantityBreak Then
                splitPrices.Panel2.Visible = True
                splitPrices.Panel2.Show()
            Else
                splitPrices.Panel2.Visible = False
                splitPrices.Panel2.Hide()
            End If

            'SQL statement to be used in the grid
            sSQL = PricingCodeVars.GetSQL_PricingCode(tblSearch, enmGridContent)

            ' Only the SQL is replaced here. The data is not loaded until InitialiseGrid and
            ' RefreshData run below.
            grdTables.SQL_Statement = sSQL

            ' enmEditTable is Debtor only when a customer is chosen and the code has at least one
            ' non-Debtor table. For example, 3 tables with 1 Debtor gives 3 - 1 = 2 > 0. The same
            ' flags used for the SQL shape the columns, and 130 matches the width used for the
            ' pricing-code grid style.
            grdTables.GridColumnInfo = PricingCodeVars.GetGridColumnInfo(enmEditTable, enmGridContent, 130)

            ' Auto-fill is turned off and ParamName cleared, so the grid uses only the column info
            ' set above.
            grdTables.AutoFillGridColumnInfo = False
            grdTables.ParamName = ""

            grdTables.InitialiseGrid("grdTables", _typConnection.dbcConnector, _typConnection.chlHandler)
            grdTables.RefreshData(False)

            ' Applies SetDefault to the DataSet behind the refreshed grid. This requires
            ' DataSource to be a DataView after RefreshData.
            Call gcmlFunction.SetDefault(CType(grdTables.DataSource, DataView).Table.DataSet, "")

            ListEffectiveDate()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
#End Region

#Region " Private Function GetSelectedEffectiveDate() As Date "
    ''' <summary>
    ''' Returns the first column of the current effective-date row as a Date. With no row, or when
    ''' the conversion fails, it returns the default Date value set on the first line.
    ''' </summary>
    Private Function GetSelectedEffectiveDate() As Date
        GetSelectedEffectiveDate = New Date
        Try
            With grdEffectiveDate
                If .CurrentRowIndex > -1 Then
                    Return CDate(.Item(.CurrentRowIndex, 0))
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Private Function GetPricingCodeID() As Long"
    ''' <summary>
    ''' Returns the PricingCodeID of the current pricing-code row, or 0 when there is none. If
    ''' reading it throws, the error is reported and the function still returns the Long default of
    ''' 0.
    ''' </summary>
    Private Function GetPricingCodeID() As Long
        Try
            With grdPricingCode
                If .CurrentRowIndex < 0 Then
                    Return 0
                Else
                    Return .Item(.CurrentRowIndex, .get_ColIndex("PricingCodeID"))
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Private Function GetPricingHeaderDetail() As cls_PricingHeader"
    ''' <summary>
    ''' Builds a pricing header from the current pricing code and the current pricing-table row. The
    ''' edit form and the post-load effective-date query both use it.
    ''' </summary>
    Private Function GetPricingHeaderDetail() As cls_PricingHeader
        GetPricingHeaderDetail = New cls_PricingHeader
        Try
            Dim lCodeId As Long = GetPricingCodeID()

            ' The code ID is set before the table checks, so the result still carries the pricing
            ' code when the table grid has no usable row.
            GetPricingHeaderDetail.PricingCodeID = lCodeId

            With grdTables
                If .CurrentRowIndex < 0 Then
                    Exit Try
                End If

                With CType(.DataSource, DataView)
                    ' Guards against a current index past the end of the view. For example, Count
                    ' 3 and index 3 gives 2 < 3, so the method exits with only the code ID set.
                    If .Count - 1 < grdTables.CurrentRowIndex Then
                        Exit Try
                    End If

                    With .Item(grdTables.CurrentRowIndex)
                        ' The twelve type and twelve table ID columns are copied one by one. A
                        ' DBNull cell makes CType throw; the error is reported, and the header is
                        ' returned with only the fields set before that cell.
                        GetPricingHeaderDetail.PricingTableTypeID_1 = CType(.Item("PricingTableTypeID_1"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_2 = CType(.Item("PricingTableTypeID_2"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_3 = CType(.Item("PricingTableTypeID_3"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_4 = CType(.Item("PricingTableTypeID_4"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_5 = CType(.Item("PricingTableTypeID_5"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_6 = CType(.Item("PricingTableTypeID_6"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_7 = CType(.Item("PricingTableTypeID_7"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_8 = CType(.Item("PricingTableTypeID_8"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_9 = CType(.Item("PricingTableTypeID_9"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_10 = CType(.Item("PricingTableTypeID_10"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_11 = CType(.Item("PricingTableTypeID_11"), Long)
                        GetPricingHeaderDetail.PricingTableTypeID_12 = CType(.Item("PricingTableTypeID_12"), Long)

                        GetPricingHeaderDetail.PricingTableID_1 = CType(.Item("PricingTableID_1"), Long)
                        GetPricingHeaderDetail.PricingTableID_2 = CType(.Item("PricingTableID_2"), Long)
                        GetPricingHeaderDetail.PricingTableID_3 = CType(.Item("PricingTableID_3"), Long)
                        GetPricingHeaderDetail.PricingTableID_4 = CType(.Item("PricingTableID_4"), Long)
                        GetPricingHeaderDetail.PricingTableID_5 = CType(.Item("PricingTableID_5"), Long)
                        GetPricingHeaderDetail.PricingTableID_6 = CType(.Item("PricingTableID_6"), Long)
                        GetPricingHeaderDetail.PricingTableID_7 = CType(.Item("PricingTableID_7"), Long)
                        GetPricingHeaderDetail.PricingTableID_8 = CType(.Item("PricingTableID_8"), Long)
                        GetPricingHeaderDetail.PricingTableID_9 = CType(.Item("PricingTableID_9"), Long)
                        GetPricingHeaderDetail.PricingTableID_10 = CType(.Item("PricingTableID_10"), Long)
                        GetPricingHeaderDetail.PricingTableID_11 = CType(.Item("PricingTableID_11"), Long)
                        GetPricingHeaderDetail.PricingTableID_12 = CType(.Item("PricingTableID_12"), Long)

                        ' The pricing type is set only when a table row was read.
                        GetPricingHeaderDetail.PricingTypeID = _ePricingType
                    End With
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Private Sub ListEffectiveDate()"
    'need to list the pricing history based on which tables used at the lowest label created
    Private Sub ListEffectiveDate()
        ' Fills the effective-date grid, shows or hides the maximum-quantity columns for the
        ' current code, then refreshes the quantity breaks. The code variables are fetched even
        ' when the code ID is 0.
        Try
            Dim lngPricingCodeID As Long = GetPricingCodeID()

            'Get the PricingCode Variables
            Dim PricingCodeVars As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lngPricingCodeID,
                                                                                                  _typConnection.chlHandler,
                                                                                                  _typConnection.prmParameters,
                                                                                                  False)

            Cursor = Cursors.WaitCursor

            Dim blnIncludeActiveOnly As Boolean = chkActiveOnly.Checked

            ' After load, with the table grid visible, dates are queried from the full header
            ' built from the current table row. During load, or with the grid hidden, they are
            ' queried from the customer table ID, the pricing reference, the code ID and -1.
            If grdTables.Visible And Not bIsLoadingForm Then
                Call clsPricing_Listing.SetGrid_EffectiveDate(blnIncludeActiveOnly, grdEffectiveDate, GetPricingHeaderDetail(), _typConnection)
            Else
                Call clsPricing_Listing.SetGrid_EffectiveDate(blnIncludeActiveOnly, grdEffectiveDate,
            _lCustomerTableID, Me.txtPricingRef.ID, lngPricingCodeID, _typConnection, -1)
            End If


            ' Both maximum-quantity columns are hidden or shown together. When shown they are 90
            ' wide.
            If PricingCodeVars.IsHideMaximumQty Then
                DBStructure.clsCommonFunctions.HideColumn(grdEffectiveDate, "MaximumQty", _typConnection)
                DBStructure.clsCommonFunctions.HideColumn(grdEffectiveDate, "MaximumQtyTypeText", _typConnection)
            Else
                DBStructure.clsCommonFunctions.MakeColumnVisible(grdEffectiveDate, "MaximumQty", _typConnection, 90, "")
                DBStructure.clsCommonFunctions.MakeColumnVisible(grdEffectiveDate, "MaximumQtyTypeText", _typConnection, 90, "")
            End If

            ' The row is reselected before the quantity breaks are listed, so ListQtyBreak reads
            ' the current row.
            SelectEffectiveDate()

            ListQtyBreak()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
#End Region

#Region "Private Sub rdoStandard_CheckedChanged(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Switching between standard and customer mode makes the pricing reference editable only in
    ''' customer mode and relists the codes.
    ''' </summary>
    Private Sub rdoStandard_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles rdoStandard.CheckedChanged
        Try
            ' While the form is not visible yet, only the state changes. The Load handler does the
            ' first listing.
            If Not Visible Then Exit Try

            If rdoStandard.Checked Then
                ' In standard mode the reference box is made read-only and its browse button
                ' disabled. The reference is not used by the standard-mode query.
                DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtPricingRef, True, _typConnection)
                btnBrowsePricingRef.Enabled = False
            Else
                DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtPricingRef, False, _typConnection)
                btnBrowsePricingRef.Enabled = True
            End If

            ListPricingCode()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub frmPricing_Listing_Load(byval Sender As System.Object, ByVal e As System.EventArgs) Handles myBase.Load"
    ''' <summary>
    ''' Sets up the reference box, reads the customer table ID, does the first listing, and only
    ''' then clears bIsLoadingForm. That last step is why the first ListEffectiveDate uses its
    ''' load-time query.
    ''' </summary>
    Private Sub frmPricing_Listing_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' Runs before the listing so txtPricingRef has its handler and debtor details object
            ' before any query reads it.
            InitialiseTextBox()

            'Get the Customer TableID
            _lCustomerTableID = _typConnection.prmParameters.GetParamID("PRICING_TABLE",
                                                                        SearchParam_Types.Code,
                                                                        "CUSTOMER",
                                                                        SearchParam_SortByTypes.SortByDefault)

            'List the pricing codes
            ListPricingCode()

            bIsLoadingForm = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub InitialiseTextBox()"
    ''' <summary>
    ''' Links the pricing reference box to the central handler and gives it a debtor details object,
    ''' so the reference it holds is a debtor.
    ''' </summary>
    Private Sub InitialiseTextBox()
        Try
            txtPricingRef.CentralHandler = _typConnection.chlHandler
            txtPricingRef.DetailsObject = New DBStructure.clsDebtor
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub frmPricing_Listing_Resize(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Applies each grid's table style only while that grid has none. Later resizes therefore leave
    ''' the existing styles and column widths as they are.
    ''' </summary>
    Private Sub frmPricing_Listing_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        Try

            'Change width of column
            If grdEffectiveDate.TableStyles.Count = 0 Then
                Call clsPricing_Listing.SetTableStyle_EffectiveDate(grdEffectiveDate, _typConnection)
            End If

            'Change width of columns
            If grdPricingCode.TableStyles.Count = 0 Then
                Call clsPricing_Listing.SetTableStyle_PricingCode(grdPricingCode, _typConnection, 130)
            End If

            If grdQtyBreak.TableStyles.Count = 0 Then
                Call clsPricing_Listing.SetTableStyle_QtyBreak(grdQtyBreak, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region


#Region "Private Sub chkActiveOnly_CheckedChanged(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Toggling Active Only rebuilds the table grid with or without IncludeInactive. It then
    ''' relists dates with the new active-only setting.
    ''' </summary>
    Private Sub chkActiveOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles chkActiveOnly.CheckedChanged
        Try
            ListTables()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Private Sub cmbPricingTable_SelectedIndexChanged(byval Sender As System.Object, ByVal e As System.EventArgs)"
    ''' <summary>
    ''' Clears the pricing reference box: ID to 0, and code, description and text to empty strings.
    ''' </summary>
    Private Sub cmbPricingTable_SelectedIndexChanged(ByVal sender As System.Object,
                                                     ByVal e As System.EventArgs)
        Try
            With txtPricingRef
                .ID = 0
                .Code = ""
                .Description = ""
                .Text = ""
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
End Namespace
