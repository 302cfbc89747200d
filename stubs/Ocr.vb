' Stand-in for the OCR library (Atalasoft.Ocr, Atalasoft.Ocr.Tesseract), which no registry serves: only
' the members that PrintHelperEx calls. Debian's tesseract reads the pages.
Imports System.IO
Imports System.Text
Imports Atalasoft.Imaging

Namespace Atalasoft.Ocr
    Public Class OcrDocumentProgressEventArgs
        Inherits EventArgs

        ''' <summary>Percent of the document done.</summary>
        Public Property Progress As Integer
        Public Property ProgressIsValid As Boolean
        Public Property Stage As String
    End Class

    Public MustInherit Class OcrEngine
        Implements IDisposable

        Public Event DocumentProgress(ByVal sender As Object, ByVal e As OcrDocumentProgressEventArgs)

        Public MustOverride Sub Initialize()

        ''' <summary>Reads every page of the source and writes its text, as mimeType, to outputFileName.</summary>
        Public MustOverride Sub Translate(ByVal source As FileSystemImageSource, ByVal mimeType As String, ByVal outputFileName As String)

        Protected Sub OnDocumentProgress(ByVal e As OcrDocumentProgressEventArgs)
            RaiseEvent DocumentProgress(Me, e)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Ocr.Tesseract
    Public Class Tesseract3Engine
        Inherits OcrEngine

        Private ReadOnly m_resourceFolder As String
        Private m_languageData As New List(Of String)

        Public Sub New(ByVal resourceFolder As String)
            m_resourceFolder = resourceFolder
        End Sub

        ''' <summary>Language data comes from the resource folder when it holds any, else from tesseract's own.</summary>
        Public Overrides Sub Initialize()
            If Directory.Exists(m_resourceFolder) AndAlso Directory.GetFiles(m_resourceFolder, "*.traineddata").Any() Then
                m_languageData = New List(Of String) From {"--tessdata-dir", m_resourceFolder}
            End If
        End Sub

        ''' <summary>Plain text only; DocumentProgress follows each page with the share of pages done.</summary>
        Public Overrides Sub Translate(ByVal source As FileSystemImageSource, ByVal mimeType As String, ByVal outputFileName As String)
            If mimeType <> "text/plain" Then Throw New NotSupportedException(mimeType)
            Dim folder As String = NewTempFolder()
            Try
                Run("convert", source.FileName, Path.Combine(folder, "page-%04d.png"))
                Dim pages() As String = Directory.GetFiles(folder).OrderBy(Function(f) f).ToArray()
                Dim text As New StringBuilder
                For index As Integer = 0 To pages.Length - 1
                    text.Append(Run("tesseract", {pages(index), "stdout"}.Concat(m_languageData).ToArray()))
                    OnDocumentProgress(New OcrDocumentProgressEventArgs With {.Progress = (index + 1) * 100 \ pages.Length, .ProgressIsValid = True, .Stage = "Recognition"})
                Next
                File.WriteAllText(outputFileName, text.ToString())
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub
    End Class
End Namespace
