' This part of the pricing-code class turns a pricing header row into an object, prepares and runs
' table-restricted pricing searches, and describes the pricing tables a code uses. The shared
' state is lstCodeTables (the code's tables), _dicAllTableValues (the value stored for each table
' type) and _dicAllParentTableValues (parent values and match flags per table type).
' GetAllMatchedCriteria ties the steps together. It saves and overrides the per-table search
' settings, builds a search from a document and runs SearchPricingValues. It then extracts the
' distinct IDs of one table from the full-match dataset and puts the saved settings back. Nested
' classes carry each table's header position, SQL aliases, grid columns and parent-match
' bookkeeping.
Imports CommonLibrary
Imports DBConnector
Imports DBStructure
Imports CentralHandlerLibrary
Imports System.Windows.Forms
Imports DevExpress.XtraGrid.Columns
Imports Multilingual
Imports Print_Preview
Imports ManageParameters
Imports ICSGrid
Imports AdvancedTextBox

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

#Region " Search Pricing Table Variables"

#End Region


#Region " Pricing Header Section"

#Region " Local Functions/Subs"

    ''' <summary>
    ''' Uses the three-way result of DatasetIsEmpty. On Error the handler reports it, on True (no
    ''' rows) a blank header comes back, and only on False is row lRow of the first table copied.
    ''' Each table slot comes as a type/ID pair in columns suffixed _1 to _12. Those suffixes are
    ''' the same numbers that clsPricingTable.PricingTableLineNumber uses.
    ''' </summary>
    Private Function Populate_PricingHeader(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_PricingHeader
        Dim typPricingHeader As New cls_PricingHeader

        Try
            Select Case _typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                          _typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' lRow is narrowed to Integer for the row index, so it must be a valid row of
                    ' Tables(0). Otherwise the exception is caught below and the partly filled
                    ' header is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typPricingHeader.ID = CType(.Item("ID"), Long)
                        typPricingHeader.PricingCodeID = CType(.Item("PricingCodeID"), Long)

                        typPricingHeader.PricingTableTypeID_1 = CType(.Item("PricingTableTypeID_1"), Long)
                        typPricingHeader.PricingTableID_1 = CType(.Item("PricingTableID_1"), Long)

                        typPricingHeader.PricingTableTypeID_2 = CType(.Item("PricingTableTypeID_2"), Long)
                        typPricingHeader.PricingTableID_2 = CType(.Item("PricingTableID_2"), Long)

                        typPricingHeader.PricingTableTypeID_3 = CType(.Item("PricingTableTypeID_3"), Long)
                        typPricingHeader.PricingTableID_3 = CType(.Item("PricingTableID_3"), Long)

                        typPricingHeader.PricingTableTypeID_4 = CType(.Item("PricingTableTypeID_4"), Long)
                        typPricingHeader.PricingTableID_4 = CType(.Item("PricingTableID_4"), Long)

                        typPricingHeader.PricingTableTypeID_5 = CType(.Item("PricingTableTypeID_5"), Long)
                        typPricingHeader.PricingTableID_5 = CType(.Item("PricingTableID_5"), Long)

                        typPricingHeader.PricingTableTypeID_6 = CType(.Item("PricingTableTypeID_6"), Long)
                        typPricingHeader.PricingTableID_6 = CType(.Item("PricingTableID_6"), Long)

                        typPricingHeader.PricingTableTypeID_7 = CType(.Item("PricingTableTypeID_7"), Long)
                        typPricingHeader.PricingTableID_7 = CType(.Item("PricingTableID_7"), Long)

                        typPricingHeader.PricingTableTypeID_8 = CType(.Item("PricingTableTypeID_8"), Long)
                        typPricingHeader.PricingTableID_8 = CType(.Item("PricingTableID_8"), Long)

                        typPricingHeader.PricingTableTypeID_9 = CType(.Item("PricingTableTypeID_9"), Long)
                        typPricingHeader.PricingTableID_9 = CType(.Item("PricingTableID_9"), Long)

                        typPricingHeader.PricingTableTypeID_10 = CType(.Item("PricingTableTypeID_10"), Long)
                        typPricingHeader.PricingTableID_10 = CType(.Item("PricingTableID_10"), Long)

                        typPricingHeader.PricingTableTypeID_11 = CType(.Item("PricingTableTypeID_11"), Long)
                        typPricingHeader.PricingTableID_11 = CType(.Item("PricingTableID_11"), Long)

                        typPricingHeader.PricingTableTypeID_12 = CType(.Item("PricingTableTypeID_12"), Long)
                        typPricingHeader.PricingTableID_12 = CType(.Item("PricingTableID_12"), Long)

                        ' LastUpdated is the only column here checked for DBNull. When it is null
                        ' the property keeps its default. The direct CType reads on the other
                        ' columns raise an error on null, and the Catch handles it.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typPricingHeader.LastUpdated = CType(.Item("LastUpdated"), Date)
                        End If

                        typPricingHeader.PricingTypeID = CType(.Item("PricingTypeID"), Long)
                        ' Val on the text form yields 0 for null or non-numeric content instead of
                        ' throwing. A stored "3" becomes 3.
                        typPricingHeader._PricingCodeEnum = CInt(Val(.Item("PricingCodeEnum").ToString))
                        ' Any positive value marks the code as a possible extra charge. For
                        ' example "1" gives True, while "0" or "-1" gives False.
                        typPricingHeader._CanBeExtraCharge = (Val(.Item("PossibleExtraCharge").ToString) > 0)

                    End With
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Always returns an instance, even after an error, so callers cannot use Nothing to detect
        ' failure.
        Return typPricingHeader
    End Function

    ''' <summary>
    ''' Prepares a search object before a new pricing search. It first restores each code table's
    ''' TableID from the stored per-type values and clears the parent match flags. Then it stamps
    ''' the date, quantity-break flag and code ID. Last, it lets AssignToPricingSearch fill the
    ''' table values with no table type singled out.
    ''' </summary>
    Private Sub ResetPricingSearch(ByRef typPricingSearch As cls_PricingSearch, ByVal SearchDate As Date)
        Dim typPricingTable As clsPricingTable

        Try
            For Each typPricingTable In lstCodeTables
                ' Tables with no stored value keep whatever TableID they already hold.
                If _dicAllTableValues.Keys.Contains(typPricingTable.TableTypeEnum) Then
                    typPricingTable.TableID = _dicAllTableValues(typPricingTable.TableTypeEnum)
                End If
            Next

            ' Clearing these flags keeps the outcome of an earlier search from leaking into the
            ' next one.
            For Each ptiInfo As clsNewPricingCodeVariables.clsTableParentInfo In _dicAllParentTableValues.Values
                ptiInfo.MatchedUsingChildExact = False
                ptiInfo.MatchedUsingParentExact = False
                ptiInfo.SearchAttempted = False
            Next

            typPricingSearch.SearchDate = SearchDate
            typPricingSearch.IsQuantityBreak = prmPricingCode.FlagField1
            typPricingSearch.PricingCodeID = prmPricingCode.ID

            AssignToPricingSearch(typPricingSearch, enumPricingTableType.None)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Records lValue as the parent value for a table type and copies that type's current child
    ''' value into ChildValueID. Returns True only when the entry was stored. Zero or negative
    ''' values return False with no change.
    ''' </summary>
    Private Function AssignParentTableValue(ByVal eForParent As enumPricingTableType, ByVal lValue As Long) As Boolean

        Dim bReturn As Boolean = False
        Dim ptiParentInfo As clsTableParentInfo

        Try
            If lValue <= 0 Then Exit Function

            ' An existing entry is updated in place, so its search flags, parent code and
            ' description are kept. For example, a child value of 57 and an lValue of 12 leave
            ' ValueID 12 and ChildValueID 57.
            If _dicAllParentTableValues.ContainsKey(eForParent) Then
                ptiParentInfo = _dicAllParentTableValues(eForParent)
                ' eForParent must already be a key of _dicAllTableValues. If it is not, the lookup
                ' throws, the Catch reports it and False is returned.
                ptiParentInfo.ChildValueID = _dicAllTableValues(eForParent)
                ptiParentInfo.ValueID = lValue
            Else
                ptiParentInfo = New clsTableParentInfo
                ptiParentInfo.ValueID = lValue
                ptiParentInfo.ChildValueID = _dicAllTableValues(eForParent)
                _dicAllParentTableValues.Add(eForParent, ptiParentInfo)
            End If

            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ' A "dominant" display column is one for codes, name, and, if one or more (or all) are blank,
    ' the pricing table type used for the label of that table for the detailed pricing grid filter.
    Public Function GetDominantDisplayCaption(ByVal typTable As clsPricingTable) As String
        Dim bToZone As Boolean
        Dim bFromZone As Boolean
        Dim bTTLabel As Boolean

        Try
            ' This empty caption is what the caller gets if an exception is caught below.
            GetDominantDisplayCaption = ""

            ' The three flags are read right after this call to choose the caption.
            DetermineColumnsToDisplay(typTable, bFromZone, bToZone, bTTLabel)

            ' Order of preference: the table-type label comes first, then the first text field of
            ' the table's enum parameter, and otherwise the second text field.
            If bTTLabel Then
                Return DescribePricingTableEnum(typTable.TableTypeEnum, typTable.TableParamClass.Description)
            ElseIf bFromZone Then
                Return typTable.TableEnumParamClass.TextField1
            Else
                Return typTable.TableEnumParamClass.TextField2
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct header table IDs found in the search results for one table type. The
    ''' list is empty if there are no results, if the default property reports the type as not in
    ''' use, or if no code table has that type.
    ''' </summary>
    Public Function GetTableValuesFromDataset(ByVal dtsSearchResults As DataSet, ByVal eTableEnum As enumPricingTableType) As List(Of Long)
        Dim lstPricingTableValueIDs As New List(Of Long)
        Dim typPricingTable As clsPricingTable = Nothing
        Dim lObjectValue As Long

        Try
            If dtsSearchResults Is Nothing Then Return lstPricingTableValueIDs
            If Not Me(eTableEnum) Then Return lstPricingTableValueIDs

            ' Each pass that does not match sets the variable back to Nothing. So after the loop
            ' it holds either the matching table (kept by Exit For) or Nothing.
            For Each typPricingTable In lstCodeTables
                If typPricingTable.TableTypeEnum = eTableEnum Then Exit For
                typPricingTable = Nothing
            Next

            If typPricingTable Is Nothing Then Return lstPricingTableValueIDs

            ' Now add all the table value IDs
            For Each drAdd As DataRow In dtsSearchResults.Tables(0).Rows
                lObjectValue = CLng(drAdd.Item("PricingTableID_" & typPricingTable.PricingTableLineNumber))

                ' Keeps first-seen order without duplicates. Rows holding 5, 7 and 5 give the list
                ' 5, 7.
                If Not lstPricingTableValueIDs.Contains(lObjectValue) Then
                    lstPricingTableValueIDs.Add(lObjectValue)
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPricingTableValueIDs

    End Function

    ''' <summary>
    ''' Finds which values of eTableValuesToReturn occur in pricing rows that match the document on
    ''' eTableMustFind. The result is returned through lstServiceCodes. The return value is True
    ''' when a full-match dataset was produced, even if the resulting list is empty.
    ''' </summary>
    Public Function GetAllMatchedCriteria(ByVal typDocument As Object, ByVal eTableMustFind As enumPricingTableType,
                                          ByVal eTableValuesToReturn As enumPricingTableType, ByRef lstServiceCodes As List(Of Long)) As Boolean

        Dim bReturn As Boolean = False
        Dim eCurrentSetting() As clsPricingEffectiveDate.EnumSearchSettings
        Dim eMustFindSearchSetting As clsPricingEffectiveDate.EnumSearchSettings = clsPricingEffectiveDate.EnumSearchSettings.SearchAlways
        Dim eTableValuesToReturnSearchSetting As clsPricingEffectiveDate.EnumSearchSettings = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
        Dim eDoNotSearch2 As clsPricingEffectiveDate.EnumSearchSettings = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
        Dim eDoNotSearch3 As clsPricingEffectiveDate.EnumSearchSettings = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
        Dim typPricingSearch As cls_PricingSearch
        Dim dtsFullMatch As DataSet

        Try
            ' Only customer orders, stock orders and WMS pricing details are handled. Any other
            ' object returns False. The members below are read late-bound from the Object
            ' parameter.
            If TypeOf typDocument Is cls_CustomerOrder OrElse TypeOf typDocument Is cls_StockOrder OrElse TypeOf typDocument Is WMS_PricingDetail Then
                If typDocument.ChargeTypeID = 0 Then Exit Function
                If typDocument.WarehouseID = 0 Then Exit Function

                ' Both table types must be in use by this pricing code. And evaluates both sides.
                If Not (Me(eTableMustFind) And Me(eTableValuesToReturn)) Then Exit Function

                ' Sets every table to also match zero (blank) values and keeps the previous
                ' settings so they can be restored. The next lines then narrow it. The must-find
                ' table is always searched, while the returned table, product group and unit of
                ' measure are left out of the search.
                eCurrentSetting = SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
                SetPricingTableSearchSetting(eTableMustFind, eMustFindSearchSetting)
                SetPricingTableSearchSetting(eTableValuesToReturn, eTableValuesToReturnSearchSetting)
                SetPricingTableSearchSetting(enumPricingTableType.ProductGroup, eDoNotSearch2)
                SetPricingTableSearchSetting(enumPricingTableType.UnitOfMeasure, eDoNotSearch3)

                ' Builds the search criteria from the document's own values under the settings
                ' just applied.
                typPricingSearch = AssignValuesToPricingCode(typDocument)

                ' Only a True result goes on. False or Error leaves lstServiceCodes untouched and
                ' the result False.
                If SearchPricingValues(typPricingSearch, False, False, False) = TrueFalseErrorType.True Then
                    dtsFullMatch = FullMatchingEffDates
                    If dtsFullMatch IsNot Nothing Then
                        lstServiceCodes = GetTableValuesFromDataset(dtsFullMatch, eTableValuesToReturn)
                        bReturn = True
                    End If
                End If

                ' Puts back the settings saved above whether or not a match was found. It is
                ' reached only if nothing earlier in the block throws.
                SetPricingTableSearchSetting(eCurrentSetting)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region
#End Region

#Region " Search Code"

#Region " Pricing Tables properties with functions"

    ''' <summary>
    ''' Describes one pricing table attached to a pricing code. Its header position, type, current
    ''' value, display parameters and SQL pieces are used to build searches and grids.
    ''' </summary>
    Public Class clsPricingTable
        ''' <summary>
        ''' Matches the numeric suffix of the header columns PricingTableTypeID_n and
        ''' PricingTableID_n, and is used in every alias below.
        ''' </summary>
        Public PricingTableLineNumber As Integer

        Public TableTypeID As Long
        Public TableID As Long
        Public TableTypeEnum As enumPricingTableType

        Public AllowBlanks As Boolean = False
        Public HideInactive As Boolean = False

        Public TableParamClass As New cls_Param
        Public TableEnumParamClass As New cls_Param

        Public SQLColumns As New List(Of clsTableSQLInfo)
        Public SQLFromJoin As String = String.Empty
        Public SQLTableAlias As String = String.Empty
        Public SQLMLTableAlias As String = String.Empty

        ' Prepended _ to names
        Public ReadOnly Property GetPHFieldName As String
            Get
                Return " _PH_.PricingTableID_" & PricingTableLineNumber.ToString
            End Get
        End Property

        ' Prepended _ to names
        Public ReadOnly Property GetAlias As String
            Get
                Return "_TABLE" & PricingTableLineNumber.ToString & "_"
            End Get
        End Property

        ' Prepended _ to names
        Public ReadOnly Property GetMLAlias As String
            Get
                Return "_TABLE_ML" & PricingTableLineNumber.ToString & "_"
            End Get
        End Property

        ' Prepended _ to names
        Public ReadOnly Property GetMLTemp As String
            Get
                Return "_TEMP" & PricingTableLineNumber.ToString & "_"
            End Get
        End Property

        ''' <summary>
        ''' Returns a new detail object on each read. Table types without a dedicated detail class
        ''' return Nothing, and Carrier shares the creditor class with Creditor.
        ''' </summary>
        Public ReadOnly Property DetailsObject As iGetDetails
            Get
                Select Case TableTypeEnum
                    Case enumPricingTableType.Debtor : Return New clsDebtor
                    Case enumPricingTableType.Creditor : Return New clsCreditor
                    Case enumPricingTableType.ChargeZone : Return New clsChargeZone
                    Case enumPricingTableType.FromDepot, enumPricingTableType.ToDepot : Return New clsTMS_Depot
                    Case enumPricingTableType.SenderArea, enumPricingTableType.ReceiverArea : Return New clsPickupDeliveryArea
                    Case enumPricingTableType.Sender, enumPricingTableType.Receiver : Return New clsSenderReceiver
                    Case enumPricingTableType.Principal : Return New clsPrincipal
                    Case enumPricingTableType.TransportContractor : Return New clsSubcontractor
                    Case enumPricingTableType.SubContractorZone : Return New clsTMS_SubcontractorZone
                    Case enumPricingTableType.Driver : Return New clsDriver
                    Case enumPricingTableType.Warehouse : Return New clsWarehouse
                    Case enumPricingTableType.InventoryProduct : Return New clsProduct
                    Case enumPricingTableType.Carrier : Return New clsCreditor
                    Case enumPricingTableType.RouteCode : Return New clsRouteHeader
                    Case enumPricingTableType.VehicleType : Return New clsVehicleType

                    Case enumPricingTableType.FromZone, enumPricingTableType.ToZone, enumPricingTableType.Product,
                         enumPricingTableType.FreightType, enumPricingTableType.TransportMode, enumPricingTableType.BinLocationType,
                         enumPricingTableType.ProductGroup, enumPricingTableType.PackageType, enumPricingTableType.CustomerGroup,
                         enumPricingTableType.FuelPriceRange, enumPricingTableType.DeliveryCondition, enumPricingTableType.UnitOfMeasure,
                         enumPricingTableType.ChargeItem, enumPricingTableType.LoadType, enumPricingTableType.ServiceCode,
                         enumPricingTableType.TotalCubicRange, enumPricingTableType.ChargeType, enumPricingTableType.ProductType,
                         enumPricingTableType.TotalItemRange, enumPricingTableType.DeliveryZone, enumPricingTableType.OversizeDimension,
                         enumPricingTableType.PalletType
                        Return Nothing

                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' MemberwiseClone is shallow. The clone shares the SQLColumns list and both parameter
        ''' objects with the original, while value fields such as TableID are copied.
        ''' </summary>
        Public Function Clone() As clsPricingTable
            Return CType(MemberwiseClone(), clsPricingTable)
        End Function
    End Class

    ''' <summary>
    ''' One SQL column of a pricing table, with its name, grid caption and the grid column settings
    ''' built from them.
    ''' </summary>
    Public Class clsTableSQLInfo
        Public ColumnSQL As String = String.Empty
        Public ColumnName As String = String.Empty
        Public GridCaption As String = String.Empty
        ''' <summary>
        ''' Says whether the column holds an ID, a code or a description. ID is the default.
        ''' </summary>
        Public GeneralType As enumGeneralFieldType = enumGeneralFieldType.ID
        Public GridInfo As TB_GridColumnInfoType

        Public Sub SetGridColInfo(ByVal ColWidth As Integer, ByVal typConnection As clsConnectionVars,
                                  Optional ByVal ColAlignment As HorizontalAlignment = HorizontalAlignment.Left,
                                  Optional ByVal ColType As FieldTypeEnum = FieldTypeEnum.Text,
                                  Optional ByVal Format As String = "")
            Try
                With GridInfo
                    .ColWidth = ColWidth
                    .HeaderText = Me.GridCaption
                    ' Square brackets are stripped so the grid binds to the bare column name.
                    ' "[Code]" becomes "Code".
                    .DBFieldName = Me.ColumnName.Replace("[", "").Replace("]", "")
                    .FieldType = ColType
                    ' A zero width always gets left alignment, whatever ColAlignment is passed.
                    If .ColWidth = 0 Then
                        .Alignment = HorizontalAlignment.Left
                    Else
                        .Alignment = ColAlignment
                    End If
                    .Format = Format
                    ' Every column built here gets position 1 and is read-only, visible and not
                    ' fixed-width.
                    .Position = 1
                    .ReadonlyFlag = YesNoType.Yes
                    .FixedWidth = YesNoType.No
                    .Visible = True
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Per-table-type parent lookup state. ResetPricingSearch clears the three match flags, and
    ''' AssignParentTableValue fills ValueID and ChildValueID.
    ''' </summary>
    Public Class clsTableParentInfo
        Public ValueID As Long = 0

        Public SearchAttempted As Boolean = False
        Public MatchedUsingParentExact As Boolean = False
        Public MatchedUsingChildExact As Boolean = False
        Public ChildValueID As Long

        Public ParentCode As String
        Public ParentDescription As String
    End Class

    Private Class PricingCodeCharge
        Public PricingCodeID As Long
        Public PossibleExtraCharge As Boolean
    End Class

#End Region

    ''' <summary>
    ''' Bit flags start at 16 (2^4) and double up to 65536 (2^16), so they can be combined with Or.
    ''' IncludeAmounts Or IncludeCriteria equals 96. Default is 0, meaning no flags.
    ''' </summary>
    <Flags>
    Public Enum eGridContents As Long
        [Default] = 0
        IncludeAllTableTypeIDs = 2 ^ 4
        IncludeAmounts = 2 ^ 5
        IncludeCriteria = 2 ^ 6
        IncludeInactive = 2 ^ 7
        IncludeQtyToDisplay = 2 ^ 8
        UseCombinedQtyFrom = 2 ^ 9
        ExcludeOrderBySorting = 2 ^ 10
        IncludePreviewUpdateFixedValue = 2 ^ 11
        IncludeEffectiveDate = 2 ^ 12
        HideMinimumValue = 2 ^ 13
        IncludeNonSpecific = 2 ^ 14
        IncludePreviewUpdatePerUnit = 2 ^ 15
        IncludePreviewUpdateMinimum = 2 ^ 16
    End Enum

    Public Enum enumGeneralFieldType
        ID
        Code
        Description
    End Enum

#End Region
#Region " Search Code"

    Public Enum eReciprocalTypes
        Unknown = 0
        FixedByConsignment = 1
        OppositeToConsignment = 2
        AnyDirection = 3
    End Enum

#End Region

End Class
End Namespace
