Imports Atalasoft.Imaging.Codec

' STUB: a small replacement for the parts of the Atalasoft imaging library (DotImage, DotAnnotate) that the
' processors call, and for the PDF-to-TIFF converter class they name (PdfToTiff.vb). An image is a System.Drawing
' bitmap (24 bits, so that it can be drawn on) with its resolution and the pixel format it stands for; TIFF pages are
' decoded and encoded with BitMiracle.LibTiff.NET (Group 4, LZW, none), since libgdiplus writes neither Group 4 nor
' extra tags. Annotations are kept in a page's XMP tag (700) or Wang tag (32932) in a plain encoding of this
' replacement's own, not in XMP or Wang's format, which no served package reads (see Annotate.vb).
Namespace Atalasoft.Imaging
    Public Delegate Sub ProgressEventHandler(sender As Object, e As EventArgs)

    Public Enum ResolutionUnit
        DotsPerInch
    End Enum

    Public Structure Dpi
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Units As ResolutionUnit

        Public Sub New(x As Double, y As Double, units As ResolutionUnit)
            Me.X = x
            Me.Y = y
            Me.Units = units
        End Sub
    End Structure

    ''' <summary>
    ''' The pixel format an image stands for; a bitonal image holds black and white pixels only.
    ''' </summary>
    Public Enum PixelFormat
        Pixel1bppIndexed
        Pixel8bppGrayscale
        Pixel24bppBgr
    End Enum

    Public Class AtalaImage
        Implements IDisposable

        Friend ReadOnly Bitmap As Bitmap
        Public Property PixelFormat As PixelFormat
        Public Property Resolution As Dpi

        Friend Sub New(bitmap As Bitmap, pixelFormat As PixelFormat, resolution As Dpi)
            Me.Bitmap = bitmap
            Me.PixelFormat = pixelFormat
            Me.Resolution = resolution
        End Sub

        ''' <summary>
        ''' The first page of a TIFF file.
        ''' </summary>
        Public Sub New(fileName As String)
            Me.New(Nothing, PixelFormat.Pixel24bppBgr, Nothing)
            Using stream = File.OpenRead(fileName)
                With TiffIO.ReadFrame(stream, 0)
                    Bitmap = .Bitmap
                    PixelFormat = .PixelFormat
                    Resolution = .Resolution
                End With
            End Using
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return Bitmap.Width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return Bitmap.Height
            End Get
        End Property

        Public Sub Save(fileName As String, encoder As ImageEncoder, progress As ProgressEventHandler)
            Using stream As New FileStream(fileName, FileMode.Create)
                Save(stream, encoder, progress)
            End Using
        End Sub

        Public Sub Save(stream As Stream, encoder As ImageEncoder, progress As ProgressEventHandler)
            encoder.Write(stream, {Me})
        End Sub

        ''' <summary>
        ''' A black-and-white copy: pixels darker than mid-grey become black (this image itself when already bitonal).
        ''' </summary>
        Friend Function ToBitonal() As AtalaImage
            If PixelFormat = PixelFormat.Pixel1bppIndexed Then Return Me
            Dim copy = New Bitmap(Width, Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Dim luminance = Pixels.Luminance(Bitmap)
            Pixels.SetBlackWhite(copy, Function(x, y) luminance(y * Width + x) < 128)
            Return New AtalaImage(copy, PixelFormat.Pixel1bppIndexed, Resolution)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Bitmap?.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' The frames of an image file, one at a time.
    ''' </summary>
    Public MustInherit Class ImageSource
        Implements IDisposable

        Public MustOverride ReadOnly Property Count As Integer
        Public MustOverride Function HasMoreImages() As Boolean
        Public MustOverride Function AcquireNext() As AtalaImage

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The pages of a TIFF file; the file is opened for each page read, so none stays open.
    ''' </summary>
    Public Class FileSystemImageSource
        Inherits ImageSource

        Private ReadOnly _fileName As String
        Private ReadOnly _count As Integer
        Private _next As Integer

        ''' <param name="loadAllFrames">True: every page of the file; False: its first page only.</param>
        Public Sub New(fileName As String, loadAllFrames As Boolean)
            _fileName = fileName
            Using stream = File.OpenRead(fileName)
                _count = If(loadAllFrames, TiffIO.FrameCount(stream), 1)
            End Using
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return _count
            End Get
        End Property

        Public Overrides Function HasMoreImages() As Boolean
            Return _next < _count
        End Function

        Public Overrides Function AcquireNext() As AtalaImage
            Using stream = File.OpenRead(_fileName)
                _next += 1
                Return TiffIO.ReadFrame(stream, _next - 1)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The pages of a TIFF file made black and white (pixels darker than mid-grey become black).
    ''' </summary>
    Public Class BitonalFileSystemImageSource
        Inherits FileSystemImageSource

        Public Sub New(fileName As String, loadAllFrames As Boolean)
            MyBase.New(fileName, loadAllFrames)
        End Sub

        Public Overrides Function AcquireNext() As AtalaImage
            Dim image = MyBase.AcquireNext()
            Dim bitonal = image.ToBitonal()
            If bitonal IsNot image Then image.Dispose()
            Return bitonal
        End Function
    End Class

    ''' <summary>
    ''' Reads and writes the pixels of 24-bit bitmaps.
    ''' </summary>
    Friend Module Pixels
        Friend Function Luminance(bitmap As Bitmap) As Byte()
            Dim rgb = GetRgb(bitmap)
            Dim result(bitmap.Width * bitmap.Height - 1) As Byte
            For i = 0 To result.Length - 1
                result(i) = CByte((299 * rgb(3 * i + 2) + 587 * rgb(3 * i + 1) + 114 * rgb(3 * i)) \ 1000)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Blue, green, red of each pixel, row after row.
        ''' </summary>
        Friend Function GetRgb(bitmap As Bitmap) As Byte()
            Dim result(3 * bitmap.Width * bitmap.Height - 1) As Byte
            Dim data = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            For y = 0 To bitmap.Height - 1
                Runtime.InteropServices.Marshal.Copy(data.Scan0 + y * data.Stride, result, 3 * y * bitmap.Width, 3 * bitmap.Width)
            Next
            bitmap.UnlockBits(data)
            Return result
        End Function

        Friend Sub SetRgb(bitmap As Bitmap, rgb As Byte())
            Dim data = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            For y = 0 To bitmap.Height - 1
                Runtime.InteropServices.Marshal.Copy(rgb, 3 * y * bitmap.Width, data.Scan0 + y * data.Stride, 3 * bitmap.Width)
            Next
            bitmap.UnlockBits(data)
        End Sub

        Friend Sub SetBlackWhite(bitmap As Bitmap, isBlack As Func(Of Integer, Integer, Boolean))
            Dim rgb(3 * bitmap.Width * bitmap.Height - 1) As Byte
            For y = 0 To bitmap.Height - 1
                For x = 0 To bitmap.Width - 1
                    Dim value As Byte = If(isBlack(x, y), CByte(0), CByte(255))
                    Dim i = 3 * (y * bitmap.Width + x)
                    rgb(i) = value : rgb(i + 1) = value : rgb(i + 2) = value
                Next
            Next
            SetRgb(bitmap, rgb)
        End Sub
    End Module
End Namespace

Namespace Atalasoft.Imaging.ImageProcessing
    Public Class ImageResults
        Public ReadOnly Property Image As AtalaImage

        Friend Sub New(image As AtalaImage)
            Me.Image = image
        End Sub
    End Class

    ''' <summary>
    ''' Scales an image to a size (bicubic); a bitonal image stays bitonal. The resolution is kept.
    ''' </summary>
    Public Class ResampleCommand
        Private ReadOnly _size As Size

        Public Sub New(size As Size)
            _size = size
        End Sub

        Public Function Apply(image As AtalaImage) As ImageResults
            Dim scaled As New Bitmap(_size.Width, _size.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Using graphics = System.Drawing.Graphics.FromImage(scaled), attributes As New System.Drawing.Imaging.ImageAttributes()
                attributes.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
                graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                graphics.DrawImage(image.Bitmap, New Rectangle(0, 0, _size.Width, _size.Height), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
            End Using
            If image.PixelFormat <> PixelFormat.Pixel1bppIndexed Then Return New ImageResults(New AtalaImage(scaled, image.PixelFormat, image.Resolution))
            Using grey As New AtalaImage(scaled, PixelFormat.Pixel24bppBgr, image.Resolution)
                Return New ImageResults(grey.ToBitonal())
            End Using
        End Function
    End Class
End Namespace

Namespace Atalasoft.Imaging.ImageProcessing.Document
    ''' <summary>
    ''' Adaptive binarisation: a pixel becomes black when it is 15 % darker than the mean of the square around it
    ''' (an eighth of the image's larger side), or darker than a quarter grey in any case.
    ''' </summary>
    Public Class DynamicThresholdCommand
        Public Function Apply(image As AtalaImage) As ImageResults
            Dim width = image.Width, height = image.Height
            Dim luminance = Pixels.Luminance(image.Bitmap)
            ' Sums of the luminance over the rectangle from (0, 0) to (x, y), exclusive.
            Dim sums(width, height) As Long
            For y = 1 To height
                For x = 1 To width
                    sums(x, y) = luminance((y - 1) * width + x - 1) + sums(x - 1, y) + sums(x, y - 1) - sums(x - 1, y - 1)
                Next
            Next
            Dim half = Math.Max(1, Math.Max(width, height) \ 16)
            Dim result As New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            Pixels.SetBlackWhite(result, Function(x, y)
                                             Dim x0 = Math.Max(0, x - half), x1 = Math.Min(width, x + half + 1)
                                             Dim y0 = Math.Max(0, y - half), y1 = Math.Min(height, y + half + 1)
                                             Dim sum = sums(x1, y1) - sums(x0, y1) - sums(x1, y0) + sums(x0, y0)
                                             Dim value = luminance(y * width + x)
                                             Return value < 64 OrElse value * (x1 - x0) * (y1 - y0) * 100L < sum * 85
                                         End Function)
            Return New ImageResults(New AtalaImage(result, PixelFormat.Pixel1bppIndexed, image.Resolution))
        End Function
    End Class
End Namespace
