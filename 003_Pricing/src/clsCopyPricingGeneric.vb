' Copies pricing for one pricing code from one table ID to another, or marks inactive or deletes
' it, using SQL batches run in a single database transaction. CopyPricing and DeletePricing each
' build a criteria object and call LoadPricingRecords. That method maps table types to a slot
' number from 1 to 12 using the parameter tables, then fills the shared header, effective-date and
' quantity-break lists. CopyPricingToTableID or DeletePricingFromTableID then works only from
' those lists. After each operation the loaded flag is cleared, because the list items have been
' changed in place. Every failure goes to the connection's error handler, and the result comes
' back as a Boolean rather than an exception.
#Region " Imports "

Imports DBConnector
Imports CentralHandlerLibrary
Imports ManageParameters
Imports DBStructure
#End Region

Namespace Pricing
    ''' <summary>
    ''' Loads the pricing headers, effective dates and quantity breaks for one pricing code and
    ''' source table ID, then copies or removes them. A copy or delete changes the loaded records,
    ''' so the next call loads them again.
    ''' </summary>
    Public Class clsCopyPricingGeneric
        Implements IDisposable
#Region " Private Objects "
        ''' <summary>
        ''' Key used to look up the slot number in _dicTableIndex, and the enum value the header
        ''' query filters on.
        ''' </summary>
        Private _eMainTableType As enumPricingTableType ''//The Pricing table type 
        ''' <summary>
        ''' Filled by LoadPricingRecords with one entry per row the header query returns;
        ''' CopyPricingToTableID edits these objects in place.
        ''' </summary>
        Private _lstAllHead As New List(Of cls_PricingHeader)
        ''' <summary>
        ''' Holds one effective date per loaded header, fetched with the same date and active
        ''' filters as the header query.
        ''' </summary>
        Private _lstAllEffDate As New List(Of cls_PricingEffectiveDate)
        ''' <summary>
        ''' Quantity breaks for every loaded effective date, matched back to their effective date
        ''' through PricingEffectiveDateID.
        ''' </summary>
        Private _lstAllQtyBreak As New List(Of cls_PricingQuantityBreak)

        ''' <summary>
        ''' Maps a pricing table type enum value to a slot from 1 to 12. The slot picks which
        ''' numbered PricingTableID_n and PricingTableTypeID_n columns of PricingHeader are read and
        ''' written.
        ''' </summary>
        Private _dicTableIndex As New Dictionary(Of enumPricingTableType, Integer)
        ''' <summary>
        ''' The PRICING_CODE parameter for the loaded code. Its FlagField3 decides whether copies
        ''' take the new end date, and whether a delete recalculates the neighbouring end dates.
        ''' </summary>
        Private _typPricingCodeParam As cls_Param

        Private _typConnection As clsConnectionVars
        ''' <summary>
        ''' Criteria of the last successful load, compared with new criteria to skip reloading.
        ''' </summary>
        Private _typLastLoaded As New _clsFromCriteria
        ''' <summary>
        ''' True only after a load completes with rows; copy and delete clear it because they change
        ''' the loaded objects.
        ''' </summary>
        Private _bPricingLoaded As Boolean = False

#End Region
        ''' <summary>
        ''' Initializes a new instance of the <see cref="clsCopyPricingGeneric" /> class.
        ''' </summary>
        ''' <param name="eMainTableType">The Pricing Table Type.</param>
        ''' <param name="typConnection">The database connection</param>
        Public Sub New(ByVal eMainTableType As enumPricingTableType, ByVal typConnection As DBStructure.clsConnectionVars)
            ' Only stores the arguments; no database work happens until a public method is called.
            Try
                _typConnection = typConnection
                _eMainTableType = eMainTableType
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
        End Sub
        ''' <summary>
        ''' Copies the pricing to a new Table ID.
        ''' </summary>
        ''' <param name="lPricingCode"> The Pricing Code</param>
        ''' <param name="lFromTableID">The pricing Table (i.e. Debtor of Plant) to copy FROM</param>
        ''' <param name="lToTableID"> The pricing Table (i.e. Debtor of Plant) to copy TO</param>
        ''' <param name="dteExactFromEffectiveDate">The Original Effective Date of the pricing record</param>
        ''' <param name="bActiveOnly">True if only active pricing records are copied</param>
        ''' <returns>Success True/False </returns>
        Public Function CopyPricing(ByVal lPricingCode As Long, ByVal lFromTableID As Long, ByVal lToTableID As Long, _
                                    ByVal dteExactFromEffectiveDate As Date, _
                                    ByVal bActiveOnly As Boolean, _
                                    ByVal dteNewEffectiveDate As Nullable(Of Date), _
                                    ByVal dteNewEndDate As Nullable(Of Date), _
                                    ByVal dteNewReviewDate As Nullable(Of Date), _
                                    ByVal sNotes As String, _
                                    ByVal bCopyMostRecentEffDateOnly As Boolean) As Boolean
            ' Stays False when loading fails, so the caller gets False without any copy being
            ' attempted.
            Dim bln_Success As Boolean = False
            Try
                ''//Check if the lines are already on file
                Dim typFrom As New _clsFromCriteria(lFromTableID, dteExactFromEffectiveDate, lPricingCode, bActiveOnly, bCopyMostRecentEffDateOnly)
                ''//Load Pricing Records
                bln_Success = LoadPricingRecords(typFrom)
                ' Copying is skipped when the load fails. An empty source still counts as success,
                ' so the copy step then runs with empty lists.
                If bln_Success = False Then Exit Try
                ''//Copy to a different table ID
                bln_Success = CopyPricingToTableID(lToTableID, dteNewEffectiveDate, dteNewEndDate, dteNewReviewDate, sNotes)
                ' The copy zeroed IDs and overwrote dates on the cached objects, so a cache hit on
                ' the next call would copy changed data.
                _bPricingLoaded = False


            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
            Return bln_Success
        End Function
        ''' <summary>
        ''' Deletes Pricing 
        ''' </summary>
        ''' <param name="lPricingCode"> The Pricing Code</param>
        ''' <param name="lFromTableID">The pricing Table (i.e. Debtor of Plant) to Delete FROM</param>
        ''' <returns>Success True/False</returns>
        Public Function DeletePricing(ByVal lPricingCode As Long, _
                                      ByVal lFromTableID As Long, _
                                      ByVal dtEffectiveDate As Nullable(Of Date), _
                                      ByVal bMarkInactiveOnly As Boolean, _
                                      ByVal bCopyAllEffectiveRates As Boolean) As Boolean
            ' Returned unchanged when an exception is caught, so the caller sees False.
            Dim bln_Success As Boolean = False
            Try
                ''//Check if the lines are already on file
                Dim typFrom As New _clsFromCriteria(lFromTableID, dtEffectiveDate, lPricingCode, False, bCopyAllEffectiveRates)
                ''//Load Pricing Records
                bln_Success = LoadPricingRecords(typFrom)
                ' On a failed load nothing is changed in the database.
                If bln_Success = False Then Exit Try
                ' Passes the same criteria so the delete can tell a single-date delete from a
                ' delete of all dates.
                bln_Success = DeletePricingFromTableID(typFrom, bMarkInactiveOnly)
                ' Cleared because mark-inactive changed the Active field on the cached effective
                ' dates.
                _bPricingLoaded = False
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
            Return bln_Success
        End Function
        ''' <summary>
        ''' Deletes pricing from specific Table ID from given criteria
        ''' </summary>
        ''' <param name="typThisCriteria">The pricing criteria</param>
        ''' <param name="bMarkInactiveOnly">If TRUE the effective dates are only marked inactive, False - deletes completely</param>
        ''' <returns>Success True/False </returns>
        Private Function DeletePricingFromTableID(ByRef typThisCriteria As _clsFromCriteria, Optional ByVal bMarkInactiveOnly As Boolean = False) As Boolean
            ' Stays False if the transaction cannot be started or any batch fails.
            Dim bln_Success As Boolean = False
            Try
                Dim strSql As String = ""

                ''//If no Pricing was found for this table then return true, nothing to update
                If _lstAllEffDate Is Nothing OrElse _lstAllEffDate.Count = 0 Then
                    bln_Success = True
                    Exit Try
                End If
                ''//Begin Database Transaction
                bln_Success = _typConnection.dbcConnector.BeginTransaction()
                If bln_Success = False Then Exit Try
                ''//Prepare effective date records for updating or inserting
                strSql = String.Empty
                ' One UPDATE or DELETE group is appended per loaded effective date, then the whole
                ' batch runs once.
                For Each typEffectiveDate As cls_PricingEffectiveDate In _lstAllEffDate
                    ' Mark-inactive only sets Active to No through the standard update SQL; rows
                    ' and quantity breaks stay.
                    If bMarkInactiveOnly Then

                        ' With a date given, only effective dates equal to it, time included, are
                        ' marked; the rest of the loaded rows are left alone.
                        If typThisCriteria.dtEffectiveDate.HasValue Then
                            If typThisCriteria.dtEffectiveDate = typEffectiveDate.EffectiveDate Then
                                ''//Mark inactive only Specific effective date deleted
                                typEffectiveDate.Active = YesNoType.No
                                strSql &= clsPricingEffectiveDate.GetSQL_Update_PricingEffectiveDate(typEffectiveDate, _typConnection) & vbNewLine
                            End If
                        Else
                            ''//Mark inactive all effective dates deleted
                            typEffectiveDate.Active = YesNoType.No
                            strSql &= clsPricingEffectiveDate.GetSQL_Update_PricingEffectiveDate(typEffectiveDate, _typConnection) & vbNewLine
                        End If
                    Else
                        ' Hard delete removes quantity breaks first and then the effective date
                        ' row, so no break points at a removed row.
                        If typThisCriteria.dtEffectiveDate.HasValue Then
                            ''//Specific Date Deleted
                            strSql &= " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & typEffectiveDate.ID & vbNewLine
                            strSql &= " DELETE FROM [PricingEffectiveDate] WHERE [ID] = " & typEffectiveDate.ID & vbNewLine
                            ' The extra DATEDIFF test deletes the row only if its stored effective
                            ' date is still the same calendar day as the loaded one.
                            strSql &= "       AND DATEDIFF(d,[EffectiveDate]," & _typConnection.dbcConnector.Date2SQL(typEffectiveDate.EffectiveDate) & ")=0" & vbNewLine
                        Else
                            ''//All effective dates deleted
                            strSql &= " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & typEffectiveDate.ID & vbNewLine
                            strSql &= " DELETE FROM [PricingEffectiveDate] WHERE [ID] = " & typEffectiveDate.ID & vbNewLine
                        End If
                    End If
                    ' When FlagField3 is No, end dates are maintained between neighbours. This
                    ' runs for each affected row but skips rows that a dated mark-inactive left
                    ' untouched.
                    If _typPricingCodeParam.FlagField3 = YesNoType.No AndAlso _
                            Not (bMarkInactiveOnly AndAlso typThisCriteria.dtEffectiveDate.HasValue AndAlso typThisCriteria.dtEffectiveDate.Value <> typEffectiveDate.EffectiveDate) Then
                        ' First active effective date after this one for the same header
                        ' (ascending order), read from the database before the batch runs.
                        Dim typPreviousEffDate As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate > " & _typConnection.chlHandler.DatabaseObject.Date2SQL(typEffectiveDate.EffectiveDate) & " AND Active = " & YesNoType.Yes & " AND PricingHeaderID = " & typEffectiveDate.PricingHeaderID & " ORDER BY EffectiveDate ", _typConnection)
                        ' Latest active effective date before this one for the same header
                        ' (descending order); this is the record whose EndDate is reset.
                        Dim typNextEffDate As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate < " & _typConnection.chlHandler.DatabaseObject.Date2SQL(typEffectiveDate.EffectiveDate) & " AND Active = " & YesNoType.Yes & " AND PricingHeaderID = " & typEffectiveDate.PricingHeaderID & " ORDER BY EffectiveDate DESC", _typConnection)
                        ' The ID > 0 checks treat an ID of zero or less as no row found.
                        If typNextEffDate.ID > 0 Then

                            ' Example: active dates 1 Jan, 1 Feb and 1 Mar. Removing 1 Feb sets
                            ' the 1 Jan record's EndDate to 1 Mar; removing 1 Mar instead sets the
                            ' 1 Feb record's EndDate to 31 Dec of the current year plus 100.
                            strSql &= " UPDATE PricingEffectiveDate SET EndDate = "
                            If typPreviousEffDate.ID > 0 Then

                                strSql &= _typConnection.dbcConnector.Date2SQL(typPreviousEffDate.EffectiveDate)
                            Else

                                ' With no later active date, the earlier record gets an end date
                                ' 100 years ahead, so it stays current.
                                strSql &= _typConnection.dbcConnector.Date2SQL(New Date(Now.Year + 100, 12, 31))

                            End If
                            ' Targets the earlier record by ID, so only that one row is updated.
                            strSql &= " WHERE ID = " & typNextEffDate.ID & vbNewLine
                        End If

                    End If
                Next
                ''//Update the pricing Effective Date
                If strSql <> "" Then
                    ' All collected statements run as one batch; any failure rolls back everything
                    ' done since BeginTransaction.
                    bln_Success = _typConnection.dbcConnector.ExecSQL(strSql)
                    If bln_Success = False Then
                        _typConnection.dbcConnector.RollbackTransaction()
                        Exit Try
                    End If
                End If
                ''//If only mark inactive then skip this step and commit the code
                If bMarkInactiveOnly = False Then
                    strSql = ""

                    ''//Delete the Pricing Header records if no effective dates can be found    
                    For Each typHead As cls_PricingHeader In _lstAllHead

                        ' The NOT IN subquery keeps any header that still has an effective date
                        ' row after the deletes above, so only headers left empty are removed.
                        strSql &= " DELETE FROM [PricingHeader] WHERE [ID] = " & typHead.ID
                        strSql &= "AND ID NOT IN (SELECT TOP 1 PricingHeaderID FROM PricingEffectiveDate WHERE PricingHeaderID = " & typHead.ID & ")" & vbNewLine
                    Next
                    ' Runs after the effective-date batch in the same transaction, so the subquery
                    ' sees those deletes.
                    bln_Success = _typConnection.dbcConnector.ExecSQL(strSql)
                    If bln_Success = False Then
                        _typConnection.dbcConnector.RollbackTransaction()
                        Exit Try
                    End If
                End If
                ' A failed commit is followed by a rollback and the method returns False.
                bln_Success = _typConnection.dbcConnector.CommitTransaction()
                If bln_Success = False Then _typConnection.dbcConnector.RollbackTransaction()

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
            Return bln_Success
        End Function
#Region "Load the Pricing Records from a given table and criteria"
        ''' <summary>
        ''' loads pricing records
        ''' </summary>
        ''' <param name="typThisCriteria">Pricing Filter</param>
        ''' <returns>Success True/False</returns>
        Private Function LoadPricingRecords(ByRef typThisCriteria As _clsFromCriteria) As Boolean
            ' Stays False when the SQL cannot be built or the dataset read errors.
            Dim bln_Success As Boolean = False
            Try
                Dim strSql As String = ""
                ''//Check if the lines are already on file

                If _bPricingLoaded = True AndAlso typThisCriteria.Equals(_typLastLoaded) Then
                    bln_Success = True
                    Exit Try
                Else
                    ' The cache is cleared before reloading, so a load that fails partway is never
                    ' reused as a cache hit.
                    _bPricingLoaded = False
                    _typLastLoaded.lFromTableID = 0
                End If
                ' Rebuilt on every load because the slot mapping depends on the pricing code's
                ' parameters.
                _dicTableIndex.Clear()
                ''//Load the Index for the Pricing Codes
                ''//Get the Pricing Code for the Index
                _typPricingCodeParam = _typConnection.prmParameters.GetParamClass("PRICING_CODE", typThisCriteria.lPricingCode)
                ''//Load the Index
                For intIndex As Integer = 1 To 12
                    Dim typTable As cls_Param
                    Select Case intIndex
                        Case 1
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField1)
                        Case 2
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField2)
                        Case 3
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField3)
                        Case 4
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField4)
                        Case 5
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField5)
                        Case 6
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField6)
                        Case 7
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField7)
                        Case 8
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField8)
                        Case 9
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField9)
                        Case 10
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField11)
                        Case 11
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField12)
                        Case 12
                            typTable = _typConnection.prmParameters.GetParamClass("PRICING_TABLE", _typPricingCodeParam.NumField13)
                        Case Else
                            Exit Try
                    End Select
                    ''//Get the PricingTableEnum
                    Dim typTypeTable As cls_Param = _typConnection.prmParameters.GetParamClass("PRICING_TABLE_TYPE_ENUM", typTable.NumField1)
                    ''//Load the Enumerator and the Index
                    _dicTableIndex.Item(typTypeTable.NumField1) = intIndex
                Next


                ' A missing date becomes the default Date (year 1), which GetSQL_AllPricingHeaders
                ' treats as no date filter through its Year > 1900 test.
                Dim dtEffectiveDate As Date = If(typThisCriteria.dtEffectiveDate.HasValue, typThisCriteria.dtEffectiveDate.Value, New Date)
                ''//Get sql statement to load all pricing headers
                strSql = GetSQL_AllPricingHeaders(typThisCriteria.lFromTableID, dtEffectiveDate, typThisCriteria.lPricingCode, typThisCriteria.ActiveOnly, typThisCriteria.CopyMostRecentEffDateOnly)
                Dim dsTemp As DataSet = _typConnection.dbcConnector.GetDataSet(strSql)
                ' An empty SQL string ends the load with False.
                If strSql = "" Then Exit Try
                ' DatasetIsEmpty returns three states, so an empty result can be told apart from a
                ' query error.
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                    Case TrueFalseErrorType.True
                        ''No Pricing was found for this table
                        _lstAllHead.Clear()
                        _lstAllEffDate.Clear()
                        _lstAllQtyBreak.Clear()
                        bln_Success = True
                        Exit Try
                    Case TrueFalseErrorType.Error
                        ' The connector's stored exception is reported, because no .NET exception
                        ' was thrown.
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException())
                        Exit Try
                    Case TrueFalseErrorType.False
                        ''//Fill up the PricingHeader Object
                        _lstAllHead.Clear()
                        ' Each returned row is reloaded as a full header object by its ID; the
                        ' query's other columns are not used here.
                        For Each drvRow As DataRow In dsTemp.Tables(0).Rows
                            Dim typPricingHead As cls_PricingHeader = clsPricing.GetPricingHeader(drvRow("ID"), _typConnection)
                            _lstAllHead.Add(typPricingHead)
                        Next
                End Select

                ''//Get all the Effective dates and qty breaks for the vale of the given criteria
                _lstAllEffDate.Clear()
                ' GetPricingEffectiveDate returns one record per header, so each header gets
                ' exactly one effective date in the list.
                For Each typPricingHead As cls_PricingHeader In _lstAllHead
                    strSql = " WHERE [PricingHeaderID] = " & typPricingHead.ID
                    If typThisCriteria.dtEffectiveDate.HasValue Then
                        ' Exact mode matches the calendar day. Range mode needs EffectiveDate <=
                        ' date < EndDate: for 15 Mar, a record from 1 Mar to 1 Apr matches, but
                        ' one ending on 15 Mar does not.
                        If typThisCriteria.CopyMostRecentEffDateOnly Then
                            strSql &= " AND DATEDIFF(d,EffectiveDate ," & _typConnection.dbcConnector.Date2SQL(typThisCriteria.dtEffectiveDate.Value) & ")=0 "
                        Else

                            strSql &= " AND EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(typThisCriteria.dtEffectiveDate.Value)
                            strSql &= " AND EndDate > " & _typConnection.dbcConnector.Date2SQL(typThisCriteria.dtEffectiveDate.Value)
                        End If
                    End If
                    If typThisCriteria.ActiveOnly Then
                        ' Applied only to the effective date, matching the ActiveOnly filter in
                        ' the header query.
                        strSql &= " AND Active = 1 "
                    End If
                    Dim typEffDate As cls_PricingEffectiveDate = clsPricingEffectiveDate.GetPricingEffectiveDate(strSql, _typConnection)
                    ' Attaching the date to the header also lets it travel with the header when it
                    ' is saved.
                    typPricingHead.PricingEffectiveDate = typEffDate
                    _lstAllEffDate.Add(typEffDate)
                Next
                _lstAllQtyBreak.Clear()
                For Each typEffDate As cls_PricingEffectiveDate In _lstAllEffDate
                    ' Quantity breaks are fetched by effective date ID, so the copy can match them
                    ' by that ID once the records are renumbered.
                    Dim typQtyBreaks As cls_PricingQuantityBreak() = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typEffDate.ID, _typConnection)
                    _lstAllQtyBreak.AddRange(typQtyBreaks.ToList)
                Next

                ' Stores a copy, so changes the caller later makes to its criteria object cannot
                ' alter the cache key.
                _typLastLoaded = DirectCast(typThisCriteria.Clone, _clsFromCriteria)
                _bPricingLoaded = True

                bln_Success = True
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
            Return bln_Success
        End Function
        ''' <summary>
        ''' Builds the header query for one source table ID, using the slot found for
        ''' _eMainTableType; an empty string signals that no query can be built.
        ''' </summary>
        Private Function GetSQL_AllPricingHeaders(ByVal lFromTableID As Long, ByVal dtEffectiveDate As Date, ByVal lPricingCode As Long, ByVal ActiveOnly As Boolean, ByVal bCopyMostRecentEffDateOnly As Boolean) As String
            Dim strSql As String = String.Empty
            Try
                ' A zero pricing code or table ID means there is nothing to load, so the empty
                ' string is returned.
                If lPricingCode = 0 Or lFromTableID = 0 Then Exit Try

                ' A main table type with no slot makes the dictionary throw; the handler below
                ' reports it and the empty string is returned.
                Dim strIndex As String = _dicTableIndex(_eMainTableType).ToString
                If strIndex = "" Or strIndex = "0" Then Exit Try

                strSql = ""
                strSql &= "SELECT " & vbNewLine
                strSql &= "   PH.[ID] " & vbNewLine
                strSql &= "  ,PH.[PricingCodeID] " & vbNewLine
                strSql &= "  ,PED.EffectiveDate " & vbNewLine
                ' The slot number is appended to the aliases and column names, so one query shape
                ' serves all twelve slots.
                strSql &= "  ,P" & strIndex & ".Code AS PricingTableTypeCode " & vbNewLine
                strSql &= "  ,P" & strIndex & ".NumField1 " & vbNewLine
                strSql &= "  ,PTABLE" & strIndex & ".Code AS PricingTableCode " & vbNewLine
                strSql &= "  ,PTABLE" & strIndex & ".NumField1 AS PricingTableTypeEnum " & vbNewLine
                strSql &= "  ,PCODE.Code AS PricingCodeCode " & vbNewLine
                strSql &= "  ,PCODE.Description  AS PricingCodeDesc " & vbNewLine
                strSql &= "  ,D.DebtorNo " & vbNewLine
                strSql &= "  ,D.DebtorName " & vbNewLine
                strSql &= "  ,PH.[LastUpdated] " & vbNewLine
                strSql &= "FROM [PricingHeader] PH" & vbNewLine
                strSql &= "LEFT JOIN PricingEffectiveDate PED ON PED.PricingHeaderID = PH.ID " & vbNewLine
                ' PricingTableTypeID_n leads to the table parameter, and its NumField1 leads to
                ' the type enum, which the WHERE clause checks.
                strSql &= "LEFT JOIN Param P" & strIndex & " ON P" & strIndex & ".ID = PH.PricingTableTypeID_" & strIndex & " " & vbNewLine
                strSql &= "LEFT JOIN Param PTABLE" & strIndex & " ON PTABLE" & strIndex & ".ID = P" & strIndex & ".NumField1 " & vbNewLine
                strSql &= "LEFT JOIN Param PCODE ON PCODE.ID = PH.PricingCodeID " & vbNewLine
                ' The Debtor join uses the same slot's table ID, so debtor columns are filled only
                ' when that slot holds debtor IDs.
                strSql &= "LEFT JOIN Debtor D ON D.ID = PH.PricingTableID_" & strIndex & " " & vbNewLine
                strSql &= "WHERE " & vbNewLine

                ' Restricts rows to headers whose slot is configured for the main table type.
                strSql &= "  PTABLE" & strIndex & ".NumField1 = " & CInt(_eMainTableType) & vbNewLine
                strSql &= " AND PH.PricingTableID_" & strIndex & " = " & lFromTableID
                ' Dates in year 1900 or earlier act as no date, which covers the default Date
                ' passed when the criteria had none.
                If dtEffectiveDate.Year > 1900 Then
                    If bCopyMostRecentEffDateOnly Then
                        strSql &= " AND DATEDIFF(d,PED.EffectiveDate ," & _typConnection.dbcConnector.Date2SQL(dtEffectiveDate) & ")=0 "
                    Else
                        strSql &= " AND PED.EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(dtEffectiveDate)
                        strSql &= " AND PED.EndDate > " & _typConnection.dbcConnector.Date2SQL(dtEffectiveDate)
                    End If
                End If
                strSql &= " AND PH.[PricingCodeID] = " & lPricingCode
                If ActiveOnly Then
                    ' Filters on the joined effective date row, so headers with no active
                    ' effective date drop out.
                    strSql &= " AND PED.[Active] = 1 "
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
            Return strSql
        End Function
#End Region
        ''' <summary>
        ''' Copies Pricing data to OTher Table ID.
        ''' </summary>
        ''' <param name="lToTableID">The Other Table ID</param>
        ''' <returns>Succces True/false</returns>
        Private Function CopyPricingToTableID(ByVal lToTableID As Long, _
                                              ByVal dtNewEffectiveDate As Nullable(Of Date), _
                                              ByVal dtNewEndDate As Nullable(Of Date), _
                                              ByVal dtNewReviewDate As Nullable(Of Date), _
                                              ByVal sNotes As String) As Boolean
            ' Stays False if the transaction cannot start, a save fails or the commit fails.
            Dim bln_Success As Boolean = False
            Dim strSql As String = ""
            ' Collects source header IDs whose quantity breaks repeat a QtyFrom value, joined as
            ' "12, 15, ".
            Dim strFailedPricingHeaderID As String = ""
            Try
                Dim strSqlEffDate As String = ""
                Dim strSqlQtyBreak As String = ""


                ''//Begin Database Transaction
                bln_Success = _typConnection.dbcConnector.BeginTransaction()
                If bln_Success = False Then Exit Try
                For Each typPricingHead As cls_PricingHeader In _lstAllHead
                    ' The original ID is needed to find this header's effective dates in
                    ' _lstAllEffDate after the ID is cleared.
                    Dim lPricingHeaderidfrom As Long = typPricingHead.ID
                    ' A zero ID marks the header as new, so saving it creates a copy rather than
                    ' overwriting the source.
                    typPricingHead.ID = 0
                    ' Only the main table type's slot is pointed at the target table ID; the other
                    ' slots keep the source header's values.
                    Select Case _dicTableIndex(_eMainTableType)
                        Case 1
                            typPricingHead.PricingTableID_1 = lToTableID
                        Case 2
                            typPricingHead.PricingTableID_2 = lToTableID
                        Case 3
                            typPricingHead.PricingTableID_3 = lToTableID
                        Case 4
                            typPricingHead.PricingTableID_4 = lToTableID
                        Case 5
                            typPricingHead.PricingTableID_5 = lToTableID
                        Case 6
                            typPricingHead.PricingTableID_6 = lToTableID
                        Case 7
                            typPricingHead.PricingTableID_7 = lToTableID
                        Case 8
                            typPricingHead.PricingTableID_8 = lToTableID
                        Case 9
                            typPricingHead.PricingTableID_9 = lToTableID
                        Case 10
                            typPricingHead.PricingTableID_10 = lToTableID
                        Case 11
                            typPricingHead.PricingTableID_11 = lToTableID
                        Case 12
                            typPricingHead.PricingTableID_12 = lToTableID
                        Case Else
                            Exit Try
                    End Select

                    ' The wrapper is saved once per effective date, each time with that effective
                    ' date attached to the header.
                    Dim typThisPricing As New cls_Pricing()
                    typThisPricing.Pricing = typPricingHead

                    ' Matches by the source header ID saved above, because the header's own ID is
                    ' already zero.
                    For Each typEffDate As cls_PricingEffectiveDate In (From x In _lstAllEffDate Where x.PricingHeaderID = lPricingHeaderidfrom)

                        ' The old ID is kept to find this effective date's quantity breaks after
                        ' the ID is cleared.
                        Dim lEffDate As Long = typEffDate.ID

                        typEffDate.ID = 0
                        ' Notes are always replaced, even when sNotes is empty.
                        typEffDate.Notes = sNotes
                        If dtNewEffectiveDate.HasValue Then typEffDate.EffectiveDate = dtNewEffectiveDate.Value
                        ' The new end date is applied only when the pricing code's FlagField3 is
                        ' Yes; otherwise the source end date is copied.
                        If dtNewEndDate.HasValue And _typPricingCodeParam.FlagField3 = YesNoType.Yes Then typEffDate.EndDate = dtNewEndDate.Value
                        If dtNewReviewDate.HasValue Then typEffDate.ReviewDate = dtNewReviewDate.Value
                        ' Points the header at this effective date so GetSQL_SavePricing writes it
                        ' along with the header.
                        typPricingHead.PricingEffectiveDate = typEffDate
                        For Each typQtyBreak As cls_PricingQuantityBreak In (From x In _lstAllQtyBreak Where x.PricingEffectiveDateID = lEffDate)
                            ''//Add New QtyBreak
                            typQtyBreak.ID = 0
                            ' The breaks are keyed by QtyFrom. Example: breaks from 0, 10 and 10
                            ' flag the second 10, and the source header ID is recorded instead of
                            ' adding it.
                            If typEffDate.QuantityBreak.ContainsKey(typQtyBreak.QtyFrom) Then
                                strFailedPricingHeaderID &= lPricingHeaderidfrom & ", "
                            Else
                                typEffDate.QuantityBreak.Add(typQtyBreak.QtyFrom, typQtyBreak)
                            End If

                        Next
                        ' The save SQL is built and executed per effective date inside the open
                        ' transaction; a failure leaves both loops.
                        strSql = clsPricing.GetSQL_SavePricing(typThisPricing, _typConnection, False)
                        bln_Success = _typConnection.dbcConnector.ExecTransaction(strSql)
                        If bln_Success = False Then Exit For
                    Next
                    If bln_Success = False Then Exit For
                Next
                ' Any duplicate QtyFrom rolls back the whole copy, even if every save succeeded.
                If strFailedPricingHeaderID <> "" Then

                    _typConnection.dbcConnector.RollbackTransaction()
                    ' Left trims the trailing ", ", so "12, 15, " is shown as "12, 15".
                    Dim objMessage As Object = _typConnection.chlHandler.GetMLMessage("clsCopyPricingGeneric_1", Left(strFailedPricingHeaderID, Len(strFailedPricingHeaderID) - 2))
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, objMessage)
                    Return False
                End If

                ' Commits only when every save succeeded; otherwise the rollback below undoes the
                ' work.
                If bln_Success Then bln_Success = _typConnection.dbcConnector.CommitTransaction()
                If bln_Success = False Then
                    _typConnection.dbcConnector.RollbackTransaction()
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException())
                    ' The stored error is cleared after reporting, so it is not reported again by
                    ' a later check.
                    _typConnection.dbcConnector.ClearErrorException()
                End If


            Catch ex As Exception
                ' An exception rolls back the open transaction before reporting, so no partial
                ' copy stays pending.
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
            End Try
            Return bln_Success
        End Function

        ''' <summary>
        ''' Private Class that holds the Select criteria for the last database fetch 
        ''' </summary>
        ''' <remarks></remarks>
        Private Class _clsFromCriteria
            Implements ICloneable
            Implements IEquatable(Of _clsFromCriteria)
            ''//Copy From
            Public lFromTableID As Long
            ''' <summary>
            ''' Nothing means no date filter. Because equality on a Nothing date is not True,
            ''' criteria without a date never match the cache and are always reloaded.
            ''' </summary>
            Public dtEffectiveDate As Nullable(Of Date)
            Public lPricingCode As Long

            ''' <summary>
            ''' Limits both the header query and the effective-date query to active effective dates.
            ''' </summary>
            Public ActiveOnly As Boolean
            ''' <summary>
            ''' True matches effective dates to the exact day; False selects records whose range
            ''' contains the date.
            ''' </summary>
            Public CopyMostRecentEffDateOnly As Boolean


            ''' <summary>
            ''' A shallow copy is enough because every field is a value type.
            ''' </summary>
            Public Function Clone() As Object Implements System.ICloneable.Clone
                Return Me.MemberwiseClone
            End Function

            Public Overloads Function Equals(ByVal other As _clsFromCriteria) As Boolean Implements IEquatable(Of _clsFromCriteria).Equals
                ' The nullable date comparison gives Nothing when either date is missing, and If
                ' treats that as False.
                If (other.dtEffectiveDate = Me.dtEffectiveDate) And _
                        other.lFromTableID = Me.lFromTableID And _
                        other.lPricingCode = Me.lPricingCode And _
                        other.ActiveOnly = Me.ActiveOnly And _
                        other.CopyMostRecentEffDateOnly = Me.CopyMostRecentEffDateOnly Then
                    Return True
                Else
                    Return False
                End If

            End Function
            ''' <summary>
            ''' Used only for the initial last-loaded value, whose zero table ID fails the cache
            ''' comparison for any real request.
            ''' </summary>
            Public Sub New()

            End Sub
            ''' <summary>
            ''' The parameter order differs from the field order: table ID, date, pricing code, then
            ''' the two flags.
            ''' </summary>
            Public Sub New(ByVal FromTableID As Long, ByVal EffectiveDate As Nullable(Of Date), ByVal PricingCode As Long, ByVal CopyActiveOnly As Boolean, ByVal bCopyMostRecentEffDateOnly As Boolean)
                Me.lFromTableID = FromTableID
                Me.lPricingCode = PricingCode
                Me.dtEffectiveDate = EffectiveDate
                Me.ActiveOnly = CopyActiveOnly
                Me.CopyMostRecentEffDateOnly = bCopyMostRecentEffDateOnly
            End Sub
        End Class

#Region "IDisposable Support"

        ''' <summary>
        ''' Set once Dispose has run; the class holds no unmanaged resources.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Nothing is released inside this check; only the flag below changes.
            If Not Me.disposedValue Then
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Standard dispose pattern that tells the garbage collector no finalizer call is needed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Passes True to mark an explicit dispose rather than a finalizer call.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
