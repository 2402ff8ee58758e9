' Finds the chargeable commodity for a commodity by walking up its parent chain to the top
' ancestor. The detailed overload returns both ID and code. It reuses the caller's code, or fills
' it in when the commodity has no parent. The ID-only overload wraps it. Both overloads take an
' optional commodity variables object and create one when none is passed. Because the parameter is
' ByRef, the caller gets the created object back and can reuse it on later calls.
Namespace Pricing
Public Class clsCommodityFunction
    Public Shared Function GetChargeableCommodity(lCommodityID As Long, ByRef sCommodityCode As String, typConnection As DBStructure.clsConnectionVars _
                                                  , Optional ByRef typCommodityVar As clsCommodityVariables = Nothing) As cls_ConsignmentLineCommodityChargeDetail
        Dim typCommodityChargeDetail As cls_ConsignmentLineCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail

        Try
            Dim bReturn As Boolean = True
            Dim lCommodity_Temp As Long = lCommodityID
            Dim lCommodity_Parent As Long

            If IsNothing(typCommodityVar) Then
                typCommodityVar = New clsCommodityVariables(typConnection)
            End If

            While bReturn = True
                ' The parent ID comes from NumField3 through Val. A zero or non-numeric value ends
                ' the walk. For example, commodity 5 with parent 3, where 3 has no parent,
                ' resolves to 3.
                lCommodity_Parent = Val(typCommodityVar.GetCommodity(lCommodity_Temp, ManageParameters.ReturnTypes.NumField3).ToString())
                If lCommodity_Parent > 0 Then
                    bReturn = True
                    ' A commodity whose parent is itself stops the walk at that commodity.
                    If lCommodity_Temp = lCommodity_Parent Then
                        bReturn = False
                    End If
                    lCommodity_Temp = lCommodity_Parent
                Else
                    bReturn = False
                End If
            End While

            ' The code is looked up again only when the walk moved to an ancestor. Otherwise the
            ' supplied or filled sCommodityCode is used.
            If Not lCommodityID = lCommodity_Temp Then
                typCommodityChargeDetail.ChargeableCommodityID = lCommodity_Temp
                typCommodityChargeDetail.ChargeableCommodityCode = typCommodityVar.GetCommodity(lCommodity_Temp, ManageParameters.ReturnTypes.CODE)
            Else
                typCommodityChargeDetail.ChargeableCommodityID = lCommodityID

                If sCommodityCode = "" Then
                    sCommodityCode = typCommodityVar.GetCommodity(lCommodity_Temp, ManageParameters.ReturnTypes.CODE)
                End If

                typCommodityChargeDetail.ChargeableCommodityCode = sCommodityCode

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCommodityChargeDetail
    End Function

    ''' <summary>
    ''' Returns only the chargeable ID. If an exception occurs, it falls back to the input ID.
    ''' </summary>
    Public Shared Function GetChargeableCommodity(lCommodityID As Long, typConnection As DBStructure.clsConnectionVars, Optional ByRef typCommodityVar As clsCommodityVariables = Nothing) As Long

        Dim lCommodity_Chargeable As Long = lCommodityID

        Try
            Dim sCommodityCode As String = ""
            Dim typCommodityChargeDetail As cls_ConsignmentLineCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail
            typCommodityChargeDetail = GetChargeableCommodity(lCommodityID, sCommodityCode, typConnection, typCommodityVar)
            lCommodity_Chargeable = typCommodityChargeDetail.ChargeableCommodityID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lCommodity_Chargeable

    End Function

End Class
End Namespace
