' Combines pass-through access to stored image records with file-level TIFF and PDF jobs built on
' Atalasoft imaging and annotation. The data methods forward to one ImageDal created by the
' constructor. ConvertTifToG4 and ChangeImageResolution re-encode or resample images.
' WriteAnnotationDataToFile walks a folder tree of TIFFs and writes a delimited extract of
' redaction-style annotations. It also burns the remaining annotations into a new Group 4 copy of
' each file. That run subscribes to a background-worker cancel event, which sets a flag the loop
' polls, and publishes a progress event once per file processed.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.ServiceModel.Security.Tokens
Imports Atalasoft.Annotate
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.WinControls
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core.Imaging
Imports DocuProDataAccess
Imports DocuProCommon.Enums
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports Atalasoft.Annotate.UI
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Pdf
Imports Atalasoft.Imaging.Codec.Tiff
Imports Atalasoft.Imaging.Metadata
Imports DocuProCommon.Events
Imports DocuProDataAccess.DAL
Imports Atalasoft.Imaging.ImageProcessing
Imports DocuProCommon.Extensions
Imports IxroliaAtalasoft.IxroliaAtalasoft
Imports System.IO.Directory
Namespace Processors
Public Class ImageProcessor

    ''' <summary>
    ''' Created once by whichever constructor runs and used by every record-level method; never
    ''' reassigned.
    ''' </summary>
    Private ReadOnly _imageDal As ImageDal

    ''' <summary>
    ''' Set by BackgroundWorker_Cancelled and polled by WriteAnnotationDataToFile between files, so
    ''' a cancel stops the run only at the next file boundary.
    ''' </summary>
    Private _annotationWriterIsCancelling As Boolean
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.VisualBasicModuleConstructorChaining)>
    Public Sub New()
        ' Builds the data layer with its parameterless constructor.
        _imageDal = New ImageDal()
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.VisualBasicModuleConstructorChaining)>
    Public Sub New(ByVal connectionString As String)
        ' Passes the connection string through unchanged to the data layer.
        _imageDal = New ImageDal(connectionString)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Sub AddImageEntity(imageEntityToAdd As ImageEntity)
        ' Like the other record methods below, this forwards straight to the data layer with no
        ' validation or caching here.
        _imageDal.AddImageEntity(imageEntityToAdd)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DependencyAssemblyNocovFile)>
    Public Function ConvertTifToG4(ByVal filePath As String) As String
        ' Only the name parts of this FileInfo are used; the file is moved away and rewritten
        ' under the same full name.
        Dim tifFile = New FileInfo(filePath)
        Dim encoder = New TiffEncoder With {
            .Compression = TiffCompression.Group4FaxEncoding
        }

        ' To change the output to black:1
        encoder.TiffTags = New TiffTagCollection()
        ' Fresh tag collection, so the lookup normally misses and the Else branch adds the tag;
        ' both branches leave the tag value at 0.
        Dim photometricInterpretation = encoder.TiffTags.LookupTag(TiffTagID.PhotometricInterpretation)
        If Not (photometricInterpretation Is Nothing) Then
            photometricInterpretation.Data = 0
        Else
            photometricInterpretation = New TiffTag(TiffTagID.PhotometricInterpretation, 0)

            encoder.TiffTags.Add(photometricInterpretation)
        End If
        Dim originalTiffPath As String = ""

        ' Reads the compression of frame 0 only; a file whose first frame is already Group 4 is
        ' left untouched and an empty string is returned.
        Dim currentCompression As Integer = Convert.ToInt32(TiffDecoder.GetTiffTag(TiffTagID.Compression, filePath, 0).Data)
        ' 4 = CCITT Group 4 in the TIFF Compression tag
        If currentCompression <> 4 Then
            ' Builds the backup name, e.g. C:\scan\page.tif becomes C:\scan\page_original.tif.
            originalTiffPath = String.Format("{0}_original{1}", tifFile.FullName.Replace(tifFile.Extension, String.Empty), tifFile.Extension)
            Dim counter = 1

            ' If that name is taken, tries page_original_1.tif, page_original_2.tif and so on
            ' until a free name is found, so earlier backups are never overwritten.
            While System.IO.File.Exists(originalTiffPath)
                originalTiffPath = String.Format("{0}{1}_{2}{3}", tifFile.FullName.Replace(tifFile.Extension, String.Empty), "_original", counter, tifFile.Extension)
                counter += 1
            End While

            ' The source is moved, not copied, so from here on its original path is free for the
            ' re-encoded output.
            File.Move(filePath, originalTiffPath)

            ' Reads the moved original through a bitonal image source so the Group 4 encoder
            ' receives one-bit pages.
            Using fileImageSource As New BitonalFileSystemImageSource(originalTiffPath, True)
                ' FileMode.Create writes the converted image back under the caller's original
                ' path.
                Using outputStream = New FileStream(tifFile.FullName, FileMode.Create)
                    encoder.Save(outputStream, fileImageSource, Nothing)
                End Using
            End Using

        End If

        ' Returns the backup path when a conversion happened, otherwise the empty string set
        ' above.
        Return originalTiffPath
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DependencyAssemblyNocovFile)>
    Public Function ChangeImageResolution(ByVal x As Integer, ByVal y As Integer, ByVal sourceImage As AtalaImage) As AtalaImage
        Dim resolution = New Dpi(x, y, ResolutionUnit.DotsPerInch)
        ' Scale factors are target dpi over source dpi per axis, e.g. a 200 dpi source resampled
        ' to 300 dpi gives 1.5.
        Dim xScaleFactor As Single = CSng(resolution.X) / CSng(sourceImage.Resolution.X)
        Dim yScaleFactor As Single = CSng(resolution.Y) / CSng(sourceImage.Resolution.Y)

        Dim scaleRatios As New PointF(xScaleFactor, yScaleFactor)
        Dim scaleRatioSize As New SizeF(scaleRatios.X * sourceImage.Width, scaleRatios.Y * sourceImage.Height)
        ' ToSize truncates, so a 1700 x 2200 pixel page at factor 1.5 becomes 2550 x 3300, and
        ' fractional pixels are dropped.
        Dim scaleSize As Size = scaleRatioSize.ToSize()

        Dim resample = New ResampleCommand(scaleSize)
        Dim resampleOutputImage = resample.Apply(sourceImage).Image
        ' The resample changes pixel size only, so the requested dpi is stamped on the result to
        ' keep the physical page size unchanged.
        resampleOutputImage.Resolution = resolution
        Return resampleOutputImage
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DependencyAssemblyNocovFile)>
    Public Sub ConvertPDFToTiff(sourceFilePath As String, outputFilePath As String)
        ' Creates a new converter per call; the conversion itself happens entirely inside this
        ' helper.
        Dim pdfConverter = New IxroliaAtalasoft.IxroliaAtalasoft()

        pdfConverter.ConvertPdfToTiff(sourceFilePath, outputFilePath)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
        Return _imageDal.GetImagesByDocumentId(documentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Function GetImagesForDocuments(documentIds As List(Of Integer)) As List(Of ImageInfo)
        Return _imageDal.GetImagesForDocuments(documentIds)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Sub UpdateImageFileAndPath(imageId As Integer, relativePath As String, fileName As String)
        _imageDal.UpdateImageFileAndPath(imageId, relativePath, fileName)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Sub UpdateLastModifiedDateToNow(documentId As Integer, pageNumber As Integer)
        _imageDal.UpdateLastModifiedDateToNow(documentId, pageNumber)
    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Function GetImageEntitiesForDocument(documentId As Integer) As List(Of ImageEntity)
        Return _imageDal.GetImageEntitiesForDocument(documentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Function GetImageTypeEntities() As List(Of ImageTypeEntity)
        Return _imageDal.GetImageTypeEntities()
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Function GetPrintImageInfosForDocument(documentId As Integer) As List(Of PrintImageInfo)
        Return _imageDal.GetPrintImageInfosForDocument(documentId)
    End Function
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Sub UpdateImage(currentImage As ImageEntity)
        _imageDal.UpdateImage(currentImage)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.AutoPropertyRedundantGetSet)>
    Public Function GetImagesByPath(path As String) As List(Of PathCorrectionImage)
        Return _imageDal.GetImagesByPath(path)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DependencyAssemblyNocovFile)>
    Public Sub WriteAnnotationDataToFile(sourceFilePath As String, outputFilePath As String, outputFormat As AnnotationExtractOutputFormats, Optional burnedFilePath As String = "")
        ' The cancellation handler is subscribed for this run only and is always unsubscribed in
        ' the Finally block below. A cancel of an earlier run does not carry over to this one.
        _annotationWriterIsCancelling = False
        DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)().Subscribe(AddressOf BackgroundWorker_Cancelled)
        ' sourceFilePath is treated as a directory; every .tif or .tiff file beneath it, at any
        ' depth and in any letter case, is processed.
        Dim directoryInfo = New DirectoryInfo(sourceFilePath)
        Dim whiteFill = Color.FromArgb(255, 255, 255, 255)
        Dim blackFill = Color.FromArgb(255, 0, 0, 0)

        ' The extract, failure list and Wang list are all named with a second-precision local
        ' timestamp in invariant culture, so separate runs write separate files.
        Dim textDatafileName As String = String.Format("AnnotationRedactionExtract_{0}.txt", Now.ToString("yyyy-MM-dd_HH-mm-ss", CultureInfo.InvariantCulture))
        Dim failedImagesFileName As String = String.Format("AnnotationRedactionExtract_FailedImages_{0}.txt", Now.ToString("yyyy-MM-dd_HH-mm-ss", CultureInfo.InvariantCulture))
        Dim wangFileName As String = String.Format("AnnotationRedactionExtract_ImagesWithWangTags_{0}.txt", Now.ToString("yyyy-MM-dd_HH-mm-ss", CultureInfo.InvariantCulture))

        Try
            ' The extract is created fresh per run; the failure and Wang lists are instead opened
            ' in append mode for each line written.
            Using writer = New StreamWriter(Path.Combine(outputFilePath, textDatafileName), False)
                writer.WriteLine("FullImagePath|FileName|PageNum|AnnoX|AnnoY|AnnoW|AnnoH|Date|Timestamp|AnnotationType|AnnotationText|Font|Size|Style")
                Dim tiffFiles As List(Of FileInfo) = directoryInfo.EnumerateFiles("*.*", SearchOption.AllDirectories).Where(Function(x) String.Equals(x.Extension, ".tif", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(x.Extension, ".tiff", StringComparison.OrdinalIgnoreCase)).ToList

                For Each tiffFile In tiffFiles
                    If _annotationWriterIsCancelling Then
                        Exit For
                    End If
                    Try


                        ' Each file gets its own TiffFile and viewer, so nothing carries over from
                        ' a failed file to the next.
                        Dim originalTiffFile = New TiffFile()
                        Dim line = New Annotation()

                        Dim originalTiffLayers As New List(Of LayerAnnotation)
                        Using annotationViewer = New AnnotateViewer(), originalStream = New FileStream(tiffFile.FullName, FileMode.Open)

                            originalTiffFile.Read(originalStream)
                            Dim frameCount = originalTiffFile.Images.Count

                            ' Each branch adds exactly one layer per frame, keeping layer order
                            ' equal to frame order, which both the page numbering and the burn
                            ' step rely on.
                            For i As Integer = 0 To frameCount - 1
                                Dim xmpTag As TiffTag = originalTiffFile.Images(i).Tags.LookupTag(TiffTagID.XMP)
                                Dim wangTag As TiffTag = originalTiffFile.Images(i).Tags.LookupTag(TiffTagID.WangAnnotation)
                                ' When a frame has both tags, the XMP annotations are loaded and
                                ' the Wang tag is ignored.
                                If xmpTag IsNot Nothing Then
                                    Dim layer = New LayerAnnotation()
                                    annotationViewer.Annotations.Layers.Add(layer)
                                    annotationViewer.Annotations.CurrentLayer = layer
                                    annotationViewer.Annotations.Load(xmpTag.Data, layer, AnnotationDataFormat.Xmp)
                                ElseIf wangTag IsNot Nothing Then
                                    Dim layer = New LayerAnnotation()
                                    annotationViewer.Annotations.Layers.Add(layer)
                                    annotationViewer.Annotations.CurrentLayer = layer
                                    annotationViewer.Annotations.Load(wangTag.Data, layer, AnnotationDataFormat.Wang)
                                    ' The file path is appended once for every frame carrying Wang
                                    ' data, so a multi-frame file can be listed more than once.
                                    Using wangWriter = New StreamWriter(Path.Combine(outputFilePath, wangFileName), True)

                                        wangWriter.WriteLine(tiffFile.FullName)
                                    End Using
                                Else
                                    ' Frames without annotation data still get an empty layer so
                                    ' later frames keep their page positions.
                                    Dim layer = New LayerAnnotation()
                                    annotationViewer.Annotations.Layers.Add(layer)
                                End If
                            Next
                            Dim pageNumber As Integer = 0
                            For Each viewerLayer As LayerAnnotation In annotationViewer.Annotations.Layers
                                ' Page numbers are one-based, following layer order.
                                pageNumber += 1

                                Dim originalTiffLayer As New LayerAnnotation()
                                For Each annotation As AnnotationUI In viewerLayer.Items
                                    line = New Annotation() With {
                                        .File = tiffFile
                                    }

                                    ' Text annotations with no fill or a non-black fill, and
                                    ' white-filled rectangles, are kept for burning and left out
                                    ' of the extract. Type checks are exact, so subclasses of
                                    ' these annotation types do not match.
                                    If Not (annotation.GetType IsNot GetType(TextAnnotation) OrElse (CType(annotation, TextAnnotation).Fill IsNot Nothing AndAlso CType(annotation, TextAnnotation).Fill.Color = blackFill)) OrElse
                                        (annotation.GetType Is GetType(RectangleAnnotation) AndAlso (CType(annotation, RectangleAnnotation).Fill IsNot Nothing) AndAlso CType(annotation, RectangleAnnotation).Fill.Color = whiteFill) Then
                                        originalTiffLayer.Items.Add(annotation)
                                        Continue For
                                    End If
                                    ' Reached only by annotations not kept above: filled
                                    ' rectangles of any colour but white, black-filled text with
                                    ' blank text, and hotspots are written as lines. Any other
                                    ' annotation is neither written nor burned.
                                    If (annotation.GetType Is GetType(RectangleAnnotation) AndAlso (CType(annotation, RectangleAnnotation).Fill IsNot Nothing)) OrElse (annotation.GetType Is GetType(TextAnnotation) AndAlso String.IsNullOrWhiteSpace(CType(annotation, TextAnnotation).Text) AndAlso CType(annotation, TextAnnotation).Fill.Color = blackFill) OrElse annotation.GetType Is GetType(HotSpotAnnotation) Then
                                        ' Every written line is flagged non-text, including the
                                        ' blank black text boxes.
                                        line.IsTextAnnotation = False

                                        line.AnnotationLocation = annotation.Location
                                        line.AnnotationSize = annotation.Size
                                        ' Date and time of day are written as separate fields,
                                        ' with the date in a fixed two-digit-year form regardless
                                        ' of culture.
                                        line.CreationDate = annotation.CreationTime.Date.ToString("MM/dd/yy", DateTimeFormatInfo.InvariantInfo)
                                        line.CreationTime = annotation.CreationTime.TimeOfDay.ToString()

                                        line.Page = pageNumber
                                        writer.WriteLine(line.ToString(outputFormat))
                                    End If
                                Next
                                ' Added even when empty so that index i in this list stays aligned
                                ' with frame i.
                                originalTiffLayers.Add(originalTiffLayer)
                            Next
                        End Using

                        ' A burned copy is made only when at least one page kept an annotation;
                        ' otherwise the file produces extract lines at most.
                        If originalTiffLayers.Any(Function(layer As LayerAnnotation) layer.Items.Count > 0) Then
                            Dim imageDecoder = New TiffDecoder()
                            Using tiffStream = File.OpenRead(tiffFile.FullName)
                                Dim frameCount = imageDecoder.GetFrameCount(tiffStream)
                                Dim burnedFileName As String
                                If Not String.IsNullOrWhiteSpace(burnedFilePath) Then
                                    ' The burned copy keeps the source file name with .IXROLIA
                                    ' appended. It is written to burnedFilePath when one is given,
                                    ' otherwise beside the source.
                                    burnedFileName = Path.Combine(burnedFilePath, tiffFile.Name & ".IXROLIA")
                                Else
                                    burnedFileName = String.Format("{0}{1}", tiffFile.FullName, ".IXROLIA")
                                End If
                                Dim fileNameCounter = 0
                                Dim outputFileName As String = burnedFileName
                                While File.Exists(outputFileName)
                                    fileNameCounter += 1
                                    ' A name clash inserts a counter before the first ".TIF",
                                    ' matched case-insensitively. For example, page.tif.IXROLIA
                                    ' becomes page(1).tif.IXROLIA, then page(2).tif.IXROLIA.
                                    outputFileName = burnedFileName.Insert(burnedFileName.IndexOf(".TIF", StringComparison.OrdinalIgnoreCase), String.Format("({0})", fileNameCounter))
                                End While
                                Using burnAnnotationViewer = New AnnotateViewer() With {.MultipageAnnotateMode = True}
                                    burnAnnotationViewer.Images.Clear()
                                    burnAnnotationViewer.Annotations.Layers.Clear()

                                    ' One shared viewer builds the whole output: each frame is
                                    ' added as an image and its kept layer is burned onto it
                                    ' before moving on.
                                    For i As Integer = 0 To frameCount - 1
                                        burnAnnotationViewer.Annotations.Layers.Clear()
                                        ' The decoder reads from the same stream for every frame,
                                        ' so it is rewound before each read.
                                        tiffStream.Seek(0, SeekOrigin.Begin)
                                        Dim atalaImage As AtalaImage = imageDecoder.Read(tiffStream, i, Nothing)
                                        Dim layerAnnotation As LayerAnnotation = originalTiffLayers(i)
                                        burnAnnotationViewer.Images.Add(atalaImage)
                                        burnAnnotationViewer.Image = atalaImage
                                        burnAnnotationViewer.Annotations.Layers.Insert(0, layerAnnotation)
                                        burnAnnotationViewer.Annotations.CurrentLayer = layerAnnotation
                                        burnAnnotationViewer.Burn()
                                    Next
                                    ' Saves all accumulated pages as one Group 4 TIFF under the
                                    ' collision-free name chosen above. The source file is not
                                    ' modified.
                                    burnAnnotationViewer.Save(outputFileName, New TiffEncoder(TiffCompression.Group4FaxEncoding))
                                    ' The decoded frames are disposed explicitly before the viewer
                                    ' itself is disposed.
                                    burnAnnotationViewer.Images.Dispose()
                                End Using
                            End Using
                        End If
                    Catch ex As Exception
                        ' Any error on one file is logged with its path and message, and the loop
                        ' continues with the next file.
                        Using failureWriter = New StreamWriter(Path.Combine(outputFilePath, failedImagesFileName), True)
                            failureWriter.WriteLine("{0}|{1}", tiffFile.FullName, ex.Message)
                        End Using
                    Finally
                        ' Published once per file that reaches the Try, whether it succeeded or
                        ' failed; the argument is always 0.
                        DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerReportedProgress)().Publish(0)
                    End Try


                Next
            End Using
        Catch ex As Exception
            ' Failures outside the per-file handler, such as an unreadable directory or extract
            ' file, propagate to the caller with the original stack trace.
            Throw
        Finally

            DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)().Unsubscribe(AddressOf BackgroundWorker_Cancelled)

        End Try

    End Sub
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.VisualBasicModuleConstructorChaining)>
    Private Sub BackgroundWorker_Cancelled(obj As Boolean)
        _annotationWriterIsCancelling = True
    End Sub

End Class
End Namespace
