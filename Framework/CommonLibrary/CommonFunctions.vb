Namespace CommonLibrary
    ''' <summary>What a typed-in value is read as (GetValue).</summary>
    Public Enum enumDataTypes
        ''' <summary>A money amount: rounded to the currency's decimals.</summary>
        CurrencyField = 1
    End Enum

    ''' <summary>
    ''' Shared helpers for numbers, dates and grids (gcmlFunction).
    ''' </summary>
    Public Class CommonFunctions

#Region "Numbers"
        ''' <summary>Rounds half away from zero to iDecimals places; -1 means the currency's decimals.</summary>
        Public Function RoundNumber(ByVal decValue As Decimal, Optional ByVal iDecimals As Integer = -1) As Decimal
            If iDecimals < 0 Then iDecimals = Globalization.NumberFormatInfo.CurrentInfo.CurrencyDecimalDigits
            Return Math.Round(decValue, Math.Min(iDecimals, 28), MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' The number in a displayed text (group separators, currency or percent sign and
        ''' brackets allowed; empty or unreadable text is 0), rounded to iDecimals places (-1: not rounded).
        ''' </summary>
        Public Function GetValue(ByVal oText As Object, Optional ByVal iDecimals As Integer = -1) As Decimal
            Dim decValue As Decimal = ParseNumber(oText)
            If iDecimals >= 0 Then decValue = RoundNumber(decValue, iDecimals)
            Return decValue
        End Function

        ''' <summary>The number in a displayed text as a money amount (rounded to the currency's decimals).</summary>
        Public Function GetValue(ByVal oText As Object, ByVal eType As enumDataTypes) As Decimal
            Return RoundNumber(ParseNumber(oText), -1)
        End Function

        ''' <summary>The number in a displayed text as the database type: Integer (rounded) or Double.</summary>
        Public Function GetValue(ByVal oText As Object, ByVal eType As DBStructure.senDBDataTypes) As Object
            Dim decValue As Decimal = ParseNumber(oText)
            If eType = DBStructure.senDBDataTypes.DB_Int Then Return CInt(RoundNumber(decValue, 0))
            Return CDbl(decValue)
        End Function

        Private Shared Function ParseNumber(ByVal oText As Object) As Decimal
            If oText Is Nothing OrElse IsDBNull(oText) Then Return 0
            If Not TypeOf oText Is String Then Return Convert.ToDecimal(oText)
            Dim typFormat As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.CurrentInfo
            ' Keeps only what a number is written with (a currency or percent sign and other text are dropped).
            Dim sText As String = New String(CStr(oText).Where(Function(c) Char.IsDigit(c) OrElse "+-()eE".IndexOf(c) >= 0 OrElse typFormat.NumberDecimalSeparator.IndexOf(c) >= 0 OrElse typFormat.NumberGroupSeparator.IndexOf(c) >= 0 OrElse typFormat.NegativeSign.IndexOf(c) >= 0).ToArray)
            If sText = "" Then Return 0
            Dim decValue As Decimal
            If Decimal.TryParse(sText, Globalization.NumberStyles.Number Or Globalization.NumberStyles.AllowParentheses Or Globalization.NumberStyles.AllowExponent, typFormat, decValue) Then Return decValue
            Return 0
        End Function

        ''' <summary>A money amount with at least iMinDecimals and at most iMaxDecimals decimals (currency sign, group separators).</summary>
        Public Function FormatCurrency(ByVal decValue As Decimal, ByVal iMinDecimals As Integer, ByVal iMaxDecimals As Integer) As String
            Return If(decValue < 0, "-", "") & Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol & NumberText(Math.Abs(decValue), iMinDecimals, iMaxDecimals)
        End Function

        ''' <summary>A quantity: a whole number with iWholeDecimals decimals, any other with iMinDecimals to iMaxDecimals.</summary>
        Public Function FormatQuantity(ByVal decValue As Decimal, ByVal iWholeDecimals As Integer, ByVal iMinDecimals As Integer, ByVal iMaxDecimals As Integer) As String
            Dim decRounded As Decimal = RoundNumber(decValue, Math.Max(iMaxDecimals, 0))
            If decRounded = Math.Truncate(decRounded) Then Return NumberText(decRounded, iWholeDecimals, iWholeDecimals)
            Return NumberText(decRounded, iMinDecimals, iMaxDecimals)
        End Function

        ''' <summary>A number with group separators and iMinDecimals to iMaxDecimals decimals.</summary>
        Private Function NumberText(ByVal decValue As Decimal, ByVal iMinDecimals As Integer, ByVal iMaxDecimals As Integer) As String
            iMaxDecimals = Math.Max(iMaxDecimals, 0)
            iMinDecimals = Math.Max(Math.Min(iMinDecimals, iMaxDecimals), 0)
            Dim sFormat As String = "#,##0" & If(iMaxDecimals > 0, "." & New String("0"c, iMinDecimals) & New String("#"c, iMaxDecimals - iMinDecimals), "")
            Return RoundNumber(decValue, iMaxDecimals).ToString(sFormat)
        End Function
#End Region

#Region "Dates"
        ''' <summary>Whether a date is set: not empty and within the range the database stores (from 1753).</summary>
        Public Function ValidDate(ByVal dteValue As Date) As Boolean
            Return dteValue.Year >= 1753
        End Function

        ''' <summary>The date chosen in a date box (no time part); an empty date when its check box is cleared.</summary>
        Public Function GetCalendarDate(ByVal dtpDate As ICS_DX_Controls.ICS_DX_DateEdit) As Date
            If dtpDate.ShowCheckBox AndAlso Not dtpDate.Checked Then Return Nothing
            Return dtpDate.Value.Date
        End Function

        ''' <summary>Shows a date in a date box; an empty date clears its check box.</summary>
        Public Sub SetCalendarDate(ByVal dtpDate As ICS_DX_Controls.ICS_DX_DateEdit, ByVal dteValue As Date)
            If ValidDate(dteValue) Then
                dtpDate.Value = dteValue
                dtpDate.Checked = True
            ElseIf dtpDate.ShowCheckBox Then
                dtpDate.Checked = False
            End If
        End Sub
#End Region

#Region "Datasets"
        Private Shared Function DefaultOf(ByVal typType As Type) As Object
            If typType Is GetType(String) Then Return ""
            If typType Is GetType(Boolean) Then Return False
            If typType Is GetType(Date) Then Return DBNull.Value
            If typType.IsValueType Then Return Convert.ChangeType(0, typType)
            Return DBNull.Value
        End Function

        Private Shared Function TablesOf(ByVal dstData As DataSet, ByVal sTableName As String) As IEnumerable(Of DataTable)
            If dstData Is Nothing Then Return New DataTable() {}
            If sTableName = "" Then Return dstData.Tables.Cast(Of DataTable)()
            Return dstData.Tables.Cast(Of DataTable).Where(Function(t) String.Equals(t.TableName, sTableName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Gives each column of the table (all tables for "") a default value (0, "", False), so rows added later hold no nulls.</summary>
        Public Sub SetDefault(ByVal dstData As DataSet, ByVal sTableName As String)
            For Each dtbTable As DataTable In TablesOf(dstData, sTableName)
                For Each dclColumn As DataColumn In dtbTable.Columns
                    If Not dclColumn.AutoIncrement AndAlso (dclColumn.DefaultValue Is Nothing OrElse IsDBNull(dclColumn.DefaultValue)) Then dclColumn.DefaultValue = DefaultOf(dclColumn.DataType)
                Next
            Next
        End Sub

        ''' <summary>As SetDefault, and replaces the nulls in the rows already there by those defaults.</summary>
        Public Sub MakeDefault(ByVal dstData As DataSet, ByVal sTableName As String)
            SetDefault(dstData, sTableName)
            For Each dtbTable As DataTable In TablesOf(dstData, sTableName)
                For Each dclColumn As DataColumn In dtbTable.Columns
                    If IsDBNull(dclColumn.DefaultValue) Then Continue For
                    Dim bReadOnly As Boolean = dclColumn.ReadOnly
                    dclColumn.ReadOnly = False
                    For Each dtrRow As DataRow In dtbTable.Rows
                        If dtrRow.RowState <> DataRowState.Deleted AndAlso IsDBNull(dtrRow(dclColumn)) Then
                            Dim bUnchanged As Boolean = dtrRow.RowState = DataRowState.Unchanged
                            dtrRow(dclColumn) = dclColumn.DefaultValue
                            If bUnchanged Then dtrRow.AcceptChanges()
                        End If
                    Next
                    dclColumn.ReadOnly = bReadOnly
                Next
            Next
        End Sub
#End Region

#Region "Grids"
        ''' <summary>Sets up a grid column: the data column it shows, its header, width (0, the default, hides it), alignment and the text shown for nulls.</summary>
        Public Sub SetGridCol(ByVal colStyle As DataGridColumnStyle, ByVal sMappingName As String, Optional ByVal sHeaderText As String = "", Optional ByVal iWidth As Integer = 0, Optional ByVal eAlignment As HorizontalAlignment = HorizontalAlignment.Left, Optional ByVal sNullText As String = "", Optional ByVal iTableStyle As Integer = 1)
            colStyle.MappingName = sMappingName
            colStyle.HeaderText = sHeaderText
            colStyle.Width = iWidth
            colStyle.Alignment = eAlignment
            colStyle.NullText = sNullText
        End Sub

        ''' <summary>As SetGridCol, and adds the column to table style number iTableStyle (1 = the first; created when missing) of the grid.</summary>
        Public Sub SetGridCol(ByVal colStyle As DataGridColumnStyle, ByVal sMappingName As String, ByVal sHeaderText As String, ByVal iWidth As Integer, ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal eAlignment As HorizontalAlignment, Optional ByVal sNullText As String = "", Optional ByVal iTableStyle As Integer = 1)
            SetGridCol(colStyle, sMappingName, sHeaderText, iWidth, eAlignment, sNullText, iTableStyle)
            While grdGrid.TableStyles.Count < Math.Max(iTableStyle, 1)
                Dim tsNew As New DataGridTableStyle
                Dim dvRows As DataView = grdGrid.DataRows
                If dvRows IsNot Nothing Then tsNew.MappingName = dvRows.Table.TableName
                grdGrid.TableStyles.Add(tsNew)
            End While
            grdGrid.TableStyles(Math.Max(iTableStyle, 1) - 1).GridColumnStyles.Add(colStyle)
            grdGrid.ReApplyGridColumnStyles()
        End Sub

        ''' <summary>Widens column iColumn (a ColIndex) so the visible columns fill the grid's width, but not below iMinWidth.</summary>
        Public Sub ResizeGrid(ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal iColumn As Integer, Optional ByVal iMinWidth As Integer = 0)
            If iColumn < 0 Then Return
            Dim sColumn As String = Nothing
            Dim tsStyle As DataGridTableStyle = Nothing
            Dim dvRows As DataView = grdGrid.DataRows
            If grdGrid.TableStyles.Count > 0 Then
                tsStyle = grdGrid.TableStyles.FirstOrDefault(Function(ts) dvRows IsNot Nothing AndAlso String.Equals(ts.MappingName, dvRows.Table.TableName, StringComparison.OrdinalIgnoreCase))
                If tsStyle Is Nothing Then tsStyle = grdGrid.TableStyles(0)
                If iColumn >= tsStyle.GridColumnStyles.Count Then Return
                sColumn = tsStyle.GridColumnStyles(iColumn).MappingName
            ElseIf dvRows IsNot Nothing AndAlso iColumn < dvRows.Table.Columns.Count Then
                sColumn = dvRows.Table.Columns(iColumn).ColumnName
            End If
            If sColumn Is Nothing OrElse grdGrid.View.Columns(sColumn) Is Nothing Then Return
            Dim iOthers As Integer = 0
            For Each colGrid As DevExpress.XtraGrid.Columns.GridColumn In grdGrid.View.Columns
                If colGrid.Visible AndAlso Not String.Equals(colGrid.FieldName, sColumn, StringComparison.OrdinalIgnoreCase) Then iOthers += colGrid.Width
            Next
            Dim iWidth As Integer = Math.Max(iMinWidth, grdGrid.ClientSize.Width - iOthers - SystemInformation.VerticalScrollBarWidth - If(grdGrid.RowHeadersVisible, grdGrid.RowHeadersWidth, 0))
            grdGrid.View.Columns(sColumn).Width = iWidth
            If tsStyle IsNot Nothing Then tsStyle.GridColumnStyles(iColumn).Width = iWidth
        End Sub
#End Region

#Region "Screen"
        ''' <summary>Whether the key opens a look-up list (F4, or Alt+Down).</summary>
        Public Function IsBrowseKeyPressed(ByVal e As KeyEventArgs) As Boolean
            Return (e.KeyCode = Keys.F4 AndAlso Not e.Alt) OrElse (e.KeyCode = Keys.Down AndAlso e.Alt)
        End Function

        ''' <summary>Asks for a file to save to (starting at sDefaultFileName, offering sFilter); False when cancelled.</summary>
        Public Function GetSaveAsFilename(ByVal dlgSave As SaveFileDialog, ByRef sFileName As String, ByVal sDefaultFileName As String, ByVal sFilter As String) As Boolean
            dlgSave.FileName = sDefaultFileName
            dlgSave.Filter = sFilter
            dlgSave.OverwritePrompt = True
            If dlgSave.ShowDialog <> DialogResult.OK Then Return False
            sFileName = dlgSave.FileName
            Return True
        End Function

        ''' <summary>A colour from its name ("Beige"), HTML code ("#F5F5DC") or ARGB number.</summary>
        Public Function GetColour(ByVal sColour As String) As Color
            sColour = If(sColour, "").Trim
            If sColour = "" Then Return Color.Empty
            If IsNumeric(sColour) Then Return Color.FromArgb(CInt(Val(sColour)))
            Return ColorTranslator.FromHtml(sColour)
        End Function
#End Region

    End Class
End Namespace
