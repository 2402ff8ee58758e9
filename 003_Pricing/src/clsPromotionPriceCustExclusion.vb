' Reads, writes and rebuilds the customer exclusion rows of a promotion price in the
' PromotionPriceCustExclusion table. The GetSQL_ functions build SQL text from field values, and
' the Insert, Update and Save functions send it through the connector in typConnection. Failures
' are reported through its handler rather than thrown. Single inserts and updates run through
' ExecSQL with no transaction calls, while SavePromotionPriceCustExclusions deletes and reinserts
' a promotion's whole set through ExecTransaction.
Option Explicit On
Option Strict On
Namespace Pricing
Public Class clsPromotionPriceCustExclusion

    ''' <summary>
    ''' Fills a new object from row iRow using CLng on each column. A null view or table is reported
    ''' with the connector's last error, and an iRow at or beyond Count returns the object unfilled.
    ''' A DBNull column throws InvalidCastException, which is reported, leaving the later fields
    ''' unset.
    ''' </summary>
    Public Shared Function Populate_PromotionPriceCustExclusion(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceCustExclusion
        Dim typPromotionPriceCustExclusion As New cls_PromotionPriceCustExclusion
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                With dtvLines.Item(iRow)
                    typPromotionPriceCustExclusion.ID = CLng(.Item("ID"))
                    typPromotionPriceCustExclusion.PromotionPriceID = CLng(.Item("PromotionPriceID"))
                    typPromotionPriceCustExclusion.CustomerID = CLng(.Item("CustomerID"))
                    typPromotionPriceCustExclusion.CustomerGroupID = CLng(.Item("CustomerGroupID"))
                    typPromotionPriceCustExclusion.DeliveryRunID = CLng(.Item("DeliveryRunID"))
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPromotionPriceCustExclusion
    End Function

    ''' <summary>
    ''' Executes the UPDATE directly with ExecSQL, with no transaction begun or rolled back here. A
    ''' False result is reported with the connector's error and returned.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As cls_PromotionPriceCustExclusion, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PromotionPriceCustExclusion(typPromotionPriceCustExclusion, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs a single INSERT through ExecSQL, with the same report-and-return-False handling as the
    ''' update.
    ''' </summary>
    Public Shared Function InsertPromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As cls_PromotionPriceCustExclusion, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PromotionPriceCustExclusion(typPromotionPriceCustExclusion, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database assigns it. If building fails, the caller
    ''' gets whatever sSQL held at that point, possibly a partial statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As cls_PromotionPriceCustExclusion, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPromotionPriceCustExclusion
                sSQL = " INSERT INTO [PromotionPriceCustExclusion] "
                sSQL &= " ( "
                sSQL &= "  [PromotionPriceID] "
                sSQL &= ", [CustomerID] "
                sSQL &= ", [CustomerGroupID] "
                sSQL &= ", [DeliveryRunID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.PromotionPriceID)
                sSQL &= ", " & CStr(.CustomerID)
                sSQL &= ", " & CStr(.CustomerGroupID)
                sSQL &= ", " & CStr(.DeliveryRunID)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all four data columns of the row whose ID matches. For ID 12 the statement ends
    ''' in WHERE [ID] = 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPriceCustExclusion(ByVal typPromotionPriceCustExclusion As cls_PromotionPriceCustExclusion, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPromotionPriceCustExclusion
                sSQL = " UPDATE [PromotionPriceCustExclusion] "
                sSQL &= " SET "
                sSQL &= "  [PromotionPriceID] = " & CStr(.PromotionPriceID)
                sSQL &= ", [CustomerID] = " & CStr(.CustomerID)
                sSQL &= ", [CustomerGroupID] = " & CStr(.CustomerGroupID)
                sSQL &= ", [DeliveryRunID] = " & CStr(.DeliveryRunID)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = " & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes all exclusions of one promotion, keyed on PromotionPriceID rather than on the row
    ''' ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPriceCustExclusion(ByVal lPromotionPriceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [PromotionPriceCustExclusion] "
            sSQL &= " WHERE "
            sSQL &= " [PromotionPriceID] = " & CStr(lPromotionPriceID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition follows the FROM clause unchanged and must begin with its own keyword, such as
    ''' WHERE. Left empty, it selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPriceCustExclusion(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PromotionPriceID] "
            sSQL &= ", [CustomerID] "
            sSQL &= ", [CustomerGroupID] "
            sSQL &= ", [DeliveryRunID] "
            sSQL &= " FROM [PromotionPriceCustExclusion] "
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Replaces a promotion's exclusions by deleting them all, then inserting each entry of
    ''' CustExclusions after setting its PromotionPriceID to the parent ID. Transaction begin,
    ''' commit and rollback are not done here. The loop stops at the first failed insert and returns
    ''' False, with the earlier inserts already executed. An empty list returns the delete's result.
    ''' </summary>
    Public Shared Function SavePromotionPriceCustExclusions(ByVal typPromotionPrice As cls_PromotionPrice, ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_PromotionPriceCustExclusion(typPromotionPrice.ID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess = True Then
                For Each typPromotionPriceCustomerExclusion As cls_PromotionPriceCustExclusion In typPromotionPrice.CustExclusions
                    typPromotionPriceCustomerExclusion.PromotionPriceID = typPromotionPrice.ID
                    sSQL = GetSQL_Insert_PromotionPriceCustExclusion(typPromotionPriceCustomerExclusion, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bSuccess = False Then
                        Exit For
                    End If
                Next
            End If


            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Exceptions are reported and turned into False, so callers see the same failure
            ' signal as a failed statement.
            Return False
        End Try
    End Function

End Class
End Namespace
