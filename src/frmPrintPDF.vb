Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Pdf

''' <summary>
''' Prints the PDF m_fileName, every page on its own sheet. Never shown.
''' </summary>
Public Class frmPrintPDF
    Inherits Form

    Private m_document As Workspace
    Private m_printed As Boolean

    ''' <summary>
    ''' Opens the PDF, its pages rendered at 300 dpi.
    ''' </summary>
    Public Function InitializePDFs() As Boolean
        Dim decPDF As New PdfDecoder

        decPDF.Resolution = 300
        RegisteredDecoders.Decoders.Add(decPDF)
        m_document = New Workspace
        m_document.Open(m_fileName)
        Return True
    End Function

    Public Function StartPrintingPDFs() As Boolean
        m_printed = frmPrintIMAGE.PrintImages(m_document.Images, m_fileName)
        Return m_printed
    End Function

    ''' <summary>
    ''' Releases the pages; True when every page was printed.
    ''' </summary>
    Public Function FinishPrintingPDFs() As Boolean
        m_document.Dispose()
        m_document = Nothing
        Return m_printed
    End Function
End Class
