' Reads and writes rows of the SpecialPrice table and finds the special price that applies to a
' product, unit of measure and customer. SQL is built as concatenated text, mostly by the GetSQL_
' functions, and run through typConnection.dbcConnector. Each method catches its own exceptions
' and reports them, and any dataset error, through typConnection.chlHandler.Err_Handler, so
' callers get a default or partly filled object, False or an empty string instead of an exception.
' Price lookups try the customer's own row before the row with CustomerID 0: GetPrice does this
' with two queries, GetSQL_SearchSpecialPricing with one UNION query. SearchSpecialPrice can retry
' with an alternate sales unit when a client preference, cached in a shared field on first use, is
' Yes.
Imports DBConnector
Imports DBStructure

Namespace Pricing
Class clsSpecialPrice
    ''' <summary>
    ''' Three-state cache of the USE_ALT_SALES_UOM client preference. It stays NotSet until the
    ''' first SearchSpecialPrice call sets it to YES or NO. Because it is Shared, that answer holds
    ''' for every later call in the process, and nothing shown here resets it.
    ''' </summary>
    Private Shared _ynUseAltSalesUOM As YesNoType = YesNoType.NotSet

#Region "Route Specific Price Functions"

    ''' <summary>
    ''' Runs one lookup for an active row matching ProductID and UOMID, and either the given
    ''' CustomerID or CustomerID 0 when the given one is zero or negative. No date filter is
    ''' applied, so a matching row counts whatever its StartDate and EndDate. Only row 0 of the
    ''' result is read, and a null StartDate or EndDate leaves that property as it was on the new
    ''' result.
    ''' </summary>
    Private Shared Function GetPriceByDetail(ByVal typPriceDetail As cls_SpecialPriceDetail,
                                            ByVal typConnection As DBStructure.clsConnectionVars) As cls_SpecialPriceResult
        GetPriceByDetail = New cls_SpecialPriceResult
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim dtsDataset As DataSet

            With typPriceDetail
                sCondition = sCondition & " [ProductID] = " & .ProductID
                sCondition = sCondition & " AND [Active] = " & 1
                sCondition = sCondition & " AND [UOMID] = " & .UOMID
                ' A CustomerID of 0 or below is folded into the generic row, so -1 and 0 both
                ' query CustomerID = 0.
                If (.CustomerID > 0) Then sCondition = sCondition & " AND [CustomerID] = " & .CustomerID Else sCondition = sCondition & " AND [CustomerID] = 0"
            End With

            ' sCondition always holds the three conditions above at this point, so the WHERE
            ' keyword is always added. GetSQL_SpecialPrice appends its condition verbatim and does
            ' not add WHERE itself.
            If (sCondition <> "") Then sCondition = " WHERE " & sCondition
            sSQL = GetSQL_SpecialPrice(typConnection, sCondition)

            With typConnection.dbcConnector
                dtsDataset = .GetDataSet(sSQL)
                ' An empty result (TRUE) has no branch and leaves the new result object as
                ' constructed. GetPrice reads that as PriceFound being False and falls back to the
                ' generic price.
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.FALSE
                        With dtsDataset.Tables(0).Rows(0)
                            ' Val reads the text as a number. A null Price becomes "" through
                            ' DBNull.ToString, and Val gives 0 for it, so the price is 0 but
                            ' PriceFound is still True.
                            GetPriceByDetail.Price = CDec(Val(.Item("Price").ToString))
                            GetPriceByDetail.PriceFound = True

                            If (IsDBNull(.Item("StartDate")) = False) Then
                                GetPriceByDetail.StartDate = CDate(.Item("StartDate"))
                            End If

                            If (IsDBNull(.Item("EndDate")) = False) Then
                                GetPriceByDetail.EndDate = CDate(.Item("EndDate"))
                            End If
                        End With
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                         .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    '''     This function is to find the route specific pricing for a given
    '''     Route and Customer.
    ''' </summary>
    ''' <param name="typPriceDetail">The Route Specific Pricing Detail</param>
    ''' <param name="typConnection">The Connection Variable</param>
    ''' <returns>The Route Specific Pricing in typPriceDetail, with PriceFound value update</returns>
    Friend Shared Function GetPrice(ByVal typPriceDetail As cls_SpecialPriceDetail,
                                     ByVal typConnection As DBStructure.clsConnectionVars) As cls_SpecialPriceResult
        ' The first lookup uses the caller's CustomerID. Only when that finds nothing is
        ' CustomerID set to 0 on typPriceDetail and the lookup repeated, so a customer's own row
        ' always wins over the generic one. For example, customer 42 with rows for 42 and for 0
        ' gets the row for 42. With only the row for 0 present, the second query returns it.
        GetPrice = New cls_SpecialPriceResult
        Try
            GetPrice = GetPriceByDetail(typPriceDetail, typConnection)
            If GetPrice.PriceFound = False Then     'Search Price Again ignoring Customer
                ' This assignment is made on the typPriceDetail passed in, so after a fallback the
                ' detail carries CustomerID 0, not the customer that was asked for.
                typPriceDetail.CustomerID = 0
                GetPrice = GetPriceByDetail(typPriceDetail, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SpecialPrice CRUD"

    ''' <summary>
    ''' This function is used to populate SpecialPrice object. Row 0 of the dataset will be read.
    ''' </summary>
    ''' <param name="dtsDataset">The dataset containing the data</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <param name="lRow">Which row is to be read? (row 0 is assumed)</param>
    ''' <returns>Populated SpecialPrice object</returns>
    Friend Shared Function Populate_SpecialPrice(ByVal dtsDataset As DataSet,
                                                ByVal typConnection As DBStructure.clsConnectionVars,
                                                Optional ByVal lRow As Long = 0) As cls_SpecialPrice
        ' The new object is returned unchanged when the dataset is empty, so callers cannot tell
        ' "no row" from a default record except by its field values (for example an ID left at its
        ' default).
        Populate_SpecialPrice = New cls_SpecialPrice

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.FALSE
                    ' lRow is narrowed with CInt. A row index past the last row throws, and the
                    ' exception is caught below and reported. Fields are assigned one by one, so
                    ' an exception partway through leaves the earlier fields set on the returned
                    ' object.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' ID, ProductID, UOMID, CustomerID, Price, Active and UserID are converted
                        ' without a null check. A null in any of them throws InvalidCastException,
                        ' which ends up in the Catch block.
                        Populate_SpecialPrice.ID = CLng(.Item("ID"))
                        Populate_SpecialPrice.ProductID = CLng(.Item("ProductID"))
                        Populate_SpecialPrice.UOMID = CLng(.Item("UOMID"))
                        Populate_SpecialPrice.CustomerID = CLng(.Item("CustomerID"))
                        Populate_SpecialPrice.Price = CDbl(.Item("Price"))
                        If Not IsDBNull(.Item("StartDate")) Then
                            Populate_SpecialPrice.StartDate = CDate(.Item("StartDate"))
                        End If
                        If Not IsDBNull(.Item("EndDate")) Then
                            Populate_SpecialPrice.EndDate = CDate(.Item("EndDate"))
                        End If
                        ' Active is cast straight to the YesNoType enum, so the stored number must
                        ' be one of its values to be meaningful. GetSQL_Insert_SpecialPrice and
                        ' GetSQL_Update_SpecialPrice write it back with CInt.
                        Populate_SpecialPrice.Active = CType(.Item("Active"), YesNoType)
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            Populate_SpecialPrice.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        Populate_SpecialPrice.UserID = CLng(.Item("UserID"))
                    End With
                Case TrueFalseErrorType.Error
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                          typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is primarily used to update the SpecialPrice
    ''' </summary>
    ''' <param name="typSpecialPrice">The object to be used for update</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>TRUE/FALSE - success/failure</returns>
    Friend Shared Function UpdateSpecialPrice(ByVal typSpecialPrice As cls_SpecialPrice,
                                               ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        ' Starts as False, so an exception raised while building or running the statement returns
        ' False.
        UpdateSpecialPrice = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_SpecialPrice(typSpecialPrice, typConnection)

            ' The statement from GetSQL_Update_SpecialPrice is handed to CompleteTransaction, and
            ' its Boolean result is returned unchanged. Insert, by contrast, calls ExecSQL
            ' directly and reports its own errors.
            UpdateSpecialPrice = DBStructure.clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is primarily used to insert the SpecialPrice
    ''' </summary>
    ''' <param name="typSpecialPrice">The object to be used for insert</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>TRUE/FALSE - success/failure</returns>
    Friend Shared Function InsertSpecialPrice(ByVal typSpecialPrice As cls_SpecialPrice,
                                               ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        InsertSpecialPrice = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_SpecialPrice(typSpecialPrice, typConnection)
            ' When ExecSQL returns False, the connector's stored exception is reported here and
            ' the function keeps its initial False.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                InsertSpecialPrice = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to generate insert SQL for SpecialPrice
    ''' </summary>
    ''' <param name="typSpecialPrice">The object to be used for insert</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SQL string to insert data</returns>
    Friend Shared Function GetSQL_Insert_SpecialPrice(ByVal typSpecialPrice As cls_SpecialPrice,
                                                       ByVal typConnection As DBStructure.clsConnectionVars) As String
        ' The statement lists nine columns and then nine values in the same order. Adding or
        ' removing a column means editing both lists together. ID is left for the database to
        ' assign.
        GetSQL_Insert_SpecialPrice = ""

        Try
            With typSpecialPrice
                GetSQL_Insert_SpecialPrice = " INSERT INTO [SpecialPrice] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & " ( "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & "  [ProductID] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [UOMID] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [CustomerID] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [Price] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [StartDate] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [EndDate] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [Active] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [LastUpdated] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", [UserID] "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & " ) "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & " VALUES "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & " ( "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & "  " & .ProductID
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & .UOMID
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & .CustomerID
                ' The price is formatted with the invariant culture, so the decimal separator is
                ' always a point. For example, 12.5 is written as 12.5 even when the user's
                ' culture would show 12,5, which would otherwise split into two SQL values.
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & .Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & CInt(.Active)
                ' LastUpdated comes from the database server's getdate(), and UserID comes from
                ' chlHandler. The LastUpdated and UserID values on typSpecialPrice are not
                ' written.
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & "getdate() "
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_SpecialPrice = GetSQL_Insert_SpecialPrice & " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to generate update SQL for SpecialPrice
    ''' </summary>
    ''' <param name="typSpecialPrice">The object to be used for update</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SQL string to update data</returns>
    Friend Shared Function GetSQL_Update_SpecialPrice(ByVal typSpecialPrice As cls_SpecialPrice,
                                                       ByVal typConnection As DBStructure.clsConnectionVars) As String
        ' Every data column is overwritten from typSpecialPrice, and only the row whose ID equals
        ' typSpecialPrice.ID is targeted. The object must therefore be fully populated, for
        ' example by GetSpecialPrice, before its changes are passed in.
        GetSQL_Update_SpecialPrice = ""

        Try
            With typSpecialPrice
                GetSQL_Update_SpecialPrice = " UPDATE [SpecialPrice] "
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & " SET "
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & "  [ProductID] = " & .ProductID
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [UOMID] = " & .UOMID
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [CustomerID] = " & .CustomerID
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [Price] = " & .Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [Active] = " & CInt(.Active)
                ' As with insert, LastUpdated is set by the server and UserID by the current
                ' handler, not from the object.
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [LastUpdated] = " & "getdate() "
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & ", [UserID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & " WHERE "
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & " [ID] "
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & " = "
                GetSQL_Update_SpecialPrice = GetSQL_Update_SpecialPrice & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to generate update SQL for SpecialPrice (Non Multilingual version)
    ''' </summary>
    ''' <param name="typSpecialPrice">The object to be used for update</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SQL string to Non-ML update data</returns>
    Friend Shared Function GetSQL_Update_SpecialPrice_NonML(ByVal typSpecialPrice As cls_SpecialPrice,
                                                       ByVal typConnection As DBStructure.clsConnectionVars) As String
        ' Builds text with the same SET list and WHERE [ID] condition as
        ' GetSQL_Update_SpecialPrice. A change to the column list in one of the two is not carried
        ' into the other.
        GetSQL_Update_SpecialPrice_NonML = ""

        Try
            With typSpecialPrice
                GetSQL_Update_SpecialPrice_NonML = " UPDATE [SpecialPrice] "
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & " SET "
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & "  [ProductID] = " & .ProductID
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [UOMID] = " & .UOMID
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [CustomerID] = " & .CustomerID
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [Price] = " & .Price.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [Active] = " & CInt(.Active)
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [LastUpdated] = " & "getdate() "
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & ", [UserID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & " WHERE "
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & " [ID] "
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & " = "
                GetSQL_Update_SpecialPrice_NonML = GetSQL_Update_SpecialPrice_NonML & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to generate delete SQL for SpecialPrice
    ''' </summary>
    ''' <param name="typSpecialPrice">The object to be used for delete</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SQL string to delete the data</returns>
    Friend Shared Function GetSQL_Delete_SpecialPrice(ByVal typSpecialPrice As cls_SpecialPrice,
                                                       ByVal typConnection As DBStructure.clsConnectionVars) As String
        ' Only builds the statement and does not run it. The single-row target depends solely on
        ' typSpecialPrice.ID, with no other column checked.
        GetSQL_Delete_SpecialPrice = ""

        Try
            GetSQL_Delete_SpecialPrice = " DELETE [SpecialPrice] "
            GetSQL_Delete_SpecialPrice = GetSQL_Delete_SpecialPrice & " WHERE "
            GetSQL_Delete_SpecialPrice = GetSQL_Delete_SpecialPrice & " [ID] = " & typSpecialPrice.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to get the SQL to pull data for SpecialPrice
    ''' </summary>
    ''' <param name="typConnection">The connection variable</param>
    ''' <param name="sCondition">The condition for selection</param>
    ''' <returns>SQL string to select the data</returns>
    Friend Shared Function GetSQL_SpecialPrice(ByVal typConnection As DBStructure.clsConnectionVars,
                                                Optional ByVal sCondition As String = "") As String
        ' Returns all ten stored columns. Populate_SpecialPrice reads each of them by name, so
        ' renaming or dropping a column here breaks that function. sCondition must bring its own
        ' WHERE, ORDER BY or other keywords; an empty one selects the whole table.
        GetSQL_SpecialPrice = ""

        Try
            GetSQL_SpecialPrice = " SELECT "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & "  [ID] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [ProductID] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [UOMID] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [CustomerID] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [Price] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [StartDate] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [EndDate] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [Active] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [LastUpdated] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & ", [UserID] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & " FROM [SpecialPrice] "
            GetSQL_SpecialPrice = GetSQL_SpecialPrice & sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to get SpecialPrice object for given ID
    ''' </summary>
    ''' <param name="lSpecialPriceID">SpecialPrice ID for which the object is to be fetched?</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SpecialPrice object instance</returns>
    Friend Shared Function GetSpecialPrice(ByVal lSpecialPriceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As cls_SpecialPrice
        ' Overload chosen when the argument is a Long. It turns the ID into a WHERE clause and
        ' delegates to the String overload below.
        GetSpecialPrice = New cls_SpecialPrice
        Try
            GetSpecialPrice = GetSpecialPrice(" WHERE [ID] = " & lSpecialPriceID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to get SpecialPrice object for given search clause
    ''' </summary>
    ''' <param name="sSearchClause">Search Criteria for search</param>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SpecialPrice object instance</returns>
    Friend Shared Function GetSpecialPrice(ByVal sSearchClause As String, ByVal typConnection As DBStructure.clsConnectionVars) As cls_SpecialPrice
        ' Passes the clause straight into the SELECT and reads row 0. When several rows match,
        ' which one is returned depends on the order the clause or the database yields.
        GetSpecialPrice = New cls_SpecialPrice

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SpecialPrice(typConnection, sSearchClause)

            GetSpecialPrice = Populate_SpecialPrice(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to get SpecialPrice Header object for given search clause
    ''' </summary>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>SpecialPrice object instance</returns>
    Friend Shared Function GetSpecialPrice(ByVal typPriceDetail As cls_SpecialPriceDetail, ByVal typConnection As DBStructure.clsConnectionVars) As cls_SpecialPrice
        ' Looks up a record by exact StartDate and EndDate plus ProductID and UOMID, not by
        ' overlap. This differs from IsExistSpecialPrice, which tests ranges. It returns row 0 of
        ' the ordered result, or a default object when nothing matches.
        GetSpecialPrice = New cls_SpecialPrice

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            Dim dtsDataset As DataSet

            With typPriceDetail
                sCondition = " WHERE "
                sCondition = sCondition & " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sCondition = sCondition & " AND [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sCondition = sCondition & " AND [ProductID] = " & .ProductID
                sCondition = sCondition & " AND [UOMID] = " & .UOMID
                ' With CustomerID 0 or below, no customer condition is added, so rows for every
                ' customer are returned. Ascending order then makes the row with the lowest
                ' CustomerID row 0. With a positive CustomerID, only that customer's rows can be
                ' returned.
                If (.CustomerID > 0) Then sCondition = sCondition & " AND [CustomerID] = " & .CustomerID
                'Ordering on CustomerID will ensure Customer-Specific Price is read first and then the Generic (all-customer) price
                'The UI took care of not letting the user enter a Generic/All-Customer price even if Customer-Specific price existed. (cls_specialprice.IsExistSpecialPrice)
                sCondition = sCondition & " ORDER BY CustomerID "
            End With
            sSQL = GetSQL_SpecialPrice(typConnection, sCondition)

            With typConnection.dbcConnector
                dtsDataset = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.FALSE
                        GetSpecialPrice = Populate_SpecialPrice(dtsDataset, typConnection, 0)
                    Case TrueFalseErrorType.Error
                        'Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This function is used to check if any overlapping records exist for the given dates
    ''' </summary>
    ''' <param name="typConnection">The connection variable</param>
    ''' <returns>True if record exists. False otherwise.</returns>
    Friend Shared Function IsExistSpecialPrice(ByVal typSpecialPrice As cls_SpecialPrice, ByVal lExcludeID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        ' Starts as True, and only a confirmed empty result sets it to False. A dataset error or
        ' an exception therefore reports that an overlapping record exists.
        IsExistSpecialPrice = True

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            With typSpecialPrice
                sSQL = "SELECT TOP 1 [ID] "
                sSQL = sSQL & " FROM"
                sSQL = sSQL & " [SpecialPrice]"
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " ProductID = " & .ProductID
                sSQL = sSQL & " AND UOMID = " & .UOMID
                ' Only rows for exactly this customer are compared. A generic row with CustomerID
                ' 0 does not clash with a customer-specific one, and Active is not checked, so
                ' inactive rows still block an overlap.
                sSQL = sSQL & " AND CustomerID = " & .CustomerID

                ' When editing, pass the record's own ID so it is not counted as overlapping
                ' itself. When inserting, pass 0 so nothing is excluded.
                If (lExcludeID > 0) Then sSQL = sSQL & " AND ID <> " & lExcludeID

                ' The three OR branches catch an existing range that contains the new start, one
                ' that contains the new end, and one that lies inside the new range. All
                ' comparisons are inclusive. With days as numbers and an existing row for 5 to 10:
                ' a new range 8 to 15 hits branch one, 1 to 7 hits branch two, and 1 to 20 hits
                ' branch three, while 11 to 15 matches none and returns False. A new range
                ' starting on day 10 still overlaps. Rows with a null StartDate or EndDate never
                ' satisfy these comparisons.
                sSQL = sSQL & " AND "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "   ( "
                sSQL = sSQL & "       [StartDate] <= " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL = sSQL & "       AND [EndDate] >= " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL = sSQL & "   ) "
                sSQL = sSQL & "   OR "
                sSQL = sSQL & "   ( "
                sSQL = sSQL & "       [StartDate] <= " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL = sSQL & "       AND [EndDate] >= " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL = sSQL & "   ) "
                sSQL = sSQL & "   OR "
                sSQL = sSQL & "   ( "
                sSQL = sSQL & "       [StartDate] >= " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL = sSQL & "       AND [EndDate] <= " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL = sSQL & "   ) "
                sSQL = sSQL & " ) "
            End With

            With typConnection.dbcConnector
                dtsDataset = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.TRUE
                        IsExistSpecialPrice = False
                    Case TrueFalseErrorType.Error
                        'Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                              .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                  ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one query whose first row is the price to use. The first SELECT takes the row for the
    ''' given customer, or the generic row when CustomerID is 0 or less. For a positive CustomerID,
    ''' a second SELECT adds the generic row. Each SELECT contributes at most one row.
    ''' </summary>
    Private Shared Function GetSQL_SearchSpecialPricing(typPriceDetail As IMS_PricingDetail, typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_SearchSpecialPricing = ""
        Try
            With typPriceDetail
                GetSQL_SearchSpecialPricing &= "SELECT TOP 1 * FROM [SpecialPrice]"
                GetSQL_SearchSpecialPricing &= " WHERE"
                ' StartDate is compared with the full PricingDate, time included, and EndDate with
                ' its date part only. For a pricing time of 10:30 on some day, a row starting at
                ' midnight that day and one ending at midnight that day both qualify.
                GetSQL_SearchSpecialPricing &= " [StartDate] <= " & typConnection.dbcConnector.Date2SQL(.PricingDate)
                GetSQL_SearchSpecialPricing &= " AND [EndDate] >= " & typConnection.dbcConnector.Date2SQL(.PricingDate.Date)
                GetSQL_SearchSpecialPricing &= " AND [ProductID] = " & .ProductID
                GetSQL_SearchSpecialPricing &= " AND [UOMID] = " & .UnitOfMeasureID
                GetSQL_SearchSpecialPricing &= " AND [Active] = 1"
                If .CustomerID > 0 Then
                    GetSQL_SearchSpecialPricing &= " AND [CustomerID] = " & .CustomerID
                Else
                    GetSQL_SearchSpecialPricing &= " AND [CustomerID] = 0"
                End If
                If .CustomerID > 0 Then
                    GetSQL_SearchSpecialPricing &= " UNION ALL "
                    GetSQL_SearchSpecialPricing &= "SELECT TOP 1 * FROM [SpecialPrice]"
                    GetSQL_SearchSpecialPricing &= " WHERE"
                    GetSQL_SearchSpecialPricing &= " [StartDate] <= " & typConnection.dbcConnector.Date2SQL(.PricingDate)
                    GetSQL_SearchSpecialPricing &= " AND [EndDate] >= " & typConnection.dbcConnector.Date2SQL(.PricingDate.Date)
                    GetSQL_SearchSpecialPricing &= " AND [ProductID] = " & .ProductID
                    GetSQL_SearchSpecialPricing &= " AND [UOMID] = " & .UnitOfMeasureID
                    GetSQL_SearchSpecialPricing &= " AND [CustomerID] = 0 "
                    GetSQL_SearchSpecialPricing &= " AND [Active] = 1"
                End If
                ' This ORDER BY sorts the combined UNION result. Descending order puts a positive
                ' CustomerID before 0, so when both rows exist, Rows(0) is the customer's row and
                ' the generic row follows.
                GetSQL_SearchSpecialPricing &= " ORDER BY [CustomerID] DESC"
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a result whose UnitPriceFound stays as constructed unless a row is found. The
    ''' requested unit is tried first. Only when nothing is found and the preference is YES does it
    ''' try the product's alternate sales unit, converting the price found there back to the
    ''' requested unit.
    ''' </summary>
    Friend Shared Function SearchSpecialPrice(ByVal typPriceDetail As IMS_PricingDetail, ByVal typConnection As DBStructure.clsConnectionVars) As IMS_PricingResult
        SearchSpecialPrice = New IMS_PricingResult
        Try
            Dim sSQL As String = ""
            ' The preference is read from the database only while the cache is NotSet, so later
            ' calls skip that lookup.
            If _ynUseAltSalesUOM = YesNoType.NotSet Then
                If clsClientPreferences.GetClientPrefDefaultID("USE_ALT_SALES_UOM", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    _ynUseAltSalesUOM = YesNoType.YES
                Else
                    _ynUseAltSalesUOM = YesNoType.NO
                End If
            End If

            Dim dtsSearchSpecialPricing As DataSet
            With typConnection.dbcConnector
                sSQL = GetSQL_SearchSpecialPricing(typPriceDetail, typConnection)

                dtsSearchSpecialPricing = .GetDataSet(sSQL)
                Dim tfeResult As TrueFalseErrorType = .DatasetIsEmpty(dtsSearchSpecialPricing)
                Select Case tfeResult
                    Case TrueFalseErrorType.FALSE
                        With dtsSearchSpecialPricing.Tables(0).Rows(0)
                            ' As in GetPriceByDetail, a null Price becomes 0 through Val but still
                            ' counts as found. Message always starts with the formatted currency
                            ' price and gains the short effective date only when StartDate is not
                            ' null.
                            SearchSpecialPrice.UnitPrice = CDec(Val(.Item("Price").ToString))
                            SearchSpecialPrice.UnitPriceFound = True
                            SearchSpecialPrice.Message = "Special Price - " & typConnection.chlHandler.MultiLingualObject.FormatNumber(SearchSpecialPrice.UnitPrice, "Currency")
                            If Not IsDBNull(.Item("StartDate")) Then
                                SearchSpecialPrice.UnitPriceEffectiveDate = CDate(.Item("StartDate"))
                                SearchSpecialPrice.Message &= " Effective Date " & typConnection.chlHandler.MultiLingualObject.FormatDate(SearchSpecialPrice.UnitPriceEffectiveDate, "Date_Short")
                            End If
                        End With
                    ' An empty first result leaves the result untouched unless the alternate unit
                    ' search below finds a row.
                    Case TrueFalseErrorType.TRUE
                        'Now Try Search with Alt Sales UOMID - No Need to try for PriceRuleResult.UnitDeliveryCharge
                        If _ynUseAltSalesUOM = YesNoType.YES Then
                            ' The requested unit is saved so it can be put back on typPriceDetail
                            ' straight after building the SQL. The query and the later conversion
                            ' run with the alternate unit, while the caller's detail ends with its
                            ' original UnitOfMeasureID.
                            Dim lRequestedUOMID As Long = typPriceDetail.UnitOfMeasureID
                            Dim lAltSalesParamUOMID As Long = clsProdAltUOM.GetAltSalesParamUOMID(typPriceDetail.ProductID, typPriceDetail.UnitOfMeasureID, typConnection)
                            ' A returned ID of 0 or less means no alternate unit applies, and the
                            ' search ends with no price found.
                            If lAltSalesParamUOMID > 0 Then
                                typPriceDetail.UnitOfMeasureID = lAltSalesParamUOMID
                                sSQL = GetSQL_SearchSpecialPricing(typPriceDetail, typConnection)
                                typPriceDetail.UnitOfMeasureID = lRequestedUOMID
                                dtsSearchSpecialPricing = typConnection.dbcConnector.GetDataSet(sSQL)
                                ' Only a non-empty result is handled. An empty result or an error
                                ' on this second query is not reported, and the result is returned
                                ' as not found.
                                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSearchSpecialPricing)
                                    Case TrueFalseErrorType.FALSE
                                        With dtsSearchSpecialPricing.Tables(0).Rows(0)
                                            SearchSpecialPrice.UnitPrice = CDec(Val(.Item("Price").ToString))
                                            SearchSpecialPrice.UnitPriceFound = True
                                            SearchSpecialPrice.Message = "Special Price - " & typConnection.chlHandler.MultiLingualObject.FormatNumber(SearchSpecialPrice.UnitPrice, "Currency")
                                            If Not IsDBNull(.Item("StartDate")) Then
                                                SearchSpecialPrice.UnitPriceEffectiveDate = CDate(.Item("StartDate"))
                                                SearchSpecialPrice.Message &= " Effective Date " & typConnection.chlHandler.MultiLingualObject.FormatDate(SearchSpecialPrice.UnitPriceEffectiveDate, "Date_Short")
                                            End If

                                            ' Passes the requested unit, the alternate unit, the
                                            ' product and the price found for the alternate unit
                                            ' to GetUnitOfMeasureQty, and keeps its return as the
                                            ' final UnitPrice. Message was formatted before this
                                            ' line, so its text shows the price as found for the
                                            ' alternate unit.
                                            SearchSpecialPrice.UnitPrice = clsUnitOfMeasure.GetUnitOfMeasureQty(lRequestedUOMID, lAltSalesParamUOMID, typPriceDetail.ProductID, SearchSpecialPrice.UnitPrice, typConnection)
                                        End With
                                End Select
                            End If
                        End If
                    ' A dataset error on the first query is reported, and the result is returned
                    ' as not found without trying the alternate unit.
                    Case TrueFalseErrorType.Error
                        'Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region
End Class
End Namespace
