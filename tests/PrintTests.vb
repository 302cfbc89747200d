''' <summary>Printing a PDF, an image and HTML, XML or MHT, read off the printed PDF.</summary>
Public Class PrintTests
    <Fact>
    Public Sub APdfPrintsEachPageOnItsOwnSheet()
        Dim folder As String = NewFolder()

        ' PrintJob waits until exactly one new file has appeared in ~/PDF and lpstat shows no
        ' queued jobs. PrintedPages then renders that PDF at 150 dpi and runs OCR on each page, so
        ' pages(i) holds the text of sheet i.
        Dim pages() As String = PrintedPages(PrintJob(folder, CopyOfTwoPagePdf(folder, "a.pdf")))

        Assert.Equal(2, pages.Length)
        Assert.Contains("Page one invoice", pages(0))
        Assert.Contains("Page two total", pages(1))
    End Sub

    <Fact>
    Public Sub EveryPageOfAMultiPageTiffPrints()
        Dim folder As String = NewFolder()
        ' convert joins the two scans into one two-frame TIFF, and each frame should come out on
        ' its own sheet.
        Output("convert", WriteScan(folder & "1.png", "First frame"), WriteScan(folder & "2.png", "Second frame"), folder & "two.tif")

        Dim pages() As String = PrintedPages(PrintJob(folder, folder & "two.tif"))

        Assert.Equal(2, pages.Length)
        Assert.Contains("First frame", pages(0))
        Assert.Contains("Second frame", pages(1))
    End Sub

    ''' <summary>
    ''' HTML drops its head and style, breaks lines at h1 and p, and decodes entities. XML puts each
    ''' element's text on its own line. In the MHT, soft breaks "=\r\n" are joined, "=C3=A9" decodes
    ''' as UTF-8 to é, and the image part is skipped.
    ''' </summary>
    <Theory>
    <InlineData("page.html", "<html><head><title>T</title><style>p {color: red}</style></head><body><h1>Fish &amp; chips</h1><p>Caf&eacute; <b>menu</b></p></body></html>", "Fish & chips\nCafé menu")>
    <InlineData("data.xml", "<?xml version=""1.0""?><order><customer>Jane &amp; Co</customer><item>Widgets</item></order>", "Jane & Co\nWidgets")>
    <InlineData("mail.mht", "Content-Type: multipart/related; type=""text/html""; boundary=""b1""\r\n\r\n--b1\r\nContent-Transfer-Encoding: quoted-printable\r\nContent-Type: text/html; charset=""utf-8""\r\n\r\n<p class=3D""x"">Caf=C3=A9 menu on a line that is =\r\nlong</p>\r\n--b1\r\nContent-Type: image/png\r\n\r\nAAAA\r\n--b1--\r\n", "Café menu on a line that is long")>
    Public Sub HtmlXmlAndMhtPrintTheirText(ByVal name As String, ByVal content As String, ByVal expected As String)
        Dim folder As String = NewFolder()
        ' The InlineData strings hold a literal backslash-r-backslash-n. Real CRLFs are needed
        ' here so the blank line between headers and body splits each part.
        File.WriteAllText(folder & name, content.Replace("\r\n", vbCrLf))

        Dim printed As String = Output("pdftotext", PrintJob(folder, folder & name), "-")

        ' Trim drops the trailing whitespace that pdftotext leaves after the last page.
        Assert.Equal(expected.Replace("\n", vbLf), printed.Trim())
    End Sub

    <Fact>
    Public Sub PrintingUsesThePageSettingsSavedInTheAppDataFolder()
        Dim folder As String = NewFolder()
        File.WriteAllText(folder & "PageSettings.xml", "<?xml version=""1.0""?><PageSettings><Landscape>true</Landscape></PageSettings>")
        File.WriteAllText(folder & "page.html", "<p>Sideways</p>")

        Dim info As String = Output("pdfinfo", PrintJob(folder, folder & "page.html"))

        ' pdfinfo gives sizes in points. The pattern accepts only an A4 sheet turned sideways, 842
        ' x 595.
        Assert.Matches("Page size:\s+84\d x 59\d", info)
    End Sub
End Class
