Imports System.Text.RegularExpressions

''' <summary>The request itself.</summary>
Public Class RequestTests
    <Theory>
    <InlineData("request.xml", False)>
    <InlineData("printerrequest.xml", True)>
    Public Sub TheRequestFileIsDeletedAfterAGoodRunUnlessNamedPrinterrequest(ByVal requestName As String, ByVal kept As Boolean)
        Dim folder As String = NewFolder()

        ' The named PDF does not exist. Only the request file's own name decides whether it stays
        ' on disk.
        Dim requestPath As String = RunProgram(folder, Request(folder, "Convert", folder & "missing.pdf"), requestName)

        Assert.Equal(kept, File.Exists(requestPath))
        ' CLog writes "Main", a tab, then the message. This shows the request path was logged.
        Assert.Contains("Main" & vbTab & "Loading request at " & requestPath, LogOf(folder))
    End Sub

    <Fact>
    Public Sub FileToPrintAndKeywordListLoseTheirCdataWrapping()
        Dim folder As String = NewFolder()
        Dim pdf As String = CopyOfTwoPagePdf(folder, "cdata.pdf")
        ' Named after the folder's name, which the request also uses as Section and ItemEntryId.
        Dim keywordFile As String = Path.GetTempPath() & SectionOf(folder) & ".txt"

        ' The "CDATA[...]" wrapping is expected to be stripped, leaving the bare file name and the
        ' keyword "invoice".
        RunProgram(folder, Request(folder, "PerformOCR", "CDATA[" & pdf & "]", "<ItemEntryId>" & SectionOf(folder) & "</ItemEntryId><KeywordList>CDATA[invoice]</KeywordList>"))

        Assert.Equal({"cdata.pdf", "invoice"}, File.ReadAllLines(keywordFile))
        File.Delete(keywordFile)
    End Sub

    <Fact>
    Public Sub ARequestWithoutSectionEndsInErrMainAndIsKept()
        Dim folder As String = NewFolder()

        Dim requestPath As String = RunProgram(folder, "<Request><PrintStyle>Convert</PrintStyle><FileToPrint>x.pdf</FileToPrint></Request>")

        ' CLog lines end in CRLF, so \r? comes before $. In Multiline mode, $ matches only before
        ' \n.
        Assert.Matches(New Regex("\tPrintHelper\.Main \(\)\tError occurred at line 8\.  Reason: .*\tERROR\r?$", RegexOptions.Multiline), LogOf(folder))
        Assert.True(File.Exists(requestPath))
    End Sub
End Class
