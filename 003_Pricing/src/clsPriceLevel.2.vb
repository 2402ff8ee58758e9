' Reads, builds and saves price-level records as SQL text, using the connection's connector to run
' it and its handler to report errors. All reads go through GetSQL_PriceLevel, which joins the
' translation table for the current language, and the Populate_PriceLevel overloads turn the
' returned rows into cls_PriceLevel objects. Writes pick one of two UPDATE statements depending on
' whether the current language is the default, and they insert any record whose ID is not
' positive. Each method catches its own exceptions, passes them to the handler and returns
' whatever it holds at that point instead of throwing.
Namespace Pricing
Public Class clsPriceLevel

#Region "Globals"

    ''' <summary>
    ''' Maps row lRow of the dataset's first table onto a new cls_PriceLevel. Values are assigned
    ''' straight from the row without conversion, so a DBNull in any column other than LastUpdated,
    ''' or an lRow past the last row, throws. The Catch below then reports it and returns the object
    ''' partly filled.
    ''' </summary>
    Public Shared Function Populate_PriceLevel(ByVal dtsDataset As DataSet, _
                                               ByVal typConnection As DBStructure.clsConnectionVars, _
                                               Optional ByVal lRow As Long = 0) As cls_PriceLevel
        Dim typPriceLevel As New cls_PriceLevel
        Try
            ' DatasetIsEmpty has three outcomes. The True (empty) case has no branch here, so an
            ' empty result silently returns the blank object created above.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Setting class variables
                        typPriceLevel.ID = .Item("ID")
                        typPriceLevel.Code = .Item("Code").ToString
                        typPriceLevel.Description = .Item("Description").ToString
                        typPriceLevel.DiscountLevel = .Item("DiscountLevel")
                        typPriceLevel.DefaultDiscount = .Item("DefaultDiscount")
                        typPriceLevel.MarkUpPercent = .Item("MarkUpPercent")
                        typPriceLevel.Active = .Item("Active")
                        ' A NULL LastUpdated leaves the object's own default in place.
                        If Not IsDBNull(.Item("LastUpdated")) Then typPriceLevel.LastUpdated = .Item("LastUpdated")
                        typPriceLevel.UserID = .Item("UserID")
                        typPriceLevel.Editable = .Item("Editable")

                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End Select
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return typPriceLevel

    End Function

    ''' <summary>
    ''' Table version used for view-based reads. Each numeric column goes through Val(ToString), so
    ''' a DBNull or blank cell becomes 0 instead of throwing. For example, DBNull DefaultDiscount
    ''' gives ToString "" and Val("") = 0. A Nothing table, or an lRow at or beyond Rows.Count,
    ''' returns the blank object.
    ''' </summary>
    Public Shared Function Populate_PriceLevel(ByVal dtbDataTable As DataTable, _
                                               ByVal typConnection As DBStructure.clsConnectionVars, _
                                               Optional ByVal lRow As Long = 0) As cls_PriceLevel
        Dim typPriceLevel As New cls_PriceLevel
        Try
            If IsNothing(dtbDataTable) = False Then
                If lRow < dtbDataTable.Rows.Count Then
                    With dtbDataTable.Rows(lRow)
                        typPriceLevel.ID = Val(.Item("ID").ToString)
                        typPriceLevel.Code = .Item("Code").ToString
                        typPriceLevel.Description = .Item("Description").ToString
                        typPriceLevel.DiscountLevel = Val(.Item("DiscountLevel").ToString)
                        typPriceLevel.DefaultDiscount = Val(.Item("DefaultDiscount").ToString)
                        typPriceLevel.MarkUpPercent = Val(.Item("MarkUpPercent").ToString)
                        typPriceLevel.Active = Val(.Item("Active").ToString)
                        If IsDBNull(.Item("LastUpdated")) = False Then typPriceLevel.LastUpdated = .Item("LastUpdated")
                        typPriceLevel.UserID = Val(.Item("UserID").ToString)
                        typPriceLevel.Editable = Val(.Item("Editable").ToString)
                    End With
                End If
            End If
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return typPriceLevel

    End Function


    ''' <summary>
    ''' Updates one price level inside a transaction. It begins the transaction, runs the
    ''' language-appropriate UPDATE, and in a non-default language also updates the translation row
    ''' through clsPriceLevel_ML. It commits only if every step succeeded and otherwise rolls back
    ''' and reports. The result is True only when the commit itself succeeded.
    ''' </summary>
    Public Shared Function UpdatePriceLevel(ByVal typPriceLevel As cls_PriceLevel, _
                                            ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        
        Dim oTransactionSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            If typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Use default or current language to update to LanguageDescriptionTable
                sSQL = GetSQL_Update_PriceLevel(typPriceLevel, typConnection)
            Else
                ' Use non-default ML
                sSQL = GetSQL_Update_PriceLevel_NonML(typPriceLevel, typConnection)
            End If

            ' ExecTransaction runs the statement inside the transaction opened above. A False
            ' result skips the translation step and the commit and leads to the rollback below.
            oTransactionSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)


            ' This step runs only after the base UPDATE succeeded, and before the commit, while
            ' the transaction begun above is still open.
            If oTransactionSuccess = True AndAlso typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                ' Need to update ML table even if ML table has no changes
                oTransactionSuccess = clsPriceLevel_ML.Update_PriceLevel_ML(typPriceLevel, typConnection)
            End If

            If oTransactionSuccess = True Then
                ' The commit's own result replaces the flag, so a failed commit is treated like
                ' any other failure and triggers the rollback branch.
                oTransactionSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This point is reached when the base UPDATE, the translation update or the commit
            ' returned False. In each case the connector's last error is reported.
            If oTransactionSuccess = False Then
                ' Rollback
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch Exp As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)

        End Try
        Return oTransactionSuccess

    End Function

    ''' <summary>
    ''' Inserts one price level with a single ExecSQL call, with no explicit transaction and no
    ''' translation row. It returns True only when ExecSQL does and reports the connector error
    ''' otherwise.
    ''' </summary>
    Public Shared Function InsertPriceLevel(ByVal typPriceLevel As cls_PriceLevel, _
                                            ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Dim oTransactionSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_PriceLevel(typPriceLevel, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                oTransactionSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch Exp As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)

        End Try
        Return oTransactionSuccess

    End Function

    ''' <summary>
    ''' Builds the INSERT text for a new price level. ID is not in the column list, LastUpdated
    ''' comes from the server clock, UserID comes from the handler's current user rather than the
    ''' object, and Editable is always 1. On an exception it returns the text built so far.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PriceLevel(ByVal typPriceLevel As cls_PriceLevel, _
                                                    ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typData As cls_PriceLevel = typPriceLevel
            sSQL = " INSERT INTO [PriceLevel] "

            sSQL &= " ( "
            sSQL &= "  [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [DiscountLevel] "
            sSQL &= ", [DefaultDiscount] "
            sSQL &= ", [MarkUpPercent] "
            sSQL &= ", [Active] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UserID] "
            sSQL &= ", [Editable] "
            sSQL &= " ) "

            sSQL &= " VALUES "
            sSQL &= " ( "
            ' Str2SQL is used for both text columns before they are concatenated into the
            ' statement.
            sSQL &= "  " & typConnection.dbcConnector.Str2SQL(typData.Code)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typData.Description)
            sSQL &= ", " & typData.DiscountLevel
            ' The invariant culture forces a "." decimal separator whatever the machine locale.
            ' For example, 12.5 stays "12.5" instead of "12,5", which would otherwise split into
            ' two values in the VALUES list.
            sSQL &= ", " & typData.DefaultDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", " & typData.MarkUpPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", " & typData.Active
            sSQL &= ", getdate() "
            sSQL &= ", " & typConnection.chlHandler.UserID
            ' New rows are always created editable, whatever the object's Editable holds.
            sSQL &= ", " & 1
            sSQL &= " ) "
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for the default language, keyed on the object's ID. It writes the same
    ''' columns as the insert except Editable, which keeps its stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_PriceLevel(ByVal typPriceLevel As cls_PriceLevel, _
                                                    ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typData As cls_PriceLevel = typPriceLevel
            sSQL = " UPDATE [PriceLevel] "
            sSQL &= " SET "
            ' Names are written straight to PriceLevel. UpdatePriceLevel and SavePriceLevels use
            ' this only when the current language is the default.
            sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(typData.Code)
            sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typData.Description)
            sSQL &= ", [DiscountLevel] = " & typData.DiscountLevel
            sSQL &= ", [DefaultDiscount] = " & typData.DefaultDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [MarkUpPercent] = " & typData.MarkUpPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [Active] = " & typData.Active
            sSQL &= ", [LastUpdated] = getdate() "
            ' The handler's current user is recorded, not the UserID carried on the object.
            sSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typData.ID

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE used when the current language is not the default, keyed on the object's
    ''' ID. The same invariant-culture formatting as the other statements keeps decimals valid SQL.
    ''' </summary>
    Public Shared Function GetSQL_Update_PriceLevel_NonML(ByVal typPriceLevel As cls_PriceLevel, _
                                                          ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            Dim typData As cls_PriceLevel = typPriceLevel
            sSQL = " UPDATE [PriceLevel] "
            sSQL &= " SET "
            ' Code and Description are left out so the base-language names stay as they are;
            ' UpdatePriceLevel and SavePriceLevels write the translated names to the ML table.
            sSQL &= "  [DiscountLevel] = " & typData.DiscountLevel
            sSQL &= ", [DefaultDiscount] = " & typData.DefaultDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [MarkUpPercent] = " & typData.MarkUpPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL &= ", [Active] = " & typData.Active
            sSQL &= ", [LastUpdated] = getdate() "
            ' Unlike the default-language statement, this also sets Editable, which that
            ' statement leaves alone.
            sSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
            sSQL &= ", [Editable] = " & typData.Editable
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typData.ID

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single PriceLevel row whose ID matches the object's. The statement
    ''' touches no other table.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PriceLevel(ByVal typPriceLevel As cls_PriceLevel,
                                                   ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [PriceLevel] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPriceLevel.ID
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Builds the read query for price levels. An inner SELECT left-joins PriceLevel_ML for the
    ''' current language and wraps the result as a derived table named PriceLevel. sCondition is
    ''' appended as raw text after it, so it must be a complete clause such as " WHERE [ID] = 5" or
    ''' " ORDER BY [DiscountLevel] ". Because it applies to the derived table, it can refer to the
    ''' computed Code, Description and IsDefault columns unqualified.
    ''' </summary>
    Public Shared Function GetSQL_PriceLevel(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= " * "
            sSQL &= " FROM "
            sSQL &= " ( "
            sSQL &= " SELECT "
            sSQL &= "  PL.[ID] "
            ' A matched translation row supplies both Code and Description. For example, if the
            ' base Code is 'A' and the current-language translation row has 'B', the result is
            ' 'B'. With no translation row for that language, it is 'A'.
            sSQL &= ", CASE WHEN PL_ML.ID IS NULL THEN "
            sSQL &= "       PL.[Code] "
            sSQL &= "  ELSE "
            sSQL &= "       PL_ML.[Code] "
            sSQL &= "  END AS [Code] "
            sSQL &= ", CASE WHEN PL_ML.ID IS NULL THEN "
            sSQL &= "       PL.[Description] "
            sSQL &= "  ELSE "
            sSQL &= "       PL_ML.[Description] "
            sSQL &= "  END AS [Description] "
            sSQL &= ", [DiscountLevel] "
            ' IsDefault is 1 only for DiscountLevel 0, the same level GetListPrice selects.
            sSQL &= ", CASE WHEN [DiscountLevel] = 0 THEN 1 ELSE 0 END AS [IsDefault] "
            sSQL &= ", PL.[DefaultDiscount] "
            sSQL &= ", PL.[MarkUpPercent] "
            sSQL &= ", PL.[Active] "
            sSQL &= ", PL.[LastUpdated] "
            sSQL &= ", PL.[UserID] "
            sSQL &= ", PL.[Editable] "
            sSQL &= " FROM [PriceLevel] PL "
            ' The language filter sits in the ON clause, not in a WHERE, so levels with no
            ' translation still come back with their base names. Filtering in WHERE would drop
            ' them.
            sSQL &= "  LEFT JOIN [PriceLevel_ML] PL_ML ON (PL.ID = PL_ML.PriceLevelID AND PL_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " ) AS [PriceLevel] "
            sSQL &= sCondition
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the loose handler and connector in a new clsConnectionVars and delegates to the
    ''' search-clause overload. An unknown ID yields a new, unfilled cls_PriceLevel.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal lPriceLevelID As Long, _
                                         ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                         ByVal dbcConnector As DBConnector.iDatabaseInterface) As cls_PriceLevel
        Dim typData As New cls_PriceLevel
        Try
            Dim typConnection As New DBStructure.clsConnectionVars
            typConnection.chlHandler = chlHandler
            typConnection.dbcConnector = dbcConnector
            typData = GetPriceLevel(" WHERE [ID] = " & lPriceLevelID, typConnection)
        Catch Exp As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                   Exp, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Same lookup for callers that already hold a connection object. The ID is written into the
    ''' WHERE clause as a number.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal lPriceLevelID As Long, _
                                         ByVal typConnection As DBStructure.clsConnectionVars _
                                         ) As cls_PriceLevel
        Dim typData As New cls_PriceLevel
        Try
            typData = GetPriceLevel(" WHERE [ID] = " & lPriceLevelID, typConnection)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                                 Exp, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Fetches the level with DiscountLevel 0. Only the first returned row is mapped, and the query
    ''' has no ORDER BY, so if several rows match, which one wins is up to the database.
    ''' </summary>
    Public Shared Function GetListPrice(ByVal typConnection As DBStructure.clsConnectionVars _
                                        ) As cls_PriceLevel
        Dim typData As New cls_PriceLevel
        Try
            typData = GetPriceLevel(" WHERE [DiscountLevel] = 0 ", typConnection)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                                 Exp, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Turns the rows of a view, such as the one returned by the DataView overload of
    ''' GetPriceLevel, back into objects. It uses the table version of Populate_PriceLevel, so
    ''' numeric cells are converted with Val.
    ''' </summary>
    Public Shared Function GetPriceLevels(ByVal dtvDataview As DataView, _
                                          ByVal typConnection As DBStructure.clsConnectionVars) As cls_PriceLevel()
        Dim typData(-1) As cls_PriceLevel
        Try
            ' Rows with no Code are skipped. Each kept row is read from the table at its own
            ' index, so a sorted or filtered view gives its own rows in its own order.
            Dim grdMember As Object = dtvDataview.Cast(Of DataRowView)() _
                                        .Select(Function(row, index) New With {.Row = row, .Index = index}) _
                                        .Where(Function(item) Not String.IsNullOrEmpty(item.Row.Item("Code").ToString())).ToList()
            ' With no kept rows this becomes ReDim(-1), which yields an empty array rather than
            ' Nothing.
            ReDim typData(grdMember.Count - 1)
            For x As Integer = 0 To grdMember.Count - 1
                ' Populate_PriceLevel takes a table index, not a view index. The view row's
                ' underlying DataRow is therefore located in the table with IndexOf.
                typData(x) = Populate_PriceLevel(dtvDataview.Table, typConnection, dtvDataview.Table.Rows.IndexOf(grdMember(x).Row.Row))
            Next x

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Loads every price level ordered by DiscountLevel and returns one object per row. An empty
    ''' result gives an empty array, and a query error is reported and also gives whatever was
    ''' filled.
    ''' </summary>
    Public Shared Function GetPriceLevels(ByVal typConnection As DBStructure.clsConnectionVars) As cls_PriceLevel()
        Dim typData(-1) As cls_PriceLevel
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PriceLevel(typConnection, " ORDER BY [DiscountLevel] ")
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset
                        Dim lRow As Integer
                        For lRow = 0 To .Tables(0).Rows.Count - 1
                            ' The array grows by one slot per row, and Preserve keeps the objects
                            ' already mapped.
                            ReDim Preserve typData(lRow)
                            ' Uses the dataset version of Populate_PriceLevel, so columns are read
                            ' without Val conversion.
                            typData(lRow) = Populate_PriceLevel(dtsDataset, typConnection, lRow)
                        Next
                    End With
                Case DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End Select
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 Exp, _
                                                 MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Builds a connection object from the loose handler and connector and delegates. On an
    ''' exception it returns a new cls_PriceLevel rather than Nothing.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal sSearchClause As String, _
                                         ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                         ByVal dbcConnector As DBConnector.iDatabaseInterface) As cls_PriceLevel
        Try
            Dim typConnection As New DBStructure.clsConnectionVars
            typConnection.chlHandler = chlHandler
            typConnection.dbcConnector = dbcConnector
            Return GetPriceLevel(sSearchClause, typConnection)
        Catch Exp As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                   Exp, MsgBoxStyle.Critical)
            Return New cls_PriceLevel
        End Try
    End Function

    ''' <summary>
    ''' Core single-record fetch. It runs GetSQL_PriceLevel with the caller's clause and maps only
    ''' row 0 of the result, so extra matches are ignored and no match returns a new, unfilled
    ''' cls_PriceLevel.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal sSearchClause As String, _
                                         ByVal typConnection As DBStructure.clsConnectionVars) As cls_PriceLevel
        Dim typData As New cls_PriceLevel
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PriceLevel(typConnection, sSearchClause)
            typData = Populate_PriceLevel(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                                 Exp, MsgBoxStyle.Critical)
        End Try
        Return typData
    End Function

    ''' <summary>
    ''' Returns all levels as a DataView ordered by DiscountLevel, or Nothing if an exception
    ''' occurs. The view can be fed to the DataView overload of GetPriceLevels.
    ''' </summary>
    Public Shared Function GetPriceLevel(ByVal typConnection As DBStructure.clsConnectionVars) As DataView
        Dim dtvView As DataView = Nothing
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PriceLevel(typConnection, " ORDER BY [DiscountLevel] ")
            dtvView = typConnection.dbcConnector.GetDataView(sSQL)

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                                 Exp, MsgBoxStyle.Critical)
        End Try
        Return dtvView
    End Function

    ''' <summary>
    ''' Saves a whole array as one script, with statements joined by CRLF, run once through
    ''' CompleteTransaction. Entries with ID &gt; 0 are updated and the rest inserted. For example,
    ''' [ID 7, ID 0] in the default language gives "UPDATE ... WHERE [ID] = 7" then "INSERT ...".
    ''' Unlike UpdatePriceLevel, translation statements go into the same script.
    ''' </summary>
    Public Shared Function SavePriceLevels(ByVal typPriceLevels() As cls_PriceLevel, _
                                           ByVal typConnection As DBStructure.clsConnectionVars _
                                ) As Boolean
        Dim oTransaction As Boolean = False
        Try
            Dim sSQL As String = ""
            For lRow As Integer = 0 To typPriceLevels.Length - 1
                If typPriceLevels(lRow).ID > 0 Then
                    If typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                        sSQL &= GetSQL_Update_PriceLevel(typPriceLevels(lRow), typConnection) & vbCrLf
                    Else
                        sSQL &= GetSQL_Update_PriceLevel_NonML(typPriceLevels(lRow), typConnection) & vbCrLf
                        ' Whether a translation row exists is queried now, while the script is
                        ' being built. The choice between the translation UPDATE and INSERT
                        ' therefore reflects the database before the batch runs.
                        sSQL &= If(clsPriceLevel_ML.IsExist_PriceLevel_ML(typPriceLevels(lRow).ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection), clsPriceLevel_ML.GetSQL_Update_PriceLevel_ML(typPriceLevels(lRow), typConnection), clsPriceLevel_ML.GetSQL_Insert_PriceLevel_ML(typPriceLevels(lRow), typConnection)) & vbCrLf
                    End If
                Else
                    ' New levels get only the base INSERT, with no translation row, even in a
                    ' non-default language.
                    sSQL &= GetSQL_Insert_PriceLevel(typPriceLevels(lRow), typConnection) & vbCrLf
                End If
            Next
            ' An empty array leaves the script empty, so nothing is sent to the database and the
            ' method returns False.
            If sSQL <> "" Then
                oTransaction = DBStructure.clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name(), _
                                                 Exp, MsgBoxStyle.Critical)
        End Try
        Return oTransaction
    End Function

#End Region

End Class
End Namespace
