Namespace DBStructure
    ' Settings that are rows of one Param parameter each, read by the enum value the code knows
    ' them by (the row's NumField1) or by their ID.

    ''' <summary>Tax codes (Param TAX: NumField1 = rate in percent, FlagField1 = 1 on the default code).</summary>
    Public Class clsTax
        Public Shared Function GetDefaultTaxID(ByVal typConnection As clsConnectionVars) As Long
            Return CLng(Val(clsParamVar.GetWhereValue(typConnection, csParam, "FlagField1 = 1 AND Active = 1", "ID")))
        End Function

        Public Shared Function GetDefaultTaxRate(ByVal typConnection As clsConnectionVars) As Decimal
            Return CDec(Val(clsParamVar.GetWhereValue(typConnection, csParam, "FlagField1 = 1 AND Active = 1", "NumField1")))
        End Function

        Private Const csParam As String = "TAX"
    End Class

    ''' <summary>Date intervals (Param INTERVAL_TYPE).</summary>
    Public Class clsIntervalVar
        Public Shared Function GetValue(ByVal eInterval As EnumIntervalType, ByVal typConnection As clsConnectionVars, Optional ByVal eReturn As [Enum] = Nothing) As String
            Return clsParamVar.GetColumnValue(typConnection, "INTERVAL_TYPE", "NumField1", CInt(eInterval), eReturn)
        End Function
    End Class

    ''' <summary>Operational statuses of a consignment (Param CONSIGN_OPER_STATUS).</summary>
    Public Class clsConsignmentStatusVar
        Public Shared Function GetValue(ByVal eStatus As eConsignOperStatus, ByVal eReturn As [Enum], ByVal typConnection As clsConnectionVars) As String
            Return clsParamVar.GetColumnValue(typConnection, csParam, "NumField1", CInt(eStatus), eReturn)
        End Function

        ''' <summary>The status that a CONSIGN_OPER_STATUS row ID stands for.</summary>
        Public Shared Function GetEnumValue(ByVal dStatusID As Double, ByVal typConnection As clsConnectionVars) As eConsignOperStatus
            Return CType(clsParamVar.GetEnum(typConnection, csParam, CLng(dStatusID)), eConsignOperStatus)
        End Function

        Private Const csParam As String = "CONSIGN_OPER_STATUS"
    End Class

    ''' <summary>Financial statuses of a consignment (Param CONSIGN_FIN_STATUS).</summary>
    Public Class clsConsignmentFinancialStatusVar
        Public Shared Function GetValue(ByVal eStatus As eConsignFinStatus, ByVal eReturn As [Enum], ByVal typConnection As clsConnectionVars) As String
            Return clsParamVar.GetColumnValue(typConnection, "CONSIGN_FIN_STATUS", "NumField1", CInt(eStatus), eReturn)
        End Function
    End Class

    ''' <summary>How product costs are displayed (Param COST_DISPLAY_METHOD).</summary>
    Public Class clsCostDisplayMethodVar
        Public Shared Function GetValue(ByVal eMethod As EnumCostDiplayMethod, ByVal typConnection As clsConnectionVars, Optional ByVal eReturn As [Enum] = Nothing) As String
            Return clsParamVar.GetColumnValue(typConnection, "COST_DISPLAY_METHOD", "NumField1", CInt(eMethod), eReturn)
        End Function
    End Class

    ''' <summary>Units of measure (Param UNIT_OF_MEASURE, NumField1 = eUOMType), read by ID.</summary>
    Public Class clsUnitOfMeasureVar
        Public Shared Function GetValue(ByVal oUOMID As Object, ByVal typConnection As clsConnectionVars, Optional ByVal eReturn As [Enum] = Nothing) As String
            Return clsParamVar.GetColumnValue(typConnection, "UNIT_OF_MEASURE", "ID", oUOMID, eReturn)
        End Function
    End Class

    ''' <summary>The IDs of the two kinds of warehouse service (Param SERVICE_CODE_TYPE), read once.</summary>
    Public Class clsServiceCodeTypeVar
        Public ReadOnly lWarehouseServices As Long
        Public ReadOnly lTransportServices As Long

        Public Sub New(ByVal typConnection As clsConnectionVars)
            lWarehouseServices = clsParamVar.GetID(typConnection, "SERVICE_CODE_TYPE", CInt(enumWMS_ServicePricingType.Warehouse_Services))
            lTransportServices = clsParamVar.GetID(typConnection, "SERVICE_CODE_TYPE", CInt(enumWMS_ServicePricingType.Transport_Services))
        End Sub
    End Class

    ''' <summary>The tracking statuses of transport jobs (Param TRACKING_STATUS), read once.</summary>
    Public Class clsTrackingParams
        Public ReadOnly dtvTrackingStatus As DataView

        Public Sub New(ByVal typConnection As clsConnectionVars)
            dtvTrackingStatus = clsParamVar.GetParamDataView(typConnection, "TRACKING_STATUS", True, False)
        End Sub
    End Class

    ''' <summary>Converts between units of measure of a product (ProdAltUOM.ConversionQty = base units in one of that unit; 1 when none).</summary>
    Public Class clsUnitOfMeasure
        ''' <summary>A value per lToUOMID expressed per lFromUOMID.</summary>
        Public Shared Function GetUnitOfMeasureQty(ByVal lFromUOMID As Long, ByVal lToUOMID As Long, ByVal lProductID As Long, ByVal decValue As Decimal, ByVal typConnection As clsConnectionVars) As Decimal
            Try
                Dim decFrom As Decimal = GetConversionQty(lProductID, lFromUOMID, typConnection)
                Dim decTo As Decimal = GetConversionQty(lProductID, lToUOMID, typConnection)
                If decTo = 0 Then Return decValue
                Return decValue * decFrom / decTo
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return decValue
        End Function

        Friend Shared Function GetConversionQty(ByVal lProductID As Long, ByVal lUOMID As Long, ByVal typConnection As clsConnectionVars) As Decimal
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT ConversionQty FROM ProdAltUOM WHERE ProductID = " & lProductID & " AND UOMID = " & lUOMID & " AND Active = 1")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.False
                    If Not IsDBNull(dstData.Tables(0).Rows(0)(0)) Then Return CDec(dstData.Tables(0).Rows(0)(0))
                Case DBConnector.TrueFalseErrorType.Error
                    Throw typConnection.dbcConnector.GetErrorException
            End Select
            Return 1
        End Function
    End Class

    ''' <summary>The first unit of measure of each eUOMType, read once per database.</summary>
    Public Class clsUnitOfMeasure_Cached
        Private Shared ReadOnly _dicCache As New Dictionary(Of DBConnector.iDatabaseInterface, Dictionary(Of eUOMType, ManageParameters.cls_Param))

        Public Shared Function GetClass(ByVal eType As eUOMType, ByVal typConnection As clsConnectionVars) As ManageParameters.cls_Param
            SyncLock _dicCache
                Dim dicTypes As Dictionary(Of eUOMType, ManageParameters.cls_Param) = Nothing
                If Not _dicCache.TryGetValue(typConnection.dbcConnector, dicTypes) Then
                    dicTypes = New Dictionary(Of eUOMType, ManageParameters.cls_Param)
                    _dicCache(typConnection.dbcConnector) = dicTypes
                End If
                Dim typUOM As ManageParameters.cls_Param = Nothing
                If Not dicTypes.TryGetValue(eType, typUOM) Then
                    typUOM = clsParamVar.GetClass(typConnection, "UNIT_OF_MEASURE", CLng(Val(clsParamVar.GetWhereValue(typConnection, "UNIT_OF_MEASURE", "NumField1 = " & CInt(eType) & " AND Active = 1", "ID"))))
                    If typUOM IsNot Nothing Then dicTypes(eType) = typUOM
                End If
                Return typUOM
            End SyncLock
        End Function
    End Class
End Namespace
