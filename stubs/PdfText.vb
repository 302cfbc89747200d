' Stand-in for the PDF text library (Atalasoft.Pdf.TextExtract), which no registry serves: only the
' members that PrintHelperEx calls. poppler's pdftotext reads the text.
Imports System.IO

Namespace Atalasoft.Pdf.TextExtract
    Public Class PdfTextDocument
        Implements IDisposable

        Private ReadOnly m_text As String

        Public Sub New(ByVal stream As Stream)
            Dim fileName As String = Path.GetTempFileName()
            Try
                Using copy As FileStream = File.Create(fileName)
                    stream.CopyTo(copy)
                End Using
                m_text = Run("pdftotext", "-enc", "UTF-8", fileName, "-")
            Finally
                File.Delete(fileName)
            End Try
        End Sub

        ''' <summary>A reader of all the document's text.</summary>
        Public Function GetPdfTextReader() As PdfTextReader
            Return New PdfTextReader(m_text)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PdfTextReader
        Inherits StringReader

        Friend Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub
    End Class
End Namespace
