' Reads, prices, saves, audits, deactivates and deletes prices held in three linked tables: a
' header keyed by a pricing code plus twelve pairs of table-type and table IDs, effective-date
' rows under each header, and quantity-break rows under each effective date. The SQL is built as
' plain concatenated text by the GetSQL_ functions. Lookups run that text through the connection's
' dataset methods and map the first row back onto objects. The GetSQL_Save functions only return
' batches for the caller to run, while the update, mark-active and delete routines execute their
' own SQL. A price search goes from the header key to the effective date for the search date, then
' optionally to the quantity band that contains the search quantity. Each method catches its own
' exceptions, reports them through the connection's error handler and returns whatever value it
' held at that point.
Imports System.Text
Imports icsEnums = ICS_Enums.ICS_Enums.Enums
Imports ICSControls = ICS_DX_Controls.ICS_DevExpress_Controls.Constants_and_Enumerators
Imports Multilingual

Namespace Pricing
    ''' <summary>
    ''' Holds only Shared functions, so it keeps no state between calls. All database access and
    ''' error reporting go through the clsConnectionVars object the caller passes in, or the one the
    ''' handler-based overloads build with InitialiseConnectionVar.
    ''' </summary>
    Public Class clsPricing

#Region "Pricing Header"

#Region "..Populate"
        ''' <summary>
        ''' Populates a custom PricingHeader type that contains values for the passed record row 
        ''' found on the passed dataset
        ''' </summary>
        ''' <param name="dtsDataset">Dataset to use for resultset</param>
        ''' <param name="typConnection">Connection Variables Type </param>
        ''' <param name="lRow">Record on the dataset to use</param>
        ''' <returns>PricingHeader Custom Type</returns>
        Friend Shared Function Populate_PricingHeader(dtsDataset As DataSet, typConnection As DBStructure.clsConnectionVars, Optional lRow As Long = 0) As cls_PricingHeader
            ' Maps one row of the dataset's first table onto a new header object, with lRow
            ' choosing the row. lRow is narrowed with CInt, so a value beyond Integer range fails
            ' the conversion and lands in the Catch. DatasetIsEmpty has three outcomes: FALSE
            ' means rows exist, ERROR means the database layer failed, and the remaining case
            ' (empty) falls through and returns the object with its default values.
            Dim typResults As New cls_PricingHeader
            Try
                Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                    Case DBConnector.TrueFalseErrorType.FALSE
                        ' Every column except LastUpdated is cast directly, so a NULL in any of
                        ' them throws inside CType. The Catch below then reports it, and the
                        ' object comes back filled only up to the failing column.
                        With dtsDataset.Tables(0).Rows(CInt(lRow))
                            typResults.ID = CType(.Item("ID"), Long)
                            typResults.PricingCodeID = CType(.Item("PricingCodeID"), Long)
                            typResults.PricingTableTypeID_1 = CType(.Item("PricingTableTypeID_1"), Long)
                            typResults.PricingTableID_1 = CType(.Item("PricingTableID_1"), Long)
                            typResults.PricingTableTypeID_2 = CType(.Item("PricingTableTypeID_2"), Long)
                            typResults.PricingTableID_2 = CType(.Item("PricingTableID_2"), Long)
                            typResults.PricingTableTypeID_3 = CType(.Item("PricingTableTypeID_3"), Long)
                            typResults.PricingTableID_3 = CType(.Item("PricingTableID_3"), Long)
                            typResults.PricingTableTypeID_4 = CType(.Item("PricingTableTypeID_4"), Long)
                            typResults.PricingTableID_4 = CType(.Item("PricingTableID_4"), Long)
                            typResults.PricingTableTypeID_5 = CType(.Item("PricingTableTypeID_5"), Long)
                            typResults.PricingTableID_5 = CType(.Item("PricingTableID_5"), Long)
                            typResults.PricingTableTypeID_6 = CType(.Item("PricingTableTypeID_6"), Long)
                            typResults.PricingTableID_6 = CType(.Item("PricingTableID_6"), Long)
                            typResults.PricingTableTypeID_7 = CType(.Item("PricingTableTypeID_7"), Long)
                            typResults.PricingTableID_7 = CType(.Item("PricingTableID_7"), Long)
                            typResults.PricingTableTypeID_8 = CType(.Item("PricingTableTypeID_8"), Long)
                            typResults.PricingTableID_8 = CType(.Item("PricingTableID_8"), Long)
                            typResults.PricingTableTypeID_9 = CType(.Item("PricingTableTypeID_9"), Long)
                            typResults.PricingTableID_9 = CType(.Item("PricingTableID_9"), Long)
                            typResults.PricingTableTypeID_10 = CType(.Item("PricingTableTypeID_10"), Long)
                            typResults.PricingTableID_10 = CType(.Item("PricingTableID_10"), Long)
                            typResults.PricingTableTypeID_11 = CType(.Item("PricingTableTypeID_11"), Long)
                            typResults.PricingTableID_11 = CType(.Item("PricingTableID_11"), Long)
                            typResults.PricingTableTypeID_12 = CType(.Item("PricingTableTypeID_12"), Long)
                            typResults.PricingTableID_12 = CType(.Item("PricingTableID_12"), Long)
                            ' LastUpdated is the only column allowed to be NULL here; when it is,
                            ' the property keeps its default.
                            If Not IsDBNull(.Item("LastUpdated")) Then
                                typResults.LastUpdated = CType(.Item("LastUpdated"), Date)
                            End If
                            typResults.PricingTypeID = CType(.Item("PricingTypeID"), Long)
                        End With
                    ' This is a database-layer failure, not an exception, so GetErrorException
                    ' fetches the error for the handler and the returned object stays empty.
                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typResults
        End Function

#End Region

#Region "..Save"

#Region "....PricingHeader Save"

#Region "......GetSQL_Insert"
        ''' <summary>
        ''' Generates SQL Insert string for the passed PricingHeader Custom Type
        ''' </summary>
        ''' <param name="typPricingHeader">PricingHeader Custom Variable to use as reference</param>
        ''' <returns>String variable with SQL command</returns>
        Friend Shared Function GetSQL_Insert_PricingHeader(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars) As String
            ' Builds one INSERT whose column list and VALUES list must stay aligned position by
            ' position. ID is left out because the database assigns it; InsertPricing reads it
            ' back with @@IDENTITY right after this statement.
            Dim sSQLString As String = ""
            Try
                With typPricingHeader
                    sSQLString = " INSERT INTO [PricingHeader] " & vbNewLine
                    sSQLString &= " ( " & vbNewLine
                    sSQLString &= "  [PricingCodeID] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_1] " & vbNewLine
                    sSQLString &= ", [PricingTableID_1] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_2] " & vbNewLine
                    sSQLString &= ", [PricingTableID_2] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_3] " & vbNewLine
                    sSQLString &= ", [PricingTableID_3] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_4] " & vbNewLine
                    sSQLString &= ", [PricingTableID_4] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_5] " & vbNewLine
                    sSQLString &= ", [PricingTableID_5] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_6] " & vbNewLine
                    sSQLString &= ", [PricingTableID_6] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_7] " & vbNewLine
                    sSQLString &= ", [PricingTableID_7] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_8] " & vbNewLine
                    sSQLString &= ", [PricingTableID_8] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_9] " & vbNewLine
                    sSQLString &= ", [PricingTableID_9] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_10] " & vbNewLine
                    sSQLString &= ", [PricingTableID_10] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_11] " & vbNewLine
                    sSQLString &= ", [PricingTableID_11] " & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_12] " & vbNewLine
                    sSQLString &= ", [PricingTableID_12] " & vbNewLine
                    sSQLString &= ", [LastUpdated] " & vbNewLine
                    sSQLString &= ", [PricingTypeID] " & vbNewLine
                    sSQLString &= " ) "
                    sSQLString &= " VALUES "
                    sSQLString &= " ( "
                    ' Each value is concatenated as a bare number with no quoting or parameters,
                    ' so PricingCodeID 42 becomes the literal 42 in the VALUES list.
                    sSQLString &= "  " & .PricingCodeID
                    sSQLString &= ", " & .PricingTableTypeID_1
                    sSQLString &= ", " & .PricingTableID_1
                    sSQLString &= ", " & .PricingTableTypeID_2
                    sSQLString &= ", " & .PricingTableID_2
                    sSQLString &= ", " & .PricingTableTypeID_3
                    sSQLString &= ", " & .PricingTableID_3
                    sSQLString &= ", " & .PricingTableTypeID_4
                    sSQLString &= ", " & .PricingTableID_4
                    sSQLString &= ", " & .PricingTableTypeID_5
                    sSQLString &= ", " & .PricingTableID_5
                    sSQLString &= ", " & .PricingTableTypeID_6
                    sSQLString &= ", " & .PricingTableID_6
                    sSQLString &= ", " & .PricingTableTypeID_7
                    sSQLString &= ", " & .PricingTableID_7
                    sSQLString &= ", " & .PricingTableTypeID_8
                    sSQLString &= ", " & .PricingTableID_8
                    sSQLString &= ", " & .PricingTableTypeID_9
                    sSQLString &= ", " & .PricingTableID_9
                    sSQLString &= ", " & .PricingTableTypeID_10
                    sSQLString &= ", " & .PricingTableID_10
                    sSQLString &= ", " & .PricingTableTypeID_11
                    sSQLString &= ", " & .PricingTableID_11
                    sSQLString &= ", " & .PricingTableTypeID_12
                    sSQLString &= ", " & .PricingTableID_12
                    ' LastUpdated takes the server clock through getdate(), not any value on the
                    ' object, so the header's own LastUpdated is never written on insert.
                    sSQLString &= ", getdate() "
                    sSQLString &= ", " & .PricingTypeID
                    sSQLString &= " ) "
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

#End Region

#Region "......GetSQL_Update"
        ''' <summary>
        ''' Generates SQL Update string for the passed PricingHeader Custom Type
        ''' </summary>
        ''' <param name="typPricingHeader">PricingHeader Custom Variable to use as reference</param>
        ''' <returns>String variable with SQL command</returns>
        Friend Shared Function GetSQL_Update_PricingHeader(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars) As String
            Dim sSQLString As String = ""
            Try
                With typPricingHeader
                    ' Overwrites all 25 key columns plus PricingTypeID and stamps LastUpdated with
                    ' getdate(). The target row is chosen by ID when ID is positive, otherwise by
                    ' the full composite key.
                    sSQLString = " UPDATE [PricingHeader] " & vbNewLine
                    sSQLString &= " SET " & vbNewLine
                    sSQLString &= " [PricingCodeID] = " & .PricingCodeID & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_1] = " & .PricingTableID_1 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_2] = " & .PricingTableID_2 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_3] = " & .PricingTableID_3 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_4] = " & .PricingTableID_4 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_5] = " & .PricingTableID_5 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_6] = " & .PricingTableID_6 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_7] = " & .PricingTableID_7 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_8] = " & .PricingTableID_8 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_9] = " & .PricingTableID_9 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_10] = " & .PricingTableID_10 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_11] = " & .PricingTableID_11 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_12] = " & .PricingTableID_12 & ", " & vbNewLine
                    sSQLString &= " [LastUpdated] = getdate(), " & vbNewLine
                    sSQLString &= " [PricingTypeID] = " & .PricingTypeID & " " & vbNewLine
                    sSQLString &= " WHERE " & vbNewLine
                    ' With a positive ID the row is addressed by primary key alone, so the SET
                    ' clause above may change key columns, for example moving a header to another
                    ' pricing code.
                    If .ID > 0 Then
                        sSQLString &= " [ID] " & vbNewLine
                        sSQLString &= " = " & vbNewLine
                        sSQLString &= .ID & vbNewLine
                    Else
                        ' Without an ID, the WHERE repeats the same 25 values that SET writes.
                        ' This branch can therefore change only PricingTypeID and LastUpdated, on
                        ' every header that has exactly this key; the key columns are rewritten
                        ' with the values they already hold.
                        sSQLString &= " [PricingCodeID] = " & .PricingCodeID & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_1] = " & .PricingTableID_1 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_2] = " & .PricingTableID_2 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_3] = " & .PricingTableID_3 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_4] = " & .PricingTableID_4 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_5] = " & .PricingTableID_5 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_6] = " & .PricingTableID_6 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_7] = " & .PricingTableID_7 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_8] = " & .PricingTableID_8 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_9] = " & .PricingTableID_9 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_10] = " & .PricingTableID_10 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_11] = " & .PricingTableID_11 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_12] = " & .PricingTableID_12 & " " & vbNewLine
                    End If
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function
#End Region

#Region "......GetSQL_Update_PricingHeader_TableTypes"
        ''' <summary>
        ''' Generates SQL Update string for the passed PricingHeader Custom Type - only updates table types assuming
        ''' that a pricing header has been found
        ''' </summary>
        ''' <param name="typPricingHeader">PricingHeader Custom Variable to use as reference</param>
        ''' <returns>String variable with SQL command</returns>
        Friend Shared Function GetSQL_Update_PricingHeader_TableTypes(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars) As String
            ' Rewrites only the twelve PricingTableTypeID columns and always targets the row by
            ' [ID]. Unlike the full update, it leaves LastUpdated and the PricingTableID columns
            ' untouched.
            Dim sSQLString As String = ""
            Try
                With typPricingHeader
                    sSQLString = " UPDATE [PricingHeader] " & vbNewLine
                    sSQLString &= " SET " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & vbNewLine
                    sSQLString &= ", [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & vbNewLine
                    sSQLString &= " WHERE [ID] = " & .ID
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function
#End Region

#Region "......Update_PricingHeader"
        ''' <summary>
        ''' Updates a PricingHeader based on the values present on a provided PricingHeader Custom Type
        ''' </summary>
        ''' <param name="typPricingHeader">PricingHeader Custom Type with reference values</param>
        ''' <returns>Boolean value with function results</returns>
        Public Shared Function Update_PricingHeader(typPricingHeader As cls_PricingHeader,
                                                bTableTypesOnly As Boolean,
                                                typConnection As DBStructure.clsConnectionVars) As Boolean
            ' Chooses between the full update and the table-types-only update, then executes the
            ' text directly through dbcConnector.ExecSQL without opening a transaction. The
            ' Boolean result is whatever ExecSQL reports.
            Dim sSQLString As String = ""
            Dim bResults As Boolean = False
            Try
                ' A header without an ID is refused before any SQL is built, so ID 0 never reaches
                ' the composite-key WHERE of the full update from this entry point.
                If typPricingHeader.ID = 0 Then Return False
                If bTableTypesOnly = False Then
                    sSQLString = GetSQL_Update_PricingHeader(typPricingHeader, typConnection)
                Else
                    sSQLString = GetSQL_Update_PricingHeader_TableTypes(typPricingHeader, typConnection)
                End If
                bResults = typConnection.dbcConnector.ExecSQL(sSQLString)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bResults
        End Function

#End Region

#End Region

#End Region

#Region "....PricingHeader Query"

#Region "......GetSQL_PricingHeader"
        ''' <summary>
        ''' Generates SQL Query string for the passed PricingHeader Custom Type
        ''' </summary>
        ''' <param name="sCondition">Condition String (include WHERE statement)</param>
        ''' <returns>String variable with SQL command</returns>
        Friend Shared Function GetSQL_PricingHeader(typConnection As DBStructure.clsConnectionVars, Optional sCondition As String = "") As String
            ' Selects the 28 header columns that Populate_PricingHeader reads. sCondition is
            ' appended word for word after FROM, so it must carry its own WHERE keyword, and an
            ' empty condition returns every header.
            Dim sSQLString As String = ""
            Try
                sSQLString = " SELECT " & vbNewLine
                sSQLString &= "  [ID] " & vbNewLine
                sSQLString &= ", [PricingCodeID] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_1] " & vbNewLine
                sSQLString &= ", [PricingTableID_1] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_2] " & vbNewLine
                sSQLString &= ", [PricingTableID_2] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_3] " & vbNewLine
                sSQLString &= ", [PricingTableID_3] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_4] " & vbNewLine
                sSQLString &= ", [PricingTableID_4] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_5] " & vbNewLine
                sSQLString &= ", [PricingTableID_5] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_6] " & vbNewLine
                sSQLString &= ", [PricingTableID_6] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_7] " & vbNewLine
                sSQLString &= ", [PricingTableID_7] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_8] " & vbNewLine
                sSQLString &= ", [PricingTableID_8] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_9] " & vbNewLine
                sSQLString &= ", [PricingTableID_9] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_10] " & vbNewLine
                sSQLString &= ", [PricingTableID_10] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_11] " & vbNewLine
                sSQLString &= ", [PricingTableID_11] " & vbNewLine
                sSQLString &= ", [PricingTableTypeID_12] " & vbNewLine
                sSQLString &= ", [PricingTableID_12] " & vbNewLine
                sSQLString &= ", [LastUpdated] " & vbNewLine
                sSQLString &= ", [PricingTypeID] " & vbNewLine
                sSQLString &= " FROM [PricingHeader] " & vbNewLine
                ' GetSQL_GetPricing nests this same text as a derived table. SQL Server rejects a
                ' trailing ORDER BY there unless TOP is also used, so conditions passed from that
                ' caller stay a plain WHERE.
                sSQLString &= sCondition
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function
#End Region

#Region "......GetPricingHeader(typPricingHeader)"
        ''' <summary>
        ''' Populates a PricingHeader Custom Type with the values for the specified PricingHeader ID
        ''' </summary>
        ''' <param name="lPricingHeaderID">PricingHeaderID to look for</param>
        ''' <returns>PricingHeader Custom Type with values found</returns>
        Public Shared Function GetPricingHeader(lPricingHeaderID As Long,
                                            typConnection As DBStructure.clsConnectionVars) As cls_PricingHeader
            ' Wraps the numeric ID in a WHERE clause and defers to the String overload, which
            ' overload resolution picks because the first argument is now text. When no header has
            ' this ID, the returned object keeps its default values.
            Dim typPricingHeader As New cls_PricingHeader
            Try
                typPricingHeader = GetPricingHeader(" WHERE [ID] = " & lPricingHeaderID, typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typPricingHeader
        End Function

#End Region

#Region "......GetPricingHeader(sSearchClause)"
        ''' <summary>
        ''' Populates a PricingHeader Custom Type with the values for the specified
        ''' Search Clause (ID RANGE or WHERE statement)
        ''' </summary>
        ''' <param name="sSearchClause">Clause to search for</param>
        ''' <returns>PricingHeader Custom Type with values found</returns>
        Public Shared Function GetPricingHeader(sSearchClause As String, typConnection As DBStructure.clsConnectionVars) As cls_PricingHeader
            ' Builds the header SELECT with the given clause, loads it and maps only row 0. A
            ' clause that matches several headers therefore returns just the first row the
            ' database yields.
            Dim typPricingHeader As New cls_PricingHeader
            Try
                Dim sSQLString As String = ""
                sSQLString = GetSQL_PricingHeader(typConnection, sSearchClause)
                typPricingHeader = Populate_PricingHeader(typConnection.chlHandler.DatabaseObject.GetDataSet(sSQLString), typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typPricingHeader
        End Function

#End Region

#End Region

#End Region

#Region "Pricing"

#Region "..Get Price"

#Region "....GetSQL_Update_Pricing"
        ''' <summary>
        ''' Generates SQL Update string for the passed PricingHeader Custom Type
        ''' </summary>
        ''' <param name="typPricingHeader">PricingHeader Custom Variable to use as reference</param>
        ''' <returns>String variable with SQL command</returns>
        Friend Shared Function GetSQL_Update_Pricing(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars) As String
            ' Produces two UPDATE statements in one batch. The first rewrites the header through
            ' the alias PH of a join with its effective dates; the second rewrites FixedValue,
            ' MinimumValue and ReviewDate through the alias PED, using the identical FROM and
            ' WHERE. Because of the inner join, only headers with at least one effective-date row
            ' are updated. The second statement changes every effective-date row of the matched
            ' headers, not one particular date.
            Dim sSQLString As String = ""
            Try
                With typPricingHeader
                    sSQLString = " UPDATE [PH] " & vbNewLine
                    sSQLString &= " SET " & vbNewLine
                    sSQLString &= " [PricingCodeID] = " & .PricingCodeID & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_1] = " & .PricingTableID_1 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_2] = " & .PricingTableID_2 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_3] = " & .PricingTableID_3 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_4] = " & .PricingTableID_4 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_5] = " & .PricingTableID_5 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_6] = " & .PricingTableID_6 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_7] = " & .PricingTableID_7 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_8] = " & .PricingTableID_8 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_9] = " & .PricingTableID_9 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_10] = " & .PricingTableID_10 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_11] = " & .PricingTableID_11 & ", " & vbNewLine
                    sSQLString &= " [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & ", " & vbNewLine
                    sSQLString &= " [PricingTableID_12] = " & .PricingTableID_12 & ", " & vbNewLine
                    sSQLString &= " [LastUpdated] = getdate(), " & vbNewLine
                    sSQLString &= " [PricingTypeID] = " & .PricingTypeID & " " & vbNewLine
                    ' The FROM marker is written with a trailing vbNewLine so that the Substring
                    ' further down can find exactly this position. Changing its spacing or line
                    ' break would break that lookup.
                    sSQLString &= " FROM " & vbNewLine
                    sSQLString &= "   [PricingHeader] AS [PH] " & vbNewLine
                    sSQLString &= "   INNER JOIN " & vbNewLine
                    sSQLString &= "   [PricingEffectiveDate] AS [PED] " & vbNewLine
                    sSQLString &= "   ON PH.ID = PED.PricingHeaderID " & vbNewLine
                    sSQLString &= " WHERE " & vbNewLine
                    ' PH.[ID] needs its alias because PricingEffectiveDate also has an ID column,
                    ' which the join makes visible in the same statement.
                    If .ID > 0 Then
                        sSQLString &= " PH.[ID] " & vbNewLine
                        sSQLString &= " = " & vbNewLine
                        sSQLString &= .ID & vbNewLine
                    Else
                        sSQLString &= " [PricingCodeID] = " & .PricingCodeID & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_1] = " & .PricingTableID_1 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_2] = " & .PricingTableID_2 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_3] = " & .PricingTableID_3 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_4] = " & .PricingTableID_4 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_5] = " & .PricingTableID_5 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_6] = " & .PricingTableID_6 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_7] = " & .PricingTableID_7 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_8] = " & .PricingTableID_8 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_9] = " & .PricingTableID_9 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_10] = " & .PricingTableID_10 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_11] = " & .PricingTableID_11 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & " " & vbNewLine
                        sSQLString &= " AND " & vbNewLine
                        sSQLString &= " [PricingTableID_12] = " & .PricingTableID_12 & " " & vbNewLine
                    End If
                    ' The effective date columns are set by a second UPDATE that shares the same
                    ' FROM and WHERE as the header UPDATE above.
                    Dim sFromWhere As String = sSQLString.Substring(sSQLString.IndexOf(" FROM " & vbNewLine))
                    sSQLString &= " UPDATE [PED] " & vbNewLine
                    sSQLString &= " SET " & vbNewLine
                    ' The two amounts are concatenated as bare numbers, while ReviewDate goes
                    ' through Date2SQL to become a date literal the database accepts.
                    sSQLString &= " [FixedValue] = " & .PricingEffectiveDate.FixedValue & ", " & vbNewLine
                    sSQLString &= " [MinimumValue] = " & .PricingEffectiveDate.MinimumValue & ", " & vbNewLine
                    sSQLString &= " [ReviewDate] = " & typConnection.dbcConnector.Date2SQL(.PricingEffectiveDate.ReviewDate) & " " & vbNewLine
                    sSQLString &= sFromWhere
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function
#End Region

#Region "....GetSQL_GetPricing(typPricingHeader)"
        ''' <param name="bSuppressDateCheck">Used typically to populate a pricing grid with all the available prices for a pricing code</param>
        ''' <param name="lPricingEffectiveDateID">When specified the search will only find the price on the given effective date</param>
        Friend Shared Function GetSQL_GetPricing(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars, Optional bSuppressDateCheck As Boolean = False, Optional lPricingEffectiveDateID As Long = 0) As String
            ' Joins the header, filtered by its full 25-column key, with the effective-date rows
            ' and returns three things: the header's LastUpdated, the header ID renamed
            ' PricingHeaderID, and all effective-date columns. In the result set the column named
            ' ID is therefore the effective-date row's ID, which IsExist and GetPricingHeaderID
            ' rely on.
            Dim sSQLString As String = ""
            Try
                Dim sPHCondition As String = ""
                With typPricingHeader
                    ' Unlike GetSQL_Update_PricingHeader, this condition always matches by key and
                    ' ignores any ID already set on the header.
                    sPHCondition = " WHERE " & vbNewLine
                    sPHCondition &= " [PricingCodeID] = " & .PricingCodeID & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_1] = " & .PricingTableID_1 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_2] = " & .PricingTableID_2 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_3] = " & .PricingTableID_3 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_4] = " & .PricingTableID_4 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_5] = " & .PricingTableID_5 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_6] = " & .PricingTableID_6 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_7] = " & .PricingTableID_7 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_8] = " & .PricingTableID_8 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_9] = " & .PricingTableID_9 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_10] = " & .PricingTableID_10 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_11] = " & .PricingTableID_11 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_12] = " & .PricingTableID_12 & vbNewLine

                End With
                sSQLString &= " SELECT " & vbNewLine
                sSQLString &= "     PH.LastUpdated AS [LastUpdated] " & vbNewLine
                sSQLString &= "   , PH.ID AS [PricingHeaderID] " & vbNewLine
                sSQLString &= "   , PED.* " & vbNewLine
                sSQLString &= " FROM " & vbNewLine
                sSQLString &= " ( " & vbNewLine
                ' GetSQL_PricingHeader's text becomes a derived table aliased PH, so the key
                ' filter is applied inside it before the join.
                sSQLString &= GetSQL_PricingHeader(typConnection, sPHCondition) & vbNewLine
                sSQLString &= " ) AS [PH] " & vbNewLine
                sSQLString &= " INNER JOIN " & vbNewLine
                sSQLString &= " ( " & vbNewLine
                ' The effective-date side is fetched with an empty condition, so every
                ' effective-date row takes part in the join. Date filtering happens only in the
                ' WHERE below.
                sSQLString &= clsPricingEffectiveDate.GetSQL_PricingEffectiveDate(typConnection, "")
                sSQLString &= " ) AS [PED] " & vbNewLine
                sSQLString &= " ON PH.ID = PED.PricingHeaderID " & vbNewLine
                ' DATEDIFF in days must be 0, so the row's EffectiveDate must fall on the same
                ' calendar day as the search value, ignoring time of day. A row starting at 00:00
                ' on day 10 matches a search value of 15:30 on day 10 but not one on day 11. This
                ' finds rows that start on that day, not rows whose range covers it.
                If bSuppressDateCheck = False Then
                    sSQLString &= " WHERE " & vbNewLine
                    sSQLString &= " DATEDIFF(d,PED.EffectiveDate," & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricingHeader.PricingEffectiveDate.EffectiveDate) & ")=0 " & vbNewLine
                    ' The effective-date ID filter is applied only inside the date check. With
                    ' bSuppressDateCheck True it is ignored, which is why
                    ' GetPricingDetail_WithPricingEffectiveDateID appends its own filter.
                    If lPricingEffectiveDateID > 0 Then
                        sSQLString &= " AND PED.ID = " & lPricingEffectiveDateID & vbNewLine
                    End If
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function
#End Region

#Region "....GetPricing"
        ''' <summary>
        ''' Searches for price on the provided Effective Date
        ''' </summary>
        ''' <param name="typPricingHeader">Pricing Header Information to search for</param>
        ''' <returns>PricingHeaderType with values found - if no price found then values are set to null</returns>
        ''' <remarks>Pricing Header Type will be updated with Effective Date values found</remarks>
        Friend Shared Function GetPricing(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars, Optional lPricingEffectiveDateID As Long = 0) As cls_PricingHeader
            ' Runs the dated join for the header's key and effective date, optionally pinned to
            ' one effective-date ID, and writes the result onto the header object it returns. The
            ' quantity-break list is cleared first, whatever the outcome, so breaks from an
            ' earlier lookup never survive. A found row replaces PricingEffectiveDate entirely
            ' through Populate_PricingEffectiveDate.
            Dim typPriceHeader As cls_PricingHeader = typPricingHeader
            Try
                Dim sSQLString As String = ""
                sSQLString = GetSQL_GetPricing(typPricingHeader, typConnection, , lPricingEffectiveDateID)
                Dim dtsResults As DataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQLString)
                Dim tblPricing As DataTable
                typPriceHeader.PricingEffectiveDate.QuantityBreak.Clear()

                Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.FALSE
                        tblPricing = dtsResults.Tables(0)
                        ' If several effective dates start on the same day, row 0 decides the
                        ' header ID and LastUpdated, and the query has no ORDER BY, so the
                        ' database chooses which row comes first.
                        typPriceHeader.ID = CType(tblPricing.Rows(0).Item("PricingHeaderID"), Long)
                        typPriceHeader.LastUpdated = CType(tblPricing.Rows(0).Item("LastUpdated"), Date)
                        typPriceHeader.PricingEffectiveDate = clsPricingEffectiveDate.Populate_PricingEffectiveDate(dtsResults, typConnection)
                        tblPricing = Nothing

                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)

                    ' With no match, the header and effective-date IDs and both amounts are
                    ' zeroed, the end and review dates are cleared, and Active is set to YES. The
                    ' EffectiveDate that was searched for is kept, so the object is ready to be
                    ' filled in as a new active price for that day.
                    Case Else
                        'no price found - reset values
                        typPriceHeader.ID = 0
                        typPriceHeader.PricingEffectiveDate.FixedValue = 0
                        typPriceHeader.PricingEffectiveDate.MinimumValue = 0
                        typPriceHeader.PricingEffectiveDate.EndDate = Nothing
                        typPriceHeader.PricingEffectiveDate.ReviewDate = Nothing
                        typPriceHeader.PricingEffectiveDate.ID = 0
                        typPriceHeader.PricingEffectiveDate.Active = DBConnector.YesNoType.YES
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typPriceHeader
        End Function
#End Region

#Region "....GetPricingDetail_WithPricingEffectiveDateID"
        ''' <summary>
        ''' Searches for price on the provided Effective Date
        ''' </summary>
        ''' <param name="typPricingHeader">Pricing Header Information to search for</param>
        ''' <returns>PricingHeaderType with values found - if no price found then values are set to null</returns>
        ''' <remarks>Pricing Header Type will be updated with Effective Date values found</remarks>
        Friend Shared Function GetPricingDetail_WithPricingEffectiveDateID(typPricingHeader As cls_PricingHeader, typConnection As DBStructure.clsConnectionVars) As cls_PricingHeader
            ' Performs the same lookup as GetPricing, but without the date test, finding the price
            ' by the effective-date ID already on the object. When nothing matches it also clears
            ' SupplierID and ClaimAmount.
            Dim typPriceHeader As cls_PricingHeader = typPricingHeader
            Try
                Dim sSQLString As String = ""
                sSQLString = GetSQL_GetPricing(typPricingHeader, typConnection, True)
                ' With bSuppressDateCheck True, the generated SQL ends at the ON clause, so this
                ' AND extends the inner join's condition. For an inner join that filters the rows
                ' exactly as a WHERE would.
                sSQLString &= " AND [PED].ID = " & typPriceHeader.PricingEffectiveDate.ID
                Dim dtsResults As DataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQLString)
                Dim tblPricing As DataTable
                typPriceHeader.PricingEffectiveDate.QuantityBreak.Clear()

                Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.FALSE
                        tblPricing = dtsResults.Tables(0)
                        typPriceHeader.ID = CType(tblPricing.Rows(0).Item("PricingHeaderID"), Long)
                        typPriceHeader.LastUpdated = CType(tblPricing.Rows(0).Item("LastUpdated"), Date)
                        typPriceHeader.PricingEffectiveDate = clsPricingEffectiveDate.Populate_PricingEffectiveDate(dtsResults, typConnection)
                        tblPricing = Nothing

                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)

                    Case Else
                        'no price found - reset values
                        typPriceHeader.ID = 0
                        typPriceHeader.PricingEffectiveDate.FixedValue = 0
                        typPriceHeader.PricingEffectiveDate.MinimumValue = 0
                        typPriceHeader.PricingEffectiveDate.EndDate = Nothing
                        typPriceHeader.PricingEffectiveDate.ReviewDate = Nothing
                        typPriceHeader.PricingEffectiveDate.ID = 0
                        typPriceHeader.PricingEffectiveDate.Active = DBConnector.YesNoType.YES
                        typPriceHeader.PricingEffectiveDate.SupplierID = 0
                        typPriceHeader.PricingEffectiveDate.ClaimAmount = 0
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typPriceHeader
        End Function
#End Region

#End Region

#Region "..IsExist"
        ''' <summary>
        ''' Checks if values entered for the pricing already exist
        ''' </summary>
        ''' <param name="typPricing">Pricing  Custom Type - Header values need to be populated</param>
        ''' <returns>True: Values already exist
        ''' False: Values don't exist</returns>
        ''' <remarks>PricingHeaderID and PricingEffectiveDateID will be updated</remarks>
        Public Shared Function IsExist(typPricing As cls_Pricing,
                                   typConnection As DBStructure.clsConnectionVars) As Boolean

            ' Checks whether a price with the same header key and starting on the same day already
            ' exists, using GetSQL_GetPricing with the date check on. On a match it copies the
            ' header ID and the effective-date ID from the first row into typPricing. The save
            ' functions depend on this: once Pricing.ID is filled in, they skip the later header
            ' lookup by key.
            Dim bResults As Boolean
            Try
                Dim sSQLString As String = ""
                Dim dtsResults As DataSet
                Dim lPricingHeaderID As Long
                Dim lPricingEffectiveDateID As Long

                sSQLString = GetSQL_GetPricing(typPricing.Pricing, typConnection)

                Dim typDBConnection As DBConnector.iDatabaseInterface = typConnection.chlHandler.DatabaseObject
                dtsResults = typDBConnection.GetDataSet(sSQLString)
                Select Case typDBConnection.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.FALSE

                        'update typPricing with values found
                        lPricingHeaderID = CType(dtsResults.Tables(0).Rows(0).Item("PricingHeaderID"), Long)
                        ' ID here is the effective-date row's ID, because PED.* supplies that
                        ' column while the header's own ID is aliased PricingHeaderID.
                        lPricingEffectiveDateID = CType(dtsResults.Tables(0).Rows(0).Item("ID"), Long)
                        typPricing.Pricing.ID = lPricingHeaderID
                        typPricing.Pricing.PricingEffectiveDate.PricingHeaderID = lPricingHeaderID
                        typPricing.Pricing.PricingEffectiveDate.ID = lPricingEffectiveDateID
                        bResults = True

                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typDBConnection.GetErrorException(), MsgBoxStyle.Critical)
                        ' A database error is reported and also returned as True, so callers treat
                        ' the price as existing and may show the save prompt.
                        bResults = True

                    ' Nothing is written back when no row matches, so the IDs on typPricing keep
                    ' their incoming values and the result stays False.
                    Case Else
                        'do nothing - pricing values are not there

                End Select

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bResults
        End Function

#End Region

#Region "..IsExist_MultiRanges"
        ''' <summary>
        ''' Look for records that partially overlap on the same dates as provided
        ''' </summary>
        ''' <param name="typPricing">Pricing  Custom Type - Header values need to be populated</param>
        ''' <returns>True: Values already exist
        ''' False: Values don't exist</returns>
        Public Shared Function IsExist_MultiRanges(typPricing As cls_Pricing,
                                                   typConnection As DBStructure.clsConnectionVars) As Boolean

            ' Hands the overlap test to the scalar database function
            ' dbo.Pricing_MultiRanges_Exist. It passes the effective date's header ID, start date
            ' and end date, and reads the single result column, aliased ID.
            Dim bResults As Boolean = False
            Try
                Dim sSQLString As String = ""
                Dim dtsResults As DataSet

                With typPricing.Pricing.PricingEffectiveDate
                    sSQLString = "SELECT dbo.Pricing_MultiRanges_Exist("
                    sSQLString &= .PricingHeaderID & ", "
                    sSQLString &= typConnection.dbcConnector.Date2SQL(.EffectiveDate) & ", "
                    sSQLString &= typConnection.dbcConnector.Date2SQL(.EndDate) & ") "
                    sSQLString &= " AS [ID] "
                End With

                Dim typDBConnection As DBConnector.iDatabaseInterface = typConnection.chlHandler.DatabaseObject
                dtsResults = typDBConnection.GetDataSet(sSQLString)
                Select Case typDBConnection.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.FALSE
                        ' Val converts the value's text, so a NULL result (empty text) reads as 0.
                        ' Only a positive number counts as an overlap.
                        bResults = (Val(dtsResults.Tables(0).Rows(0).Item("ID").ToString) > 0)

                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typDBConnection.GetErrorException(), MsgBoxStyle.Critical)

                End Select

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bResults
        End Function

#End Region

#Region "..Insert"

        ''' <summary>
        ''' Checks if the PricingHeader already exists - returns the correct ID (if found) or 0 (if not found)
        ''' </summary>
        ''' <param name="typPricing">Typed Value with reference PricingHeader values</param>
        ''' <returns>PricingHeaderID found or 0</returns>
        Friend Shared Function GetPricingHeaderID_JustHeader(typPricing As cls_Pricing, typConnection As DBStructure.clsConnectionVars) As Long

            ' Looks up a header by the full 25-column key alone, with no effective-date condition,
            ' and returns the ID of the first match. When nothing matches or an error is reported,
            ' the function ends without a Return and so yields Long's default 0, which callers
            ' read as "no header yet".
            Try

                Dim sSQLString As String = ""
                Dim sPHCondition As String = ""
                Dim dtsResults As DataSet

                With typPricing.Pricing
                    sPHCondition = " WHERE " & vbNewLine
                    sPHCondition &= " [PricingCodeID] = " & .PricingCodeID & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_1] = " & .PricingTableID_1 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_2] = " & .PricingTableID_2 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_3] = " & .PricingTableID_3 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_4] = " & .PricingTableID_4 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_5] = " & .PricingTableID_5 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_6] = " & .PricingTableID_6 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_7] = " & .PricingTableID_7 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_8] = " & .PricingTableID_8 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_9] = " & .PricingTableID_9 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_10] = " & .PricingTableID_10 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_11] = " & .PricingTableID_11 & vbNewLine
                    sPHCondition &= " AND [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & vbNewLine
                    sPHCondition &= " AND [PricingTableID_12] = " & .PricingTableID_12 & vbNewLine

                End With

                sSQLString = GetSQL_PricingHeader(typConnection, sPHCondition)

                Dim typDBConnection As DBConnector.iDatabaseInterface = typConnection.chlHandler.DatabaseObject
                dtsResults = typDBConnection.GetDataSet(sSQLString)
                Select Case typDBConnection.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.FALSE
                        Return CType(dtsResults.Tables(0).Rows(0).Item("ID"), Long)

                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typDBConnection.GetErrorException(), MsgBoxStyle.Critical)

                End Select

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Checks if the PricingHeader AND PricingEffectiveDate already exists - returns the correct ID (if found) or 0 (if not found)
        ''' </summary>
        ''' <param name="typPricing">Typed Value with reference PricingHeader values</param>
        ''' <returns>ID found or 0</returns>
        Friend Shared Function GetPricingHeaderID(typPricing As cls_Pricing, typConnection As DBStructure.clsConnectionVars) As Long

            ' Runs the dated header-and-effective-date join and returns its ID column. That column
            ' holds the effective-date row's ID, not the header's. As in the function above, no
            ' match or an error falls through to 0.
            Try

                Dim sSQLString As String = ""
                sSQLString = GetSQL_GetPricing(typPricing.Pricing, typConnection)
                Dim dtsResults As DataSet

                Dim typDBConnection As DBConnector.iDatabaseInterface = typConnection.chlHandler.DatabaseObject
                dtsResults = typDBConnection.GetDataSet(sSQLString)
                Select Case typDBConnection.DatasetIsEmpty(dtsResults)
                    Case DBConnector.TrueFalseErrorType.FALSE
                        Return CType(dtsResults.Tables(0).Rows(0).Item("ID"), Long)

                    Case DBConnector.TrueFalseErrorType.ERROR
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typDBConnection.GetErrorException(), MsgBoxStyle.Critical)

                End Select

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        ''' <summary>
        ''' Generates SQL Insert string for the passed PricingHeader AND PricingEffectiveDate Custom Type
        ''' </summary>
        ''' <param name="typPricing">Pricing Custom Type</param>
        ''' <returns>String variable with SQL command</returns>
        Friend Shared Function InsertPricing(typPricing As cls_Pricing,
                                         typConnection As DBStructure.clsConnectionVars) As String
            ' Builds one batch that inserts the header and then an effective date pointing at it.
            ' The new header ID never reaches VB: @@IDENTITY is stored in a T-SQL variable, and
            ' the effective date's _SQL_ReferenceID is set to that variable's name so the
            ' effective-date SQL refers to @PricingHeaderID. The batch must therefore run as a
            ' single unit, because the variable exists only inside it.
            Dim sSQLString As String = ""
            Try
                sSQLString = "DECLARE @PricingHeaderID AS Bigint " & vbNewLine
                sSQLString &= GetSQL_Insert_PricingHeader(typPricing.Pricing, typConnection) & vbNewLine
                ' @@IDENTITY is read straight after the INSERT, before any other statement in the
                ' batch can create a new identity value. It holds the last identity generated on
                ' the connection in any scope.
                sSQLString &= "SET @PricingHeaderID = @@IDENTITY " & vbNewLine
                ' The reference stays set on typPricing after this call.
                ' GetSQL_UpdateEffectiveDatesMultipleRanges, whenever it finds this field set,
                ' passes the variable name in place of the numeric header ID.
                typPricing.Pricing.PricingEffectiveDate._SQL_ReferenceID = "@PricingHeaderID"
                sSQLString &= clsPricingEffectiveDate.SavePricingEffectiveDate(typPricing.Pricing.PricingEffectiveDate,
                                                                           typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

#End Region

#Region "..Get Qty Break"
        ''' <summary>
        ''' Returns the quantity break on the search provided
        ''' </summary>
        ''' <param name="typPricingSearch">Data to determine what to look for</param>
        ''' <returns>Error - cls_PricingCodeQuantityBreak holding values found. If value is not found then
        ''' array will have a size of zero.</returns>
        Friend Shared Function GetPricingValues_QtyBreak(typPricingSearch As cls_PricingSearch,
                                                     ByRef typResult() As cls_PricingQuantityBreak,
                                                     typConnection As DBStructure.clsConnectionVars) As DBConnector.TrueFalseErrorType
            ' Returns, through typResult, the quantity bands of the effective date that applies to
            ' the search. The result is TRUE when bands were requested and an effective date
            ' exists, FALSE when either is missing, and ERROR on an exception. Band mode comes
            ' from the search's IsQuantityBreak when it is set, otherwise from FlagField1 of the
            ' PRICING_CODE parameter for this code.
            Dim bResults As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.TRUE
            Try
                Dim typFlagCode As New ManageParameters.cls_Param
                Dim typPED As cls_PricingEffectiveDate
                ' ReDim to -1 produces a zero-length array rather than Nothing, so callers get an
                ' empty array whenever no bands are loaded.
                ReDim typResult(-1)

                'Determine if we should look for IsQuantityBreak option on the PricingSearch Type 
                If typPricingSearch.IsQuantityBreak <> ICSControls.BooleanFlags.None Then
                    ' The search's own setting is stored in FlagField1 as its numeric value and
                    ' then tested against 0 below, just like a flag read from the parameter.
                    typFlagCode.FlagField1 = typPricingSearch.IsQuantityBreak
                Else
                    'Not specified. Look for it on the parameter
                    typFlagCode = typConnection.prmParameters.GetParamClass("PRICING_CODE", typPricingSearch.PricingCodeID)
                End If

                typPED = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, typConnection)

                ' Or evaluates both sides. Either no effective date (ID below 1) or a zero flag
                ' returns FALSE with the empty array.
                If typPED.ID < 1 Or typFlagCode.FlagField1 = 0 Then
                    bResults = DBConnector.TrueFalseErrorType.FALSE
                    Return bResults
                End If

                'get quantity break values if is requested
                If typFlagCode.FlagField1 Then
                    ' Bands are loaded for the whole effective date, regardless of the search
                    ' quantity.
                    typResult = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typPED.ID, typConnection)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                bResults = DBConnector.TrueFalseErrorType.ERROR
            End Try
            Return bResults
        End Function

        Public Shared Function GetDebtorPricingValues_QtyBreak(typPricingSearch As cls_PricingSearch,
                                                               ByRef typResult() As cls_PricingQuantityBreak,
                                                               typConnection As DBStructure.clsConnectionVars) As DBConnector.TrueFalseErrorType

            ' Band lookup for debtors. It finds the effective date through the database table
            ' function GetDebtorPricingHeader instead of GetPricingEffectiveDate, and copies the
            ' found values onto the search object before loading bands.
            Dim bResults As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.TRUE
            Try
                Dim typFlagCode As New ManageParameters.cls_Param
                Dim typPED As cls_PricingEffectiveDate
                Dim sSQLString As String = ""
                ReDim typResult(-1)

                'Determine if we should look for IsQuantityBreak option on the PricingSearch Type 
                If typPricingSearch.IsQuantityBreak <> ICSControls.BooleanFlags.None Then
                    typFlagCode.FlagField1 = typPricingSearch.IsQuantityBreak
                Else
                    'Not specified. Look for it on the parameter
                    typFlagCode = typConnection.prmParameters.GetParamClass("PRICING_CODE", typPricingSearch.PricingCodeID)
                End If

                ' The table function receives the pricing code, the twelve table IDs and the
                ' search date, but none of the table-type IDs. Keep this argument list in step
                ' with the copy in GetDebtorPricingValues if the function's signature changes.
                sSQLString = " SELECT * FROM GetDebtorPricingHeader("
                sSQLString &= typPricingSearch.PricingCodeID
                sSQLString &= ", " & typPricingSearch.PricingTableID_1
                sSQLString &= ", " & typPricingSearch.PricingTableID_2
                sSQLString &= ", " & typPricingSearch.PricingTableID_3
                sSQLString &= ", " & typPricingSearch.PricingTableID_4
                sSQLString &= ", " & typPricingSearch.PricingTableID_5
                sSQLString &= ", " & typPricingSearch.PricingTableID_6
                sSQLString &= ", " & typPricingSearch.PricingTableID_7
                sSQLString &= ", " & typPricingSearch.PricingTableID_8
                sSQLString &= ", " & typPricingSearch.PricingTableID_9
                sSQLString &= ", " & typPricingSearch.PricingTableID_10
                sSQLString &= ", " & typPricingSearch.PricingTableID_11
                sSQLString &= ", " & typPricingSearch.PricingTableID_12
                sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(typPricingSearch.SearchDate)
                sSQLString &= ") "

                ' This runs through dbcConnector rather than the chlHandler.DatabaseObject used by
                ' most other lookups. The check below treats an effective-date ID under 1 as no
                ' match.
                typPED = clsPricingEffectiveDate.Populate_PricingEffectiveDate(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)

                ' Because of this early return, the search object receives the found values only
                ' when a date matched and bands were requested.
                If typPED.ID < 1 Or typFlagCode.FlagField1 = 0 Then
                    bResults = DBConnector.TrueFalseErrorType.FALSE
                    Return bResults
                End If

                'update the search information
                typPricingSearch.CopyFoundValues(typPED, typConnection)

                'get quantity break values if is requested
                If typFlagCode.FlagField1 Then
                    typResult = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typPED.ID, typConnection)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                bResults = DBConnector.TrueFalseErrorType.ERROR
            End Try
            Return bResults
        End Function
#End Region

#Region "..Get Prices"

        ''' <summary>
        ''' Searches for the required price an updates the passed typPricingSearch with the correct values
        ''' </summary>
        ''' <param name="typPricingSearch">Pricing Search Type to search for the particulars Pricing Code</param>
        ''' <returns>TRUE: No error occured (even when no price was found. Use typPricingSearch.PriceFound to determine if a value was found
        ''' FALSE: No data for specifies Pricing Code
        ''' ERROR: Error found</returns>
        Public Shared Function GetPricingValues(ByRef typPricingSearch As cls_PricingSearch, typConnection As DBStructure.clsConnectionVars) As DBConnector.TrueFalseErrorType
            ' Convenience overload that passes a throw-away header object to the full overload and
            ' returns its result; the header found is discarded.
            Dim bResults As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.TRUE
            Try
                Dim typOtherPriceHeader As New cls_PricingHeader
                Return GetPricingValues(typPricingSearch, typOtherPriceHeader, typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                ' The inner overload catches its own exceptions, so this Catch only sees failures
                ' in creating the scratch header.
                bResults = DBConnector.TrueFalseErrorType.ERROR
            End Try
            Return bResults
        End Function

        ''' <summary>
        ''' Searches for the required price, updates the passed typPricingSearch with the correct values 
        ''' and returns the return pricing header type and passed pricing header object
        ''' </summary>
        ''' <param name="typPricingSearch">Pricing Search Type to search for the particulars Pricing Code</param>
        ''' <param name="typPricingHeader">When passed a value, this variable will be updated with the pricing header values found</param>
        ''' <returns>TRUE: No error occured (even when no price was found. Use typPricingSearch.PriceFound to determine if a value was found
        ''' FALSE: No data for specifies Pricing Code
        ''' ERROR: Error found</returns>
        ''' <remarks>typPricingHeader returns the values found for the passed PricingHeaderID on the pricing search object</remarks>
        Public Shared Function GetPricingValues(ByRef typPricingSearch As cls_PricingSearch,
                                                ByRef typPricingHeader As cls_PricingHeader,
                                                typConnection As DBStructure.clsConnectionVars) As DBConnector.TrueFalseErrorType
            ' Finds the effective date for the search, copies its values onto the search object,
            ' sets VariableValue and FixedValue from the matching quantity band or from the
            ' effective date, and finally reloads the owning header into typPricingHeader. Returns
            ' FALSE when no effective date applies or when band mode finds no band for the
            ' quantity, TRUE otherwise, and ERROR on an exception.
            Dim bResults As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.TRUE
            Try
                Dim typFlagCode As New ManageParameters.cls_Param
                Dim typPED As cls_PricingEffectiveDate
                Dim typPQB As cls_PricingQuantityBreak
                Dim bIsQuantityBreak As Boolean

                'Determine if we should look for IsQuantityBreak
                If typPricingSearch.IsQuantityBreak = ICSControls.BooleanFlags.None Then
                    ' Without an explicit setting, band mode comes from FlagField1 of the
                    ' PRICING_CODE parameter and is on only when that flag is exactly 1.
                    bIsQuantityBreak = (DBStructure.clsParamVar.GetClass(typConnection, "PRICING_CODE", typPricingSearch.PricingCodeID).FlagField1 = 1)
                Else
                    ' An explicit setting is compared with CheckState.Checked, so only that one
                    ' value switches band mode on.
                    bIsQuantityBreak = (typPricingSearch.IsQuantityBreak = CheckState.Checked)
                End If

                'Get effective date for searched price
                typPED = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, typConnection)
                ' With no effective date, neither the search object nor typPricingHeader is
                ' changed, and FALSE is returned.
                If typPED.ID < 1 Then
                    bResults = DBConnector.TrueFalseErrorType.FALSE
                    Return bResults
                End If

                'update the search information
                typPricingSearch.CopyFoundValues(typPED, typConnection)
                'get quantity break values if required
                If bIsQuantityBreak Then
                    'get the price per unit and the fixed value for the point of change
                    typPQB = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typPED.ID &
                                                      " AND QtyFrom <=" & typPricingSearch.SearchQuantity &
                                                      " AND QtyTo > " & typPricingSearch.SearchQuantity,
                                                      typConnection)
                    'need to retrieve these values straigth from the quantity break object
                    typPricingSearch.VariableValue = Convert.ToDouble(typPQB.ValuePerUnit)
                    ' The band was chosen with QtyFrom <= quantity and QtyTo > quantity, a
                    ' half-open range. With bands 0–10 and 10–50, a quantity of 10 falls in the
                    ' second band and 50 in neither. Both values are copied even when no band
                    ' matched, and then hold whatever the empty band object carries.
                    typPricingSearch.FixedValue = Convert.ToDouble(typPQB.FixedValue)
                    ' In band mode the result reports whether a band matched. A missing band gives
                    ' FALSE even though the effective date was found and already copied to the
                    ' search.
                    If typPQB.ID > 0 Then
                        bResults = DBConnector.TrueFalseErrorType.TRUE
                    Else
                        bResults = DBConnector.TrueFalseErrorType.FALSE
                    End If
                Else
                    ' Outside band mode the result keeps its initial TRUE.
                    typPricingSearch.VariableValue = 0         'price per unit values always zero when query breaks are not to be calculated
                    typPricingSearch.FixedValue = typPED.FixedValue
                End If

                ' Every path that gets this far reloads the header from the effective date's
                ' PricingHeaderID, a band miss included. Because the parameter is ByRef, the
                ' caller's variable is replaced.
                typPricingHeader = GetPricingHeader(typPED.PricingHeaderID, typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                bResults = DBConnector.TrueFalseErrorType.ERROR
            End Try
            Return bResults
        End Function

        ''' <summary>
        ''' Searches for the required price and returns the values found
        ''' </summary>
        ''' <param name="typPricingSearch">Pricing Search Type to search for the particulars Pricing Code</param>
        ''' <returns>Pricing result with the values found. Use PriceFound to determine if a value was found</returns>
        Public Shared Function GetPricingResult(typPricingSearch As cls_PricingSearch, typConnection As DBStructure.clsConnectionVars) As cls_PricingResult
            ' Runs the same search as GetPricingValues but returns a new cls_PricingResult instead
            ' of writing to the search object or a header. If no effective date matches, the empty
            ' result is returned with PriceFound at its default.
            Dim typPricingResult As New cls_PricingResult
            Try
                Dim bIsQuantityBreak As Boolean
                Dim typFlagCode As New ManageParameters.cls_Param
                Dim typPED As cls_PricingEffectiveDate
                Dim typPQB As cls_PricingQuantityBreak
                Dim typResult As New cls_PricingResult

                'Determine if we should look for IsQuantityBreak
                If typPricingSearch.IsQuantityBreak = ICSControls.BooleanFlags.None Then
                    'Not specified. Look for it on the parameter
                    bIsQuantityBreak = (typConnection.prmParameters.GetParamClass("PRICING_CODE", typPricingSearch.PricingCodeID).FlagField1 = 1)
                Else
                    bIsQuantityBreak = (typPricingSearch.IsQuantityBreak = CheckState.Checked)
                End If


                'Get effective date for searched price
                typPED = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, typConnection)
                If typPED.ID < 1 Then
                    Return typPricingResult
                End If

                'update the search information
                typResult.EffectiveDate = typPED.EffectiveDate
                'get quantity break values if required
                If bIsQuantityBreak Then
                    'get the price per unit and the fixed value for the point of change
                    typPQB = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typPED.ID &
                                                      " AND QtyFrom <=" & typPricingSearch.SearchQuantity &
                                                      " AND QtyTo > " & typPricingSearch.SearchQuantity,
                                                      typConnection)
                    'need to retrieve these values straigth from the quantity break object
                    typResult.VariableValue = typPQB.ValuePerUnit
                    ' Band mode sets PriceFound from the band match but leaves MinimumValue unset,
                    ' whereas the effective-date path below also copies MinimumValue.
                    typResult.FixedValue = typPQB.FixedValue
                    typResult.PriceFound = (typPQB.ID > 0)
                Else
                    With typResult
                        .VariableValue = 0         'price per unit values always zero when query breaks are not to be calculated
                        .FixedValue = typPED.FixedValue
                        .MinimumValue = typPED.MinimumValue
                        .PriceFound = (typPED.ID > 0)
                    End With
                End If

                ' The working object is assigned to the returned one only at the end, so an
                ' exception partway through returns the empty result, not a half-filled one.
                typPricingResult = typResult

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typPricingResult
        End Function

        ''' <summary>
        ''' Debtor version of GetPricingValues. It builds its own connection object from the handler
        ''' and parameters, finds the effective date through GetDebtorPricingHeader, copies it onto
        ''' the search, and sets VariableValue and FixedValue from the band or the effective date.
        ''' Unlike GetPricingValues, it returns TRUE whether or not a band matched, and it does not
        ''' load a header.
        ''' </summary>
        Public Shared Function GetDebtorPricingValues(typPricingSearch As cls_PricingSearch, chlHandler As CentralHandlerLibrary.Handler, prmParameters As ManageParameters.clsManageParameters) As DBConnector.TrueFalseErrorType
            Dim bResults As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.TRUE
            Try
                Dim typFlagCode As New ManageParameters.cls_Param
                Dim typPED As cls_PricingEffectiveDate
                Dim typPQB As cls_PricingQuantityBreak
                Dim bIsQuantityBreak As Boolean
                Dim sSQLString As String = ""

                ' The connection object is created inside Try, so the Catch has to report through
                ' chlHandler directly.
                Dim typConnection As DBStructure.clsConnectionVars = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

                'Determine if we should look for IsQuantityBreak
                If typPricingSearch.IsQuantityBreak = ICSControls.BooleanFlags.None Then
                    ' Band mode is decided before the debtor lookup, through clsParamVar.GetClass
                    ' with the connection object just built.
                    bIsQuantityBreak = (DBStructure.clsParamVar.GetClass(typConnection, "PRICING_CODE", typPricingSearch.PricingCodeID).FlagField1 = 1)
                Else
                    bIsQuantityBreak = (typPricingSearch.IsQuantityBreak = CheckState.Checked)
                End If

                ' The argument list must match the one in GetDebtorPricingValues_QtyBreak, since
                ' both call the same database function.
                sSQLString = " SELECT * FROM GetDebtorPricingHeader("
                sSQLString &= typPricingSearch.PricingCodeID
                sSQLString &= ", " & typPricingSearch.PricingTableID_1
                sSQLString &= ", " & typPricingSearch.PricingTableID_2
                sSQLString &= ", " & typPricingSearch.PricingTableID_3
                sSQLString &= ", " & typPricingSearch.PricingTableID_4
                sSQLString &= ", " & typPricingSearch.PricingTableID_5
                sSQLString &= ", " & typPricingSearch.PricingTableID_6
                sSQLString &= ", " & typPricingSearch.PricingTableID_7
                sSQLString &= ", " & typPricingSearch.PricingTableID_8
                sSQLString &= ", " & typPricingSearch.PricingTableID_9
                sSQLString &= ", " & typPricingSearch.PricingTableID_10
                sSQLString &= ", " & typPricingSearch.PricingTableID_11
                sSQLString &= ", " & typPricingSearch.PricingTableID_12
                sSQLString &= ", " & typConnection.dbcConnector.Date2SQL(typPricingSearch.SearchDate)
                sSQLString &= ") "

                typPED = clsPricingEffectiveDate.Populate_PricingEffectiveDate(typConnection.dbcConnector.GetDataSet(sSQLString), typConnection)

                If typPED.ID < 1 Then
                    bResults = DBConnector.TrueFalseErrorType.FALSE
                    Return bResults
                End If

                'update the search information
                typPricingSearch.CopyFoundValues(typPED, typConnection)
                'get quantity break values if required
                If bIsQuantityBreak Then
                    'get the price per unit and the fixed value for the point of change
                    typPQB = clsPricingQuantityBreak.GetPricingQuantityBreak(" WHERE PricingEffectiveDateID = " & typPED.ID &
                                                      " AND QtyFrom <=" & typPricingSearch.SearchQuantity &
                                                      " AND QtyTo > " & typPricingSearch.SearchQuantity,
                                                      typConnection)
                    'need to retrieve these values straigth from the quantity break object
                    typPricingSearch.VariableValue = Convert.ToDouble(typPQB.ValuePerUnit)
                    ' A band miss still writes the empty band's values, and the result stays TRUE.
                    typPricingSearch.FixedValue = Convert.ToDouble(typPQB.FixedValue)
                Else
                    typPricingSearch.VariableValue = 0         'price per unit values always zero when query breaks are not to be calculated
                    typPricingSearch.FixedValue = typPED.FixedValue
                End If

            Catch ex As Exception
                chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                bResults = DBConnector.TrueFalseErrorType.ERROR
            End Try
            Return bResults
        End Function

#End Region

#Region "..Save"

#Region "....UpdateEffectiveDates"
        ''' <summary>
        ''' This function will ensure that there will not be 2 pricing values with the same effective date - UpdateEffectiveDate[Once/Twice]
        ''' </summary>
        ''' <param name="typPricing">Pricing Custom Type to controll EffectiveDates for</param>
        ''' <returns>[PredecessorEndDate]
        ''' [SuccessorEffectiveDate] .. should be updated</returns>
        Friend Shared Function GetSQL_UpdateEffectiveDates(typPricing As cls_Pricing,
                                                       typConnection As DBStructure.clsConnectionVars) As String

            ' Keeps the effective-date ranges of one header from overlapping by adjusting two
            ' neighbours. It may change the new entry's own EndDate in memory, and it returns an
            ' UPDATE for the preceding entry when that entry runs past the new start. Only active
            ' rows on the same header count as neighbours. The new EndDate reaches the database
            ' only through the later SavePricingEffectiveDate call, which is why
            ' GetSQL_SavePricing calls this function first.
            Dim sSQLString As String = ""
            Try
                Dim typPred As cls_PricingEffectiveDate
                Dim typSucc As cls_PricingEffectiveDate
                With typPricing.Pricing.PricingEffectiveDate
                    ' The successor is the earliest active entry that starts strictly after the
                    ' new effective date; the ORDER BY puts the nearest one first. While the
                    ' header ID is still 0, the search looks under header ID 0.
                    typSucc = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EffectiveDate) &
                                                                          " AND Active = " & DBConnector.YesNoType.YES &
                                                                          " AND PricingHeaderID = " & typPricing.Pricing.ID &
                                                                          " ORDER BY EffectiveDate ", typConnection)
                    If typSucc.ID > 0 Then
                        ' With _UseEndDate set, the entered end date is kept unless it runs past
                        ' the successor's start, in which case it is cut back to that start.
                        ' Without _UseEndDate, the end date is always the successor's start. For
                        ' example, with a successor on day 20, an entered end of day 25 becomes
                        ' day 20 and an entered end of day 15 stays.
                        If ._UseEndDate Then
                            If .EndDate > typSucc.EffectiveDate Then
                                .EndDate = typSucc.EffectiveDate
                            End If      'otherwise leave the entered date as it is
                        Else
                            .EndDate = typSucc.EffectiveDate
                        End If
                    Else
                        If Not (._UseEndDate) Then
                            ' With no successor and no entered end date, the range is left open by
                            ' ending it on December 31 a hundred years after the current year, the
                            ' same far-future value used elsewhere in this class.
                            .EndDate = New Date(Now.Year + 100, 12, 31)
                        Else
                            'do not update end dates
                        End If
                    End If

                    ' The predecessor is the latest active entry that starts strictly before the
                    ' new one. An entry starting on the same day is neither successor nor
                    ' predecessor.
                    typPred = clsPricingEffectiveDate.GetPricingEffectiveDate("WHERE EffectiveDate < " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EffectiveDate) &
                                                                          " AND Active = " & DBConnector.YesNoType.YES &
                                                                          " AND PricingHeaderID = " & typPricing.Pricing.ID &
                                                                          " ORDER BY EffectiveDate DESC", typConnection)

                    ' The predecessor is changed only when its end lies after the new entry's
                    ' start day. An active new entry cuts it back to that day. An inactive one has
                    ' the predecessor stretched to the successor's start instead, or to the
                    ' far-future date when there is no successor and no entered end date. Example:
                    ' predecessor ending on day 40, inactive new entry on day 10, successor on day
                    ' 20 — the predecessor's end becomes day 20.
                    If typPred.ID > 0 AndAlso typPred.EndDate > .EffectiveDate.Date Then
                        If .Active = DBConnector.YesNoType.YES Then
                            typPred.EndDate = .EffectiveDate.Date
                        ElseIf typSucc.ID > 0 Then
                            typPred.EndDate = typSucc.EffectiveDate.Date
                        Else
                            If Not (._UseEndDate) Then
                                typPred.EndDate = New Date(Now.Year + 100, 12, 31)
                            Else
                                'do not update end dates
                            End If
                        End If
                        ' The returned text is empty when the predecessor needs no change. The
                        ' branch that leaves end dates alone still produces an update of the
                        ' predecessor, carrying its existing values.
                        sSQLString = clsPricingEffectiveDate.GetSQL_Update_PricingEffectiveDate(typPred, typConnection)
                    End If
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

#End Region

#Region "....GetSQL_SavePricing"
        ''' <summary>
        ''' Generates the SQL Command necessary to update/insert a Pricing value
        ''' </summary>
        ''' <param name="typPricing">Pricing Custom Type</param>
        ''' <param name="bShowPopUpPriceExist">Determines if a warning will be showed when price to be added exists</param>
        ''' <returns>String value with SQL Command</returns>
        Public Shared Function GetSQL_SavePricing(ByRef typPricing As cls_Pricing, chlHandler As CentralHandlerLibrary.Handler, prmParameters As ManageParameters.clsManageParameters, Optional bShowPopUpPriceExist As Boolean = True) As String
            ' Handler-based overload: it builds the connection variables from the handler and
            ' parameters, then defers to the connection-based overload below.
            Dim sSQLString As String = ""
            Try
                Dim typConnection As DBStructure.clsConnectionVars = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

                sSQLString = GetSQL_SavePricing(typPricing, typConnection, bShowPopUpPriceExist)
            Catch ex As Exception
                chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

        ''' <summary>
        ''' Generates the SQL Command necessary to update/insert a Pricing value with a Multiple Ranges (MultiRanges SP)
        ''' </summary>
        ''' <param name="typPricing">Pricing Custom Type</param>
        ''' <param name="bShowPopUpPriceExist">Determines if a warning will be showed when price to be added exists</param>
        ''' <returns>String value with SQL Command</returns>
        Public Shared Function GetSQL_SavePricingMultipleRanges(ByRef typPricing As cls_Pricing, typConnection As DBStructure.clsConnectionVars, Optional bShowPopUpPriceExist As Boolean = True) As String
            ' Builds the save batch for a price that may split or trim other ranges of its header.
            ' The order matters. First the existence check may fill in the IDs. Then a missing
            ' header ID is looked up by key. Only then does the code choose between inserting
            ' header and effective date together, or running the three range procedures followed
            ' by the effective-date save. Returns an empty string when the user declines a prompt.
            Dim sSQLString As String = ""
            Try
                Dim typPriceHeader As cls_PricingHeader = typPricing.Pricing

                'Need to check if a value for this pricing already exists
                'If it exists then ask the user whether to continue.
                'If the required pricing already exists for this type AND the ID has been set to zero.
                '(this will happen if the values are not overriden)
                If (typPricing.Pricing.ID = 0 Or typPricing.Pricing.PricingEffectiveDate.ID = 0) Then
                    ' And evaluates both operands, so IsExist runs, and may copy existing IDs onto
                    ' typPricing, even when bShowPopUpPriceExist is False.
                    If IsExist(typPricing, typConnection) And bShowPopUpPriceExist Then
                        ' The question comes from the multilingual message handler under the given
                        ' key, with No as the default button. Answering No clears the
                        ' effective-date ID that IsExist may have set and abandons the save. The
                        ' header ID it filled in stays on typPricing.
                        If (typConnection.chlHandler.MLMsg_Handler("frmPricing_5", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No) Then
                            typPricing.Pricing.PricingEffectiveDate.ID = 0
                            Return ""
                        End If
                    End If
                End If

                ' This lookup runs only when IsExist found nothing. The header may still exist
                ' with other dates, so it is looked up by key alone and its ID is copied into the
                ' effective date as its parent.
                If typPricing.Pricing.ID = 0 Then
                    'retrieve PricingHeaderID
                    typPricing.Pricing.ID = GetPricingHeaderID_JustHeader(typPricing, typConnection)
                    typPricing.Pricing.PricingEffectiveDate.PricingHeaderID = typPricing.Pricing.ID
                End If
                'from here on you know for sure that on the main pricing header command there is a HeaderID

                If typPricing.Pricing.ID = 0 Then
                    'if not Pricing Header and Effective Date row insert new ones
                    sSQLString &= InsertPricing(typPricing, typConnection)
                Else
                    ' For an existing header, the overlap check and its own prompt come before any
                    ' range SQL is built. Answering No returns an empty string without clearing
                    ' any ID.
                    If IsExist_MultiRanges(typPricing, typConnection) And bShowPopUpPriceExist Then
                        If (typConnection.chlHandler.MLMsg_Handler("frmPricing_6", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No) Then
                            Return ""
                        End If
                    End If
                    'if Pricing Header row then update
                    sSQLString &= GetSQL_UpdateEffectiveDatesMultipleRanges(typPricing, typConnection) & vbNewLine
                    ' The ID is cleared after the range procedures are generated and before the
                    ' effective-date SQL is built, discarding any ID that IsExist copied in.
                    typPricing.Pricing.PricingEffectiveDate.ID = 0
                    sSQLString &= clsPricingEffectiveDate.SavePricingEffectiveDate(typPricing.Pricing.PricingEffectiveDate, typConnection)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

        ''' <summary>
        ''' Generates the SQL Command necessary to update/insert a Pricing value
        ''' </summary>
        ''' <param name="typPricing">Pricing Custom Type</param>
        ''' <param name="bShowPopUpPriceExist">Determines if a warning will be showed when price to be added exists</param>
        ''' <returns>String value with SQL Command</returns>
        Public Shared Function GetSQL_SavePricing(ByRef typPricing As cls_Pricing, typConnection As DBStructure.clsConnectionVars, Optional bShowPopUpPriceExist As Boolean = True) As String
            ' Builds the save batch for a single-range price in four steps: existence check and
            ' prompt, header lookup by key, neighbour adjustment, and then either a combined
            ' header-and-effective-date insert or the effective-date save alone. The text is not
            ' executed here. It starts with the predecessor update, which may be empty, followed
            ' by the insert or save SQL.
            Dim sSQLString As String = ""
            Try
                Dim typPriceHeader As cls_PricingHeader = typPricing.Pricing

                'Need to check if a value for this pricing already exists
                'If it exists then ask the user whether to continue.
                'If the required pricing already exists for this type AND the ID has been set to zero.
                '(this will happen if the values are not overriden)
                If (typPricing.Pricing.ID = 0 Or typPricing.Pricing.PricingEffectiveDate.ID = 0) Then
                    ' As in the multiple-ranges save, IsExist runs whatever bShowPopUpPriceExist
                    ' says and may set both IDs. In that case the save below carries the existing
                    ' effective-date ID.
                    If IsExist(typPricing, typConnection) And bShowPopUpPriceExist Then
                        If (typConnection.chlHandler.MLMsg_Handler("frmPricing_2", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2) = MsgBoxResult.No) Then
                            typPricing.Pricing.PricingEffectiveDate.ID = 0
                            Return ""
                        End If
                    End If
                End If

                ' This must come before GetSQL_UpdateEffectiveDates, which limits its neighbour
                ' searches to this header ID.
                If typPricing.Pricing.ID = 0 Then
                    'retrieve PricingHeaderID
                    typPricing.Pricing.ID = GetPricingHeaderID_JustHeader(typPricing, typConnection)
                    typPricing.Pricing.PricingEffectiveDate.PricingHeaderID = typPricing.Pricing.ID
                End If
                'from here on you know for sure that on the main pricing header command there is a HeaderID

                'updates to EffectiveDates and EndDates
                sSQLString &= GetSQL_UpdateEffectiveDates(typPricing, typConnection) & vbNewLine

                ' A header ID still 0 after the key lookup means no header exists at all, so
                ' header and effective date are inserted together in one batch.
                If typPricing.Pricing.ID = 0 Then
                    'if not Pricing Header and Effective Date row insert new ones
                    sSQLString &= InsertPricing(typPricing, typConnection)
                Else
                    'if Pricing Header row then update
                    sSQLString &= clsPricingEffectiveDate.SavePricingEffectiveDate(typPricing.Pricing.PricingEffectiveDate, typConnection)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

#End Region

#Region "....Save MultiRanges"

#Region "......UpdateEffectiveDate"
        ''' <summary>
        ''' Specifically for Pricing with Multiple Ranges. This function will ensure that it does 
        ''' not overlap with other pricing values. UpdateEffectiveDate
        ''' </summary>
        ''' <param name="typPricing">Pricing Custom Type to controll EffectiveDates for</param>
        ''' <returns>[SuccessorEffectiveDate] .. should be updated</returns>
        Friend Shared Function GetSQL_UpdateEffectiveDatesMultipleRanges(typPricing As cls_Pricing,
                                                       typConnection As DBStructure.clsConnectionVars) As String

            ' Emits three stored-procedure calls in a fixed order: create a second record from an
            ' existing one, update existing start and end dates, then delete overlapping entries.
            ' All three receive the same header reference and the new start and end dates.
            Dim sSQLString As String = ""
            Try
                Dim sReference As String = ""
                Dim sOverwriteEffectiveDate As String = ""
                Dim sOverwriteEndDate As String = ""

                With typPricing.Pricing
                    With .PricingEffectiveDate
                        ' With no SQL reference set, the numeric header ID is passed. Otherwise
                        ' the variable name from InsertPricing, such as @PricingHeaderID, is
                        ' passed, and the calls work only inside the batch that declared that
                        ' variable.
                        If ._SQL_ReferenceID = "" Then
                            sReference = .PricingHeaderID
                        Else
                            sReference = ._SQL_ReferenceID
                        End If
                    End With


                    sOverwriteEffectiveDate = typConnection.dbcConnector.Date2SQL(.PricingEffectiveDate.EffectiveDate)
                    sOverwriteEndDate = typConnection.dbcConnector.Date2SQL(.PricingEffectiveDate.EndDate)

                    ' The procedures run in the order written, and each sees the table as the
                    ' previous one left it, so reordering them changes the outcome.
                    sSQLString &= "exec dbo.Pricing_MultiRanges_Create2ndRecordFromExisting " & sReference & ", " & sOverwriteEffectiveDate & ", " & sOverwriteEndDate & " " & vbNewLine
                    sSQLString &= "exec dbo.Pricing_MultiRanges_UpdateExistingStartAndEndDate " & sReference & ", " & sOverwriteEffectiveDate & ", " & sOverwriteEndDate & " " & vbNewLine
                    sSQLString &= "exec dbo.Pricing_MultiRanges_DeleteOverlaping " & sReference & ", " & sOverwriteEffectiveDate & ", " & sOverwriteEndDate & " " & vbNewLine

                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return sSQLString
        End Function

#End Region

#End Region

#End Region

#Region "..Audit Log"
        ''' <summary>
        ''' Compares an original and an edited header, including its effective date and quantity
        ''' bands, and writes one audit-log row that describes the differences found. Returns True
        ''' when there is nothing to log (a new pricing or no change) or when the insert succeeds.
        ''' Returns False when the insert fails or an exception occurs.
        ''' </summary>
        Public Shared Function ExamineAndLogPricingChanges(typConnection As DBStructure.clsConnectionVars, ByRef typOrigPricing As cls_PricingHeader, ByRef typPricing As cls_PricingHeader) As Boolean
            Dim bResults As Boolean = False

            Try
                'instantiate stringbuilder that will keep differences description
                Dim sbDifferences As New StringBuilder
                Dim sDiff As String = ""
                Dim lstFieldDifferences As New List(Of String)


                'influence on header values
                If typPricing.ID = 0 Then
                    'pricing header was not populated
                    'this is a new pricing - nothing to do
                    bResults = True
                    Return bResults
                Else
                    ' EqualClassValues compares the two objects while skipping ID, Notes and
                    ' QuantityBreak, and fills the list with the names of differing properties.
                    ' The checks below look for effective-date property names such as MinimumValue
                    ' in that list, without any prefix.
                    If DBStructure.clsCommonFunctions.EqualClassValues(typConnection, typPricing, typOrigPricing, lstFieldDifferences, {"ID", "Notes", "QuantityBreak"}) = False Then
                        DBStructure.clsCommonFunctions.DebugWriteline(lstFieldDifferences.ToString)

                        'check Min Value
                        If lstFieldDifferences.Contains("MinimumValue") Then
                            ' c3 means currency with three decimals in the current culture, so 1.5
                            ' to 2.25 under a dollar culture reads "Minimum Value from $1.500 to
                            ' $2.250". Header fields such as a changed table ID produce no text
                            ' here, so on their own they create no audit row.
                            sDiff = String.Format("Minimum Value from {0:c3} to {1:c3}", typOrigPricing.PricingEffectiveDate.MinimumValue, typPricing.PricingEffectiveDate.MinimumValue)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check Max Value
                        If lstFieldDifferences.Contains("MaximumQty") Then
                            ' n2 adds group separators and two decimals, so 1500 prints as
                            ' 1,500.00 under an English culture.
                            sDiff = String.Format("Maximum Qty from {0:n2} to {1:n2}", typOrigPricing.PricingEffectiveDate.MaximumQty, typPricing.PricingEffectiveDate.MaximumQty)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check Max Qty Type
                        If lstFieldDifferences.Contains("MaximumQtyTypeEnum") Then
                            ' Enum ToString writes the member names, not their numbers.
                            sDiff = String.Format("Maximum Qty Type from {0} to {1}", typOrigPricing.PricingEffectiveDate.MaximumQtyTypeEnum.ToString, typPricing.PricingEffectiveDate.MaximumQtyTypeEnum.ToString)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check Fixed Value
                        If lstFieldDifferences.Contains("FixedValue") Then
                            sDiff = String.Format("Fixed Value from {0:c3} to {1:c3}", typOrigPricing.PricingEffectiveDate.FixedValue, typPricing.PricingEffectiveDate.FixedValue)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check Active
                        If lstFieldDifferences.Contains("Active") Then
                            sDiff = String.Format("Active from {0:g0} to {1:g0}", Val(typOrigPricing.PricingEffectiveDate.Active), Val(typPricing.PricingEffectiveDate.Active))
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check ClaimAmount
                        If lstFieldDifferences.Contains("ClaimAmount") Then
                            sDiff = String.Format("Claim Amount from {0:c3} to {1:c3}", typOrigPricing.PricingEffectiveDate.ClaimAmount, typPricing.PricingEffectiveDate.ClaimAmount)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check SupplierID
                        If lstFieldDifferences.Contains("SupplierID") Then
                            ' n0 prints the supplier ID with group separators and no decimals, so
                            ' 12345 appears as 12,345 under an English culture.
                            sDiff = String.Format("Supplier ID from {0:n0} to {1:n0}", typOrigPricing.PricingEffectiveDate.SupplierID, typPricing.PricingEffectiveDate.SupplierID)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check EffectiveDate
                        If lstFieldDifferences.Contains("EffectiveDate") Then
                            Dim dtOldValue, dtNewValue As String
                            ' Dates go through the multilingual processor's DATE_Short format, so
                            ' the log uses the application's configured short date format rather
                            ' than the culture default.
                            dtOldValue = typConnection.mlpProcessor.FormatDate(typOrigPricing.PricingEffectiveDate.EffectiveDate, "DATE_Short")
                            dtNewValue = typConnection.mlpProcessor.FormatDate(typPricing.PricingEffectiveDate.EffectiveDate, "DATE_Short")
                            sDiff = String.Format("Effective Date from {0} to {1}", dtOldValue, dtNewValue)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check ReviewDate
                        If lstFieldDifferences.Contains("ReviewDate") Then
                            Dim dtOldValue, dtNewValue As String
                            dtOldValue = typConnection.mlpProcessor.FormatDate(typOrigPricing.PricingEffectiveDate.ReviewDate, "DATE_Short")
                            dtNewValue = typConnection.mlpProcessor.FormatDate(typPricing.PricingEffectiveDate.ReviewDate, "DATE_Short")
                            sDiff = String.Format("Review Date from {0} to {1}", dtOldValue, dtNewValue)
                            sbDifferences.AppendLine(sDiff)
                        End If

                        'check EndDate
                        If lstFieldDifferences.Contains("EndDate") Then
                            Dim dtOldValue, dtNewValue As String
                            dtOldValue = typConnection.mlpProcessor.FormatDate(typOrigPricing.PricingEffectiveDate.EndDate, "DATE_Short")
                            dtNewValue = typConnection.mlpProcessor.FormatDate(typPricing.PricingEffectiveDate.EndDate, "DATE_Short")
                            sDiff = String.Format("End Date from {0} to {1}", dtOldValue, dtNewValue)
                            sbDifferences.AppendLine(sDiff)
                        End If

                    End If
                End If

                'check influence on pricing steps
                lstFieldDifferences.Clear()
                ' The band lists are compared separately, ignoring IDs, the parent link, keys and
                ' the copied effective-date maximums, so only band content counts.
                If DBStructure.clsCommonFunctions.EqualClassValues(typConnection, typPricing.PricingEffectiveDate.QuantityBreak, typOrigPricing.PricingEffectiveDate.QuantityBreak, lstFieldDifferences, {"PricingEffectiveDateID", "ID", "keys", "_PEDMaximumQty", "_PEDMaxQtyTypeEnum"}) = False Then
                    DBStructure.clsCommonFunctions.DebugWriteline(lstFieldDifferences.ToString)

                    'record of QtyFrom or QtyTo has been deleted/added or records have been sorted.
                    If (lstFieldDifferences.Count = 0 OrElse lstFieldDifferences.Contains("QtyTo")) Or lstFieldDifferences.Contains("QtyFrom") Then
                        sbDifferences.AppendLine("Quantity Break changes:")
                        For Each rtpQB As cls_PricingQuantityBreak In typOrigPricing.PricingEffectiveDate.QuantityBreak.GetValueList
                            sDiff = "OLD: " & FormatQtyBreakLine(typConnection, rtpQB)
                            sbDifferences.AppendLine(sDiff)
                        Next
                        For Each rtpQB As cls_PricingQuantityBreak In typPricing.PricingEffectiveDate.QuantityBreak.GetValueList
                            sDiff = "NEW: " & FormatQtyBreakLine(typConnection, rtpQB)
                            sbDifferences.AppendLine(sDiff)
                        Next
                    Else
                        'check other changes
                        Dim lIndex As Integer = 0

                        ' Otherwise bands are paired by position, and each differing pair is
                        ' logged as an OLD and a NEW line. GetByIndex pairing relies on both lists
                        ' having the same length and order.
                        For Each rtpQB As cls_PricingQuantityBreak In typOrigPricing.PricingEffectiveDate.QuantityBreak.GetValueList
                            If DBStructure.clsCommonFunctions.EqualClassValues(typConnection, typPricing.PricingEffectiveDate.QuantityBreak.GetByIndex(lIndex), rtpQB, lstFieldDifferences, {"ID", "PricingEffectiveDateID", "_PEDMaximumQty", "_PEDMaxQtyTypeEnum"}) = False Then
                                sDiff = "OLD: " & FormatQtyBreakLine(typConnection, rtpQB)
                                sbDifferences.AppendLine(sDiff)
                                sDiff = "NEW: " & FormatQtyBreakLine(typConnection, CType(typPricing.PricingEffectiveDate.QuantityBreak.GetByIndex(lIndex), cls_PricingQuantityBreak))
                                sbDifferences.AppendLine(sDiff)
                            End If
                            lIndex += 1
                        Next
                    End If

                End If

                'Now save amendment data
                If sbDifferences.Length > 0 Then
                    'changes were found - this is a amendment change

                    'Set pricing auditlog values
                    Dim typPAL As New cls_PricingAuditLog
                    ' The audit row carries the edited header's ID and code but the original
                    ' effective date, so a change of start date is filed under the date the price
                    ' had before the edit.
                    typPAL.PricingHeaderID = typPricing.ID
                    typPAL.PricingCodeID = typPricing.PricingCodeID
                    typPAL.EffectiveDate = typOrigPricing.PricingEffectiveDate.EffectiveDate
                    typPAL.Description = sbDifferences.ToString
                    ' Machine name and local IP address record where the change was made.
                    typPAL.SourcePCName = Environment.MachineName.ToString
                    typPAL.SourceIPAddress = DBStructure.clsCommonFunctions.GetLocalIPAddress(typConnection)

                    'save pricing audit rec if new
                    'existing pricing audit recs are not to be altered
                    If (typPAL.ID = 0) Then
                        ' The insert's result becomes the return value, so a failed insert returns
                        ' False even though differences were found.
                        bResults = clsPricingAuditLog.InsertPricingAuditLog(typPAL, typConnection)
                    End If

                Else
                    'nothing has changed so not point in saving
                    bResults = True
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try

            Return bResults
        End Function

        ''' <summary>
        ''' Renders one band as a log line; Nothing yields an empty string, because Exit Try jumps
        ''' to the return. A QtyTo equal to Integer.MaxValue is shown as an open upper band, for
        ''' example "From 100+, fixed $0.000, per unit $1.250 ". Otherwise both limits appear.
        ''' Quantities print with up to four decimals and no trailing zeros, so 2.5 appears as 2.5.
        ''' </summary>
        Private Shared Function FormatQtyBreakLine(typConnection As DBStructure.clsConnectionVars, ByRef typQB As cls_PricingQuantityBreak) As String
            Dim sDiff As String = ""

            Try
                If typQB Is Nothing Then Exit Try
                With typQB
                    If .QtyTo = 2147483647 Then
                        sDiff = String.Format("From {0:0.####}+, fixed {1:c3}, per unit {2:c3} ", .QtyFrom, .FixedValue, .ValuePerUnit)
                    Else
                        sDiff = String.Format("From {0:0.####} to {1:0.####}, fixed {2:c3}, per unit {3:c3} ", .QtyFrom, .QtyTo, .FixedValue, .ValuePerUnit)
                    End If
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sDiff
        End Function
#End Region

#Region "..Delete"
        ''' <summary>
        ''' Deletes requested PricingHeaderID and all it's related rows to the PricingEffectiveDate Table
        ''' </summary>
        ''' <param name="hstIDs">PricingEffectiveDate IDs to Delete</param>
        ''' <returns>True: Deleted successfully
        ''' False: Could not delete</returns>
        Public Shared Function DeletePricing(typConnection As DBStructure.clsConnectionVars,
                                         hstIDs As Hashtable) As Boolean

            ' Deletes the selected effective dates with their quantity bands, then every header
            ' that no longer has any effective date, all in one transaction. Only the keys of
            ' hstIDs are used, each read as a Long effective-date ID; the values are ignored. With
            ' Nothing, only the header cleanup runs.
            Dim bResults As Boolean = False
            Try
                Dim sSQLString As String = ""

                If hstIDs IsNot Nothing Then
                    For Each lPricingEffectiveDateID As Long In hstIDs.Keys
                        ' Bands are deleted before their effective date, so no band is left
                        ' referring to a removed row.
                        sSQLString &= " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = " & lPricingEffectiveDateID & vbNewLine
                        sSQLString &= " DELETE FROM [PricingEffectiveDate] WHERE [ID] = " & lPricingEffectiveDateID & vbNewLine
                    Next
                End If

                ' The cleanup is not limited to the headers of the deleted rows: it removes any
                ' header in the table that has no effective date.
                sSQLString &= " DELETE FROM [PricingHeader] " & vbNewLine
                sSQLString &= " WHERE ID NOT IN (SELECT PricingHeaderID FROM PricingEffectiveDate) " & vbNewLine
                ' All statements run inside one transaction. A failed execution rolls everything
                ' back, so either all the rows go or none do, and the result is the commit's
                ' outcome.
                typConnection.dbcConnector.BeginTransaction()
                If typConnection.dbcConnector.ExecTransaction(sSQLString) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    'error executing SQL command
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Else
                    bResults = typConnection.dbcConnector.CommitTransaction()
                End If

            Catch ex As Exception
                ' An exception rolls the transaction back as well, and the result stays False.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return bResults
        End Function

#End Region
#Region "..Mark As Inactive"
        ''' <summary>
        ''' Will mark as inactive PricingEffectiveDateIDs Selected
        ''' </summary>
        ''' <param name="hstIDs">Hashtable of pricing records to mark as inactive</param>
        ''' <param name="bAsActive">True: Mark As Active
        ''' False: Mark as Inactive</param>
        ''' <returns>True: Marked successfully
        ''' False: Could not mark</returns>
        Public Shared Function PricingMarkActive(typConnection As DBStructure.clsConnectionVars,
                                             hstIDs As Hashtable,
                                             bAsActive As Boolean) As Boolean
            ' Activates or deactivates the selected effective dates, fixes the neighbouring end
            ' dates, and writes an audit row for each row actually changed, all executed as one
            ' transaction. hstIDs maps each effective-date ID (the key) to its cls_PricingHeader
            ' (the value). That header's PricingCodeID, ID and effective date drive the end-date
            ' logic and the audit row.
            Dim bResults As Boolean = False
            Try
                Dim sSQLString As String = ""
                Dim typPH As cls_PricingHeader
                Dim typAL As New cls_PricingAuditLog
                Dim bUpdateEndDate As Boolean
                Dim sSQLSearch As String

                ' Starting the list with 0 keeps the NOT IN list valid for an empty hashtable and
                ' simply adds an extra 0 to the list; keys 12 and 15 give "0, 12, 15".
                Dim sBatchIDs As String = "0"
                If hstIDs IsNot Nothing Then
                    For Each lBatchID As Long In hstIDs.Keys
                        sBatchIDs &= ", " & lBatchID
                    Next
                    ' A second pass over the keys builds the statements. The first pass must
                    ' finish first, so that every search below can exclude the whole selection.
                    For Each lPricingEffectiveDateID As Long In hstIDs.Keys
                        typPH = DirectCast(hstIDs.Item(lPricingEffectiveDateID), cls_PricingHeader)
                        typAL = New cls_PricingAuditLog
                        bUpdateEndDate = False
                        ' A new Date has year 1. The later Year > 1 tests read that as "no
                        ' successor found".
                        Dim dateNewEndDate As Date = New Date
                        typAL.PricingCodeID = typPH.PricingCodeID
                        typAL.PricingHeaderID = typPH.ID
                        typAL.EffectiveDate = typPH.PricingEffectiveDate.EffectiveDate
                        typAL.SourcePCName = Environment.MachineName.ToString
                        typAL.SourceIPAddress = DBStructure.clsCommonFunctions.GetLocalIPAddress(typConnection)
                        ' End dates are adjusted only when FLAG4 of the code's PRICING_CODE
                        ' parameter is not set; otherwise only the Active flag changes.
                        If (DBStructure.clsParamVar.GetFlag(typConnection, "PRICING_CODE", icsEnums.CodeFlagFields.FLAG4, typPH.PricingCodeID)) = False Then
                            bUpdateEndDate = True
                        End If

                        If bUpdateEndDate = True Then
                            ' The successor is the earliest active entry of the same header starting
                            ' after this one, leaving out, on deactivation, the entries of this
                            ' call. Its start becomes the new end date.
                            sSQLSearch = "SELECT TOP 1 ID, EffectiveDate FROM PricingEffectiveDate " &
                                         "WHERE PricingHeaderID = " & typPH.ID
                            sSQLSearch &= " AND EffectiveDate > "
                            sSQLSearch &= typConnection.chlHandler.DatabaseObject.Date2SQL(typPH.PricingEffectiveDate.EffectiveDate)
                            sSQLSearch &= " AND Active = " & DBConnector.YesNoType.YES
                            ' On deactivation the selected rows are excluded from the search. When
                            ' neighbouring entries are deactivated together, each one therefore
                            ' looks past the others to the nearest active entry that is not being
                            ' deactivated.
                            If Not bAsActive Then sSQLSearch &= " AND ID NOT IN (" & sBatchIDs & ")"
                            ' TOP 1 with ascending order returns the nearest later start.
                            sSQLSearch &= " ORDER BY EffectiveDate "

                            ' The search runs through dbcConnector before anything is executed, so
                            ' it sees the table as it was before any of this call's updates.
                            Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQLSearch)
                            Dim typErrorType As DBConnector.TrueFalseErrorType

                            typErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                            Select Case typErrorType
                                Case DBConnector.TrueFalseErrorType.FALSE
                                    'Get Date when End Date
                                    dateNewEndDate = CDate(dtsResults.Tables(0).Rows(0).Item("EffectiveDate"))
                                Case DBConnector.TrueFalseErrorType.ERROR
                                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                    ' A database error stops the whole call before anything is
                                    ' executed and returns False; the statements built for earlier
                                    ' IDs are discarded.
                                    Return False
                            End Select

                            ' The predecessor is the latest active entry of the same header starting
                            ' before this one, leaving out, on deactivation, the entries of this
                            ' call. Its end date is the one rewritten below.
                            sSQLSearch = "SELECT TOP 1 ID, EffectiveDate FROM PricingEffectiveDate " &
                            "WHERE PricingHeaderID = " & typPH.ID
                            sSQLSearch &= " AND EffectiveDate < "
                            sSQLSearch &= typConnection.chlHandler.DatabaseObject.Date2SQL(typPH.PricingEffectiveDate.EffectiveDate)
                            sSQLSearch &= " AND Active = " & DBConnector.YesNoType.YES
                            If Not bAsActive Then sSQLSearch &= " AND ID NOT IN (" & sBatchIDs & ")"
                            sSQLSearch &= " ORDER BY EffectiveDate DESC"
                            ' The predecessor search uses the same query shape in descending
                            ' order, so TOP 1 returns the nearest earlier entry.
                            dtsResults = typConnection.dbcConnector.GetDataSet(sSQLSearch)
                            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                                Case DBConnector.TrueFalseErrorType.FALSE
                                    'Get End Date when update End Date
                                    If Not (bAsActive) Then
                                        If (dateNewEndDate.Year > 1) Then
                                            sSQLString &= " UPDATE PricingEffectiveDate SET EndDate = " & typConnection.dbcConnector.Date2SQL(dateNewEndDate)
                                            sSQLString &= " WHERE ID = " & dtsResults.Tables(0).Rows(0).Item("ID")
                                        Else
                                            sSQLString &= " UPDATE PricingEffectiveDate SET EndDate = " & typConnection.dbcConnector.Date2SQL(New Date(Now.Year + 100, 12, 31))
                                            sSQLString &= " WHERE ID = " & dtsResults.Tables(0).Rows(0).Item("ID")
                                        End If
                                    Else
                                        ' On activation the predecessor is cut back to end where
                                        ' this entry starts.
                                        sSQLString &= " UPDATE PricingEffectiveDate SET EndDate = " & typConnection.dbcConnector.Date2SQL(typPH.PricingEffectiveDate.EffectiveDate)
                                        sSQLString &= " WHERE ID = " & dtsResults.Tables(0).Rows(0).Item("ID")
                                    End If


                                Case DBConnector.TrueFalseErrorType.ERROR
                                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                    Return False
                            End Select
                        End If
                        ' The Active update is guarded by the current state, Active = 0 when
                        ' activating and 1 when deactivating. Rows already in the requested state
                        ' are left untouched and produce no audit row.
                        sSQLString &= " UPDATE [PricingEffectiveDate] "

                        If bAsActive Then
                            typAL.Description = "Active from 0 to 1"
                            sSQLString &= " SET Active = 1 "
                            'need to increase the end date when pricing is made as active
                            If (dateNewEndDate.Year > 1) Then
                                ' The reactivated row ends where the successor starts, or at the
                                ' far-future date when there is none. When FLAG4 is set, no
                                ' successor search runs, so this always chooses the far-future
                                ' date.
                                sSQLString &= ", EndDate = " & typConnection.dbcConnector.Date2SQL(dateNewEndDate)
                            Else
                                sSQLString &= ", EndDate = " & typConnection.dbcConnector.Date2SQL(New Date(Now.Year + 100, 12, 31))
                            End If
                            sSQLString &= " WHERE Active = 0 AND [ID] = " & lPricingEffectiveDateID & vbNewLine
                        Else
                            typAL.Description = "Active from 1 to 0"
                            sSQLString &= " SET Active = 0 WHERE Active = 1 AND [ID] = " & lPricingEffectiveDateID & vbNewLine
                        End If

                        ' A T-SQL IF governs only the single statement that follows, so the audit
                        ' insert appended next runs only when the UPDATE just above changed a row.
                        ' @@ROWCOUNT reflects that UPDATE because the predecessor updates come
                        ' before it.
                        sSQLString &= " IF @@ROWCOUNT>0 "

                        ' Each selected ID gets its own audit insert, with the fixed description
                        ' for its direction set above.
                        sSQLString &= clsPricingAuditLog.GetSQL_Insert_PricingAuditLog(typAL, typConnection)
                    Next
                End If

                ' Nothing touches the database until here. All updates and audit inserts for the
                ' selection run in one transaction and are committed together, or rolled back on
                ' failure.
                typConnection.dbcConnector.BeginTransaction()
                If typConnection.dbcConnector.ExecTransaction(sSQLString) = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    'error executing SQL command
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Else
                    bResults = typConnection.dbcConnector.CommitTransaction()
                End If
            Catch ex As Exception
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try

            Return bResults
        End Function
#End Region

#End Region

    End Class

End Namespace
