' Keeps process-wide copies of the active ChargeZone and PickupDeliveryArea rows and answers
' charge-zone lookups by ID, by depot pair, by area pair or by a raw filter expression. Every
' lookup first calls EnsureDataIsLoaded, which runs LoadData to reload both tables when Reset has
' been called or when either DataSet has no table yet. The lookup then filters the shared
' DefaultView of the cached table. RowFilter changes that one shared view, so each filter-and-read
' runs under its table's lock, which is the same lock LoadData holds while swapping in a new
' DataSet. Failures go to the connection's error handler, and the caller gets an empty
' cls_ChargeZone.
Option Explicit On


Namespace Pricing
    Public Class clsTransportPricing_ChargeZone_Cache

        ''' <summary>
        ''' Both DataSets start with no tables, which EnsureDataIsLoaded treats as not yet loaded;
        ''' LoadData replaces each one with a new DataSet rather than filling it.
        ''' </summary>
        Private Shared _dtsChargeZone As DataSet = New DataSet
        Private Shared _dtsPickupDeliveryArea As DataSet = New DataSet
        Private Shared ReadOnly _objChargeZoneLock As New Object
        Private Shared ReadOnly _objPickupDeliveryAreaLock As New Object
        ''' <summary>
        ''' Starts True so the first lookup loads; Reset only sets it, which defers the reload to
        ''' the next lookup.
        ''' </summary>
        Private Shared _bResetOnNextCall As Boolean = True

        Public Shared Sub Reset()
            _bResetOnNextCall = True
        End Sub

        Public Shared Function GetChargeZone(ByVal lChargeZoneID As Int64, ByVal typConnection As DBStructure.clsConnectionVars) As DBStructure.cls_ChargeZone
            GetChargeZone = New DBStructure.cls_ChargeZone
            Try
                ' Builds a filter such as "[ID] = 42" and delegates to the filter overload, so an
                ' unknown ID yields the empty object created above.
                GetChargeZone = GetChargeZone("[ID] = " & lChargeZoneID, typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Shared Function GetChargeZone(ByVal sFilterCondition As String, ByVal typConnection As DBStructure.clsConnectionVars) As DBStructure.cls_ChargeZone
            GetChargeZone = New DBStructure.cls_ChargeZone
            Try

                If EnsureDataIsLoaded(typConnection) = False Then Exit Function

                ' DefaultView belongs to the shared table, so setting RowFilter and reading the
                ' match happen together under the lock; otherwise another thread's filter could
                ' replace this one before dvw(0) is read.
                SyncLock _objChargeZoneLock
                    Dim dvw As DataView
                    dvw = _dtsChargeZone.Tables(0).DefaultView

                    dvw.RowFilter = sFilterCondition

                    ' With several matches only the first row of the view is used; with none, the
                    ' empty object from above is returned.
                    If dvw.Count > 0 Then
                        GetChargeZone = DBStructure.clsChargeZone.Populate_ChargeZone(dvw(0).Row, typConnection)
                    End If
                End SyncLock
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Shared Function GetChargeZoneByDepot(ByVal lFromDepotID As Int64,
                                                    ByVal lToDepotID As Int64,
                                                    ByVal typConnection As DBStructure.clsConnectionVars) As DBStructure.cls_ChargeZone
            GetChargeZoneByDepot = New DBStructure.cls_ChargeZone
            Try
                ' Produces, for example, "FromDepotID = 4 AND ToDepotID = 11".
                GetChargeZoneByDepot = GetChargeZone("" &
                                               "FromDepotID = " & lFromDepotID &
                                               " AND ToDepotID = " & lToDepotID,
                                               typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Public Shared Function GetChargeZoneByArea(ByVal lFromAreaID As Long,
                                                    ByVal lToAreaID As Long,
                                                    ByVal lDebtorID As Long,
                                                    ByVal typConnection As DBStructure.clsConnectionVars) As DBStructure.cls_ChargeZone
            Dim lFromDeliveryZoneID As Int64
            Dim lToDeliveryZoneID As Int64
            GetChargeZoneByArea = New DBStructure.cls_ChargeZone
            Try

                If EnsureDataIsLoaded(typConnection) = False Then Exit Function

                ' A charge zone set on the area-to-area record for this debtor takes precedence;
                ' the record is late bound as Object, so ChargeZoneID is resolved at run time.
                Dim a2aClsVb As Object = DBStructure.clsAreaToArea.GetAreaToArea(lFromAreaID, lToAreaID, lDebtorID, False, typConnection)
                If a2aClsVb.ChargeZoneID > 0 Then
                    GetChargeZoneByArea = GetChargeZone(a2aClsVb.ChargeZoneID, typConnection)
                Else
                    Dim sFilterCondition As String = ""
                    SyncLock _objPickupDeliveryAreaLock
                        Dim dvw As DataView
                        dvw = _dtsPickupDeliveryArea.Tables(0).DefaultView

                        sFilterCondition = "ID = " & lFromAreaID
                        dvw.RowFilter = sFilterCondition

                        ' An area that is not found, or is found more than once, leaves its
                        ' delivery zone ID at 0.
                        If dvw.Count = 1 Then
                            lFromDeliveryZoneID = dvw(0)("DeliveryZoneID")
                        End If

                        sFilterCondition = "ID = " & lToAreaID
                        dvw.RowFilter = sFilterCondition

                        If dvw.Count = 1 Then
                            lToDeliveryZoneID = dvw(0)("DeliveryZoneID")
                        End If
                    End SyncLock

                    sFilterCondition = "FromDeliveryZoneID = " & lFromDeliveryZoneID
                    sFilterCondition &= " AND ToDeliveryZoneID = " & lToDeliveryZoneID
                    ' The > 0 terms make the filter match nothing when either area had no delivery
                    ' zone, and the result is then the empty object. For example, area 5 in
                    ' delivery zone 3 and area 9 in zone 7 give "FromDeliveryZoneID = 3 AND
                    ' ToDeliveryZoneID = 7 AND ...".
                    sFilterCondition &= " AND FromDeliveryZoneID > 0 "
                    sFilterCondition &= " AND ToDeliveryZoneID > 0  "

                    GetChargeZoneByArea = GetChargeZone(sFilterCondition, typConnection)
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

        Private Shared Sub LoadData(ByVal typConnection As DBStructure.clsConnectionVars)
            Try
                Dim sSQL As String = ""

                sSQL = " SELECT "
                sSQL &= " CZ.* "
                sSQL &= " FROM [ChargeZone] CZ "
                ' Only active rows are cached, so no lookup here can return an inactive charge
                ' zone.
                sSQL &= " WHERE CZ.Active = " & 1

                SyncLock _objChargeZoneLock
                    ' If GetDataSet throws, the old DataSet stays; when that is the initial empty
                    ' one, the next call tries again because it still has no table.
                    _dtsChargeZone = typConnection.dbcConnector.GetDataSet(sSQL)
                End SyncLock


                sSQL = " SELECT "
                sSQL &= " PDA.* "
                sSQL &= " FROM [PickupDeliveryArea] PDA "
                sSQL &= " WHERE PDA.Active = " & 1

                SyncLock _objPickupDeliveryAreaLock
                    _dtsPickupDeliveryArea = typConnection.dbcConnector.GetDataSet(sSQL)
                End SyncLock

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Private Shared Function EnsureDataIsLoaded(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
            EnsureDataIsLoaded = False
            Try
                If _bResetOnNextCall OrElse
                        _dtsChargeZone.Tables.Count = 0 OrElse
                        _dtsPickupDeliveryArea.Tables.Count = 0 Then
                    ' The flag is cleared before loading, so a Reset made during the load
                    ' causes another load. LoadData handles its own errors, so the flag is
                    ' cleared even when loading failed.
                    _bResetOnNextCall = False
                    LoadData(typConnection)
                End If
                EnsureDataIsLoaded = True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Function

    End Class
End Namespace
