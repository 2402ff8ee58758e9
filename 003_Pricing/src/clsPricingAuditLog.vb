' Reads, writes and lists rows of the PricingAuditLog table. Populate_PricingAuditLog turns one
' dataset row into a cls_PricingAuditLog. The GetSQL_ functions build SELECT, INSERT, UPDATE and
' DELETE text by concatenation, and InsertPricingAuditLog and UpdatePricingAuditLog run that text
' inside a connector transaction. GetPricingAuditLog combines the SELECT builder with
' Populate_PricingAuditLog to fetch one record. In the grid region, SetGrid stores the connection
' in the shared _typConnection and wires the double-click, which later reuses that stored
' connection to open a detail dialog; every method reports failures through the connection's
' handler instead of letting them propagate.
Option Explicit On
Imports ICSGrid
Imports DBStructure
Imports DBConnector

Namespace Pricing
Public Class clsPricingAuditLog

    ''' <summary>
    ''' Shared by all callers of this class. SetGrid overwrites it on each call, and DoubleClick and
    ''' the non-hiding branch of RefreshGridData read it, so the most recent SetGrid call decides
    ''' which connection those use.
    ''' </summary>
    Private Shared _typConnection As clsConnectionVars

    ''' <summary>
    ''' Returns an empty cls_PricingAuditLog when the dataset is empty or the check fails. iRow
    ''' indexes Tables(0) and must be below its row count. A UserName column, when the table
    ''' carries one besides the PricingAuditLog columns, fills _UserName.
    ''' </summary>
    Public Shared Function Populate_PricingAuditLog(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PricingAuditLog
        Dim typPricingAuditLog As New cls_PricingAuditLog
        Dim drwTemp As DataRow
        Try
            ' DatasetIsEmpty has three outcomes: True leaves the new object untouched, False fills
            ' it from row iRow (not only the first row), and Error reports the connector's stored
            ' exception and still returns the blank record.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    'Populates only the first row
                    drwTemp = dtsDataset.Tables(0).Rows(iRow)
                    ' ID, PricingHeaderID, PricingCodeID, UserID and LangID go through CLng with
                    ' no DBNull check, so a null in any of them throws into the Catch and the
                    ' caller gets the object filled only up to that column.
                    typPricingAuditLog.ID = CLng(drwTemp("ID"))
                    typPricingAuditLog.PricingHeaderID = CLng(drwTemp("PricingHeaderID"))
                    typPricingAuditLog.PricingCodeID = CLng(drwTemp("PricingCodeID"))
                    ' Null dates are skipped, leaving EffectiveDate at whatever a new
                    ' cls_PricingAuditLog holds; ChangeDate below is treated the same way.
                    If Not IsDBNull(drwTemp("EffectiveDate")) Then
                        typPricingAuditLog.EffectiveDate = CDate(drwTemp("EffectiveDate"))
                    End If
                    typPricingAuditLog.UserID = CLng(drwTemp("UserID"))
                    If Not IsDBNull(drwTemp("ChangeDate")) Then
                        typPricingAuditLog.ChangeDate = CDate(drwTemp("ChangeDate"))
                    End If
                    ' DBNull.ToString gives an empty string, so null text columns become "" rather
                    ' than failing.
                    typPricingAuditLog.SourceIPAddress = drwTemp("SourceIPAddress").ToString
                    typPricingAuditLog.SourcePCName = drwTemp("SourcePCName").ToString
                    typPricingAuditLog.LangID = CLng(drwTemp("LangID"))
                    typPricingAuditLog.Description = drwTemp("Description").ToString
                    ' The Contains test is needed because indexing a DataRow by a column name the
                    ' table lacks throws.
                    If dtsDataset.Tables(0).Columns.Contains("UserName") Then
                        typPricingAuditLog._UserName = drwTemp("UserName").ToString
                    End If
                    drwTemp = Nothing
                Case TrueFalseErrorType.Error
                    'Handle Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End Select
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typPricingAuditLog
    End Function

    ''' <summary>
    ''' Runs GetSQL_Update_PricingAuditLog's text in its own transaction, in the order Begin, Exec,
    ''' Commit. Commit runs only after a successful exec, and a False from either leaves
    ''' blnTransactionOutcome False, which triggers rollback and the error report. Example: exec
    ''' True, commit False gives rollback, report and a False return. An exception before
    ''' ExecTransaction returns the initial False after rolling back.
    ''' </summary>
    Public Shared Function UpdatePricingAuditLog(ByVal typPricingAuditLog As cls_PricingAuditLog, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnTransactionOutcome As Boolean = False

        Try
            Dim strSQL As String = ""

            ' Begin transaction
            typConnection.dbcConnector.BeginTransaction()
            'Get sql commmand
            strSQL = GetSQL_Update_PricingAuditLog(typPricingAuditLog, typConnection)
            'Perform update
            blnTransactionOutcome = typConnection.dbcConnector.ExecTransaction(strSQL)
            'Check error
            If blnTransactionOutcome Then
                blnTransactionOutcome = typConnection.dbcConnector.CommitTransaction()
            End If
            'Check success
            If Not blnTransactionOutcome Then
                typConnection.dbcConnector.RollbackTransaction()

                'Handle Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If
        Catch AnyExc As Exception
            ' Rollback
            typConnection.dbcConnector.RollbackTransaction()

            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return blnTransactionOutcome
    End Function

    ''' <summary>
    ''' Same Begin, Exec, Commit sequence as UpdatePricingAuditLog, using the INSERT text; on
    ''' failure it also calls ClearErrorException on the connector once the error has been reported.
    ''' </summary>
    Public Shared Function InsertPricingAuditLog(ByVal typPricingAuditLog As cls_PricingAuditLog, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnTransactionOutcome As Boolean = False
        Try
            Dim strSQL As String = ""

            ' Begin transaction
            typConnection.dbcConnector.BeginTransaction()

            'Get sql command
            strSQL = GetSQL_Insert_PricingAuditLog(typPricingAuditLog, typConnection)
            'Perform update
            blnTransactionOutcome = typConnection.dbcConnector.ExecTransaction(strSQL)
            'Check error
            If blnTransactionOutcome Then
                blnTransactionOutcome = typConnection.dbcConnector.CommitTransaction()
            End If
            'Check success
            If Not blnTransactionOutcome Then
                typConnection.dbcConnector.RollbackTransaction()

                'Handle Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, typConnection.dbcConnector.GetErrorException(), Microsoft.VisualBasic.MsgBoxStyle.Critical)

                'Clear Error
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch AnyExc As Exception
            ' Rollback
            typConnection.dbcConnector.RollbackTransaction()

            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return blnTransactionOutcome
    End Function

    ''' <summary>
    ''' Validation runs before any SQL is built: an empty SourceIPAddress, SourcePCName or
    ''' Description reports a message and returns "". In VB a Nothing string also equals "", so
    ''' unset values fail the same checks. ID is not in the column list, so the insert leaves it to
    ''' the database.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PricingAuditLog(ByVal typPricingAuditLog As cls_PricingAuditLog, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typPricingAuditLog
                If .SourceIPAddress = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, "[SourceIPAddress] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                If .SourcePCName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, "[SourcePCName] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " INSERT INTO [PricingAuditLog] "
                strSQL += " ( "

                strSQL += "  [PricingHeaderID] "
                strSQL += ", [PricingCodeID] "
                strSQL += ", [EffectiveDate] "
                strSQL += ", [UserID] "
                strSQL += ", [ChangeDate] "
                strSQL += ", [SourceIPAddress] "
                strSQL += ", [SourcePCName] "
                strSQL += ", [LangID] "
                strSQL += ", [Description] "

                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "

                ' Numbers are concatenated unquoted, strings pass through Str2SQL and dates
                ' through Date2SQL. UserID, ChangeDate and LangID come from the handler's UserID,
                ' the server's GETDATE() and the handler's current language ID, so the record's
                ' own values for those three are ignored on insert. Example: PricingHeaderID 12
                ' and PricingCodeID 4 start the list with "  12, 4, ".
                strSQL += "  " & .PricingHeaderID
                strSQL += ", " & .PricingCodeID
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                strSQL += ", " & typConnection.chlHandler.UserID
                strSQL += ", GETDATE() "
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
                strSQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)

                strSQL += " ) "
            End With
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Same three validation checks as the insert, returning "" on failure. Unlike the insert,
    ''' every column including UserID, ChangeDate and LangID is written from the record, so a record
    ''' read by Populate_PricingAuditLog and edited keeps its stored user, timestamp and language
    ''' unless those fields are changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_PricingAuditLog(ByVal typPricingAuditLog As cls_PricingAuditLog, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typPricingAuditLog
                If .SourceIPAddress = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, "[SourceIPAddress] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                If .SourcePCName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, "[SourcePCName] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " UPDATE [PricingAuditLog] "
                strSQL += " SET "

                strSQL += "  [PricingHeaderID] = " & .PricingHeaderID
                strSQL += ", [PricingCodeID] = " & .PricingCodeID
                strSQL += ", [EffectiveDate] = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate)
                strSQL += ", [UserID] = " & .UserID
                strSQL += ", [ChangeDate] = " & typConnection.dbcConnector.Date2SQL(.ChangeDate)
                strSQL += ", [SourceIPAddress] = " & typConnection.dbcConnector.Str2SQL(.SourceIPAddress)
                strSQL += ", [SourcePCName] = " & typConnection.dbcConnector.Str2SQL(.SourcePCName)
                strSQL += ", [LangID] = " & .LangID
                strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                ' The row is chosen by ID alone; ID 42 gives a trailing " WHERE  [ID]  = 42".
                strSQL += " WHERE "

                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text; nothing in this class executes it. ID 42 yields " DELETE
    ''' [PricingAuditLog]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_PricingAuditLog(ByVal typPricingAuditLog As cls_PricingAuditLog, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            strSQL = " DELETE [PricingAuditLog] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typPricingAuditLog.ID
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause. It must therefore begin with its own
    ''' keyword, for example " WHERE [ID] = 5". UserName is not selected, so
    ''' Populate_PricingAuditLog leaves _UserName empty for this result.
    ''' </summary>
    Public Shared Function GetSQL_PricingAuditLog(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try

            ' These column names match the ones Populate_PricingAuditLog reads by name, so their
            ' order does not matter but renaming a column on one side breaks the other.
            strSQL = " SELECT "

            strSQL += "  [ID] "
            strSQL += ", [PricingHeaderID] "
            strSQL += ", [PricingCodeID] "
            strSQL += ", [EffectiveDate] "
            strSQL += ", [UserID] "
            strSQL += ", [ChangeDate] "
            strSQL += ", [SourceIPAddress] "
            strSQL += ", [SourcePCName] "
            strSQL += ", [LangID] "
            strSQL += ", [Description] "

            strSQL += " FROM [PricingAuditLog] "
            strSQL += sCondition
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload; ID 42 sends " WHERE [ID] =
    ''' 42". The New record created here is only what gets returned if that call throws.
    ''' </summary>
    Public Shared Function GetPricingAuditLog(ByVal lPricingAuditLogID As Long, ByVal typConnection As clsConnectionVars) As cls_PricingAuditLog
        Dim typPricingAuditLog As New cls_PricingAuditLog
        Try
            typPricingAuditLog = GetPricingAuditLog(" WHERE [ID] = " & lPricingAuditLogID, typConnection)
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typPricingAuditLog
    End Function

    ''' <summary>
    ''' Populates from row 0 of the result, so when the clause matches several rows only the first
    ''' one returned is used, and no match gives a blank record.
    ''' </summary>
    Public Shared Function GetPricingAuditLog(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PricingAuditLog
        Dim typPricingAuditLog As New cls_PricingAuditLog
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_PricingAuditLog(typConnection, sSearchClause)
            typPricingAuditLog = Populate_PricingAuditLog(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return typPricingAuditLog
    End Function

#Region "Grid Code"

    ''' <summary>
    ''' Must run before the grid's double-click fires, since DoubleClick reads _typConnection both
    ''' for the dialog and for its own error report. Removing before adding keeps a single handler
    ''' attached when SetGrid is called again on the same grid; RemoveHandler on a handler that is
    ''' not attached does nothing.
    ''' </summary>
    Public Shared Sub SetGrid(ByVal typConnection As clsConnectionVars, ByRef grdAuditList As ICSGrid.XtraDBGrid)
        Try
            ' Remember the connection object
            _typConnection = typConnection

            'Secure the grid layout
            grdAuditList.InitialiseGrid("grdPricingAuditLog_Listing", typConnection.dbcConnector, typConnection.chlHandler)
            RemoveHandler grdAuditList.DoubleClick, AddressOf DoubleClick
            AddHandler grdAuditList.DoubleClick, AddressOf DoubleClick
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub RefreshGridData(ByVal typConnection As clsConnectionVars, ByRef grdAuditList As ICSGrid.XtraDBGrid, ByVal lPricingHeaderID As Long, ByVal bHideIfNoData As Boolean)
        Try

            ' Filters the grid to one header through its %OuterWhere% variable, set before
            ' RefreshData reloads; header 12 gives " WHERE PricingHeaderID = 12".
            grdAuditList.SQLVariables("%OuterWhere%") = " WHERE PricingHeaderID = " & lPricingHeaderID.ToString

            'Refresh grid data and layout
            grdAuditList.RefreshData(False)

            ' Hide the grid if it is empty
            If bHideIfNoData Then
                ' With bHideIfNoData the grid shows only if it has rows and the user holds the
                ' mnuPricingChangeLog permission; for example 3 rows without that permission hides
                ' it. Otherwise visibility depends only on super-user status, read through
                ' _typConnection rather than the typConnection argument.
                grdAuditList.Visible = (grdAuditList.Rows_Count > 0 And typConnection.chlHandler.SecurityObject.Permission("mnuPricingChangeLog"))
            Else
                grdAuditList.Visible = _typConnection.chlHandler.SecurityObject.IsSuperUser
            End If

        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the focused view row to its data-source row so that sorting or filtering in the view
    ''' does not pick the wrong record. Populate_PricingAuditLog then reads Tables(0) of the bound
    ''' table's DataSet, so the grid's table must be the first table there. A negative index, as
    ''' when no data row is focused, skips the dialog.
    ''' </summary>
    Public Shared Sub DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim grdAuditLogGrid As ICSGrid.XtraDBGrid = CType(sender, ICSGrid.XtraDBGrid)
            Dim srcAuditLogSource As DataView = CType(grdAuditLogGrid.DataSource, DataView)
            Dim gvAuditLogView As ICSGrid.XtraDBGridView = CType(grdAuditLogGrid.DefaultView, ICSGrid.XtraDBGridView)
            Dim iDataSourceRow As Integer = gvAuditLogView.GetDataSourceRowIndex(gvAuditLogView.FocusedRowHandle)

            If iDataSourceRow >= 0 Then
                Dim typPricingAuditLogClass As New cls_PricingAuditLog
                Dim frmPricingAuditLogDialogue As New frmPricingAuditLogDialogue(_typConnection)

                typPricingAuditLogClass = Populate_PricingAuditLog(srcAuditLogSource.Table.DataSet, _typConnection, iDataSourceRow)

                frmPricingAuditLogDialogue.PricingAuditLog = typPricingAuditLogClass

                ' ShowDialog does not dispose the form when it closes, so Dispose follows it.
                frmPricingAuditLogDialogue.ShowDialog()
                frmPricingAuditLogDialogue.Dispose()
            End If

        Catch AnyExc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, MsgBoxStyle.Critical)
        End Try


    End Sub

#End Region

End Class
End Namespace
