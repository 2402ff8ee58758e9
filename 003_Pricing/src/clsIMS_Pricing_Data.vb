' Maps rows of the PriceLevel table into cls_PriceLevel objects and builds the SQL that inserts,
' updates and deletes them; Code and Description come from PriceLevel_ML when the current language
' has a row there. Every read goes through GetSQL_PriceLevel, and its rows are mapped by one of
' the two Populate_PriceLevel overloads. Writes choose between a full update and one that keeps
' the base Code and Description, depending on whether the current language is the default one;
' translated text then goes through clsPriceLevel_ML. Errors go to the connection's handler and
' are not rethrown, so callers get empty objects, empty arrays, Nothing, empty strings or False.
' Two pricing classes with fields only sit alongside.
Imports CommonLibrary
Imports DBConnector
Imports DBStructure
Imports System.Reflection

Namespace Pricing

#Region "Classes"

    ''' <summary>
    ''' Fields only, with no behaviour. The Long and Decimal fields without an initializer still
    ''' start at 0, and the two Date fields start at Date's default value until a caller sets them.
    ''' </summary>
    Public Class IMS_PricingDetail

        Public CustomerID As Long
        Public CustomerGroupID As Long
        Public AltCustomerGroupID As Long
        Public ParentID As Long = 0
        Public ProductID As Long
        Public UnitOfMeasureID As Long = 0
        Public _UnitOfMeasureDesc As String = ""
        Public PricingDate As Date
        Public Qty As Decimal = 0
        Public ProductGroupID As Long = 0
        Public ProductStyleID As Long = 0
        Public DebtorPricingGroupID As Long = 0
        Public DebtorFixedPricingDate As Date
        Public PickupDeliveryAreaID As Long = 0
        Public WarehouseID As Long = 0
        Public IncotermsID As Long = 0
        Public PackageTypeID As Long = 0
        Public ReceiverID As Long = 0

    End Class

    ''' <summary>
    ''' Fields only. The three Found flags start False apart from the price values, so a zero
    ''' ListPrice or UnitPrice and a price that was never set are told apart only by those flags.
    ''' </summary>
    Public Class IMS_PricingResult

        Public ListPrice As Decimal = 0.0#
        Public ListPriceEffectiveDate As Date
        Public ListPriceFound As Boolean = False
        Public UnitPrice As Decimal = 0.0#
        Public UnitPriceEffectiveDate As Date
        Public UnitPriceFound As Boolean = False
        Public UnitPriceEndDate As Date
        Public SystemPrice As Decimal
        Public DiscountPerc As Decimal = 0.0#
        Public TaxAmount As Decimal = 0.0#
        Public TaxRate As Decimal = 0.0#
        Public TotalAmount As Decimal = 0.0#
        Public Message As String = ""
        Public CataloguePrice As Boolean = False
        Public PricingEffectiveID As Long
        Public ProductID As Long
        Public ParamUOMID As Long
        Public PricingHeaderID As Long = 0

    End Class
#End Region


    ''' <summary>
    ''' Shared members only, with no instance state. Each one takes a clsConnectionVars that carries
    ''' the handler used for error reports and the connector used to run SQL.
    ''' </summary>
    Public Class clsPriceLevel

        ''' <summary>
        ''' Strict mapping: every column except LastUpdated is cast directly, so a DBNull in any of
        ''' them throws. The throw is caught and reported, and the object comes back with the fields
        ''' set before the failing column.
        ''' </summary>
        Public Shared Function Populate_PriceLevel(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PriceLevel
            Dim typPriceLevel As New cls_PriceLevel

            Try
                ' The connector sorts the set into an error, an empty result or data. The empty
                ' case falls through and returns a cls_PriceLevel with its default values.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case ErrorException
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DataIsEmpty
                    Case DataAvailable
                        ' The row is taken from the first table only. An lRow past the last row
                        ' throws, and the catch below reports it.
                        With dtsDataset.Tables(0).Rows(CInt(lRow))
                            typPriceLevel.ID = CLng(.Item("ID"))
                            typPriceLevel.Code = .Item("Code").ToString
                            typPriceLevel.Description = .Item("Description").ToString
                            typPriceLevel.DiscountLevel = CLng(.Item("DiscountLevel"))
                            typPriceLevel.DefaultDiscount = CDbl(.Item("DefaultDiscount"))
                            typPriceLevel.MarkUpPercent = CDec(.Item("MarkUpPercent"))
                            typPriceLevel.Active = CInt(.Item("Active"))
                            ' LastUpdated is the only column checked for DBNull here; when it is
                            ' null, the object's default value stays.
                            If Not (IsDBNull(.Item("LastUpdated"))) Then
                                typPriceLevel.LastUpdated = CDate(.Item("LastUpdated"))
                            End If
                            typPriceLevel.UserID = CLng(.Item("UserID"))
                            typPriceLevel.Editable = CInt(.Item("Editable"))
                        End With
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' Tolerant mapping for rows that are already loaded. Each numeric column goes through Val
        ''' on its text, so DBNull becomes "" and then 0, and "12.5" becomes 12.5 in any culture,
        ''' because Val reads only a period as the decimal point.
        ''' </summary>
        Public Shared Function Populate_PriceLevel(ByVal dtbDataTable As DataTable, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PriceLevel
            Dim typPriceLevel As New cls_PriceLevel

            Try
                ' A missing table or an lRow at or past Rows.Count returns default values
                ' silently, with no error report, unlike the DataSet overload.
                If IsNothing(dtbDataTable) Then Exit Try
                If lRow >= dtbDataTable.Rows.Count Then Exit Try

                With dtbDataTable.Rows(CInt(lRow))
                    typPriceLevel.ID = CLng(Val(.Item("ID").ToString))
                    typPriceLevel.Code = .Item("Code").ToString
                    typPriceLevel.Description = .Item("Description").ToString
                    typPriceLevel.DiscountLevel = CLng(Val(.Item("DiscountLevel").ToString))
                    ' DefaultDiscount takes Val's Double as it is, with no further conversion like
                    ' the other numeric columns get.
                    typPriceLevel.DefaultDiscount = Val(.Item("DefaultDiscount").ToString)
                    typPriceLevel.MarkUpPercent = CDec(Val(.Item("MarkUpPercent").ToString))
                    typPriceLevel.Active = CInt(Val(.Item("Active").ToString))
                    If Not (IsDBNull(.Item("LastUpdated"))) Then
                        typPriceLevel.LastUpdated = CDate(.Item("LastUpdated"))
                    End If
                    typPriceLevel.UserID = CLng(Val(.Item("UserID").ToString))
                    typPriceLevel.Editable = CInt(Val(.Item("Editable").ToString))
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' Runs in one transaction: the base-table statement, then the PriceLevel_ML update when
        ''' the current language is not the default, then the commit. Any False along the way rolls
        ''' back and reports the connector's error.
        ''' </summary>
        Public Shared Function UpdatePriceLevel(ByVal typPriceLevel As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As Boolean
            Dim blnSuccessful As Boolean = False

            Try
                Dim sSQL As String = ""
                typConnection.dbcConnector.BeginTransaction()
                ' In the default language the full statement writes Code and Description into the
                ' base table. Otherwise the base text is kept, and the translation is written by
                ' Update_PriceLevel_ML below.
                If typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    sSQL = GetSQL_Update_PriceLevel(typPriceLevel, typConnection)
                Else
                    sSQL = GetSQL_Update_PriceLevel_NonML(typPriceLevel, typConnection)
                End If
                blnSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
                'Update Multilanguage Fields
                If blnSuccessful Then
                    If typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                        blnSuccessful = clsPriceLevel_ML.Update_PriceLevel_ML(typPriceLevel, typConnection)
                    End If
                End If
                ' The commit's own result is checked too, so a failed commit still leads to
                ' rollback and a report.
                If blnSuccessful Then blnSuccessful = typConnection.dbcConnector.CommitTransaction
                If blnSuccessful = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return blnSuccessful

        End Function

        ''' <summary>
        ''' Runs a single statement without a transaction and writes no PriceLevel_ML row, so Code
        ''' and Description land in the base table whatever the current language is. The new row's
        ''' ID is not returned.
        ''' </summary>
        Public Shared Function InsertPriceLevel(ByVal typPriceLevel As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As Boolean
            Dim blnSuccessful As Boolean = False

            Try
                Dim sSQL As String = ""
                sSQL = GetSQL_Insert_PriceLevel(typPriceLevel, typConnection)
                If typConnection.dbcConnector.ExecSQL(sSQL) Then
                    blnSuccessful = True
                Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return blnSuccessful

        End Function

        ''' <summary>
        ''' ID is not in the column list, so the table has to supply it. LastUpdated comes from the
        ''' server clock, and UserID comes from the logged-in handler, not from the object.
        ''' </summary>
        Public Shared Function GetSQL_Insert_PriceLevel(ByVal typPriceLevel As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As String
            Dim sSQL As String = ""

            Try
                With typPriceLevel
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
                    sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                    sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                    sSQL &= ", " & .DiscountLevel
                    ' Invariant formatting keeps a period as the decimal separator, so 12,5 shown
                    ' in a comma culture is written as 12.5, which SQL can parse.
                    sSQL &= ", " & .DefaultDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= ", " & .MarkUpPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= ", " & .Active
                    sSQL &= ", getdate() "
                    sSQL &= ", " & typConnection.chlHandler.UserID
                    ' New levels are always written as editable, whatever the object's Editable
                    ' value is.
                    sSQL &= ", " & 1
                    sSQL &= " ) "
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sSQL

        End Function

        ''' <summary>
        ''' Used when the current language is the default one. The WHERE clause matches on the
        ''' object's ID, so an ID with no matching row makes the statement change nothing.
        ''' </summary>
        Public Shared Function GetSQL_Update_PriceLevel(ByVal typPriceLevel As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As String
            Dim sSQL As String = ""

            Try
                With typPriceLevel
                    sSQL = " UPDATE [PriceLevel] "
                    sSQL &= " SET "
                    sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                    sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                    sSQL &= ", [DiscountLevel] = " & .DiscountLevel
                    sSQL &= ", [DefaultDiscount] = " & .DefaultDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= ", [MarkUpPercent] = " & .MarkUpPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= ", [Active] = " & .Active
                    sSQL &= ", [LastUpdated] = getdate() "
                    sSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
                    sSQL &= " WHERE "
                    sSQL &= " [ID] "
                    sSQL &= " = "
                    sSQL &= .ID
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sSQL

        End Function

        ''' <summary>
        ''' Used outside the default language, so the base row keeps its default-language Code and
        ''' Description while the numeric and status fields still change.
        ''' </summary>
        Public Shared Function GetSQL_Update_PriceLevel_NonML(ByVal typPriceLevel As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As String
            Dim sSQL As String = ""

            Try
                With typPriceLevel
                    sSQL = " UPDATE [PriceLevel] "
                    sSQL &= " SET "
                    sSQL &= "  [DiscountLevel] = " & .DiscountLevel
                    sSQL &= ", [DefaultDiscount] = " & .DefaultDiscount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= ", [MarkUpPercent] = " & .MarkUpPercent.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL &= ", [Active] = " & .Active
                    sSQL &= ", [LastUpdated] = getdate() "
                    sSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
                    ' Like the default-language statement, this one takes UserID from the logged-in
                    ' user. Unlike it, this one also writes Editable. It leaves Code and Description
                    ' alone.
                    sSQL &= ", [Editable] = " & .Editable
                    sSQL &= " WHERE "
                    sSQL &= " [ID] "
                    sSQL &= " = "
                    sSQL &= .ID
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sSQL

        End Function

        ''' <summary>
        ''' Builds the statement only; the caller runs it. The statement removes the base row by ID
        ''' and does not touch any PriceLevel_ML rows for that level.
        ''' </summary>
        Public Shared Function GetSQL_Delete_PriceLevel(ByVal typPriceLevel As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As String
            Dim sSQL As String = ""

            Try
                sSQL = " DELETE [PriceLevel] "
                sSQL &= " WHERE "
                sSQL &= " [ID] = " & typPriceLevel.ID
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sSQL

        End Function

        ''' <summary>
        ''' Wraps the join in a derived table named [PriceLevel], so sCondition can refer to the
        ''' resolved columns, IsDefault included, by bare name. sCondition is appended as given, so
        ''' it needs its own leading space and keyword, for example " WHERE [ID] = 5". An empty
        ''' value returns all rows in no set order.
        ''' </summary>
        Public Shared Function GetSQL_PriceLevel(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
            Dim sSQL As String = ""

            Try
                sSQL = " SELECT "
                sSQL &= " * "
                sSQL &= " FROM "
                sSQL &= " ( "
                sSQL &= " SELECT "
                sSQL &= "  PL.[ID] "
                ' The test is on PL_ML.ID, not on the text. If a translation row exists with a
                ' null Code or Description, that null is returned and the base value is not used.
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
                ' Marks the level with DiscountLevel 0 as the default one; GetListPrice selects on
                ' the same rule.
                sSQL &= ", CASE WHEN [DiscountLevel] = 0 THEN 1 ELSE 0 END AS [IsDefault] "
                sSQL &= ", PL.[DefaultDiscount] "
                sSQL &= ", PL.[MarkUpPercent] "
                sSQL &= ", PL.[Active] "
                sSQL &= ", PL.[LastUpdated] "
                sSQL &= ", PL.[UserID] "
                sSQL &= ", PL.[Editable] "
                sSQL &= " FROM [PriceLevel] PL "
                ' The language filter sits in the ON clause, so levels without a translation still
                ' appear with their base text; in a WHERE clause it would drop them. Each matching
                ' translation row for the same level and language yields its own output row.
                sSQL &= "  LEFT JOIN [PriceLevel_ML] PL_ML ON (PL.ID = PL_ML.PriceLevelID AND PL_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
                sSQL &= " ) AS [PriceLevel] "
                sSQL &= sCondition
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return sSQL

        End Function

        ''' <summary>
        ''' Builds a clsConnectionVars from the given handler and connector, then goes through the
        ''' search-clause overload with a WHERE on ID.
        ''' </summary>
        Public Shared Function GetPriceLevel(ByVal lPriceLevelID As Long, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal dbcConnector As iDatabaseInterface) As cls_PriceLevel
            Dim typPriceLevel As New cls_PriceLevel

            Try
                Dim typConnection As New clsConnectionVars
                typConnection.chlHandler = chlHandler
                typConnection.dbcConnector = dbcConnector
                typPriceLevel = GetPriceLevel(" WHERE [ID] = " & lPriceLevelID, typConnection)
            Catch ex As Exception
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' Same lookup using an existing connection. A missing ID returns a cls_PriceLevel with
        ''' default values, not Nothing.
        ''' </summary>
        Public Shared Function GetPriceLevel(ByVal lPriceLevelID As Long, ByVal typConnection As clsConnectionVars) As cls_PriceLevel
            Dim typPriceLevel As New cls_PriceLevel

            Try
                typPriceLevel = GetPriceLevel(" WHERE [ID] = " & lPriceLevelID, typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' Takes the level with DiscountLevel 0. The query has no ORDER BY, so if several such rows
        ''' exist, the one mapped is whichever the database returns first.
        ''' </summary>
        Public Shared Function GetListPrice(ByVal typConnection As clsConnectionVars) As cls_PriceLevel
            Dim typPriceLevel As New cls_PriceLevel

            Try
                typPriceLevel = GetPriceLevel(" WHERE [DiscountLevel] = 0 ", typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' ToTable copies the view's rows in its current filter and sort order, and each row is
        ''' then mapped with the tolerant DataTable overload. If an exception stops the loop
        ''' partway, the array keeps the entries mapped so far.
        ''' </summary>
        Public Shared Function GetPriceLevels(ByVal dtvDataview As DataView, ByVal typConnection As clsConnectionVars) As cls_PriceLevel()
            ' Bounds of -1 give a zero-length array rather than Nothing, so callers can check
            ' Length even when nothing is read.
            Dim typPriceLevels(-1) As cls_PriceLevel

            Try
                Dim dtbViewRows As DataTable = dtvDataview.ToTable()
                For intRow As Integer = 0 To dtvDataview.Count - 1
                    ReDim Preserve typPriceLevels(intRow)
                    typPriceLevels(intRow) = Populate_PriceLevel(dtbViewRows, typConnection, intRow)
                Next intRow
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevels

        End Function

        ''' <summary>
        ''' Loads every level ordered by DiscountLevel and maps each row with the strict DataSet
        ''' overload. An empty or failed read returns a zero-length array.
        ''' </summary>
        Public Shared Function GetPriceLevels(ByVal typConnection As clsConnectionVars) As cls_PriceLevel()
            Dim typPriceLevels(-1) As cls_PriceLevel

            Try
                Dim sSQL As String = ""

                sSQL = GetSQL_PriceLevel(typConnection, " ORDER BY [DiscountLevel] ")
                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case ErrorException
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case DataIsEmpty
                    Case DataAvailable
                        For intRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                            ReDim Preserve typPriceLevels(intRow)
                            typPriceLevels(intRow) = Populate_PriceLevel(dtsDataset, typConnection, intRow)
                        Next intRow
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevels

        End Function

        ''' <summary>
        ''' The catch assigns a fresh object, so this overload never returns Nothing even if
        ''' building the connection fails.
        ''' </summary>
        Public Shared Function GetPriceLevel(ByVal sSearchClause As String, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal dbcConnector As iDatabaseInterface) As cls_PriceLevel
            Dim typPriceLevel As cls_PriceLevel

            Try
                Dim typConnection As New clsConnectionVars
                typConnection.chlHandler = chlHandler
                typConnection.dbcConnector = dbcConnector
                typPriceLevel = GetPriceLevel(sSearchClause, typConnection)
            Catch ex As Exception
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                typPriceLevel = New cls_PriceLevel
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' Populate_PriceLevel is called with the default row 0, so only the first row the clause
        ''' returns is mapped and the rest are ignored.
        ''' </summary>
        Public Shared Function GetPriceLevel(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PriceLevel
            Dim typPriceLevel As New cls_PriceLevel

            Try
                Dim sSQL As String = ""

                sSQL = GetSQL_PriceLevel(typConnection, sSearchClause)
                typPriceLevel = Populate_PriceLevel(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typPriceLevel

        End Function

        ''' <summary>
        ''' Returns the raw view, IsDefault column included, for binding. It is Nothing if the query
        ''' throws.
        ''' </summary>
        Public Shared Function GetPriceLevel(ByVal typConnection As clsConnectionVars) As DataView
            Dim dtvDataView As DataView = Nothing

            Try
                Dim sSQL As String = ""

                sSQL = GetSQL_PriceLevel(typConnection, " ORDER BY [DiscountLevel] ")
                dtvDataView = typConnection.dbcConnector.GetDataView(sSQL)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return dtvDataView

        End Function

        ''' <summary>
        ''' Collects one batch of statements, separated by newlines, and hands it to
        ''' CompleteTransaction once. For example, levels with IDs 4 and 0 in the default language
        ''' give an UPDATE ... WHERE [ID] = 4 followed by an INSERT. An empty array builds nothing
        ''' and returns False without touching the database.
        ''' </summary>
        Public Shared Function SavePriceLevels(ByVal typPriceLevels As cls_PriceLevel(), ByVal typConnection As clsConnectionVars) As Boolean
            Dim blnSuccessful As Boolean = False

            Try
                Dim strSQL As String = ""
                Dim iLoop As Integer

                For iLoop = 0 To typPriceLevels.Length - 1
                    ' An ID above 0 is treated as an existing row and updated. An ID of 0 or less
                    ' is inserted. Outside the default language, Code and Description of an
                    ' update go to PriceLevel_ML, not to the base table.
                    If typPriceLevels(iLoop).ID > 0 Then
                        If typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                            strSQL &= GetSQL_Update_PriceLevel(typPriceLevels(iLoop), typConnection) & vbNewLine
                        Else
                            strSQL &= GetSQL_Update_PriceLevel_NonML(typPriceLevels(iLoop), typConnection) & vbNewLine
                            ' Whether a translation exists is checked while the batch is being
                            ' built, before any statement in it runs. That check decides between
                            ' updating and inserting the PriceLevel_ML row for this level.
                            strSQL &= If(clsPriceLevel_ML.IsExist_PriceLevel_ML(typPriceLevels(iLoop).ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection), clsPriceLevel_ML.GetSQL_Update_PriceLevel_ML(typPriceLevels(iLoop), typConnection), clsPriceLevel_ML.GetSQL_Insert_PriceLevel_ML(typPriceLevels(iLoop), typConnection)) & vbNewLine
                        End If
                    Else
                        ' New levels get only the base-table INSERT, so their Code and Description
                        ' go into the base table even outside the default language.
                        strSQL &= GetSQL_Insert_PriceLevel(typPriceLevels(iLoop), typConnection) & vbNewLine
                    End If
                Next iLoop

                If strSQL <> "" Then
                    ' The return value is whatever CompleteTransaction reports for running the
                    ' whole batch.
                    blnSuccessful = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return blnSuccessful

        End Function

    End Class

End Namespace
