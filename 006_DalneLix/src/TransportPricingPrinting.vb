' Builds a customer's transport price list as a series of markup page strings and opens them in a
' print preview. Page templates and SQL text both come from one parameter table, loaded once by
' the constructor into a hashtable. Each query's placeholders are filled by SetCondition before it
' runs. SetPrintingPages runs three steps in order: the header and customer block, the general
' freight and surcharge section, and optionally the commodity section. Pagination state (the page
' array, the current page text and the vertical position iTop) is passed ByRef through the section
' builders and their helpers. Page numbers are written into the pages only after every page
' exists.
Imports System.Web
Imports Pricing
Imports DBStructure
Imports DBConnector
Imports ManageParameters
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports Mod_Common
Public Class TransportPricingPrinting
    Inherits Pricing.TransportPricingPrinting

    ''' <summary>
    ''' Maps each upper-cased CODE to its TextField4 text; it holds PRN_* markup templates and SQL_*
    ''' query texts, and a lookup of an absent code returns Nothing.
    ''' </summary>
    Private _hstPrintAndSQLFormat As New Hashtable
    ''' <summary>
    ''' Parameter ID of the "%" price calculation type; a charge whose type column equals this value
    ''' is printed as a percentage instead of a dollar amount.
    ''' </summary>
    Private _lPricingCalcType_Percentage As Long

    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Vertical budget for one page; once iTop goes above this after adding a line, the current
    ''' page is closed with the footer and a new one begins.
    ''' </summary>
    Private Const iPageHeight = 242
    ''' <summary>
    ''' Height added to iTop for each printed row or term line; the surcharge header adds 16 (four
    ''' of these) instead.
    ''' </summary>
    Private Const iLineHeight = 4
    ''' <summary>
    ''' Decimal places passed to GetValue for rates and amounts; quantities and cubic allowances
    ''' pass 0 instead.
    ''' </summary>
    Private iRoundingDecimal As Integer

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New(typConnection)
        Try

            _typConnection = typConnection
            ' Must follow the assignment of _typConnection above, because GetPrintAndSQLFormat
            ' reads its parameters and connector.
            _hstPrintAndSQLFormat = GetPrintAndSQLFormat()
            ' Val turns the parameter ID into a number; text with no leading digits gives 0.
            _lPricingCalcType_Percentage = Val(_typConnection.prmParameters.GetParamID("PRICE_CALC_TYPE", SearchParam_Types.Code, "%", SearchParam_SortByTypes.Sort_Param_Value))
            iRoundingDecimal = 4

        Catch ex As Exception
            ' Errors are reported here, not rethrown, so the object can still be created with an
            ' empty template table.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the TMS_PRICING_PRINT_SQL parameter rows into a new hashtable; an empty dataset gives
    ''' an empty table, and a query error is reported and also gives an empty table.
    ''' </summary>
    Private Function GetPrintAndSQLFormat() As Hashtable
        GetPrintAndSQLFormat = New Hashtable
        Try
            Dim ds As DataSet
            ds = _typConnection.prmParameters.GetParamDataset("TMS_PRICING_PRINT_SQL", True, True)
            With _typConnection.dbcConnector
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        For iCount As Integer = 0 To tbl.Rows.Count - 1
                            ' Keys are upper-cased, so every lookup in this class uses upper-case
                            ' codes. If two rows share a code, the later row overwrites the
                            ' earlier one.
                            GetPrintAndSQLFormat.Item(tbl.Rows(iCount).Item("CODE").ToString.ToUpper) = tbl.Rows(iCount).Item("TextField4").ToString
                        Next
                        tbl = Nothing
                End Select
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the pages for one customer and effective date, then previews them; the base
    ''' implementation runs first and its result is ignored.
    ''' </summary>
    Public Overrides Function PrintPriceList(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal bInclCommodityRates As Boolean) As Boolean
        MyBase.PrintPriceList(lCustomerID, dteEffectiveDate, bInclCommodityRates)
        Try


            CType(_typConnection.chlHandler.ApplicationObject, Form).Cursor = Cursors.WaitCursor

            Dim hstImages As New Hashtable
            Dim sPages As String()
            ' Starts with a zero-length array so each ReDim Preserve sPages(sPages.Length) in the
            ' builders grows it by exactly one page.
            sPages = New String() {}
            If SetPrintingPages(lCustomerID, dteEffectiveDate, sPages, bInclCommodityRates) Then
                If sPages.Length >= 1 Then
                    For iCount As Integer = 0 To sPages.Length - 1
                        ' Page numbers are filled here because the total is known only once all
                        ' pages exist; with 3 pages, the second gets "2" for %CurPage% and "3" for
                        ' %NumPages%.
                        sPages(iCount) = sPages(iCount).Replace("%CurPage%", iCount + 1)
                        sPages(iCount) = sPages(iCount).Replace("%NumPages%", sPages.Length)
                        ' Each finished page and the shared hstImages table go to
                        ' clsPrinting.GetPrintingImages; the same table is then handed to the
                        ' preview.
                        Call clsPrinting.GetPrintingImages(sPages(iCount), hstImages, _typConnection)
                    Next
                    With New Print_Preview.PrintPreview(False)
                        Call .PrintPreview(sPages, _typConnection.chlHandler.ApplicationObject, hstImages, Nothing)
                    End With
                    CType(_typConnection.chlHandler.ApplicationObject, Form).Cursor = Cursors.Default
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            CType(_typConnection.chlHandler.ApplicationObject, Form).Cursor = Cursors.Default
        End Try
        ' Returns True even when page building failed or an error was handled above.
        Return True
    End Function

    ''' <summary>
    ''' Fills three ByRef strings from templates: the page header (company data), the customer
    ''' block, and the first terms line. Only the first row of each query is used. If a query is
    ''' empty, its placeholders stay in the text. The result is False only when an exception is
    ''' caught; a reported query error still returns True.
    ''' </summary>
    Private Function SetPageHeaderAndFooter(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByRef sPageHeader As String, ByRef sCustomerInfo As String, ByRef sTermsAndConditions As String) As Boolean
        SetPageHeaderAndFooter = False
        Try
            sPageHeader = _hstPrintAndSQLFormat("PRN_PAGE_HEADER")
            sCustomerInfo = _hstPrintAndSQLFormat("PRN_CUSTOMER_INFO")
            sTermsAndConditions = _hstPrintAndSQLFormat("PRN_TERM_LINE_1")
            Dim sSQLStr As String
            Dim ds As DataSet
            With _typConnection.dbcConnector
                sSQLStr = _hstPrintAndSQLFormat("SQL_COMPANY_INFO")
                SetCondition(sSQLStr, lCustomerID, dteEffectiveDate)
                ds = .GetDataSet(sSQLStr)
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        ' Database values are HTML-encoded before substitution because the
                        ' templates are markup.
                        sPageHeader = sPageHeader.Replace("%COMPANY_INFORMATION%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("Company_Information").ToString))
                        sPageHeader = sPageHeader.Replace("%COMPANY_ABN%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("Company_ABN").ToString))
                        tbl = Nothing
                End Select

                sSQLStr = _hstPrintAndSQLFormat("SQL_CUSTOMER_INFO")
                SetCondition(sSQLStr, lCustomerID, dteEffectiveDate)
                ds = .GetDataSet(sSQLStr)
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        sCustomerInfo = sCustomerInfo.Replace("%CustomerName%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("CustomerName").ToString))
                        sCustomerInfo = sCustomerInfo.Replace("%CustomerCode%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("CustomerCode").ToString))
                        sCustomerInfo = sCustomerInfo.Replace("%Customer_PostalAddress%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("Customer_PostalAddress").ToString))
                        sCustomerInfo = sCustomerInfo.Replace("%Customer_OperationalAddress%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("Customer_OperationalAddress").ToString))
                        sCustomerInfo = sCustomerInfo.Replace("%Customer_ABN%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("Customer_ABN").ToString))
                        ' A non-date value, such as a database null, replaces the placeholder with
                        ' empty text so the raw token does not print; the same formatted date also
                        ' goes into the first terms line.
                        If IsDate(tbl.Rows(0).Item("CurrentAt")) Then
                            Dim sDateFormat As String = HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CType(tbl.Rows(0).Item("CurrentAt"), Date), "Medium_Date"))
                            sCustomerInfo = sCustomerInfo.Replace("%CurrentAt%", sDateFormat)
                            sTermsAndConditions = sTermsAndConditions.Replace("%CurrentAt%", sDateFormat)
                        Else
                            sCustomerInfo = sCustomerInfo.Replace("%CurrentAt%", "")
                            sTermsAndConditions = sTermsAndConditions.Replace("%CurrentAt%", "")
                        End If
                        If IsDate(tbl.Rows(0).Item("DateAccountOpened")) Then
                            sCustomerInfo = sCustomerInfo.Replace("%DateAccountOpened%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatDate(CType(tbl.Rows(0).Item("DateAccountOpened"), Date), "Medium_Date")))
                        Else
                            sCustomerInfo = sCustomerInfo.Replace("%DateAccountOpened%", "")
                        End If
                        sCustomerInfo = sCustomerInfo.Replace("%Salesperson%", HttpUtility.HtmlEncode(tbl.Rows(0).Item("SalesPerson").ToString))
                        tbl = Nothing
                End Select
            End With
            SetPageHeaderAndFooter = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the general freight pages and then the dangerous goods (DG) surcharges, the other
    ''' charges and the terms lines. Each finished page is appended to sPages. On return, iTop holds
    ''' the position on the last page.
    ''' </summary>
    Private Function SetPrintingPage(ByVal sTermAndCondition As String, ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal sPageHeader As String, ByVal sCustomerInfo As String, ByRef sPages As String(), ByRef iTop As Integer) As Boolean
        SetPrintingPage = False
        Try
            Dim sPage As String = ""
            Dim sSQLStr As String = ""
            Dim ds As DataSet
            Dim bAlternativeRow As Boolean
            Dim decDamageCalcType As Decimal = 0
            Dim sTables As String
            Dim bl_IncludeMinMaxflag As Boolean = False
            Dim decConsignmentFeeAmount As Decimal = 0
            Dim decMinimumCharges As Decimal = 0
            Dim decDamageWaiver As Decimal = 0
            Dim decNon_PODAmount As Decimal = 0
            Dim decOverLengthMinimumAmount As Decimal = 0
            Dim decOverLengthOverAmount As Decimal = 0

            ' Only the first page carries the customer block; pages started after a break begin
            ' with sPageHeader alone.
            sPage = sPageHeader & sCustomerInfo
            sPage &= _hstPrintAndSQLFormat("PRN_GENERAL_FREIGHT_HEADER")
            ' Starting at -1 keeps iTop non-zero when the freight query returns nothing. The later
            ' helpers reset sPage to the bare header when iTop is 0, so this keeps the header and
            ' customer block already in sPage.
            iTop = -1
            With _typConnection.dbcConnector
                sSQLStr = _hstPrintAndSQLFormat("SQL_FREIGHT_CHARGES")
                SetCondition(sSQLStr, lCustomerID, dteEffectiveDate)
                ds = .GetDataSet(sSQLStr)
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        ' The first page starts at 51 and so holds fewer rows. At 4 per row, 47
                        ' rows reach 239, and the 48th reaches 243, which is over 242 and closes
                        ' the page. Later pages start at 0 and hold 61 rows (244 > 242).
                        iTop = 51
                        For iCount As Integer = 0 To tbl.Rows.Count - 1
                            sPage &= _hstPrintAndSQLFormat("PRN_GENERAL_FREIGHT_LINES")

                            ' The whole page text is searched, but only the row just appended
                            ' still holds these tokens, because earlier rows were filled on
                            ' earlier passes.
                            sPage = sPage.Replace("%CHARGEZONE%", HttpUtility.HtmlEncode(tbl.Rows(iCount).Item("ChargeZone").ToString))
                            sPage = sPage.Replace("%CHARGEITEM%", HttpUtility.HtmlEncode(tbl.Rows(iCount).Item("ChargeItem").ToString))
                            sPage = sPage.Replace("%QTYFROM%", HttpUtility.HtmlEncode(GetValue(tbl.Rows(iCount).Item("QtyFrom").ToString, 0)))
                            sPage = sPage.Replace("%VALUEPERUNIT%", "$" & HttpUtility.HtmlEncode(GetValue(tbl.Rows(iCount).Item("ValuePerUnit").ToString, iRoundingDecimal)))
                            sPage = sPage.Replace("%CUBICALLOWANCE%", HttpUtility.HtmlEncode(GetValue(tbl.Rows(iCount).Item("CubicAllowance").ToString, 0)))

                            iTop += iLineHeight
                            If iTop > iPageHeight Then
                                sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                                ' The array grows by one to store the closed page. The next page
                                ' repeats the freight column header under the plain page header.
                                ReDim Preserve sPages(sPages.Length)
                                sPages(sPages.Length - 1) = sPage
                                sPage = sPageHeader
                                sPage &= _hstPrintAndSQLFormat("PRN_GENERAL_FREIGHT_HEADER")
                                iTop = 0
                            End If
                        Next iCount
                        tbl = Nothing
                    Case Else
                        'Nothing heppen
                End Select
                ' Set so the DG header is printed before the first DG row; after that it reappears
                ' only when a page break leaves iTop at 0.
                bAlternativeRow = True
                sSQLStr = _hstPrintAndSQLFormat("SQL_DG_SURCHARGE")
                SetCondition(sSQLStr, lCustomerID, dteEffectiveDate)
                ds = .GetDataSet(sSQLStr)
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False

                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        For iCount As Integer = 0 To tbl.Rows.Count - 1
                            ' At iTop 0 the page is rebuilt from the bare header, so a DG page
                            ' that follows a break holds only the page header and the DG header
                            ' before its rows.
                            If iTop = 0 Or bAlternativeRow Then
                                If iTop = 0 Then
                                    sPage = sPageHeader
                                End If

                                sPage &= _hstPrintAndSQLFormat("PRN_DG_HEADER")

                                ' The DG header counts as 16 units. If freight was empty, iTop
                                ' goes from -1 to 15.
                                iTop += 16
                                bAlternativeRow = False
                            End If
                            sPage &= _hstPrintAndSQLFormat("PRN_DG_LINES")
                            ' %Y1% receives the iTop value at which this row begins, before the
                            ' row's own height is added.
                            sPage = sPage.Replace("%Y1%", iTop)
                            sPage = sPage.Replace("%DG_CHARGEZONE%", HttpUtility.HtmlEncode(tbl.Rows(iCount).Item("ChargeZone").ToString))

                            ' Val reads the row's charge type as a number for comparison with the
                            ' percentage type ID. A match prints the amount with the "Percentage"
                            ' format and a "%" suffix; any other type prints "$" with the
                            ' "Currency" format.
                            If Val(tbl.Rows(iCount).Item("ApplyDGRateChargeType").ToString) = _lPricingCalcType_Percentage Then
                                sPage = sPage.Replace("%DG_RATE%", HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(GetValue(tbl.Rows(iCount).Item("Amount").ToString, iRoundingDecimal)), "Percentage")) & "%")
                            Else
                                sPage = sPage.Replace("%DG_RATE%", "$" & HttpUtility.HtmlEncode(_typConnection.mlpProcessor.FormatNumber(CDbl(GetValue(tbl.Rows(iCount).Item("Amount").ToString, iRoundingDecimal)), "Currency")))
                            End If
                            iTop += iLineHeight
                            If iTop > iPageHeight Then
                                sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                                ReDim Preserve sPages(sPages.Length)
                                sPages(sPages.Length - 1) = sPage
                                sPage = sPageHeader
                                iTop = 0
                            End If
                        Next iCount
                        tbl = Nothing
                    Case Else
                        'Nothing heppen
                End Select
            End With
            ' Leaves a gap of two line heights (8 units) before the other-charge lines.
            iTop += iLineHeight * 2
            ' Each call resets its outputs to 0 first, so a charge with no row or a failed query
            ' still prints, showing 0.
            Call GetOtherChargeAmount("SQL_CONSIGNMENT_FEE", "Amount", decConsignmentFeeAmount, lCustomerID, dteEffectiveDate)
            Call GetOtherChargeAmount("SQL_MINIMUM_CHARGES", "Amount", decMinimumCharges, lCustomerID, dteEffectiveDate)
            ' The damage waiver query also returns its charge type, which decides at the
            ' SetOtherCharge call below whether the waiver is shown as a percentage.
            Call GetOtherChargeAmount("SQL_DAMAGE_WAIVER", "Amount", decDamageWaiver, lCustomerID, dteEffectiveDate, "InsuranceChargeType", decDamageCalcType)
            Call GetOtherChargeAmount("SQL_NON_POD", "Amount", decNon_PODAmount, lCustomerID, dteEffectiveDate)
            ' One overlength query supplies both the minimum and the per-over amount.
            Call GetOtherChargeAmount("SQL_OVERLENGTH_SURCHARGE", "MinimumAmount", decOverLengthMinimumAmount, lCustomerID, dteEffectiveDate, "OverAmount", decOverLengthOverAmount)
            ' Charge lines are appended in this fixed order. Each call may close the page and
            ' start a new one through the shared ByRef state.
            Call SetOtherCharge("PRN_CONSIGNMENT_FEE", "%CONSIGNMENT_FEE%", decConsignmentFeeAmount, sPageHeader, sPages, iTop, sPage, False)
            Call SetOtherCharge("PRN_MINIMUM_CHARGES", "%MINIMUM_CHARGES%", decMinimumCharges, sPageHeader, sPages, iTop, sPage, False)
            Call SetOtherCharge("PRN_DAMAGE_WAIVER", "%DAMAGEWAIVER%", decDamageWaiver, sPageHeader, sPages, iTop, sPage, decDamageCalcType = _lPricingCalcType_Percentage)
            Call SetOtherCharge("PRN_NON_ONLINE_POD", "%NON-ONLINEPOD%", decNon_PODAmount, sPageHeader, sPages, iTop, sPage, False)
            Call SetOtherCharge("PRN_OVERLENGTH_MIN", "%OVERLENGTHMINIMUM%", decOverLengthMinimumAmount, sPageHeader, sPages, iTop, sPage, False)
            Call SetOtherCharge("PRN_OVERLENGTH_OVER", "%OVERLENGTHOVER%", decOverLengthOverAmount, sPageHeader, sPages, iTop, sPage, False)
            iTop += iLineHeight * 2
            ' Set the Terms and conditions
            Call SetTermsAndConditionLine(sTermAndCondition, sPageHeader, sPages, iTop, sPage)
            sTables = "PRN_TERM_LINE_"
            Dim sTerm As String
            For iCount As Integer = 2 To 15
                If IsNothing(_hstPrintAndSQLFormat(sTables & iCount)) Then Exit For
                sTerm = _hstPrintAndSQLFormat(sTables & iCount)
                Call SetTermsAndConditionLine(sTerm, sPageHeader, sPages, iTop, sPage)
            Next iCount
            ' A non-zero iTop means the current page has unstored content. When a break has just
            ' happened, iTop is 0 and the pending header-only text is dropped.
            If iTop <> 0 Then
                sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                ReDim Preserve sPages(sPages.Length)
                sPages(sPages.Length - 1) = sPage
            End If

            SetPrintingPage = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the commodity rate pages plus their own copy of the terms lines. Pages are appended
    ''' after the existing ones. An empty commodity query adds nothing and still returns True.
    ''' </summary>
    Private Function SetCommodityPrintingPage(ByVal sTermAndCondition As String, ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal sPageHeader As String, ByVal sCustomerInfo As String, ByRef sPages As String(), ByRef iTop As Integer) As Boolean
        SetCommodityPrintingPage = False
        Try
            Dim sPage As String = ""
            Dim sSQLStr As String = ""
            Dim ds As DataSet

            With _typConnection.dbcConnector
                sSQLStr = _hstPrintAndSQLFormat("SQL_COMMODITY_CHARGES")
                SetCondition(sSQLStr, lCustomerID, dteEffectiveDate)
                ds = .GetDataSet(sSQLStr)
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        ' The commodity section starts a fresh page and overwrites the incoming
                        ' iTop. The freight section has already stored its last page, so nothing
                        ' is lost.
                        sPage = sPageHeader
                        sPage &= _hstPrintAndSQLFormat("PRN_COMMODITY_HEADER")
                        iTop = 0
                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        For iCount As Integer = 0 To tbl.Rows.Count - 1
                            sPage &= _hstPrintAndSQLFormat("PRN_COMMODITY_LINES")
                            sPage = sPage.Replace("%CHARGEZONE%", HttpUtility.HtmlEncode(tbl.Rows(iCount).Item("ChargeZone").ToString))
                            sPage = sPage.Replace("%CHARGEITEM%", HttpUtility.HtmlEncode(tbl.Rows(iCount).Item("ChargeItem").ToString))
                            sPage = sPage.Replace("%QTYFROM%", HttpUtility.HtmlEncode(GetValue(tbl.Rows(iCount).Item("QtyFrom").ToString, 0)))
                            sPage = sPage.Replace("%VALUEPERUNIT%", "$" & HttpUtility.HtmlEncode(GetValue(tbl.Rows(iCount).Item("ValuePerUnit").ToString, iRoundingDecimal)))
                            iTop += iLineHeight

                            If iTop > iPageHeight Then
                                sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                                ReDim Preserve sPages(sPages.Length)
                                sPages(sPages.Length - 1) = sPage
                                sPage = sPageHeader
                                ' The column header is repeated on the next page only if more rows
                                ' follow; after the last row, the terms lines start under the bare
                                ' header.
                                If iCount < tbl.Rows.Count - 1 Then
                                    sPage &= _hstPrintAndSQLFormat("PRN_COMMODITY_HEADER")
                                End If
                                iTop = 0
                            End If
                        Next iCount
                        tbl = Nothing

                        ' Two line heights of space separate the commodity rows from the terms
                        ' lines, as in the freight section.
                        iTop += iLineHeight * 2
                        Call SetTermsAndConditionLine(sTermAndCondition, sPageHeader, sPages, iTop, sPage)
                        Dim sTerm As String
                        Dim sTables As String
                        'Print Terms 
                        sTables = "PRN_TERM_LINE_"
                        For iCount As Integer = 2 To 15
                            If IsNothing(_hstPrintAndSQLFormat(sTables & iCount)) Then Exit For
                            sTerm = _hstPrintAndSQLFormat(sTables & iCount)
                            Call SetTermsAndConditionLine(sTerm, sPageHeader, sPages, iTop, sPage)
                        Next iCount

                        ' Stores the last partly filled commodity page, by the same rule as the
                        ' freight section.
                        If iTop <> 0 Then
                            sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                            ReDim Preserve sPages(sPages.Length)
                            sPages(sPages.Length - 1) = sPage
                        End If
                    Case Else
                        'Nothing heppen
                End Select
            End With

            SetCommodityPrintingPage = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the %CUSTOMERID%, %EFFECTIVEDATE% and %LangID% tokens in a query text. Replace returns
    ''' a new string, so the template in the hashtable keeps its tokens for later calls.
    ''' </summary>
    Private Sub SetCondition(ByRef sSQL As String, ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date)
        Try
            With _typConnection.dbcConnector
                sSQL = sSQL.Replace("%CUSTOMERID%", lCustomerID)
                ' The date is written in the form returned by the connector's Date2SQL, not in the
                ' culture's default text form.
                sSQL = sSQL.Replace("%EFFECTIVEDATE%", .Date2SQL(dteEffectiveDate))
                sSQL = sSQL.Replace("%LangID%", _typConnection.chlHandler.Language.CurrentLanguageID)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a named query and reads one or two numeric fields from its first row into ByRef
    ''' amounts. Val takes the leading numeric part of the text, so a null or non-numeric value
    ''' gives 0.
    ''' </summary>
    Private Sub GetOtherChargeAmount(ByVal sSQLName As String, ByVal sFieldName As String, ByRef decAmount As Decimal, ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, Optional ByRef sFieldName2 As String = "", Optional ByRef decAmount2 As Decimal = 0)
        Try
            ' Both outputs are cleared first, so an empty result or a query error leaves 0 instead
            ' of a caller's earlier value.
            decAmount = 0
            decAmount2 = 0
            Dim sSQL As String
            Dim ds As DataSet
            With _typConnection.dbcConnector
                sSQL = _hstPrintAndSQLFormat(sSQLName)
                SetCondition(sSQL, lCustomerID, dteEffectiveDate)
                ds = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(ds)
                    Case TrueFalseErrorType.Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case TrueFalseErrorType.False
                        Dim tbl As DataTable
                        tbl = ds.Tables(0)
                        decAmount = Val(tbl.Rows(0).Item(sFieldName).ToString)
                        ' The second field is read only when a name is given; otherwise decAmount2
                        ' stays 0.
                        If sFieldName2 <> "" Then decAmount2 = Val(tbl.Rows(0).Item(sFieldName2).ToString)
                        tbl = Nothing
                End Select
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one charge template line and fills its token: an amount of 5 becomes GetValue(5, 4)
    ''' followed by "%" when bPercentage is set, and "$" followed by the value otherwise. It then
    ''' applies the same page-break rule as the row loops.
    ''' </summary>
    Private Sub SetOtherCharge(ByVal sPrintFormatCode As String, ByVal sInternalVariable As String, ByVal decAmount As Decimal, ByVal sPageHeader As String, ByRef sPages As String(), ByRef iTop As Integer, ByRef sPage As String, ByVal bPercentage As Boolean)
        Try
            ' iTop 0 means the previous line closed a page, so the new line goes under the bare
            ' page header.
            If iTop = 0 Then
                sPage = sPageHeader
            End If
            sPage &= _hstPrintAndSQLFormat(sPrintFormatCode)
            If bPercentage Then
                sPage = sPage.Replace(sInternalVariable, HttpUtility.HtmlEncode(GetValue(decAmount, iRoundingDecimal)) & "%")
            Else
                sPage = sPage.Replace(sInternalVariable, "$" & HttpUtility.HtmlEncode(GetValue(decAmount, iRoundingDecimal)))
            End If
            iTop += iLineHeight
            If iTop > iPageHeight Then
                sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                ReDim Preserve sPages(sPages.Length)
                sPages(sPages.Length - 1) = sPage
                sPage = sPageHeader
                iTop = 0
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one terms line with the shared page-break bookkeeping. A template that is absent
    ''' from the table comes back as Nothing, which VB treats as equal to "", so it is skipped
    ''' without using any height.
    ''' </summary>
    Private Sub SetTermsAndConditionLine(ByVal sLine As String, ByVal sPageHeader As String, ByRef sPages As String(), ByRef iTop As Integer, ByRef sPage As String)
        Try
            If sLine = "" Then
                Exit Sub
            End If
            If iTop = 0 Then sPage = sPageHeader
            sPage &= sLine
            iTop += iLineHeight
            If iTop > iPageHeight Then
                sPage &= _hstPrintAndSQLFormat("PRN_PAGE_FOOTER")
                ReDim Preserve sPages(sPages.Length)
                sPages(sPages.Length - 1) = sPage
                sPage = sPageHeader
                iTop = 0
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the three builders in order. The header step comes first because its outputs feed both
    ''' sections. Any step returning False stops the run with False, and PrintPriceList then
    ''' previews nothing.
    ''' </summary>
    Private Function SetPrintingPages(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByRef sPages As String(), ByVal bPrintCommodity As Boolean) As Boolean
        SetPrintingPages = False
        Try
            Dim sPageHeader As String = ""
            Dim sTermAndCondition As String = ""
            Dim sCustomerInfo As String = ""
            Dim iTop As Integer = 0
            ' sPageHeader, sCustomerInfo and sTermAndCondition are filled here, and both section
            ' builders reuse them unchanged.
            If Not SetPageHeaderAndFooter(lCustomerID, dteEffectiveDate, sPageHeader, sCustomerInfo, sTermAndCondition) Then Exit Function
            If Not SetPrintingPage(sTermAndCondition, lCustomerID, dteEffectiveDate, sPageHeader, sCustomerInfo, sPages, iTop) Then Exit Function
            If bPrintCommodity Then
                If Not SetCommodityPrintingPage(sTermAndCondition, lCustomerID, dteEffectiveDate, sPageHeader, sCustomerInfo, sPages, iTop) Then Exit Function
            End If
            SetPrintingPages = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Asks for a customer, an effective date and the commodity option in a modal dialog. The
    ''' overload runs only when the dialog's Print flag is set; otherwise the result stays at its
    ''' default, False.
    ''' </summary>
    Public Overrides Function PrintPriceList() As Boolean
        Try
            With New frmCustomerRatePrinting(_typConnection)
                .ShowDialog(_typConnection.chlHandler.ApplicationObject)

                If .Print Then
                    PrintPriceList = PrintPriceList(.CustomerID, .EffectiveDate, .IncludesCommodityRates)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
End Class
