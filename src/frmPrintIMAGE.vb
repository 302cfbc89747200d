Imports System.Drawing.Printing
Imports Atalasoft.Imaging

''' <summary>
''' Prints an image, every frame (every page of a multi-page TIFF) on its own sheet. Never shown.
''' </summary>
Public Class frmPrintIMAGE
    Inherits Form

    Public Function StartPrintingImages(ByVal fileName As String) As Boolean
        Dim myImage As New Workspace

        myImage.Open(fileName)
        StartPrintingImages = PrintImages(myImage.Images, fileName)
        myImage.Dispose()
    End Function

    ''' <summary>
    ''' Prints each image on its own sheet, scaled to fit the margins, and returns True when every
    ''' one was printed.
    ''' </summary>
    Friend Shared Function PrintImages(ByVal images As List(Of AtalaImage), ByVal documentName As String) As Boolean
        Dim printed As Integer = 0

        Using myDocument As PrintDocument = NewPrintDocument(documentName)
            AddHandler myDocument.PrintPage,
                Sub(sender As Object, e As PrintPageEventArgs)
                    Using page As Bitmap = images(printed).ToBitmap()
                        Dim scale As Double = Math.Min(e.MarginBounds.Width / page.Width, e.MarginBounds.Height / page.Height)
                        e.Graphics.DrawImage(page, e.MarginBounds.X, e.MarginBounds.Y, CInt(page.Width * scale), CInt(page.Height * scale))
                    End Using
                    printed += 1
                    e.HasMorePages = printed < images.Count
                End Sub
            myDocument.Print()
        End Using
        Return printed = images.Count
    End Function
End Class
