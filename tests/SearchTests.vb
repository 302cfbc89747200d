''' <summary>Convert and PerformOCR, and the keyword rules they rest on.</summary>
Public Class SearchTests
    ''' <summary>
    ''' The keyword file is written to the system temp folder rather than the test folder, so each
    ''' test that creates one deletes it at its end.
    ''' </summary>
    Private Shared Function KeywordFileOf(ByVal folder As String) As String
        Return Path.GetTempPath() & SectionOf(folder) & ".txt"
    End Function

    ''' <summary>
    ''' The item entry id sent is SectionOf(folder), the same name KeywordFileOf uses; keywords are
    ''' separated by "::". The returned path may not exist when nothing matched.
    ''' </summary>
    Private Shared Function Search(ByVal folder As String, ByVal fileToPrint As String, ByVal keywordList As String) As String
        RunProgram(folder, Request(folder, "PerformOCR", fileToPrint, "<ItemEntryId>" & SectionOf(folder) & "</ItemEntryId><KeywordList>" & keywordList & "</KeywordList>"))
        Return KeywordFileOf(folder)
    End Function

    <Fact>
    Public Sub ConvertWritesATiffAPageAndOneOfAllPages()
        Dim folder As String = NewFolder()
        Dim pdf As String = CopyOfTwoPagePdf(folder, "a.pdf")

        RunProgram(folder, Request(folder, "Convert", pdf))

        Assert.True(File.Exists(folder & "a-1.tif") And File.Exists(folder & "a-2.tif"))
        ' Identify prints one "compression xres yres|" group per frame. Two groups show a two-page
        ' TIFF, each page LZW-compressed at 300 dpi.
        Assert.Equal("LZW 300 300|LZW 300 300|", Output("identify", "-format", "%C %x %y|", folder & "a.tif"))
        Assert.Equal(folder & "a.tif", Setting(folder, "SavedTIFFilename"))
    End Sub

    <Fact>
    Public Sub ConvertOfAMissingFileSavesError()
        Dim folder As String = NewFolder()

        RunProgram(folder, Request(folder, "Convert", folder & "missing.pdf"))

        Assert.Equal("Error", Setting(folder, "SavedTIFFilename"))
    End Sub

    <Fact>
    Public Sub PerformOcrWritesTheFirstKeywordFoundInThePdfTextWhateverItsCase()
        Dim folder As String = NewFolder()
        Dim pdf As String = CopyOfTwoPagePdf(folder, "a.pdf")

        ' "zebra" is absent from the text. "invoice" is present, but "TOTAL" comes earlier in the
        ' list, so list order, not text order, decides which keyword wins.
        Dim keywordFile As String = Search(folder, pdf, "zebra::TOTAL::invoice")

        ' The first line holds the searched file's name and the second holds the keyword as
        ' spelled in the list.
        Assert.Equal({"a.pdf", "TOTAL"}, File.ReadAllLines(keywordFile))
        ' The searched PDF is gone after the run.
        Assert.False(File.Exists(pdf))
        Assert.Equal("100", Setting(folder, "OCRProgress"))
        File.Delete(keywordFile)
    End Sub

    <Fact>
    Public Sub PerformOcrReadsAScanByOcr()
        Dim folder As String = NewFolder()
        Dim scan As String = WriteScan(folder & "scan.png", "Quarterly invoice number 42", "Amount due soon")

        Dim keywordFile As String = Search(folder, scan, "zebra::amount")

        Assert.Equal({"scan.png", "amount"}, File.ReadAllLines(keywordFile))
        Assert.Contains("DocumentProgress" & vbTab & "OCRProgress: 100; ProgressIsValid: True", LogOf(folder))
        Assert.Equal("100", Setting(folder, "OCRProgress"))
        ' The "*.png*" pattern also matches names that extend the scan's extension, so no such
        ' file may remain either.
        Assert.Empty(Directory.GetFiles(folder, "*.png*"))
        File.Delete(keywordFile)
    End Sub

    <Fact>
    Public Sub AnExistingKeywordFileIsNotOverwritten()
        Dim folder As String = NewFolder()
        ' The file is created before the run so the program finds it already there.
        File.WriteAllText(KeywordFileOf(folder), "earlier")

        Dim keywordFile As String = Search(folder, CopyOfTwoPagePdf(folder, "a.pdf"), "invoice")

        Assert.Equal("earlier", File.ReadAllText(keywordFile))
        Assert.Contains("Keyword file already exists: " & keywordFile, LogOf(folder))
        File.Delete(keywordFile)
    End Sub

    <Fact>
    Public Sub AKeywordListWithNoMatchWritesNoKeywordFile()
        Dim folder As String = NewFolder()

        Dim keywordFile As String = Search(folder, CopyOfTwoPagePdf(folder, "a.pdf"), "zebra")

        Assert.False(File.Exists(keywordFile))
        ' The log line shows that text was extracted even though no keyword matched.
        Assert.Contains("OCR Engine returned text: Page one invoice", LogOf(folder))
    End Sub
End Class
