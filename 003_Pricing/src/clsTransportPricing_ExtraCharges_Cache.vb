' Caches the whole ExtraCharge table for the process and returns extra charges by ID or by a
' filter expression. Both lookups call EnsureDataIsLoaded, which re-reads the table after Reset or
' when no DataSet is held. They then filter the shared DefaultView under _objLock, the same lock
' held while the DataSet is replaced. Errors go to the connection's error handler and leave the
' caller with an empty cls_ExtraCharge.
Namespace Pricing
    Public Class clsTransportPricing_ExtraCharges_Cache

        Private Shared _dtsDataset As DataSet = New DataSet
        Private Shared _bResetOnNextCall As Boolean = True
        Private Shared ReadOnly _objLock As Object = New Object

        Public Shared Sub Reset()
            _bResetOnNextCall = True
        End Sub

        Public Shared Function GetCharge(ByVal sFilterCondition As String, ByVal typConnection As DBStructure.clsConnectionVars) As DBStructure.cls_ExtraCharge
            GetCharge = New DBStructure.cls_ExtraCharge
            Try

                If EnsureDataIsLoaded(typConnection) = False Then Exit Function

                SyncLock _objLock
                    Dim dvw As DataView
                    dvw = _dtsDataset.Tables(0).DefaultView

                    dvw.RowFilter = sFilterCondition

                    ' Any number of matches is accepted, and the first row is used.
                    If dvw.Count > 0 Then
                        GetCharge = DBStructure.clsExtraCharge.Populate_ExtraCharge(dvw(0).Row, typConnection)
                    End If
                End SyncLock
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Shared Function GetCharge(ByVal lExtraChargeID As Int64, ByVal typConnection As DBStructure.clsConnectionVars) As DBStructure.cls_ExtraCharge
            GetCharge = New DBStructure.cls_ExtraCharge
            Try

                If EnsureDataIsLoaded(typConnection) = False Then Exit Function

                SyncLock _objLock
                    Dim dvw As DataView
                    dvw = _dtsDataset.Tables(0).DefaultView
                    dvw.RowFilter = "ID = " & lExtraChargeID.ToString

                    ' Unlike the filter overload, an ID must match exactly one row; zero or
                    ' duplicate rows give the empty object.
                    If dvw.Count = 1 Then
                        GetCharge = DBStructure.clsExtraCharge.Populate_ExtraCharge(dvw(0).Row, typConnection)
                    End If
                End SyncLock
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Private Shared Function EnsureDataIsLoaded(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
            EnsureDataIsLoaded = False
            Try
                ' A newly constructed DataSet is not Nothing, so the first load depends on the
                ' flag starting True.
                If _bResetOnNextCall OrElse _dtsDataset Is Nothing Then
                    ' The flag is cleared before loading, so a Reset made during the load
                    ' causes another load.
                    _bResetOnNextCall = False
                    SyncLock _objLock
                        ' All rows are loaded, with no Active filter. If GetDataSet throws, the
                        ' previous DataSet is kept, this function returns False, and the lookup
                        ' returns its empty object.
                        _dtsDataset = typConnection.dbcConnector.GetDataSet("SELECT * FROM [ExtraCharge]")
                    End SyncLock
                End If
                EnsureDataIsLoaded = True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

    End Class
End Namespace
