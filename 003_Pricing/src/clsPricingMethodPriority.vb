' Maps PricingMethodPriority rows between the database and cls_PricingMethodPriority objects. It
' builds the SQL text for reads, inserts, updates and deletes and runs it through the connector
' carried in clsConnectionVars. Reads join the base table to its _ML table for the current
' language, so Code and Description come back translated wherever a translation row exists;
' Populate_PricingMethodPriority then copies one chosen row into a new object. Writes depend on
' the language: in the default language the base row holds Code and Description, otherwise only
' language-independent columns go to the base row and clsPricingMethodPriority_ML inserts or
' updates the translation row. Each method catches its own exceptions and reports them through
' chlHandler.Err_Handler, so a failure reaches the caller as a return value such as False, an
' empty string or a blank object rather than as an exception.
Imports DBStructure.clsCommonFunctions


Namespace Pricing
''' <summary>
''' Shared helpers for the base PricingMethodPriority table; the class keeps no state, and each call
''' works only from its arguments and typConnection.
''' </summary>
Friend Class clsPricingMethodPriority

    ''' <summary>
    ''' Populate the PricingMethodPriority.
    ''' </summary>
    Friend Shared Function Populate_PricingMethodPriority(ByVal dtsDataset As System.Data.DataSet, _
                                            ByVal typConnection As DBStructure.clsConnectionVars, _
                                            Optional ByVal lRow As Long = 0) As cls_PricingMethodPriority

        ' The object is created before any checks, so an empty dataset, an error result or an
        ' exception returns this blank object with default field values instead of Nothing.
        Dim objPricingMethodPriority As New cls_PricingMethodPriority

        Try

            Dim drwRows As DataRow

            ' DatasetIsEmpty gives a three-way result: True leaves the object blank, False fills
            ' it from row lRow of the first table, and Error reports the connector's stored
            ' exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False

                    ' lRow is not range-checked here; an index past the last row throws, and the
                    ' Catch below reports it and returns the still-blank object.
                    drwRows = dtsDataset.Tables(0).Rows(lRow)

                    ' ID and Priority are assigned straight from the column by implicit
                    ' conversion, whereas the DataTable overload passes them through Val.
                    objPricingMethodPriority.ID = drwRows.Item("ID")
                    objPricingMethodPriority.Code = drwRows.Item("Code").ToString()
                    objPricingMethodPriority.Description = drwRows.Item("Description").ToString()
                    objPricingMethodPriority.Priority = drwRows.Item("Priority")
                    ' Val on the text form turns a DBNull or empty value into 0 rather than
                    ' throwing; for example a stored Active of 1 gives 1, and a null gives 0.
                    objPricingMethodPriority.Active = Val(drwRows.Item("Active").ToString())
                    ' A null LastUpdated leaves the property at its default instead of failing the
                    ' conversion.
                    If IsDBNull(drwRows.Item("LastUpdated")) = False Then objPricingMethodPriority.LastUpdated = drwRows.Item("LastUpdated")
                    ' The UserID read back is the one stored on the row, which the write methods
                    ' below fill from different sources.
                    objPricingMethodPriority.UserID = Val(drwRows.Item("UserID").ToString())

                    objPricingMethodPriority.EnumID = Val(drwRows.Item("EnumID").ToString())

                    drwRows = Nothing

                Case DBConnector.TrueFalseErrorType.Error

                    ' The error is reported, but the blank object is still returned to the caller.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return objPricingMethodPriority

    End Function

    ''' <summary>
    ''' Populate the PricingMethodPriority.
    ''' </summary>
    Friend Shared Function Populate_PricingMethodPriority(ByVal dtbDataTable As System.Data.DataTable, _
                                                ByVal typConnection As DBStructure.clsConnectionVars, _
                                                Optional ByVal lRow As Long = 0) As cls_PricingMethodPriority

        ' Same blank-object default as the DataSet overload.
        Dim objPricingMethodPriority As New cls_PricingMethodPriority

        Try

            Dim drwRows As DataRow

            ' Exit Try skips the copying, so a missing table returns the blank object without any
            ' error being reported.
            If IsNothing(dtbDataTable) Then Exit Try
            ' The row index is checked first; for example, a two-row table with lRow = 2 returns
            ' the blank object silently.
            If lRow >= dtbDataTable.Rows.Count Then Exit Try

            drwRows = dtbDataTable.Rows(lRow)

            ' Val here means a null ID or Priority becomes 0 instead of raising a conversion
            ' error.
            objPricingMethodPriority.ID = Val(drwRows.Item("ID").ToString())
            objPricingMethodPriority.Code = drwRows.Item("Code").ToString()
            objPricingMethodPriority.Description = drwRows.Item("Description").ToString()
            objPricingMethodPriority.Priority = Val(drwRows.Item("Priority").ToString())
            objPricingMethodPriority.Active = Val(drwRows.Item("Active").ToString())
            If IsDBNull(drwRows.Item("LastUpdated")) = False Then objPricingMethodPriority.LastUpdated = drwRows.Item("LastUpdated")
            objPricingMethodPriority.UserID = Val(drwRows.Item("UserID").ToString())

            objPricingMethodPriority.EnumID = Val(drwRows.Item("EnumID").ToString())

            drwRows = Nothing

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

        End Try

        Return objPricingMethodPriority

    End Function

    ''' <summary>
    ''' Update the PricingMethodPriority in the database.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function UpdatePricingMethodPriority(ByVal typPricingMethodPriority As cls_PricingMethodPriority, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        ' Starts False so that any exit through the Catch returns False.
        UpdatePricingMethodPriority = False

        Try


            Dim sSQL As String = ""

            ' On the normal path, the transaction opened here is ended by the CommitTransaction or
            ' RollbackTransaction call below.
            typConnection.dbcConnector.BeginTransaction()

            ' In the default language the base row stores Code and Description itself, so the full
            ' update is used; in any other language only language-independent columns are written,
            ' so the default-language text in the base row is kept.
            If typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_PricingMethodPriority(typPricingMethodPriority, typConnection)
            Else
                sSQL = GetSQL_Update_PricingMethodPriority_NonML(typPricingMethodPriority, typConnection)
            End If
            ' Runs the chosen statement inside the transaction opened above; its success flag
            ' gates every later step.
            UpdatePricingMethodPriority = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Update ML table
            If UpdatePricingMethodPriority = True AndAlso typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Runs only when the base update succeeded and the language is not the default;
                ' the translation row for the current language is inserted or updated, and its
                ' result decides whether the transaction is committed.
                UpdatePricingMethodPriority = clsPricingMethodPriority_ML.Update_PricingMethodPriority_ML(typPricingMethodPriority, typConnection)
            End If


            If UpdatePricingMethodPriority = True Then

                ' The commit result replaces the flag, so a failed commit also leads to the
                ' rollback and report below.
                UpdatePricingMethodPriority = typConnection.dbcConnector.CommitTransaction()

            End If

            If UpdatePricingMethodPriority = False Then

                ' A False from the base update, the translation write or the commit undoes the
                ' whole transaction, and the connector's last error is reported.
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Insert the PricingMethodPriority into the database.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function InsertPricingMethodPriority(ByVal typPricingMethodPriority As cls_PricingMethodPriority, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        ' The insert runs with ExecSQL outside any transaction and writes only the base row; no
        ' translation row is created here.
        InsertPricingMethodPriority = False

        Try


            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PricingMethodPriority(typPricingMethodPriority, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then

                InsertPricingMethodPriority = True

            Else

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' True only when ExecSQL reported success.
        Return InsertPricingMethodPriority

    End Function

    ''' <summary>
    ''' Returns the SQL to insert a PricingMethodPriority.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Insert_PricingMethodPriority(ByVal typPricingMethodPriority As cls_PricingMethodPriority, _
                                                            ByVal typConnection As DBStructure.clsConnectionVars) As String

        ' An empty string is returned if building the text throws.
        GetSQL_Insert_PricingMethodPriority = ""

        Try

            Dim typData As cls_PricingMethodPriority = typPricingMethodPriority

            ' ID is not among the listed columns, so the new row's ID is left to the database.
            GetSQL_Insert_PricingMethodPriority = " INSERT INTO [PricingMethodPriority] "
            GetSQL_Insert_PricingMethodPriority &= " ( "
            GetSQL_Insert_PricingMethodPriority &= "  [Code] "
            GetSQL_Insert_PricingMethodPriority &= ", [Description] "
            GetSQL_Insert_PricingMethodPriority &= ", [Priority] "
            GetSQL_Insert_PricingMethodPriority &= ", [Active] "
            GetSQL_Insert_PricingMethodPriority &= ", [LastUpdated] "
            GetSQL_Insert_PricingMethodPriority &= ", [UserID] "
            GetSQL_Insert_PricingMethodPriority &= ", [EnumID] "
            GetSQL_Insert_PricingMethodPriority &= " ) "
            GetSQL_Insert_PricingMethodPriority &= " VALUES "
            GetSQL_Insert_PricingMethodPriority &= " ( "
            ' Text values go through Str2SQL, while numeric ones are concatenated as they are; for
            ' example Priority 3 and Active 1 append ", 3" and ", 1".
            GetSQL_Insert_PricingMethodPriority &= "  " & typConnection.dbcConnector.Str2SQL(typData.Code)
            GetSQL_Insert_PricingMethodPriority &= ", " & typConnection.dbcConnector.Str2SQL(typData.Description)
            GetSQL_Insert_PricingMethodPriority &= ", " & typData.Priority
            GetSQL_Insert_PricingMethodPriority &= ", " & typData.Active
            ' LastUpdated is stamped with the server's getdate(), not the object's LastUpdated
            ' value.
            GetSQL_Insert_PricingMethodPriority &= ", getdate() "
            ' UserID comes from the handler's current user, not from the object's UserID property.
            GetSQL_Insert_PricingMethodPriority &= ", " & typConnection.chlHandler.UserID
            GetSQL_Insert_PricingMethodPriority &= ", " & typData.EnumID
            GetSQL_Insert_PricingMethodPriority &= " ) "

            typData = Nothing

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns the SQL to update a PricingMethodPriority.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Update_PricingMethodPriority(ByVal typPricingMethodPriority As cls_PricingMethodPriority, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As String

        GetSQL_Update_PricingMethodPriority = ""

        Try

            Dim typData As cls_PricingMethodPriority = typPricingMethodPriority

            ' Rewrites every editable column, Code and Description included, so it matches the
            ' default-language case where the base row holds that text.
            GetSQL_Update_PricingMethodPriority = " UPDATE [PricingMethodPriority] "
            GetSQL_Update_PricingMethodPriority &= " SET "
            GetSQL_Update_PricingMethodPriority &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(typData.Code)
            GetSQL_Update_PricingMethodPriority &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typData.Description)
            GetSQL_Update_PricingMethodPriority &= ", [Priority] = " & typData.Priority
            GetSQL_Update_PricingMethodPriority &= ", [Active] = " & typData.Active
            GetSQL_Update_PricingMethodPriority &= ", [LastUpdated] = getdate() "
            ' As in the insert, the handler's current user is recorded.
            GetSQL_Update_PricingMethodPriority &= ", [UserID] = " & typConnection.chlHandler.UserID
            GetSQL_Update_PricingMethodPriority &= ", [EnumID] = " & typData.EnumID
            GetSQL_Update_PricingMethodPriority &= " WHERE "
            GetSQL_Update_PricingMethodPriority &= " [ID] "
            GetSQL_Update_PricingMethodPriority &= " = "
            ' The row is chosen by ID alone; for example ID 12 ends the statement with "WHERE [ID]
            ' = 12".
            GetSQL_Update_PricingMethodPriority &= typData.ID

            typData = Nothing

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns the SQL to update the language independent fields of a PricingMethodPriority.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Update_PricingMethodPriority_NonML(ByVal typPricingMethodPriority As cls_PricingMethodPriority, _
                                                            ByVal typConnection As DBStructure.clsConnectionVars) As String

        GetSQL_Update_PricingMethodPriority_NonML = ""

        Try

            Dim typData As cls_PricingMethodPriority = typPricingMethodPriority

            ' Leaves Code, Description and EnumID untouched, since in a non-default language the
            ' text is written to the _ML table instead.
            GetSQL_Update_PricingMethodPriority_NonML = " UPDATE [PricingMethodPriority] "
            GetSQL_Update_PricingMethodPriority_NonML &= " SET "
            GetSQL_Update_PricingMethodPriority_NonML &= "  [Priority] = " & typData.Priority
            GetSQL_Update_PricingMethodPriority_NonML &= ", [Active] = " & typData.Active
            GetSQL_Update_PricingMethodPriority_NonML &= ", [LastUpdated] = getdate() "
            ' Unlike the full update, UserID is taken from the object's own UserID property, not
            ' from chlHandler.UserID.
            GetSQL_Update_PricingMethodPriority_NonML &= ", [UserID] = " & typData.UserID
            GetSQL_Update_PricingMethodPriority_NonML &= " WHERE "
            GetSQL_Update_PricingMethodPriority_NonML &= " [ID] "
            GetSQL_Update_PricingMethodPriority_NonML &= " = "
            GetSQL_Update_PricingMethodPriority_NonML &= typData.ID

            typData = Nothing

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' This function returns the SQL to delete the PricingMethodPriority
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Delete_PricingMethodPriority(ByVal typPricingMethodPriority As cls_PricingMethodPriority, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As String

        GetSQL_Delete_PricingMethodPriority = ""

        Try

            ' Removes only the base row by ID; translation rows are not included, and
            ' GetSQL_Delete_PricingMethodPriority_ML builds that statement.
            GetSQL_Delete_PricingMethodPriority = " DELETE [PricingMethodPriority] "
            GetSQL_Delete_PricingMethodPriority &= " WHERE "
            GetSQL_Delete_PricingMethodPriority &= " [ID] = " & typPricingMethodPriority.ID

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' This function returns the sql query for the PricingMethodPriority 
    ''' </summary>
    ''' <returns>sSQL</returns>
    Friend Shared Function GetSQL_PricingMethodPriority(ByVal typConnection As DBStructure.clsConnectionVars, _
                                       Optional ByVal sCondition As String = "") As String

        GetSQL_PricingMethodPriority = ""

        Try

            ' The query is wrapped in a derived table aliased [PricingMethodPriority], so
            ' sCondition, appended after it, can filter and sort on output names such as [Code]
            ' and [Priority] without table prefixes.
            GetSQL_PricingMethodPriority = " SELECT "
            GetSQL_PricingMethodPriority &= " * "
            GetSQL_PricingMethodPriority &= " FROM "
            GetSQL_PricingMethodPriority &= " ( "

            GetSQL_PricingMethodPriority &= " SELECT "
            GetSQL_PricingMethodPriority &= "  PL.[ID] "
            ' When no translation exists for the current language, the join leaves PL_ML.ID null
            ' and the base Code is used; otherwise the translated Code is used. For example, with
            ' language 2 and a matching _ML row, that row's Code replaces the base value.
            GetSQL_PricingMethodPriority &= ", CASE WHEN PL_ML.ID IS NULL THEN "
            GetSQL_PricingMethodPriority &= "       PL.[Code] "
            GetSQL_PricingMethodPriority &= "  ELSE "
            GetSQL_PricingMethodPriority &= "       PL_ML.[Code] "
            GetSQL_PricingMethodPriority &= "  END AS [Code] "
            ' Description follows the same rule as Code, so both fields always come from the same
            ' source row.
            GetSQL_PricingMethodPriority &= ", CASE WHEN PL_ML.ID IS NULL THEN "
            GetSQL_PricingMethodPriority &= "       PL.[Description] "
            GetSQL_PricingMethodPriority &= "  ELSE "
            GetSQL_PricingMethodPriority &= "       PL_ML.[Description] "
            GetSQL_PricingMethodPriority &= "  END AS [Description] "
            GetSQL_PricingMethodPriority &= ", [Priority] "
            GetSQL_PricingMethodPriority &= ", PL.[Active] "
            GetSQL_PricingMethodPriority &= ", PL.[LastUpdated] "
            GetSQL_PricingMethodPriority &= ", PL.[UserID] "
            GetSQL_PricingMethodPriority &= ", PL.[EnumID] "
            GetSQL_PricingMethodPriority &= " FROM [PricingMethodPriority] PL "
            ' The language test sits in the ON clause rather than a WHERE, so base rows without a
            ' translation are still returned instead of being dropped.
            GetSQL_PricingMethodPriority &= "  LEFT JOIN [PricingMethodPriority_ML] PL_ML ON (PL.ID = PL_ML.PricingMethodPriorityID AND PL_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            GetSQL_PricingMethodPriority &= " ) AS [PricingMethodPriority] "

            ' sCondition is appended verbatim, so it must start with its own keyword such as WHERE
            ' or ORDER BY; the default empty string returns every row in no set order.
            GetSQL_PricingMethodPriority &= sCondition

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Populates and returns existing PricingMethodPriority.
    ''' </summary>
    ''' <param name="lPricingMethodPriorityID"></param>
    Friend Shared Function GetPricingMethodPriority(ByVal lPricingMethodPriorityID As Long, _
                                                    ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingMethodPriority

        GetPricingMethodPriority = New cls_PricingMethodPriority

        Try

            ' The ID becomes a WHERE clause and the string overload runs the query; an ID with no
            ' matching row yields a blank object, because Populate copies nothing from an empty
            ' result.
            GetPricingMethodPriority = GetPricingMethodPriority(" WHERE [ID] = " & lPricingMethodPriorityID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Populates and returns an array of PricingMethodPrioritys.
    ''' </summary>
    ''' <param name="dtvDataview"></param>
    Friend Shared Function GetPricingMethodPrioritys(ByVal dtvDataview As System.Data.DataView, _
                                            ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingMethodPriority()

        ' Starts as an empty array, so a view with no rows returns zero elements rather than
        ' Nothing.
        GetPricingMethodPrioritys = New cls_PricingMethodPriority() {}

        Try

            ' The loop count comes from the view, and row iCount is read by position from
            ' dtvDataview.Table, the view's underlying DataTable.
            For iCount As Integer = 0 To dtvDataview.Count - 1

                ' The array grows by one slot per row with ReDim Preserve, keeping the objects
                ' already stored.
                ReDim Preserve GetPricingMethodPrioritys(iCount)
                GetPricingMethodPrioritys.SetValue(Populate_PricingMethodPriority(dtvDataview.Table, typConnection, iCount), iCount)

            Next

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Populates and returns an array of PricingMethodPrioritys.
    ''' </summary>
    Friend Shared Function GetPricingMethodPrioritys(ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingMethodPriority()

        ' An empty array is returned when the query finds no rows or fails.
        GetPricingMethodPrioritys = New cls_PricingMethodPriority() {}

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            Dim sCondition As String = ""
            ' Negative priorities are left out and rows come back in ascending Priority order, so
            ' index 0 holds the lowest non-negative Priority; for example priorities -1, 2, 0
            ' return as 0, 2.
            sCondition &= " Where Priority >= 0 "
            sCondition &= " ORDER BY [Priority] "

            sSQL = GetSQL_PricingMethodPriority(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False

                    For iCount As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1

                        ReDim Preserve GetPricingMethodPrioritys(iCount)
                        ' Passing the whole dataset with iCount makes Populate read row iCount of
                        ' its first table.
                        GetPricingMethodPrioritys.SetValue(Populate_PricingMethodPriority(dtsDataset, typConnection, iCount), iCount)

                    Next

                Case DBConnector.TrueFalseErrorType.Error

                    ' A query error is reported, and the array stays empty.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Populates and returns an PricingMethodPriority.
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    Friend Shared Function GetPricingMethodPriority(ByVal sSearchClause As String, _
                                        ByVal typConnection As DBStructure.clsConnectionVars) As cls_PricingMethodPriority

        GetPricingMethodPriority = New cls_PricingMethodPriority

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_PricingMethodPriority(typConnection, sSearchClause)

            ' Only the first row is copied, since lRow defaults to 0; if the clause matches
            ' several rows, the rest are ignored.
            GetPricingMethodPriority = Populate_PricingMethodPriority(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Populates and returns the PricingMethodPrioritys.
    ''' </summary>
    Friend Shared Function GetPricingMethodPriority(ByVal typConnection As DBStructure.clsConnectionVars) As DataView

        GetPricingMethodPriority = Nothing

        Try
            Dim sSQL As String = ""

            ' Unlike the array overload, this returns every row, negative priorities included,
            ' sorted by Priority.
            sSQL = GetSQL_PricingMethodPriority(typConnection, " ORDER BY [Priority] ")

            ' If an exception occurs, the result stays Nothing rather than an empty view.
            GetPricingMethodPriority = typConnection.dbcConnector.GetDataView(sSQL)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Saves PricingMethodPrioritys into the database.
    ''' </summary>
    ''' <param name="typPricingMethodPrioritys"></param>
    Friend Shared Function SavePricingMethodPrioritys(ByVal typPricingMethodPrioritys() As cls_PricingMethodPriority, _
                                            ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        ' Stays False for an empty array, because no SQL is built and CompleteTransaction is never
        ' called.
        SavePricingMethodPrioritys = False

        Try
            Dim sSQL As String = ""

            ' Set the SQL for each priority.
            For iCount As Integer = 0 To typPricingMethodPrioritys.Length - 1

                ' An ID above 0 marks an existing row to update, while 0 or below inserts; for
                ' example IDs 5 and 0 yield an UPDATE ending "WHERE [ID] = 5" followed by an
                ' INSERT, joined by newlines.
                If typPricingMethodPrioritys(iCount).ID > 0 Then
                    ' Uses the full update, which writes Code and Description into the base row
                    ' whatever the current language is.
                    sSQL &= GetSQL_Update_PricingMethodPriority(typPricingMethodPrioritys(iCount), typConnection) & vbNewLine
                Else
                    sSQL &= GetSQL_Insert_PricingMethodPriority(typPricingMethodPrioritys(iCount), typConnection) & vbNewLine
                End If

            Next

            If sSQL <> "" Then
                ' The combined statements are passed as one batch to CompleteTransaction, whose
                ' result becomes the return value.
                SavePricingMethodPrioritys = CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class

''' <summary>
''' Builds and runs SQL for the per-language translation rows in PricingMethodPriority_ML, keyed by
''' PricingMethodPriorityID and LanguageID; the insert and update take the language from the
''' handler's CurrentLanguageID.
''' </summary>
Public Class clsPricingMethodPriority_ML


    ''' <summary>
    ''' Returns the SQL to insert a PricingMethodPriority_ML.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Insert_PricingMethodPriority_ML(ByVal typPricingMethodPriority As cls_PricingMethodPriority,
                                                            ByVal typConnection As DBStructure.clsConnectionVars) As String

        GetSQL_Insert_PricingMethodPriority_ML = ""

        Try

            Dim typData As cls_PricingMethodPriority = typPricingMethodPriority

            GetSQL_Insert_PricingMethodPriority_ML = " INSERT INTO [PricingMethodPriority_ML] "
            GetSQL_Insert_PricingMethodPriority_ML &= " ( "
            GetSQL_Insert_PricingMethodPriority_ML &= "  [Code] "
            GetSQL_Insert_PricingMethodPriority_ML &= ", [Description] "
            GetSQL_Insert_PricingMethodPriority_ML &= ", [PricingMethodPriorityID] "
            GetSQL_Insert_PricingMethodPriority_ML &= ", [LanguageID] "
            GetSQL_Insert_PricingMethodPriority_ML &= " ) "
            GetSQL_Insert_PricingMethodPriority_ML &= " VALUES "
            GetSQL_Insert_PricingMethodPriority_ML &= " ( "
            GetSQL_Insert_PricingMethodPriority_ML &= "  " & typConnection.dbcConnector.Str2SQL(typData.Code)
            GetSQL_Insert_PricingMethodPriority_ML &= ", " & typConnection.dbcConnector.Str2SQL(typData.Description)
            ' The translation row links to the base row through this ID, so the object must
            ' already carry the base row's ID.
            GetSQL_Insert_PricingMethodPriority_ML &= ", " & typData.ID
            GetSQL_Insert_PricingMethodPriority_ML &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_Insert_PricingMethodPriority_ML &= " ) "

            typData = Nothing

        Catch Ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns the SQL to update a PricingMethodPriority_ML.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Update_PricingMethodPriority_ML(ByVal typPricingMethodPriority As cls_PricingMethodPriority,
                                                            ByVal typConnection As DBStructure.clsConnectionVars) As String

        GetSQL_Update_PricingMethodPriority_ML = ""

        Try

            Dim typData As cls_PricingMethodPriority = typPricingMethodPriority

            ' An empty Code or Description is reported, and the method returns an empty string
            ' instead of an UPDATE, so this statement never blanks a translation.
            If typData.Code = "" Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                Return GetSQL_Update_PricingMethodPriority_ML
            End If
            If typData.Description = "" Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                Return GetSQL_Update_PricingMethodPriority_ML
            End If

            GetSQL_Update_PricingMethodPriority_ML = " UPDATE [PricingMethodPriority_ML] "
            GetSQL_Update_PricingMethodPriority_ML &= " SET "
            GetSQL_Update_PricingMethodPriority_ML &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(typData.Code)
            GetSQL_Update_PricingMethodPriority_ML &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typData.Description)
            GetSQL_Update_PricingMethodPriority_ML &= " WHERE "
            GetSQL_Update_PricingMethodPriority_ML &= " [PricingMethodPriorityID] "
            GetSQL_Update_PricingMethodPriority_ML &= " = "
            GetSQL_Update_PricingMethodPriority_ML &= typData.ID
            ' Both keys are needed; without the LanguageID test, every language's translation of
            ' this ID would be overwritten.
            GetSQL_Update_PricingMethodPriority_ML &= " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            typData = Nothing

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This function returns the SQL to delete the PricingMethodPriority_ML.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    Friend Shared Function GetSQL_Delete_PricingMethodPriority_ML(ByVal typPricingMethodPriority As cls_PricingMethodPriority,
                                                            ByVal typConnection As DBStructure.clsConnectionVars) As String

        GetSQL_Delete_PricingMethodPriority_ML = ""

        Try

            GetSQL_Delete_PricingMethodPriority_ML = " DELETE [PricingMethodPriority_ML] "
            GetSQL_Delete_PricingMethodPriority_ML &= " WHERE "
            ' There is no LanguageID filter, so every translation of the given ID is removed in
            ' one statement.
            GetSQL_Delete_PricingMethodPriority_ML &= " [PricingMethodPriorityID] = " & typPricingMethodPriority.ID

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' This function returns the sql query for the PricingMethodPriority_ML 
    ''' </summary>
    ''' <returns>sSQL</returns>
    Friend Shared Function GetSQL_PricingMethodPriority_ML(ByVal typConnection As DBStructure.clsConnectionVars,
                                       Optional ByVal sCondition As String = "") As String

        GetSQL_PricingMethodPriority_ML = ""

        Try

            GetSQL_PricingMethodPriority_ML = " SELECT "
            GetSQL_PricingMethodPriority_ML &= "  [ID] "
            GetSQL_PricingMethodPriority_ML &= ", [Code] "
            GetSQL_PricingMethodPriority_ML &= ", [Description] "
            GetSQL_PricingMethodPriority_ML &= ", [PricingMethodPriorityID] "
            GetSQL_PricingMethodPriority_ML &= ", [LanguageID] "
            GetSQL_PricingMethodPriority_ML &= " FROM [PricingMethodPriority_ML] "

            ' The condition is appended as given, for example the WHERE that
            ' IsExist_PricingMethodPriority_ML builds.
            GetSQL_PricingMethodPriority_ML &= sCondition

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Updates the selected PricingMethodPriority_ML.
    ''' </summary>
    ''' <param name="typPricingMethodPriority"></param>
    ''' <returns>True/False</returns>
    Friend Shared Function Update_PricingMethodPriority_ML(ByVal typPricingMethodPriority As cls_PricingMethodPriority,
                                            ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Update_PricingMethodPriority_ML = False

        Try

            Dim sSQL As String = ""

            ' Chooses update or insert by checking for a translation in the current language; for
            ' example with ID 7 and language 3, the update is used only if a row for ID 7 and
            ' language 3 already exists.
            If IsExist_PricingMethodPriority_ML(typPricingMethodPriority.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then

                sSQL = GetSQL_Update_PricingMethodPriority_ML(typPricingMethodPriority, typConnection)

            Else

                sSQL = GetSQL_Insert_PricingMethodPriority_ML(typPricingMethodPriority, typConnection)

            End If

            ' Uses ExecTransaction, like the base update; UpdatePricingMethodPriority calls this
            ' method between its BeginTransaction and its commit or rollback.
            If typConnection.dbcConnector.ExecTransaction(sSQL) = True Then

                Update_PricingMethodPriority_ML = True

            Else

                ' A failure is reported here, and the caller also reports it when it rolls back.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


    ''' <summary>
    ''' This function returns TRUE if the PricingMethodPriority_ML exists on database.
    ''' </summary>
    ''' <param name="lPricingMethodPriorityID"></param>
    ''' <param name="iLanguageID"></param>
    Friend Shared Function IsExist_PricingMethodPriority_ML(ByVal lPricingMethodPriorityID As Long, ByVal iLanguageID As Integer,
                                           ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        IsExist_PricingMethodPriority_ML = False

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            Dim sCondition As String = ""
            ' Both the ID and the language are matched, so a translation in another language does
            ' not count as existing.
            sCondition = " WHERE [PricingMethodPriorityID] = " & lPricingMethodPriorityID
            sCondition &= " AND [LanguageID] = " & iLanguageID

            sSQL = GetSQL_PricingMethodPriority_ML(typConnection, sCondition)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The empty test is read as existence: a non-empty result (False) means the row
            ' exists. A query error is reported and counted as not existing, which sends
            ' Update_PricingMethodPriority_ML down the insert path.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    IsExist_PricingMethodPriority_ML = False

                Case DBConnector.TrueFalseErrorType.False
                    IsExist_PricingMethodPriority_ML = True

                Case DBConnector.TrueFalseErrorType.True
                    IsExist_PricingMethodPriority_ML = False

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


End Class
End Namespace
