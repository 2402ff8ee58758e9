' Stand-in for DevExpress.XtraGrid.Columns and DevExpress.Utils' display format (commercial WinForms suite, not to be had here): a grid column with its options and format, and a view's column collection.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Namespace DevExpress.Utils

    Public Enum FormatType
        None
        Numeric
        DateTime
        Custom
    End Enum

    ''' <summary>How a value is shown: FormatString is a .NET format ("n2", "dd/MM/yyyy") or a composite one ("{0:n2}").</summary>
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class FormatInfo
        Friend Event Changed As EventHandler
        Private _sFormatString As String = ""
        Private _eFormatType As FormatType

        Public Property FormatType As FormatType
            Get
                Return _eFormatType
            End Get
            Set(value As FormatType)
                _eFormatType = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return _sFormatString
            End Get
            Set(value As String)
                _sFormatString = If(value, "")
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The plain .NET format (the part after "0:" of a composite one).</summary>
        Public Function GetNetFormat() As String
            Dim sFormat As String = _sFormatString
            If sFormat.StartsWith("{0:") AndAlso sFormat.EndsWith("}") Then Return sFormat.Substring(3, sFormat.Length - 4)
            If sFormat.Contains("{0") Then Return ""
            Return sFormat
        End Function

        Public Function GetDisplayText(oValue As Object) As String
            If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return ""
            ' FormatType is not consulted here: a non-empty FormatString is applied even while
            ' FormatType is None, whereas DevExpress applies FormatString only when FormatType is
            ' not None.
            If _sFormatString = "" Then Return Convert.ToString(oValue)
            If _sFormatString.Contains("{0") Then Return String.Format(_sFormatString, oValue)
            If TypeOf oValue Is IFormattable Then Return DirectCast(oValue, IFormattable).ToString(_sFormatString, Nothing)
            Return Convert.ToString(oValue)
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    <TypeConverter(GetType(ExpandableObjectConverter))>
    Partial Public Class OptionsColumn
        Friend _colOwner As GridColumn
        Private _bAllowEdit As Boolean = True
        Private _bReadOnly, _bFixedWidth As Boolean

        Public Property AllowEdit As Boolean
            Get
                Return _bAllowEdit
            End Get
            Set(value As Boolean)
                _bAllowEdit = value : _colOwner?.OnChanged(False)
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _bReadOnly
            End Get
            Set(value As Boolean)
                _bReadOnly = value : _colOwner?.OnChanged(False)
            End Set
        End Property

        ''' <summary>The column keeps its width when the view stretches columns to the grid's width.</summary>
        Public Property FixedWidth As Boolean
            Get
                Return _bFixedWidth
            End Get
            Set(value As Boolean)
                _bFixedWidth = value : _colOwner?.OnChanged(False)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A column of a view: the data field it shows (FieldName), its caption, place, width, editor and
    ''' formats. It shows as one DataGridView column while its view is on a grid.
    ''' </summary>
    Partial Public Class GridColumn
        Inherits Component

        Friend _vwView As ColumnView
        Friend _dgcColumn As DataGridViewColumn
        Private _sFieldName As String = ""
        Private _sCaption As String = ""
        Private _iVisibleIndex As Integer = -1
        Private _iWidth As Integer = 75
        Private _riColumnEdit As RepositoryItem
        Private ReadOnly _typOptionsColumn As New OptionsColumn
        Private ReadOnly _fiDisplayFormat As New FormatInfo
        Private ReadOnly _apAppearanceCell As New AppearanceObject
        Private ReadOnly _apAppearanceHeader As New AppearanceObject

        Public Sub New()
            _typOptionsColumn._colOwner = Me
            AddHandler _fiDisplayFormat.Changed, Sub() OnChanged(False)
            AddHandler _apAppearanceCell.Changed, Sub() OnChanged(False)
            AddHandler _apAppearanceHeader.Changed, Sub() OnChanged(False)
        End Sub

        Public Property FieldName As String
            Get
                Return _sFieldName
            End Get
            Set(value As String)
                _sFieldName = If(value, "")
                OnChanged(True)
            End Set
        End Property

        Public Property Caption As String
            Get
                Return _sCaption
            End Get
            Set(value As String)
                _sCaption = If(value, "")
                OnChanged(False)
            End Set
        End Property

        Public ReadOnly Property View As ColumnView
            Get
                Return _vwView
            End Get
        End Property

        ''' <summary>Position among the visible columns; -1 when hidden.</summary>
        Public Property VisibleIndex As Integer
            Get
                Return _iVisibleIndex
            End Get
            Set(value As Integer)
                _iVisibleIndex = If(value < 0, -1, value)
                _vwView?.RenumberVisibleColumns(Me)
                OnChanged(False)
            End Set
        End Property

        Friend Sub SetVisibleIndexQuiet(iIndex As Integer)
            _iVisibleIndex = iIndex
        End Sub

        Public Property Visible As Boolean
            Get
                Return _iVisibleIndex >= 0
            End Get
            Set(value As Boolean)
                If value = Visible Then Exit Property
                VisibleIndex = If(value, If(_vwView Is Nothing, 0, _vwView.VisibleColumns.Count), -1)
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _iWidth
            End Get
            Set(value As Integer)
                _iWidth = Math.Max(value, 5)
                OnChanged(False)
            End Set
        End Property

        ''' <summary>The width the column has on screen (its Width while not shown).</summary>
        Public ReadOnly Property VisibleWidth As Integer
            Get
                If Not Visible Then Return 0
                If _dgcColumn IsNot Nothing AndAlso _dgcColumn.DataGridView IsNot Nothing Then Return _dgcColumn.Width
                Return _iWidth
            End Get
        End Property

        ''' <summary>The in-place editor (RepositoryItemCheckEdit shows check boxes).</summary>
        Public Property ColumnEdit As RepositoryItem
            Get
                Return _riColumnEdit
            End Get
            Set(value As RepositoryItem)
                If _riColumnEdit IsNot Nothing Then RemoveHandler _riColumnEdit.PropertiesChanged, AddressOf ColumnEdit_Changed
                _riColumnEdit = value
                If value IsNot Nothing Then AddHandler value.PropertiesChanged, AddressOf ColumnEdit_Changed
                OnChanged(True)
            End Set
        End Property

        Private Sub ColumnEdit_Changed(sender As Object, e As EventArgs)
            OnChanged(True)
        End Sub

        Public ReadOnly Property OptionsColumn As OptionsColumn
            Get
                Return _typOptionsColumn
            End Get
        End Property

        Public ReadOnly Property DisplayFormat As FormatInfo
            Get
                Return _fiDisplayFormat
            End Get
        End Property

        Public ReadOnly Property AppearanceCell As AppearanceObject
            Get
                Return _apAppearanceCell
            End Get
        End Property

        Public ReadOnly Property AppearanceHeader As AppearanceObject
            Get
                Return _apAppearanceHeader
            End Get
        End Property

        ''' <summary>A change to a shown column: bRebuild when its grid column must be made anew.</summary>
        Friend Sub OnChanged(bRebuild As Boolean)
            If _vwView Is Nothing Then Exit Sub
            If bRebuild OrElse _dgcColumn Is Nothing Then
                _vwView.RebuildColumn(Me)
            Else
                ApplyToGridColumn(_dgcColumn)
                _vwView.ApplyDisplayOrder()
            End If
        End Sub

        ''' <summary>Makes the grid column that shows this column (check box column for a check editor or Boolean data).</summary>
        Friend Function CreateGridColumn(tData As Type) As DataGridViewColumn
            Dim riCheck As RepositoryItemCheckEdit = TryCast(_riColumnEdit, RepositoryItemCheckEdit)
            If riCheck IsNot Nothing OrElse (_riColumnEdit Is Nothing AndAlso tData Is GetType(Boolean)) Then
                Dim dccCheck As New DataGridViewCheckBoxColumn
                If riCheck IsNot Nothing Then dccCheck.ThreeState = riCheck.AllowGrayed
                _dgcColumn = dccCheck
            Else
                Dim dtcText As New DataGridViewTextBoxColumn
                Dim riText As RepositoryItemTextEdit = TryCast(_riColumnEdit, RepositoryItemTextEdit)
                If riText IsNot Nothing AndAlso riText.MaxLength > 0 Then dtcText.MaxInputLength = riText.MaxLength
                _dgcColumn = dtcText
            End If
            _dgcColumn.Name = _sFieldName
            _dgcColumn.DataPropertyName = _sFieldName
            _dgcColumn.Tag = Me
            If _apAppearanceCell.TextOptions.HAlignment = HorzAlignment.Default AndAlso tData IsNot Nothing AndAlso
               Array.IndexOf({GetType(Decimal), GetType(Double), GetType(Single), GetType(Integer), GetType(Long), GetType(Short)}, tData) >= 0 Then
                _dgcColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            ApplyToGridColumn(_dgcColumn)
            Return _dgcColumn
        End Function

        Friend Sub ApplyToGridColumn(dgcColumn As DataGridViewColumn)
            dgcColumn.HeaderText = _sCaption
            dgcColumn.Visible = Visible
            Dim riEdit As RepositoryItem = _riColumnEdit
            dgcColumn.ReadOnly = Not _typOptionsColumn.AllowEdit OrElse _typOptionsColumn.ReadOnly OrElse (riEdit IsNot Nothing AndAlso riEdit.ReadOnly)
            Dim bAutoWidth As Boolean = _vwView IsNot Nothing AndAlso _vwView.OptionsView.ColumnAutoWidth AndAlso Not _typOptionsColumn.FixedWidth
            dgcColumn.AutoSizeMode = If(bAutoWidth, DataGridViewAutoSizeColumnMode.Fill, DataGridViewAutoSizeColumnMode.None)
            If bAutoWidth Then dgcColumn.FillWeight = _iWidth Else dgcColumn.Width = _iWidth
            Dim bSort As Boolean = _vwView Is Nothing OrElse _vwView.OptionsCustomization.AllowSort
            dgcColumn.SortMode = If(bSort, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
            dgcColumn.DefaultCellStyle.Format = _fiDisplayFormat.GetNetFormat()
            _apAppearanceCell.ApplyTo(dgcColumn.DefaultCellStyle)
            _apAppearanceHeader.ApplyTo(dgcColumn.HeaderCell.Style)
        End Sub

        ''' <summary>The value as this column shows it.</summary>
        Friend Function GetDisplayText(oValue As Object) As String
            Dim riCheck As RepositoryItemCheckEdit = TryCast(_riColumnEdit, RepositoryItemCheckEdit)
            If riCheck IsNot Nothing Then Return riCheck.GetCheckState(oValue).ToString
            Return _fiDisplayFormat.GetDisplayText(oValue)
        End Function
    End Class

    ''' <summary>The columns of a view; Item(fieldName) finds one by its field name.</summary>
    Partial Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)
        Private ReadOnly _vwView As ColumnView

        Friend Sub New(vwView As ColumnView)
            _vwView = vwView
        End Sub

        Default Public Overloads ReadOnly Property Item(sFieldName As String) As GridColumn
            Get
                Return ColumnByFieldName(sFieldName)
            End Get
        End Property

        Public Function ColumnByFieldName(sFieldName As String) As GridColumn
            Return Me.FirstOrDefault(Function(c) String.Equals(c.FieldName, sFieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Protected Overrides Sub InsertItem(iIndex As Integer, colItem As GridColumn)
            MyBase.InsertItem(iIndex, colItem)
            colItem._vwView = _vwView
            _vwView.RebuildColumn(colItem)
        End Sub

        Protected Overrides Sub RemoveItem(iIndex As Integer)
            Dim colItem As GridColumn = Me(iIndex)
            _vwView.RemoveGridColumn(colItem)
            colItem._vwView = Nothing
            MyBase.RemoveItem(iIndex)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each colColumn As GridColumn In Me
                _vwView.RemoveGridColumn(colColumn)
                colColumn._vwView = Nothing
            Next
            MyBase.ClearItems()
        End Sub
    End Class

End Namespace
