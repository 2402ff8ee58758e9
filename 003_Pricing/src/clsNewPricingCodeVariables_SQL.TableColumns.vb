' Builds the SQL select columns for each pricing table in a pricing code definition, and fills
' each table's lookup value from a stock order before a pricing search. GetSQL_TableColumns sets
' the table's two SQL aliases. It asks GetOccurenceSuffix for a number that tells repeated tables
' of the same type apart, then builds ID, Code and Description column descriptors through
' GetSQL_TableColumnGridCaption and GetSQL_TableColumnInternalName, and stores them in the table's
' SQLColumns. AssignValuesToPricingCode is the public entry for a search: AssignPricingTableValues
' writes into the shared _dicAllTableValues dictionary, and ResetPricingSearch then prepares a new
' cls_PricingSearch for the order date. Every method catches exceptions and passes them to the
' connection's Err_Handler with its own method name.
Imports DBStructure

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

  ' Pricing Code is held in a dynamic Object holding Pricing Criteria in 'Value Tables'
  ' Each release of Pricing Code will have to have its own Object (ie. FromDepot, ToDepot, etc...)
  ' Database Table Structure will therefore be held in these SQLTables


  Private Sub GetSQL_TableColumns(ByRef typTable As clsPricingTable)
    ' Produces one clsTableSQLInfo per output column (general type, grid caption, column name, SQL
    ' expression, grid settings) and replaces typTable.SQLColumns with the list. Which columns
    ' appear depends on the table type and on the three display flags. Side effect: the table's
    ' SQLTableAlias and SQLMLTableAlias are always overwritten, and for some types SQLMLTableAlias
    ' is then cleared again.
    Try
      Dim lstColumns As New List(Of clsTableSQLInfo)
      Dim typColumn As New clsTableSQLInfo
      ' The suffix is worked out once, before any column is built, so every caption and column
      ' name for a repeated table carries the same number, e.g. "2" for the second table of its
      ' type.
      Dim strSuffix As String = GetOccurenceSuffix(typTable)
      typTable.SQLTableAlias = "_TABLE" & typTable.PricingTableLineNumber.ToString & "_"
      typTable.SQLMLTableAlias = "_TABLE_ML" & typTable.PricingTableLineNumber.ToString & "_"

      Dim strTableCaption As String = DescribePricingTableEnum(typTable.TableTypeEnum, typTable.TableParamClass.Description)
      ' The internal table name is the caption with spaces removed, so a caption such as "Charge
      ' Zone" becomes "ChargeZone" before "_Code", "_Desc" and the suffix are appended.
      Dim strTableName As String = Replace(strTableCaption, " ", "")

      Dim blnDoCode As Boolean
      Dim blnDoDesc As Boolean
      Dim blnDoFuzzyMatch As Boolean
      ' The flags start False and are filled by DetermineColumnsToDisplay. In every branch below,
      ' fuzzy matching forces both the Code and the Description column, wherever that branch
      ' offers them.
      DetermineColumnsToDisplay(typTable, blnDoCode, blnDoDesc, blnDoFuzzyMatch)

      Select Case typTable.TableTypeEnum
        ' Single-value types get only a Code column. Its override caption comes from TextField2
        ' rather than TextField1, and its first grid setting is 60 where the other code columns
        ' use 100.
        Case enumPricingTableType.CalculationMethod, enumPricingTableType.FlatOrCumulative, enumPricingTableType.ReciprocalPricing, enumPricingTableType.TotalCubicRange,
            enumPricingTableType.TotalItemRange, enumPricingTableType.ChargeType
          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo()
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & strSuffix)
            ' ISNULL prefers the value joined through the ML alias and falls back to the base
            ' table alias. A row whose ML Code is NULL therefore shows the base table's Code.
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(60, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Lookup types get a Code column and a Description column, both read from the ML alias
        ' first, but no ID column.
        Case enumPricingTableType.Product, enumPricingTableType.FreightType, enumPricingTableType.TransportMode, enumPricingTableType.BinLocationType,
            enumPricingTableType.ProductGroup, enumPricingTableType.PackageType, enumPricingTableType.CustomerGroup, enumPricingTableType.ValueAddingType,
            enumPricingTableType.FuelPriceRange, enumPricingTableType.DeliveryCondition,
            enumPricingTableType.UnitOfMeasure, enumPricingTableType.ChargeItem, enumPricingTableType.LoadType, enumPricingTableType.ServiceCode,
            enumPricingTableType.MicroLabTest, enumPricingTableType.DeliveryZone, enumPricingTableType.Incoterms, enumPricingTableType.PalletType
          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1, strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Desc" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Description, " & typTable.SQLTableAlias & ".Description) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Debtor and Principal both read DebtorNo and DebtorName. The ID column is added
        ' regardless of the display flags, with an empty caption and 0 as its first grid setting.
        Case enumPricingTableType.Debtor, enumPricingTableType.Principal
          typColumn = New clsTableSQLInfo
          typColumn.GeneralType = enumGeneralFieldType.ID
          typColumn.GridCaption = ""
          ' The ID column name is used as built, without going through
          ' GetSQL_TableColumnInternalName, so it carries no brackets, e.g. strTableName & "ID2"
          ' for a second occurrence.
          typColumn.ColumnName = strTableName & "ID" & strSuffix
          typColumn.ColumnSQL = " " & typTable.SQLTableAlias & ".ID" & " AS " & typColumn.ColumnName
          typColumn.SetGridColInfo(0, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
          lstColumns.Add(typColumn)

          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            ' When TextField1 supplies an override caption, the occurrence suffix is appended to
            ' it, so repeated tables still get distinct headings. The TextField2 override used for
            ' the Name column gets no suffix.
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " No" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_No" & strSuffix)
            ' A nested ISNULL gives three levels: the ML value, then the base value, then the
            ' literal '(non specific)' when both are NULL.
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".DebtorNo, ISNULL(" & typTable.SQLTableAlias & ".DebtorNo,'(non specific)')) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Name" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Name" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".DebtorName, ISNULL(" & typTable.SQLTableAlias & ".DebtorName,'(non specific)')) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Same shape as Debtor/Principal: an ID column always, then Code and Name on request. Name
        ' here has no '(non specific)' fallback, so it stays NULL when both sources are NULL.
        Case enumPricingTableType.Creditor, enumPricingTableType.FromDepot, enumPricingTableType.ToDepot, enumPricingTableType.TransportContractor,
            enumPricingTableType.Sender, enumPricingTableType.Receiver, enumPricingTableType.Carrier
          typColumn = New clsTableSQLInfo
          typColumn.GeneralType = enumGeneralFieldType.ID
          typColumn.GridCaption = ""
          typColumn.ColumnName = strTableName & "ID" & strSuffix
          typColumn.ColumnSQL = " " & typTable.SQLTableAlias & ".ID" & " AS " & typColumn.ColumnName
          typColumn.SetGridColInfo(0, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
          lstColumns.Add(typColumn)

          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Name" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Name" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Name, " & typTable.SQLTableAlias & ".Name) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Like the group above, but the description comes from LongDescription rather than
        ' Description.
        Case enumPricingTableType.InventoryProduct
          typColumn = New clsTableSQLInfo
          typColumn.GeneralType = enumGeneralFieldType.ID
          typColumn.GridCaption = ""
          typColumn.ColumnName = strTableName & "ID" & strSuffix
          typColumn.ColumnSQL = " " & typTable.SQLTableAlias & ".ID" & " AS " & typColumn.ColumnName
          typColumn.SetGridColInfo(0, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
          lstColumns.Add(typColumn)

          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Desc" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".LongDescription, " & typTable.SQLTableAlias & ".LongDescription) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Zone-like types and Warehouse get an always-present ID column plus Code and Description,
        ' each preferring the ML alias.
        Case enumPricingTableType.ChargeZone, enumPricingTableType.SenderArea, enumPricingTableType.ReceiverArea, enumPricingTableType.FromZone,
            enumPricingTableType.ToZone, enumPricingTableType.Warehouse
          typColumn = New clsTableSQLInfo
          typColumn.GeneralType = enumGeneralFieldType.ID
          typColumn.GridCaption = ""
          typColumn.ColumnName = strTableName & "ID" & strSuffix
          typColumn.ColumnSQL = " " & typTable.SQLTableAlias & ".ID" & " AS " & typColumn.ColumnName
          typColumn.SetGridColInfo(0, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
          lstColumns.Add(typColumn)

          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Desc" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Description, " & typTable.SQLTableAlias & ".Description) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        Case enumPricingTableType.SubContractorZone, enumPricingTableType.RouteCode, enumPricingTableType.BinClass,
             enumPricingTableType.ExtraCharge, enumPricingTableType.PricingGroup, enumPricingTableType.SalesGroup, enumPricingTableType.SubcontractorChargeAccount,
             enumPricingTableType.ProductStyle
          typTable.SQLMLTableAlias = "" ' need to ensure that the MLTableAlias is an empty string in such cases as Filtering in Pricing Code by entering text in the Column Heading Filter

          ' Because the ML alias was just cleared, these columns select straight from the base
          ' alias with no ISNULL wrapper. Any ISNULL form would otherwise reference an empty
          ' alias.
          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField1, strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = typTable.SQLTableAlias & ".Code AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Desc" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strSuffix)
            typColumn.ColumnSQL = typTable.SQLTableAlias & ".Description AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Driver has no ID column. Its code column reads EmployeeNo, and the internal name drops
        ' the space, ending as strTableName & "_EmployeeNo" & suffix in brackets.
        Case enumPricingTableType.Driver
          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " Employee No" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Employee No" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".EmployeeNo, " & typTable.SQLTableAlias & ".EmployeeNo) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Name" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Name" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Name, " & typTable.SQLTableAlias & ".Name) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' VehicleType gets Code and Description from the ML alias first, with no ID column.
        Case enumPricingTableType.VehicleType
          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If
          If blnDoDesc = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo
            typColumn.GeneralType = enumGeneralFieldType.Description
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(typTable.TableEnumParamClass.TextField2, strTableCaption & " Desc" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Desc" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Description, " & typTable.SQLTableAlias & ".Description) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' OversizeDimension offers only a Code column, so the Description flag has no effect for
        ' it.
        Case enumPricingTableType.OversizeDimension
          If blnDoCode = True Or blnDoFuzzyMatch = True Then
            typColumn = New clsTableSQLInfo()
            typColumn.GeneralType = enumGeneralFieldType.Code
            typColumn.GridCaption = GetSQL_TableColumnGridCaption(If(String.IsNullOrEmpty(typTable.TableEnumParamClass.TextField1), String.Empty, typTable.TableEnumParamClass.TextField1 & strSuffix), strTableCaption & " Code" & strSuffix)
            typColumn.ColumnName = GetSQL_TableColumnInternalName(strTableName & "_Code" & strSuffix)
            typColumn.ColumnSQL = " ISNULL(" & typTable.SQLMLTableAlias & ".Code, " & typTable.SQLTableAlias & ".Code) AS " & typColumn.ColumnName
            typColumn.SetGridColInfo(100, _typConnection, System.Windows.Forms.HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
            lstColumns.Add(typColumn)
          End If

        ' Any table type not listed above produces no columns. For a super user the exception
        ' jumps straight to the Catch, so SQLColumns is left unchanged. Other users fall through
        ' and get an empty column list.
        Case Else
          If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
            Throw New Exception("Enum description missing in GetSQL_TableColumns for Enum value: " & typTable.TableTypeEnum.ToString & vbNewLine & "This will probably result in many more errors and should be reported to Support")
          Else
            ' The & operator turns the enum into its numeric value here, while the exception
            ' message above uses the enum name via ToString.
            clsCommonFunctions.DebugWriteline(typTable.TableTypeEnum & "")
          End If
      End Select

      ' Reached only when the Select finishes without an exception. It replaces the table's column
      ' list as a whole rather than adding to it.
      typTable.SQLColumns = lstColumns

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Turns a column name into a bracketed SQL alias with all spaces stripped. For example "Charge
  ''' Zone_Code2" becomes "[ChargeZone_Code2]", and an input already in brackets such as "[X]" first
  ''' becomes "[[X]]" and is then collapsed back to "[X]". On an exception the caller gets whatever
  ''' was built so far, possibly an empty string.
  ''' </summary>
  Private Function GetSQL_TableColumnInternalName(DefaultInternalName As String) As String
    Dim strResponse As String = String.Empty
    Try
      strResponse = "[" & DefaultInternalName & "]" ' Note that I don't want to put Substitution fields around Column Aliases, as SQL Server appears not to like this...
      strResponse = strResponse.Replace(" ", "") ' just as a precautionary measure for the protection of the Scripting that we have (if Column Names are allowed to have Spaces in them)
      strResponse = strResponse.Replace("[[", "[") ' don't want to end up with Field names in the form: [[zzzzz]] - even tho SQL Server would allow it
      strResponse = strResponse.Replace("]]", "]")

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strResponse
  End Function

  ''' <summary>
  ''' Returns the parameter's own caption when one is set, otherwise the generated default. With VB
  ''' string equality, a Nothing parameter also counts as empty and so yields the default.
  ''' </summary>
  Private Function GetSQL_TableColumnGridCaption(ParamTextColumnName As String, DefaultGridColumnName As String) As String
    Dim strResponse As String = String.Empty
    Try
      If ParamTextColumnName = String.Empty Then
        strResponse = DefaultGridColumnName
      Else
        strResponse = ParamTextColumnName
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strResponse
  End Function

  Private Function GetOccurenceSuffix(ByRef typTable As clsPricingTable) As String
    Dim strResponse As String = String.Empty
    Try
      ' Tables of type None never receive a suffix.
      If typTable.TableTypeEnum <> enumPricingTableType.None Then
        Dim i As Integer = 0

        ' Firstly, determine the number of occurences of the source table in the Pricing Code definition
        For Each typCodeTable As clsPricingTable In lstCodeTables
          ' Tables are matched by type only, so all tables of the same type share one count.
          If typCodeTable.TableTypeEnum = typTable.TableTypeEnum Then
            i += 1
          End If
        Next

        If i > 1 Then ' if the Table occurs more than once in the Pricing definition,
          ' loop thru each Code table and add a suffix to all Tables except the Source Table
          i = 0
          For Each typCodeTable As clsPricingTable In lstCodeTables
            If typCodeTable.TableTypeEnum = typTable.TableTypeEnum Then
              i += 1
              ' Position is found by matching the line number, and the i > 1 test means the first
              ' occurrence still gets no suffix even when its line number matches.
              If typCodeTable.PricingTableLineNumber = typTable.PricingTableLineNumber And i > 1 Then
                strResponse = i.ToString
                Exit For
              End If
            End If
          Next
        End If
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strResponse
  End Function

  ''' <summary>
  ''' Writes, for each pricing table type present in _dicAllTableValues, the value taken from the
  ''' stock order. Line-level values use the order line at lOrderLineIndex, which defaults to the
  ''' first line. Types not handled, and line-based types whose line is missing, keep whatever value
  ''' the dictionary already held.
  ''' </summary>
  Private Sub AssignPricingTableValues(typStockOrder As cls_StockOrder, Optional lOrderLineIndex As Long = 0)
    Try
      ' proceed to setup the Pricing search
      For Each lngPricingTableTypeEnum As enumPricingTableType In _dicAllTableValues.Keys.ToList
        Select Case lngPricingTableTypeEnum
          Case enumPricingTableType.Principal
            _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.PrincipalID
          Case enumPricingTableType.Debtor
            _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder._DebtorID
          Case enumPricingTableType.ChargeZone
            ' With a reciprocal charge zone in use, its ID replaces the order's own charge zone.
            If UsingReciprocalChargeZone Then
              _dicAllTableValues(lngPricingTableTypeEnum) = ReciprocalChargeZoneID
            Else
              _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.ChargeZoneID
            End If
          Case enumPricingTableType.FromZone
            ' FromZone, ToZone, Product and Receiver are always reset to 0 here, whatever value
            ' they held before.
            _dicAllTableValues(lngPricingTableTypeEnum) = 0
          Case enumPricingTableType.ToZone
            _dicAllTableValues(lngPricingTableTypeEnum) = 0
          Case enumPricingTableType.Product
            _dicAllTableValues(lngPricingTableTypeEnum) = 0
          Case enumPricingTableType.ProductGroup
            ' The value is written only when the order has lines and the index is within range.
            ' Otherwise the ProductGroup entry keeps its previous value.
            If typStockOrder.StockOrderLines IsNot Nothing AndAlso lOrderLineIndex < typStockOrder.StockOrderLines.Count Then
              _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.StockOrderLines(lOrderLineIndex)._ProductGroupID
            End If
          Case enumPricingTableType.Receiver
            _dicAllTableValues(lngPricingTableTypeEnum) = 0
          Case enumPricingTableType.Warehouse
            _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.WarehouseID
            ' Besides its own ID, Warehouse also passes the parent warehouse ID to
            ' AssignParentTableValue.
            AssignParentTableValue(lngPricingTableTypeEnum, typStockOrder._ParentWarehouseID)

          Case enumPricingTableType.TotalCubicRange
            ' The order's total cubic is computed first and then converted through
            ' GetTotalCubicParamID, together with the debtor, into the value stored for this
            ' table.
            Dim decTotalCubic As Decimal = typStockOrder.GetTotalCubic(_typConnection)
            _dicAllTableValues(lngPricingTableTypeEnum) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, decTotalCubic, typStockOrder._DebtorID)
          Case enumPricingTableType.TotalItemRange
            ' The same pattern for item counts, with the order's charge type also passed to
            ' GetTotalItemsParamID.
            Dim intTotalItems As Integer = typStockOrder.GetTotalItems(_typConnection)
            _dicAllTableValues(lngPricingTableTypeEnum) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, intTotalItems, typStockOrder._DebtorID, typStockOrder.ChargeTypeID)
          Case enumPricingTableType.ChargeType
            _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.ChargeTypeID
          Case enumPricingTableType.ServiceCode
            If typStockOrder.StockOrderLines IsNot Nothing AndAlso lOrderLineIndex < typStockOrder.StockOrderLines.Count Then
              _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.StockOrderLines(lOrderLineIndex).ServiceID
            End If
          Case enumPricingTableType.UnitOfMeasure
            If typStockOrder.StockOrderLines IsNot Nothing AndAlso lOrderLineIndex < typStockOrder.StockOrderLines.Count Then
              _dicAllTableValues(lngPricingTableTypeEnum) = typStockOrder.StockOrderLines(lOrderLineIndex).ServiceUOMID
            End If
          ' These types are listed with empty cases, so their existing dictionary values are left
          ' untouched.
          Case enumPricingTableType.Driver
          Case enumPricingTableType.DeliveryCondition
          Case enumPricingTableType.InventoryProduct
          Case enumPricingTableType.ProductType
        End Select
        ' Called for every key, including types that received no new value in the Select above.
        ResetFeedbackCriteria(lngPricingTableTypeEnum)
      Next

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  ''' <summary>
  ''' Entry point for one pricing search. Table values must be assigned first because
  ''' ResetPricingSearch runs afterwards on the filled dictionary. The new cls_PricingSearch is
  ''' returned even when an error is caught, in whatever state it reached.
  ''' </summary>
  Public Function AssignValuesToPricingCode(typStockOrder As cls_StockOrder, Optional lOrderLineIndex As Long = 0) As cls_PricingSearch
    Dim typResponse As New cls_PricingSearch
    Try
      AssignPricingTableValues(typStockOrder, lOrderLineIndex)
      ' Only the date part of OrderDate is passed, so the order's time of day does not affect the
      ' search.
      ResetPricingSearch(typResponse, typStockOrder.OrderDate.Date)

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return typResponse
  End Function

End Class


End Namespace
