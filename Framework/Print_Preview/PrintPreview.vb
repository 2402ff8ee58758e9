Imports System.Drawing.Printing
Imports System.Xml

Namespace Print_Preview
    ''' <summary>Margins (mm) of the printed pages.</summary>
    Public Class PrintingMargin
        ''' <summary>
        ''' The margins are shared by every instance. DrawPage offsets each block by Left and starts
        ''' stacking at Top, and LayoutReport takes Top and Bottom off the page height.
        ''' </summary>
        Public Shared Property Left As Integer = 10
        Public Shared Property Right As Integer = 10
        Public Shared Property Top As Integer = 10
        Public Shared Property Bottom As Integer = 10
    End Class

    ''' <summary>
    ''' Shows, prints or saves as PDF pages written in the module's page markup (units: mm):
    ''' a page is a series of blocks &lt;NAME HEIGHT=".."&gt; stacked from the top; in a block
    ''' &lt;LABEL X Y WIDTH HEIGHT ALIGN FONT-NAME FONT-SIZE FONT-BOLD FONT-ITALIC FONT-UNDERLINE COLOR&gt;text&lt;/LABEL&gt;,
    ''' &lt;LINE X1 Y1 X2 Y2/&gt; and &lt;IMAGE X Y WIDTH HEIGHT IMAGE/&gt; (IMAGE: key of the image list) are placed
    ''' relative to the block. A report (&lt;REPORT&gt;&lt;HEADER&gt; &lt;BODY&gt; &lt;FOOTER&gt;) is laid out into such
    ''' pages from its data: the body once per row, &lt;DATA FIELD=".." FORMAT=".."&gt; showing the row's value.
    ''' The page size is A4 (portrait, or landscape with bLandscape).
    ''' </summary>
    Public Class PrintPreview
        ''' <summary>
        ''' Chooses the page size (PageSizeMm), the printer orientation, the preview window width
        ''' and the usable report height.
        ''' </summary>
        Private ReadOnly _bLandscape As Boolean
        ''' <summary>
        ''' The page markup currently shown or rendered. Each entry point sets it before RenderPage
        ''' or OnPrintPage index into it.
        ''' </summary>
        Private _sPages As String() = {}
        ''' <summary>
        ''' Key to Image for IMAGE items. The entry points replace Nothing with an empty table, so
        ''' lookups never meet a null table.
        ''' </summary>
        Private _hshImages As Hashtable
        ''' <summary>
        ''' The next page OnPrintPage draws. It is reset to 0 by BeginPrint, so a second print from
        ''' the same preview starts again at page one.
        ''' </summary>
        Private _iPage As Integer

        Public Sub New(ByVal bLandscape As Boolean)
            _bLandscape = bLandscape
        End Sub

#Region " Entry points "
        ''' <summary>Shows the pages in a preview window, from which they can be printed or saved as PDF.</summary>
        Public Sub PrintPreview(ByVal sPages As String(), ByVal oOwner As Object, ByVal hshImages As Hashtable, ByVal oOptions As Object)
            ' The fields are set first because RenderPage and the Print and PDF buttons read them
            ' rather than the arguments.
            _sPages = sPages
            _hshImages = If(hshImages, New Hashtable)
            ' The window is 1180 px wide for landscape or 880 px for portrait, and at most 900 px
            ' high, each capped to the screen's working area.
            Dim rcScreen As Rectangle = Screen.PrimaryScreen.WorkingArea
            Using frmPreview As New Form With {.Text = "Print Preview", .StartPosition = FormStartPosition.CenterScreen, .ShowInTaskbar = False,
                                               .Size = New Size(Math.Min(If(_bLandscape, 1180, 880), rcScreen.Width), Math.Min(900, rcScreen.Height))}
                Dim pnlPages As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.Gray,
                                                          .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
                ' Each page is rendered once at 96 dpi. For A4 portrait that is 210/25.4*96 = 794
                ' by 297/25.4*96 = 1123 pixels.
                For iPage As Integer = 0 To sPages.Length - 1
                    pnlPages.Controls.Add(New PictureBox With {.Image = RenderPage(iPage, 96), .SizeMode = PictureBoxSizeMode.AutoSize, .Margin = New Padding(20, 10, 20, 10)})
                Next
                Dim tsTools As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden}
                ' Printing reuses the pages held in _sPages, so it prints exactly what the preview
                ' shows.
                tsTools.Items.Add("Print", Nothing, Sub() PrintPages(frmPreview))
                tsTools.Items.Add("Save as PDF", Nothing, Sub()
                                                               Using dlgSave As New SaveFileDialog With {.Filter = "PDF file (*.pdf)|*.pdf", .FileName = "Report.pdf"}
                                                                   ' PrintToPDF reassigns _sPages and _hshImages to the
                                                                   ' same values, so the preview and a later Print keep
                                                                   ' working after a save.
                                                                   If dlgSave.ShowDialog(frmPreview) = DialogResult.OK Then PrintToPDF(dlgSave.FileName, _sPages, oOwner, _hshImages, oOptions)
                                                               End Using
                                                           End Sub)
                tsTools.Items.Add("Close", Nothing, Sub() frmPreview.Close())
                tsTools.Items.Add(New ToolStripLabel(sPages.Length & " page(s)") With {.Alignment = ToolStripItemAlignment.Right})
                frmPreview.Controls.Add(pnlPages)
                frmPreview.Controls.Add(tsTools)
                ' The call is modal and returns once the window is closed. If oOwner is not an
                ' IWin32Window, the cast gives Nothing and the window has no owner.
                frmPreview.ShowDialog(TryCast(oOwner, IWin32Window))
                ' The page bitmaps were made by RenderPage for this window. They are disposed here
                ' after it closes, while the form and its controls are released by the Using.
                For Each picPage As PictureBox In pnlPages.Controls
                    picPage.Image.Dispose()
                Next
            End Using
        End Sub

        ''' <summary>Lays the report out over the rows of dsData (first table), %Key% texts taken from hshValues, and shows it.</summary>
        Public Sub PrintPreview(ByVal sReport As String, ByVal dsData As DataSet, ByVal oOwner As Object, ByVal hshValues As Hashtable, ByVal oOptions As Object)
            ' The report is laid out first and then shown with an empty image table, so any IMAGE
            ' item in a report finds no image and draws nothing.
            PrintPreview(LayoutReport(sReport, dsData, If(hshValues, New Hashtable)), oOwner, New Hashtable, oOptions)
        End Sub

        ''' <summary>Writes the pages to a PDF file (each page drawn as an image).</summary>
        Public Sub PrintToPDF(ByVal sFileName As String, ByVal sPages As String(), ByVal oOwner As Object, ByVal hshImages As Hashtable, ByVal oOptions As Object)
            ' These fields are set because RenderPage reads the pages and images from the fields,
            ' not from the arguments.
            _sPages = sPages
            _hshImages = If(hshImages, New Hashtable)
            ' At 150 dpi an A4 portrait page becomes 1240 by 1754 pixels.
            Const dDpi As Double = 150
            Dim lstJpegs As New List(Of Byte())
            For iPage As Integer = 0 To sPages.Length - 1
                Using bmpPage As Bitmap = RenderPage(iPage, dDpi)
                    Using msJpeg As New IO.MemoryStream
                        ' The JPEG bytes are embedded unchanged in the PDF as DCTDecode image
                        ' streams.
                        bmpPage.Save(msJpeg, Imaging.ImageFormat.Jpeg)
                        lstJpegs.Add(msJpeg.ToArray())
                    End Using
                End Using
            Next
            ' WritePdf recomputes the pixel size from the same page size and dpi, so the /Width
            ' and /Height it writes match these bitmaps.
            WritePdf(sFileName, lstJpegs, PageSizeMm(), dDpi)
        End Sub
#End Region

#Region " Printing "
        Private Function PageSizeMm() As SizeF
            ' A4 in millimetres, with width and height swapped for landscape.
            Return If(_bLandscape, New SizeF(297, 210), New SizeF(210, 297))
        End Function

        ''' <summary>Page iPage drawn on a white A4 bitmap at dDpi.</summary>
        Private Function RenderPage(ByVal iPage As Integer, ByVal dDpi As Double) As Bitmap
            Dim szPage As SizeF = PageSizeMm()
            ' Pixels = mm / 25.4 * dpi. For example, 210 mm at 150 dpi is 1240.2, which rounds to
            ' 1240.
            Dim bmpPage As New Bitmap(CInt(szPage.Width / 25.4 * dDpi), CInt(szPage.Height / 25.4 * dDpi))
            ' Setting the resolution makes the bitmap's Graphics use dDpi. Fonts sized in points
            ' therefore scale with the dpi, just as positions do through sngScale.
            bmpPage.SetResolution(CSng(dDpi), CSng(dDpi))
            Using grPage As Graphics = Graphics.FromImage(bmpPage)
                grPage.Clear(Color.White)
                ' Items are placed in pixels at dDpi/25.4 pixels per mm, which is about 3.78 at 96
                ' dpi.
                grPage.PageUnit = GraphicsUnit.Pixel
                DrawPage(grPage, _sPages(iPage), CSng(dDpi / 25.4))
            End Using
            Return bmpPage
        End Function

        ''' <summary>Sends the pages to a printer the user picks.</summary>
        Private Sub PrintPages(ByVal frmOwner As Form)
            Using pdDocument As New PrintDocument
                pdDocument.DefaultPageSettings.Landscape = _bLandscape
                ' The BeginPrint handler runs once per print job, before the first PrintPage.
                AddHandler pdDocument.BeginPrint, Sub() _iPage = 0
                AddHandler pdDocument.PrintPage, AddressOf OnPrintPage
                Try
                    Using dlgPrint As New PrintDialog With {.Document = pdDocument, .UseEXDialog = True}
                        ' Nothing is printed unless the user confirms the dialog.
                        If dlgPrint.ShowDialog(frmOwner) = DialogResult.OK Then pdDocument.Print()
                    End Using
                Catch ex As Exception
                    ' No printer installed, or the printer failed.
                    MessageBox.Show(frmOwner, ex.Message, "Print", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Try
            End Using
        End Sub

        Private Sub OnPrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
            ' Guards the index in case PrintPage is raised with no page left.
            If _iPage < _sPages.Length Then
                ' Units of 1/100 inch; the printer's own hard margin is already applied to the graphics origin.
                e.Graphics.PageUnit = GraphicsUnit.Display
                ' Shifting back by the hard margins (also in 1/100 inch) puts 0,0 at the paper's
                ' corner. PrintingMargin is then measured from the edge, as it is on screen and in
                ' the PDF.
                e.Graphics.TranslateTransform(-e.PageSettings.HardMarginX, -e.PageSettings.HardMarginY)
                ' 100/25.4 gives about 3.94 display units per mm.
                DrawPage(e.Graphics, _sPages(_iPage), 100 / 25.4F)
            End If
            _iPage += 1
            ' The check runs after the increment. With 3 pages, calls draw _iPage 0, 1 and 2, and
            ' after the third 3 < 3 ends the job.
            e.HasMorePages = _iPage < _sPages.Length
        End Sub

        ''' <summary>Draws one page of markup (sngScale: drawing units per mm); blocks are stacked from the top margin.</summary>
        Private Sub DrawPage(ByVal grPage As Graphics, ByVal sPage As String, ByVal sngScale As Single)
            Dim xdPage As New XmlDocument
            ' Wrapping the page in PAGE turns a series of blocks into one XML document. LoadXml
            ' throws if the markup is not well formed, for example with an unescaped & in a label.
            xdPage.LoadXml("<PAGE>" & sPage & "</PAGE>")
            ' The running top, in mm from the paper's top edge.
            Dim sngTop As Single = PrintingMargin.Top
            For Each xnBlock As XmlNode In xdPage.DocumentElement.ChildNodes
                If Not TypeOf xnBlock Is XmlElement Then Continue For
                ' An item placed directly in the page is drawn at the current top without moving
                ' it. A block moves the top down by its HEIGHT. With Top 10, a header of HEIGHT 30
                ' and bodies of 8, the header sits at 10 mm, the first body at 40 and the next at
                ' 48.
                If IsItem(xnBlock.Name) Then
                    DrawItem(grPage, CType(xnBlock, XmlElement), PrintingMargin.Left, sngTop, sngScale)
                Else
                    For Each xnItem As XmlNode In xnBlock.ChildNodes
                        If TypeOf xnItem Is XmlElement Then DrawItem(grPage, CType(xnItem, XmlElement), PrintingMargin.Left, sngTop, sngScale)
                    Next
                    ' A block without a HEIGHT adds Val("") = 0, so the next block overlaps it.
                    sngTop += Number(xnBlock, "HEIGHT")
                End If
            Next
        End Sub

        Private Shared Function IsItem(ByVal sName As String) As Boolean
            ' DATA is drawn like LABEL, showing the text LayoutReport filled in.
            Return sName = "LABEL" OrElse sName = "LINE" OrElse sName = "IMAGE" OrElse sName = "DATA"
        End Function

        Private Sub DrawItem(ByVal grPage As Graphics, ByVal xeItem As XmlElement, ByVal sngLeft As Single, ByVal sngTop As Single, ByVal sngScale As Single)
            ' Positions are mm from the page's corner, drawn in the page's units.
            Dim fnX As Func(Of String, Single) = Function(sName) (sngLeft + Number(xeItem, sName)) * sngScale
            Dim fnY As Func(Of String, Single) = Function(sName) (sngTop + Number(xeItem, sName)) * sngScale
            Dim rcItem As New RectangleF(fnX("X"), fnY("Y"), Number(xeItem, "WIDTH") * sngScale, Number(xeItem, "HEIGHT") * sngScale)
            Select Case xeItem.Name
                Case "LINE"
                    ' The pen is 0.2 mm wide, converted to page units.
                    Using penLine As New Pen(ItemColor(xeItem), 0.2F * sngScale)
                        grPage.DrawLine(penLine, fnX("X1"), fnY("Y1"), fnX("X2"), fnY("Y2"))
                    End Using
                Case "IMAGE"
                    Dim sImage As String = Attribute(xeItem, "IMAGE")
                    ' The image is found by the IMAGE attribute, else by NAME. A missing key or a
                    ' value that is not an Image draws nothing.
                    Dim imgItem As Image = TryCast(_hshImages(If(sImage = "", Attribute(xeItem, "NAME"), sImage)), Image)
                    If imgItem IsNot Nothing Then grPage.DrawImage(imgItem, rcItem)
                Case "LABEL", "DATA"
                    ' Each style attribute counts only when its value is TRUE in any case, and the
                    ' styles set combine.
                    Dim eStyle As FontStyle = If(Flag(xeItem, "FONT-BOLD"), FontStyle.Bold, FontStyle.Regular) Or If(Flag(xeItem, "FONT-ITALIC"), FontStyle.Italic, FontStyle.Regular) Or
                                              If(Flag(xeItem, "FONT-UNDERLINE"), FontStyle.Underline, FontStyle.Regular)
                    Dim sFont As String = Attribute(xeItem, "FONT-NAME")
                    Dim sngSize As Single = Number(xeItem, "FONT-SIZE")
                    ' The font defaults to Arial at 8 points. Because the size is in points it
                    ' follows the Graphics' resolution, not sngScale.
                    Using fntItem As New Font(If(sFont = "", "Arial", sFont), If(sngSize > 0, sngSize, 8), eStyle, GraphicsUnit.Point)
                        Using brItem As New SolidBrush(ItemColor(xeItem))
                            ' Text is centred vertically in its box, and text too long for the box
                            ' is cut with an ellipsis.
                            Dim sfAlign As New StringFormat With {.LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
                            ' CENTER or CENTRE centres the text and RIGHT right-aligns it. Any
                            ' other value, or none, aligns it left.
                            Select Case Attribute(xeItem, "ALIGN").ToUpperInvariant()
                                Case "CENTER", "CENTRE" : sfAlign.Alignment = StringAlignment.Center
                                Case "RIGHT" : sfAlign.Alignment = StringAlignment.Far
                                Case Else : sfAlign.Alignment = StringAlignment.Near
                            End Select
                            grPage.DrawString(xeItem.InnerText, fntItem, brItem, rcItem, sfAlign)
                        End Using
                    End Using
            End Select
        End Sub

        ''' <summary>An attribute, whatever the case of its name.</summary>
        Private Shared Function Attribute(ByVal xnItem As XmlNode, ByVal sName As String) As String
            ' Names are compared ordinally, ignoring case. The first match wins, and a missing
            ' attribute gives "".
            For Each xaItem As XmlAttribute In xnItem.Attributes
                If String.Equals(xaItem.Name, sName, StringComparison.OrdinalIgnoreCase) Then Return xaItem.Value
            Next
            Return ""
        End Function

        Private Shared Function Number(ByVal xnItem As XmlNode, ByVal sName As String) As Single
            ' Val reads the leading number with "." as the decimal point whatever the culture, so
            ' "12.5mm" gives 12.5 and a missing or non-numeric value gives 0.
            Return CSng(Val(Attribute(xnItem, sName)))
        End Function

        Private Shared Function Flag(ByVal xnItem As XmlNode, ByVal sName As String) As Boolean
            Return String.Equals(Attribute(xnItem, sName), "TRUE", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function ItemColor(ByVal xnItem As XmlNode) As Color
            Dim sColor As String = Attribute(xnItem, "COLOR")
            ' Color.FromName takes known colour names such as Red. An unrecognised name yields a
            ' colour whose ARGB components are all zero, so the item draws nothing visible.
            Return If(sColor = "", Color.Black, Color.FromName(sColor))
        End Function
#End Region

#Region " Report layout "
        ''' <summary>
        ''' Turns a report into pages: the header on each page, the body once per data row (its DATA items
        ''' filled from the row's FIELD), a new page when the next body would pass the page's foot.
        ''' </summary>
        Private Function LayoutReport(ByVal sReport As String, ByVal dsData As DataSet, ByVal hshValues As Hashtable) As String()
            For Each oKey As Object In hshValues.Keys
                ' %Key% placeholders are replaced ignoring case, and a null value becomes "".
                ' Values are XML-escaped so that "A & B" becomes "A &amp; B" and LoadXml still
                ' parses. %CurPage% and %NumPages% are normally absent from hshValues and are left
                ' for the end.
                sReport = Replace(sReport, "%" & CStr(oKey) & "%", Security.SecurityElement.Escape(CStr(hshValues(oKey) & "")), , , CompareMethod.Text)
            Next
            Dim xdReport As New XmlDocument
            xdReport.LoadXml(sReport)
            ' Each section is optional: a missing HEADER, BODY or FOOTER gives Nothing and is
            ' skipped below.
            Dim xnHeader As XmlNode = xdReport.SelectSingleNode("/REPORT/HEADER")
            Dim xnBody As XmlNode = xdReport.SelectSingleNode("/REPORT/BODY")
            Dim xnFooter As XmlNode = xdReport.SelectSingleNode("/REPORT/FOOTER")
            ' The usable height is 297 - 10 - 10 = 277 mm for portrait with the default margins.
            Dim sngPage As Single = If(_bLandscape, 210, 297) - PrintingMargin.Top - PrintingMargin.Bottom
            Dim sngFooter As Single = If(xnFooter Is Nothing, 0, Number(xnFooter, "HEIGHT"))

            Dim lstPages As New List(Of String)
            Dim sbPage As New System.Text.StringBuilder
            Dim sngUsed As Single = 0
            Dim fnNewPage As Action = Sub()
                                          ' The footer stands at the foot of the page, below an empty block.
                                          If xnFooter IsNot Nothing Then
                                              ' The spacer pushes the footer to the page foot.
                                              ' With 277 usable, 200 used and a 15 mm footer,
                                              ' SPACE is 62 mm, so the footer spans 272 to 287 mm
                                              ' from the top. The invariant format keeps "." for
                                              ' Val, and SPACE is not an item, so DrawPage treats
                                              ' it as a block.
                                              sbPage.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "<SPACE HEIGHT=""{0:0.##}""/>", Math.Max(sngPage - sngUsed - sngFooter, 0)))
                                              sbPage.Append(xnFooter.OuterXml)
                                          End If
                                          lstPages.Add(sbPage.ToString())
                                          sbPage.Clear()
                                          ' The new page starts empty, and fnHeader is called
                                          ' after it.
                                          sngUsed = 0
                                      End Sub
            Dim fnHeader As Action = Sub()
                                         ' On a single-line If, both statements after Then are
                                         ' governed by the condition, so the height is added only
                                         ' when a header exists.
                                         If xnHeader IsNot Nothing Then sbPage.Append(xnHeader.OuterXml) : sngUsed += Number(xnHeader, "HEIGHT")
                                     End Sub
            fnHeader()
            If xnBody IsNot Nothing AndAlso dsData IsNot Nothing AndAlso dsData.Tables.Count > 0 Then
                Dim sngBody As Single = Number(xnBody, "HEIGHT")
                For Each drRow As DataRow In dsData.Tables(0).Rows
                    ' A break needs sngUsed > 0, so a body taller than the page is still placed
                    ' rather than breaking forever. With header 30, body 8 and footer 15, row k
                    ' fits while 30 + 8k + 23 <= 277, giving 29 rows on a page.
                    If sngUsed + sngBody + sngFooter > sngPage AndAlso sngUsed > 0 Then fnNewPage() : fnHeader()
                    ' A deep clone is taken so that filling the DATA items never alters the
                    ' template used for the next row.
                    Dim xnRowBody As XmlNode = xnBody.CloneNode(True)
                    ' Only DATA elements that are direct children of BODY are filled. DATA nested
                    ' deeper keeps its template text.
                    For Each xeData As XmlElement In xnRowBody.SelectNodes("DATA")
                        Dim sField As String = Attribute(xeData, "FIELD")
                        ' FIELD names the column, with ID accepted in its place.
                        If sField = "" Then sField = Attribute(xeData, "ID")
                        If drRow.Table.Columns.Contains(sField) AndAlso Not IsDBNull(drRow(sField)) Then
                            Dim sFormat As String = Attribute(xeData, "FORMAT")
                            ' FORMAT applies only to IFormattable values such as numbers and
                            ' dates, using the current culture. Other values use ToString, and a
                            ' missing column or DBNull gives "".
                            xeData.InnerText = If(sFormat <> "" AndAlso TypeOf drRow(sField) Is IFormattable, CType(drRow(sField), IFormattable).ToString(sFormat, Nothing), drRow(sField).ToString())
                        Else
                            xeData.InnerText = ""
                        End If
                    Next
                    sbPage.Append(xnRowBody.OuterXml)
                    sngUsed += sngBody
                Next
            End If
            ' The last page is always flushed, so a report with no rows still yields one page
            ' holding its header and footer.
            fnNewPage()
            ' %CurPage% / %NumPages% are known once the pages are laid out.
            Return lstPages.Select(Function(sPage, iPage) sPage.Replace("%CurPage%", CStr(iPage + 1)).Replace("%NumPages%", CStr(lstPages.Count))).ToArray()
        End Function
#End Region

#Region " PDF "
        ''' <summary>Writes a PDF whose pages each hold one JPEG image covering the page.</summary>
        Private Shared Sub WritePdf(ByVal sFileName As String, ByVal lstJpegs As List(Of Byte()), ByVal szPageMm As SizeF, ByVal dDpi As Double)
            ' PDF sizes are in points, at 72 per inch. A4 portrait is 595.28 by 841.89 points.
            Dim sngWidth As Single = CSng(szPageMm.Width / 25.4 * 72)
            Dim sngHeight As Single = CSng(szPageMm.Height / 25.4 * 72)
            ' This is the same formula as RenderPage, so it gives the JPEG's real pixel size.
            Dim iPixelsX As Integer = CInt(szPageMm.Width / 25.4 * dDpi)
            Dim iPixelsY As Integer = CInt(szPageMm.Height / 25.4 * dDpi)
            ' All PDF syntax written here is ASCII. Only the JPEG bytes are binary, and they are
            ' written directly.
            Dim encAscii As System.Text.Encoding = System.Text.Encoding.ASCII
            Dim ciInvariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Using fsPdf As New IO.FileStream(sFileName, IO.FileMode.Create)
                ' The byte offset of each object's start, in object order. The entry at index i
                ' belongs to object i + 1 and feeds the xref table.
                Dim lstOffsets As New List(Of Long)
                Dim fnWrite As Action(Of String) = Sub(sText)
                                                       Dim aBytes As Byte() = encAscii.GetBytes(sText)
                                                       fsPdf.Write(aBytes, 0, aBytes.Length)
                                                   End Sub
                Dim fnObject As Action(Of String) = Sub(sText)
                                                        ' The offset is taken before writing. The object
                                                        ' number is the count after adding, so numbers run
                                                        ' 1, 2, 3 in write order.
                                                        lstOffsets.Add(fsPdf.Position)
                                                        fnWrite((lstOffsets.Count) & " 0 obj" & vbLf & sText & vbLf & "endobj" & vbLf)
                                                    End Sub
                fnWrite("%PDF-1.4" & vbLf)
                ' Objects: 1 catalog, 2 page tree, then per page: page, content, image.
                fnObject("<< /Type /Catalog /Pages 2 0 R >>")
                ' Page n (from 0) uses objects 3 + 3n for the page, +1 for its content and +2 for
                ' its image. Page 0 is 3, 4, 5 and page 1 is 6, 7, 8.
                Dim sKids As String = String.Join(" ", Enumerable.Range(0, lstJpegs.Count).Select(Function(i) (3 + i * 3) & " 0 R"))
                fnObject("<< /Type /Pages /Kids [" & sKids & "] /Count " & lstJpegs.Count & " >>")
                For iPage As Integer = 0 To lstJpegs.Count - 1
                    Dim iPageObject As Integer = 3 + iPage * 3
                    ' The invariant culture keeps "." as the decimal point, which PDF syntax
                    ' requires, for example "595.28 841.89".
                    Dim sMedia As String = String.Format(ciInvariant, "{0:0.##} {1:0.##}", sngWidth, sngHeight)
                    fnObject("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & sMedia & "] /Resources << /XObject << /Im" & iPage & " " & (iPageObject + 2) &
                             " 0 R >> >> /Contents " & (iPageObject + 1) & " 0 R >>")
                    ' q/Q save and restore the graphics state. The cm matrix scales the image's
                    ' unit square to the whole page before Do draws it.
                    Dim sContent As String = "q " & sMedia.Split(" "c)(0) & " 0 0 " & sMedia.Split(" "c)(1) & " 0 0 cm /Im" & iPage & " Do Q"
                    ' /Length counts characters, which equals bytes here because the content is
                    ' ASCII.
                    fnObject("<< /Length " & sContent.Length & " >>" & vbLf & "stream" & vbLf & sContent & vbLf & "endstream")
                    ' The image object is written by hand because its JPEG bytes cannot pass
                    ' through the string-based fnObject. Its offset is recorded the same way, so
                    ' numbering stays in step.
                    lstOffsets.Add(fsPdf.Position)
                    fnWrite((lstOffsets.Count) & " 0 obj" & vbLf & "<< /Type /XObject /Subtype /Image /Width " & iPixelsX & " /Height " & iPixelsY &
                            " /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length " & lstJpegs(iPage).Length & " >>" & vbLf & "stream" & vbLf)
                    fsPdf.Write(lstJpegs(iPage), 0, lstJpegs(iPage).Length)
                    fnWrite(vbLf & "endstream" & vbLf & "endobj" & vbLf)
                Next
                Dim lXref As Long = fsPdf.Position
                ' Entry 0 is the head of the free list. Each entry, like the ones below, is
                ' exactly 20 bytes: a 10-digit offset, a space, a 5-digit generation, a space, a
                ' letter, a space and LF.
                fnWrite("xref" & vbLf & "0 " & (lstOffsets.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each lOffset As Long In lstOffsets
                    fnWrite(lOffset.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                ' /Size counts object 0 too, /Root points to the catalog (object 1), and startxref
                ' gives the byte offset of the xref table.
                fnWrite("trailer" & vbLf & "<< /Size " & (lstOffsets.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & lXref & vbLf & "%%EOF" & vbLf)
            End Using
        End Sub
#End Region
    End Class
End Namespace
