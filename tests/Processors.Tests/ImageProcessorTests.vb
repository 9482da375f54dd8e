Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Metadata
Imports DocuProCommon.Core
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.Events

Namespace Processors.Tests
    ''' <summary>
    ''' Covers image rows only, in the shared database collection with its fixture.
    ''' </summary>
    <Collection("Database")>
    Public Class ImageProcessorRecordTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As ImageProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New ImageProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' AddImageEntity fills ImageId on the entity, which the tests read back.
        ''' </summary>
        Private Function _Add(documentId As Integer, page As Integer, relativePath As String, fileName As String) As ImageEntity
            Dim image As New ImageEntity With {.DocumentId = documentId, .PageNumber = page, .RelativePath = relativePath, .Filename = fileName}
            _processor.AddImageEntity(image)
            Return image
        End Function

        <Fact>
        Public Sub ImageRecordsAreAddedReadByDocumentUpdatedAndStamped()
            ' Pages are added out of order to show that reads come back ordered by page.
            _Add(100001, 2, "R100001", "0002.tif")
            Dim first = _Add(100001, 1, "R100001", "0001.tif")
            _Add(100002, 1, "R100002", "0001.tif")
            Assert.True(first.ImageId > 0)
            Assert.Equal({"0001.tif", "0002.tif"}, _processor.GetImagesByDocumentId(100001).Select(Function(i) i.Filename))
            ' GetImagesForDocuments orders by document, then page, whatever order the ids are
            ' passed in.
            Assert.Equal({"100001 1", "100001 2", "100002 1"}, _processor.GetImagesForDocuments(New List(Of Integer) From {100002, 100001}).Select(Function(i) $"{i.DocumentId} {i.PageNumber}"))

            first.Filename = "0001a.tif"
            ' UpdateImage writes the new name without stamping LastModified.
            ' UpdateLastModifiedDateToNow(100001, 2) then stamps only page 2, as the next
            ' assertion shows.
            _processor.UpdateImage(first)
            _processor.UpdateLastModifiedDateToNow(100001, 2)
            Assert.Equal({"0001a.tif False", "0002.tif True"}, _processor.GetImageEntitiesForDocument(100001).Select(Function(i) $"{i.Filename} {i.LastModified.HasValue}"))

            ' GetImageTypeEntities returns every type, including one inserted directly by the
            ' fixture.
            _db.Insert(New ImageTypeEntity With {.Name = "Image type 100001"})
            Assert.Contains(_processor.GetImageTypeEntities(), Function(t) t.Name = "Image type 100001")
        End Sub

        <Fact>
        Public Sub ImagesAreFoundByFolderAndTheirFileAndPathCorrected()
            Dim image = _Add(100003, 1, "P100003\A", "1.tif")
            _Add(100003, 2, "P100003\A\01", "2.tif")
            _Add(100003, 3, "P100003\AB", "3.tif")
            ' GetImagesByPath matches the folder and its subfolders, but not a sibling that only
            ' shares the prefix. So A and A\01 match and AB does not.
            Assert.Equal({"1.tif", "2.tif"}, _processor.GetImagesByPath("P100003\A").Select(Function(i) i.Filename))

            ' UpdateImageFileAndPath moves the row to the new folder and name while keeping its
            ' key and document.
            _processor.UpdateImageFileAndPath(image.ImageId, "P100003\B", "0001.tif")
            Assert.Equal({$"{image.ImageId} 100003 P100003\B 0001.tif"}, _processor.GetImagesByPath("P100003\B").Select(Function(i) $"{i.ImageId} {i.DocumentId} {i.RelativePath} {i.Filename}"))
        End Sub

        <Fact>
        Public Sub PrintInfosListTheDocumentsPagesWithItsNumber()
            Dim document As New DocumentEntity With {.DocumentNumber = "IMG-PRINT-1"}
            _db.Insert(document)
            _Add(document.DocumentId, 2, "Print", "b.tif")
            _Add(document.DocumentId, 1, "Print", "a.tif")
            ' Each print info pairs the document's number with one page, in page order.
            Assert.Equal({"IMG-PRINT-1 1 Print a.tif", "IMG-PRINT-1 2 Print b.tif"},
                _processor.GetPrintImageInfosForDocument(document.DocumentId).Select(Function(i) $"{i.DocumentNumber} {i.PageNumber} {i.RelativePath} {i.Filename}"))
        End Sub
    End Class

    ''' <summary>
    ''' Conversions and the annotation extract, on images made here. The extract uses the WinForms viewer control:
    ''' these tests need an X display (xvfb-run).
    ''' </summary>
    Public Class ImageProcessorFileTests
        Implements IDisposable

        ''' <summary>
        ''' Each instance works in its own temp folder, which Dispose deletes with everything in it.
        ''' </summary>
        Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "imageprocessor_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _source As String = Path.Combine(_folder, "source")
        Private ReadOnly _output As String = Path.Combine(_folder, "output")
        ' The file jobs reach no database.
        Private ReadOnly _processor As New ImageProcessor(String.Empty)

        Public Sub New()
            ' The "sub" folder lets the extract test show that files in subfolders are scanned
            ' too.
            Directory.CreateDirectory(Path.Combine(_source, "sub"))
            Directory.CreateDirectory(_output)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_folder, True)
        End Sub

        ''' <summary>
        ''' A black page, 60 x 40, saved by System.Drawing (uncompressed), then with the annotation tags if any.
        ''' </summary>
        Private Function _Tiff(name As String, Optional xmp As String = Nothing, Optional wang As String = Nothing) As String
            Dim file = Path.Combine(_source, name)
            Using bitmap As New Bitmap(60, 40), graphics = Drawing.Graphics.FromImage(bitmap)
                ' A new Bitmap starts transparent. Clear makes every pixel opaque black, the
                ' background that burned boxes are checked against.
                graphics.Clear(Color.Black)
                bitmap.Save(file, ImageFormat.Tiff)
            End Using
            If xmp Is Nothing AndAlso wang Is Nothing Then Return file
            ' Atalasoft re-saves the file carrying an XMP tag, a Wang tag, or both. Without
            ' either, the file stays as System.Drawing wrote it.
            Dim encoder As New TiffEncoder()
            If xmp IsNot Nothing Then encoder.TiffTags.Add(New TiffTag(TiffTagID.XMP, xmp))
            If wang IsNot Nothing Then encoder.TiffTags.Add(New TiffTag(TiffTagID.WangAnnotation, wang))
            Using image As New AtalaImage(file)
                image.Save(file, encoder, Nothing)
            End Using
            Return file
        End Function

        ''' <summary>
        ''' An annotation in the stand-in's tag encoding (Kind|X|Y|Width|Height|Fill|CreationTime|Text).
        ''' </summary>
        Private Shared Function _Note(kind As String, x As Integer, fill As String, Optional text As String = "") As String
            ' Every note has Y 2, width 8, height 6 and the same creation time, so notes differ
            ' only in kind, X, fill and text.
            Return $"{kind}|{x}|2|8|6|{fill}|2024-03-05T06:07:08|{text}" & vbLf
        End Function

        Private Function _OutputLines(prefix As String) As String()
            ' Requiring "_2" after the prefix keeps AnnotationRedactionExtract from also matching
            ' the _FailedImages and _ImagesWithWangTags files. Single insists on one match, and
            ' Nothing means no such file was written.
            Dim files = Directory.GetFiles(_output, prefix & "_2*.txt")
            Return If(files.Length = 0, Nothing, File.ReadAllLines(files.Single()))
        End Function

        Private Shared Function _Pixel(file As String, x As Integer, y As Integer) As Integer
            Using bitmap As New Bitmap(file)
                Return bitmap.GetPixel(x, y).ToArgb()
            End Using
        End Function

        Private Shared Function _Compression(file As String) As Integer
            Using image = Drawing.Image.FromFile(file)
                ' Tag 259 is the TIFF Compression field, a 16-bit value in which 4 means CCITT
                ' Group 4.
                Return BitConverter.ToUInt16(image.GetPropertyItem(259).Value, 0)
            End Using
        End Function

        <Fact>
        Public Sub ConvertTifToG4KeepsTheOriginalUnderAFreeNameAndLeavesGroup4Alone()
            Dim page = _Tiff("page.tif")
            Dim originalBytes = File.ReadAllBytes(page)
            ' The name page_original.tif is already taken, so the original must move to
            ' page_original_1.tif.
            File.WriteAllText(Path.Combine(_source, "page_original.tif"), "taken")

            ' ConvertTifToG4 rewrites the file in place as Group 4. It returns the path of the
            ' moved original, whose bytes are unchanged.
            Dim moved = _processor.ConvertTifToG4(page)
            Assert.Equal(Path.Combine(_source, "page_original_1.tif"), moved)
            Assert.Equal(originalBytes, File.ReadAllBytes(moved))
            Assert.Equal(4, _Compression(page))
            Assert.Equal(Color.Black.ToArgb(), _Pixel(page, 30, 20))

            ' A file already in Group 4 is left alone: the call returns an empty string and makes
            ' no further copy.
            Assert.Equal("", _processor.ConvertTifToG4(page))
            Assert.False(File.Exists(Path.Combine(_source, "page_original_2.tif")))
        End Sub

        <Fact>
        Public Sub ChangeImageResolutionScalesByTheDpiRatioTruncatingAndStampsTheTarget()
            Dim file = Path.Combine(_source, "wide.tif")
            Using bitmap As New Bitmap(101, 50)
                bitmap.Save(file, ImageFormat.Tiff)
            End Using
            ' The source claims 200 dpi in both directions.
            Dim source As New AtalaImage(file) With {.Resolution = New Dpi(200, 200, ResolutionUnit.DotsPerInch)}

            ' Each side scales by target dpi over source dpi and truncates. Width 101 × 300 / 200
            ' = 151.5 gives 151, height 50 × 100 / 200 = 25, and the result carries 300 x 100.
            Dim result = _processor.ChangeImageResolution(300, 100, source)
            Assert.Equal("151 x 25 at 300 x 100", $"{result.Width} x {result.Height} at {result.Resolution.X} x {result.Resolution.Y}")
        End Sub

        <Fact>
        Public Sub ConvertPdfToTiffRendersEveryPageAsGroup4()
            ' Two pages of one inch, each with a black square in the lower left quarter.
            Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R 4 0 R] /Count 2 >>"}
            objects.AddRange({"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 72 72] /Contents 5 0 R >>", "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 72 72] /Contents 5 0 R >>",
                "<< /Length 14 >>" & vbLf & "stream" & vbLf & "0 0 36 36 re f" & vbLf & "endstream"})
            Dim pdf As New System.Text.StringBuilder("%PDF-1.4" & vbLf)
            ' The xref table needs each object's byte offset. The text is ASCII, so the builder's
            ' length before each object is that offset.
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append($"{i + 1} 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            ' Entry 0 is the standard free list head, followed by one ten-digit in-use entry per
            ' object; startxref points back at the table.
            pdf.Append($"xref" & vbLf & $"0 {objects.Count + 1}" & vbLf & "0000000000 65535 f " & vbLf)
            offsets.ForEach(Sub(offset) pdf.Append($"{offset:D10} 00000 n " & vbLf))
            pdf.Append($"trailer << /Size {objects.Count + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & $"{xref}" & vbLf & "%%EOF")
            Dim pdfFile = Path.Combine(_source, "two pages.pdf"), tiffFile = Path.Combine(_output, "two pages.tif")
            File.WriteAllText(pdfFile, pdf.ToString())

            ' Each one-inch page (72 points) renders at 300 dpi to 300 x 300. The square spans
            ' points 0 to 36 from the bottom left, so pixel (50, 250) is black and (250, 50) is
            ' white.
            _processor.ConvertPDFToTiff(pdfFile, tiffFile)
            Using image = Drawing.Image.FromFile(tiffFile)
                Assert.Equal("2 pages of 300 x 300", $"{image.GetFrameCount(FrameDimension.Page)} pages of {image.Width} x {image.Height}")
            End Using
            Assert.Equal(4, _Compression(tiffFile))
            Assert.Equal(Color.Black.ToArgb(), _Pixel(tiffFile, 50, 250))
            Assert.Equal(Color.White.ToArgb(), _Pixel(tiffFile, 250, 50))
        End Sub

        <Fact>
        Public Sub ExtractGetsRedactionsAndHotSpotsWhileWhiteBoxesAndNotesAreBurned()
            ' The notes by X are: a black box at 1, a white box at 11, an unfilled box at 21,
            ' black text of one space at 31, black text SECRET and unfilled text at 41, and a hot
            ' spot at 51.
            Dim deed = _Tiff(Path.Combine("sub", "deed.TIF"), xmp:=
                _Note("Rectangle", 1, "FF000000") & _Note("Rectangle", 11, "FFFFFFFF") & _Note("Rectangle", 21, "") &
                _Note("Text", 31, "FF000000", " ") & _Note("Text", 41, "FF000000", "SECRET") & _Note("Text", 41, "", "note") & _Note("HotSpot", 51, ""))
            ' A file that is not an image is skipped, and it does not appear in the failed list.
            File.WriteAllText(Path.Combine(_source, "readme.txt"), "not an image")

            _processor.WriteAnnotationDataToFile(_source, _output, AnnotationExtractOutputFormats.PipeDelimited)
            ' Only the black box, the black space text and the hot spot give lines, each typed
            ' Redaction. The date is written as MM/dd/yy with the time in its own column, and the
            ' font columns stay empty.
            Assert.Equal({"FullImagePath|FileName|PageNum|AnnoX|AnnoY|AnnoW|AnnoH|Date|Timestamp|AnnotationType|AnnotationText|Font|Size|Style",
                $"{deed}|deed.TIF|1|1|2|8|6|03/05/24|06:07:08|Redaction||||", $"{deed}|deed.TIF|1|31|2|8|6|03/05/24|06:07:08|Redaction||||",
                $"{deed}|deed.TIF|1|51|2|8|6|03/05/24|06:07:08|Redaction||||"}, _OutputLines("AnnotationRedactionExtract"))
            Assert.Null(_OutputLines("AnnotationRedactionExtract_FailedImages"))
            Assert.Null(_OutputLines("AnnotationRedactionExtract_ImagesWithWangTags"))
            ' The white box (11..19) is burned into the Group 4 copy; the black redaction (1..9) is not drawn.
            Dim burned = deed & ".IXROLIA"
            ' The burned copy sits beside the source under the added .IXROLIA extension, saved as
            ' Group 4.
            Assert.Equal(4, _Compression(burned))
            Assert.Equal({Color.Black.ToArgb(), Color.White.ToArgb(), Color.Black.ToArgb()}, {_Pixel(burned, 5, 5), _Pixel(burned, 15, 5), _Pixel(burned, 25, 5)})
        End Sub

        <Fact>
        Public Sub WangPagesAreListedUnlessXmpIsOnThePageAndEachPageIsBurnedIntoACopyWithAFreeName()
            ' both.tif holds XMP and Wang tags on its one page, while wang.tif is two Wang-only
            ' pages combined into one file.
            Dim both = _Tiff("both.tif", xmp:=_Note("Rectangle", 1, "FF000000"), wang:=_Note("Rectangle", 9, "FF000000"))
            Dim wang = Path.Combine(_source, "wang.tif")
            Dim pages = {_Tiff("page1.tif", wang:=_Note("HotSpot", 11, "")), _Tiff("page2.tif", wang:=_Note("Rectangle", 11, "FFFFFFFF") & _Note("HotSpot", 21, ""))}
            Codec.Tiff.TiffDocument.Combine(wang, pages)
            ' The single-page files are deleted, so only both.tif and wang.tif are scanned.
            Array.ForEach(pages, AddressOf File.Delete)
            Dim burnedFolder = Path.Combine(_folder, "burned")
            Directory.CreateDirectory(burnedFolder)
            ' wang.tif.IXROLIA already exists in the burn folder, so the burned copy has to take
            ' the free name wang(1).tif.IXROLIA.
            File.WriteAllText(Path.Combine(burnedFolder, "wang.tif.IXROLIA"), "taken")

            ' The extra argument sends burned copies to this folder instead of beside the sources.
            _processor.WriteAnnotationDataToFile(_source, _output, AnnotationExtractOutputFormats.PipeDelimited, burnedFolder)
            ' A page with XMP is read from XMP only, so both.tif gives its box at 1 and not its
            ' Wang box at 9. wang.tif gives the hot spot of each page, but not the white box on
            ' page 2.
            Assert.Equal({$"{both}|both.tif|1|1", $"{wang}|wang.tif|1|11", $"{wang}|wang.tif|2|21"},
                _OutputLines("AnnotationRedactionExtract").Skip(1).Select(Function(l) String.Join("|", l.Split("|"c).Take(4))).OrderBy(Function(l) l))
            ' The Wang list names a file once per Wang-only page, so wang.tif appears twice and
            ' both.tif not at all.
            Assert.Equal({wang, wang}, _OutputLines("AnnotationRedactionExtract_ImagesWithWangTags"))
            ' both.tif gets no burned copy. On the second frame of wang's copy, the white box
            ' shows at x 15 while x 25 stays black.
            Assert.False(File.Exists(both & ".IXROLIA"))
            Assert.Null(_OutputLines("AnnotationRedactionExtract_FailedImages"))
            Using burned As New Bitmap(Path.Combine(burnedFolder, "wang(1).tif.IXROLIA"))
                burned.SelectActiveFrame(FrameDimension.Page, 1)
                Assert.Equal({Color.White.ToArgb(), Color.Black.ToArgb()}, {burned.GetPixel(15, 5).ToArgb(), burned.GetPixel(25, 5).ToArgb()})
            End Using
        End Sub

        <Fact>
        Public Sub AFailingFileIsListedAndTheRunGoesOn()
            Dim bad = Path.Combine(_source, "bad.tif")
            ' Plain text saved under a .tif name fails to open as an image.
            File.WriteAllText(bad, "not a tiff")
            Dim good = _Tiff("good.tif", xmp:=_Note("HotSpot", 3, ""))

            _processor.WriteAnnotationDataToFile(_source, _output, AnnotationExtractOutputFormats.PipeDelimited)
            ' The failed-file line starts with the file's path and a pipe. The good file's line is
            ' still written, right after the header.
            Assert.StartsWith($"{bad}|", _OutputLines("AnnotationRedactionExtract_FailedImages").Single())
            Assert.StartsWith($"{good}|good.tif|1|3|", _OutputLines("AnnotationRedactionExtract")(1))
        End Sub

        <Fact>
        Public Sub ProgressIsPublishedPerFileAndACancelStopsTheRunBeforeTheNextFile()
            _Tiff("one.tif", xmp:=_Note("HotSpot", 1, ""))
            _Tiff("two.tif", xmp:=_Note("HotSpot", 2, ""))
            Dim progress = 0
            ' The handler publishes a cancel on the first progress report, so the run stops before
            ' the second file.
            Dim onProgress As Action(Of Integer) = Sub(value)
                                                       progress += 1
                                                       DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)().Publish(True)
                                                   End Sub
            DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerReportedProgress)().Subscribe(onProgress)
            Try
                _processor.WriteAnnotationDataToFile(_source, _output, AnnotationExtractOutputFormats.PipeDelimited)
            Finally
                DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerReportedProgress)().Unsubscribe(onProgress)
            End Try
            Assert.Equal(1, progress)
            ' The header plus one file's line gives 2.
            Assert.Equal(2, _OutputLines("AnnotationRedactionExtract").Length)

            ' The cancel ended that run only: the next run on the same processor takes every file.
            Dim again = Directory.CreateDirectory(Path.Combine(_folder, "again")).FullName
            _processor.WriteAnnotationDataToFile(_source, again, AnnotationExtractOutputFormats.PipeDelimited)
            ' The header plus both files' lines gives 3, showing the cancel did not carry over to
            ' a new run.
            Assert.Equal(3, File.ReadAllLines(Directory.GetFiles(again, "AnnotationRedactionExtract_2*.txt").Single()).Length)
        End Sub
    End Class
End Namespace
