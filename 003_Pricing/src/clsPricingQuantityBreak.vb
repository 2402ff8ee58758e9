Imports System.Windows.Forms
Imports CentralHandlerLibrary.Handler
Imports ICSGrid.LANTAVIA_Grid

Namespace Pricing
''' <summary>
''' Builds the SQL and objects for the quantity breaks under one pricing effective date. Each row is
''' a tier from QtyFrom to QtyTo with a FixedValue and a ValuePerUnit. Every Get and Populate
''' routine reports exceptions through Err_Handler and then returns whatever default it set before
''' the failure, so callers get an empty object, array or string rather than an exception.
''' </summary>
Public Class clsPricingQuantityBreak

    ''' <summary>
    ''' Populates the class object with data from the database
    ''' </summary>
    ''' <param name="dtsDataset">The dataset to be used in the population of the class</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>The populated class object</returns>
    ''' <remarks></remarks>
    Friend Shared Function Populate_PricingQuantityBreak(ByVal dtsDataset As DataSet _
                                   , ByVal typConnection As DBStructure.clsConnectionVars _
                                   , Optional ByVal lRow As Long = 0) As cls_PricingQuantityBreak

        ' Create new class object
        Populate_PricingQuantityBreak = New cls_PricingQuantityBreak

        ' When the dataset is empty, the routine returns a new, unfilled object after reporting,
        ' so an ID of zero is how callers can tell nothing was found.
        Try
            ' TEST IF DATASET IS EMPTY DATASET
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case False
                    ' ASSIGN VALUES TO COMPONENTS OF CLASS, TAKING THEM OUT OF THE DATASET
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' A DBNull in any of these columns throws at its conversion. The Catch
                        ' then returns the object with only the fields assigned before that
                        ' column.
                        Populate_PricingQuantityBreak.ID = CLng(.Item("ID"))
                        Populate_PricingQuantityBreak.PricingEffectiveDateID = CLng(.Item("PricingEffectiveDateID"))
                        Populate_PricingQuantityBreak.QtyFrom = CDec(.Item("QtyFrom"))
                        Populate_PricingQuantityBreak.QtyTo = CDec(.Item("QtyTo"))
                        Populate_PricingQuantityBreak.FixedValue = CDec(.Item("FixedValue"))
                        Populate_PricingQuantityBreak.ValuePerUnit = CDec(.Item("ValuePerUnit"))
                        ' MaximumQty and MaximumQtyTypeEnum come from the joined
                        ' PricingEffectiveDate row, so any dataset passed here must come from
                        ' GetSQL_PricingQuantityBreak or carry the same columns.
                        Populate_PricingQuantityBreak._PEDMaximumQty = CDbl(.Item("MaximumQty"))
                        Populate_PricingQuantityBreak._PEDMaxQtyTypeEnum = CType(.Item("MaximumQtyTypeEnum"), clsPricingEffectiveDate.enumMaximumValueType)
                    End With
                Case True
                    ' HANDLE DATABASE ERROR
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                      , typConnection.chlHandler.DatabaseObject.GetErrorException _
                                                      , MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception
            ' Handle Unexpected Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Saves the array of pricing quantity breaks to the database
    ''' </summary>
    ''' <param name="arrPricingQuantityBreak">
    ''' Array of pricing quantity breaks
    ''' </param>
    ''' <param name="lPricingEffectiveID">The linking table to save the record to</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>Completion Message</returns>
    ''' <remarks></remarks>
    Friend Shared Function SavePricingQantityBreak(ByVal arrPricingQuantityBreak As SortedList _
                                            , ByVal lPricingEffectiveID As Long _
                                            , ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim cls_Qty As cls_PricingQuantityBreak
        ' The result is one multi-statement script for the caller to run. An exception leaves in
        ' it only the statements built so far.
        SavePricingQantityBreak = ""

        Try
            ' For an existing effective date, every stored tier is deleted first, so saving
            ' replaces the whole set rather than merging it. The delete must come before the
            ' inserts, or it would remove the rows just added.
            If lPricingEffectiveID > 0 Then
                SavePricingQantityBreak = GetSQL_Delete_PricingQuantityBreak(lPricingEffectiveID, typConnection) & vbNewLine
            End If

            Dim iLoop As Integer
            ' GetByIndex walks the SortedList in ascending key order. With the keys from
            ' ConvertArrayToSortedList, tiers are inserted by ascending QtyFrom.
            For iLoop = 0 To arrPricingQuantityBreak.Count - 1
                cls_Qty = CType(arrPricingQuantityBreak.GetByIndex(iLoop), cls_PricingQuantityBreak)
                ' Each insert uses the tier's own PricingEffectiveDateID or _SQL_ReferenceID, not
                ' lPricingEffectiveID. The objects must already point at the right effective date.
                SavePricingQantityBreak &= GetSQL_Insert_PricingQuantityBreak(cls_Qty, typConnection) & vbNewLine
            Next

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates SQL Statement to insert a new record
    ''' </summary>
    ''' <param name="typPricingQuantityBreak">Object to save to database</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>SQL String</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSQL_Insert_PricingQuantityBreak(ByVal typPricingQuantityBreak As cls_PricingQuantityBreak _
                                                        , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Insert_PricingQuantityBreak = ""

        Try

            ' MAKE TYPING A LITTLE LESS PAINFUL!!
            With typPricingQuantityBreak

                GetSQL_Insert_PricingQuantityBreak = " INSERT INTO [PricingQuantityBreak] " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= " ( " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= "  [PricingEffectiveDateID] " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", [QtyFrom] " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", [QtyTo] " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", [FixedValue] " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", [ValuePerUnit] " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= " ) " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= " VALUES " & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= " ( " & vbNewLine

                ' When _SQL_ReferenceID holds text, it is written unquoted in place of the numeric
                ' ID. It must therefore be a valid SQL expression in the batch that runs this
                ' insert, such as a reference to a parent row inserted earlier in the same script.
                If ._SQL_ReferenceID = "" Then
                    GetSQL_Insert_PricingQuantityBreak &= "  " & .PricingEffectiveDateID & vbNewLine
                Else
                    GetSQL_Insert_PricingQuantityBreak &= "  " & ._SQL_ReferenceID & vbNewLine
                End If

                ' Values are concatenated as text, each Decimal formatted with the invariant
                ' culture so the decimal separator is always a point.
                GetSQL_Insert_PricingQuantityBreak &= ", " & .QtyFrom.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", " & .QtyTo.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", " & .FixedValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= ", " & .ValuePerUnit.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                GetSQL_Insert_PricingQuantityBreak &= " ) " & vbNewLine

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates SQL Statement to update an existing record
    ''' </summary>
    ''' <param name="typPricingQuantityBreak">Object to save to database</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>SQL String</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSQL_Update_PricingQuantityBreak(ByVal typPricingQuantityBreak As cls_PricingQuantityBreak _
                                                      , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Update_PricingQuantityBreak = ""

        Try
            ' MAKE TYPING A LITTLE LESS PAINFUL!!
            With typPricingQuantityBreak
                ' This targets a single row by ID. Unlike the other builders, the statement ends
                ' without a trailing newline, so a caller joining statements must add the
                ' separator itself.
                GetSQL_Update_PricingQuantityBreak = " UPDATE [PricingQuantityBreak] "
                GetSQL_Update_PricingQuantityBreak &= " SET "
                GetSQL_Update_PricingQuantityBreak &= " [PricingEffectiveDateID] = " & .PricingEffectiveDateID & ", "
                GetSQL_Update_PricingQuantityBreak &= " [QtyFrom] = " & .QtyFrom.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_PricingQuantityBreak &= " [QtyTo] = " & .QtyTo.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_PricingQuantityBreak &= " [FixedValue] = " & .FixedValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", "
                GetSQL_Update_PricingQuantityBreak &= " [ValuePerUnit] = " & .ValuePerUnit.ToString(System.Globalization.CultureInfo.InvariantCulture) & " "
                GetSQL_Update_PricingQuantityBreak &= " WHERE "
                GetSQL_Update_PricingQuantityBreak &= " [ID] "
                GetSQL_Update_PricingQuantityBreak &= " = "
                GetSQL_Update_PricingQuantityBreak &= .ID
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Generates sql to delete a record from the database
    ''' </summary>
    ''' <param name="typPricingQuantityBreak">Object to delete from the database</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>SQL String</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSQL_Delete_PricingQuantityBreak(ByVal typPricingQuantityBreak As cls_PricingQuantityBreak _
                                                     , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Delete_PricingQuantityBreak = ""

        Try
            ' This removes one tier by its own ID. The overload taking a Long removes every tier
            ' of an effective date.
            GetSQL_Delete_PricingQuantityBreak = " DELETE [PricingQuantityBreak] "
            GetSQL_Delete_PricingQuantityBreak &= " WHERE "
            GetSQL_Delete_PricingQuantityBreak &= " [ID] = " & typPricingQuantityBreak.ID

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates sql to delete all records from database
    ''' </summary>
    ''' <param name="lEffectiveDateID">Id of pricing to be deleted</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>SQL String</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSQL_Delete_PricingQuantityBreak(ByVal lEffectiveDateID As Long _
                                                     , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Delete_PricingQuantityBreak = ""

        Try
            GetSQL_Delete_PricingQuantityBreak = " DELETE [PricingQuantityBreak] " & vbNewLine
            GetSQL_Delete_PricingQuantityBreak &= " WHERE " & vbNewLine
            GetSQL_Delete_PricingQuantityBreak &= " [PricingEffectiveDateID] = " & lEffectiveDateID & vbNewLine

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This removes the tiers under every effective date of one pricing header.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_PricingQuantityBreak(ByVal typPricing As cls_PricingHeader _
                                                     , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Delete_PricingQuantityBreak = ""

        Try
            With typPricing

                GetSQL_Delete_PricingQuantityBreak = " DELETE [PQB] " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= " FROM " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= "   [PricingHeader] AS [PH] " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= "   INNER JOIN " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= "   [PricingEffectiveDate] AS [PED] " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= "   ON PH.ID = PED.PricingHeaderID " & vbNewLine
                ' With the LEFT JOIN, an effective date with no tiers still matches, but its PQB
                ' columns are null, so DELETE [PQB] removes nothing for it.
                GetSQL_Delete_PricingQuantityBreak &= "   LEFT JOIN " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= "   [PricingQuantityBreak] AS [PQB] " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= "   ON PED.ID = PQB.PricingEffectiveDateID " & vbNewLine
                GetSQL_Delete_PricingQuantityBreak &= " WHERE " & vbNewLine
                ' A saved header is matched by ID across all its effective dates. An unsaved
                ' header (ID 0 or less) is matched by pricing code, the five table type and table
                ' ID pairs, and the effective date, so only tiers under that one date are removed.
                If .ID > 0 Then
                    GetSQL_Delete_PricingQuantityBreak &= " PH.[ID] " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " = " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= .ID & vbNewLine
                Else
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingCodeID] = " & .PricingCodeID & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableID_1] = " & .PricingTableID_1 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableID_2] = " & .PricingTableID_2 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableID_3] = " & .PricingTableID_3 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableID_4] = " & .PricingTableID_4 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " [PricingTableID_5] = " & .PricingTableID_5 & " " & vbNewLine
                    GetSQL_Delete_PricingQuantityBreak &= " AND " & vbNewLine
                    ' The date goes through Date2SQL so that the literal is in the form the
                    ' database object expects.
                    GetSQL_Delete_PricingQuantityBreak &= " [EffectiveDate] = " & typConnection.chlHandler.DatabaseObject.Date2SQL(.PricingEffectiveDate.EffectiveDate) & " " & vbNewLine
                End If

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates sql Statement based on passed in where clause variables
    ''' </summary>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <param name="sCondition">Optional parameter containing sql CONDITION for WHERE clause if required
    ''' </param>
    ''' <returns>SQL String</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSQL_PricingQuantityBreak(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_PricingQuantityBreak = ""

        Try

            ' The query is wrapped in a derived table so that a caller's condition can name [ID],
            ' [PricingEffectiveDateID] or the computed descriptions without a table alias. Only
            ' PQB.[ID] is selected, so [ID] outside refers to the tier.
            GetSQL_PricingQuantityBreak = "  SELECT * FROM ( " & vbNewLine
            GetSQL_PricingQuantityBreak &= " SELECT PQB.[ID] " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,PQB.[PricingEffectiveDateID] " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,PQB.[QtyFrom] " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,PQB.[QtyTo] " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,PQB.[FixedValue] " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,PQB.[ValuePerUnit] " & vbNewLine
            ' The maximum quantity and its type are repeated on every tier row so that
            ' Populate_PricingQuantityBreak can fill the _PED fields without a second query.
            GetSQL_PricingQuantityBreak &= "      ,PED.MaximumQty " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,PED.MaximumQtyTypeEnum  " & vbNewLine
            ' The language row is preferred. If no translation exists for the current language,
            ' ISNULL falls back to the base Param text.
            GetSQL_PricingQuantityBreak &= "      ,ISNULL(PMAXTYPE_ML.Code,PMAXTYPE.Code) AS MaximumQtyTypeCode " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,ISNULL(PMAXTYPE_ML.Description,PMAXTYPE.Description) AS MaximumQtyTypeDesc " & vbNewLine
            GetSQL_PricingQuantityBreak &= "      ,ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) AS MaximumQtyTypeText " & vbNewLine
            ' For type 0, the open-ended top tier is the one whose QtyTo is 2147483647
            ' (Int32.MaxValue). It shows the type text instead of that number.
            GetSQL_PricingQuantityBreak &= "      ,CASE WHEN PED.MaximumQtyTypeEnum =0 THEN  " & vbNewLine
            GetSQL_PricingQuantityBreak &= "			CASE WHEN PQB.QtyTo = 2147483647 THEN " & vbNewLine
            GetSQL_PricingQuantityBreak &= "				ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) " & vbNewLine
            GetSQL_PricingQuantityBreak &= "			ELSE " & vbNewLine
            ' Example: QtyTo 100 becomes "100.00" after the cast, then "100" after REPLACE; 12.5
            ' becomes "12.50" and stays that way.
            GetSQL_PricingQuantityBreak &= "				REPLACE(CONVERT(NVARCHAR(80),CAST([QtyTo] AS DECIMAL(18,2)),0) ,'.00','') " & vbNewLine
            GetSQL_PricingQuantityBreak &= "			END " & vbNewLine
            GetSQL_PricingQuantityBreak &= "       ELSE  " & vbNewLine
            ' For other types, the tier starting exactly at a positive MaximumQty shows the type
            ' text. A MaximumQty of zero never matches.
            GetSQL_PricingQuantityBreak &= "			CASE WHEN PQB.QtyFrom = PED.MaximumQty AND PED.MaximumQty > 0 THEN " & vbNewLine
            GetSQL_PricingQuantityBreak &= "				ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) " & vbNewLine
            GetSQL_PricingQuantityBreak &= "	        ELSE " & vbNewLine
            GetSQL_PricingQuantityBreak &= "				REPLACE(CONVERT(NVARCHAR(80),CAST([QtyTo] AS DECIMAL(18,2)),0) ,'.00','')	 " & vbNewLine
            GetSQL_PricingQuantityBreak &= "			END " & vbNewLine
            GetSQL_PricingQuantityBreak &= "       END AS QtyToDesc " & vbNewLine
            ' Example for type 0: a top tier from 500 shows "500+". For other types it shows "500"
            ' followed by a space and the type text.
            GetSQL_PricingQuantityBreak &= "      ,CASE WHEN PQB.QtyTo = 2147483647 THEN " & vbNewLine
            GetSQL_PricingQuantityBreak &= "            CASE WHEN PED.MaximumQtyTypeEnum =0 THEN  " & vbNewLine
            GetSQL_PricingQuantityBreak &= "                 REPLACE(CONVERT(NVARCHAR(80),CAST([QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') + '+' " & vbNewLine
            GetSQL_PricingQuantityBreak &= "            ELSE " & vbNewLine
            GetSQL_PricingQuantityBreak &= "                 REPLACE(CONVERT(NVARCHAR(80),CAST([QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') + ' ' + ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) " & vbNewLine
            GetSQL_PricingQuantityBreak &= "            END " & vbNewLine
            GetSQL_PricingQuantityBreak &= "       ELSE " & vbNewLine
            GetSQL_PricingQuantityBreak &= "            REPLACE(CONVERT(NVARCHAR(80),CAST([QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') " & vbNewLine
            GetSQL_PricingQuantityBreak &= "       END AS QtyFromDesc " & vbNewLine
            GetSQL_PricingQuantityBreak &= "  FROM [PricingQuantityBreak] PQB " & vbNewLine
            ' The INNER JOIN drops any tier whose effective date row is missing.
            GetSQL_PricingQuantityBreak &= "  INNER JOIN PricingEffectiveDate PED ON PED.ID = PQB.PricingEffectiveDateID   " & vbNewLine
            ' A type with no Param row gives nulls for the code, description and text columns, not
            ' a missing tier.
            GetSQL_PricingQuantityBreak &= "  LEFT JOIN Param PMAXTYPE ON PMAXTYPE.Param = 'PRICING_MAX_VALUE_TYPE'  " & vbNewLine
            GetSQL_PricingQuantityBreak &= "		AND PMAXTYPE.NumField1 = PED.MaximumQtyTypeEnum    " & vbNewLine
            GetSQL_PricingQuantityBreak &= "  LEFT JOIN Param_ML PMAXTYPE_ML ON PMAXTYPE_ML.ParamID = PMAXTYPE .ID  " & vbNewLine
            GetSQL_PricingQuantityBreak &= "		AND PMAXTYPE_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
            ' sCondition is appended after the derived table alias, so it must start with WHERE or
            ' ORDER BY, or be empty.
            GetSQL_PricingQuantityBreak &= " ) AS [PricingQuantityBreak] " & vbNewLine

            ' ADD WHERE CONDITION IF SUPPLIED
            GetSQL_PricingQuantityBreak &= sCondition

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns record(s) from database based on passed in unique integer ID
    ''' </summary>
    ''' <param name="lPricingQuantityBreakID">Unique Integer ID</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>Class object</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetPricingQuantityBreak(ByVal lPricingQuantityBreakID As Long _
                                 , ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingQuantityBreak

        ' Create empty class object
        GetPricingQuantityBreak = New cls_PricingQuantityBreak

        Try
            ' The ID lookup reuses the string overload. When no row has this ID, the result is an
            ' empty object.
            GetPricingQuantityBreak = GetPricingQuantityBreak(" WHERE [ID] = " & lPricingQuantityBreakID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Generates sql Statement based on passed in where clause variables
    ''' </summary>
    ''' <param name="sSearchClause">The search criteria for a specific entry in the Pricing Quantity Breaks Table</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>The populated the class object if a record is found
    ''' </returns>
    ''' <remarks></remarks>
    Friend Shared Function GetPricingQuantityBreak(ByVal sSearchClause As String _
                                 , ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingQuantityBreak

        ' Create empty class object
        GetPricingQuantityBreak = New cls_PricingQuantityBreak

        ' Only row 0 is read. If the condition matches several tiers, the rest are ignored.
        Try

            Dim sSQL As String = ""

            ' ASSIGN SQL STRING
            sSQL = GetSQL_PricingQuantityBreak(typConnection, sSearchClause)

            ' POPULATE THE CLASS OBJECT
            GetPricingQuantityBreak = Populate_PricingQuantityBreak(typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL), typConnection, 0)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns all quantity breaks of a pricing effective date, ordered by quantity from
    ''' </summary>
    ''' <param name="lPricingEffectiveDateID">The linking table to pull the records from</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>Array of class objects</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetPricingQuantityBreak_ByPricingEffectiveID(ByVal lPricingEffectiveDateID As Long _
                                 , ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingQuantityBreak()

        ' Create empty array
        Dim arrQtyBreak As cls_PricingQuantityBreak() = New cls_PricingQuantityBreak() {}

        Try
            Dim sSQL As String = ""
            Dim sWhereClause As String = ""

            ' CONDITIONAL STATEMENT
            sWhereClause = " WHERE PricingEffectiveDateID = " & lPricingEffectiveDateID
            ' Ordering by QtyFrom makes the returned array ascending by the start of each tier.
            sWhereClause &= " ORDER BY [QtyFrom] "

            ' ASSIGN SQL STRING
            sSQL = GetSQL_PricingQuantityBreak(typConnection, sWhereClause)

            Dim dtsDataset As DataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

            With typConnection.chlHandler.DatabaseObject
                ' TEST IF DATASET IS EMPTY DATASET
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case False
                        ' ADD A CLASS OBJECT FOR EACH ROW
                        For iRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                            ' The array grows by one element per row, so it keeps the query order.
                            ReDim Preserve arrQtyBreak(arrQtyBreak.Length)
                            arrQtyBreak(arrQtyBreak.Length - 1) = Populate_PricingQuantityBreak(dtsDataset, typConnection, iRow)
                        Next
                    ' An effective date with no tiers is also reported through Err_Handler, and an
                    ' empty array is returned.
                    Case True
                        ' HANDLE DATABASE ERROR
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                          , .GetErrorException _
                                                          , MsgBoxStyle.Critical)
                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return arrQtyBreak

    End Function

    ''' <summary>
    ''' Converts an array of quantity breaks to a list sorted by quantity from
    ''' </summary>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <param name="arQtyBreak">Array of pricing quantity breaks</param>
    ''' <returns>The sorted list</returns>
    ''' <remarks>Only the first break of each quantity from is kept</remarks>
    Public Shared Function ConvertArrayToSortedList(ByVal typConnection As DBStructure.clsConnectionVars _
                                                  , ByVal arQtyBreak As cls_PricingQuantityBreak()) As SortedList

        ' The keys are Decimal QtyFrom values, so the list iterates in ascending QtyFrom.
        ' SavePricingQantityBreak depends on that order.
        ConvertArrayToSortedList = New SortedList

        Try
            ' A Nothing array or a Nothing element throws and is caught, leaving the list with the
            ' entries added so far.
            For iLoop As Integer = 0 To arQtyBreak.Count - 1
                ' A second tier with the same QtyFrom is silently skipped, so the first one in
                ' array order wins.
                If Not ConvertArrayToSortedList.ContainsKey(arQtyBreak(iLoop).QtyFrom) Then
                    ConvertArrayToSortedList.Add(arQtyBreak(iLoop).QtyFrom, arQtyBreak(iLoop))
                End If
            Next

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the dataset of quantity breaks of a pricing effective date
    ''' </summary>
    ''' <param name="lEffectiveDateID">The linking table to pull the records from</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>The populated dataSet</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetPricingQuantityBreakDataset(ByVal lEffectiveDateID As Long _
                                                        , ByVal typConnection As DBStructure.clsConnectionVars) As DataSet

        GetPricingQuantityBreakDataset = New DataSet

        Try
            Dim sSQL As String = ""
            Dim sWhereClause As String = ""

            ' CONDITIONAL STATEMENT
            sWhereClause = " WHERE "
            sWhereClause &= " [PricingEffectiveDateID] = " & lEffectiveDateID
            sWhereClause &= " ORDER BY [QtyFrom] "

            ' ASSIGN SQL STRING
            sSQL = GetSQL_PricingQuantityBreak(typConnection, sWhereClause)

            ' An empty result is replaced below, so callers always receive a dataset with a table
            ' named "Table".
            GetPricingQuantityBreakDataset = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' USE AN EMPTY STRUCTURE IF NOTHING WAS RETURNED
            If typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(GetPricingQuantityBreakDataset) = True Then
                ' The replacement structure holds only ID, QtyFrom, FixedValue and ValuePerUnit.
                ' It has none of the QtyTo or description columns of the full query.
                GetPricingQuantityBreakDataset = InitialiseDataset(typConnection)
            End If

            Mod_Common.gcmlFunction.SetDefault(GetPricingQuantityBreakDataset, "")

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Adds the table style of the quantity breaks to the grid
    ''' </summary>
    ''' <param name="grdGrid">The grid to be styled</param>
    ''' <param name="typPricing">The current Pricing object</param>
    ''' <param name="bShowQtyTo">The bool value to determine whether the "To" of the Qty break will be shown</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <remarks></remarks>
    Friend Shared Sub SetTableStyle(ByVal grdGrid As ICSGrid.XtraDBGrid _
                                  , ByVal typPricing As cls_Pricing _
                                  , ByVal bShowQtyTo As Boolean _
                                  , ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            Dim tsStyle As New DataGridTableStyle
            Dim colQtyFrom As New DataGridTextBoxColumn
            Dim colFixedValue As New DataGridTextBoxColumn
            Dim colValuePerUnit As New DataGridTextBoxColumn
            Dim colID As New DataGridTextBoxColumn
            Dim colQtyTo As New DataGridTextBoxColumn
            ' Columns are narrowed to 80 when QtyTo is also shown, so the extra column fits in
            ' about the same width.
            Dim iWidth As Integer = 100

            If bShowQtyTo Then
                iWidth = 80
            End If

            ' A width of 0 is how columns are hidden here. The column stays in the style, so its
            ' value remains bound.
            Mod_Common.gcmlFunction.SetGridCol(colQtyFrom, "QtyFrom", "Qty From", iWidth, HorizontalAlignment.Right, "", 1)
            colQtyFrom.Format = typConnection.chlHandler.Language.Formats("Decimal")

            ' The Qty To column binds QtyToDesc, the text built in the query, so it can show the
            ' maximum type text instead of a number.
            Mod_Common.gcmlFunction.SetGridCol(colQtyTo, "QtyToDesc", "Qty To", iWidth, HorizontalAlignment.Right, "", 1)
            colQtyTo.Format = typConnection.chlHandler.Language.Formats("Decimal")

            ' HIDE THE FIXED VALUE IF NOT USED BY THE CODE
            Select Case typPricing.PricingCodeInfo.TextField1.Trim.ToUpper
                ' TextField1 of "NULL" or "%" marks a pricing code that has no fixed charge.
                Case "NULL", "%"
                    Mod_Common.gcmlFunction.SetGridCol(colFixedValue, "FixedValue", "Fixed", 0, HorizontalAlignment.Left, "", 1)
                Case Else
                    Mod_Common.gcmlFunction.SetGridCol(colFixedValue, "FixedValue", "Fixed", iWidth, HorizontalAlignment.Right, "", 1)
            End Select
            colFixedValue.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")

            ' HIDE THE VALUE PER UNIT IF NOT USED BY THE CODE
            Select Case typPricing.PricingCodeInfo.TextField2.Trim.ToUpper
                Case "NULL"
                    Mod_Common.gcmlFunction.SetGridCol(colValuePerUnit, "ValuePerUnit", "Unit Price", 0, HorizontalAlignment.Left, "", 1)
                Case Else
                    ' "%" turns the per-unit value into a percentage, so only the header changes.
                    ' The value and format are unchanged.
                    If typPricing.PricingCodeInfo.TextField2.Trim = "%" Then
                        Mod_Common.gcmlFunction.SetGridCol(colValuePerUnit, "ValuePerUnit", "Percentage", iWidth, HorizontalAlignment.Right, "", 1)
                    Else
                        Mod_Common.gcmlFunction.SetGridCol(colValuePerUnit, "ValuePerUnit", "Unit Price", iWidth, HorizontalAlignment.Right, "", 1)
                    End If
            End Select
            colValuePerUnit.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")

            ' ID is kept as a hidden, read-only column so that each grid row still carries the
            ' tier it came from.
            Mod_Common.gcmlFunction.SetGridCol(colID, "ID", "", 0, HorizontalAlignment.Left, "", 1)
            colID.ReadOnly = True

            With tsStyle
                ' "Table" must match the DataTable name, both the one from InitialiseDataset and
                ' the default name a filled DataSet uses, or the style is not applied.
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = False
                .GridColumnStyles.Add(colQtyFrom)
                ' Qty To is added only when requested. Column order in the grid follows the order
                ' of these Add calls.
                If bShowQtyTo Then
                    .GridColumnStyles.Add(colQtyTo)
                End If
                .GridColumnStyles.Add(colFixedValue)
                .GridColumnStyles.Add(colValuePerUnit)
                .GridColumnStyles.Add(colID)
            End With

            grdGrid.TableStyles.Add(tsStyle)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Populates the grid using the provided parameters
    ''' </summary>
    ''' <param name="grdQtyBreak"> The Pricing grid to be displayed</param>
    ''' <param name="lEffectiveDateID">The linking table to pull the record from</param>
    ''' <param name="typPricing">The current Pricing object</param>
    ''' <param name="bShowQtyTo">The bool value to determine whether the "To" of the Qty break will be shown</param>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <remarks></remarks>
    Friend Shared Sub SetGrid(ByRef grdQtyBreak As ICSGrid.XtraDBGrid _
                            , ByVal lEffectiveDateID As Long _
                            , ByVal typPricing As cls_Pricing _
                            , ByVal bShowQtyTo As Boolean _
                            , ByVal typConnection As DBStructure.clsConnectionVars)

        Try

            With grdQtyBreak

                ' IF NO CODE THEN CLEAR DATASOURCE
                If typPricing.Pricing.PricingCodeID = 0 Then
                    ' With no pricing code, there are no column titles to build, so the grid is
                    ' emptied and no query is run.
                    CType(grdQtyBreak, DevExpress.XtraGrid.GridControl).DataSource = Nothing
                    Exit Sub
                End If

                Dim sWhereClause As String = ""
                ' Amounts are always included. The flags below are then added to that starting
                ' value.
                Dim eGridContents As clsNewPricingCodeVariables.eGridContents = clsNewPricingCodeVariables.eGridContents.IncludeAmounts

                ' FORCE THE INCLUSION OF MAX VALUES
                eGridContents = CType(eGridContents + 8192, clsNewPricingCodeVariables.eGridContents)


                ' FORCE THE DISPLAY OF QUANTITY TO? IF 
                '   APPROPRIATE
                If bShowQtyTo Then
                    ' Or leaves the other flags already set in eGridContents unchanged.
                    eGridContents = eGridContents Or clsNewPricingCodeVariables.eGridContents.IncludeQtyToDisplay
                End If

                ' CONDITIONAL STATEMENT
                sWhereClause = " WHERE "
                sWhereClause &= " [PricingEffectiveDateID] = " & lEffectiveDateID
                sWhereClause &= " ORDER BY [QtyFrom] "

                ' REQUEST PRICING CODE INFORMATION TO ENABLE 
                '   TO POPULATE COLUMN INFO WITH CODE TITLES
                Dim typPricingCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(typPricing.Pricing.PricingCodeID _
                                                                    , typConnection.chlHandler _
                                                                    , typConnection.prmParameters _
                                                                    , False _
                                                                    )

                ' ASSIGN GRID PROPERTIES
                .SQL_Statement = GetSQL_PricingQuantityBreak(typConnection, sWhereClause)
                ' Column titles come from the pricing code, so the same tier query is labelled per
                ' code.
                .GridColumnInfo = typPricingCode.GetGridColumnInfo(enumPricingTableType.None, eGridContents, 50)
                ' Auto fill is switched off so the grid keeps the column info from the pricing
                ' code instead of deriving columns from the query.
                .AutoFillGridColumnInfo = False
                .ParamName = ""
                ' SQL_Statement and GridColumnInfo must be set before InitialiseGrid and
                ' RefreshData, which use them.
                .InitialiseGrid("TestGrid", typConnection.dbcConnector, typConnection.chlHandler)
                .RefreshData(False)

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Initialises dataset to be used when loading new pricing
    ''' </summary>
    ''' <param name="typConnection">DB Connection Variables</param>
    ''' <returns>The populated dataSet</returns>
    ''' <remarks></remarks>
    Friend Shared Function InitialiseDataset(ByVal typConnection As DBStructure.clsConnectionVars) As DataSet

        ' This builds an empty, schema-only table for new pricing. It has no Try block, unlike the
        ' other routines.
        Dim dsDataSet As New DataSet

        ' CREATE DATASET "TABLE" TO HOLD VALUES FROM SINGLE RECORD
        dsDataSet.Tables.Add(New DataTable("Table"))

        With dsDataSet.Tables(0).Columns

            .Add(New DataColumn("ID", GetType(Long)))
            ' These columns are Double, while loaded tiers are read as Decimal, so code working on
            ' both must allow for either type.
            .Add(New DataColumn("QtyFrom", GetType(Double)))
            .Add(New DataColumn("FixedValue", GetType(Double)))
            .Add(New DataColumn("ValuePerUnit", GetType(Double)))

        End With
        Return dsDataSet

    End Function

End Class
End Namespace
