' Restricts the lookups offered by the form's twelve pricing-table controls so that what one
' control offers depends on the value already chosen in another. Each of the first three methods
' walks the pricing code's twelve table slots twice. The first pass resolves each slot's table
' type through two parameter lookups and takes the control ID from the first slot of a source type
' that holds a positive ID. The second pass writes that ID into the search settings of the first
' slot of a target type. The fourth method limits a unit-of-measure control to the alternate units
' of the product chosen in another control and defaults it to that product's sales unit. All four
' read shared form state (their gating flags, _typPricing, _typConnection and the
' txtPricingTable_1 to _12 controls), so that state must be loaded before they are called, and
' each reports exceptions through the connection's error handler instead of raising them.
Option Explicit On
Option Strict On

Imports ICS_DX_Controls
Imports CommonLibrary
Imports DBStructure
Imports DBConnector
Imports ICS_Enums

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form


#Region "   Members"


#End Region

#Region "   Methods"

    ''' <summary>
    ''' Links the first type-39 pricing-table control to the ID chosen in a type-1 control, so the
    ''' target offers only rows whose Numfield10 is 0 or equals that ID. Does nothing unless the
    ''' pricing code has the total cubic range flag set.
    ''' </summary>
    Private Sub SetTotalCubicRangeFilter()

        Try
            If (_bPricingCodeHasTotalCubicRange = False) Then Exit Sub

            ' Add Hidden Filters on Pricing Table Controls
            Dim iID_PricingTable As Long
            ' Keeps its value across iterations. It ends up holding the ID of the first type-1
            ' slot with a positive ID. If no slot qualifies, it keeps whatever the last type-1
            ' slot held, or 0 when there is no type-1 slot at all.
            Dim iPricingTotalCubicRange As Long
            ' Holds the type code read from the enum parameter, compared by exact equality with
            ' whole numbers such as 1 and 39.
            Dim iPricingTableType As Double
            Dim typParam As ManageParameters.cls_Param

            ' Slot i pairs the i-th table ID stored on the pricing code with the control
            ' txtPricingTable_i.
            For i As Integer = 1 To 12
                Select Case i
                    Case 1
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField1)
                    Case 2
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField2)
                    Case 3
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField3)
                    Case 4
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField4)
                    Case 5
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField5)
                    Case 6
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField6)
                    Case 7
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField7)
                    Case 8
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField8)
                    Case 9
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField9)
                    ' From slot 10 the mapping shifts by one: slots 10, 11 and 12 read NumField11,
                    ' NumField12 and NumField13, and the pricing code's NumField10 is never read
                    ' as a slot.
                    Case 10
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField11)
                    Case 11
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField12)
                    Case 12
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField13)
                End Select

                ' Two chained lookups give the slot's type. The slot's table ID finds its
                ' PRICING_TABLE parameter, whose NumField1 is the ID of a PRICING_TABLE_TYPE_ENUM
                ' parameter, whose own NumField1 is the type code. An exception from either lookup
                ' ends the method in the Catch below.
                typParam = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, iID_PricingTable, False)
                iPricingTableType = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ManageParameters.ReturnTypes.ID, typParam.NumField1, False).NumField1

                If (iPricingTableType = 1) Then
                    Select Case i
                        Case 1
                            iPricingTotalCubicRange = txtPricingTable_1.ID
                        Case 2
                            iPricingTotalCubicRange = txtPricingTable_2.ID
                        Case 3
                            iPricingTotalCubicRange = txtPricingTable_3.ID
                        Case 4
                            iPricingTotalCubicRange = txtPricingTable_4.ID
                        Case 5
                            iPricingTotalCubicRange = txtPricingTable_5.ID
                        Case 6
                            iPricingTotalCubicRange = txtPricingTable_6.ID
                        Case 7
                            iPricingTotalCubicRange = txtPricingTable_7.ID
                        Case 8
                            iPricingTotalCubicRange = txtPricingTable_8.ID
                        Case 9
                            iPricingTotalCubicRange = txtPricingTable_9.ID
                        Case 10
                            iPricingTotalCubicRange = txtPricingTable_10.ID
                        Case 11
                            iPricingTotalCubicRange = txtPricingTable_11.ID
                        Case 12
                            iPricingTotalCubicRange = txtPricingTable_12.ID
                    End Select

                    ' Stops at the first type-1 slot with a chosen ID. A type-1 slot left at 0
                    ' does not stop the search, so a later type-1 slot can still supply the ID.
                    If (iPricingTotalCubicRange > 0) Then Exit For
                End If
            Next

            ' Second pass repeats the same slot mapping and both lookups per slot, now searching
            ' for the target type 39.
            For i As Integer = 1 To 12
                Select Case i
                    Case 1
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField1)
                    Case 2
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField2)
                    Case 3
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField3)
                    Case 4
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField4)
                    Case 5
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField5)
                    Case 6
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField6)
                    Case 7
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField7)
                    Case 8
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField8)
                    Case 9
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField9)
                    Case 10
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField11)
                    Case 11
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField12)
                    Case 12
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField13)
                End Select

                typParam = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, iID_PricingTable, False)
                iPricingTableType = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ManageParameters.ReturnTypes.ID, typParam.NumField1, False).NumField1

                If (iPricingTableType = 39) Then
                    Select Case i
                        Case 1
                            ' Example: if the first pass found ID 57, the condition becomes
                            ' "Numfield10 = 0 OR Numfield10 = 57". If it found nothing, it becomes
                            ' "Numfield10 = 0 OR Numfield10 = 0", which keeps only the rows with
                            ' 0.
                            txtPricingTable_1.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 2
                            txtPricingTable_2.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 3
                            txtPricingTable_3.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 4
                            txtPricingTable_4.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 5
                            txtPricingTable_5.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 6
                            txtPricingTable_6.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 7
                            txtPricingTable_7.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 8
                            txtPricingTable_8.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 9
                            txtPricingTable_9.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 10
                            txtPricingTable_10.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 11
                            txtPricingTable_11.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                        Case 12
                            txtPricingTable_12.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalCubicRange
                    End Select
                    ' Only the first type-39 slot receives the condition; any later slot of that
                    ' type is left as it was.
                    Exit For
                End If
            Next

        Catch ex As Exception
            ' The error is reported with this method's name and a critical style and is not
            ' rethrown, so any filter already written stays in place.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Same two-pass pattern as SetTotalCubicRangeFilter, gated by the total item range flag. The
    ''' ID from the first type-1 slot with a positive ID becomes the Numfield10 condition on the
    ''' first slot of type 42.
    ''' </summary>
    Private Sub SetTotalItemRangeFilter()

        Try
            If (_bPricingCodeHasTotalItemRange = False) Then Exit Sub

            ' Add Hidden Filters on Pricing Table Controls
            Dim iID_PricingTable As Long
            ' Carries over between iterations like its cubic-range counterpart. It stays 0 when no
            ' type-1 slot exists, which makes the later condition accept only Numfield10 = 0.
            Dim iPricingTotalItemRange As Long
            Dim iPricingTableType As Double
            Dim typParam As ManageParameters.cls_Param

            ' As above, slots 10 to 12 read NumField11 to NumField13.
            For i As Integer = 1 To 12
                Select Case i
                    Case 1
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField1)
                    Case 2
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField2)
                    Case 3
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField3)
                    Case 4
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField4)
                    Case 5
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField5)
                    Case 6
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField6)
                    Case 7
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField7)
                    Case 8
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField8)
                    Case 9
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField9)
                    Case 10
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField11)
                    Case 11
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField12)
                    Case 12
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField13)
                End Select

                ' Same chained lookup: the pricing table parameter first, then the NumField1 of
                ' its type enum parameter.
                typParam = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, iID_PricingTable, False)
                iPricingTableType = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ManageParameters.ReturnTypes.ID, typParam.NumField1, False).NumField1

                If (iPricingTableType = 1) Then
                    Select Case i
                        Case 1
                            iPricingTotalItemRange = txtPricingTable_1.ID
                        Case 2
                            iPricingTotalItemRange = txtPricingTable_2.ID
                        Case 3
                            iPricingTotalItemRange = txtPricingTable_3.ID
                        Case 4
                            iPricingTotalItemRange = txtPricingTable_4.ID
                        Case 5
                            iPricingTotalItemRange = txtPricingTable_5.ID
                        Case 6
                            iPricingTotalItemRange = txtPricingTable_6.ID
                        Case 7
                            iPricingTotalItemRange = txtPricingTable_7.ID
                        Case 8
                            iPricingTotalItemRange = txtPricingTable_8.ID
                        Case 9
                            iPricingTotalItemRange = txtPricingTable_9.ID
                        Case 10
                            iPricingTotalItemRange = txtPricingTable_10.ID
                        Case 11
                            iPricingTotalItemRange = txtPricingTable_11.ID
                        Case 12
                            iPricingTotalItemRange = txtPricingTable_12.ID
                    End Select

                    ' Only a positive ID ends the search early.
                    If (iPricingTotalItemRange > 0) Then Exit For
                End If
            Next

            For i As Integer = 1 To 12
                Select Case i
                    Case 1
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField1)
                    Case 2
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField2)
                    Case 3
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField3)
                    Case 4
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField4)
                    Case 5
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField5)
                    Case 6
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField6)
                    Case 7
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField7)
                    Case 8
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField8)
                    Case 9
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField9)
                    Case 10
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField11)
                    Case 11
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField12)
                    Case 12
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField13)
                End Select

                typParam = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, iID_PricingTable, False)
                iPricingTableType = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ManageParameters.ReturnTypes.ID, typParam.NumField1, False).NumField1

                ' Target type here is 42. Both this method and the cubic-range method draw their
                ' source from type-1 slots in the same order. When both flags are set and the
                ' controls have not changed between the calls, their targets receive the same ID.
                If (iPricingTableType = 42) Then
                    Select Case i
                        Case 1
                            ' Example: source ID 8 gives "Numfield10 = 0 OR Numfield10 = 8".
                            txtPricingTable_1.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 2
                            txtPricingTable_2.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 3
                            txtPricingTable_3.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 4
                            txtPricingTable_4.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 5
                            txtPricingTable_5.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 6
                            txtPricingTable_6.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 7
                            txtPricingTable_7.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 8
                            txtPricingTable_8.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 9
                            txtPricingTable_9.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 10
                            txtPricingTable_10.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 11
                            txtPricingTable_11.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                        Case 12
                            txtPricingTable_12.SearchCondition("INNERSQL") = "Numfield10 = 0 OR Numfield10 = " & iPricingTotalItemRange
                    End Select
                    ' Only the first type-42 slot is filtered; the remaining slots are not looked
                    ' up.
                    Exit For
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Passes the ID chosen in the first type-18 slot to the first type-19 slot through that
    ''' control's two search-field values rather than an INNERSQL condition. Runs only when the
    ''' pricing code has the subcontractor zone flag set.
    ''' </summary>
    Private Sub SetSubcontractorZoneFilter()

        Try
            If (_bPricingCodeHasSubcontractorZone = False) Then Exit Sub

            ' Add Hidden Filters on Pricing Table Controls
            Dim iID_PricingTable As Long
            ' Keeps the last type-18 ID assigned across iterations; it is 0 when no type-18 slot
            ' is found.
            Dim iLoadSubcontractorZone As Long
            Dim iPricingTableType As Double
            Dim typParam As ManageParameters.cls_Param

            ' Same slot-to-field mapping as the methods above, with NumField11 to NumField13 for
            ' slots 10 to 12.
            For i As Integer = 1 To 12
                Select Case i
                    Case 1
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField1)
                    Case 2
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField2)
                    Case 3
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField3)
                    Case 4
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField4)
                    Case 5
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField5)
                    Case 6
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField6)
                    Case 7
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField7)
                    Case 8
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField8)
                    Case 9
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField9)
                    Case 10
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField11)
                    Case 11
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField12)
                    Case 12
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField13)
                End Select

                typParam = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, iID_PricingTable, False)
                iPricingTableType = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ManageParameters.ReturnTypes.ID, typParam.NumField1, False).NumField1
                ' The source type here is 18, not 1 as in the two range filters.
                If (iPricingTableType = 18) Then
                    Select Case i
                        Case 1
                            iLoadSubcontractorZone = txtPricingTable_1.ID
                        Case 2
                            iLoadSubcontractorZone = txtPricingTable_2.ID
                        Case 3
                            iLoadSubcontractorZone = txtPricingTable_3.ID
                        Case 4
                            iLoadSubcontractorZone = txtPricingTable_4.ID
                        Case 5
                            iLoadSubcontractorZone = txtPricingTable_5.ID
                        Case 6
                            iLoadSubcontractorZone = txtPricingTable_6.ID
                        Case 7
                            iLoadSubcontractorZone = txtPricingTable_7.ID
                        Case 8
                            iLoadSubcontractorZone = txtPricingTable_8.ID
                        Case 9
                            iLoadSubcontractorZone = txtPricingTable_9.ID
                        Case 10
                            iLoadSubcontractorZone = txtPricingTable_10.ID
                        Case 11
                            iLoadSubcontractorZone = txtPricingTable_11.ID
                        Case 12
                            iLoadSubcontractorZone = txtPricingTable_12.ID
                    End Select

                    ' Stops at the first type-18 slot whose control holds a positive ID; a type-18
                    ' slot at 0 lets the search continue.
                    If (iLoadSubcontractorZone > 0) Then Exit For
                End If
            Next

            For i As Integer = 1 To 12
                Select Case i
                    Case 1
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField1)
                    Case 2
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField2)
                    Case 3
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField3)
                    Case 4
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField4)
                    Case 5
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField5)
                    Case 6
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField6)
                    Case 7
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField7)
                    Case 8
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField8)
                    Case 9
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField9)
                    Case 10
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField11)
                    Case 11
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField12)
                    Case 12
                        iID_PricingTable = CLng(_typPricing.PricingCodeInfo.NumField13)
                End Select

                typParam = clsParamVar.GetClass(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, iID_PricingTable, False)
                iPricingTableType = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ManageParameters.ReturnTypes.ID, typParam.NumField1, False).NumField1

                ' Target type 19: only the first slot of this type gets the zone, and the loop
                ' ends right after it.
                If (iPricingTableType = 19) Then
                    Select Case i
                        Case 1
                            ' Example: zone ID 12 gives SearchField1Value "12"; with no zone found
                            ' it is "0". SearchField2Value receives the fixed text "LOCK
                            ' SUBCONTRACTOR" in every case.
                            txtPricingTable_1.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_1.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 2
                            txtPricingTable_2.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_2.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 3
                            txtPricingTable_3.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_3.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 4
                            txtPricingTable_4.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_4.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 5
                            txtPricingTable_5.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_5.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 6
                            txtPricingTable_6.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_6.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 7
                            txtPricingTable_7.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_7.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 8
                            txtPricingTable_8.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_8.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 9
                            txtPricingTable_9.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_9.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 10
                            txtPricingTable_10.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_10.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 11
                            txtPricingTable_11.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_11.SearchField2Value = "LOCK SUBCONTRACTOR"
                        Case 12
                            txtPricingTable_12.SearchField1Value = CStr(iLoadSubcontractorZone)
                            txtPricingTable_12.SearchField2Value = "LOCK SUBCONTRACTOR"
                    End Select
                    Exit For
                End If
            Next

        Catch ex As Exception
            ' Reported under this method's name; search values already written to a control remain
            ' set.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Limits the unit-of-measure control to the alternate units recorded for the product chosen in
    ''' the product control, and preselects the product's sales unit. When no product is chosen, it
    ''' clears both the restriction and the unit. Both controls are found by name from
    ''' _iProductFieldNum and _iUOMFieldNum, so those numbers must match existing txtPricingTable_
    ''' controls on PanelMain.
    ''' </summary>
    Private Sub SetProductUOMFilter()
        Try
            If (_bPricingCodeHasProductAndUOM = False) Then Exit Sub

            ' Add Hidden Filters on Pricing Table Controls
            Dim pnl As ICS_DX_Panel = CType(Controls.Item("PanelMain"), ICS_DX_Panel)
            ' Controls.Item with a key returns Nothing when no control has that name, so a form
            ' without PanelMain leaves everything unchanged.
            If (pnl Is Nothing) Then Exit Sub

            Dim txtControl As ICS_DX_Textbox_Advanced
            Dim txtControl_UOM As ICS_DX_Textbox_Advanced
            Dim ctlC As Control
            Dim strList As String = ""

            ' Looked up inside the panel, not the form. Example: _iProductFieldNum = 3 selects
            ' txtPricingTable_3. A name not found yields Nothing, which CType passes through,
            ' while a control of another type throws and lands in the Catch.
            ctlC = pnl.Controls("txtPricingTable_" & _iProductFieldNum)
            txtControl = CType(ctlC, ICS_DX_Textbox_Advanced)
            ctlC = pnl.Controls("txtPricingTable_" & _iUOMFieldNum)
            txtControl_UOM = CType(ctlC, ICS_DX_Textbox_Advanced)

            ' If either control is missing, the method ends before anything changes, including
            ' _bIsLoading.
            If (txtControl Is Nothing) Then Exit Sub
            If (txtControl_UOM Is Nothing) Then Exit Sub

            ' Stays True across both branches below and is cleared at the end of the Try, after
            ' the UOM control's condition and ID have been changed.
            _bIsLoading = True
            ' A positive product ID takes the filtering branch; 0 or a negative ID clears the UOM
            ' control instead.
            If (txtControl.ID > 0) Then
                ' The product record supplies Sales_UOMID, the default unit set further down.
                Dim typProduct As cls_Product = clsProduct.GetProduct(_typConnection, txtControl.ID, False, True)
                ' Rows returned for this product supply the UOMID column used to build the list.
                Dim ds As DataSet = clsProdAltUOM.GetProdAltUOM(_typConnection, -1, txtControl.ID, True)
                With _typConnection.dbcConnector
                    ' DatasetIsEmpty gives a three-way result. False means rows are present and
                    ' Error means the check failed. Any other result, such as an empty set, leaves
                    ' strList empty.
                    Select Case .DatasetIsEmpty(ds)
                        Case TrueFalseErrorType.False
                            ' Data Available!
                            With ds.Tables(0)
                                For i As Integer = 0 To .Rows.Count - 1
                                    ' Each UOMID is preceded by a comma, so the list always begins
                                    ' with one extra comma.
                                    strList &= "," & .Rows(i).Item("UOMID").ToString()
                                Next
                            End With
                            If (strList <> "") Then
                                ' Mid from position 2 drops that leading comma. Example: UOMIDs 3,
                                ' 7 and 9 build ",3,7,9", which becomes " [ID] IN (3,7,9) ".
                                strList = " [ID] IN (" & Mid(strList, 2) & ") "
                            End If
                        Case TrueFalseErrorType.Error
                            ' Reports the dataset error but carries on: strList stays empty, and
                            ' the UOM control still gets the empty condition and the sales unit.
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                    End Select
                End With

                ' When no rows were found, the condition is set to the empty string, the same
                ' value the Else branch uses to clear it.
                txtControl_UOM.SearchCondition("INNERSQL") = strList
                ' Defaults the unit to the product's sales unit without checking that this ID is
                ' in the list just built.
                txtControl_UOM.ID = typProduct.Sales_UOMID
                ' Called after the ID is assigned so the control refreshes its details from the
                ' new unit.
                txtControl_UOM.PopulateDetails(0)
            Else
                ' No product chosen: the UOM control loses both its condition and its selected
                ' value.
                txtControl_UOM.SearchCondition("INNERSQL") = ""
                txtControl_UOM.ID = 0
            End If
            _bIsLoading = False
        Catch ex As Exception
            ' Any exception, including a failed cast of a control found by name, is reported here
            ' with this method's name.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
End Namespace
