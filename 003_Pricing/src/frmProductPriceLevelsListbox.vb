' Shows the price levels of one product and unit of measure that apply on a chosen date, as either
' a listing or a pick list depending on Mode. Changes to the product box, the unit of measure box
' and the list price date picker each call CriteriaChanged. Generate_Where builds the grid's
' filter and passes it through the "%GenerateWhere%" SQL variable, not through its return value.
' SelectRow copies the chosen row's EffectiveDate and Price into fields that callers then read
' through the EffectiveDate and Price properties. ProductPriceDetail and ProductPriceResult are
' plain field holders with no logic.
Imports CommonLibrary
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DBStructure
Imports ICSGrid
Imports AdvancedSearch
Imports AdvancedTextBox
Namespace Pricing
Partial Public Class frmProductPriceLevelsListing
	Implements iQueryGeneration

    ''' <summary>
    ''' Kept only for the getter; the setter also uses it to set up the product lookup.
    ''' </summary>
    Private _eSystemType As WMS_CommonFunction.e_SystemType
    ''' <summary>
    ''' Holds DateTime.MinValue when no date is chosen, and Generate_Where then filters on the
    ''' current time. It is written by the EffectiveDate setter, by the date picker and by
    ''' SelectRow.
    ''' </summary>
    Private _dteEffectiveDate As DateTime
	''' <summary>
	''' Stays 0 until SelectRow picks a row with a positive ID.
	''' </summary>
	Private _decPrice As Decimal
    Private _typConnection As clsConnectionVars

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()

		_typConnection = typConnection

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

	Public Overrides Property Mode() As ICS_Enums.enumFormOpeningMode
		Get
			Return MyBase.Mode
		End Get
		Set(ByVal Value As ICS_Enums.enumFormOpeningMode)
			MyBase.Mode() = Value

			' Any mode other than these two leaves Name and Text unchanged.
			Select Case Value

				Case ICS_Enums.enumFormOpeningMode.Listing

					Me.Name = "frmProductPriceLevelsListing"
					Me.Text = "Product Price Levels - Listing"

				Case ICS_Enums.enumFormOpeningMode.Listbox

					Me.Name = "frmProductPriceLevelsListbox"
					Me.Text = "Product Price Levels"

			End Select

		End Set
    End Property

    Public Property SystemType() As WMS_CommonFunction.e_SystemType
        Get
            Return _eSystemType
        End Get
        Set(ByVal value As WMS_CommonFunction.e_SystemType)
            _eSystemType = value

            'set the default System Type
            txtProduct.MenuName = WMS_CommonFunction.GetProduct_MenuName_Listbox(value, _typConnection)
            txtProduct.SearchField1Value = CStr(WMS_CommonFunction.GetIMS_PrincipalID(value, _typConnection))
        End Set
    End Property

    Public Property ProductID() As Long
        Get
            Return txtProduct.ID
        End Get
        Set(ByVal Value As Long)
            txtProduct.ID = Value
            ' A zero or negative ID is stored but loads no details. InitialiseTextBoxes runs first
            ' so the box has its handler and details object before PopulateDetails.
            If Value > 0 Then
                Call Me.InitialiseTextBoxes()
                txtProduct.PopulateDetails(0)
            End If
        End Set
    End Property

    Public Property UOMID() As Long
        Get
            Return txtUOM.ID
        End Get
        Set(ByVal Value As Long)
            txtUOM.ID = Value
            ' Unlike ProductID, details are loaded for any value, including 0.
            txtUOM.PopulateDetails(0)
        End Set
    End Property

    Public Property EffectiveDate() As DateTime
        Get
            Return _dteEffectiveDate
        End Get
        Set(ByVal Value As DateTime)
            _dteEffectiveDate = Value
            ' CStr formats with the current culture, while the date picker path uses the format
            ' string held in the box's Tag.
            txtListPriceDate.Text = CStr(Value)
        End Set
    End Property

    Public ReadOnly Property Price() As Decimal
        Get
            Return _decPrice
        End Get
    End Property

    Private Sub frmProductPriceLevelsListing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Call Me.Initialise()

            'hide columns if not required
            If clsClientPreferences.GetClientPrefDefaultID("SHOW_PRICES_INCLUDING_GST", _typConnection) <> clsYesNoVar.Yes(_typConnection) Then
                clsCommonFunctions.HideColumn(dgListing, "PriceIncGST", _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseTextBoxes()
        Try

            txtProduct.CentralHandler = _typConnection.chlHandler
            ' A new clsProduct is created on each call, and both Initialise and the ProductID
            ' setter make this call.
            txtProduct.DetailsObject = New clsProduct

            txtUOM.CentralHandler = _typConnection.chlHandler

            clsCommonFunctions.ChangeReadonlyTextbox(txtProduct, True, _typConnection)
            clsCommonFunctions.ChangeReadonlyTextbox(txtUOM, True, _typConnection)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Overrides Sub Initialise()
        Try

            Call Me.InitialiseTextBoxes()

            Dim prnObj As New clsPrintObject

            ' The form is its own query object, so the grid takes its filter from Generate_Where.
            Me.QueryObject = Me
            Me.CentralHandler = _typConnection.chlHandler
            PrintObject = prnObj
            MyBase.Initialise()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseListPrice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseListPrice.Click
        Dim frmPriceDate As frmProductListPriceDateListing

        Try
            ' With no product chosen, the button does nothing.
            If txtProduct.ID > 0 Then
                frmPriceDate = _typConnection.chlHandler.ApplicationObject.GetForm("mnuProductListPriceDate_Listbox")
                frmPriceDate.ProductID = txtProduct.ID
                ' The picker opens on the current time, filtered to the same product and unit of
                ' measure.
                frmPriceDate.EffectiveDate = Now
                frmPriceDate.UOMID = UOMID
                If frmPriceDate.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    txtListPriceDate.Text = _typConnection.mlpProcessor.FormatDate(frmPriceDate.EffectiveDate, CStr(txtListPriceDate.Tag))
                    ' The field is updated before CriteriaChanged, so a rebuilt filter uses the
                    ' newly picked date.
                    _dteEffectiveDate = frmPriceDate.EffectiveDate
                    Call CriteriaChanged()
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtProduct_ID_Changed(sender As Object, e As EventArgs) Handles txtProduct.ID_Changed
        Try
            Call CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub txtUOM_ID_Changed(sender As Object, e As EventArgs) Handles txtUOM.ID_Changed
        Try
            Call CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Public Overrides Sub SelectRow()
        Dim dvView As DataView

        Try
            MyBase.SelectRow()

            ' ID is read after MyBase.SelectRow, so a row must be selected with a positive ID
            ' before the fields change.
            If ID > 0 Then
                dvView = dgListing.DataSource

                If IsDBNull(dvView.Item(dgListing.CurrentRowIndex)("EffectiveDate")) Then
                    ' Nothing gives DateTime.MinValue, which Generate_Where reads as "no date
                    ' chosen".
                    _dteEffectiveDate = Nothing
                Else
                    _dteEffectiveDate = CDate(dvView.Item(dgListing.CurrentRowIndex)("EffectiveDate"))
                End If

                ' The price text is converted by gcmlFunction.GetValue with 6 as its second
                ' argument.
                _decPrice = gcmlFunction.GetValue(dvView.Item(dgListing.CurrentRowIndex)("Price").ToString, 6)

                dvView = Nothing
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Public Function Generate_Where() As String Implements ICSGrid.iQueryGeneration.Generate_Where
        Dim strWhere As String = ""

        Try
            Dim strSQLVariableWhere As String = ""

            ' Example: for product 12, unit 3 and date D, only rows of 12/3 are kept whose
            ' EffectiveDate equals the latest EffectiveDate of 12/3 on or before D. That keeps
            ' only one effective date's set of levels. With no product, the variable becomes empty
            ' and nothing is filtered.
            If txtProduct.ID > 0 Then
                strSQLVariableWhere &= " WHERE ProductID = " & txtProduct.ID
                ' The unit of measure is added even when its ID is 0.
                strSQLVariableWhere &= " AND UOMID = " & txtUOM.ID
                strSQLVariableWhere &= " AND EffectiveDate = ( "
                strSQLVariableWhere &= "   SELECT TOP 1 EffectiveDate "
                strSQLVariableWhere &= "   FROM [ProductPriceLevel] "
                strSQLVariableWhere &= "   WHERE ProductID = " & txtProduct.ID
                strSQLVariableWhere &= "     AND UOMID = " & txtUOM.ID
                ' With no date chosen yet, the current time is used, as the date picker does.
                Dim dteFilterDate As DateTime = _dteEffectiveDate
                If dteFilterDate = DateTime.MinValue Then dteFilterDate = Now
                strSQLVariableWhere &= "     AND EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(dteFilterDate)
                strSQLVariableWhere &= "   ORDER BY EffectiveDate DESC ) "
            End If

            ' This is assigned even when the filter is empty, so an earlier filter does not stay
            ' in place.
            dgListing.SQLVariables("%GenerateWhere%") = strSQLVariableWhere

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' strWhere is never changed, so the return value is always an empty string.
        Return strWhere
    End Function

End Class

''' <summary>
''' Input values for a price lookup, all public fields with default values.
''' </summary>
Public Class ProductPriceDetail
    Public CustomerID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public UOMID As Long
    Public PricingDate As DateTime
    Public Qty As Decimal
    Public IncoTermID As Long
    Public PackageTypeID As Long
    Public RecieverID As Long
End Class

''' <summary>
''' Result of a price lookup. Its defaults mean no price found, zero prices and an empty message.
''' </summary>
Public Class ProductPriceResult
    Public UnitPrice As Decimal = 0
    Public Message As String = ""
    Public EffectiveDate As DateTime
    Public PriceFound As Boolean = False
    Public ListPrice As Decimal = 0
    Public DiscountPerc As Decimal = 0
End Class
	
End Namespace
