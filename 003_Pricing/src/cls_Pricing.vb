' Defines the data objects for pricing: a header with a pricing code and twelve paired table
' slots, the effective-date rows under it with their quantity breaks, an audit record, a result
' holder and a search object. The header, effective-date and quantity-break classes inherit
' cls_Sync and carry Table and Field attributes; Sync:=False keeps a field out of synchronisation,
' and GUIDLookup resolves a foreign key through the named table. cls_PricingSearch receives found
' values through the CopyFoundValues overloads. SearchChangedQty then picks the quantity break for
' SearchQuantity and applies the maximum-quantity rule copied from the effective date. The Clone
' methods give each copy its own nested header, effective date and break collections, but the
' break objects themselves stay shared.
Imports ManageParameters
Imports daldeRel
Imports daldeRel.cls_Sync
Imports DBConnector
Imports DBStructure
Imports DBStructure.cls_Creditor

Namespace Pricing
''' <summary>
''' Both members are created when the object is built, so a new instance never holds Nothing in
''' either.
''' </summary>
Public Class cls_Pricing

    Public PricingCodeInfo As New cls_Param
    Public Pricing As New cls_PricingHeader

#Region "Constructor & Destructors"

    Public Sub New()

    End Sub

#End Region

End Class

''' <summary>
''' Plain audit record with no Table or Field attributes, so it takes no part in the sync mapping
''' used by the classes below.
''' </summary>
Public Class cls_PricingAuditLog

    Public ID As Long
    Public PricingHeaderID As Long
    Public PricingCodeID As Long
    Public EffectiveDate As Date
    Public UserID As Long
    Public ChangeDate As Date
    Public SourceIPAddress As String = ""
    Public SourcePCName As String = ""
    Public LangID As Long
    Public Description As String = ""

    'UserName is left here for when earlier (before we had to introduce VB6 1.5 hour caching), code can populate UserName and the Description merge field for a report.
    Public _UserName As String = ""
End Class

<Table("PricingEffectiveDate", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_PricingEffectiveDate : Inherits cls_Sync : Implements ICloneable
    ''' <summary>
    ''' The local row ID is not synced; related rows are matched by the GUID lookups declared on the
    ''' foreign-key fields instead.
    ''' </summary>
    <Field(Sync:=False)>
    Public ID As Long
    ''' <summary>
    ''' Links this row to its parent header, resolved through the PricingHeader table by GUID when
    ''' synced.
    ''' </summary>
    <Field(Sync:=True, DependantClass:="Pricing.cls_PricingHeader", GUIDLookup:=True, GUIDLookupTable:="PricingHeader")>
    Public PricingHeaderID As Long
    <Field(Sync:=True)>
    Public EffectiveDate As Date
    <Field(Sync:=True)>
    Public EndDate As Date
    <Field(Sync:=True)>
    Public ReviewDate As Date
    <Field(Sync:=True)>
    Public FixedValue As Double
    <Field(Sync:=True)>
    Public Active As YesNoType = YesNoType.Yes
    <Field(Sync:=True)>
    Public MinimumValue As Double
    <Field(Sync:=True, DependantClass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public CreatedByID As Long
    <Field(Sync:=True)>
    Public DateCreated As Date
    <Field(Sync:=True, DependantClass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public UpdatedByID As Long
    <Field(Sync:=True)>
    Public DateUpdated As Date
    <Field(Sync:=True)>
    Public Notes As String = ""
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Creditor", GUIDLookup:=True, GUIDLookupTable:="Creditor")>
    Public SupplierID As Long
    <Field(Sync:=True)>
    Public ClaimAmount As Decimal
    ''' <summary>
    ''' Defaults to Infinite, which neither maximum check acts on. Limited makes FailedMaxQtyLimit
    ''' reject quantities above MaximumQty, and Capped makes ExceededMaxQtyCapping flag them. Both
    ''' checks run on cls_PricingSearch after CopyFoundValues copies these two fields there.
    ''' </summary>
    <Field(Sync:=True)>
    Public MaximumQtyTypeEnum As clsPricingEffectiveDate.enumMaximumValueType = clsPricingEffectiveDate.enumMaximumValueType.Infinite
    <Field(Sync:=True)>
    Public MaximumQty As Decimal

    ''' <summary>
    ''' Runtime collection of break objects, not synced; the breaks point back to this row through
    ''' their own PricingEffectiveDateID.
    ''' </summary>
    <Field(Sync:=False)>
    Public QuantityBreak As New SortedList 'qty break objects

    ''' <summary>
    ''' Underscore fields are marked Sync:=False and hold working values only.
    ''' </summary>
    <Field(Sync:=False)>
    Public _SQL_ReferenceID As String = ""
    <Field(Sync:=False)>
    Public _UseEndDate As Boolean = False

    ''' <summary>
    ''' MemberwiseClone alone would leave both copies sharing one QuantityBreak list.
    ''' SortedList.Clone gives the copy its own list holding the same break objects. Adding or
    ''' removing breaks on the copy leaves the original alone, but editing a break object shows in
    ''' both.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim cloned As cls_PricingEffectiveDate = DirectCast(MyBase.MemberwiseClone(), cls_PricingEffectiveDate)
        ' Guards against a list that has been set to Nothing after construction.
        If QuantityBreak Is Nothing = False Then
            cloned.QuantityBreak = DirectCast(QuantityBreak.Clone, SortedList)
        End If

        Return cloned
    End Function
End Class

<Table("PricingHeader", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_PricingHeader : Inherits cls_Sync : Implements ICloneable
    <Field(Sync:=False)>
    Public ID As Long
    <Field(Sync:=True, DependantClass:="Param.PRICING_CODE")>
    Public PricingCodeID As Long
    ''' <summary>
    ''' The type ID is resolved through the PARAM table by GUID on sync, and its lookup details
    ''' point at the PRICING_TABLE parameter.
    ''' </summary>
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_1 As Long '13-12-2017
    ''' <summary>
    ''' Names PricingTableTypeID_1 as its lookup field. Each PricingTableID_n below pairs with
    ''' PricingTableTypeID_n in the same way, across all twelve slots.
    ''' </summary>
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_1")>
    Public PricingTableID_1 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_2 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_2")>
    Public PricingTableID_2 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_3 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_3")>
    Public PricingTableID_3 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_4 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_4")>
    Public PricingTableID_4 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_5 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_5")>
    Public PricingTableID_5 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_6 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_6")>
    Public PricingTableID_6 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_7 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_7")>
    Public PricingTableID_7 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_8 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_8")>
    Public PricingTableID_8 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_9 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_9")>
    Public PricingTableID_9 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_10 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_10")>
    Public PricingTableID_10 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_11 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_11")>
    Public PricingTableID_11 As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRICING_TABLE",
        LookupTableName:="Param.PRICING_TABLE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")>
    Public PricingTableTypeID_12 As Long
    <Field(Sync:=True, LookUpFieldName:="PricingTableTypeID_12")>
    Public PricingTableID_12 As Long
    <Field(Sync:=True)>
    Public LastUpdated As Date
    ' 05.02.2011 Added for Global Pricing Codes (TA 4400)
    <Field(Sync:=True)>
    Public PricingTypeID As Long
    ' 16-10-2017 Added for Client (UK) 
    <Field(Sync:=False)>
    Public PricingEffectiveDate As New cls_PricingEffectiveDate
    ''' <summary>
    ''' This and the next field are runtime values only and are never synced.
    ''' </summary>
    <Field(Sync:=False)>
    Public _PricingCodeEnum As enumInternalPricingCode
    <Field(Sync:=False)>
    Public _CanBeExtraCharge As Boolean = False ' 13-01-2017 Added CanBeExtraCharge to PricingHeader Object

    ''' <summary>
    ''' Gives the copy its own effective date, whose Clone in turn gives it its own break list.
    ''' Editing the copied header's dates or values then leaves the source header untouched.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim cloned As cls_PricingHeader = DirectCast(MyBase.MemberwiseClone(), cls_PricingHeader)
        cloned.PricingEffectiveDate = DirectCast(PricingEffectiveDate.Clone, cls_PricingEffectiveDate)

        Return cloned
    End Function
End Class

''' <summary>
''' One quantity band under an effective date: QtyFrom is the lower bound SearchChangedQty compares
''' against, with a fixed and a per-unit value.
''' </summary>
<Table("PricingQuantityBreak", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_PricingQuantityBreak : Inherits cls_Sync : Implements ICloneable
    <Field(Sync:=False)>
    Public ID As Long = 0
    <Field(Sync:=True, DependantClass:="Pricing.cls_PricingEffectiveDate", GUIDLookup:=True, GUIDLookupTable:="PricingEffectiveDate")>
    Public PricingEffectiveDateID As Long = 0
    <Field(Sync:=True)>
    Public QtyFrom As Decimal = Nothing
    <Field(Sync:=True)>
    Public QtyTo As Decimal = Nothing 'Infinaty, 0.00 etc
    <Field(Sync:=True)>
    Public FixedValue As Decimal = Nothing
    <Field(Sync:=True)>
    Public ValuePerUnit As Decimal = Nothing

    <Field(Sync:=False)>
    Public _SQL_ReferenceID As String = ""
    <Field(Sync:=False)>
    Public _QtyToDesc As String = ""
    ''' <summary>
    ''' This and the next field hold unsynced copies of the parent effective date's maximum quantity
    ''' settings for use at runtime.
    ''' </summary>
    <Field(Sync:=False)>
    Public _PEDMaximumQty As Double = 0
    <Field(Sync:=False)>
    Public _PEDMaxQtyTypeEnum As clsPricingEffectiveDate.enumMaximumValueType = clsPricingEffectiveDate.enumMaximumValueType.Infinite

    ''' <summary>
    ''' A shallow copy is enough here because every field this class declares is a value type or a
    ''' string.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return MyBase.MemberwiseClone
    End Function
End Class

''' <summary>
''' PriceFound stays False until a caller sets it. EffectiveDate assigned Nothing becomes
''' Date.MinValue.
''' </summary>
Public Class cls_PricingResult
    Public PriceFound As Boolean = False
    Public VariableValue As Decimal
    Public FixedValue As Decimal
    Public MinimumValue As Decimal
    Public EffectiveDate As Date = Nothing
    Public Message As String = ""

End Class

''' <summary>
''' Carries both the search criteria and the values found, filled in by the CopyFoundValues
''' overloads.
''' </summary>
Public Class cls_PricingSearch : Implements ICloneable
    ' 30-10-2017 To be consistent with the new Pricing Code tables
    Public PricingCodeID As Long
    Public PricingTableID_1 As Long
    Public PricingTableID_2 As Long
    Public PricingTableID_3 As Long
    Public PricingTableID_4 As Long
    Public PricingTableID_5 As Long
    Public PricingTableID_6 As Long
    Public PricingTableID_7 As Long
    Public PricingTableID_8 As Long
    Public PricingTableID_9 As Long
    Public PricingTableID_10 As Long
    Public PricingTableID_11 As Long
    Public PricingTableID_12 As Long
    '13-12-2017
    Public MultiplePricingValues As New Dictionary(Of Integer, List(Of Long))

    Public SearchDate As Date

    'new change as enhancement for quantity break issue
    Public SearchQuantity As Double
    'end of change

    Public FixedValue As Double
    Public VariableValue As Double
    Public MinimumValue As Double 'New change for UK
    Public MaximumQty As Double 'New change for UK 15.12.2010
    Public MaximumQtyTypeEnum As clsPricingEffectiveDate.enumMaximumValueType = clsPricingEffectiveDate.enumMaximumValueType.Infinite 'New change for UK 31.01.2011
    Public IsQuantityBreak As Integer = -1
    Public PricingEffectiveID As Long
    Public QtyFrom As Double
    Public QtyTo As Double
    ''' <summary>
    ''' SearchChangedQty walks this array in index order, so it must be sorted by ascending QtyFrom.
    ''' </summary>
    Public QtyBreaks() As cls_PricingQuantityBreak
    Public PricingHeader As cls_PricingHeader

    ''' <summary>
    ''' One builder per instance at creation, but Clone's MemberwiseClone leaves the copy sharing
    ''' the same builder, as it also does for MultiplePricingValues.
    ''' </summary>
    Public PricingResultDescription As New System.Text.StringBuilder

    Public _ReviewDateStart As Date
    Public _ReviewDateEnd As Date
    Public _EndDateStart As Date
    Public _EndDateEnd As Date
    Public _UseDebtorRateOnly As Boolean 'Ticket 31046

    ''' <summary>
    ''' The copy never ends up with Nothing in QtyBreaks: it starts as an empty array and, when the
    ''' source has breaks, becomes a new array of the same break objects. The header is deep-copied
    ''' through its own Clone.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim cloned As cls_PricingSearch = DirectCast(MemberwiseClone(), cls_PricingSearch)

        cloned.QtyBreaks = New cls_PricingQuantityBreak() {}
        If QtyBreaks Is Nothing = False Then
            cloned.QtyBreaks = QtyBreaks.ToList.ToArray
        End If

        If PricingHeader Is Nothing = False Then
            cloned.PricingHeader = DirectCast(PricingHeader.Clone, cls_PricingHeader)
        End If

        Return cloned
    End Function

    ''' <summary>
    ''' Returns True when a band was chosen or no breaks exist, False when a Limited maximum is
    ''' exceeded, and Error on an exception. Example: breaks from 0 at 2.00, from 10 at 1.50 and
    ''' from 50 at 1.00, with SearchQuantity 25. The loop copies the first two bands and stops at
    ''' the third because 25 is below 50, leaving VariableValue 1.50 and QtyFrom 10.
    ''' </summary>
    Public Function SearchChangedQty(ByVal typConnection As clsConnectionVars) As TrueFalseErrorType
        Dim blnReturn As TrueFalseErrorType = TrueFalseErrorType.True

        Try
            ' Exit Try jumps past the maximum check too, so with no breaks the method returns True
            ' without calling FailedMaxQtyLimit.
            If QtyBreaks Is Nothing Then Exit Try
            If QtyBreaks.Count = 0 Then Exit Try

            For Each objQtyBreak In QtyBreaks.ToList
                ' QtyTo is never compared; the last band whose QtyFrom was reached wins. If
                ' SearchQuantity is below the first QtyFrom, nothing is copied and the earlier
                ' values stay.
                If SearchQuantity < objQtyBreak.QtyFrom Then Exit For
                QtyFrom = objQtyBreak.QtyFrom
                QtyTo = objQtyBreak.QtyTo
                FixedValue = objQtyBreak.FixedValue
                VariableValue = objQtyBreak.ValuePerUnit
            Next

            ' Uses MaximumQty and MaximumQtyTypeEnum already on this search, normally copied from
            ' the effective date by CopyFoundValues.
            If FailedMaxQtyLimit(typConnection) Then
                blnReturn = TrueFalseErrorType.False
            End If

        Catch ex As Exception
            ' The error is reported through the connection's handler, and the caller sees Error
            ' rather than an exception.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            blnReturn = TrueFalseErrorType.Error
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Takes the effective date's ID, minimum and maximum settings. The row's single FixedValue is
    ''' written to both VariableValue and FixedValue, and the Decimal MaximumQty widens to Double.
    ''' </summary>
    Public Sub CopyFoundValues(ByVal typEffDate As cls_PricingEffectiveDate, ByVal typConnection As clsConnectionVars)
        Try
            With typEffDate
                PricingEffectiveID = .ID
                MinimumValue = .MinimumValue
                MaximumQty = .MaximumQty 'New change for UK 15.12.2010
                MaximumQtyTypeEnum = .MaximumQtyTypeEnum 'New change for UK 31.01.2011
                VariableValue = .FixedValue 'New change for UK 27.04.2011
                FixedValue = .FixedValue
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Copies only the band values and bounds; the maximum-quantity settings and PricingEffectiveID
    ''' are left as they were.
    ''' </summary>
    Public Sub CopyFoundValues(ByVal typQtyBreak As cls_PricingQuantityBreak, ByVal typConnection As clsConnectionVars)
        Try
            With typQtyBreak
                VariableValue = .ValuePerUnit
                FixedValue = .FixedValue
                QtyFrom = .QtyFrom
                QtyTo = .QtyTo
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the other search's header as a clone, so later edits do not reach it. If the other
    ''' search's QtyBreaks is Nothing, ToList throws: the handler is called and the remaining values
    ''' are not copied.
    ''' </summary>
    Public Sub CopyFoundValues(ByVal typOtherSearch As cls_PricingSearch, ByVal typConnection As clsConnectionVars)
        Try
            With typOtherSearch
                If .PricingHeader Is Nothing = False Then
                    PricingHeader = DirectCast(.PricingHeader.Clone, cls_PricingHeader)
                End If

                QtyBreaks = .QtyBreaks.ToList.ToArray 'new method
                VariableValue = .VariableValue
                FixedValue = .FixedValue
                MaximumQty = .MaximumQty 'New change for UK 15.12.2010
                MaximumQtyTypeEnum = .MaximumQtyTypeEnum 'New change for UK 31.01.2011
                MinimumValue = .MinimumValue
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Only the Limited type can fail, and only when the quantity is strictly above the maximum.
    ''' With MaximumQty 100, a SearchQuantity of 100 passes and 100.5 fails.
    ''' </summary>
    Public Function FailedMaxQtyLimit(ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If MaximumQtyTypeEnum = clsPricingEffectiveDate.enumMaximumValueType.Limited Then
                If SearchQuantity > MaximumQty Then
                    blnReturn = True
                End If
            Else
                blnReturn = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Same strict comparison as FailedMaxQtyLimit but for the Capped type, which flags the excess
    ''' without failing the search.
    ''' </summary>
    Public Function ExceededMaxQtyCapping(ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If MaximumQtyTypeEnum = clsPricingEffectiveDate.enumMaximumValueType.Capped Then
                If SearchQuantity > MaximumQty Then
                    blnReturn = True
                End If
            Else
                blnReturn = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Returns an empty string unless the cap is exceeded. The n2 format shows two decimals, so a
    ''' cap of 100 reads as 100.00.
    ''' </summary>
    Public Function ExplainSearchSuccess(ByVal typConnection As clsConnectionVars) As String
        Dim strSucessMessage As String = ""
        Try
            If ExceededMaxQtyCapping(typConnection) Then
                strSucessMessage = String.Format("Exceeded Max Qty Capping of {0:n2}.  No charge for the excess.", MaximumQty)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSucessMessage
    End Function

    ''' <summary>
    ''' Returns an empty string unless the Limited maximum is exceeded, in which case it builds the
    ''' message from the same MaximumQty that FailedMaxQtyLimit tested.
    ''' </summary>
    Public Function ExplainSearchFailure(ByVal typConnection As clsConnectionVars) As String
        Dim strSucessMessage As String = ""
        Try
            If FailedMaxQtyLimit(typConnection) Then
                strSucessMessage = String.Format("Failed Max Qty Limit of {0:n2}", MaximumQty)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSucessMessage
    End Function
End Class


End Namespace
