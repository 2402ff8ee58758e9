' Lists product costs in a grid filtered by one product and, when opened as a picker, records the
' chosen row's effective date and cost price for the caller. Initialise sets up the product box,
' registers the form itself as the grid's query generator and runs the base setup. It then hides
' the reason column according to a client preference. Changing the product notifies the base
' listing that the criteria changed, and Generate_Where then supplies the product filter through a
' grid SQL variable.
Imports DBStructure
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports ICS_DX_Controls

Namespace Pricing
Public Class frmProductCostListing
    Inherits AdvancedSearch.Listing
    Implements ICSGrid.iQueryGeneration

    Private _eSystemType As WMS_CommonFunction.e_SystemType
    Private _dteEffectiveDate As Date
    Private _decCostPrice As Decimal
    Private _typConnection As clsConnectionVars

    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnection = typConnection
        InitializeComponent()
    End Sub

    Public Overrides Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal Value As ICS_Enums.enumFormOpeningMode)
            ' Only Listing and Listbox rename the form and set its caption; any other mode keeps
            ' the current name and text.
            MyBase.Mode = Value
            Select Case Value
                Case enumFormOpeningMode.Listing
                    Me.Name = "frmProductCostListing"
                    Me.Text = "Product Cost - Listing"
                Case enumFormOpeningMode.Listbox
                    Me.Name = "frmProductCostListbox"
                    Me.Text = "Product Cost"
            End Select
        End Set
    End Property
    Public Property SystemType() As WMS_CommonFunction.e_SystemType
        Get
            Return _eSystemType
        End Get
        Set(ByVal eSystemType As WMS_CommonFunction.e_SystemType)
            _eSystemType = eSystemType
            ' The lookup's menu and first search field both come from the system type and the
            ' stored connection, so the constructor must have run first.
            txtProduct.MenuName = WMS_CommonFunction.GetProduct_MenuName_Listbox(eSystemType, _typConnection)
            txtProduct.SearchField1Value = WMS_CommonFunction.GetIMS_PrincipalID(eSystemType, _typConnection)
        End Set
    End Property

    Public Property ProductID() As Long
        Get
            Return Me.txtProduct.ID
        End Get
        Set(ByVal NewProductID As Long)
            Me.txtProduct.ID = NewProductID

            ' InitialiseTextBoxes runs first so the handler and details object exist before
            ' PopulateDetails; an ID of zero or less is stored but nothing is loaded.
            If NewProductID > 0 Then
                InitialiseTextBoxes()
                Me.txtProduct.PopulateDetails(0)
            End If
        End Set
    End Property

    Public ReadOnly Property EffectiveDate As Date
        Get
            Return _dteEffectiveDate
        End Get
    End Property

    Public ReadOnly Property CostPrice As Decimal
        Get
            Return _decCostPrice
        End Get
    End Property

    Private Sub frmProductCostListing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Me.Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseTextBoxes()
        Try
            Me.txtProduct.CentralHandler = _typConnection.chlHandler
            Me.txtProduct.DetailsObject = New clsProduct()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try
            InitialiseTextBoxes()

            Dim oPrintObject As New clsPrintObject()

            ' The form is registered as its own query object and handler before MyBase.Initialise,
            ' so the base setup already has them.
            Me.QueryObject = Me
            Me.CentralHandler = _typConnection.chlHandler
            Me.PrintObject = oPrintObject

            MyBase.Initialise()

            ' The ReasonDesc column stays visible only when the SHOW_COST_REASON preference equals
            ' the Yes value.
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_COST_REASON", _typConnection) <> clsYesNoVar.Yes(_typConnection) Then
                clsCommonFunctions.HideColumn(Me.dgListing, "ReasonDesc", _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseProduct.Click
        Try
            Me.txtProduct.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtProduct_ID_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed
        Try
            MyBase.CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub SelectRow()
        Try
            Dim dv As DataView

            MyBase.SelectRow()

            ' The values are captured only when the base selection produced a positive ID;
            ' otherwise the values from the previous selection remain.
            If Me.ID > 0 Then
                dv = CType(dgListing.DataSource, DataView)

                ' A null date becomes Nothing, which for a VB Date is Date.MinValue, so callers
                ' cannot tell it apart from an unset value.
                If IsDBNull(dv.Item(Me.dgListing.CurrentRowIndex).Item("EffectiveDate")) Then
                    _dteEffectiveDate = Nothing
                Else
                    _dteEffectiveDate = CDate(dv.Item(Me.dgListing.CurrentRowIndex).Item("EffectiveDate"))
                End If

                ' The cost is read from the row's string form through GetValue with 6 as its
                ' second argument.
                _decCostPrice = gcmlFunction.GetValue(dv.Item(Me.dgListing.CurrentRowIndex).Item("CostPrice").ToString(), 6)
                dv = Nothing
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' The returned criteria string is always empty; the filter reaches the query through the
    ''' grid's %GenerateWhere% variable instead. For example, product ID 42 gives " WHERE
    ''' ProductCost.ProductID = 42".
    ''' </summary>
    Public Function Generate_Where() As String Implements ICSGrid.iQueryGeneration.Generate_Where
        Dim str_Criteria As String = ""

        Try
            Dim strWhere As String = ""

            If Me.txtProduct.ID > 0 Then
                strWhere = " WHERE ProductCost.ProductID = " & Me.txtProduct.ID
            End If

            ' The variable is written even when strWhere is empty, so clearing the product removes
            ' the earlier filter and lists every row.
            Me.dgListing.SQLVariables("%GenerateWhere%") = strWhere
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return str_Criteria
    End Function

End Class
End Namespace
