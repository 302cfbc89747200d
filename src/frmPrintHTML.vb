Imports System.IO
Imports System.Drawing.Printing
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Prints m_fileName's text: HTML and XML without their markup and with entities decoded, MHT and
''' MHTML by their HTML part. Mono's WebBrowser control has no engine, so it is not used. Never shown.
''' </summary>
Public Class frmPrintHTML
    Inherits Form

    Public Sub PrintIt()
        Dim text As String = File.ReadAllText(m_fileName)
        Dim myFileExt As String = Path.GetExtension(m_fileName).ToUpper

        If myFileExt = ".MHT" Or myFileExt = ".MHTML" Then
            text = HtmlPart(text)
        End If
        ' The head, scripts and styles are left out; paragraphs, breaks, headings, list items and
        ' rows start a new line.
        text = Regex.Replace(text, "<(head|script|style)\b.*?</\1\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        text = Regex.Replace(text, "</?(p|br|div|h\d|li|tr)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
        ' An XML element's text stands on its own line.
        text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", If(myFileExt = ".XML", vbLf, "")))
        text = Regex.Replace(text, "\s*\n\s*", vbLf).Trim()

        ' Lines are wrapped to the margins' width; what does not fit goes on to the next page.
        Dim printed As Integer = 0
        Using myDocument As PrintDocument = NewPrintDocument(m_fileName), myFont As New Font(FontFamily.GenericSansSerif, 11)
            AddHandler myDocument.PrintPage,
                Sub(sender As Object, e As PrintPageEventArgs)
                    Dim fitted, lines As Integer
                    Dim rest As String = text.Substring(printed)
                    ' Text is laid out in points, as Mono draws it; the margins are in hundredths of an inch.
                    Dim area As New RectangleF(e.MarginBounds.X * 0.72F, e.MarginBounds.Y * 0.72F, e.MarginBounds.Width * 0.72F, e.MarginBounds.Height * 0.72F)
                    e.Graphics.PageUnit = GraphicsUnit.Point
                    e.Graphics.MeasureString(rest, myFont, area.Size, StringFormat.GenericTypographic, fitted, lines)
                    e.Graphics.DrawString(rest.Substring(0, fitted), myFont, Brushes.Black, area, StringFormat.GenericTypographic)
                    printed += fitted
                    e.HasMorePages = fitted > 0 And printed < text.Length
                End Sub
            myDocument.Print()
        End Using
    End Sub

    ''' <summary>
    ''' The body of the message's text/html part, quoted-printable decoded where it is so encoded.
    ''' </summary>
    Private Function HtmlPart(ByVal message As String) As String
        Dim boundary As String = Regex.Match(message, "boundary=""?([^"";\r\n]+)", RegexOptions.IgnoreCase).Groups(1).Value
        Dim parts() As String = If(boundary = "", {message}, message.Split({"--" & boundary}, StringSplitOptions.None))

        For Each part As String In parts
            Dim pieces() As String = New Regex("\r?\n\r?\n").Split(part.TrimStart(), 2)
            If pieces.Length = 2 AndAlso Regex.IsMatch(pieces(0), "Content-Type:\s*text/html", RegexOptions.IgnoreCase) Then
                If Not Regex.IsMatch(pieces(0), "quoted-printable", RegexOptions.IgnoreCase) Then
                    Return pieces(1)
                End If
                Dim charset As String = Regex.Match(pieces(0), "charset=""?([\w-]+)", RegexOptions.IgnoreCase).Groups(1).Value
                Dim myEncoding As Encoding = Encoding.GetEncoding(If(charset = "", "utf-8", charset))
                Return Regex.Replace(Regex.Replace(pieces(1), "=\r?\n", ""), "(=[0-9A-Fa-f]{2})+",
                    Function(m) myEncoding.GetString(m.Value.Split({"="c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray()))
            End If
        Next
        Return ""
    End Function
End Class
