' Works out a subcontractor's trip-rate delivery cost for a manifest. It loads the internal
' trip-rate pricing code and fixes its contractor and route-code tables to the manifest's values.
' It then totals the weight of the manifest's lines with a SQL query and prices that weight as a
' fixed value plus a variable value times the weight.
Namespace Pricing
Public Class clsTransportCosting_TripRate
    Private _lTripRatePricingCode As Long
    Private _eUsingTripRate As enumInternalPricingCode
    Private _typConnection As DBStructure.clsConnectionVars

    ''' <summary>
    ''' The pricing code that CalculateTripRate looks up is the internal subcontractor trip-rate
    ''' code set here.
    ''' </summary>
    Public Sub New(lPricingCodeID As Long, typConnection As DBStructure.clsConnectionVars)
        Try
            Me._typConnection = typConnection
            Me._lTripRatePricingCode = lPricingCodeID
            Me._eUsingTripRate = enumInternalPricingCode.Transport_Cost_SubcontractorTripRate
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True with the cost set. A Nothing manifest returns False and leaves the cost
    ''' untouched. When no pricing row is found, it returns False with the cost at 0, and it returns
    ''' Error on an exception. For example, a fixed value of 50 with a variable value of 0.2 and a
    ''' weight of 1,000 gives 50 + 0.2 × 1,000 = 250.
    ''' </summary>
    Public Function CalculateTripRate(ByRef typManifest As DBStructure.cls_TMS_Manifest, ByRef decSubcontractorDeliveryCost As Decimal) As DBConnector.TrueFalseErrorType
        Dim terrOperationComplete As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False  'Return value!!!

        Try
            If typManifest Is Nothing Then Exit Try
            Dim typPricingCodeVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_eUsingTripRate, Me._typConnection.chlHandler, Me._typConnection.prmParameters, False)

            Dim typFinalSearch As cls_PricingSearch = typPricingCodeVariables.AssignValuesToPricingCode(typManifest)
            Dim effectiveDate As Date = typManifest.DateEntered
            typFinalSearch.SearchQuantity = 1
            decSubcontractorDeliveryCost = 0

            'Get Manifest total so we can find a value in the pricing code
            Dim decLineWeight As Decimal = GetManifestWeight(typManifest.ID)

            ' The contractor and route-code table IDs must be set before AssignToPricingSearch so
            ' that the search carries the manifest's subcontractor and route.
            typPricingCodeVariables.SetPricingTableID(enumPricingTableType.TransportContractor, typManifest.SubcontractorID)
            typPricingCodeVariables.SetPricingTableID(enumPricingTableType.RouteCode, typManifest.RouteCodeID)

            Call typPricingCodeVariables.AssignToPricingSearch(typFinalSearch, effectiveDate, enumPricingTableType.None)
            ' The weight replaces the quantity of 1 set earlier, so the pricing row is looked up
            ' by total manifest weight.
            typFinalSearch.SearchQuantity = decLineWeight

            If typPricingCodeVariables.SearchPricingValues(typFinalSearch, True, True, False) = DBConnector.TrueFalseErrorType.True Then
                terrOperationComplete = DBConnector.TrueFalseErrorType.True
                decSubcontractorDeliveryCost = typFinalSearch.FixedValue + typFinalSearch.VariableValue * decLineWeight  'This is the cost passed back to the caller to store
            End If
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            terrOperationComplete = DBConnector.TrueFalseErrorType.Error
        End Try

        Return terrOperationComplete
    End Function

    ''' <summary>
    ''' Returns 0 when the query finds no rows, reports an error, or throws, so a failed weight
    ''' lookup prices as zero weight.
    ''' </summary>
    Private Function GetManifestWeight(lManifestID As Long) As Decimal
        Dim decWeight As Decimal = 0

        Try
            Dim strSQL As String = ""
            strSQL = GetSQLManifestWeight(lManifestID)

            Dim dsData As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)

            If _typConnection.dbcConnector.DatasetIsEmpty(dsData) = DBConnector.TrueFalseErrorType.True Then Exit Try

            dsData = _typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler((System.Reflection.MethodBase.GetCurrentMethod.Name), _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    Dim drwData As DataRow = dsData.Tables(0).Rows(0)
                    decWeight = Val(drwData("TotalWeight").ToString)
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decWeight
    End Function

    Private Function GetSQLManifestWeight(lManifestID As Long) As String
        Dim strSQL As String = String.Empty

        Try
            strSQL &= " SELECT " & vbNewLine
            ' A manifest line for a single item line takes that item's weight. A line with
            ' CNItemLineID 0 joins and sums every line of its consignment, because the
            ' consignment-line join applies only when CNItemLineID is 0.
            strSQL &= vbTab & "SUM(CASE WHEN TMS_ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END) AS TotalWeight " & vbNewLine
            strSQL &= " FROM TMS_ManifestLine " & vbNewLine
            strSQL &= " LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 " & vbNewLine
            strSQL &= " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            strSQL &= " WHERE TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

End Class
End Namespace
