' Stand-in for the imaging library (Atalasoft.Imaging, .Codec, .Codec.Pdf, .ImageProcessing,
' .ImageProcessing.Filters), which no registry serves: only the members that PrintHelperEx calls.
' Pages are System.Drawing bitmaps; poppler's pdftoppm renders PDF pages, ImageMagick's convert writes
' TIFFs and applies the filters.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Pdf
Imports Atalasoft.Imaging.ImageProcessing

Namespace Atalasoft.Imaging
    Public Enum ResolutionUnit
        DotsPerInch
    End Enum

    Public Structure Dpi
        Public X, Y As Double
        Public Units As ResolutionUnit

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal units As ResolutionUnit)
            Me.X = x
            Me.Y = y
            Me.Units = units
        End Sub
    End Structure

    Public Class AtalaImage
        Private ReadOnly m_bitmap As Bitmap
        Public Property Resolution As Dpi

        Friend Sub New(ByVal bitmap As Bitmap, ByVal resolution As Dpi)
            m_bitmap = bitmap
            Me.Resolution = resolution
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return m_bitmap.Width
            End Get
        End Property

        Public ReadOnly Property Size As Size
            Get
                Return m_bitmap.Size
            End Get
        End Property

        ''' <summary>A copy of the page, for drawing; the caller disposes it.</summary>
        Public Function ToBitmap() As Bitmap
            Return New Bitmap(m_bitmap)
        End Function

        ''' <summary>Writes this page alone; no progress is reported.</summary>
        Public Sub Save(ByVal fileName As String, ByVal encoder As TiffEncoder, ByVal progress As Object)
            encoder.Write({Me}, fileName)
        End Sub

        ''' <summary>Writes the page as a PNG, for ImageMagick to read.</summary>
        Friend Sub SavePng(ByVal fileName As String)
            m_bitmap.Save(fileName, ImageFormat.Png)
        End Sub

        ''' <summary>Runs ImageMagick's convert on this page with the given arguments and returns the result.</summary>
        Friend Function Convert(ByVal ParamArray arguments() As String) As AtalaImage
            Dim folder As String = NewTempFolder()
            Try
                SavePng(Path.Combine(folder, "in.png"))
                Run("convert", {Path.Combine(folder, "in.png")}.Concat(arguments).Concat({Path.Combine(folder, "out.png")}).ToArray())
                Return New AtalaImage(LoadBitmap(Path.Combine(folder, "out.png")), Resolution)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Function

        Friend Shared Function LoadBitmap(ByVal fileName As String) As Bitmap
            Using picture As Image = Image.FromFile(fileName)
                Return New Bitmap(picture)
            End Using
        End Function
    End Class

    ''' <summary>A document's pages; Image is the current one, on which ApplyCommand acts.</summary>
    Public Class Workspace
        Implements IDisposable

        Public ReadOnly Property Images As New List(Of AtalaImage)
        Public Property Image As AtalaImage

        ''' <summary>
        ''' A PDF is rendered at the Resolution of the PdfDecoder registered last, one image a page;
        ''' any other image is read by System.Drawing, one image a frame.
        ''' </summary>
        Public Sub Open(ByVal fileName As String)
            If Path.GetExtension(fileName).ToUpper() = ".PDF" Then
                Dim decoder As PdfDecoder = RegisteredDecoders.Decoders.OfType(Of PdfDecoder)().LastOrDefault()
                If decoder Is Nothing Then Throw New InvalidOperationException("No decoder is registered for " & fileName)
                Dim folder As String = NewTempFolder()
                Try
                    Run("pdftoppm", "-r", CStr(decoder.Resolution), "-png", fileName, Path.Combine(folder, "page"))
                    For Each page As String In Directory.GetFiles(folder).OrderBy(Function(f) f)
                        Images.Add(New AtalaImage(AtalaImage.LoadBitmap(page), New Dpi(decoder.Resolution, decoder.Resolution, ResolutionUnit.DotsPerInch)))
                    Next
                Finally
                    Directory.Delete(folder, True)
                End Try
            Else
                Using picture As System.Drawing.Image = System.Drawing.Image.FromFile(fileName)
                    Dim frames As New FrameDimension(picture.FrameDimensionsList(0))
                    For frame As Integer = 0 To picture.GetFrameCount(frames) - 1
                        picture.SelectActiveFrame(frames, frame)
                        Images.Add(New AtalaImage(New Bitmap(picture), New Dpi(picture.HorizontalResolution, picture.VerticalResolution, ResolutionUnit.DotsPerInch)))
                    Next
                End Using
            End If
            Image = Images(0)
        End Sub

        ''' <summary>Applies the command to the current image; the result takes its place.</summary>
        Public Sub ApplyCommand(ByVal command As ImageCommand)
            Dim result As AtalaImage = Image.Convert(command.Arguments)
            Images(Images.IndexOf(Image)) = result
            Image = result
        End Sub

        ''' <summary>Writes every page into one multi-page file.</summary>
        Public Sub Save(ByVal fileName As String, ByVal encoder As TiffEncoder)
            encoder.Write(Images, fileName)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Images.Clear()
            Image = Nothing
        End Sub
    End Class

    ''' <summary>Names the image file that an OCR engine reads.</summary>
    Public Class FileSystemImageSource
        Implements IDisposable

        Public ReadOnly FileName As String

        Public Sub New(ByVal fileName As String, ByVal loadAllFrames As Boolean)
            Me.FileName = fileName
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Imaging.Codec
    Public Class RegisteredDecoders
        Public Shared ReadOnly Property Decoders As New List(Of Object)
    End Class

    Public Enum TiffCompression
        None
        Lzw
    End Enum

    Public Class TiffEncoder
        Public Property Compression As TiffCompression
        ''' <summary>Used by JPEG compression, which this stand-in does not write.</summary>
        Public Property JpegQuality As Integer

        ''' <summary>ImageMagick writes the pages, each at its resolution, into one TIFF.</summary>
        Friend Sub Write(ByVal pages As IList(Of AtalaImage), ByVal fileName As String)
            Dim folder As String = NewTempFolder()
            Try
                Dim arguments As New List(Of String) From {"-units", "PixelsPerInch"}
                For index As Integer = 0 To pages.Count - 1
                    Dim page As String = Path.Combine(folder, index & ".png")
                    pages(index).SavePng(page)
                    arguments.AddRange({"-density", pages(index).Resolution.X & "x" & pages(index).Resolution.Y, page})
                Next
                arguments.AddRange({"-alpha", "remove", "-compress", Compression.ToString(), fileName})
                Run("convert", arguments.ToArray())
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Imaging.Codec.Pdf
    ''' <summary>Once registered, lets a Workspace open PDFs, rendered at Resolution dots per inch.</summary>
    Public Class PdfDecoder
        Implements IDisposable

        Public Property Resolution As Integer

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Imaging.ImageProcessing
    Public Enum ResampleMethod
        BiCubic
    End Enum

    ''' <summary>A change to an image, carried out by ImageMagick's convert with these arguments.</summary>
    Public MustInherit Class ImageCommand
        Friend ReadOnly Arguments() As String

        Protected Sub New(ByVal ParamArray arguments() As String)
            Me.Arguments = arguments
        End Sub
    End Class

    ''' <summary>Resizes to the given width, keeping the aspect ratio, into an RGB image.</summary>
    Public Class ResampleColormappedToRgbCommand
        Inherits ImageCommand

        ''' <summary>Every pixel format is taken here, whatever its value.</summary>
        Public Property ApplyToAnyPixelFormat As Boolean

        Public Sub New(ByVal width As Integer, ByVal method As ResampleMethod)
            ' BiCubic, the one method offered, is ImageMagick's Cubic filter.
            MyBase.New("-filter", "Cubic", "-resize", CStr(width), "-type", "TrueColor")
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Imaging.ImageProcessing.Filters
    Public Class BlurGaussianCommand
        Inherits ImageCommand

        Public Sub New(ByVal radius As Double)
            MyBase.New("-gaussian-blur", "0x" & radius)
        End Sub
    End Class

    Public Class UnsharpMaskCommand
        Inherits ImageCommand

        ''' <summary>threshold in levels of 255, radius in pixels, amount as a factor of the difference.</summary>
        Public Sub New(ByVal threshold As Integer, ByVal radius As Double, ByVal amount As Double)
            MyBase.New("-unsharp", "0x" & radius & "+" & amount & "+" & threshold / 255)
        End Sub
    End Class
End Namespace
