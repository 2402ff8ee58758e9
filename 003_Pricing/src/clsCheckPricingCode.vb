' Checks and repairs pricing data for pricing codes held as PRICING_CODE parameters. A checker
' built with a code ID, or given one through PricingCodeID, loads that parameter first. Its
' FlagField1 decides whether CheckIntegrity queries for active effective dates that lack
' quantity-break rows, and SilentMode and SkipMessageIfNoErrorsFound decide which messages appear.
' GetAlignmentProblemsDataset, CorrectTableTypeCriteria and ReAlignPricingCodeTableTypes compare
' each pricing header's twelve table-type IDs with its code's numeric fields and, once the user
' agrees, overwrite mismatches in one transaction. Failures inside the checking and repair methods
' are caught and passed to the connection's error handler rather than thrown.
Imports DBStructure
Imports ManageParameters
Namespace Pricing

Public Class clsCheckPricingCode
    Implements IDisposable

    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Pricing code parameter ID, zero until set; it is concatenated straight into the
    ''' quantity-break SQL as a number.
    ''' </summary>
    Private _lPricingCodeID As Int64 = 0
    Private _typPricingCodeParam As cls_Param
    ''' <summary>
    ''' True when the loaded code's FlagField1 equals 1, and only then does CheckIntegrity run the
    ''' quantity-break query. It is not touched when a code fails to load, so it keeps whatever
    ''' value it had before.
    ''' </summary>
    Private _bIsQtyBreak As Boolean = False
    Private _bSilentMode As Boolean = False
    ''' <summary>
    ''' Set True when the code cannot be loaded. Only the constructors clear it, so it stays True
    ''' after PricingCodeID is later changed to a valid code.
    ''' </summary>
    Private _bCriticalProblemsFound As Boolean = False
    Private _bSkipMessageIfNoErrorsFound As Boolean = False
    Private _typConnection As clsConnectionVars

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' SilentMode and the connection must be stored before LoadPricingCodeDetails runs, since it
    ''' reads both to decide whether a missing code is reported by message.
    ''' </summary>
    Public Sub New(ByVal PricingCodeID As Int64,
                   ByVal SilentMode As Boolean,
                   ByVal typConnection As clsConnectionVars)
        Try
            _lPricingCodeID = PricingCodeID
            _bSilentMode = SilentMode
            _bCriticalProblemsFound = False
            _typConnection = typConnection

            LoadPricingCodeDetails()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the code unloaded, so PricingCodeID must be set before CheckIntegrity, which reads
    ''' the loaded parameter and its quantity-break flag.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try
            _lPricingCodeID = 0
            _bSilentMode = False
            _bCriticalProblemsFound = False
            _typConnection = typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Public Property PricingCodeID As Int64
        Get
            Return _lPricingCodeID
        End Get
        Set(value As Int64)
            ' Every assignment reloads the parameter, even when the value is unchanged, so a code
            ' that is not found raises its message again.
            _lPricingCodeID = value
            LoadPricingCodeDetails()
        End Set
    End Property

    Public Property SilentMode As Boolean
        Get
            Return _bSilentMode
        End Get
        Set(value As Boolean)
            _bSilentMode = value
        End Set
    End Property

    Public ReadOnly Property CriticalErrorsFound As Boolean
        Get
            Return _bCriticalProblemsFound
        End Get
    End Property

    Public ReadOnly Property PricingCodeParam As cls_Param
        Get
            Return _typPricingCodeParam
        End Get
    End Property

    Public Property SkipMessageIfNoErrorsFound As Boolean
        Get
            Return _bSkipMessageIfNoErrorsFound
        End Get
        Set(value As Boolean)
            _bSkipMessageIfNoErrorsFound = value
        End Set
    End Property

    ''' <summary>
    ''' Fetches the PRICING_CODE parameter for the stored ID and derives the quantity-break flag
    ''' from it. A parameter whose ID is zero or below counts as not found: it is reported unless
    ''' silent, and critical problems are flagged. The return value is True on every path and
    ''' callers ignore it.
    ''' </summary>
    Private Function LoadPricingCodeDetails()
        Try
            _typPricingCodeParam = _typConnection.prmParameters.GetParamClass("PRICING_CODE", _lPricingCodeID)
            If _typPricingCodeParam.ID <= 0 Then
                If _bSilentMode = False Then Call _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_1", vbCritical, New String() {_typPricingCodeParam.Code})
                _bCriticalProblemsFound = True
                Return True
            End If

            ' Example: FlagField1 = 1 makes this a quantity-break code; 0 or any other value does
            ' not.
            _bIsQtyBreak = (_typPricingCodeParam.FlagField1 = 1)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Builds a query for active effective dates of this pricing code that have no
    ''' PricingQuantityBreak rows. The left join to PQB together with PQB.ID IS NULL keeps only
    ''' unmatched dates, and the filter on PricingCode.ID drops rows whose header or code did not
    ''' join.
    ''' </summary>
    Private Function GetSQLDetectMissingQtyBreakLinks() As String
        Dim sSQL As String = String.Empty

        Try
            sSQL = "SELECT " & vbNewLine
            sSQL &= "   PED.* " & vbNewLine
            sSQL &= "   ,PH.* " & vbNewLine
            sSQL &= "   ,PQB.* " & vbNewLine
            sSQL &= "FROM PricingEffectiveDate PED " & vbNewLine
            sSQL &= "	LEFT JOIN PricingHeader PH ON PH.ID = PED.PricingHeaderID " & vbNewLine
            sSQL &= "	LEFT JOIN [Param] AS [PricingCode] ON PricingCode.ID = PH.PricingCodeID " & vbNewLine
            sSQL &= "	LEFT JOIN PricingQuantityBreak PQB ON PQB.PricingEffectiveDateID = PED.ID " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "   [PricingCode].ID = " & _lPricingCodeID & vbNewLine
            sSQL &= "   AND PED.Active = 1 " & vbNewLine
            sSQL &= "   AND PQB.ID IS NULL " & vbNewLine
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Runs the missing-link query and maps the three outcomes of DatasetIsEmpty. Error is reported
    ''' and gives False; Empty shows message _4, unless silent, with the code and the result's row
    ''' count and gives False; Success gives True.
    ''' </summary>
    Private Function CheckQtyBreakLinks() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = GetSQLDetectMissingQtyBreakLinks()
            Dim dstData As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TriStateResponses.Error
                    Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)

                Case TriStateResponses.Empty
                    If _bSilentMode = False Then Call _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_4", vbExclamation, New String() {_typPricingCodeParam.Code, dstData.Tables(0).Rows.Count})

                Case TriStateResponses.Success
                    bReturnValue = True
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Only quantity-break codes are queried; other codes pass at once. When the quantity-break
    ''' check fails, the method returns False straight away and skips the final message.
    ''' </summary>
    Public Function CheckIntegrity() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            If _bIsQtyBreak Then
                bReturnValue = CheckQtyBreakLinks()
                If bReturnValue = False Then Exit Function
            Else
                bReturnValue = True
            End If

            ' The success message needs all three conditions: not silent, a passing check and
            ' SkipMessageIfNoErrorsFound turned off. And evaluates every operand, which matters
            ' little here because all three are plain fields.
            If _bSilentMode = False And bReturnValue And _bSkipMessageIfNoErrorsFound = False Then
                _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_5", vbExclamation, New String() {_typPricingCodeParam.Code})
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Lists the misaligned headers grouped by pricing code and asks the user whether to realign
    ''' them. Returns True when there is nothing to fix or the user declines, so only a Yes followed
    ''' by a failed update returns False. The question is shown whatever SilentMode is set to.
    ''' </summary>
    Public Function CorrectTableTypeCriteria() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim dtblAlign As DataTable = GetAlignmentProblemsDataset()
            If dtblAlign IsNot Nothing AndAlso dtblAlign.Rows.Count > 0 Then

                Dim sList As String = ""
                ' Groups rows by Code with a count. Example: rows with codes A, A, B give "Pricing
                ' code: A - 2 rows" and "Pricing code: B - 1 rows" on separate lines.
                Dim oq = From row In (From x In dtblAlign
                                      Group By Code = x.Field(Of String)("Code")
                                      Into Count()).ToList
                         Select row

                For Each oRow In oq
                    If sList <> "" Then sList &= vbCrLf
                    sList &= "Pricing code: " & oRow.Code.ToString & " - " & oRow.count.ToString & " rows"

                    clsCommonFunctions.DebugWriteline(oRow.Count.ToString)
                Next

                If _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_7",
                                                            vbQuestion Or vbYesNo,
                                                            New String() {sList}) = MsgBoxResult.Yes Then
                    bReturnValue = ReAlignPricingCodeTableTypes()
                    If bReturnValue Then
                        Call _typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_8", vbInformation)
                        ' The same grouped list is written to the log, so each realignment the
                        ' user confirmed is recorded.
                        Dim sAdditionalInfo As String = _typConnection.chlHandler.GetMLMessage("clsCheckPricingCode_9", New String() {sList})
                        Call _typConnection.chlHandler.LogError("clsCheckPricingCode." & Reflection.MethodBase.GetCurrentMethod.Name, sAdditionalInfo)
                    End If
                Else
                    bReturnValue = True
                End If

            Else
                bReturnValue = True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function

    Public Function GetAlignmentProblemsDataset() As DataTable
        ' Returns table with rows with pricing tables which don't match with the pricing code 

        Dim dtbReturn As DataTable = Nothing

        Try
            Dim sSQL As String = ""
            ' Not limited to the loaded pricing code, so every pricing header is checked. Rows
            ' whose code parameter did not join compare against NULL, fail every <> test and are
            ' left out.
            sSQL &= " SELECT TOP 100 PERCENT " & vbNewLine
            sSQL &= " PCODE.Code, PH.* " & vbNewLine
            sSQL &= " FROM PricingHeader PH " & vbNewLine
            sSQL &= " LEFT JOIN Param PCODE ON PCODE.ID = PH.PricingCodeID AND PCODE .Param = 'PRICING_CODE'" & vbNewLine
            sSQL &= " WHERE" & vbNewLine
            sSQL &= GetSQL_UnmatchedCriteria() & vbNewLine
            sSQL &= " ORDER BY PCODE.Code, PH.ID " & vbNewLine

            dtbReturn = _typConnection.dbcConnector.GetDataTable(sSQL)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return dtbReturn
    End Function

    ''' <summary>
    ''' Copies each mismatched header's twelve table-type IDs from its code's numeric fields, across
    ''' all pricing codes, inside one transaction. Nothing is updated if the transaction cannot
    ''' start. A failed update is rolled back and reported; otherwise the commit result is returned.
    ''' </summary>
    Public Function ReAlignPricingCodeTableTypes() As Boolean
        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL &= " UPDATE PricingHeader " & vbNewLine
            sSQL &= " SET " & vbNewLine
            sSQL &= " 	PricingTableTypeID_1 = PCODE.NumField1 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_2 = PCODE.NumField2 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_3 = PCODE.NumField3 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_4 = PCODE.NumField4 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_5 = PCODE.NumField5 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_6 = PCODE.NumField6 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_7 = PCODE.NumField7 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_8 = PCODE.NumField8 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_9 = PCODE.NumField9 " & vbNewLine
            ' Types 10 to 12 take NumField11 to NumField13. GetSQL_UnmatchedCriteria uses the same
            ' pairing, and the two lists must stay in step or realigned rows would still be
            ' reported.
            sSQL &= " 	,PricingTableTypeID_10 = PCODE.NumField11 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_11 = PCODE.NumField12 " & vbNewLine
            sSQL &= " 	,PricingTableTypeID_12 = PCODE.NumField13 " & vbNewLine
            sSQL &= " FROM PricingHeader PH" & vbNewLine
            sSQL &= " LEFT JOIN Param PCODE ON PCODE.ID = PH.PricingCodeID AND PCODE .Param = 'PRICING_CODE'" & vbNewLine
            sSQL &= " WHERE" & vbNewLine
            sSQL &= GetSQL_UnmatchedCriteria() & vbNewLine

            bReturnValue = _typConnection.dbcConnector.BeginTransaction
            If bReturnValue = False Then Exit Function

            bReturnValue = _typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturnValue = False Then
                _typConnection.dbcConnector.RollbackTransaction()
                Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name,
                                                _typConnection.dbcConnector.GetErrorException,
                                                vbCritical)
            Else
                bReturnValue = _typConnection.dbcConnector.CommitTransaction()
            End If

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturnValue
    End Function

    ''' <summary>
    ''' Returns the WHERE body shared by the report and the update: a header matches when any one of
    ''' its twelve table-type IDs differs from the paired numeric field of its code. It expects the
    ''' caller's FROM clause to define the aliases PH and PCODE.
    ''' </summary>
    Private Function GetSQL_UnmatchedCriteria() As String
        Dim sReturn As String = ""

        Try
            sReturn += " 	PH.PricingTableTypeID_1 <> PCODE.NumField1 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_2 <> PCODE.NumField2 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_3 <> PCODE.NumField3 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_4 <> PCODE.NumField4 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_5 <> PCODE.NumField5 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_6 <> PCODE.NumField6 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_7 <> PCODE.NumField7 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_8 <> PCODE.NumField8 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_9 <> PCODE.NumField9 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_10 <> PCODE.NumField11 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_11 <> PCODE.NumField12 " & vbNewLine
            sReturn += " 	OR PH.PricingTableTypeID_12 <> PCODE.NumField13 " & vbNewLine

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sReturn
    End Function

End Class
End Namespace
