' Prints a customer price list report from choices the user makes in a dialog. The parameterless
' PrintPriceList shows the dialog and passes its customer, dates, column options and report group
' to the parameterized overload. That overload builds a placeholder table and gets the data and
' XML layout for "PRICING_CUSTOMER_RATES" from the printing module. It then fills in the user name
' and print time, strips the columns the user turned off, and sends the result to print preview.
' Every member reports errors through the shared connection's handler instead of throwing.
Imports System.Xml

Namespace Pricing
Public Class CustomerPricingPrinting

    ''' <summary>
    ''' Set once in the constructor and used by every method for date conversion, formatting, the
    ''' application window and error handling.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars

#Region "CONSTRUCTOR"

    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            _typConnection = typConnection

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

#End Region

#Region "PRINTPRICELIST"

    ''' <summary>
    ''' Returns True only after the preview has been shown. It returns the default False when no
    ''' layout comes back or an exception goes to the handler. The wait cursor is restored in
    ''' Finally on every exit path.
    ''' </summary>
    Public Overridable Function PrintPriceList(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal dteDateFrom_ForDisplay As Date, ByVal dteDateTo_ForDisplay As Date, ByVal bIncludesProductCode As Boolean, ByVal bIncludesUOM As Boolean, ByVal bIncludesPrice As Boolean, ByVal lReportGroupID As Long) As Boolean

        Dim hshParameters As Hashtable
        Dim dsData As DataSet
        Dim sReportFile As String
        Dim hshOfficeDetails As Hashtable
        Dim sPrintedOn As String
        Dim bResult As Boolean

        Try
            _typConnection.chlHandler.ApplicationObject.Cursor = Cursors.WaitCursor

            hshParameters = New Hashtable
            dsData = New DataSet
            sReportFile = ""
            hshOfficeDetails = New Hashtable
            sPrintedOn = ""
            bResult = False


            ' Keys are placeholder tokens handed to GetPrintingData, and dates are converted to
            ' the connector's SQL format first.
            hshParameters("%customerid%") = lCustomerID
            hshParameters("%date_effective%") = _typConnection.dbcConnector.Date2SQL(dteEffectiveDate)
            hshParameters("%datefrom_fordisplay%") = _typConnection.dbcConnector.Date2SQL(dteDateFrom_ForDisplay)
            hshParameters("%dateto_fordisplay%") = _typConnection.dbcConnector.Date2SQL(dteDateTo_ForDisplay)

            ' A group ID of 0 means no group filter and an empty condition. For example, 12 gives
            ' " WHERE PRG.GroupID = 12".
            If lReportGroupID = 0 Then
                hshParameters("%pricing_condition%") = ""
            Else
                hshParameters("%pricing_condition%") = " WHERE PRG.GroupID = " & lReportGroupID
            End If

            'Call the Getting printing data function
            DBStructure.clsPrinting.GetPrintingData("PRICING_CUSTOMER_RATES",
                                                    dsData,
                                                    sReportFile,
                                                    hshOfficeDetails,
                                                    _typConnection,
                                                    hshParameters,
                                                    0L
                                                    )

            'Check if the report XML data are available
            If sReportFile = "" Then Exit Function

            sPrintedOn = _typConnection.mlpProcessor.FormatDate(Now(), "DATE_AndTime")
            ' CompareMethod.Text makes the match case-insensitive, so "%username%" is replaced
            ' too. Stamping happens before the layout is parsed and trimmed.
            sReportFile = Replace(sReportFile, "%UserName%", _typConnection.chlHandler.UserName, , , CompareMethod.Text)
            sReportFile = Replace(sReportFile, "%PrintedOn%", sPrintedOn, , , CompareMethod.Text)

            'Strip out unwanted sections of the XML report based on the user chosen options
            sReportFile = GetXMLReport_RemoveFields(sReportFile, bIncludesProductCode, bIncludesUOM, bIncludesPrice)

            'Call the printing function
            Dim prpreview As New Print_Preview.PrintPreview(False)
            prpreview.PrintPreview(sReportFile, dsData, _typConnection.chlHandler.ApplicationObject, hshOfficeDetails, Nothing)
            ' Office details and data are released only after the preview call returns.
            hshOfficeDetails.Clear()
            dsData.Dispose()

            bResult = True

            Return bResult
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        Finally
            _typConnection.chlHandler.ApplicationObject.Cursor = Cursors.Default

        End Try
    End Function

#End Region

#Region "XML DATABASE"

    ''' <summary>
    ''' Removes the first node matching the XPath, if any. A missing node still returns True, and
    ''' False comes back only when an exception is reported.
    ''' </summary>
    Private Function XMLRemoveNode(ByRef xmlDoc As XmlDocument, ByVal sPath As String) As Boolean

        Dim nXMLNode As XmlNode

        Try

            nXMLNode = xmlDoc.SelectSingleNode(sPath)

            If Not IsNothing(nXMLNode) Then
                ' A node is detached through its parent. A match on the document root would have
                ' no element parent here.
                nXMLNode.ParentNode.RemoveChild(nXMLNode)
            End If

            XMLRemoveNode = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#End Region

#Region "GETXMLREPORT_REMOVEFIELDS"

    ''' <summary>
    ''' The return value is preset to the input, so a layout that fails to parse or edit is passed
    ''' on unchanged.
    ''' </summary>
    Private Function GetXMLReport_RemoveFields(ByVal sXMLReport As String, ByVal bIncludesProductCode As Boolean, ByVal bIncludesUOM As Boolean, ByVal bIncludesPrice As Boolean) As String

        Dim xmlDoc As XmlDocument

        GetXMLReport_RemoveFields = sXMLReport

        Try
            xmlDoc = New XmlDocument

            xmlDoc.InnerXml = sXMLReport

            ' Header label and body data are removed in pairs, so the column headings stay aligned
            ' with the data cells they describe.
            If Not bIncludesProductCode Then
                XMLRemoveNode(xmlDoc, "/REPORT/HEADER/LABEL[@ID='PRODUCT_CODE']")
                XMLRemoveNode(xmlDoc, "/REPORT/BODY/DATA[@ID='PRODUCT_CODE']")
            End If

            If Not bIncludesUOM Then
                XMLRemoveNode(xmlDoc, "/REPORT/HEADER/LABEL[@ID='UOM']")
                XMLRemoveNode(xmlDoc, "/REPORT/BODY/DATA[@ID='UOM']")
            End If

            If Not bIncludesPrice Then
                XMLRemoveNode(xmlDoc, "/REPORT/HEADER/LABEL[@ID='PRICE']")
                XMLRemoveNode(xmlDoc, "/REPORT/BODY/DATA[@ID='PRICE']")
            End If

            GetXMLReport_RemoveFields = xmlDoc.InnerXml

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

#End Region

    ''' <summary>
    ''' Dialog-driven entry point that collects options and delegates to the parameterized overload.
    ''' </summary>
    Public Overridable Sub PrintPriceList()

        Dim frmPrinting As frmCustomerPriceListPrinting = Nothing

        Try
            frmPrinting = New frmCustomerPriceListPrinting(_typConnection)
            frmPrinting.ShowDialog(_typConnection.chlHandler.ApplicationObject)

            ' The user cancelled the dialog, so nothing is printed and Finally still disposes the
            ' form.
            If frmPrinting.Print = False Then Exit Sub

            PrintPriceList(
                frmPrinting.CustomerID,
                frmPrinting.EffectiveDate,
                frmPrinting.FromDate,
                frmPrinting.ToDate,
                frmPrinting.chkInclProductCodeColumn.Checked,
                frmPrinting.chkInclUOMColumn.Checked,
                frmPrinting.chkInclPriceColumn.Checked,
                frmPrinting.txtReportGroup.ID
                )

            frmPrinting.Dispose()
            frmPrinting = Nothing

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        Finally
            ' Disposes the form only if an exception skipped the normal disposal. On the normal
            ' path the variable is already Nothing.
            If Not IsNothing(frmPrinting) Then frmPrinting.Dispose()

        End Try
    End Sub
End Class
End Namespace
