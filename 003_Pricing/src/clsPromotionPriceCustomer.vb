' Reads and writes rows of the PromotionPriceCustomer table, whose columns tie a PromotionPriceID
' to a CustomerID, CustomerGroupID and DeliveryRunID. The GetSQL_ functions only build SQL text by
' concatenating field values. Insert, Update and Save pass that text to
' typConnection.dbcConnector. The Get functions run the SELECT text, take the resulting DataView
' and hand its first row to Populate_PromotionPriceCustomer. Every function catches its own
' exceptions and passes them to typConnection.chlHandler.Err_Handler, so callers see a failure as
' a False result, a partial or empty string, or a record left at default values.
Namespace Pricing
Public Class clsPromotionPriceCustomer
#Region " Populate Data "
    ''' <summary>
    ''' Copies row iRow of the view into a new record, and returns that record even when nothing is
    ''' read. An out-of-range row leaves every field at its default, so a query with no matches
    ''' yields a record with ID 0 rather than Nothing. Example: with 3 rows, iRow 2 passes the Count
    ''' &gt; iRow test (3 &gt; 2) and iRow 3 does not (3 &gt; 3 is false).
    ''' </summary>
    Public Shared Function Populate_PromotionPriceCustomer(ByVal dtvLines As DataView, _
       ByVal iRow As Integer, ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceCustomer
        Dim aRowView As DataRowView
        Dim typPromotionPriceCustomer As cls_PromotionPriceCustomer

        typPromotionPriceCustomer = New cls_PromotionPriceCustomer
            Try
                ' A null view or table is treated as a failed query: the connector's last error
                ' exception is reported, and Exit Try skips straight to returning the empty
                ' record.
                If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                End If

                If dtvLines.Count > iRow Then
                    aRowView = dtvLines.Item(iRow)
                    ' CLng throws on a DBNull column and the exception is caught below, so fields
                    ' assigned before it keep their values and the later ones stay at their
                    ' defaults.
                    typPromotionPriceCustomer.ID = CLng(aRowView("ID"))
                    typPromotionPriceCustomer.PromotionPriceID = CLng(aRowView("PromotionPriceID"))
                    typPromotionPriceCustomer.CustomerID = CLng(aRowView("CustomerID"))
                    typPromotionPriceCustomer.CustomerGroupID = CLng(aRowView("CustomerGroupID"))
                    typPromotionPriceCustomer.DeliveryRunID = CLng(aRowView("DeliveryRunID"))
                    aRowView = Nothing
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return typPromotionPriceCustomer

    End Function

#End Region

#Region " Update Data "
    ''' <summary>
    ''' Overwrites the row matched by the record's ID with the record's current values. It returns
    ''' ExecSQL's result and reports the connector's error exception when that result is False; an
    ''' exception raised here also returns False.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceCustomer(ByVal typPromotionPriceCustomer As cls_PromotionPriceCustomer, _
     ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean
        bResult = False
            Try
                sSQL = GetSQL_Update_PromotionPriceCustomer(typPromotionPriceCustomer, typConnection)
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)

                If Not bResult Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return bResult

    End Function

#End Region

#Region " Insert Data "
    ''' <summary>
    ''' Adds a new row built from the record. The record's ID is not written and is not set
    ''' afterwards, so the object does not learn the new row's ID. Result handling is the same as in
    ''' UpdatePromotionPriceCustomer.
    ''' </summary>
    Public Shared Function InsertPromotionPriceCustomer(ByVal typPromotionPriceCustomer As cls_PromotionPriceCustomer, _
                                    ByVal typConnection As DBStructure.clsConnectionVars) As Boolean

        Dim sSQL As String
        Dim bResult As Boolean
        bResult = False
            Try
                sSQL = GetSQL_Insert_PromotionPriceCustomer(typPromotionPriceCustomer, typConnection)
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)
                If Not bResult Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)
            End Try

        Return bResult
    End Function


#End Region


#Region " Save "
    ''' <summary>
    ''' Replaces the whole customer list of a promotion. It first deletes every row carrying the
    ''' promotion's ID, then inserts one row per entry in typPromotionPrice.Customers, each through
    ''' its own ExecTransaction call. typPromotionPrice.ID must already be set, because it is
    ''' stamped onto each customer object before that object's insert.
    ''' </summary>
    Public Shared Function SavePromotionPriceCustomers(typPromotionPrice As cls_PromotionPrice,
                                                       typConnection As DBStructure.clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult As Boolean
            sSQL = GetSQL_Delete_PromotionPriceCustomer(typPromotionPrice.ID, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' When the delete fails, no inserts are attempted.
            If Not bResult Then
                Return False
            End If

            For Each typCustomer As cls_PromotionPriceCustomer In typPromotionPrice.Customers
                typCustomer.PromotionPriceID = typPromotionPrice.ID

                sSQL = GetSQL_Insert_PromotionPriceCustomer(typCustomer, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bResult Then
                    ' The delete has already run, so after a failed insert the table holds only
                    ' the customers inserted before it. With an empty Customers list the loop
                    ' never runs and the delete's result is returned.
                    Exit For
                End If
            Next

            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception; Nothing converts to False for a Boolean return.
        Return Nothing

    End Function

#End Region

#Region " SQL "
    ''' <summary>
    ''' Builds an INSERT of four columns with the values as bare numbers. Example: PromotionPriceID
    ''' 12, CustomerID 40, CustomerGroupID 0 and DeliveryRunID 0 produce VALUES ( 12, 40, 0, 0 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPriceCustomer(ByVal typPromotionPriceCustomer As cls_PromotionPriceCustomer, _
      ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
            Try
                With typPromotionPriceCustomer
                    sSQL = " INSERT INTO [PromotionPriceCustomer] "
                    sSQL += " ( "
                    sSQL += "  [PromotionPriceID] "
                    sSQL += ", [CustomerID] "
                    sSQL += ", [CustomerGroupID] "
                    sSQL += ", [DeliveryRunID] "
                    sSQL += " ) "
                    sSQL += " VALUES "
                    sSQL += " ( "
                    sSQL += "  " & CStr(.PromotionPriceID)
                    sSQL += ", " & CStr(.CustomerID)
                    sSQL += ", " & CStr(.CustomerGroupID)
                    sSQL += ", " & CStr(.DeliveryRunID)
                    sSQL += " ) "
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Sets all four non-key columns and targets only the row whose ID equals the record's ID; for
    ''' example, ID 5 ends the text with WHERE [ID] = 5.
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPriceCustomer(ByVal typPromotionPriceCustomer As cls_PromotionPriceCustomer, _
       ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
            Try
                With typPromotionPriceCustomer
                    sSQL = " UPDATE [PromotionPriceCustomer] "
                    sSQL += " SET "
                    sSQL += "  [PromotionPriceID] = " & CStr(.PromotionPriceID)
                    sSQL += ", [CustomerID] = " & CStr(.CustomerID)
                    sSQL += ", [CustomerGroupID] = " & CStr(.CustomerGroupID)
                    sSQL += ", [DeliveryRunID] = " & CStr(.DeliveryRunID)
                    sSQL += " WHERE "
                    sSQL += " [ID] "
                    sSQL += " = "
                    sSQL += CStr(.ID)
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Removes every row of one promotion, keyed on PromotionPriceID rather than on the row ID.
    ''' SavePromotionPriceCustomers relies on this to clear the old list before inserting the new
    ''' one.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPriceCustomer(ByVal lPromotionPriceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
            Try
                sSQL = " DELETE [PromotionPriceCustomer] "
                sSQL += " WHERE "
                sSQL += " [PromotionPriceID] = " & CStr(lPromotionPriceID)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)
            End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must supply its own leading
    ''' keyword such as WHERE. The default empty string selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPriceCustomer(ByVal typConnection As DBStructure.clsConnectionVars, _
     Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        sSQL = ""
            Try
                sSQL = " SELECT "
                sSQL += "  [ID] "
                sSQL += ", [PromotionPriceID] "
                sSQL += ", [CustomerID] "
                sSQL += ", [CustomerGroupID] "
                sSQL += ", [DeliveryRunID] "
                sSQL += " FROM [PromotionPriceCustomer] "
                sSQL += sCondition

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return sSQL

    End Function

#End Region

#Region " Get "
    ''' <summary>
    ''' Looks up one row by ID through the string overload. An unmatched ID returns a new record
    ''' with ID 0.
    ''' </summary>
    Public Shared Function GetPromotionPriceCustomer(ByVal lPromotionPriceCustomerID As Long, _
      ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceCustomer
        Dim typPromotionPriceCustomer As cls_PromotionPriceCustomer
        typPromotionPriceCustomer = New cls_PromotionPriceCustomer

            Try
                typPromotionPriceCustomer = GetPromotionPriceCustomer(" WHERE [ID] = " & CStr(lPromotionPriceCustomerID), _
                 typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return typPromotionPriceCustomer

    End Function
    ''' <summary>
    ''' Runs the SELECT with the caller's clause and keeps only the first row, ignoring any further
    ''' matches. A null view is reported inside Populate_PromotionPriceCustomer.
    ''' </summary>
    Public Shared Function GetPromotionPriceCustomer(ByVal sSearchClause As String, _
     ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceCustomer
        Dim sSQL As String
        Dim dtvLines As DataView
        Dim typPromotionPriceCustomer As cls_PromotionPriceCustomer
        typPromotionPriceCustomer = New cls_PromotionPriceCustomer

        sSQL = ""
            Try
                sSQL = GetSQL_PromotionPriceCustomer(typConnection, sSearchClause)
                dtvLines = typConnection.dbcConnector.GetDataView(sSQL)
                typPromotionPriceCustomer = Populate_PromotionPriceCustomer(dtvLines, 0, typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return typPromotionPriceCustomer

    End Function
#End Region

End Class
End Namespace
