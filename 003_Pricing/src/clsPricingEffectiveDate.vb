' Reads, writes and searches pricing effective-date rows, and builds a script that changes many
' prices at once. Lookups build a WHERE clause from a search object's PricingCodeID, pricing table
' IDs and search date. They wrap it in a listing query over PricingHeader and
' PricingEffectiveDate, run it through typConnection's DatabaseObject and copy the first row into
' a cls_PricingEffectiveDate. The insert, update, save and bulk builders run nothing; they return
' SQL text that must run as one batch, because later statements use variables and identity values
' set earlier in it. Exceptions are caught and passed to chlHandler.Err_Handler, and the method
' then returns its default or partly built value.
Imports System.Text
Imports DBStructure
Imports DBConnector

Namespace Pricing
''' <summary>
''' Most members are Shared helpers called with a clsConnectionVars that supplies the database
''' object, the current user and the error handler. GetSQL_UpdatePricing_BulkPricing and its three
''' private helpers are instance functions, so they need an instance of this class.
''' </summary>
Public Class clsPricingEffectiveDate

#Region "Search Options Enum"

    ''' <summary>
    ''' Tells GetPricingEffectiveDateConditions how to filter one of the twelve PricingTableID
    ''' columns, with one setting per column in order. The values are fixed explicitly, and zero
    ''' matters: when the settings array is padded to twelve entries, the added entries are 0 and so
    ''' fall to OmitFromSearch.
    ''' </summary>
    Public Enum EnumSearchSettings
        ''' <summary>
        ''' No condition is added for the column, so rows match whatever value it holds.
        ''' </summary>
        OmitFromSearch = 0
        ''' <summary>
        ''' Adds an equality test only when the search ID is greater than zero; a zero or negative
        ''' ID leaves the column unfiltered.
        ''' </summary>
        SearchOnlyWhenNonZero = 1
        ''' <summary>
        ''' A zero ID matches only zero rows; a non-zero ID matches that ID or zero, and the column
        ''' joins the ORDER BY in descending order so the specific match sorts ahead of the zero
        ''' fallback.
        ''' </summary>
        SearchAlsoForZero = 2
        ''' <summary>
        ''' Adds an equality test whatever the ID is, so a search ID of 0 only matches rows whose
        ''' column is 0.
        ''' </summary>
        SearchAlways = 3
        ''' <summary>
        ''' Matches any ID in the search object's MultiplePricingValues list for that column through
        ''' an IN clause.
        ''' </summary>
        SearchMultipleValuesAlways = 4
    End Enum

#End Region

#Region "Maximum quantity type Enum"

    ''' <summary>
    ''' Stored in the MaximumQtyTypeEnum column as its number: the members have the implicit values
    ''' 0, 1 and 2 in the order listed.
    ''' </summary>
    Public Enum enumMaximumValueType
        Infinite
        Limited
        Capped
    End Enum

#End Region

#Region "Populate_PricingEffectiveDate"

    ''' <summary>
    ''' Copies row lRow of the first table in dtsDataset into a new cls_PricingEffectiveDate. An
    ''' empty dataset leaves the object at its defaults, with ID 0. A database error goes to the
    ''' handler and the blank object is still returned. Callers tell "not found" from "found" by
    ''' checking ID.
    ''' </summary>
    Friend Shared Function Populate_PricingEffectiveDate(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PricingEffectiveDate

        Dim typPricingEffectiveDate As New cls_PricingEffectiveDate

        Try

            With typConnection

                ' The empty case has no arm, so nothing is read from an empty dataset; only the
                ' error arm and the non-empty arm do work.
                Select Case CType(.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset), DBConnector.TrueFalseErrorType)

                    Case DBConnector.TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)

                    ' The False arm is the non-empty result, so only here is the row read. An lRow
                    ' past the last row raises an exception that the Catch below reports, and the
                    ' object comes back with whatever was set before the failure.
                    Case False
                        With dtsDataset.Tables(0).Rows(lRow)

                            ' Columns read without an IsDBNull check (ID, FixedValue,
                            ' MinimumValue, Active, CreatedByID, UpdatedByID, SupplierID,
                            ' ClaimAmount, MaximumQtyTypeEnum, MaximumQty) must hold values; a
                            ' DBNull in one of them makes the cast throw and stops the copy at
                            ' that field.
                            typPricingEffectiveDate.ID = CType(.Item("ID"), Long)
                            typPricingEffectiveDate.PricingHeaderID = .Item("PricingHeaderID")
                            ' Nullable date columns keep the object's default date when the
                            ' database holds NULL, so a missing EffectiveDate shows up as the
                            ' minimum Date value rather than an error.
                            If Not IsDBNull(.Item("EffectiveDate")) Then
                                typPricingEffectiveDate.EffectiveDate = CType(.Item("EffectiveDate"), Date)
                            End If
                            If Not IsDBNull(.Item("EndDate")) Then
                                typPricingEffectiveDate.EndDate = CType(.Item("EndDate"), Date)
                            End If
                            ' DataColumnCollection returns Nothing for a column name it does not
                            ' have. This check lets datasets built without ReviewDate or Notes be
                            ' loaded; GetSQL_PricingEffectiveDate selects both columns, so they
                            ' are present for rows loaded by ID.
                            If Not IsNothing(dtsDataset.Tables(0).Columns("ReviewDate")) Then
                                If Not IsDBNull(.Item("ReviewDate")) Then
                                    typPricingEffectiveDate.ReviewDate = CType(.Item("ReviewDate"), Date)
                                End If
                            End If
                            typPricingEffectiveDate.FixedValue = CType(.Item("FixedValue"), Double)
                            typPricingEffectiveDate.MinimumValue = CType(.Item("MinimumValue"), Double)
                            ' Goes through Integer first, so any numeric column type maps onto the
                            ' YesNoType value of the same number.
                            typPricingEffectiveDate.Active = CType(CInt(.Item("Active")), DBConnector.YesNoType)
                            typPricingEffectiveDate.CreatedByID = CType(.Item("CreatedByID"), Long)
                            If Not IsDBNull(.Item("DateCreated")) Then
                                typPricingEffectiveDate.DateCreated = CType(.Item("DateCreated"), Date)
                            End If
                            typPricingEffectiveDate.UpdatedByID = CType(.Item("UpdatedByID"), Long)
                            If Not IsDBNull(.Item("DateUpdated")) Then
                                typPricingEffectiveDate.DateUpdated = CType(.Item("DateUpdated"), Date)
                            End If
                            If Not IsNothing(dtsDataset.Tables(0).Columns("Notes")) Then
                                If Not IsDBNull(.Item("Notes")) Then
                                    typPricingEffectiveDate.Notes = CType(.Item("Notes"), String)
                                End If
                            End If

                            typPricingEffectiveDate.SupplierID = .Item("SupplierID")
                            typPricingEffectiveDate.ClaimAmount = .Item("ClaimAmount")
                            ' The stored integer is cast straight onto the enum; a number outside
                            ' 0 to 2 is kept as an unnamed enum value rather than rejected.
                            typPricingEffectiveDate.MaximumQtyTypeEnum = CType(.Item("MaximumQtyTypeEnum"), clsPricingEffectiveDate.enumMaximumValueType)
                            typPricingEffectiveDate.MaximumQty = CType(.Item("MaximumQty"), Decimal)

                        End With

                End Select

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingEffectiveDate

    End Function

#End Region

#Region "GetSQL_Insert_PricingEffectiveDate"

    ''' <summary>
    ''' Builds one INSERT statement for the object's columns. Values are written as SQL literals
    ''' rather than parameters: numbers use the invariant culture so 12.5 is written "12.5" and
    ''' never "12,5", dates pass through Date2SQL and Notes through Str2SQL. Callers still have to
    ''' execute it.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_PricingEffectiveDate(ByVal typPricingEffectiveDate As cls_PricingEffectiveDate, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typPricingEffectiveDate

                sSQL = " INSERT INTO [PricingEffectiveDate] "
                sSQL &= " ( "
                sSQL &= "  [PricingHeaderID] "
                sSQL &= ", [EffectiveDate] "
                sSQL &= ", [EndDate] "
                sSQL &= ", [ReviewDate] "
                sSQL &= ", [FixedValue] "
                sSQL &= ", [MinimumValue] "
                sSQL &= ", [Active] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [DateUpdated] "
                sSQL &= ", [Notes] "
                sSQL &= ", [SupplierID] "
                sSQL &= ", [ClaimAmount] "
                sSQL &= ", [MaximumQtyTypeEnum] "
                sSQL &= ", [MaximumQty] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' When _SQL_ReferenceID holds text, it is written raw in place of PricingHeaderID,
                ' so it must be a valid SQL expression in the batch, such as a variable declared
                ' and set by an earlier statement.
                If ._SQL_ReferenceID = "" Then
                    'If New Header Record
                    sSQL &= "  " & CType(.PricingHeaderID, String)
                Else
                    'If New Detail Record , reference the parent ID reference
                    sSQL &= "  " & ._SQL_ReferenceID
                End If
                ' EffectiveDate and ReviewDate have their time part removed with .Date, while
                ' EndDate and DateUpdated are written with whatever time they carry.
                sSQL &= ", " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EffectiveDate.Date)
                sSQL &= ", " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EndDate)
                sSQL &= ", " & typConnection.chlHandler.DatabaseObject.Date2SQL(.ReviewDate.Date)
                sSQL &= ", " & .FixedValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .MinimumValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & CType(.Active, String)
                ' CreatedByID always comes from the connection's current user and DateCreated from
                ' the server clock, so the object's own CreatedByID and DateCreated are not used
                ' on insert; UpdatedByID and DateUpdated are taken from the object.
                sSQL &= ", " & CType(typConnection.chlHandler.UserID, String)
                sSQL &= ", GETDATE() "
                sSQL &= ", " & CType(.UpdatedByID, String)
                sSQL &= ", " & typConnection.chlHandler.DatabaseObject.Date2SQL(.DateUpdated)
                sSQL &= ", " & typConnection.chlHandler.DatabaseObject.Str2SQL(.Notes)
                sSQL &= ", " & CStr(.SupplierID)
                sSQL &= ", " & .ClaimAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & CStr(.MaximumQtyTypeEnum)
                sSQL &= ", " & .MaximumQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GetSQL_Update_PricingCodeEffectiveDates"

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column of the row whose ID matches the object's
    ''' ID. CreatedByID and DateCreated are taken from the object, so the object should have been
    ''' loaded from the database first, or those audit fields are overwritten with defaults.
    ''' UpdatedByID and DateUpdated come from the current user and server clock.
    ''' SavePricingEffectiveDate chooses this builder only when ID is not 0.
    ''' </summary>
    Friend Shared Function GetSQL_Update_PricingEffectiveDate(ByVal typPricingEffectiveDate As cls_PricingEffectiveDate, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typPricingEffectiveDate

                sSQL = " UPDATE [PricingEffectiveDate] "
                sSQL &= " SET "
                sSQL &= " [PricingHeaderID] = " & CType(.PricingHeaderID, String)
                sSQL &= " ,[EffectiveDate] = " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EffectiveDate.Date)
                sSQL &= " ,[EndDate] = " & typConnection.chlHandler.DatabaseObject.Date2SQL(.EndDate)
                sSQL &= " ,[ReviewDate] = " & typConnection.chlHandler.DatabaseObject.Date2SQL(.ReviewDate.Date)
                sSQL &= " ,[FixedValue] = " & .FixedValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ,[MinimumValue] = " & .MinimumValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ,[Active] = " & CType(.Active, String)
                sSQL &= " ,[CreatedByID] = " & CType(.CreatedByID, String)
                sSQL &= " ,[DateCreated] = " & typConnection.chlHandler.DatabaseObject.Date2SQL(.DateCreated)
                sSQL &= " ,[UpdatedByID] = " & CType(typConnection.chlHandler.UserID, String)
                sSQL &= " ,[DateUpdated] = GETDATE() "
                sSQL &= " ,[Notes] = " & typConnection.chlHandler.DatabaseObject.Str2SQL(.Notes)
                sSQL &= ", [SupplierID] = " & CType(.SupplierID, String)
                sSQL &= ", [ClaimAmount] = " & .ClaimAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [MaximumQtyTypeEnum] = " & CType(.MaximumQtyTypeEnum, String)
                sSQL &= ", [MaximumQty] = " & .MaximumQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] = " & CType(.ID, String)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GetSQL_PricingEffectiveDate"

    ''' <summary>
    ''' Returns a plain SELECT of every PricingEffectiveDate column, without joins or aliases.
    ''' sCondition is appended directly after the FROM text, so it must start with its own WHERE (or
    ''' ORDER BY) and a space; an empty condition selects every row. The vbNewLine breaks only make
    ''' the text easier to read when logged.
    ''' </summary>
    Friend Shared Function GetSQL_PricingEffectiveDate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT " & vbNewLine
            sSQL &= "  [ID] " & vbNewLine
            sSQL &= ", [PricingHeaderID] " & vbNewLine
            sSQL &= ", [EffectiveDate] " & vbNewLine
            sSQL &= ", [EndDate] " & vbNewLine
            sSQL &= ", [ReviewDate] " & vbNewLine
            sSQL &= ", [FixedValue] " & vbNewLine
            sSQL &= ", [MinimumValue] " & vbNewLine
            sSQL &= ", [CreatedByID] " & vbNewLine
            sSQL &= ", [DateCreated] " & vbNewLine
            sSQL &= ", [UpdatedByID] " & vbNewLine
            sSQL &= ", [DateUpdated] " & vbNewLine
            sSQL &= ", [Notes] " & vbNewLine
            sSQL &= ", [Active] " & vbNewLine
            sSQL &= ", [SupplierID] " & vbNewLine
            sSQL &= ", [ClaimAmount] " & vbNewLine
            sSQL &= ", [MaximumQtyTypeEnum] " & vbNewLine
            sSQL &= ", [MaximumQty] " & vbNewLine
            sSQL &= " FROM [PricingEffectiveDate] "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GetPricingEffectiveDate - Multiple Returns - Using typPricingSearch"

    ''' <summary>
    ''' Returns just the relevant EffectiveDate for the Pricing Code
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetPricingEffectiveDate(ByVal typPricing As cls_PricingSearch, ByVal typConnection As clsConnectionVars) As cls_PricingEffectiveDate

        Dim typPricingEffectiveDate As New cls_PricingEffectiveDate

        Try

            Dim sSQL As String = ""

            ' The WHERE text is passed to clsPricing_Listing's listing builder, which supplies the
            ' SELECT and FROM parts the condition is appended to.
            sSQL = clsPricing_Listing.GetSQL_EffectiveDateListing(" WHERE " & vbNewLine _
                                                                   & " " & "[PricingCodeID] = " & CType(typPricing.PricingCodeID, String) & vbNewLine _
                                                                   & " AND " & vbNewLine _
                                                                   & "     [PricingTableID_1] = " & CType(typPricing.PricingTableID_1, String) & vbNewLine _
                                                                   & " AND " & vbNewLine _
                                                                   & "     [PricingTableID_2] = " & CType(typPricing.PricingTableID_2, String) & vbNewLine _
                                                                   & " AND " & vbNewLine _
                                                                   & "     [PricingTableID_3] = " & CType(typPricing.PricingTableID_3, String) & vbNewLine _
                                                                   & " AND " & vbNewLine _
                                                                   & "     [PricingTableID_4] = " & CType(typPricing.PricingTableID_4, String) & vbNewLine _
                                                                   & " AND " & vbNewLine _
                                                                   & "     [PricingTableID_5] = " & CType(typPricing.PricingTableID_5, String) & vbNewLine _
                                                                   & " " & " AND EffectiveDate <= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing.SearchDate) & vbNewLine _
                                                                   & " AND EndDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing.SearchDate) & vbNewLine _
                                                                   & " AND PED.Active = " & CType(YesNoType.Yes, String) & vbNewLine _
                                                                   , typConnection
                                                                    )

            ' GetDataSet runs the query; its result goes through DatasetIsEmpty so a failed query
            ' is reported through GetErrorException instead of being read.
            Dim dtsEffectiveDate As DataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case CType(typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsEffectiveDate), DBConnector.TrueFalseErrorType)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)

                Case False
                    ' The condition has no ORDER BY, so when several rows match, whichever the
                    ' database returns first is used. When none match, the blank object with ID 0
                    ' is returned.
                    With dtsEffectiveDate.Tables(0).Rows(0)
                        typPricingEffectiveDate.ID = .Item("ID")
                        ' DateFrom and DateTo are column aliases from the listing query, not table
                        ' columns, so this reader depends on that listing naming them exactly so.
                        typPricingEffectiveDate.EffectiveDate = .Item("DateFrom")
                        typPricingEffectiveDate.EndDate = .Item("DateTo")
                        If Not IsDBNull(.Item("ReviewDate")) Then
                            typPricingEffectiveDate.ReviewDate = .Item("ReviewDate")
                        End If
                        typPricingEffectiveDate.FixedValue = CDbl(.Item("FixedValue"))
                        typPricingEffectiveDate.MinimumValue = CDbl(.Item("MinimumValue"))
                        typPricingEffectiveDate.PricingHeaderID = CType(.Item("PricingHeaderID"), Long)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingEffectiveDate
    End Function

#End Region

#Region "GetPricingEffectiveDateConditions"

    ''' <summary>
    ''' Returns the sql condition used to find a single, best match EffectiveDate
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="typPricing"></param>
    ''' <param name="TableSearchSettings"></param>
    ''' <param name="IncludeInactive"></param>
    ''' <param name="OmitSortOrder">Used when the search is used in a CTE without a top statement</param>
    ''' <returns></returns>
    Friend Shared Function GetPricingEffectiveDateConditions(ByVal typConnection As clsConnectionVars, ByVal typPricing As cls_PricingSearch, ByVal TableSearchSettings() As clsPricingEffectiveDate.EnumSearchSettings, Optional ByVal IncludeInactive As Boolean = False, Optional ByVal OmitSortOrder As Boolean = False) As String

        'By default we wish to return nothing - if nothing is to be returned from the search
        Dim sSQL As String = String.Empty

        Try

            ' Upper bound 11 gives twelve slots, so slot n-1 holds PricingTableID_n and the loop
            ' below can address the twelve properties by index.
            Dim lPricingTableIDs(11) As Long
            Dim sSearchField As String = ""
            Dim sOrderByClause As String = String.Empty
            Dim sPricingWhereTableID As String = String.Empty

            lPricingTableIDs(0) = typPricing.PricingTableID_1
            lPricingTableIDs(1) = typPricing.PricingTableID_2
            lPricingTableIDs(2) = typPricing.PricingTableID_3
            lPricingTableIDs(3) = typPricing.PricingTableID_4
            lPricingTableIDs(4) = typPricing.PricingTableID_5
            lPricingTableIDs(5) = typPricing.PricingTableID_6
            lPricingTableIDs(6) = typPricing.PricingTableID_7
            lPricingTableIDs(7) = typPricing.PricingTableID_8
            lPricingTableIDs(8) = typPricing.PricingTableID_9
            lPricingTableIDs(9) = typPricing.PricingTableID_10
            lPricingTableIDs(10) = typPricing.PricingTableID_11
            lPricingTableIDs(11) = typPricing.PricingTableID_12

            'This step ensures the TableSearchSettings array always has the full 12 items in it even though it may be passed through from the client with less items, or some as OmitFromSearch
            ReDim Preserve TableSearchSettings(11)

            'Most of the time a linear effective date will do - for this reason we need to compare the effective date directly with a specific point in time
            'So it could be perceived that the initial WHERE statement is referring to the first or following items in the CTE
            'Condidtions in the SELECT will give us a certain amount of control as to whether the condition pertains to the current line or a preceding line
            sSQL = " WHERE " & vbNewLine
            sSQL &= " _PH_" & ".[PricingCodeID] = " & CType(typPricing.PricingCodeID, String) & vbNewLine

            For lCount As Integer = 0 To 11

                ' Builds the qualified column name from the index, e.g. lCount 2 gives
                ' "_PH_.[PricingTableID_3]".
                sSearchField = "_PH_" & ".[PricingTableID_" & (lCount + 1).ToString & "]"
                sPricingWhereTableID = CType(lPricingTableIDs(lCount), String)

                'The DB connection list will contain table ID's which will be used to populate the WHERE statement
                Select Case TableSearchSettings(lCount)

                    ' Settings with no matching arm, which is OmitFromSearch and the entries added
                    ' by the ReDim above, append nothing for this column.
                    Case clsPricingEffectiveDate.EnumSearchSettings.SearchAlways

                        'When the user has selected this option then they WILL ALWAYS want a value to be present in the pricing. So we will always search for it regardless - even if it happens to be ZERO
                        sSQL &= " AND "
                        sSQL &= "     " & sSearchField & " = " & CType(lPricingTableIDs(lCount), String) & vbNewLine

                    Case clsPricingEffectiveDate.EnumSearchSettings.SearchOnlyWhenNonZero

                        'When the user has selected this option then they WILL EITHER want a selectively selected value to be present in the pricing or ZERO. Thus we will only search for it when it is non-zero. If the field happens to hold zero and we search for it, no records will result.
                        'The user wants an Item selection ONLY if one exists
                        If lPricingTableIDs(lCount) > 0 Then
                            sSQL &= " AND "
                            sSQL &= "     " & sSearchField & " = " & CType(lPricingTableIDs(lCount), String) & vbNewLine
                        End If

                    Case clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero

                        ' " AND " is written before the branch because both branches below add
                        ' exactly one condition for this column.
                        sSQL &= " AND "
                        'If it is zero then we add the condition that if any match is found it shoudl be 0, if not found for zero a record should be selected with that item ID
                        If lPricingTableIDs(lCount) = 0 Then
                            sSQL &= "     " & sSearchField & " = " & CType(lPricingTableIDs(lCount), String) & vbNewLine
                        Else
                            'If the item is NOT zero then we need to add the condition to get a result if it is zero OR as specified by the user
                            sSQL &= "     (" & sSearchField & " = 0 OR " & sSearchField & " = " & CType(lPricingTableIDs(lCount), String) & ") " & vbNewLine
                            'We need to select the record matching the specified item code OR default to Zero - ordering by highest first, a zero result will always fall to the last row
                            If sOrderByClause <> "" Then
                                ' Columns join the ORDER BY in index order, so a specific match on
                                ' a lower-numbered table column outweighs one on a higher-numbered
                                ' column when the first row is taken as the best match.
                                sOrderByClause &= ", "
                            End If
                            sOrderByClause &= sSearchField & " DESC "
                        End If

                    Case clsPricingEffectiveDate.EnumSearchSettings.SearchMultipleValuesAlways

                        sSQL &= " AND "
                        ' The list for this slot is read from MultiplePricingValues at the same
                        ' index, and JoinIDList turns it into comma-separated integers, e.g.
                        ' values 3, 7 and 12 give "IN (3,7,12)".
                        sSQL &= "     " & sSearchField & " IN " & "(" & JoinIDList(typPricing.MultiplePricingValues(lCount)) & ")" & vbNewLine

                End Select

            Next

            'Search for Effective date - takes any date is allowed for the search date
            sSQL &= " AND _PED_" & ".EffectiveDate <= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing.SearchDate) & vbNewLine

            'Ensures the end date is not prior to what is being searched
            sSQL &= " AND _PED_" & ".EndDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing.SearchDate) & vbNewLine

            ' With the window conditions above, a row matches when EffectiveDate <= SearchDate <
            ' EndDate, so EndDate is exclusive: a row ending on day 10 matches a search on day 9
            ' but not on day 10. The optional range filters are skipped while their dates are
            ' unset, because an unset Date is year 1.
            If typPricing._EndDateStart.Year > 1 Then
                sSQL &= " AND " & " _PED_" & ".EndDate >= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing._EndDateStart) & vbNewLine
            End If
            If typPricing._EndDateEnd.Year > 1 Then
                sSQL &= " AND " & " _PED_" & ".EndDate <= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing._EndDateEnd) & vbNewLine
            End If
            If typPricing._ReviewDateStart.Year > 1 Then
                ' ISNULL falls back to EndDate, so rows without a ReviewDate are filtered on their
                ' EndDate instead of being dropped.
                sSQL &= " AND " & " ISNULL(_PED_.ReviewDate, _PED_.EndDate) >= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing._ReviewDateStart) & vbNewLine
            End If

            If typPricing._ReviewDateEnd.Year > 1 Then
                sSQL &= " AND " & " ISNULL(_PED_.ReviewDate, _PED_.EndDate) <= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing._ReviewDateEnd) & vbNewLine
            End If

            'Only include active EffectiveDates by default
            If Not IncludeInactive Then
                ' Inactive rows are left out unless the caller passes IncludeInactive; the active
                ' value is written as the number of YesNoType.Yes.
                sSQL &= " AND _PED_.Active = " & CType(YesNoType.Yes, String) & vbNewLine
            End If

            'Order the result by preference of match so that the best match is first
            If sOrderByClause <> "" And Not OmitSortOrder Then
                ' ORDER BY is only added when at least one SearchAlsoForZero column had a non-zero
                ' ID. With no such column, the rows come back unordered, and the caller's "first
                ' row" is whichever the database returns first.
                sSQL &= " ORDER BY " & sOrderByClause
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Converts each item to a 64-bit integer using the invariant culture and joins the results
    ''' with commas, so the IN list holds only plain integer text. An item that cannot be converted
    ''' throws, and the exception reaches the caller's Catch. An empty list gives an empty string.
    ''' </summary>
    Private Shared Function JoinIDList(ByVal values As System.Collections.IEnumerable) As String
        Dim lstIDs As New List(Of String)
        For Each oValue As Object In values
            lstIDs.Add(Convert.ToInt64(oValue, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", lstIDs)
    End Function

    ''' <summary>
    ''' Retrieves an pricing effective date joined with first line of each pricing table in the pricing linear structure. This combination of data forms a single line which will ultimately be compared and prioritised in deciding the most suitable pricing effective date.
    ''' </summary>
    ''' <param name="sCondition"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Private Shared Function GetSQL_EffectiveDateListing(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL &= "   SELECT " & vbNewLine
            ' SQL Server rejects ORDER BY in a derived table or CTE unless TOP is present, and TOP
            ' 100 PERCENT keeps every row, so this query can be nested when the condition carries
            ' an ORDER BY.
            sSQL &= "       TOP 100 PERCENT " & vbNewLine
            sSQL &= "       _PED_.ID " & vbNewLine
            sSQL &= "       ,_PED_.EffectiveDate AS [DateFrom] " & vbNewLine
            ' DateTo is the last day covered, one day before the exclusive EndDate; e.g. EndDate
            ' on day 10 is returned as DateTo day 9. Objects filled from this listing therefore
            ' hold the inclusive day in EndDate.
            sSQL &= "       ,DATEADD(D, -1, _PED_.EndDate) AS [DateTo] " & vbNewLine
            sSQL &= "       ,_PED_.ReviewDate AS [ReviewDate] " & vbNewLine
            sSQL &= "       ,_PED_.FixedValue " & vbNewLine
            sSQL &= "       ,_PED_.MinimumValue " & vbNewLine
            sSQL &= "       ,_PED_.Active " & vbNewLine
            sSQL &= "       ,_PED_.PricingHeaderID " & vbNewLine
            sSQL &= "       ,_PED_.MaximumQtyTypeEnum " & vbNewLine
            sSQL &= "       ,_PED_.MaximumQty " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_1] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_2] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_3] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_4] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_5] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_6] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_7] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_8] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_9] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_10] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_11] " & vbNewLine
            sSQL &= "       ,_PH_.[PricingTableID_12] " & vbNewLine
            sSQL &= "   FROM " & vbNewLine
            sSQL &= "       [PricingHeader] _PH_ " & vbNewLine
            sSQL &= "       INNER JOIN [PricingEffectiveDate] _PED_  ON _PH_.ID = _PED_.PricingHeaderID " & vbNewLine
            sSQL &= sCondition & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GetPricingEffectiveDate - cls_PricingSearch (with Search Conditions) Populate cls_PricingEffectiveDate"

    ''' <summary>
    ''' Finds the single best-matching effective date for a search, using the per-column
    ''' TableSearchSettings. The condition uses the default arguments, so only active rows are
    ''' included and the sort is kept. The full query text and the complete result set are handed
    ''' back ByRef so the caller can show or log every candidate, while the return value holds only
    ''' the first row.
    ''' </summary>
    Public Shared Function GetPricingEffectiveDate(ByVal typPricing As cls_PricingSearch, ByVal TableSearchSettings() As clsPricingEffectiveDate.EnumSearchSettings,
                                                   ByRef dtsMatchingEffDates As DataSet, ByRef sFullSQLQuery As String, ByVal typConnection As clsConnectionVars) As cls_PricingEffectiveDate

        Dim typPricingEffectiveDate As New cls_PricingEffectiveDate

        Try

            'TEMPLATE - Populate Line with correct variables
            '           [SearchLogicDescription]
            '           [DateFrom]
            '           [DateTo]
            '           [ReviewDate]
            '           [FixedValue]
            '           [MinimumValue]
            '           [PricingCodeID]
            '           [PricingTableID_1..12]

            Dim sSQL As String = ""

            ' Conditions are built first because the listing appends them as-is after its
            ' FROM/JOIN text.
            sSQL = GetSQL_EffectiveDateListing(GetPricingEffectiveDateConditions(typConnection, typPricing, TableSearchSettings), typConnection)

            ' Set before the query runs, so the caller gets the SQL text even when execution
            ' fails.
            sFullSQLQuery = sSQL

            dtsMatchingEffDates = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case CType(typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsMatchingEffDates), DBConnector.TrueFalseErrorType)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)

                Case False
                    ' The first row is the best match when the condition carried an ORDER BY. With
                    ' no match, the returned object keeps ID 0 and the ByRef dataset holds the
                    ' empty result.
                    With dtsMatchingEffDates.Tables(0).Rows(0)
                        typPricingEffectiveDate.ID = CType(.Item("ID"), Long)
                        typPricingEffectiveDate.EffectiveDate = .Item("DateFrom")
                        typPricingEffectiveDate.EndDate = .Item("DateTo")
                        If Not IsDBNull(.Item("ReviewDate")) Then
                            typPricingEffectiveDate.ReviewDate = .Item("ReviewDate")
                        End If
                        typPricingEffectiveDate.FixedValue = CDbl(.Item("FixedValue"))
                        typPricingEffectiveDate.MinimumValue = CDbl(.Item("MinimumValue"))
                        typPricingEffectiveDate.PricingHeaderID = CType(.Item("PricingHeaderID"), Long)
                        ' MaximumQty and MaximumQtyTypeEnum are read here, unlike in the other
                        ' search overloads, and are assigned without an IsDBNull check, so NULLs
                        ' in those columns make the assignment throw.
                        typPricingEffectiveDate.MaximumQty = .Item("MaximumQty")
                        typPricingEffectiveDate.MaximumQtyTypeEnum = .Item("MaximumQtyTypeEnum")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingEffectiveDate
    End Function

#End Region

#Region "GetPricingEffectiveDate - cls_PricingSearch (without Search Conditions) Populate cls_PricingEffectiveDate"

    ''' <summary>
    ''' Exact-match lookup on PricingCodeID and all twelve table IDs at the search date, taking the
    ''' first active row. With bIgnoreAllZeroIDs True, a table ID of zero or less adds no condition.
    ''' For example, IDs 5, 0 and 0 for tables 1 to 3 give only "[PricingTableID_1] = 5" for those
    ''' three. With False, every ID is tested, zeros included.
    ''' </summary>
    Friend Shared Function GetPricingEffectiveDate(ByVal typPricing As cls_PricingSearch, ByVal bIgnoreAllZeroIDs As Boolean, ByVal typConnection As clsConnectionVars) As cls_PricingEffectiveDate

        Dim typPricingEffectiveDate As New cls_PricingEffectiveDate

        Try

            Dim sCondition As String = ""
            Dim sSQL As String = ""

            'Populate Line with correct variables
            '           [SearchLogicDescription]
            '           [DateFrom]
            '           [DateTo]
            '           [ReviewDate]
            '           [FixedValue]
            '           [MinimumValue]
            '           [PricingCodeID]
            '           [PricingTableID_1..12]

            sCondition = " WHERE " & vbNewLine
            sCondition &= " [PricingCodeID] = " & CType(typPricing.PricingCodeID, String) & vbNewLine
            ' Or is evaluated on both sides, which does no harm here because both sides are plain
            ' comparisons.
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_1 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_1] = " & CType(typPricing.PricingTableID_1, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_2 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_2] = " & CType(typPricing.PricingTableID_2, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_3 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_3] = " & CType(typPricing.PricingTableID_3, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_4 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_4] = " & CType(typPricing.PricingTableID_4, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_5 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_5] = " & CType(typPricing.PricingTableID_5, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_6 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_6] = " & CType(typPricing.PricingTableID_6, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_7 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_7] = " & CType(typPricing.PricingTableID_7, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_8 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_8] = " & CType(typPricing.PricingTableID_8, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_9 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_9] = " & CType(typPricing.PricingTableID_9, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_10 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_10] = " & CType(typPricing.PricingTableID_10, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_11 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_11] = " & CType(typPricing.PricingTableID_11, String) & vbNewLine
            End If
            If bIgnoreAllZeroIDs = False Or typPricing.PricingTableID_12 > 0 Then
                sCondition &= " AND " & vbNewLine
                sCondition &= "     [PricingTableID_12] = " & CType(typPricing.PricingTableID_12, String) & vbNewLine
            End If

            'Search for Effective date - takes any date is allowed for the search date
            sCondition &= " " & " AND EffectiveDate <= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing.SearchDate) & vbNewLine

            ' Same exclusive EndDate rule as the other searches: the search date must be earlier
            ' than EndDate.
            sCondition &= " AND EndDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(typPricing.SearchDate) & vbNewLine
            sCondition &= " AND PED.Active = " & CType(YesNoType.Yes, String) & vbNewLine

            sSQL = clsPricing_Listing.GetSQL_EffectiveDateListing(sCondition, typConnection)

            Dim dtsEffectiveDate As DataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case CType(typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsEffectiveDate), DBConnector.TrueFalseErrorType)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)

                Case False
                    ' Only the first row is read and, as in the five-table overload, MaximumQty
                    ' and MaximumQtyTypeEnum are not copied.
                    With dtsEffectiveDate.Tables(0).Rows(0)
                        typPricingEffectiveDate.ID = CType(.Item("ID"), Long)
                        typPricingEffectiveDate.EffectiveDate = .Item("DateFrom")
                        typPricingEffectiveDate.EndDate = .Item("DateTo")
                        If Not IsDBNull(.Item("ReviewDate")) Then
                            typPricingEffectiveDate.ReviewDate = .Item("ReviewDate")
                        End If
                        typPricingEffectiveDate.FixedValue = CDbl(.Item("FixedValue"))
                        typPricingEffectiveDate.MinimumValue = CDbl(.Item("MinimumValue"))
                        typPricingEffectiveDate.PricingHeaderID = CType(.Item("PricingHeaderID"), Long)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingEffectiveDate

    End Function

#End Region

#Region "GetPricingEffectiveDate"

    ''' <summary>
    ''' Returns every effective-date row for headers that match the given header's PricingCodeID
    ''' and, for each of the twelve slots, both its table type ID and table ID. Rows are ordered by
    ''' effective date, giving the header's price history. On failure the caller receives the
    ''' DataSet created at the start, which is empty.
    ''' </summary>
    Friend Shared Function GetPricingEffectiveDate(ByVal typPricing As cls_PricingHeader, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsPricingEffectiveDates As New DataSet

        Try

            Dim sSQL As String = ""
            Dim sCondition As String = ""

            'Populate Line with correct variables
            '           [SearchLogicDescription]
            '           [DateFrom]
            '           [DateTo]
            '           [ReviewDate]
            '           [FixedValue]
            '           [MinimumValue]
            '           [PricingCodeID]
            '           [PricingTableID_1..12]
            With typPricing
                ' The ORDER BY is part of the condition string because the listing appends the
                ' condition at the end of its query text.
                sCondition &= " WHERE " _
                            & " [PricingCodeID] = " & CType(.PricingCodeID, String) & " AND " & "     ( " _
                            & "     [PricingTableTypeID_1] = " & CType(.PricingTableTypeID_1, String) _
                            & "     AND " & "     [PricingTableID_1] = " & CType(.PricingTableID_1, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_2] = " & CType(.PricingTableTypeID_2, String) _
                            & "     AND " & "     [PricingTableID_2] = " & CType(.PricingTableID_2, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_3] = " & CType(.PricingTableTypeID_3, String) _
                            & "     AND " & "     [PricingTableID_3] = " & CType(.PricingTableID_3, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_4] = " & CType(.PricingTableTypeID_4, String) _
                            & "     AND " & "     [PricingTableID_4] = " & CType(.PricingTableID_4, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_5] = " & CType(.PricingTableTypeID_5, String) _
                            & "     AND " & "     [PricingTableID_5] = " & CType(.PricingTableID_5, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_6] = " & CType(.PricingTableTypeID_6, String) _
                            & "     AND " & "     [PricingTableID_6] = " & CType(.PricingTableID_6, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_7] = " & CType(.PricingTableTypeID_7, String) _
                            & "     AND " & "     [PricingTableID_7] = " & CType(.PricingTableID_7, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_8] = " & CType(.PricingTableTypeID_8, String) _
                            & "     AND " & "     [PricingTableID_8] = " & CType(.PricingTableID_8, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_9] = " & CType(.PricingTableTypeID_9, String) _
                            & "     AND " & "     [PricingTableID_9] = " & CType(.PricingTableID_9, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_10] = " & CType(.PricingTableTypeID_10, String) _
                            & "     AND " & "     [PricingTableID_10] = " & CType(.PricingTableID_10, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_11] = " & CType(.PricingTableTypeID_11, String) _
                            & "     AND " & "     [PricingTableID_11] = " & CType(.PricingTableID_11, String) _
                            & "     ) " & " AND " & "     ( " _
                            & "     [PricingTableTypeID_12] = " & CType(.PricingTableTypeID_12, String) _
                            & "     AND " & "     [PricingTableID_12] = " & CType(.PricingTableID_12, String) _
                            & "     ) " _
                            & " ORDER BY " & " PED.EffectiveDate "
            End With

            sSQL = clsPricing_Listing.GetSQL_EffectiveDateListing(sCondition, typConnection)

            dtsPricingEffectiveDates = typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsPricingEffectiveDates

    End Function

#End Region

#Region "GetPricingEffectiveDate"

    ''' <summary>
    ''' Wraps the ID in " WHERE [ID] = n" and delegates to the string overload; a non-existent ID
    ''' gives a blank object with ID 0.
    ''' </summary>
    Public Shared Function GetPricingEffectiveDate(ByVal lPricingEffectiveDateID As Long, ByVal typConnection As clsConnectionVars) As cls_PricingEffectiveDate

        Dim typPricingEffectiveDate As New cls_PricingEffectiveDate

        Try
            typPricingEffectiveDate = GetPricingEffectiveDate(" WHERE [ID] = " & CType(lPricingEffectiveDateID, String), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingEffectiveDate

    End Function

    ''' <summary>
    ''' sSearchClause is appended raw after FROM by GetSQL_PricingEffectiveDate, so it must be a
    ''' complete clause starting with WHERE. Only row 0 of the result is loaded, so a clause
    ''' matching several rows returns the first one the database gives.
    ''' </summary>
    Public Shared Function GetPricingEffectiveDate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PricingEffectiveDate

        Dim typPricingEffectiveDate As New cls_PricingEffectiveDate

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_PricingEffectiveDate(typConnection, sSearchClause)

            typPricingEffectiveDate = Populate_PricingEffectiveDate(typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingEffectiveDate

    End Function

#End Region

#Region "SavePricingEffectiveDate"

    Friend Shared Function SavePricingEffectiveDate(ByVal typPricingEffective As cls_PricingEffectiveDate, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            'Make the first update the parent update Header (for insert - use the @@ IDENTITY)
            If typPricingEffective.ID = 0 Then
                ' The variable only lives for the batch that declares it, which is why the insert,
                ' the SET and the quantity break statements all sit in one returned string.
                sSQL = "DECLARE @PricingEffectiveID AS Bigint " & vbNewLine
                sSQL &= GetSQL_Insert_PricingEffectiveDate(typPricingEffective, typConnection) & vbNewLine
                ' @@IDENTITY is read straight after the insert so it holds the identity produced
                ' by that insert; statements placed between the two could change it.
                sSQL &= "SET @PricingEffectiveID = @@IDENTITY " & vbNewLine
            Else
                sSQL = GetSQL_Update_PricingEffectiveDate(typPricingEffective, typConnection) & vbNewLine
            End If

            'Loop through and retreive the relevant header record for EACH quantity break
            With typPricingEffective
                ' Runs before the quantity break SQL is generated because the break builder reads
                ' these references. New parents get the variable name as a raw SQL reference;
                ' existing parents get their numeric ID.
                For lCount As Integer = 0 To .QuantityBreak.Count - 1
                    With CType(.QuantityBreak.GetByIndex(lCount), cls_PricingQuantityBreak)
                        If typPricingEffective.ID = 0 Then
                            'If new then we need to make referene to the new item using the variable @PricingEffectiveID
                            ._SQL_ReferenceID = "@PricingEffectiveID"
                        Else
                            'Not a new item - reference can be made to an existing quantity break
                            .PricingEffectiveDateID = typPricingEffective.ID
                        End If
                    End With
                Next
            End With

            ' Quantity breaks are appended after the parent statement, so the parent row exists,
            ' and for inserts @PricingEffectiveID is set, before any break refers to it.
            sSQL &= clsPricingQuantityBreak.SavePricingQantityBreak(typPricingEffective.QuantityBreak, typPricingEffective.ID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GetSQL_UpdatePricing_BulkPricing"

    Public Function GetSQL_UpdatePricing_BulkPricing(ByVal dteEffectiveDate As Date, ByVal dtpEndDate As ICS_DX_Controls.ICS_DX_DateEdit, ByVal dtpReviewDate As ICS_DX_Controls.ICS_DX_DateEdit, ByVal lstEffectDateID As List(Of Long), ByVal eUpdateType As enumEffectiveDateUpdateMethod, ByVal eUpdateTargets As enumPricingUpdateTargets, ByVal decAmount As Decimal, ByVal eCalcType As ePercentageAmountType, ByVal bQtyBreak As Boolean, ByVal decNoOfDecimalPlacesForResult As Decimal, ByVal typConnection As clsConnectionVars, ByVal bUseEndDate As Boolean) As System.Text.StringBuilder

        Dim sSQL As New System.Text.StringBuilder

        Try

            ' These three markers are replaced by SQL REPLACE inside the script, not in VB, so the
            ' same text must appear in the template and in the REPLACE calls further down.
            Dim sEffectiveDateID As String = "%EffectiveDateID%"
            Dim sFixedValue As String = "%FixedValue%"
            Dim sMiniumumValue As String = "%MinimumValue%"

            ' Name of the SQL variable that holds the new effective-date ID when quantity breaks
            ' are copied; it is passed to GetSQL_InsertQtyBreak_BulkPricing as the parent ID of
            ' the new breaks.
            Dim sQtyBreak_CustomIdent As String = " @Identity "
            ' The same note text is appended to the Notes column and written to the audit log,
            ' e.g. "New record created by Bulk Update, with Effective date of <date>, Fixed Value
            ' increased by 10.00%". The amount uses {0:N}, so it follows the current culture with
            ' two decimals.
            Dim sNotes As String = "New record created by Bulk Update, "

            sNotes &= "with Effective date of " & typConnection.mlpProcessor.FormatDate(dteEffectiveDate, "DATE_Short") & ", "
            If dtpEndDate.Checked Then
                sNotes &= "End date of " & typConnection.mlpProcessor.FormatDate(dtpEndDate.Value, "DATE_Short") & ", "
            End If
            If dtpReviewDate.Checked Then
                sNotes &= "Review date of " & typConnection.mlpProcessor.FormatDate(dtpReviewDate.Value, "DATE_Short") & ", "
            End If

            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                sNotes &= "Fixed Value "
            End If
            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.ValuePerUnit) Then
                sNotes &= "Value Per Unit "
            End If
            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                sNotes &= "Minimum Value "
            End If

            Select Case eUpdateType
                Case enumEffectiveDateUpdateMethod.IncreaseBy
                    sNotes &= "increased "
                Case enumEffectiveDateUpdateMethod.DecreaseBy
                    sNotes &= "decreased "
                Case enumEffectiveDateUpdateMethod.SetAmountTo
                    sNotes &= "set to "
            End Select

            ' An Amount change adds the number with no "by" before it, so a set-to reads "set to
            ' 5.00" while a percentage reads "increased by 10.00%".
            Select Case eCalcType
                Case ePercentageAmountType.Percentage
                    sNotes &= "by " & String.Format("{0:N}", decAmount) & "%"
                Case ePercentageAmountType.Amount
                    sNotes &= String.Format("{0:N}", decAmount)
            End Select

            sSQL.AppendLine(" DECLARE @SQLTemplate AS VARCHAR(8000) ")
            sSQL.AppendLine(" DECLARE @Cmd AS VARCHAR(8000) ")
            ' Everything from the opening quote here to the closing quote after the audit insert
            ' becomes the text of @SQLTemplate, so it is parsed only when EXEC runs it, once per
            ' ID.
            sSQL.AppendLine(" SET @SQLTemplate = ")
            sSQL.AppendLine(" '")

            ' @Identity is declared inside the template, so each EXEC gets its own copy; it stays
            ' 0 until the insert below sets it.
            If bQtyBreak Then
                sSQL.AppendLine("DECLARE " & sQtyBreak_CustomIdent & " AS BIGINT ")
            End If
            'If the Effective Date is earlier than the end of the latest effective date
            sSQL.AppendLine(" IF EXISTS( SELECT [ID] FROM [PricingEffectiveDate] WHERE [EffectiveDate] < '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dteEffectiveDate) & "' AND [ID] = " & sEffectiveDateID & ") ")
            sSQL.AppendLine(" BEGIN ")
            If bQtyBreak Then
                sSQL.AppendLine("      SET " & sQtyBreak_CustomIdent & " = 0 ")
            End If

            'Insert and New
            sSQL.AppendLine("      INSERT INTO [PricingEffectiveDate] ")
            ' ReviewDate is only listed when a review date was chosen, and the SELECT below adds a
            ' value under the same condition, so the column and value lists stay aligned.
            sSQL.AppendLine("      ( ")
            sSQL.AppendLine("          [PricingHeaderID] ")
            sSQL.AppendLine("          , [EffectiveDate] ")
            sSQL.AppendLine("          , [EndDate] ")

            If dtpReviewDate.Checked Then
                sSQL.AppendLine("          , [ReviewDate] ")
            End If

            sSQL.AppendLine("          , [FixedValue] ")
            sSQL.AppendLine("          , [MinimumValue] ")
            sSQL.AppendLine("          , [Active] ")
            sSQL.AppendLine("          , [DateCreated] ")
            sSQL.AppendLine("          , [CreatedByID] ")
            sSQL.AppendLine("          , [DateUpdated] ")
            sSQL.AppendLine("          , [UpdatedByID] ")
            sSQL.AppendLine("          , [Notes] ")
            sSQL.AppendLine("          , [SupplierID] ")
            sSQL.AppendLine("          , [ClaimAmount] ")
            sSQL.AppendLine("          , [MaximumQtyTypeEnum] ")
            sSQL.AppendLine("          , [MaximumQty] ")
            sSQL.AppendLine("      ) ")
            sSQL.AppendLine("      SELECT ")
            sSQL.AppendLine("          [PricingHeaderID] ")
            'The old pricing effective date had been made inactive.
            'So the bulk pricing effectvie date is now the next date that the pricing will apply to - so the old pricing effective date becomes the effective date end date for the new bulk pricing effective date line
            sSQL.AppendLine("          , '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dteEffectiveDate) & "'")

            If dtpEndDate.Checked Then
                'If the effective date is changing from the original
                sSQL.AppendLine("          , '" & typConnection.dbcConnector.Date2SQL(dtpEndDate.Value.Date) & "'")
            ElseIf Not bUseEndDate Then
                'If effective end date was selected as not used to update then it is treated as a button and must therefore be executed seperately, instead of being executed in conjunction with the other changes.
                sSQL.Append("          , CASE WHEN (SELECT MAX(EffectiveDate) FROM PricingEffectiveDate AS InnerDate WHERE PricingHeaderID = PricingEffectiveDate.PricingHeaderID) < ")
                ' With no end date chosen and bUseEndDate False, the new row is left open when it
                ' is the latest for its header. If the highest EffectiveDate among that header's
                ' rows is before the new date, EndDate becomes today plus 100 years, worked out
                ' when the script is built; otherwise the old row's EndDate is copied.
                sSQL.Append(" '" & typConnection.dbcConnector.Date2SQL(dteEffectiveDate) & "' THEN '" & typConnection.dbcConnector.Date2SQL(Today.AddYears(100)) & "' ELSE [EndDate] END")
            Else
                sSQL.AppendLine("          , [EndDate] ")
            End If

            If dtpReviewDate.Checked Then
                sSQL.AppendLine("          , '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpReviewDate.Value) & "'")
            End If
            ' With quantity breaks the row's FixedValue is copied unchanged, because the fixed
            ' values are changed on the copied breaks instead; the placeholder is used only when
            ' FixedValue is a target and breaks are not involved.
            If bQtyBreak Or Not eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                sSQL.AppendLine("          , [FixedValue] ")
            Else
                sSQL.AppendLine("          , " & sFixedValue)
            End If
            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                sSQL.AppendLine("          , " & sMiniumumValue)
            Else
                sSQL.AppendLine("          , [MinimumValue] ")
            End If
            sSQL.AppendLine("          , [Active] ")
            sSQL.AppendLine("          , [DateCreated] ")
            sSQL.AppendLine("          , [CreatedByID] ")
            ' DateCreated and CreatedByID are copied from the old row, while DateUpdated and
            ' UpdatedByID record this change.
            sSQL.AppendLine("          , GETDATE() ")
            sSQL.AppendLine("          , " & typConnection.chlHandler.UserID.ToString)
            ' ISNULL turns a NULL note into an empty string before the CRLF and new note are
            ' added; the doubled quotes become single quotes once the template runs.
            sSQL.AppendLine("          , CAST(ISNULL([Notes],'''') AS VARCHAR(MAX)) + CHAR(13) + CHAR(10) + ''" & sNotes & "''")
            sSQL.AppendLine("          , [SupplierID] ")
            sSQL.AppendLine("          , [ClaimAmount] ")
            sSQL.AppendLine("          , [MaximumQtyTypeEnum] ")
            sSQL.AppendLine("          , [MaximumQty] ")
            sSQL.AppendLine("      FROM [PricingEffectiveDate] ")
            sSQL.AppendLine("      WHERE [ID] = " & sEffectiveDateID)

            If bQtyBreak Then
                ' Picks up the ID of the copy just inserted so the copied quantity breaks can
                ' point at it.
                sSQL.AppendLine("      SET " & sQtyBreak_CustomIdent & " = @@IDENTITY ")
            End If
            ' The template is closed and reopened with + here, so it is built from several string
            ' literals joined inside SQL.
            sSQL.AppendLine("      '")
            sSQL.AppendLine("      + ")
            'Inserted a new record effectively ending the prior one
            sSQL.AppendLine("      ' UPDATE [PricingEffectiveDate] SET ")
            ' Sets the old row's EndDate to the new effective date. Because EndDate is exclusive,
            ' the old row covers up to the day before and the new row starts on that day, leaving
            ' no overlap or gap.
            sSQL.AppendLine("      [EndDate] = '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dteEffectiveDate.Date) & "' ")
            sSQL.AppendLine("      WHERE [ID] = " & sEffectiveDateID)

            If bQtyBreak Then
                sSQL.AppendLine("       ' ")
                sSQL.AppendLine("       + ")
                sSQL.AppendLine("       ' ")
                ' Copies every quantity break of the old row onto @Identity with the requested
                ' changes, after the parent row has been inserted and its ID stored.
                sSQL.AppendLine(GetSQL_InsertQtyBreak_BulkPricing(sEffectiveDateID, eCalcType, decAmount, eUpdateType, eUpdateTargets, sQtyBreak_CustomIdent, decNoOfDecimalPlacesForResult, typConnection))
            End If

            sSQL.AppendLine(" END ")
            sSQL.AppendLine(" ELSE ")
            ' Second branch: the new effective date is on or after the existing row's start.
            sSQL.AppendLine(" BEGIN ")

            'Quesiting if the End Date (if selected in the Bulk Maint form) is prior to the latest effective date end date
            'This will only arrise if the end date is changing
            If dtpEndDate.Checked Then
                ' Applies when the row's current EndDate is on or after the chosen end date. A
                ' copy keeps the original EffectiveDate, ends on the chosen date and carries the
                ' new values. The old row is then moved to start on that date, so it covers only
                ' the later part of its old period.
                sSQL.AppendLine(" IF EXISTS( SELECT [ID] FROM [PricingEffectiveDate] WHERE [EndDate] >= '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpEndDate.Value) & "' AND [ID] = " & sEffectiveDateID & ") ")
                sSQL.AppendLine(" BEGIN ")

                If bQtyBreak Then
                    sSQL.AppendLine("      SET " & sQtyBreak_CustomIdent & " = 0 ")
                End If

                'The End Date was changing - so a new record had to be created which has an end date the same as the current end date of the latest Effective Date
                sSQL.AppendLine("      INSERT INTO [PricingEffectiveDate] ")
                sSQL.AppendLine("      ( ")
                sSQL.AppendLine("          [PricingHeaderID] ")
                sSQL.AppendLine("          , [EffectiveDate] ")
                sSQL.AppendLine("          , [EndDate] ")
                If dtpReviewDate.Checked Then
                    sSQL.AppendLine("          , [ReviewDate] ")
                End If
                sSQL.AppendLine("          , [FixedValue] ")
                sSQL.AppendLine("          , [MinimumValue] ")
                sSQL.AppendLine("          , [Active] ")
                sSQL.AppendLine("          , [DateCreated] ")
                sSQL.AppendLine("          , [CreatedByID] ")
                sSQL.AppendLine("          , [DateUpdated] ")
                sSQL.AppendLine("          , [UpdatedByID] ")
                sSQL.AppendLine("          , [Notes] ")
                sSQL.AppendLine("          , [SupplierID] ")
                sSQL.AppendLine("          , [ClaimAmount] ")
                sSQL.AppendLine("          , [MaximumQtyTypeEnum] ")
                sSQL.AppendLine("          , [MaximumQty] ")
                sSQL.AppendLine("      ) ")
                sSQL.AppendLine("      SELECT ")
                sSQL.AppendLine("          [PricingHeaderID] ")
                sSQL.AppendLine("          , [EffectiveDate] ")
                ' The copy ends on the chosen end date; the update below makes the old row start
                ' on the same date, so the two periods meet without overlap.
                sSQL.AppendLine("          , '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpEndDate.Value) & "'")
                If dtpReviewDate.Checked Then
                    sSQL.AppendLine("          , '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpReviewDate.Value) & "'")
                End If
                If bQtyBreak Or Not eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                    sSQL.AppendLine("          , [FixedValue] ")
                Else
                    sSQL.AppendLine("          , " & sFixedValue)
                End If
                If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                    sSQL.AppendLine("          , " & sMiniumumValue)
                Else
                    sSQL.AppendLine("          , [MinimumValue] ")
                End If
                sSQL.AppendLine("          , [Active] ")
                sSQL.AppendLine("          , [DateCreated] ")
                sSQL.AppendLine("          , [CreatedByID] ")
                sSQL.AppendLine("          , GETDATE() ")
                sSQL.AppendLine("          , " & typConnection.chlHandler.UserID.ToString)
                sSQL.AppendLine("          , CAST(ISNULL([Notes],'''') AS VARCHAR(MAX)) + CHAR(13) + CHAR(10) + ''" & sNotes & "''")
                sSQL.AppendLine("          , [SupplierID] ")
                sSQL.AppendLine("          , [ClaimAmount] ")
                sSQL.AppendLine("          , [MaximumQtyTypeEnum] ")
                sSQL.AppendLine("          , [MaximumQty] ")
                sSQL.AppendLine("      FROM [PricingEffectiveDate] ")
                sSQL.AppendLine("      WHERE [ID] = " & sEffectiveDateID)

                If bQtyBreak Then
                    sSQL.AppendLine("      SET " & sQtyBreak_CustomIdent & " = @@IDENTITY ")
                End If
                sSQL.AppendLine("      '")
                sSQL.AppendLine("      + ")
                ' After this update the old row runs from the chosen end date to its old EndDate,
                ' and the audit entry written later reads the moved EffectiveDate.
                sSQL.AppendLine("      ' UPDATE [PricingEffectiveDate] SET [DateUpdated] = GETDATE(), [UpdatedByID] = " & typConnection.chlHandler.UserID.ToString & " ,[EffectiveDate] = '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpEndDate.Value) & "' WHERE [ID] = " & sEffectiveDateID & " ")
                If bQtyBreak Then
                    sSQL.AppendLine("       ' ")
                    sSQL.AppendLine("       + ")
                    sSQL.AppendLine("       ' ")
                    sSQL.AppendLine(GetSQL_InsertQtyBreak_BulkPricing(sEffectiveDateID, eCalcType, decAmount, eUpdateType, eUpdateTargets, sQtyBreak_CustomIdent, decNoOfDecimalPlacesForResult, typConnection))
                End If
                sSQL.AppendLine(" END ")

            ElseIf bQtyBreak And Not eUpdateTargets = enumPricingUpdateTargets.MinimumValue Then

                ' Reached when no end date was chosen and quantity breaks are in use with targets
                ' other than exactly MinimumValue alone; VB applies the = comparison before Not.
                ' The breaks and the parent row are changed in place instead of being copied.
                sSQL.AppendLine(GetSQL_UpdateQtyBreak_BulkPricing(sEffectiveDateID, eCalcType, decAmount, eUpdateType, eUpdateTargets, decNoOfDecimalPlacesForResult, sNotes, typConnection))
                If dtpReviewDate.Checked Then
                    sSQL.AppendLine("      UPDATE [PricingEffectiveDate] SET [ReviewDate] = '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpReviewDate.Value) & "' WHERE [ID] = " & sEffectiveDateID)
                End If

            Else
                ' Remaining case: the row is changed in place, with only the targeted values
                ' replaced and the note appended.
                sSQL.AppendLine("      UPDATE [PricingEffectiveDate] ")
                sSQL.AppendLine("      SET Notes = CAST(ISNULL([Notes],'''') AS VARCHAR(MAX)) + CHAR(13) + CHAR(10) + ''" & sNotes & "''")
                If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                    sSQL.AppendLine("      ,  [FixedValue] = " & sFixedValue)
                End If
                If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                    sSQL.AppendLine("      ,  [MinimumValue] = " & sMiniumumValue)
                End If

                If dtpReviewDate.Checked Then
                    sSQL.AppendLine("      , [ReviewDate] = '" & typConnection.chlHandler.DatabaseObject.Date2SQL(dtpReviewDate.Value) & "'")
                End If

                sSQL.AppendLine("      WHERE [ID] = " & sEffectiveDateID)
            End If

            ' Closes the ELSE block; the audit insert that follows sits inside the template, so
            ' each EXEC also writes one audit row for its ID.
            sSQL.AppendLine(" END ")

            ' The IP address and machine name are taken from the computer building the script, not
            ' from the database server.
            sSQL.AppendLine(GetSQL_BulkPricingAuditLogUpdate(typConnection, sNotes, DBStructure.clsCommonFunctions.GetLocalIPAddress(typConnection, DBStructure.clsCommonFunctions.enumIPAddressType.IPv4), Environment.MachineName.ToString))

            ' Closes the @SQLTemplate literal; everything after this runs once per ID in the outer
            ' script.
            sSQL.AppendLine("'")

            Dim sFixedPlusTXT As String = ""
            Dim sFixedMinusTXT As String = ""
            Dim sFixedAmountTXT As String = ""
            Dim sValuePlusTXT As String = ""
            Dim sValueMinusTXT As String = ""
            Dim sValueAmountTXT As String = ""

            Select Case eCalcType
                Case ePercentageAmountType.Percentage
                    ' Each expression is itself a quoted SQL literal, because it becomes the third
                    ' argument of a REPLACE and is pasted into @Cmd in place of a placeholder.
                    ' Example: 10 percent increase, two decimal places, FixedValue 19.99 gives
                    ' ROUND(19.99 + 19.99 * 0.1, 2) = ROUND(21.989, 2) = 21.99.
                    sFixedPlusTXT = " 'ROUND([FixedValue] + ([FixedValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sFixedMinusTXT = " 'ROUND([FixedValue] - ([FixedValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    ' For set-to with the Percentage type, the amount itself is used as the new
                    ' value, e.g. 10 gives ROUND(10, 2), with no percentage applied.
                    sFixedAmountTXT = " 'ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sValuePlusTXT = " 'ROUND([MinimumValue] + ([MinimumValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sValueMinusTXT = " 'ROUND([MinimumValue] - ([MinimumValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sValueAmountTXT = " 'ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"

                Case ePercentageAmountType.Amount
                    sFixedPlusTXT = " 'ROUND([FixedValue] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sFixedMinusTXT = " 'ROUND([FixedValue] - " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sFixedAmountTXT = " 'ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sValuePlusTXT = " 'ROUND([MinimumValue] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sValueMinusTXT = " 'ROUND([MinimumValue] - " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"
                    sValueAmountTXT = " 'ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") '"

            End Select

            ' The three arms differ only in which expression they REPLACE into the template. A
            ' placeholder for a target that is not selected is never written into the template, so
            ' it needs no replacement.
            Select Case eUpdateType
                Case enumEffectiveDateUpdateMethod.IncreaseBy
                    For Each lPricingEffetiveDateID As Long In lstEffectDateID

                        ' The template is copied afresh for each ID, so replacements made for one
                        ' ID never carry into the next.
                        sSQL.Append(" SET @Cmd = REPLACE(@SQLTemplate, '" & sEffectiveDateID & "', " + lPricingEffetiveDateID.ToString + ") " + vbNewLine)

                        If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                            sSQL.Append(" SET @Cmd = REPLACE(@Cmd, '" & sFixedValue & "', " + sFixedPlusTXT + ") " + vbNewLine)
                        End If

                        If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                            sSQL.Append(" SET @Cmd = REPLACE(@Cmd, '" & sMiniumumValue & "', " + sValuePlusTXT + ") " + vbNewLine)
                        End If

                        ' Each ID runs as its own dynamic batch, so the variables declared in the
                        ' template, such as @Identity, start fresh for each EXEC.
                        sSQL.Append(" EXEC(@Cmd) " + vbNewLine + vbNewLine)

                    Next

                Case enumEffectiveDateUpdateMethod.DecreaseBy
                    For Each lPricingEffetiveDateID As Long In lstEffectDateID

                        sSQL.Append(" SET @Cmd = REPLACE(@SQLTemplate, '" & sEffectiveDateID & "', " + lPricingEffetiveDateID.ToString + ") " + vbNewLine)

                        If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                            sSQL.Append(" SET @Cmd = REPLACE(@Cmd, '" & sFixedValue & "', " + sFixedMinusTXT + ") " + vbNewLine)
                        End If

                        If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                            sSQL.Append(" SET @Cmd = REPLACE(@Cmd, '" & sMiniumumValue & "', " + sValueMinusTXT + ") " + vbNewLine)
                        End If

                        sSQL.Append(" EXEC(@Cmd) " + vbNewLine + vbNewLine)
                    Next

                Case enumEffectiveDateUpdateMethod.SetAmountTo
                    For Each lPricingEffetiveDateID As Long In lstEffectDateID

                        sSQL.Append(" SET @Cmd = REPLACE(@SQLTemplate, '" & sEffectiveDateID & "', " + lPricingEffetiveDateID.ToString + ") " + vbNewLine)

                        If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                            sSQL.Append(" SET @Cmd = REPLACE(@Cmd, '" & sFixedValue & "', " + sFixedAmountTXT + ") " + vbNewLine)
                        End If

                        If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                            sSQL.Append(" SET @Cmd = REPLACE(@Cmd, '" & sMiniumumValue & "', " + sValueAmountTXT + ") " + vbNewLine)
                        End If

                        sSQL.Append(" EXEC(@Cmd) " + vbNewLine + vbNewLine)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an audit INSERT that is placed inside the bulk template, so its %EffectiveDateID%
    ''' markers are replaced by the same REPLACE as the rest and its quotes are written doubled.
    ''' Header, pricing code and effective date are read back from the row by subquery, so they
    ''' reflect the row after the template's earlier statements have run.
    ''' </summary>
    Private Function GetSQL_BulkPricingAuditLogUpdate(ByVal typConnection As clsConnectionVars, ByVal sNotes As String, ByVal sIPAddress As String, ByVal sPCName As String) As String

        Dim sSQL As String = ""

        Try
            sSQL &= vbNewLine
            sSQL &= " INSERT INTO [PricingAuditLog] (PricingHeaderID,PricingCodeID,EffectiveDate,UserID,ChangeDate,SourceIPAddress,SourcePCName,LangID,Description) " & vbNewLine
            sSQL &= " VALUES (" & vbNewLine
            sSQL &= " (SELECT PricingHeaderID FROM [PricingEffectiveDate] WHERE [ID] = %EffectiveDateID%)" & vbNewLine
            sSQL &= " ,(SELECT TOP 1 PricingCodeID FROM [PricingEffectiveDate] PED LEFT JOIN PricingHeader PH ON PED.PricingHeaderID = PH.ID WHERE PED.[ID] = %EffectiveDateID%)" & vbNewLine
            sSQL &= " ,(SELECT EffectiveDate FROM [PricingEffectiveDate] WHERE [ID] = %EffectiveDateID%)" & vbNewLine
            sSQL &= " ," & typConnection.chlHandler.UserID.ToString & vbNewLine
            sSQL &= " ,GETDATE()" & vbNewLine
            sSQL &= " ,''" & sIPAddress & "''" & vbNewLine
            sSQL &= " ,''" & sPCName & "''" & vbNewLine
            sSQL &= " ," & typConnection.chlHandler.Language.CurrentLanguageID.ToString & vbNewLine
            ' CONVERT style 103 formats the date as dd/mm/yyyy before it is added to the
            ' description text.
            sSQL &= " ,''" & sNotes & "'' + '' - for original record with Effective Date: '' + (SELECT CONVERT(VARCHAR(10),EffectiveDate,103) FROM [PricingEffectiveDate] WHERE [ID] = %EffectiveDateID%) " & vbNewLine
            sSQL &= " )" & vbNewLine
            sSQL &= vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds in-place updates for one effective date's quantity breaks, then stamps the parent row
    ''' with the user, time and note. It returns an empty string unless FixedValue or ValuePerUnit
    ''' is a target. The text goes inside the bulk template, so quotes are doubled and
    ''' %MinimumValue% is left for the template's REPLACE to fill in.
    ''' </summary>
    Private Function GetSQL_UpdateQtyBreak_BulkPricing(ByVal sPricingEffectiveDateID As String, ByVal eCalcType As ePercentageAmountType, ByVal decAmount As Decimal, ByVal eUpdateType As enumEffectiveDateUpdateMethod, ByVal eUpdateTargets As enumPricingUpdateTargets, ByVal decNoOfDecimalPlacesForResult As Decimal, ByVal sNotes As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Or eUpdateTargets.HasFlag(enumPricingUpdateTargets.ValuePerUnit) Then

                Dim sValuePerUnitPlusUpdate As String = ""
                Dim sValuePerUnitMinusUpdate As String = ""
                Dim sValuePerUnitAmountUpdate As String = ""

                Dim sFixedValuePlusUpdate As String = ""
                Dim sFixedValueMinusUpdate As String = ""
                Dim sFixedValueAmountUpdate As String = ""

                Select Case eCalcType
                    Case ePercentageAmountType.Percentage
                        ' Percentages are turned into factors in VB, e.g. 15 becomes 0.15, and
                        ' written in invariant culture so the decimal point is always a dot.
                        sValuePerUnitPlusUpdate = " [ValuePerUnit] = ROUND([ValuePerUnit] + ([ValuePerUnit] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & ") , " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sValuePerUnitMinusUpdate = " [ValuePerUnit] = ROUND([ValuePerUnit] - ([ValuePerUnit] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & ") , " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sValuePerUnitAmountUpdate = " [ValuePerUnit] = ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "

                        sFixedValuePlusUpdate = " [FixedValue] = ROUND([FixedValue] + ([FixedValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sFixedValueMinusUpdate = " [FixedValue] = ROUND([FixedValue] - ([FixedValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sFixedValueAmountUpdate = " [FixedValue] = ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "

                    Case ePercentageAmountType.Amount
                        sValuePerUnitPlusUpdate = " [ValuePerUnit] = ROUND([ValuePerUnit] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sValuePerUnitMinusUpdate = " [ValuePerUnit] = ROUND([ValuePerUnit] - " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sValuePerUnitAmountUpdate = " [ValuePerUnit] = ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "

                        sFixedValuePlusUpdate = " [FixedValue] = ROUND([FixedValue] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sFixedValueMinusUpdate = " [FixedValue] = ROUND([FixedValue] - " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                        sFixedValueAmountUpdate = " [FixedValue] = ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                End Select

                sSQL = "    UPDATE [PricingQuantityBreak] SET "

                If eUpdateTargets.HasFlag(enumPricingUpdateTargets.ValuePerUnit) Then
                    Select Case eUpdateType
                        Case enumEffectiveDateUpdateMethod.IncreaseBy
                            sSQL &= sValuePerUnitPlusUpdate & vbNewLine
                        Case enumEffectiveDateUpdateMethod.DecreaseBy
                            sSQL &= sValuePerUnitMinusUpdate & vbNewLine
                        Case enumEffectiveDateUpdateMethod.SetAmountTo
                            sSQL &= sValuePerUnitAmountUpdate & vbNewLine
                    End Select
                End If
                If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                    If eUpdateTargets.HasFlag(enumPricingUpdateTargets.ValuePerUnit) Then
                        ' The comma is only needed when a ValuePerUnit assignment has already been
                        ' written, so the SET list stays valid with one or both targets.
                        sSQL &= ", "
                    End If

                    Select Case eUpdateType
                        Case enumEffectiveDateUpdateMethod.IncreaseBy
                            sSQL &= sFixedValuePlusUpdate & vbNewLine
                        Case enumEffectiveDateUpdateMethod.DecreaseBy
                            sSQL &= sFixedValueMinusUpdate & vbNewLine
                        Case enumEffectiveDateUpdateMethod.SetAmountTo
                            sSQL &= sFixedValueAmountUpdate & vbNewLine
                    End Select
                End If
                ' Changes every quantity break belonging to the effective date, not a chosen
                ' subset.
                sSQL &= " WHERE [PricingEffectiveDateID] = " & sPricingEffectiveDateID & vbNewLine

                sSQL &= " UPDATE [PricingEffectiveDate] SET " & vbNewLine
                sSQL &= "    DateUpdated = GETDATE() " & vbNewLine
                sSQL &= "    ,UpdatedByID = " & typConnection.chlHandler.UserID.ToString & vbNewLine
                sSQL &= "    ,Notes = CAST(ISNULL([Notes],'''') AS VARCHAR(MAX)) + CHAR(13) + CHAR(10) + ''" & sNotes & "'' " & vbNewLine
                If eUpdateTargets.HasFlag(enumPricingUpdateTargets.MinimumValue) Then
                    ' Left as the placeholder so the template's REPLACE puts the calculated
                    ' minimum value here as well.
                    sSQL &= "      ,  [MinimumValue] = %MinimumValue% "
                End If
                sSQL &= " WHERE [ID] = " & sPricingEffectiveDateID & vbNewLine

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Private Function GetSQL_InsertQtyBreak_BulkPricing(ByVal sOldPrcEffectDateID As String, ByVal eCalcType As ePercentageAmountType, ByVal decAmount As Decimal, ByVal eUpdateType As enumEffectiveDateUpdateMethod, ByVal eUpdateTargets As enumPricingUpdateTargets, ByVal sNewPrcEffectDateID As String, ByVal decNoOfDecimalPlacesForResult As Decimal, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            Dim sValuePerUnitPlusUpdate As String = ""
            Dim sValuePerUnitMinusUpdate As String = ""
            Dim sValuePerUnitAmountUpdate As String = ""

            Dim sFixedValuePlusUpdate As String = ""
            Dim sFixedValueMinusUpdate As String = ""
            Dim sFixedValueAmountUpdate As String = ""

            Select Case eCalcType
                Case ePercentageAmountType.Percentage
                    sValuePerUnitPlusUpdate = " ROUND([ValuePerUnit] + ([ValuePerUnit] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sValuePerUnitMinusUpdate = " ROUND([ValuePerUnit] - ([ValuePerUnit] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sValuePerUnitAmountUpdate = " ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "

                    sFixedValuePlusUpdate = " ROUND([FixedValue] + ([FixedValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sFixedValueMinusUpdate = " ROUND([FixedValue] - ([FixedValue] * " & (decAmount / 100).ToString(System.Globalization.CultureInfo.InvariantCulture) & "), " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sFixedValueAmountUpdate = " ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "

                Case ePercentageAmountType.Amount
                    sValuePerUnitPlusUpdate = " ROUND([ValuePerUnit] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sValuePerUnitMinusUpdate = " ROUND([ValuePerUnit] - " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sValuePerUnitAmountUpdate = " ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "

                    sFixedValuePlusUpdate = " ROUND([FixedValue] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sFixedValueMinusUpdate = " ROUND([FixedValue] - " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
                    sFixedValueAmountUpdate = " ROUND(" & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & decNoOfDecimalPlacesForResult.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") "
            End Select

            sSQL &= " INSERT INTO [PricingQuantityBreak] " & vbNewLine
            sSQL &= " ( " & vbNewLine
            sSQL &= "  [PricingEffectiveDateID] " & vbNewLine
            sSQL &= ", [QtyFrom] " & vbNewLine
            sSQL &= ", [QtyTo] " & vbNewLine
            sSQL &= ", [FixedValue] " & vbNewLine
            sSQL &= ", [ValuePerUnit] " & vbNewLine
            sSQL &= " ) " & vbNewLine
            sSQL &= " SELECT " & vbNewLine
            ' Written raw, so the new parent ID must be a SQL variable or number that already
            ' holds the new effective-date ID when this statement runs.
            sSQL &= "  " & sNewPrcEffectDateID & vbNewLine
            sSQL &= ", [QtyFrom] " & vbNewLine
            sSQL &= ", [QtyTo] " & vbNewLine

            ' Targeted columns get the ROUND expression built above, e.g. a decrease of 2 by
            ' Amount with two decimals gives ROUND([FixedValue] - 2, 2); untargeted columns are
            ' copied as they stand.
            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.FixedValue) Then
                Select Case eUpdateType
                    Case enumEffectiveDateUpdateMethod.IncreaseBy
                        sSQL &= ", " & sFixedValuePlusUpdate & vbNewLine
                    Case enumEffectiveDateUpdateMethod.DecreaseBy
                        sSQL &= ", " & sFixedValueMinusUpdate & vbNewLine
                    Case enumEffectiveDateUpdateMethod.SetAmountTo
                        sSQL &= ", " & sFixedValueAmountUpdate & vbNewLine
                End Select
            Else
                sSQL &= ", [FixedValue] " & vbNewLine
            End If

            If eUpdateTargets.HasFlag(enumPricingUpdateTargets.ValuePerUnit) Then
                Select Case eUpdateType
                    Case enumEffectiveDateUpdateMethod.IncreaseBy
                        sSQL &= ", " & sValuePerUnitPlusUpdate & vbNewLine
                    Case enumEffectiveDateUpdateMethod.DecreaseBy
                        sSQL &= ", " & sValuePerUnitMinusUpdate & vbNewLine
                    Case enumEffectiveDateUpdateMethod.SetAmountTo
                        sSQL &= ", " & sValuePerUnitAmountUpdate & vbNewLine
                End Select
            Else
                sSQL &= ", [ValuePerUnit] " & vbNewLine
            End If

            ' Reads from the old effective date's breaks, which are left unchanged, so the old row
            ' keeps its original prices.
            sSQL &= " FROM [PricingQuantityBreak] " & vbNewLine
            sSQL &= " WHERE [PricingEffectiveDateID] = " & sOldPrcEffectDateID & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

End Class
End Namespace
