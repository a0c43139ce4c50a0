''' <summary>
''' Stand-in for the HTML-to-PDF renderer that the print engine called (a renderer is not rebuilt
''' here): a PDF document built from HTML pages, background and appended documents, written on
''' PDFsharp. The HTML is laid out as plain text lines (paragraphs, line breaks, table rows in
''' columns) on pages of the set size and margins (cm); styles, images and layout are not rendered.
''' </summary>
Public Class PDFDocument

    ''' <summary>
    ''' The document under construction; bClear replaces it, and moNewPage, bRead, Append and
    ''' oPDFStream add pages to it.
    ''' </summary>
    Private moDoc As New PdfSharp.Pdf.PdfDocument
    ''' <summary>
    ''' Bytes of the last save; while set, oPDFStream returns them without saving again, and bClear
    ''' resets them to Nothing.
    ''' </summary>
    Private mabSaved As Byte()
    ''' <summary>
    ''' Drawn over the full page of every new page, except the first page when moBackgroundFirstPage
    ''' is set.
    ''' </summary>
    Private moBackground As XPdfForm
    Private moBackgroundFirstPage As XPdfForm
    ''' <summary>
    ''' Raw PDFs kept as bytes; oPDFStream imports their pages, so they always follow the laid-out
    ''' pages.
    ''' </summary>
    Private mlstAppend As New List(Of Byte())
    Private mbEmbedFonts As Boolean
    Private msOwnerPassword As String = ""
    ''' <summary>
    ''' Top of the next text row on the current page, in points from the page top.
    ''' </summary>
    Private mdY As Double
    Private moPage As PdfSharp.Pdf.PdfPage
    ''' <summary>
    ''' Graphics of the current page; Nothing once mEndPage has run, and it has to be disposed
    ''' before the document is saved or another page starts.
    ''' </summary>
    Private moGfx As XGraphics

    Public bProtect As Boolean
    ''' <summary>
    ''' Sizes and margins are in centimetres and mdPt turns them into points; the defaults are A4
    ''' portrait, 21 by 29.7 cm.
    ''' </summary>
    Public dPageWidth As Double = 21
    Public dPageHeight As Double = 29.7
    Public dPageLeftMargin As Double = 2
    Public dPageRightMargin As Double = 1.5
    Public dPageTopMargin As Double = 1.5
    Public dPageBottomMargin As Double = 1.5
    Public dFontSize As Double = 9

    Shared Sub New()
        ' Set once per process and only when no resolver is set yet, so a resolver installed
        ' elsewhere stays in use.
        If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New SystemFontResolver
    End Sub

    ''' <summary>Version of the PDF engine (its major version).</summary>
    Public Shared Function lGetPDFVersion() As Integer
        ' Major version of the loaded PDFsharp assembly.
        Return GetType(PdfSharp.Pdf.PdfDocument).Assembly.GetName().Version.Major
    End Function

    ''' <summary>Standard page: A4 portrait with the standard margins.</summary>
    Public Sub SetPageSettingsStd(oClientInfo As dorrador.Sys.Data.ClientInfo, Optional lPrintFormID As Integer = 0, Optional bNoBackgroundDoc As Boolean = False, Optional lSmartReportID As Integer = 0)
        dPageWidth = 21 : dPageHeight = 29.7
        dPageLeftMargin = 2 : dPageRightMargin = 1.5 : dPageTopMargin = 1.5 : dPageBottomMargin = 1.5
    End Sub

    Public Sub TransformLandscape()
        ' Swaps only a portrait size, so a second call keeps landscape; 21 x 29.7 becomes 29.7 x
        ' 21.
        If dPageHeight > dPageWidth Then
            Dim d As Double = dPageWidth
            dPageWidth = dPageHeight
            dPageHeight = d
        End If
    End Sub

    Public Function bSetPageSize(dWidth As Double, dHeight As Double) As Boolean
        ' A zero or negative value keeps the current one; bSetPageSize(0, 14.8) changes only the
        ' height.
        If dWidth > 0 Then dPageWidth = dWidth
        If dHeight > 0 Then dPageHeight = dHeight
        Return True
    End Function

    Public Function gbEmbedSystemFonts(oClientInfo As dorrador.Sys.Data.ClientInfo) As Boolean
        ' moFont reads this flag and then embeds whole font files instead of subsets.
        mbEmbedFonts = True
        Return True
    End Function

    Public Sub SetDefaultOwnerPassword(oClientInfo As dorrador.Sys.Data.ClientInfo)
        ' Format "N" gives 32 hex digits without hyphens; oPDFStream calls this when bProtect is
        ' set and no password exists.
        msOwnerPassword = Guid.NewGuid().ToString("N")
    End Sub

    Public Function bAddDocumentDoc(oClientInfo As dorrador.Sys.Data.ClientInfo, lDocumentID As Integer) As Boolean
        ' Replaces any earlier background, and sets it to Nothing when the document has no data.
        moBackground = moGetForm(oClientInfo, lDocumentID)
        Return moBackground IsNot Nothing
    End Function

    Public Function bAddDocumentDocFirstPage(oClientInfo As dorrador.Sys.Data.ClientInfo, lDocumentID As Integer) As Boolean
        moBackgroundFirstPage = moGetForm(oClientInfo, lDocumentID)
        Return moBackgroundFirstPage IsNot Nothing
    End Function

    Public Function bAddDocumentAppend(oClientInfo As dorrador.Sys.Data.ClientInfo, lDocumentID As Integer) As Boolean
        ' Only the bytes are kept here; their pages are imported when oPDFStream runs.
        Dim abData As Byte() = dorrador.Sys.Document.DocumentTools.galGetDocumentBinaryData(oClientInfo, lDocumentID)
        If abData Is Nothing OrElse abData.Length = 0 Then Return False
        mlstAppend.Add(abData)
        Return True
    End Function

    Private Function moGetForm(oClientInfo As dorrador.Sys.Data.ClientInfo, lDocumentID As Integer) As XPdfForm
        Dim abData As Byte() = dorrador.Sys.Document.DocumentTools.galGetDocumentBinaryData(oClientInfo, lDocumentID)
        If abData Is Nothing OrElse abData.Length = 0 Then Return Nothing
        ' moNewPage draws this form stretched over the whole page.
        Return XPdfForm.FromStream(New System.IO.MemoryStream(abData))
    End Function

    ''' <summary>
    ''' The ZUGFeRD invoice XML as an embedded file, under the name its version gives it: ZUGFeRD 1.0
    ''' (namespace urn:ferd:CrossIndustryDocument:invoice:1p0, which 145 writes for every profile
    ''' lSchema) "ZUGFeRD-invoice.xml", factur-x / ZUGFeRD 2.1 "factur-x.xml".
    ''' </summary>
    Public Sub AddZUGFeRDContent(sXML As String, lSchema As Integer)
        ' The name follows the namespace found in the XML; lSchema does not change it.
        Dim sName As String = If(sXML.Contains("urn:ferd:CrossIndustryDocument:invoice:1p0"), "ZUGFeRD-invoice.xml", "factur-x.xml")
        moDoc.AddEmbeddedFile(sName, New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(sXML)))
    End Sub

    ''' <summary>Reads a PDF; its pages become the pages of this document.</summary>
    Public Function bRead(abData As Byte()) As Boolean
        Try
            If abData Is Nothing OrElse abData.Length = 0 Then Return False
            ' Import mode is needed to add the pages to another document; if the open throws, the
            ' catch returns False before bClear, so the current document stays as it was.
            Dim oIn As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(New System.IO.MemoryStream(abData), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            bClear()
            For Each oPage As PdfSharp.Pdf.PdfPage In oIn.Pages
                moDoc.AddPage(oPage)
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Sub Append(oDoc As PDFDocument)
        ' Closes the current page's graphics first; oDoc.oPDFStream saves the other document, and
        ' its pages then follow the pages of this one.
        mEndPage()
        Dim oIn As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(New System.IO.MemoryStream(oDoc.oPDFStream()), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
        For Each oPage As PdfSharp.Pdf.PdfPage In oIn.Pages
            moDoc.AddPage(oPage)
        Next
    End Sub

    Public Function bClear() As Boolean
        ' Background forms, the append list and the page settings are kept; only pages and saved
        ' bytes go.
        mEndPage()
        moDoc = New PdfSharp.Pdf.PdfDocument
        mabSaved = Nothing
        moPage = Nothing
        Return True
    End Function

    Public Function oPDFStream() As Byte()
        ' Repeated calls return the cached bytes unchanged.
        If mabSaved IsNot Nothing Then Return mabSaved
        mEndPage()
        For Each abData As Byte() In mlstAppend
            For Each oPage As PdfSharp.Pdf.PdfPage In PdfSharp.Pdf.IO.PdfReader.Open(New System.IO.MemoryStream(abData), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).Pages
                moDoc.AddPage(oPage)
            Next
        Next
        ' A document without pages gets one blank page, with its background; the mEndPage after it
        ' closes the graphics that moNewPage opened.
        If moDoc.PageCount = 0 Then moNewPage()
        mEndPage()
        ' Only the owner password is set here; no user password is set.
        If bProtect Then
            If msOwnerPassword = "" Then SetDefaultOwnerPassword(Nothing)
            moDoc.SecuritySettings.OwnerPassword = msOwnerPassword
        End If
        Dim oStream As New System.IO.MemoryStream
        ' False leaves the stream open, so ToArray can still read it.
        moDoc.Save(oStream, False)
        mabSaved = oStream.ToArray()
        Return mabSaved
    End Function

    Public Function bSaveToFile(sPath As String) As Boolean
        ' The check ignores case: "report.PDF" is kept, while "report" becomes "report.pdf".
        If Not sPath.ToLower().EndsWith(".pdf") Then sPath &= ".pdf"
        System.IO.File.WriteAllBytes(sPath, oPDFStream())
        Return True
    End Function

    ''' <summary>Lays out the HTML from the top of a new page.</summary>
    Public Function bWriteHTML(sHTML As String) As Boolean
        Try
            Dim oFont As XFont = moFont()
            Dim dLine As Double = oFont.GetHeight()
            ' Every call starts on a fresh page, even when the previous page has room left.
            moNewPage()
            For Each sRow As String In masHTMLRows(sHTML)
                Dim asCells As String() = sRow.Split(ControlChars.Tab)
                ' Columns share the usable width equally; with A4 and margins 2 and 1.5 cm, 17.5
                ' cm is about 496 pt, so three cells get about 165 pt each, and 4 pt less for
                ' wrapping.
                Dim dCol As Double = mdUsableWidth() / asCells.Length
                Dim lstLines As New List(Of List(Of String))
                Dim lMax As Integer = 1
                For Each sCell As String In asCells
                    Dim lst As List(Of String) = mlstWrap(sCell.Trim(), oFont, dCol - 4, moGfx)
                    lstLines.Add(lst)
                    lMax = Math.Max(lMax, lst.Count)
                Next
                ' The whole row moves to a new page when its tallest cell would cross the bottom
                ' margin, so its cells stay side by side.
                If mdY + lMax * dLine > mdPt(dPageHeight - dPageBottomMargin) Then moNewPage()
                For i As Integer = 0 To lstLines.Count - 1
                    For j As Integer = 0 To lstLines(i).Count - 1
                        ' DrawString places the baseline, so 0.8 of the line height is added to
                        ' put the text below the row top.
                        moGfx.DrawString(lstLines(i)(j), oFont, XBrushes.Black, mdPt(dPageLeftMargin) + i * dCol, mdY + j * dLine + oFont.GetHeight() * 0.8)
                    Next
                Next
                ' The row advances by its tallest cell.
                mdY += lMax * dLine
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Height (cm) the HTML takes when laid out in the given width (cm).</summary>
    Public Function gdGetHTMLHeight(sHTML As String, dWidth As Decimal) As Double
        Dim oFont As XFont = moFont()
        ' A measuring context that belongs to no page; the height of 10000 only has to be large.
        Dim oGfx As XGraphics = XGraphics.CreateMeasureContext(New XSize(mdPt(dWidth), 10000), XGraphicsUnit.Point, XPageDirection.Downwards)
        Dim lLines As Integer = 0
        For Each sRow As String In masHTMLRows(sHTML)
            Dim asCells As String() = sRow.Split(ControlChars.Tab)
            Dim lMax As Integer = 1
            For Each sCell As String In asCells
                ' Wraps the same way as bWriteHTML, but each cell takes an equal share of the
                ' given width.
                lMax = Math.Max(lMax, mlstWrap(sCell.Trim(), oFont, mdPt(dWidth) / asCells.Length - 4, oGfx).Count)
            Next
            lLines += lMax
        Next
        ' Points to centimetres: 10 lines of 10 pt make 100 pt, and 100 / 72 * 2.54 is about 3.53
        ' cm.
        Return lLines * oFont.GetHeight() / 72 * 2.54
    End Function

    Private Function moFont() As XFont
        Dim oOptions As New XPdfFontOptions(If(mbEmbedFonts, PdfSharp.Pdf.PdfFontEmbedding.EmbedCompleteFontFile, PdfSharp.Pdf.PdfFontEmbedding.TryComputeSubset))
        Return New XFont("Arial", dFontSize, XFontStyleEx.Regular, oOptions)
    End Function

    Private Shared Function mdPt(dCm As Double) As Double
        ' 72 pt make one inch, which is 2.54 cm; so 21 cm is about 595.3 pt.
        Return dCm / 2.54 * 72
    End Function

    Private Function mdUsableWidth() As Double
        Return mdPt(dPageWidth - dPageLeftMargin - dPageRightMargin)
    End Function

    Private Sub moNewPage()
        mEndPage()
        ' Each page takes its size from the fields at the time it is created, so a change affects
        ' the next page.
        moPage = moDoc.AddPage()
        moPage.Width = XUnit.FromCentimeter(dPageWidth)
        moPage.Height = XUnit.FromCentimeter(dPageHeight)
        moGfx = XGraphics.FromPdfPage(moPage)
        ' PageCount is already 1 here for the first page, because the page was added above.
        Dim oBack As XPdfForm = If(moDoc.PageCount = 1 AndAlso moBackgroundFirstPage IsNot Nothing, moBackgroundFirstPage, moBackground)
        If oBack IsNot Nothing Then moGfx.DrawImage(oBack, 0, 0, moPage.Width.Point, moPage.Height.Point)
        mdY = mdPt(dPageTopMargin)
    End Sub

    Private Sub mEndPage()
        ' Disposing the graphics completes the page content, which is why every save and every new
        ' page calls this first.
        If moGfx IsNot Nothing Then moGfx.Dispose()
        moGfx = Nothing
    End Sub

    ''' <summary>The HTML as text rows; cells of a table row are separated by tabs.</summary>
    Private Shared Function masHTMLRows(sHTML As String) As String()
        ' Drops head, style and script elements with their content; \1 requires the matching
        ' closing tag, and Singleline lets the match run across line breaks.
        Dim s As String = System.Text.RegularExpressions.Regex.Replace(sHTML, "<(head|style|script)[^>]*>.*?</\1>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        ' Whitespace from the source, tabs included, becomes a space, so only the tabs and line
        ' feeds added below mark cells and rows.
        s = System.Text.RegularExpressions.Regex.Replace(s, "[\r\n\t]+", " ")
        s = System.Text.RegularExpressions.Regex.Replace(s, "<br\s*/?>|</(p|div|tr|h\d|li|table)>", vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' A tab goes only between two cells: "<td>A</td><td>B</td></tr>" becomes "A", a tab, "B"
        ' and a line feed.
        s = System.Text.RegularExpressions.Regex.Replace(s, "</t[dh]>\s*(?=<t[dh])", vbTab, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        s = System.Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", "")
        ' Non-breaking spaces become plain spaces so that mlstWrap can break lines there.
        s = System.Net.WebUtility.HtmlDecode(s).Replace(ChrW(160), " "c)
        Dim lst As New List(Of String)
        For Each sRow As String In s.Split(ControlChars.Lf)
            ' Rows holding only whitespace are dropped.
            If sRow.Trim() <> "" Then lst.Add(sRow)
        Next
        Return lst.ToArray()
    End Function

    Private Shared Function mlstWrap(sText As String, oFont As XFont, dWidth As Double, oGfx As XGraphics) As List(Of String)
        Dim lst As New List(Of String)
        Dim sLine As String = ""
        For Each sWord As String In sText.Split(" "c)
            If sWord = "" Then Continue For
            Dim sTry As String = If(sLine = "", sWord, sLine & " " & sWord)
            ' The first word of a line is always taken, so a word wider than the column gets a
            ' line of its own.
            If sLine <> "" AndAlso oGfx.MeasureString(sTry, oFont).Width > dWidth Then
                lst.Add(sLine)
                sLine = sWord
            Else
                sLine = sTry
            End If
        Next
        ' Empty text still gives one empty line, so an empty cell counts as one line of height.
        If sLine <> "" OrElse lst.Count = 0 Then lst.Add(sLine)
        Return lst
    End Function

    ''' <summary>Serves every font family from a TrueType font of the system (DejaVu Sans, Arial).</summary>
    Private Class SystemFontResolver
        Implements IFontResolver

        ''' <summary>
        ''' Regular and bold files in pairs: DejaVu Sans under Linux first, then Arial in the system
        ''' fonts folder.
        ''' </summary>
        Private Shared ReadOnly masFiles As String() = {
            "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf", "/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf",
            System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "arial.ttf"),
            System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "arialbd.ttf")}

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            For i As Integer = 0 To masFiles.Length - 1 Step 2
                If System.IO.File.Exists(masFiles(i)) Then
                    ' Every family name maps to these files. The bold file is used when it exists;
                    ' otherwise the regular file is used with the bold flag passed on, so PDFsharp
                    ' simulates bold.
                    If bold AndAlso System.IO.File.Exists(masFiles(i + 1)) Then Return New FontResolverInfo(masFiles(i + 1))
                    Return New FontResolverInfo(masFiles(i), bold, italic)
                End If
            Next
            ' When no regular file exists, Nothing is returned.
            Return Nothing
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            ' The face name is the file path given by ResolveTypeface.
            Return System.IO.File.ReadAllBytes(faceName)
        End Function
    End Class

End Class
