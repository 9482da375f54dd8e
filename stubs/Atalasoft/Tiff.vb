Imports Atalasoft.Imaging.Metadata
Imports LibTiff = BitMiracle.LibTiff.Classic

Namespace Atalasoft.Imaging.Codec
    Public MustInherit Class ImageEncoder
        Friend MustOverride Sub Write(stream As Stream, images As IEnumerable(Of AtalaImage))
    End Class

    ''' <summary>
    ''' The enumeration has only these four members here; DotImage's TiffCompression also offers
    ''' further schemes such as JPEG.
    ''' </summary>
    Public Enum TiffCompression
        ''' <summary>Group 4 for bitonal images, LZW for others.</summary>
        [Default]
        NoCompression
        Lzw
        Group4FaxEncoding
    End Enum

    ''' <summary>
    ''' Writes images as the pages of a TIFF file. Group 4 makes every page bitonal first (pixels darker than
    ''' mid-grey become black). TiffTags: a PhotometricInterpretation of 1 writes bitonal pages BlackIsZero (else
    ''' WhiteIsZero); XMP and Wang tags are written to every page.
    ''' </summary>
    Public Class TiffEncoder
        Inherits ImageEncoder

        Public Property Compression As TiffCompression
        Public Property TiffTags As New TiffTagCollection()

        Public Sub New()
        End Sub

        Public Sub New(compression As TiffCompression)
            Me.Compression = compression
        End Sub

        ''' <summary>
        ''' The progress handler is ignored and never called in this stub, whereas DotImage raises
        ''' progress through it while encoding; the other Save and TiffDecoder.Read ignore it in the
        ''' same way.
        ''' </summary>
        Public Sub Save(stream As Stream, image As AtalaImage, progress As ProgressEventHandler)
            Write(stream, {image})
        End Sub

        Public Sub Save(stream As Stream, images As ImageSource, progress As ProgressEventHandler)
            Dim pages As New List(Of AtalaImage)
            While images.HasMoreImages()
                pages.Add(images.AcquireNext())
            End While
            Write(stream, pages)
        End Sub

        Friend Overrides Sub Write(stream As Stream, images As IEnumerable(Of AtalaImage))
            TiffIO.Write(stream, images.Select(Function(image) New TiffIO.Page With {.Image = image, .Tags = TiffTags, .Compression = _CompressionFor(image)}))
        End Sub

        Private Function _CompressionFor(image As AtalaImage) As LibTiff.Compression
            Select Case Compression
                Case TiffCompression.Group4FaxEncoding : Return LibTiff.Compression.CCITTFAX4
                Case TiffCompression.Lzw : Return LibTiff.Compression.LZW
                Case TiffCompression.NoCompression : Return LibTiff.Compression.NONE
                Case Else : Return If(image.PixelFormat = PixelFormat.Pixel1bppIndexed, LibTiff.Compression.CCITTFAX4, LibTiff.Compression.LZW)
            End Select
        End Function
    End Class

    Public Class TiffDecoder
        ''' <summary>
        ''' A tag of a page of the file (Compression and PhotometricInterpretation as numbers, XMP and Wang as bytes),
        ''' Nothing when the page has no such tag.
        ''' </summary>
        Public Shared Function GetTiffTag(tagId As TiffTagID, fileName As String, frameIndex As Integer) As TiffTag
            Using stream = File.OpenRead(fileName)
                ' Only the Compression, PhotometricInterpretation, XMP and Wang tags are read
                ' here, so any other tag id gives Nothing even when the page holds that tag,
                ' unlike DotImage, which returns any tag present in the page's directory.
                Return TiffIO.ReadTags(stream, frameIndex).LookupTag(tagId)
            End Using
        End Function

        Public Function GetFrameCount(stream As Stream) As Integer
            Return TiffIO.FrameCount(stream)
        End Function

        Public Function Read(stream As Stream, frameIndex As Integer, progress As ProgressEventHandler) As AtalaImage
            Return TiffIO.ReadFrame(stream, frameIndex)
        End Function
    End Class
End Namespace

Namespace Atalasoft.Imaging.Codec.Tiff
    ''' <summary>
    ''' The tags of each page of a TIFF file.
    ''' </summary>
    Public Class TiffFile
        Public ReadOnly Property Images As New List(Of TiffDirectory)

        Public Sub Read(stream As Stream)
            Images.Clear()
            For i = 0 To TiffIO.FrameCount(stream) - 1
                ' Each directory lists only those four tags in this stub, while DotImage's
                ' TiffDirectory carries every tag of the page.
                Images.Add(New TiffDirectory(TiffIO.ReadTags(stream, i)))
            Next
        End Sub
    End Class

    Public Class TiffDirectory
        Public ReadOnly Property Tags As TiffTagCollection

        Friend Sub New(tags As TiffTagCollection)
            Me.Tags = tags
        End Sub
    End Class

    Public Class TiffDocument
        ''' <summary>
        ''' Writes the pages of the files, in order, into one TIFF file; each page keeps its compression (Group 4,
        ''' LZW or none; LZW for any other) and its XMP and Wang tags.
        ''' </summary>
        Public Shared Sub Combine(outputFile As String, inputFiles As String())
            Dim pages As New List(Of TiffIO.Page)
            For Each inputFile In inputFiles
                Using stream = File.OpenRead(inputFile)
                    For i = 0 To TiffIO.FrameCount(stream) - 1
                        Dim tags = TiffIO.ReadTags(stream, i)
                        Dim compression = CType(Convert.ToInt32(tags.LookupTag(TiffTagID.Compression).Data), LibTiff.Compression)
                        If compression <> LibTiff.Compression.CCITTFAX4 AndAlso compression <> LibTiff.Compression.NONE Then compression = LibTiff.Compression.LZW
                        pages.Add(New TiffIO.Page With {.Image = TiffIO.ReadFrame(stream, i), .Tags = tags, .Compression = compression})
                    Next
                End Using
            Next
            Using stream As New FileStream(outputFile, FileMode.Create)
                TiffIO.Write(stream, pages)
            End Using
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Imaging.Metadata
    ''' <summary>
    ''' Only four tag ids are defined here; DotImage's TiffTagID names the standard TIFF tags and
    ''' many more.
    ''' </summary>
    Public Enum TiffTagID
        Compression = 259
        PhotometricInterpretation = 262
        XMP = 700
        WangAnnotation = 32932
    End Enum

    Public Class TiffTag
        Public ReadOnly Property Id As TiffTagID
        Public Property Data As Object

        Public Sub New(id As TiffTagID, data As Object)
            Me.Id = id
            Me.Data = data
        End Sub
    End Class

    Public Class TiffTagCollection
        Inherits ObjectModel.Collection(Of TiffTag)

        ''' <summary>
        ''' The tag with that id, Nothing when there is none.
        ''' </summary>
        Public Function LookupTag(id As TiffTagID) As TiffTag
            Return Me.FirstOrDefault(Function(t) t.Id = id)
        End Function
    End Class
End Namespace

Namespace Atalasoft.Imaging
    ''' <summary>
    ''' TIFF pages in and out through LibTiff.NET.
    ''' </summary>
    Friend Module TiffIO
        Friend Class Page
            Public Image As AtalaImage
            Public Tags As TiffTagCollection
            Public Compression As LibTiff.Compression
        End Class

        Private ReadOnly _wangField As New LibTiff.TiffFieldInfo(CType(TiffTagID.WangAnnotation, LibTiff.TiffTag), -1, -1, LibTiff.TiffType.BYTE, LibTiff.FieldBit.Custom, True, True, "WangAnnotation")
        Private ReadOnly _parentExtender As LibTiff.Tiff.TiffExtendProc = LibTiff.Tiff.SetTagExtender(AddressOf _ExtendTags)

        ''' <summary>
        ''' Makes the Wang annotation tag known to LibTiff, so that it is read and written like XMP.
        ''' </summary>
        Private Sub _ExtendTags(tiff As LibTiff.Tiff)
            tiff.MergeFieldInfo({_wangField}, 1)
            _parentExtender?.Invoke(tiff)
        End Sub

        ''' <summary>
        ''' Leaves the caller's stream open when LibTiff is done with it.
        ''' </summary>
        Private Class KeepOpenStream
            Inherits LibTiff.TiffStream

            Public Overrides Sub Close(clientData As Object)
            End Sub
        End Class

        Private Function _Open(stream As Stream, mode As String) As LibTiff.Tiff
            stream.Seek(0, SeekOrigin.Begin)
            Dim tiff = LibTiff.Tiff.ClientOpen("image", mode, stream, New KeepOpenStream())
            If tiff Is Nothing Then Throw New InvalidDataException("The stream holds no TIFF image.")
            Return tiff
        End Function

        Private Function _OpenFrame(stream As Stream, index As Integer) As LibTiff.Tiff
            Dim tiff = _Open(stream, "r")
            If index < 0 OrElse Not tiff.SetDirectory(CShort(index)) Then
                tiff.Dispose()
                Throw New ArgumentOutOfRangeException(NameOf(index), $"The TIFF image has no page {index}.")
            End If
            Return tiff
        End Function

        Friend Function FrameCount(stream As Stream) As Integer
            Using tiff = _Open(stream, "r")
                Return tiff.NumberOfDirectories()
            End Using
        End Function

        Friend Function ReadTags(stream As Stream, index As Integer) As TiffTagCollection
            Dim tags As New TiffTagCollection()
            Using tiff = _OpenFrame(stream, index)
                tags.Add(New TiffTag(TiffTagID.Compression, tiff.GetFieldDefaulted(LibTiff.TiffTag.COMPRESSION)(0).ToInt()))
                Dim photometric = tiff.GetField(LibTiff.TiffTag.PHOTOMETRIC)
                If photometric IsNot Nothing Then tags.Add(New TiffTag(TiffTagID.PhotometricInterpretation, photometric(0).ToInt()))
                For Each id In {TiffTagID.XMP, TiffTagID.WangAnnotation}
                    Dim value = tiff.GetField(CType(id, LibTiff.TiffTag))
                    If value IsNot Nothing Then tags.Add(New TiffTag(id, value(1).GetBytes()))
                Next
            End Using
            Return tags
        End Function

        Friend Function ReadFrame(stream As Stream, index As Integer) As AtalaImage
            Using tiff = _OpenFrame(stream, index)
                Dim width = tiff.GetField(LibTiff.TiffTag.IMAGEWIDTH)(0).ToInt()
                Dim height = tiff.GetField(LibTiff.TiffTag.IMAGELENGTH)(0).ToInt()
                Dim raster(width * height - 1) As Integer
                If Not tiff.ReadRGBAImageOriented(width, height, raster, LibTiff.Orientation.TOPLEFT) Then
                    Throw New InvalidDataException($"Page {index} of the TIFF image cannot be decoded.")
                End If
                Dim rgb(3 * raster.Length - 1) As Byte
                For i = 0 To raster.Length - 1
                    rgb(3 * i) = CByte((raster(i) >> 16) And &HFF)
                    rgb(3 * i + 1) = CByte((raster(i) >> 8) And &HFF)
                    rgb(3 * i + 2) = CByte(raster(i) And &HFF)
                Next
                Dim bitmap As New Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                Pixels.SetRgb(bitmap, rgb)

                Dim bits = tiff.GetFieldDefaulted(LibTiff.TiffTag.BITSPERSAMPLE)(0).ToInt()
                Dim samples = tiff.GetFieldDefaulted(LibTiff.TiffTag.SAMPLESPERPIXEL)(0).ToInt()
                Dim format = If(bits = 1 AndAlso samples = 1, PixelFormat.Pixel1bppIndexed, If(samples = 1, PixelFormat.Pixel8bppGrayscale, PixelFormat.Pixel24bppBgr))
                Return New AtalaImage(bitmap, format, _ReadResolution(tiff))
            End Using
        End Function

        ''' <summary>
        ''' The page's resolution in dots per inch; 96 where the page has none.
        ''' </summary>
        Private Function _ReadResolution(tiff As LibTiff.Tiff) As Dpi
            Dim x = tiff.GetField(LibTiff.TiffTag.XRESOLUTION), y = tiff.GetField(LibTiff.TiffTag.YRESOLUTION)
            If x Is Nothing OrElse y Is Nothing Then Return New Dpi(96, 96, ResolutionUnit.DotsPerInch)
            Dim unit = tiff.GetFieldDefaulted(LibTiff.TiffTag.RESOLUTIONUNIT)
            Dim factor = If(unit IsNot Nothing AndAlso unit(0).ToInt() = LibTiff.ResUnit.CENTIMETER, 2.54, 1.0)
            Return New Dpi(Math.Round(x(0).ToFloat() * factor, 2), Math.Round(y(0).ToFloat() * factor, 2), ResolutionUnit.DotsPerInch)
        End Function

        Friend Sub Write(stream As Stream, pages As IEnumerable(Of Page))
            ' LibTiff places the directories by absolute offsets: the file is made in memory first.
            Using buffer As New MemoryStream()
                Using tiff = _Open(buffer, "w")
                    Dim pageList = pages.ToList()
                    For pageIndex = 0 To pageList.Count - 1
                        _WritePage(tiff, pageList(pageIndex), pageIndex, pageList.Count)
                    Next
                End Using
                Dim bytes = buffer.ToArray()
                stream.Write(bytes, 0, bytes.Length)
            End Using
        End Sub

        Private Sub _WritePage(tiff As LibTiff.Tiff, page As Page, pageIndex As Integer, pageCount As Integer)
            Dim image = page.Image
            Dim bitonal = page.Compression = LibTiff.Compression.CCITTFAX4 OrElse image.PixelFormat = PixelFormat.Pixel1bppIndexed
            Dim pixelSource = If(bitonal, image.ToBitonal(), image)
            Dim rgb = Pixels.GetRgb(pixelSource.Bitmap)
            If pixelSource IsNot image Then pixelSource.Dispose()
            Dim width = image.Width, height = image.Height
            tiff.SetField(LibTiff.TiffTag.IMAGEWIDTH, width)
            tiff.SetField(LibTiff.TiffTag.IMAGELENGTH, height)
            tiff.SetField(LibTiff.TiffTag.COMPRESSION, page.Compression)
            tiff.SetField(LibTiff.TiffTag.XRESOLUTION, CSng(image.Resolution.X))
            tiff.SetField(LibTiff.TiffTag.YRESOLUTION, CSng(image.Resolution.Y))
            tiff.SetField(LibTiff.TiffTag.RESOLUTIONUNIT, LibTiff.ResUnit.INCH)
            tiff.SetField(LibTiff.TiffTag.SUBFILETYPE, LibTiff.FileType.PAGE)
            tiff.SetField(LibTiff.TiffTag.PAGENUMBER, pageIndex, pageCount)
            ' Only the XMP and Wang tags of TiffTags reach the file, and PhotometricInterpretation
            ' only picks the bitonal polarity. Any other tag in the collection is dropped in this
            ' stub, whereas DotImage writes the collection's tags.
            For Each id In {TiffTagID.XMP, TiffTagID.WangAnnotation}
                Dim tag = page.Tags?.LookupTag(id)
                If tag IsNot Nothing Then
                    Dim bytes = If(TypeOf tag.Data Is String, Text.Encoding.UTF8.GetBytes(CStr(tag.Data)), CType(tag.Data, Byte()))
                    tiff.SetField(CType(id, LibTiff.TiffTag), bytes.Length, bytes)
                End If
            Next

            Dim row As Byte()
            If bitonal Then
                Dim photometric = page.Tags?.LookupTag(TiffTagID.PhotometricInterpretation)
                Dim blackIsZero = photometric IsNot Nothing AndAlso Convert.ToInt32(photometric.Data) = 1
                tiff.SetField(LibTiff.TiffTag.BITSPERSAMPLE, 1)
                tiff.SetField(LibTiff.TiffTag.SAMPLESPERPIXEL, 1)
                tiff.SetField(LibTiff.TiffTag.PHOTOMETRIC, If(blackIsZero, LibTiff.Photometric.MINISBLACK, LibTiff.Photometric.MINISWHITE))
                tiff.SetField(LibTiff.TiffTag.ROWSPERSTRIP, height)
                For y = 0 To height - 1
                    row = New Byte((width + 7) \ 8 - 1) {}
                    For x = 0 To width - 1
                        Dim isBlack = rgb(3 * (y * width + x)) < 128
                        If isBlack <> blackIsZero Then row(x \ 8) = row(x \ 8) Or CByte(&H80 >> (x Mod 8))
                    Next
                    tiff.WriteScanline(row, y)
                Next
            Else
                tiff.SetField(LibTiff.TiffTag.BITSPERSAMPLE, 8)
                tiff.SetField(LibTiff.TiffTag.SAMPLESPERPIXEL, 3)
                tiff.SetField(LibTiff.TiffTag.PHOTOMETRIC, LibTiff.Photometric.RGB)
                tiff.SetField(LibTiff.TiffTag.PLANARCONFIG, LibTiff.PlanarConfig.CONTIG)
                tiff.SetField(LibTiff.TiffTag.ROWSPERSTRIP, tiff.DefaultStripSize(0))
                For y = 0 To height - 1
                    row = New Byte(3 * width - 1) {}
                    For x = 0 To width - 1
                        row(3 * x) = rgb(3 * (y * width + x) + 2)
                        row(3 * x + 1) = rgb(3 * (y * width + x) + 1)
                        row(3 * x + 2) = rgb(3 * (y * width + x))
                    Next
                    tiff.WriteScanline(row, y)
                Next
            End If
            tiff.WriteDirectory()
        End Sub
    End Module
End Namespace
