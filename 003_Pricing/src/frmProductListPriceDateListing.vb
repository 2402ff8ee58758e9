' Lists a product's list prices in effect up to a chosen date, and returns the price and date of
' the row the user picks. The caller sets SystemType, ProductID, UOMID and EffectiveDate.
' Initialise makes the form its own QueryObject, and Generate_Where writes the filter into the
' grid's %GenerateWhere% SQL variable. Changing the product or UOM box calls CriteriaChanged so
' the listing is requeried. SelectRow copies the chosen row's EffectiveDate and ListPrice into
' fields that the matching properties return.
#Region " Imports "

Imports DBStructure
Imports CentralHandlerLibrary
Imports AdvancedSearch
Imports DevExpress.XtraGrid.Columns
Imports ICSGrid
Imports DevExpress.XtraGrid

#End Region

Namespace Pricing
Public Class frmProductListPriceDateListing
    Inherits Listing
    Implements iQueryGeneration
    Private _eSystemType As WMS_CommonFunction.e_SystemType

    Private _dteEffectiveDate As Date
    Private _decListPrice As Decimal
    Private _typConnection As clsConnectionVars


    ''' <summary>
    ''' The connection is stored before InitializeComponent, and every error handler in the form
    ''' relies on it, so it must not be Nothing.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)

        ' This call is required by the Windows Form Designer.
        _typConnection = typConnection

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub


#Region " Public Members - Properties "

    Public Overrides Property Mode As ICS_Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal value As ICS_Enums.enumFormOpeningMode)
            MyBase.Mode = value

            ' Only Listing and Listbox rename and retitle the form; any other mode keeps the
            ' current Name and Text.
            Select Case value

                Case ICS_Enums.enumFormOpeningMode.Listing

                    Me.Name = "frmProductListPriceDateListing"
                    Me.Text = "Product List Price Date - Listing"

                Case ICS_Enums.enumFormOpeningMode.Listbox

                    Me.Name = "frmProductListPriceDateListbox"
                    Me.Text = "Product List Price Date"

            End Select

        End Set
    End Property

    Public Property SystemType() As WMS_CommonFunction.e_SystemType
        Get
            Return _eSystemType
        End Get
        Set(ByVal Value As WMS_CommonFunction.e_SystemType)
            ' Sets which product lookup menu and principal filter the product box uses, so it
            ' should be set before a product is chosen.
            _eSystemType = Value
            txtProduct.MenuName = WMS_CommonFunction.GetProduct_MenuName_Listbox(Value, _typConnection)
            txtProduct.SearchField1Value = CStr(WMS_CommonFunction.GetIMS_PrincipalID(Value, _typConnection))
        End Set
    End Property

    Public Property ProductID() As Long
        Get
            Return CLng(Me.txtProduct.ID)
        End Get
        Set(ByVal Value As Long)
            Me.txtProduct.ID = Value
            ' A positive ID first calls InitialiseTextBoxes, which gives the box its handler and
            ' details object even before Load has run, and then loads the product details. Zero or
            ' a negative value only stores the ID.
            If Value > 0 Then
                InitialiseTextBoxes()
                txtProduct.PopulateDetails(0)
            End If
        End Set
    End Property

    Public Property UOMID() As Long
        Get
            Return Me.txtUOM.ID
        End Get
        Set(ByVal value As Long)
            ' Unlike ProductID, details are loaded for any value, including zero.
            Me.txtUOM.ID = value
            txtUOM.PopulateDetails(0)
        End Set
    End Property

    ''' <summary>
    ''' Sets the upper date bound used by Generate_Where. SelectRow later overwrites it with the
    ''' picked row's date.
    ''' </summary>
    Public Property EffectiveDate() As Date
        Get
            Return _dteEffectiveDate
        End Get
        Set(ByVal Value As Date)
            _dteEffectiveDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Stays zero until SelectRow reads a price from a selected row.
    ''' </summary>
    Public ReadOnly Property ListPrice() As Decimal
        Get
            Return _decListPrice
        End Get

    End Property


#End Region


    Private Sub frmProductListPriceDateListing_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            Initialise()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region " Public Members - Methods "

    Private Sub InitialiseTextBoxes()
        Try
            txtProduct.CentralHandler = _typConnection.chlHandler
            txtProduct.DetailsObject = New clsProduct()

            txtUOM.CentralHandler = _typConnection.chlHandler

            DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtProduct, True, _typConnection)
            DBStructure.clsCommonFunctions.ChangeReadonlyTextbox(txtUOM, True, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try
            InitialiseTextBoxes()

            Dim typPrintObject As New clsPrintObject()

            ' These are assigned before MyBase.Initialise runs, so base initialisation has them
            ' available.
            QueryObject = Me
            CentralHandler = _typConnection.chlHandler
            PrintObject = typPrintObject
            MyBase.Initialise()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtProduct.ID_Changed
        Try
            ' A product change requeries the listing through the base form.
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub txtUOM_ID_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles txtUOM.ID_Changed
        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Public Overrides Sub SelectRow()
        Try
            Dim dvView As DataView

            MyBase.SelectRow()

            ' Only reads the row when the base selection produced a positive ID. A null
            ' EffectiveDate becomes Nothing, which is Date.MinValue.
            If ID > 0 Then
                dvView = dgListing.DataSource
                If IsDBNull(dvView(dgListing.CurrentRowIndex)("EffectiveDate")) Then

                    _dteEffectiveDate = Nothing

                Else
                    _dteEffectiveDate = CDate(dvView(dgListing.CurrentRowIndex)("EffectiveDate"))
                End If

                ' ListPrice is read as text and converted by GetValue.
                _decListPrice = gcmlFunction.GetValue(dvView(dgListing.CurrentRowIndex)("ListPrice").ToString, 6)
                dvView = Nothing

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region " Custom Query Generation "


    Public Function Generate_Where() As String Implements ICSGrid.iQueryGeneration.Generate_Where
        Dim strRtn As String = ""
        Try
            Dim strWhere As String = ""


            'WHERE Clause
            If txtProduct.ID > 0 Then
                strWhere &= " WHERE ProductID = " & txtProduct.ID
                strWhere &= " AND UOMID = " & txtUOM.ID
                strWhere &= " AND EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(_dteEffectiveDate)
                strWhere &= " AND DiscountLevel = 0"
            End If

            ' The clause reaches the query only through this grid variable.
            Me.dgListing.SQLVariables("%GenerateWhere%") = strWhere

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try

        ' strRtn is never assigned, so the function returns an empty string.
        Return strRtn

    End Function

#End Region

End Class
End Namespace
