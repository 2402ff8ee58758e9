' Stores per-digit rounding rules in the Rounding table and applies them to amounts. The GetSQL
' builders produce literal SQL statements, which the Get, Insert, Update and Save methods run
' through the connection's connector. Populate_Rounding turns one result row into a cls_Rounding.
' Rounding loads the rules once into a Hashtable keyed by digit text and reads the ROUND_DIGITS
' preference into a shared field. It then moves an amount's trailing digits up or down to the
' rule's target. cls_Rounding is the record type, and its attributes tell the sync layer which
' fields to carry.
Imports DBConnector
Imports DBStructure
Imports ICS_Enums
Imports daldeRel
Imports System.Data.SqlClient
Imports System.Reflection


Namespace Pricing
Public Class clsRounding

    ''' <summary>
    ''' Rules keyed by Digit as text, built lazily by LoadRounding on the first Rounding call.
    ''' Nothing in this class clears it, so later saves are not seen by this instance.
    ''' </summary>
    Private _hstRounding As Hashtable
    ''' <summary>
    ''' Shared across all instances, so the ROUND_DIGITS preference is read through whichever
    ''' connection first calls Rounding.
    ''' </summary>
    Private Shared _typClientPreferences As clsDefaultValueVar
    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Only keeps the connection; no data is read until a Get method or Rounding is called.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)

        Try
            _typConnection = typConnection
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Reads row lRow of the first table. If DatasetIsEmpty reports the dataset as empty, the blank
    ''' cls_Rounding is returned unchanged. On an error, the failure is reported and the blank
    ''' record is still returned.
    ''' </summary>
    Friend Function Populate_Rounding(ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_Rounding
        Dim typRounding As New cls_Rounding

        Try
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typRounding.ID = .Item("ID")
                        typRounding.Digit = .Item("Digit")
                        typRounding.DirectionID = .Item("DirectionID")
                        typRounding.NearestValue = .Item("NearestValue")
                        ' DirectionEnum is only selected by the parameterless GetRounding, which
                        ' takes it from Param.Numfield1; the enum stays Null otherwise.
                        If .Item("DirectionEnum") IsNot Nothing Then
                            typRounding._DirectionEnum = .Item("DirectionEnum")
                        End If
                    End With
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRounding

    End Function

    ''' <summary>
    ''' Runs the update inside its own transaction. The result is True only if both the execution
    ''' and the commit succeed; otherwise the transaction is rolled back and the connector's error
    ''' is reported.
    ''' </summary>
    Friend Function UpdateRounding(ByVal typRounding As cls_Rounding) As Boolean

        UpdateRounding = False
        Try
            Dim sSQL As String = ""

            _typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_Rounding(typRounding)
            UpdateRounding = _typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Commit is only attempted after a successful execution, and its result becomes the
            ' return value.
            If UpdateRounding Then
                UpdateRounding = _typConnection.dbcConnector.CommitTransaction()
            End If
            If Not UpdateRounding Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs a single insert without a transaction and returns False on any failure.
    ''' </summary>
    Friend Function InsertRounding(ByVal typRounding As cls_Rounding) As Boolean

        InsertRounding = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_Rounding(typRounding)
            If _typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertRounding = True
            Else
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Values are concatenated as literals, and ID is left out of the column list. For Digit 4,
    ''' DirectionID 7 and NearestValue 9, the values part reads ( 4, 7, 9 ).
    ''' </summary>
    Friend Function GetSQL_Insert_Rounding(ByVal typRounding As cls_Rounding) As String
        GetSQL_Insert_Rounding = ""
        Try
            With typRounding
                GetSQL_Insert_Rounding = " INSERT INTO [Rounding] "
                GetSQL_Insert_Rounding &= " ( "
                GetSQL_Insert_Rounding &= "  [Digit] "
                GetSQL_Insert_Rounding &= ", [DirectionID] "
                GetSQL_Insert_Rounding &= ", [NearestValue] "
                GetSQL_Insert_Rounding &= " ) "
                GetSQL_Insert_Rounding &= " VALUES "
                GetSQL_Insert_Rounding &= " ( "
                GetSQL_Insert_Rounding &= "  " & .Digit
                GetSQL_Insert_Rounding &= ", " & .DirectionID
                GetSQL_Insert_Rounding &= ", " & .NearestValue
                GetSQL_Insert_Rounding &= " ) "
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Updates the row matching typRounding.ID. The ID is appended bare, so an ID of 12 gives WHERE
    ''' [ID] = 12.
    ''' </summary>
    Friend Function GetSQL_Update_Rounding(ByVal typRounding As cls_Rounding) As String
        GetSQL_Update_Rounding = ""
        Try
            With typRounding
                GetSQL_Update_Rounding = " UPDATE [Rounding] "
                GetSQL_Update_Rounding &= " SET "
                GetSQL_Update_Rounding &= "  [Digit] = " & .Digit
                GetSQL_Update_Rounding &= ", [DirectionID] = " & .DirectionID
                GetSQL_Update_Rounding &= ", [NearestValue] = " & .NearestValue
                GetSQL_Update_Rounding &= " WHERE "
                GetSQL_Update_Rounding &= " [ID] "
                GetSQL_Update_Rounding &= " = "
                GetSQL_Update_Rounding &= .ID
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same statement as GetSQL_Update_Rounding.
    ''' </summary>
    Friend Function GetSQL_Update_Rounding_NonML(ByVal typRounding As cls_Rounding) As String
        GetSQL_Update_Rounding_NonML = ""
        Try
            With typRounding
                GetSQL_Update_Rounding_NonML = " UPDATE [Rounding] "
                GetSQL_Update_Rounding_NonML &= " SET "
                GetSQL_Update_Rounding_NonML &= "  [Digit] = " & .Digit
                GetSQL_Update_Rounding_NonML &= ", [DirectionID] = " & .DirectionID
                GetSQL_Update_Rounding_NonML &= ", [NearestValue] = " & .NearestValue
                GetSQL_Update_Rounding_NonML &= " WHERE "
                GetSQL_Update_Rounding_NonML &= " [ID] "
                GetSQL_Update_Rounding_NonML &= " = "
                GetSQL_Update_Rounding_NonML &= .ID
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Friend Function GetSQL_Delete_Rounding(ByVal typRounding As cls_Rounding) As String
        GetSQL_Delete_Rounding = ""
        Try
            GetSQL_Delete_Rounding = " DELETE [Rounding] "
            GetSQL_Delete_Rounding &= " WHERE "
            GetSQL_Delete_Rounding &= " [ID] = " & typRounding.ID
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended directly after FROM, so it must carry its own keyword, for example "
    ''' WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Friend Function GetSQL_Rounding(Optional ByVal sCondition As String = "") As String
        GetSQL_Rounding = ""
        Try
            GetSQL_Rounding = " SELECT "
            GetSQL_Rounding &= "  [ID] "
            GetSQL_Rounding &= ", [Digit] "
            GetSQL_Rounding &= ", [DirectionID] "
            GetSQL_Rounding &= ", [NearestValue] "
            GetSQL_Rounding &= " FROM [Rounding] "
            GetSQL_Rounding &= sCondition

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to the string overload with a WHERE clause on ID. A missing ID gives a blank
    ''' record.
    ''' </summary>
    Friend Function GetRounding(ByVal lRoundingID As Long) As cls_Rounding
        GetRounding = New cls_Rounding
        Try
            GetRounding = GetRounding(" WHERE [ID] = " & lRoundingID)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns rules joined to their direction Param row, with the direction code in the current
    ''' language aliased as DirectionCode. The INNER JOIN drops any rule whose DirectionID has no
    ''' Param row.
    ''' </summary>
    Friend Function GetRoundingDataView() As DataView
        GetRoundingDataView = New DataView
        Try
            Dim sSQL As String = ""

            ' --- Get the data
            sSQL = " SELECT "
            sSQL &= "    R.* "
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "Dir", "Dir_ML", "DirectionCode")

            sSQL &= " FROM [Rounding] R "
            sSQL &= " INNER JOIN [Param] AS [Dir] ON R.DirectionID = Dir.ID "
            sSQL &= " LEFT JOIN [Param_ML] AS [Dir_ML] ON (Dir_ML.ParamID = Dir.ID AND LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ")"

            GetRoundingDataView = _typConnection.dbcConnector.GetDataView(sSQL)
            ' The ten placeholder rows cover digits 0 to 9 with ID 0, and SaveRounding inserts any
            ' record whose ID is not above zero.
            If GetRoundingDataView.Count < 1 Then
                'There are no rounding records in the database.  Therefore create the default records with a count of 10.
                For inc = 0 To 9
                    GetRoundingDataView.AddNew()
                    GetRoundingDataView.Item(inc)("Digit") = inc
                    GetRoundingDataView.Item(inc)("ID") = 0
                    GetRoundingDataView.Item(inc)("DirectionCode") = ""
                    GetRoundingDataView.Item(inc)("DirectionID") = 0
                    GetRoundingDataView.Item(inc)("NearestValue") = 0
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every rule that has a direction Param row, each with its DirectionEnum filled in.
    ''' The array is empty when there are no rows or the query fails.
    ''' </summary>
    Friend Function GetRounding() As cls_Rounding()
        GetRounding = New cls_Rounding() {}
        Try
            Dim sSQL As String = ""
            Dim dstDataset As DataSet
            Dim tblTable As DataTable

            ' --- Get the data
            sSQL = " SELECT "
            sSQL &= "    R.* "
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(_typConnection, "Code", "Dir", "Dir_ML", "DirectionCode")
            sSQL &= "  , Dir.Numfield1 AS [DirectionEnum]"
            sSQL &= " FROM [Rounding] R "
            sSQL &= " INNER JOIN [Param] AS [Dir] ON R.DirectionID = Dir.ID "
            sSQL &= " LEFT JOIN [Param_ML] AS [Dir_ML] ON (Dir_ML.ParamID = Dir.ID AND LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ")"

            dstDataset = _typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dstDataset
                        tblTable = dstDataset.Tables(0)

                        ' The array is sized to the row count. Each row is then filled by
                        ' Populate_Rounding, which checks the dataset again for each row index.
                        ReDim GetRounding(tblTable.Rows.Count - 1)

                        For Row = 0 To tblTable.Rows.Count - 1
                            GetRounding.SetValue(Populate_Rounding(dstDataset, Row), Row)
                        Next
                    End With
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Friend Function GetRounding(ByVal sSearchClause As String) As cls_Rounding
        GetRounding = New cls_Rounding
        Try
            Dim sSQL As String = ""
            Dim dstDataset As DataSet
            sSQL = GetSQL_Rounding(sSearchClause)
            dstDataset = _typConnection.dbcConnector.GetDataSet(sSQL)

            GetRounding = Populate_Rounding(dstDataset)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Combines one statement per record into a single newline-separated batch: records with an ID
    ''' above zero become updates and the rest become inserts. The whole batch is handed to
    ''' CompleteTransaction in one call.
    ''' </summary>
    Friend Function SaveRounding(ByRef typRounding() As cls_Rounding) As Boolean
        SaveRounding = False
        Try
            Dim sSQL As String = ""
            For Row = 0 To typRounding.Length - 1
                If typRounding(Row).ID > 0 Then
                    sSQL &= GetSQL_Update_Rounding(typRounding(Row)) & vbNewLine
                Else
                    sSQL &= GetSQL_Insert_Rounding(typRounding(Row)) & vbNewLine
                End If
            Next

            SaveRounding = clsCommonFunctions.CompleteTransaction(_typConnection, sSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the digit lookup from the parameterless GetRounding. If two rules share a Digit, the
    ''' later one overwrites the earlier.
    ''' </summary>
    Private Sub LoadRounding()

        Try
            _hstRounding = New Hashtable()
            Dim Rounding = GetRounding()

            For Row = 0 To Rounding.Length - 1
                ' Keys are strings so that they match lDigit.ToString() in Rounding.
                _hstRounding(Rounding(Row).Digit.ToString()) = Rounding(Row)
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Adjusts an amount so that its last ROUND_DIGITS characters, as formatted for currency, land
    ''' on the rule's NearestValue. The amount comes back unchanged when no rule matches the digit,
    ''' when the direction is neither Up nor Down, or when an exception is caught.
    ''' </summary>
    Public Function Rounding(decAmount As Decimal) As Decimal

        ' Presetting the result means every early exit and every caught exception returns the
        ' input amount.
        Rounding = decAmount
        Try
            Dim lDigit = 0
            Dim lDigitLen As Integer
            Dim lStrLen As Long
            Dim decDigit As Decimal
            Dim sAmount As String = ""

            If _hstRounding Is Nothing Then
                LoadRounding()
            End If

            If _typClientPreferences Is Nothing Then _typClientPreferences = New clsDefaultValueVar(_typConnection, "ROUNDING")

            sAmount = _typConnection.mlpProcessor.FormatNumber(decAmount, "Currency")
            ' Values below 1, including a missing preference that Val reads as 0, are raised to 1.
            lDigitLen = Val(_typClientPreferences.GetValue("ROUND_DIGITS", clsDefaultValueVar.EnumReturnValue.Value))
            If lDigitLen < 1 Then lDigitLen = 1
            lStrLen = sAmount.Length

            ' The last lDigitLen characters of the formatted text are read with Val. For "12.34"
            ' with one digit, this gives 4; with two digits, it gives 34.
            lDigit = Val(sAmount.Substring(lStrLen - lDigitLen))

            ' InStrRev gives the 1-based position of the culture's decimal separator, or 0 if
            ' there is none.
            decDigit = InStrRev(sAmount, Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)

            If decDigit > 0 Then
                ' The step is one unit of the last shown place. For "12.34", the length is 5 and
                ' the separator is at 3, so the step is 1/10^2 = 0.01. Without a separator, the
                ' step is 1.
                decDigit = 1 / 10 ^ (lStrLen - decDigit)

            Else
                decDigit = 1
            End If

            If Not IsNothing(_hstRounding(lDigit.ToString())) Then
                Dim typRounding = CType(_hstRounding(lDigit.ToString()), cls_Rounding)

                Select Case typRounding._DirectionEnum
                    ' For a target above the digit, the gap is added in steps. Digit 4 to target 7
                    ' adds 3 steps, so 12.34 becomes 12.37.
                    Case enumRoundingDirection.Up
                        ' Up with a target at or below the digit carries into the next place.
                        ' Digit 4 to target 2 adds (10 + 2 - 4) = 8 steps, so 12.34 becomes 12.42.
                        ' A target equal to the digit adds a full cycle of steps (10 for one
                        ' digit), so 12.34 becomes 12.44.
                        If typRounding.NearestValue <= lDigit Then
                            ' Amounts that are not positive, zero included, take the Else branch.
                            ' That branch subtracts the same offset, so -12.34 moves to -12.42,
                            ' away from zero.
                            If decAmount > 0 Then
                                Rounding = decAmount + ((CDec(10 ^ lDigitLen) + (typRounding.NearestValue - lDigit)) * decDigit)

                            Else
                                Rounding = decAmount - ((CDec(10 ^ lDigitLen) + (typRounding.NearestValue - lDigit)) * decDigit)

                            End If

                        ElseIf typRounding.NearestValue > lDigit Then
                            If decAmount > 0 Then
                                Rounding = decAmount + ((typRounding.NearestValue - lDigit) * decDigit)

                            Else
                                Rounding = decAmount - ((typRounding.NearestValue - lDigit) * decDigit)

                            End If
                        End If

                    ' For a target below the digit, the negative gap is added. Digit 4 to target 1
                    ' adds -3 steps, so 12.34 becomes 12.31.
                    Case enumRoundingDirection.Down
                        ' Down with a target at or above the digit borrows from the next place.
                        ' Digit 4 to target 9 subtracts (10 - 5) = 5 steps, so 12.34 becomes
                        ' 12.29. An equal target subtracts a full cycle of steps (10 for one digit).
                        If typRounding.NearestValue >= lDigit Then
                            If decAmount > 0 Then
                                Rounding = decAmount - ((CDec(10 ^ lDigitLen) - (typRounding.NearestValue - lDigit)) * decDigit)

                            Else
                                Rounding = decAmount + ((CDec(10 ^ lDigitLen) - (typRounding.NearestValue - lDigit)) * decDigit)

                            End If

                        ElseIf typRounding.NearestValue < lDigit Then
                            ' The offset is already negative here, so positive amounts shrink and
                            ' the Else branch makes negative amounts grow toward zero by the same
                            ' number of steps.
                            If decAmount > 0 Then
                                Rounding = decAmount + ((typRounding.NearestValue - lDigit) * decDigit)

                            Else
                                Rounding = decAmount - ((typRounding.NearestValue - lDigit) * decDigit)

                            End If
                        End If

                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class

''' <summary>
''' Maps the record to the Rounding table for the sync layer in daldeRel.
''' </summary>
<cls_Sync.Table("Rounding", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_Rounding
    Inherits cls_Sync
    ''' <summary>
    ''' ID is not synced, so each side keeps its own key.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <cls_Sync.Field(Sync:=True)>
    Public Digit As Integer
    ''' <summary>
    ''' DirectionID is synced as a reference to a Param row of the ROUNDING_DIRECTION kind.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="Param.ROUNDING_DIRECTION")>
    Public DirectionID As Long
    <cls_Sync.Field(Sync:=True)>
    Public NearestValue As Long
    ''' <summary>
    ''' Not synced and not stored. It starts as Null, and Rounding only acts on Up and Down.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public _DirectionEnum As enumRoundingDirection = enumRoundingDirection.Null
End Class
End Namespace
