' Loads one pricing code's configuration from the parameter store and exposes it to the pricing
' search. Each constructor first sets up the connection, then calls InitAllPricingTables. It then
' either resolves a pricing code from an internal pricing enum through GetParamClass or takes a
' code ID directly. LoadPricingCode then fills prmPricingCode, lstCodeTables and
' TableSearchSettings for up to twelve table lines. The read-only properties interpret
' prmPricingCode's text and flag fields, with defaults when it is missing.
' AssignValuesToPricingCode copies manifest IDs into the per-table value dictionary before
' building a search object. Methods report exceptions through the handler's Err_Handler and return
' their default result instead of throwing.
Imports CentralHandlerLibrary

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

#Region " Class Varibles "
    Private _bInvProductCodeDefault As Boolean = False

#End Region

#Region "Common Functions"

    ''' <summary>
    ''' These reciprocal, area and depot fields start as False or empty strings and are not assigned
    ''' by the code here; callers fill and read them directly.
    ''' </summary>
    Public ReciprocalDetailsSet As Boolean = False
    Public ReciprocalChargeZoneCode As String = String.Empty
    Public ReciprocalChargeZoneDesc As String = String.Empty
    Public ToAreaCode As String = String.Empty
    Public ToAreaDesc As String = String.Empty
    Public FromAreaCode As String = String.Empty
    Public FromAreaDesc As String = String.Empty
    Public FromDepotCode As String = String.Empty
    Public FromDepotDesc As String = String.Empty
    Public ToDepotCode As String = String.Empty
    Public ToDepotDesc As String = String.Empty

    ''' <summary>
    ''' Defaults to TMS_Pricing. LoadPricingCode overwrites it from TextField3, and the enum
    ''' constructor overwrites it directly.
    ''' </summary>
    Private _eMainPricingType As enumPricingType = enumPricingType.TMS_Pricing

    ''' <summary>
    ''' Maps each pricing table type to the record ID used for matching. AssignPricingTableValues
    ''' only overwrites keys that already exist and never adds any, so the key set must be populated
    ''' before it runs.
    ''' </summary>
    Private _dicAllTableValues As New SortedDictionary(Of enumPricingTableType, Int64)
    ''' <summary>
    ''' Parent information per table type; ParentTables exposes a filtered copy rather than this
    ''' dictionary.
    ''' </summary>
    Private _dicAllParentTableValues As New SortedDictionary(Of enumPricingTableType, clsTableParentInfo)

    Private _bInRecursiveSearch As Boolean = False

    Private _sFullSQLQuery As String = String.Empty


    Private Sub AssignPricingTableValues(ByVal typManifest As DBStructure.cls_TMS_Manifest)
        Try
            ' Keys are snapshotted with ToList because assigning through the SortedDictionary
            ' indexer invalidates a live Keys enumerator and would throw on the next iteration.
            For Each ePricingTableType As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case ePricingTableType
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(ePricingTableType) = typManifest.DebtorID
                        ' Only the debtor entry also gets its parent table value assigned, always
                        ' with 0.
                        AssignParentTableValue(ePricingTableType, 0)
                    Case enumPricingTableType.FromZone
                        ' The manifest supplies no ID for zones or charge type, so those entries
                        ' are zeroed rather than left with a stale value from an earlier manifest.
                        _dicAllTableValues(ePricingTableType) = 0
                    Case enumPricingTableType.FromDepot
                        _dicAllTableValues(ePricingTableType) = typManifest.FromDepotID
                    Case enumPricingTableType.ToDepot
                        _dicAllTableValues(ePricingTableType) = typManifest.ToDepotID
                    Case enumPricingTableType.ToZone
                        _dicAllTableValues(ePricingTableType) = 0
                    Case enumPricingTableType.TransportContractor
                        _dicAllTableValues(ePricingTableType) = typManifest.SubcontractorID
                    Case enumPricingTableType.Driver
                        _dicAllTableValues(ePricingTableType) = typManifest.DriverID
                    Case enumPricingTableType.LoadType
                        _dicAllTableValues(ePricingTableType) = typManifest.LoadTypeID
                    Case enumPricingTableType.VehicleType
                        _dicAllTableValues(ePricingTableType) = typManifest.VehicleTypeID
                    Case enumPricingTableType.RouteCode
                        _dicAllTableValues(ePricingTableType) = typManifest.RouteCodeID
                    Case enumPricingTableType.Carrier
                        _dicAllTableValues(ePricingTableType) = typManifest.CarrierID
                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(ePricingTableType) = 0
                    ' Any other table type keeps whatever value it already held.
                    Case Else
                        'Do Nothing
                End Select

                ' Runs for every key, including those that fell into Case Else.
                ResetFeedbackCriteria(ePricingTableType)
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: table values must be assigned before ResetPricingSearch builds the search
    ''' from them and the manifest's DateEntered. On an exception the new search object is still
    ''' returned, possibly only partly set up.
    ''' </summary>
    Public Function AssignValuesToPricingCode(ByRef typManifest As DBStructure.cls_TMS_Manifest) As cls_PricingSearch
        Dim typReturnSearch As New cls_PricingSearch
        Try
            AssignPricingTableValues(typManifest)

            ResetPricingSearch(typReturnSearch, typManifest.DateEntered)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnSearch
    End Function

#End Region

    ''' <summary>
    ''' Falls back to "$" when there is no pricing code or TextField1 is empty; for example,
    ''' TextField1 = "" gives "$", and TextField1 = "%" gives "%".
    ''' </summary>
    Public ReadOnly Property FixedValueDataType() As String
        Get
            If prmPricingCode Is Nothing OrElse prmPricingCode.TextField1 = "" Then
                Return "$"
            Else
                Return prmPricingCode.TextField1
            End If
        End Get
    End Property
    Public ReadOnly Property UnitValueDataType() As String
        Get
            If prmPricingCode Is Nothing OrElse prmPricingCode.TextField2 = "" Then
                Return "$"
            Else
                Return prmPricingCode.TextField2
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each flag property is True only when its flag field equals exactly 1; any other value, such
    ''' as 0 or 2, and a missing pricing code both give False. The fields are not in order:
    ''' FlagField5 backs IsHideMaximumQty, and FlagField3 and FlagField4 back the date properties.
    ''' </summary>
    Public ReadOnly Property IsQuantityBreak() As Boolean
        Get
            If prmPricingCode Is Nothing Then
                Return False
            Else
                Return prmPricingCode.FlagField1 = 1
            End If
        End Get
    End Property
    Public ReadOnly Property IsHideMinimumValue() As Boolean
        Get
            If prmPricingCode Is Nothing Then
                Return False
            Else
                Return prmPricingCode.FlagField2 = 1
            End If
        End Get
    End Property
    Public ReadOnly Property IsHideMaximumQty() As Boolean
        Get
            If prmPricingCode Is Nothing Then
                Return False
            Else
                Return prmPricingCode.FlagField5 = 1
            End If
        End Get
    End Property
    Public ReadOnly Property IsUseEndDate() As Boolean
        Get
            If prmPricingCode Is Nothing Then
                Return False
            Else
                Return prmPricingCode.FlagField3 = 1
            End If
        End Get
    End Property
    Public ReadOnly Property IsAllowGapsInDateRange() As Boolean
        Get
            If prmPricingCode Is Nothing Then
                Return False
            Else
                Return prmPricingCode.FlagField4 = 1
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns a new dictionary holding only parent entries whose table type appears in
    ''' lstCodeTables, so callers can change the result without touching the internal dictionary.
    ''' ToDictionary cannot see duplicate keys here because the source is already keyed.
    ''' </summary>
    Public ReadOnly Property ParentTables() As SortedDictionary(Of enumPricingTableType, clsTableParentInfo)
        Get
            If _dicAllParentTableValues Is Nothing Then
                Return Nothing
            Else
                Return New SortedDictionary(Of enumPricingTableType, clsTableParentInfo)(_dicAllParentTableValues.Where(Function(x) lstCodeTables.Select(Function(y) y.TableTypeEnum).ToList.Contains(x.Key)).ToDictionary(Function(x) x.Key, Function(x) x.Value))
            End If
        End Get
    End Property


    Public ReadOnly Property MainPricingType() As enumPricingType
        Get
            Return _eMainPricingType
        End Get
    End Property

    ''' <summary>
    ''' As the Default property, this enables the Me(ePricingTable) form used by AllowBlanks. It is
    ''' True when any loaded code table has the given type and False when no code is loaded.
    ''' </summary>
    Default Public ReadOnly Property Contains(ByVal ePricingTable As enumPricingTableType) As Boolean
        Get
            If lstCodeTables Is Nothing Then
                Return False
            Else
                Return lstCodeTables.Where(Function(ct) ct.TableTypeEnum = ePricingTable).ToList.Count > 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the DataSet field itself, so changes made by a caller affect this instance's data.
    ''' </summary>
    Public ReadOnly Property FullMatchingEffDates() As DataSet
        Get
            Return _dtsMatchingEffDates
        End Get
    End Property

    ''' <summary>
    ''' The Contains check guarantees a match exists before FirstOrDefault runs. If the same table
    ''' type appears on several lines, the earliest line in lstCodeTables decides.
    ''' </summary>
    Public ReadOnly Property AllowBlanks(ByVal ePricingTable As enumPricingTableType) As Boolean
        Get
            If Me(ePricingTable) = False Then
                Return False
            Else
                Return lstCodeTables.Where(Function(x) x.TableTypeEnum = ePricingTable).Select(Function(x) x.AllowBlanks).FirstOrDefault 'take the first entry in case of duplicates 
            End If
        End Get
    End Property

    ''' <summary>
    ''' Public and replaceable; GetParamClass and LoadPricingCode assign it, and the text and flag
    ''' properties read it.
    ''' </summary>
    Public prmPricingCode As New ManageParameters.cls_Param
    ''' <summary>
    ''' Holds one entry per configured line, in line order from 1 to 12; lines whose table type ID
    ''' is 0 or less are not added.
    ''' </summary>
    Public lstCodeTables As New List(Of clsPricingTable)

    Public TableSearchSettings() As clsPricingEffectiveDate.EnumSearchSettings = New clsPricingEffectiveDate.EnumSearchSettings(12) {}

    ''' <summary>
    ''' _typConnection is set first because GetParamClass and LoadPricingCode read it. If no pricing
    ''' code matches, GetParamClass returns an unpopulated cls_Param, and LoadPricingCode returns
    ''' without loading when that ID is 0. Errors go to the chlHandler argument, since
    ''' _typConnection may not be set yet.
    ''' </summary>
    Public Sub New(ByVal eMatchingInternalPricingCode As enumInternalPricingCode, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal prmParameter As ManageParameters.clsManageParameters)
        Try
            _typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameter)
            InitAllPricingTables()
            prmPricingCode = GetParamClass("PRICING_CODE", eMatchingInternalPricingCode)
            LoadPricingCode(prmPricingCode.ID)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same setup as the enum constructor, but it loads the given pricing code ID directly.
    ''' </summary>
    Public Sub New(ByVal lPricingCodeID As Long, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal prmParameter As ManageParameters.clsManageParameters)
        Try
            _typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameter)
            InitAllPricingTables()
            LoadPricingCode(lPricingCodeID)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Reuses existing connection variables instead of building new ones, so the catch block
    ''' reports through _typConnection's handler.
    ''' </summary>
    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            _typConnection = typConnection
            InitAllPricingTables()
            LoadPricingCode(lPricingCodeID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' No pricing code is loaded, so lstCodeTables stays empty, Contains is False for every table,
    ''' and only MainPricingType is set.
    ''' </summary>
    Public Sub New(ByVal eMainPricingType As enumPricingType, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal prmParameter As ManageParameters.clsManageParameters)
        Try
            _typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameter)
            InitAllPricingTables()
            _eMainPricingType = eMainPricingType
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves an internal pricing enum to a pricing code in two steps. It first finds the
    ''' INTERNAL_PRICING_CODE record for the enum, then finds the PRICING_CODE rows whose NumField10
    ''' holds that record's ID. When nothing matches, it returns a fresh, unpopulated cls_Param.
    ''' </summary>
    Private Function GetParamClass(ByVal sParam As String, ByVal eMatchingInternalPricingCode As enumInternalPricingCode) As ManageParameters.cls_Param
        Dim prmReturn As New ManageParameters.cls_Param
        Try
            Dim dtsData As DataSet
            Dim lInternalPricingID As Long = DBStructure.clsParamVar.GetID(_typConnection, "INTERNAL_PRICING_CODE", eMatchingInternalPricingCode, ManageParameters.ReturnTypes.NumField1, False)

            If lInternalPricingID > 0 Then
                ' The filter is built from a Long, so only a numeric value can enter the
                ' expression.
                dtsData = DBStructure.clsParamVar.GetDataset(_typConnection, "PRICING_CODE", True, True, "NumField10 = " & CStr(lInternalPricingID), False)
                Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                    Case DBConnector.TrueFalseErrorType.Error, DBConnector.TrueFalseErrorType.True
                        Return prmReturn
                    Case DBConnector.TrueFalseErrorType.False
                        ' With several matches, row 0 is used and a one-time warning lists every
                        ' matching code. For example, if three pricing codes share the internal
                        ' ID, the first is used and all three are named.
                        If dtsData.Tables(0).Rows.Count > 1 Then
                            Dim sWarning As String = String.Empty
                            Dim lstCodes As New List(Of String)
                            prmReturn = PopulateParam(dtsData, 0)
                            For Each drvRow As DataRowView In dtsData.Tables(0).DefaultView
                                lstCodes.Add(CStr(drvRow("Code")))
                            Next
                            Dim sCodes As String = String.Join(", ", lstCodes.ToArray)
                            sWarning = "Warning: Internal Pricing Mechanism enum " & eMatchingInternalPricingCode.ToString & " matches with more than one Pricing Code (" & sCodes & "), but only first matching Pricing Code will be used: " & lstCodes.First
                            clsTransportPricingCommon.LogErrorOnce("Pricing.clsNewPricingCodeVariables." & System.Reflection.MethodBase.GetCurrentMethod.Name, sWarning, _typConnection)
                        Else
                            prmReturn = PopulateParam(dtsData, 0)
                        End If
                End Select
            Else
                ' The enum has no INTERNAL_PRICING_CODE record with an ID above 0; the warning is
                ' logged once, and the unpopulated parameter is returned.
                Dim sWarning As String = String.Empty
                sWarning = "Warning: Internal Pricing Mechanism enum " & eMatchingInternalPricingCode.ToString & " doesn't match any entries in internal pricing code param"
                clsTransportPricingCommon.LogErrorOnce("Pricing.clsNewPricingCodeVariables." & System.Reflection.MethodBase.GetCurrentMethod.Name, sWarning, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return prmReturn
    End Function

    ''' <summary>
    ''' Copies one row of the first table into a cls_Param. An empty dataset returns the new,
    ''' unpopulated object. An error state reports the connector's stored exception instead of
    ''' throwing.
    ''' </summary>
    Public Function PopulateParam(ByVal dtsDataset As DataSet, Optional ByVal iRow As Integer = 0) As ManageParameters.cls_Param
        Dim prmReturn As New ManageParameters.cls_Param
        Try
            Dim eResult As DBConnector.TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult <> DBConnector.TrueFalseErrorType.Error Then
                If eResult = DBConnector.TrueFalseErrorType.False Then
                    ' Every listed column must exist. An iRow outside the table raises an
                    ' exception, which the catch below reports.
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' DirectCast needs the ID column to be exactly Int64; any other numeric
                        ' type throws InvalidCastException.
                        prmReturn.ID = DirectCast(.Item("ID"), Long)
                        prmReturn.Code = .Item("Code").ToString
                        prmReturn.Description = .Item("Description").ToString
                        prmReturn.TextField1 = .Item("TextField1").ToString
                        prmReturn.TextField2 = .Item("TextField2").ToString
                        prmReturn.TextField3 = .Item("TextField3").ToString
                        prmReturn.TextField4 = .Item("TextField4").ToString
                        prmReturn.TextField5 = .Item("TextField5").ToString
                        prmReturn.FlagField1 = CInt(.Item("FlagField1"))
                        prmReturn.FlagField2 = CInt(.Item("FlagField2"))
                        prmReturn.FlagField3 = CInt(.Item("FlagField3"))
                        prmReturn.FlagField4 = CInt(.Item("FlagField4"))
                        prmReturn.FlagField5 = CInt(.Item("FlagField5"))
                        prmReturn.NumField1 = CDbl(.Item("NumField1"))
                        prmReturn.NumField2 = CDbl(.Item("NumField2"))
                        prmReturn.NumField3 = CDbl(.Item("NumField3"))
                        prmReturn.NumField4 = CDbl(.Item("NumField4"))
                        prmReturn.NumField5 = CDbl(.Item("NumField5"))
                        prmReturn.NumField6 = CDbl(.Item("NumField6"))
                        prmReturn.NumField7 = CDbl(.Item("NumField7"))
                        prmReturn.NumField8 = CDbl(.Item("NumField8"))
                        prmReturn.NumField9 = CDbl(.Item("NumField9"))
                        prmReturn.NumField10 = CDbl(.Item("NumField10"))
                        prmReturn.NumField11 = CDbl(.Item("NumField11"))
                        prmReturn.NumField12 = CDbl(.Item("NumField12"))
                        prmReturn.NumField13 = CDbl(.Item("NumField13"))
                        ' Only LastUpdated is null-checked. A DBNull in a flag, numeric, UserID or
                        ' IsModified column makes its conversion throw, so fields after that point
                        ' stay unset in the returned object.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            prmReturn.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        prmReturn.UserID = CLng(.Item("UserID"))
                        prmReturn.IsModified = CInt(.Item("IsModified"))
                        prmReturn.RowBackColour = .Item("RowBackColour").ToString
                    End With
                End If
            Else
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return prmReturn
    End Function

    ''' <summary>
    ''' Returns False without touching any state when the ID is 0. Otherwise it rebuilds the code's
    ''' table list and search settings, and it returns True only when the code loaded with an ID
    ''' above 0 and SetPricingTableSearchSetting succeeded.
    ''' </summary>
    Private Function LoadPricingCode(ByVal lPricingCodeID As Long) As Boolean
        Dim lTableTypeID As Long
        Dim bReturn As Boolean = False
        Try
            If lPricingCodeID = 0 Then
                Return bReturn
            End If

            prmPricingCode = DBStructure.clsParamVar.GetClass(_typConnection, "PRICING_CODE", lPricingCodeID, False)

            Dim iPricingType As Integer
            ' TextField3 holds the main pricing type as an integer. A non-numeric or empty value
            ' falls back to TMS_Pricing, while a number such as "2" is cast to the enum unchecked.
            If Integer.TryParse(prmPricingCode.TextField3, iPricingType) Then
                _eMainPricingType = CType(iPricingType, enumPricingType)
            Else
                _eMainPricingType = enumPricingType.TMS_Pricing
            End If

            ' Cleared so a reload doesn't append a second copy of the tables.
            lstCodeTables.Clear()
            For iLineNumber As Integer = 1 To 12
                Select Case iLineNumber
                    Case 1
                        lTableTypeID = CLng(prmPricingCode.NumField1)
                    Case 2
                        lTableTypeID = CLng(prmPricingCode.NumField2)
                    Case 3
                        lTableTypeID = CLng(prmPricingCode.NumField3)
                    Case 4
                        lTableTypeID = CLng(prmPricingCode.NumField4)
                    Case 5
                        lTableTypeID = CLng(prmPricingCode.NumField5)
                    Case 6
                        lTableTypeID = CLng(prmPricingCode.NumField6)
                    Case 7
                        lTableTypeID = CLng(prmPricingCode.NumField7)
                    Case 8
                        lTableTypeID = CLng(prmPricingCode.NumField8)
                    Case 9
                        lTableTypeID = CLng(prmPricingCode.NumField9)
                    Case 10
                        lTableTypeID = CLng(prmPricingCode.NumField11)
                    Case 11
                        lTableTypeID = CLng(prmPricingCode.NumField12)
                    Case 12
                        lTableTypeID = CLng(prmPricingCode.NumField13)
                End Select

                If lTableTypeID > 0 Then
                    Dim clsTable As New clsPricingTable
                    ' The cache key is the product of the two IDs; for example, code ID 5 and
                    ' table type 7 give key 35.
                    Dim lCacheKey As Long = lPricingCodeID * lTableTypeID
                    If _dicCodeTables.ContainsKey(lCacheKey) Then
                        ' On a hit, a clone is used. On a miss, the new object itself is cached,
                        ' so the line number set below is also stored on the cached entry.
                        clsTable = _dicCodeTables(lCacheKey).Clone
                    Else
                        clsTable.TableTypeID = lTableTypeID
                        ' A three-step chain: the PRICING_TABLE record's NumField1 is the ID of a
                        ' PRICING_TABLE_TYPE_ENUM record, whose own NumField1 is the
                        ' enumPricingTableType value.
                        clsTable.TableParamClass = DBStructure.clsParamVar.GetClass(_typConnection, "PRICING_TABLE", clsTable.TableTypeID, False)
                        clsTable.TableEnumParamClass = DBStructure.clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", CLng(clsTable.TableParamClass.NumField1), False)
                        clsTable.TableTypeEnum = CType(CInt(clsTable.TableEnumParamClass.NumField1), enumPricingTableType)
                        clsTable.AllowBlanks = clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, lPricingCodeID, clsTable.TableTypeID, clsPricingCode.enumPricingTableFeature.AllowBlanks)
                        clsTable.HideInactive = clsPricingCode.GetPricingCodeTableFeatureFlag(_typConnection, lPricingCodeID, clsTable.TableTypeID, clsPricingCode.enumPricingTableFeature.HideInactive)
                        _dicCodeTables.Add(lCacheKey, clsTable)
                    End If
                    clsTable.PricingTableLineNumber = iLineNumber
                    lstCodeTables.Add(clsTable)

                    ' Tables that allow blanks also search for zero values, other configured
                    ' tables always search, and unused lines are omitted. For example, NumField4 =
                    ' 0 sets slot 3 to OmitFromSearch.
                    If clsTable.AllowBlanks Then
                        TableSearchSettings(iLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                    Else
                        TableSearchSettings(iLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlways
                    End If
                Else
                    TableSearchSettings(iLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
                End If
            Next

            ' Filled only while still Undefined, so a value that is already set survives reloads.
            ' It is resolved through the INTERNAL_PRICING_CODE record that NumField10 points to.
            If eInternalPricingEnum = enumInternalPricingCode.Undefined Then
                Dim prmInternalPricing As New ManageParameters.cls_Param
                prmInternalPricing = DBStructure.clsParamVar.GetClass(_typConnection, "INTERNAL_PRICING_CODE", CLng(prmPricingCode.NumField10), False)
                If prmInternalPricing.ID > 0 Then
                    eInternalPricingEnum = CType(CInt(prmInternalPricing.NumField1), enumInternalPricingCode)
                End If
            End If

            ' A code that failed to load leaves ID at 0 or below, so SetPricingTableSearchSetting
            ' is skipped and False is returned.
            bReturn = prmPricingCode.ID > 0
            If bReturn Then
                bReturn = SetPricingTableSearchSetting()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
End Namespace
