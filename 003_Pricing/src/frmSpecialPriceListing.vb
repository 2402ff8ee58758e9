' Lists special prices in a grid built on the Listing base form, with this form supplying the
' filter the base queries with. On load, Initialise registers the form as the query object, hands
' over the connection's error handler and a new print object, and seeds the product, UOM and
' customer lookup boxes from saved search conditions before the base initialises. Toggling the
' active checkbox or changing a lookup's ID calls CriteriaChanged, and Generate_Where then builds
' the filter from the current control values. Errors in setup and event handlers are passed to the
' connection's error handler instead of being rethrown.
Imports AdvancedSearch
Imports ICS_Enums
Imports ICSGrid
Namespace Pricing
Public Class frmSpecialPriceListing
    Inherits Listing
    Implements iQueryGeneration


    ''' <summary>
    ''' Exposed only through PriceID.
    ''' </summary>
    Private _lPriceID As Long
    Private _typConnection As DBStructure.clsConnectionVars
    Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        ' This call is required by the Windows Form Designer.
        MyBase.New()
        ' Stored before InitializeComponent so the handlers and lookup setup below can reach the
        ' connection's handler.
        _typConnection = typConnection
        InitializeComponent()

    End Sub

    Private Sub InitialiseMenus()


        Try
            ' Both menus are keyed on the grid's ID column, so the selected row's ID identifies
            ' the special price.
            Me.dgListing.AddNewMenu("Edit", "mnuspecialprice_edit", "mnuspecialprice_edit", True, "ID", False, False, "", False)

            Me.dgListing.AddNewMenu("View", "mnuspecialprice_view", "mnuspecialprice_view", True, "ID", False, False, "", False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Only Listing mode adds the Edit and View menus, so a form opened as a listbox has neither.
    ''' </summary>
    Public Overloads Overrides Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal Value As enumFormOpeningMode)
            MyBase.Mode = Value
            If Value = enumFormOpeningMode.Listbox Then
                Me.Name = "frmSpecialPriceListbox"
                Me.Text = "Special Price"
            End If
            If Value = enumFormOpeningMode.Listing Then
                Me.Name = "frmSpecialPriceListing"
                Me.Text = "Special Price - Listing"
                InitialiseMenus()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Only controls visibility: hiding the checkbox leaves its Checked value as it is, and
    ''' Generate_Where still reads that value.
    ''' </summary>
    Public WriteOnly Property OnlyActive() As Boolean
        Set(ByVal value As Boolean)
            If value = True Then
                chkActive.Visible = False

            Else
                chkActive.Visible = True

            End If


        End Set
    End Property

    Public Property PriceID() As Long
        Get
            Return _lPriceID
        End Get
        Set(ByVal Value As Long)
            _lPriceID = Value
        End Set
    End Property



    Private Sub frmSpecialPriceListing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            Me.Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Overrides Sub Initialise()
        Try
            Dim typPrintObject As DBStructure.clsPrintObject


            typPrintObject = New DBStructure.clsPrintObject
            ' Query object, handler and print object are all assigned before MyBase.Initialise, so
            ' they are in place when the base sets up.
            MyBase.QueryObject = Me
            MyBase.CentralHandler = _typConnection.chlHandler
            MyBase.PrintObject = typPrintObject
            Me.InitialiseTextboxes()
            MyBase.Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub InitialiseTextboxes()
        Try
            With txtProduct
                .CentralHandler = _typConnection.chlHandler
                .DetailsObject = New DBStructure.clsProduct
                ' A saved condition restores the lookup: Val turns the stored text into the ID,
                ' for example "42" gives 42, and non-numeric text gives 0, which Generate_Where
                ' then ignores.
                If Not IsNothing(Me.SearchCondition("ProductID")) Then
                    .ID = Val(Me.SearchCondition("ProductID").ToString)
                    .PopulateDetails(0)
                End If

                ' Product lookups are given the principal ID for the WMS system type as their
                ' first search field value.
                .SearchField1Value = DBStructure.WMS_CommonFunction.GetIMS_PrincipalID(DBStructure.WMS_CommonFunction.e_SystemType.WMS_System, _typConnection)
            End With

            ' Unlike the product and customer boxes, no DetailsObject is assigned to the UOM box
            ' here.
            With txtUOM
                .CentralHandler = _typConnection.chlHandler
                If Not IsNothing(Me.SearchCondition("UOMID")) Then
                    .ID = Val(Me.SearchCondition("UOMID").ToString)
                    .PopulateDetails(0)
                End If
            End With

            With txtCustomer
                .CentralHandler = _typConnection.chlHandler
                .DetailsObject = New DBStructure.clsDebtor
                If Not IsNothing(Me.SearchCondition("CustomerID")) Then
                    .ID = Val(Me.SearchCondition("CustomerID").ToString)
                    .PopulateDetails(0)
                End If
            End With


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkActive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged
        Try
            Me.CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' The Active clause always comes first, so each later clause can start with AND; IDs of 0 or
    ''' less add nothing. Example: checked, product 7, no UOM, customer 12 gives " Active = 1 AND
    ''' ProductID = 7 AND CustomerID = 12".
    ''' </summary>
    Public Function Generate_Where() As String Implements iQueryGeneration.Generate_Where

        Dim strWhere As String = ""

        Try

            If chkActive.Checked Then

                strWhere = strWhere & " Active = " & 1


            Else
                ' An unchecked box filters to inactive rows rather than removing the Active
                ' filter.
                strWhere = strWhere & " Active = " & 0


            End If

            If txtProduct.ID > 0 Then
                strWhere = strWhere & " AND ProductID = " & txtProduct.ID

            End If

            If txtUOM.ID > 0 Then
                strWhere = strWhere & " AND UOMID = " & txtUOM.ID

            End If

            If txtCustomer.ID > 0 Then
                strWhere = strWhere & " AND CustomerID = " & txtCustomer.ID

            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If an exception occurs, the clauses built so far are still returned.
        Return strWhere
    End Function

    ''' <summary>
    ''' Each lookup's ID change re-runs the criteria, just like the checkbox does.
    ''' </summary>
    Private Sub txtCustomer_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomer.ID_Changed
        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed
        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    Private Sub txtUOM_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUOM.ID_Changed
        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


End Class
End Namespace
