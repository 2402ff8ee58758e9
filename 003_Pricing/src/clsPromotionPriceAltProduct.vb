' Reads, writes and rebuilds the alternative-product rows of a promotion price in the
' PromotionPriceAltProduct table. The GetSQL_ functions build SQL text by concatenating field
' values. The other functions pass that text to the connector held in typConnection and report
' failures through its handler instead of throwing. Reading runs GetSQL_PromotionPriceAltProduct,
' then GetDataView, then Populate_PromotionPriceAltProduct for each row. Single inserts and
' updates each wrap one statement in their own transaction, while SavePromotionPriceAltProducts
' replaces a promotion's whole set by deleting and then reinserting.
Option Explicit On
Option Strict On

Namespace Pricing
Public Class clsPromotionPriceAltProduct

    ''' <summary>
    ''' Copies row iRow of the view into a new object, converting each column with CLng. A null view
    ''' or table is reported using the connector's last error. An iRow at or beyond Count is not
    ''' treated as an error and returns the new object unfilled. A DBNull column makes CLng throw
    ''' InvalidCastException, which is reported, and the object comes back with only the fields set
    ''' before that column.
    ''' </summary>
    Public Shared Function Populate_PromotionPriceAltProduct(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceAltProduct
        Dim typPromotionPriceAltProduct As New cls_PromotionPriceAltProduct
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                With dtvLines.Item(iRow)
                    typPromotionPriceAltProduct.ID = CLng(.Item("ID"))
                    typPromotionPriceAltProduct.PromotionPriceID = CLng(.Item("PromotionPriceID"))
                    typPromotionPriceAltProduct.ProductID = CLng(.Item("ProductID"))
                    typPromotionPriceAltProduct.ProductGroupID = CLng(.Item("ProductGroupID"))
                    typPromotionPriceAltProduct.UOMID = CLng(.Item("UOMID"))
                    typPromotionPriceAltProduct.ProductStyleID = CLng(.Item("ProductStyleID"))
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceAltProduct
    End Function
    ''' <summary>
    ''' Runs the UPDATE inside its own transaction, and commit is tried only if the statement
    ''' succeeded. A False from either step rolls back and reports the connector's error, and an
    ''' exception also rolls back. Returns True only when both execute and commit returned True.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As cls_PromotionPriceAltProduct, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_PromotionPriceAltProduct(typPromotionPriceAltProduct, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn = True Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Uses the same begin, execute, commit-or-rollback sequence as the update, for one INSERT. On
    ''' failure the connector's stored error is reported and then cleared.
    ''' </summary>
    Public Shared Function InsertPromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As cls_PromotionPriceAltProduct, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_PromotionPriceAltProduct(typPromotionPriceAltProduct, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn = True Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Replaces all alternative products of a promotion by deleting every row with its ID, then
    ''' inserting each item of AltProducts in order. Statements go through ExecTransaction, but no
    ''' transaction is begun, committed or rolled back here, so those steps belong to the caller.
    ''' Stops at the first failed insert, with the earlier inserts already executed. With an empty
    ''' AltProducts, the result is that of the delete alone.
    ''' </summary>
    Public Shared Function SavePromotionPriceAltProducts(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_PromotionPriceAltProduct(typPromotionPrice.ID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess = True Then
                For Each typPromotionPriceAltProduct As cls_PromotionPriceAltProduct In typPromotionPrice.AltProducts
                    ' Each item is stamped with the parent's ID before its INSERT is built, so the
                    ' objects in AltProducts are changed as well.
                    typPromotionPriceAltProduct.PromotionPriceID = typPromotionPrice.ID
                    sSQL = GetSQL_Insert_PromotionPriceAltProduct(typPromotionPriceAltProduct, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bSuccess = False Then
                        Exit For
                    End If
                Next
            End If


            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function GetPromotionAltProducts(ByVal lPromotionPriceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As List(Of cls_PromotionPriceAltProduct)
        Dim typPromotionProducts As New List(Of cls_PromotionPriceAltProduct)
        Try
            Dim sSQL As String = ""
            ' The condition is appended straight after the FROM clause, which ends in a space. For
            ' ID 42 the query ends with FROM [PromotionPriceAltProduct] WHERE PromotionPriceID =
            ' 42.
            sSQL = GetSQL_PromotionPriceAltProduct(typConnection, "WHERE PromotionPriceID = " & CStr(lPromotionPriceID))
            Dim dtvPromotionPriceAltProducts As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            ' A missing view or table is reported and returns an empty list, which looks the same
            ' as a promotion with no rows.
            If dtvPromotionPriceAltProducts Is Nothing OrElse dtvPromotionPriceAltProducts.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typPromotionProducts
            End If
            For i As Integer = 0 To dtvPromotionPriceAltProducts.Count - 1
                Dim typPromotionPriceAltProduct As cls_PromotionPriceAltProduct = Populate_PromotionPriceAltProduct(dtvPromotionPriceAltProducts, i, typConnection)
                typPromotionProducts.Add(typPromotionPriceAltProduct)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionProducts
    End Function

    ''' <summary>
    ''' ID is not in the column list, so the database assigns it. Values go in as bare numbers from
    ''' CStr, without quoting.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As cls_PromotionPriceAltProduct, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPromotionPriceAltProduct
                sSQL = " INSERT INTO [PromotionPriceAltProduct] "
                sSQL &= " ( "
                sSQL &= "  [PromotionPriceID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [ProductGroupID] "
                sSQL &= ", [UOMID] "
                sSQL &= ", [ProductStyleID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.PromotionPriceID)
                sSQL &= ", " & CStr(.ProductID)
                sSQL &= ", " & CStr(.ProductGroupID)
                sSQL &= ", " & CStr(.UOMID)
                sSQL &= ", " & CStr(.ProductStyleID)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On error the caller receives an EXEC of LogCriticalError naming this method instead
            ' of a half-built INSERT, so executing the result still runs a complete statement.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all five data columns of the single row whose ID matches .ID. For ID 7 the
    ''' statement ends in WHERE [ID] = 7, and .ID is turned into text by the &amp; operator rather
    ''' than by CStr.
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPriceAltProduct(ByVal typPromotionPriceAltProduct As cls_PromotionPriceAltProduct, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPromotionPriceAltProduct
                sSQL = " UPDATE [PromotionPriceAltProduct] "
                sSQL &= " SET "
                sSQL &= "  [PromotionPriceID] = " & CStr(.PromotionPriceID)
                sSQL &= ", [ProductID] = " & CStr(.ProductID)
                sSQL &= ", [ProductGroupID] = " & CStr(.ProductGroupID)
                sSQL &= ", [UOMID] = " & CStr(.UOMID)
                sSQL &= ", [ProductStyleID] = " & CStr(.ProductStyleID)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Removes every row of one promotion, not a single row, which SavePromotionPriceAltProducts
    ''' relies on before reinserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPriceAltProduct(ByVal lPromotionPriceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [PromotionPriceAltProduct] "
            sSQL &= " WHERE "
            sSQL &= " [PromotionPriceID] = " & CStr(lPromotionPriceID)
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended exactly as given, so it must supply its own WHERE or other keyword.
    ''' Left empty, it selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPriceAltProduct(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PromotionPriceID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [ProductGroupID] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [ProductStyleID] "
            sSQL &= " FROM [PromotionPriceAltProduct] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up one row by ID through the clause overload. The local object is returned only if
    ''' that call throws, and then it is an empty object.
    ''' </summary>
    Public Shared Function GetPromotionPriceAltProduct(ByVal lPromotionPriceAltProductID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceAltProduct
        Dim typPromotionPriceAltProduct As New cls_PromotionPriceAltProduct
        Try
            Return GetPromotionPriceAltProduct(" WHERE [ID] = " & CStr(lPromotionPriceAltProductID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceAltProduct
    End Function

    ''' <summary>
    ''' Only the first row of the result is used. If nothing matches, Populate returns its unfilled
    ''' new object, so an empty object rather than Nothing signals no match.
    ''' </summary>
    Public Shared Function GetPromotionPriceAltProduct(ByVal sSearchClause As String, ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceAltProduct
        Dim typPromotionPriceAltProduct As New cls_PromotionPriceAltProduct
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PromotionPriceAltProduct(typConnection, sSearchClause)
            typPromotionPriceAltProduct = clsPromotionPriceAltProduct.Populate_PromotionPriceAltProduct(typConnection.dbcConnector.GetDataView(sSQL), 0, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceAltProduct
    End Function


End Class
End Namespace
