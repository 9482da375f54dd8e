' Handles eRecording administration and the folder-driven G2G submission run. Most public members
' pass straight through to a lazily built ERecordingDal, while the save and delete methods first
' gather ValidationItem lists and write only when that list is empty. ProcessG2GERecordingPackages
' walks the submission folder and treats each instrument_vendor subfolder as one batch. Its PDFs
' become TIFFs, and each TIFF is normalised by _checkAndConvertTifs, wrapped by the _Create*
' builders into a PRIA request that carries the file as base64, sent to the plugin service and
' then moved into the archive. Per-folder problems go to a dated error file under the response
' folder, and CleanupG2GERecordingArchiveFiles later prunes aged files from the archive and
' response trees.
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Processors
Imports System.IO
Imports DocuProCommon
Imports DocuProCommon.Enums
Imports DocuProCommon.Core.Attributes
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Core.Extensions
Imports System.Text
Imports System.Drawing
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.ImageProcessing
Imports Atalasoft.Imaging.ImageProcessing.Document
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Tiff
Imports Atalasoft.Imaging.Metadata
Imports System.ServiceModel

Namespace Processors
Public Class ERecordingProcessor
    ''' <summary>
    ''' Built on the first use of .Value (see _InitializeDals), so constructing the processor opens
    ''' nothing. The DAL-backed members here share this one instance, though the G2G submission path
    ''' and some PRIA builders create their own DALs instead.
    ''' </summary>
    Private _eRecordingDal As Lazy(Of ERecordingDal)
    ''' <summary>
    ''' Stays Nothing with the parameterless constructor. _LoadERecordingDal then falls back to the
    ''' DAL's own parameterless constructor, but the G2G code passes this value straight into new
    ''' DALs.
    ''' </summary>
    Private ReadOnly _connectionString As String


    <ExcludeFromCodeCoverage()>
    Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage>
    Public Sub New(connectionString As String)
        Me._connectionString = connectionString
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage>
    Private Sub _InitializeDals()
        _eRecordingDal = New Lazy(Of ERecordingDal)(Function() _LoadERecordingDal())
    End Sub

    <ExcludeFromCodeCoverage>
    Private Function _LoadERecordingDal() As ERecordingDal
        ' Null, empty and whitespace-only strings all count as no connection string here.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New ERecordingDal()
        End If

        Return New ERecordingDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcludedFromCodeCoverageScope)>
    Private Sub _RecurseAndCleanupG2GDirectory(rootDirectory As String, daysToKeepFiles As Integer)
        ' Deletes only files, judged by last write time. Directories are left in place even when
        ' they end up empty.
        Dim dirInfo As New DirectoryInfo(rootDirectory)

        'Delete any files in root directory that are older than this date (get rid of old files)
        For Each oldFile As FileInfo In dirInfo.GetFiles()
            Dim fileDate = oldFile.LastWriteTime
            ' Whole days between the last write and now must exceed the limit. With
            ' daysToKeepFiles 30, a file written 31 days ago is removed and one written exactly 30
            ' days ago is kept.
            Dim diffInDays As Integer = CInt(DateDiff(DateInterval.Day, fileDate, Now))
            If diffInDays > daysToKeepFiles Then
                Try
                    oldFile.Delete()
                Catch ex As Exception
                    'Failing to delete a file should not prevent the processor from running, so
                    'if we cannot delete a file, eat the exception and move on
                End Try
            End If
        Next

        'Recurse on any folders in the directory
        For Each childDirectory As DirectoryInfo In dirInfo.GetDirectories()
            ' Every nested folder is pruned with the same cutoff, to any depth.
            _RecurseAndCleanupG2GDirectory(childDirectory.FullName, daysToKeepFiles)
        Next
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Sub AddEPackageRejection(ePackageRejectionEntity As EPackageRejectionEntity)
        _eRecordingDal.Value.AddEPackageRejection(ePackageRejectionEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcludedFromCodeCoverageScope)>
    Public Sub CleanupG2GERecordingArchiveFiles(daysToKeepFiles As Integer, archiveFolder As String, responseFolder As String)
        'Make sure root directory exists
        If Directory.Exists(archiveFolder) Then
            ' Each root is checked on its own, so a missing archive folder does not stop the
            ' response folder from being pruned.
            _RecurseAndCleanupG2GDirectory(archiveFolder, daysToKeepFiles)
        End If

        'Make sure root directory exists
        If Directory.Exists(responseFolder) Then
            _RecurseAndCleanupG2GDirectory(responseFolder, daysToKeepFiles)
        End If
    End Sub

    Public Function DeleteERejectionReason(eRejectionReasonId As Integer) As DocuProCommon.POCO.DeleteModelThatCanBeMadeInactiveResult
        ' In this method CanDisable is always True, so callers must read the outcome from
        ' ValidationItems.
        Dim result As New DocuProCommon.POCO.DeleteModelThatCanBeMadeInactiveResult
        result.ValidationItems = New List(Of ValidationItem)
        result.CanDisable = True
        ' An Integer compared with Nothing is compared with 0, so an id of 0 skips the usage check
        ' and goes straight to the delete call below.
        If eRejectionReasonId <> Nothing Then
            Dim isUsed = _eRecordingDal.Value.IsERejectionReasonUsedOnEPackage(eRejectionReasonId)
            If isUsed Then
                result.ValidationItems.Add(New ValidationItem("This eRejection reason is used in one or more ePackages and cannot be deleted.", ErrorSeverity.Blocker))
            End If
        End If
        ' A Blocker from the usage check prevents deletion; no exception is raised for a reason
        ' that is still in use.
        If Not result.ValidationItems.Any() Then
            _eRecordingDal.Value.DeleteERejectionReason(eRejectionReasonId)
        End If
        Return result
    End Function

    Public Function DeleteEVendor(eVendorID As Integer) As List(Of ValidationItem)
        ' The result is an empty list when the vendor was deleted, or a single Blocker when any
        ' package references it.
        Dim isUsed = _eRecordingDal.Value.IsVendorUsedInAnyPackages(eVendorID)
        Dim validationItems = New List(Of ValidationItem)

        If isUsed Then
            validationItems.Add(New ValidationItem("This eVendor has been used in one or more ePackages and cannot be deleted.", ErrorSeverity.Blocker))
        End If

        If Not validationItems.Any() Then
            _eRecordingDal.Value.DeleteEVendor(eVendorID)
        End If

        Return validationItems
    End Function

    <ExcludeFromCodeCoverage>
    Public Function GetERejectionReasons(criteria As ERejectionReasonCriteria) As List(Of DocuProCommon.POCO.ERejectionReason)
        Return _eRecordingDal.Value.GetERejectionReasons(criteria)
    End Function

    <ExcludeFromCodeCoverage>
    Public Function GetEVendorList() As List(Of DocuProCommon.POCO.EVendor)
        Return _eRecordingDal.Value.GetEVendorList()
    End Function

    <ExcludeFromCodeCoverage>
    Public Function GetEVendorName(vendorCode As String) As String
        Return _eRecordingDal.Value.GetEVendorName(vendorCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function GetRejectedByUser(ePackageId As Integer) As String
        Return _eRecordingDal.Value.GetRejectedByUser(ePackageId)
    End Function

    Public Function GetStandardEVendorList() As List(Of StringValueComboBoxItem)
        Dim vendors = New List(Of StringValueComboBoxItem)

        'First add blank value
        vendors.Add(New StringValueComboBoxItem(String.Empty, String.Empty))

        ' A leading blank entry comes first so a combo box can show no selection. Then each
        ' EVendors member adds its enum name as one value and its description from EnumHelpers as
        ' the other, in ascending underlying-value order as returned by Enum.GetValues.
        For Each vendor As EVendors In [Enum].GetValues(GetType(EVendors))
            vendors.Add(New StringValueComboBoxItem(vendor.ToString(), EnumHelpers.GetEnumDescription(vendor)))
        Next

        Return vendors
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function GetUserAddedPagesForDocument(packageNumber As String, documentSequence As Integer, imageType As eRecordingImageTypes, eVendorID As Integer) As String
        Return _eRecordingDal.Value.GetUserAddedPagesForDocument(packageNumber, documentSequence, imageType, eVendorID)
    End Function

    ''' <summary>
    ''' Counts the links in the prior-package chain by recursion: a blank number gives 0, otherwise
    ''' the result is 1 plus the count for the prior number the DAL reports. Example: A whose prior
    ''' is B, whose prior is blank, gives 2. In VB a Nothing string equals "", so a Nothing result
    ''' from the DAL also ends the chain.
    ''' </summary>
    Public Function GetRejectionCount(priorPackageNumber As String) As Integer
        Dim count As Integer
        count = If(priorPackageNumber = "", 0, 1)

        If count > 0 Then
            count += GetRejectionCount(_eRecordingDal.Value.GetPriorRejection(priorPackageNumber))
        End If

        Return count
    End Function

    ''' <summary>
    ''' Walks the same chain as GetRejectionCount, but iteratively, and returns the package records
    ''' in order from the given number back to the oldest. The walk stops when the DAL returns
    ''' Nothing or a record's PriorPackageNumber is blank or Nothing.
    ''' </summary>
    Public Function GetPriorPackageListing(priorPackageNumber As String) As List(Of DocuProCommon.POCO.PriorPackage)
        Dim current As String = priorPackageNumber
        Dim pkgList = New List(Of DocuProCommon.POCO.PriorPackage)
        While current <> ""
            Dim pkg = _eRecordingDal.Value.GetPriorPackageListing(current)
            If pkg Is Nothing Then
                current = ""
            Else
                pkgList.Add(pkg)
                current = pkg.PriorPackageNumber
            End If
        End While
        Return pkgList
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function IsPackageNumberUsed(packageNumber As String) As Boolean
        Return _eRecordingDal.Value.IsPackageNumberUsed(packageNumber)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function IsEVendorCodeValid(vendorCode As String) As Boolean
        Return _eRecordingDal.Value.IsEVendorCodeValid(vendorCode)
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcludedFromCodeCoverageScope)>
    Public Function ProcessG2GERecordingPackages(args As Arguments.SubmitG2GPriaPackageArgs) As String
        Dim constructedPackageName, constructedArchivePath, imageName As String
        Dim instrumentCode, vendorCode As String
        Dim instrumentDal As InstrumentDal
        Dim eRecordingDal As ERecordingDal
        Dim instrumentCodeValid, vendorCodeValid As Boolean
        Dim priaResponse As PRIA.RESPONSE_GROUP
        Dim optionsDal As OptionsDal
        Dim nextPackageNumber As String
        Dim pdfsToProcess As List(Of FileInfo)
        Dim start As Integer
        Dim errorMsg As String
        Dim selectedFileName As String

        'Go through each directory in the pdf folder location on the server
        Dim pdfDirectory As New DirectoryInfo(args.SubmissionFolder.Replace("/", "//"))
        ' One plugin client is reused across all folders and files. It is rebuilt only after it
        ' has closed or faulted, and it is closed once at the end.
        Dim eRecordingPluginClient = New ERecordingPluginClient(args.Binding, args.EndpointAddress)
        Dim errorBuilder As New StringBuilder
        Dim pdfExtensions As String() = {".pdf"}
        Dim pdfConverter As New TylerAtalasoft.TylerAtalasoft()
        ' Collects only PDF-to-TIFF conversion failures, across all folders, and becomes the
        ' return value. Every other problem is written only to the per-folder error files.
        Dim totalErrors As New StringBuilder
        ' Subfolders are handled oldest-created first. Each name must be
        ' instrumentCode_vendorCode, the same shape WriteG2GImagesToResponseFolder writes back.
        For Each subDirectory As DirectoryInfo In pdfDirectory.GetDirectories.OrderBy(Function(item) item.CreationTime)
            ' The error file is named from today's date in yyyyMMdd form followed by _Errors.txt,
            ' so runs on the same day append to one file. It lives in a folder under the response
            ' folder that carries the submission subfolder's name.
            Dim errorFileName As String = String.Format("{0}_Errors.txt", Now.ToString("yyyyMMdd"))
            Dim errorFolder As String = Path.Combine(args.ResponseFolder.Replace("/", "//"), subDirectory.Name)
            _WriteEventLogEntry("G2G eRecording Plugin", String.Format("Began processing folder {0}", subDirectory.FullName), EventLogEntryType.Information)
            errorBuilder.Clear()

            constructedPackageName = subDirectory.Name
            Dim instrumentPathArr = constructedPackageName.Split("_"c)
            ' Names without exactly one underscore, such as ABC or ABC_V1_X, are skipped silently
            ' with no error file written. Names where either part is blank are skipped the same
            ' way.
            If instrumentPathArr.Length <> 2 Then
                Continue For
            End If

            instrumentCode = instrumentPathArr(0)
            vendorCode = instrumentPathArr(1)

            If String.IsNullOrWhiteSpace(instrumentCode) OrElse String.IsNullOrWhiteSpace(vendorCode) Then
                Continue For
            End If

            ' These DALs are built directly from the stored connection string rather than through
            ' the lazy field.
            instrumentDal = New InstrumentDal(Me._connectionString)
            eRecordingDal = New ERecordingDal(Me._connectionString)
            instrumentCodeValid = instrumentDal.IsInstrumentCodeValidERecordingInstrument(instrumentCode)
            vendorCodeValid = eRecordingDal.IsEVendorCodeValid(vendorCode)

            priaResponse = Nothing

            ' The error folder is created before validation, so a folder with invalid codes can
            ' still record why it was skipped.
            If Not Directory.Exists(errorFolder) Then
                Directory.CreateDirectory(errorFolder)
            End If

            If instrumentCodeValid = True AndAlso vendorCodeValid = True Then
                optionsDal = New OptionsDal(Me._connectionString)
                ' The counter option must hold a numeric value. Otherwise no file in this folder
                ' is touched, and a single error line is written instead.
                nextPackageNumber = optionsDal.GetOptionValue(New OptionCriteria("next_G2G_package_number"))

                If IsNumeric(nextPackageNumber) = True Then
                    'Filter the extension to only include pdf files
                    pdfsToProcess = subDirectory. _
                        EnumerateFiles. _
                        Where(Function(candidateFile) pdfExtensions.Contains(candidateFile.Extension.ToLower())). _
                        ToList()

                    'Process all pdf files into their respective tif files
                    start = 1
                    ' start is set once for the whole PDF batch, so archive suffix numbers keep
                    ' climbing across the PDFs in this folder rather than restarting for each
                    ' file.
                    For Each image As FileInfo In pdfsToProcess
                        selectedFileName = image.Name
                        constructedArchivePath = Path.Combine(args.ArchiveFolder, subDirectory.Name)
                        ' The TIFF is written beside the PDF in the submission folder, so the
                        ' .tif* pass below picks it up in this same run.
                        imageName = Path.ChangeExtension(image.FullName, ".tif")
                        Try
                            pdfConverter.ConvertPdfToTiff(image.FullName, imageName)
                        Catch ex As Exception
                            ' A failed conversion is logged, but the PDF is still archived below,
                            ' so it is not picked up again on the next run.
                            errorMsg = String.Format("Exception occurred converting {0} from .pdf to .tiff.", image.FullName)
                            totalErrors.AppendLine(errorMsg)
                            errorBuilder.Clear()
                            errorBuilder.AppendLine(String.Format(errorMsg))
                            errorBuilder.AppendLine()
                            File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                        End Try

                        If Not Directory.Exists(constructedArchivePath) Then
                            Directory.CreateDirectory(constructedArchivePath)
                        End If
                        ' Keeps an archived file from being overwritten: report.pdf becomes
                        ' report_1.pdf, then report_2.pdf, until a free name is found.
                        Do While File.Exists(Path.Combine(constructedArchivePath, selectedFileName))
                            selectedFileName = String.Format("{0}_{1}{2}", image.Name.Replace(image.Extension, String.Empty), start, image.Extension)
                            start = start + 1
                        Loop
                        File.Move(image.FullName, Path.Combine(constructedArchivePath, selectedFileName))
                    Next

                    'Get all of the .tif files and check them.  If they were not originally tif files, then they
                    'will have already been processed in the loop above into .tif files.       
                    For Each image As FileInfo In subDirectory.GetFiles("*.tif*").OrderBy(Function(item) item.CreationTime)
                        ' The *.tif* pattern matches both .tif and .tiff. Files are handled
                        ' oldest-created first, and the suffix counter restarts for each image.
                        imageName = image.Name
                        constructedArchivePath = Path.Combine(args.ArchiveFolder, subDirectory.Name)
                        start = 1

                        'Loop through archiveFolder plus folderName plus image file name, looking for existing file with image file name
                        'If file already exists, start numbering images with _1 at end of file name, and increase by 1 each time
                        'This is necessary so we don't overwrite image files in the archive folder, resulting in data loss

                        nextPackageNumber = optionsDal.GetOptionValue(New OptionCriteria("next_G2G_package_number"))
                        ' The counter was re-read just above because building each request stores
                        ' an incremented value, so every file gets its own package number. This
                        ' call then rewrites the file in place before it is embedded, and archives
                        ' a colour original when it finds one.
                        _checkAndConvertTifs(image, constructedArchivePath)
                        ' The archive name is picked after conversion: scan.tif clashes become
                        ' scan_1.tif, then scan_2.tif, and so on.
                        Do While File.Exists(Path.Combine(constructedArchivePath, imageName))
                            imageName = String.Format("{0}_{1}{2}", image.Name.Replace(image.Extension, String.Empty), start, image.Extension)
                            start = start + 1
                        Loop

                        ' Abort in the catch blocks below leaves the client Closed, so the next
                        ' file gets a fresh client instead of failing on the dead channel.
                        If eRecordingPluginClient.State = CommunicationState.Closed OrElse eRecordingPluginClient.State = CommunicationState.Faulted Then
                            eRecordingPluginClient = New ERecordingPluginClient(args.Binding, args.EndpointAddress)
                        End If

                        errorBuilder.Clear()
                        _WriteEventLogEntry("G2G eRecording Plugin", String.Format("Began processing file {0}", image.FullName), EventLogEntryType.Information)

                        'Generate PRIA request object for current tif file
                        Dim request As PRIA.REQUEST_GROUP = _CreateRequestGroup(instrumentCode.ToUpper, vendorCode.ToUpper, image, nextPackageNumber)
                        ' The whole request, including the file read into base64, is built and
                        ' serialized before anything is sent.
                        Dim requestXml As String = request.ToXml()

                        'Run request object through xml serialization, then send xml file to plugin
                        'Then, deserialize response from plugin and store in response object for checks below
                        Try
                            ' The response XML is deserialized into RESPONSE_GROUP. Any exception
                            ' from sending or parsing is caught below and logged with the image
                            ' name.
                            Dim response As String = eRecordingPluginClient.SubmitPackage(requestXml, "G2G", "PLUGIN_PASSWORD_PLACEHOLDER")
                            priaResponse = response.FromXml(Of PRIA.RESPONSE_GROUP)()
                        Catch e As CommunicationException
                            ' Abort rather than Close releases a failed WCF channel without a
                            ' further call to the service.
                            eRecordingPluginClient.Abort()
                            errorBuilder.AppendLine(String.Format("{0} - {1}: There was a communication exception processing this image. Exception Details: {2}", Now.ToString("hh:mm:ss"), imageName, e.ToString()))
                            errorBuilder.AppendLine()
                            File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                        Catch e As TimeoutException
                            eRecordingPluginClient.Abort()
                            errorBuilder.AppendLine(String.Format("{0} - {1}: There was a timeout exception processing this image. Exception Details: {2}", Now.ToString("hh:mm:ss"), imageName, e.ToString()))
                            errorBuilder.AppendLine()
                            File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                        Catch e As Exception
                            eRecordingPluginClient.Abort()
                            errorBuilder.AppendLine(String.Format("{0} - {1}:  There was an exception processing this image. Exception Details: {2}", Now.ToString("hh:mm:ss"), imageName, e.ToString()))
                            errorBuilder.AppendLine()
                            File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                        End Try

                        'Archive the image after sending the request and creating response object
                        If Not Directory.Exists(constructedArchivePath) Then
                            Directory.CreateDirectory(constructedArchivePath)
                        End If

                        ' The image is archived whether or not the submission succeeded, so it is
                        ' not resubmitted on a later run.
                        File.Move(image.FullName, Path.Combine(constructedArchivePath, imageName))

                        ' The service accepted the file when there is no RECORDING_ERROR list, when
                        ' it is empty or when its first entry has a blank description. On rejection,
                        ' only the first error's text is logged.
                        If priaResponse IsNot Nothing Then
                            'If the eRecording service rejected the image with an error, log the image as a processed image for rejection processing later
                            'If there was no error for the image, update the g2g fields in the database for the image to the response data
                            If priaResponse.STATUS.RECORDING_ERROR Is Nothing OrElse (Not priaResponse.STATUS.RECORDING_ERROR.Any OrElse String.IsNullOrWhiteSpace(priaResponse.STATUS.RECORDING_ERROR(0)._Description)) Then
                                ' On acceptance, the package identifier returned by the service is
                                ' stored against this vendor's id and the archived image name.
                                Dim vendorId As Integer = _eRecordingDal.Value.GetEVendorID(vendorCode)
                                _eRecordingDal.Value.UpdateG2GFields(priaResponse.RESPONSE.RESPONSE_DATA.PRIA_RESPONSE.PACKAGE._Identifier, vendorId, imageName)
                            Else
                                errorBuilder.AppendLine(String.Format("{0} - {1}: The eRecording service auto-rejected this file for the following reason: {2}", Now.ToString("hh:mm:ss"), imageName, priaResponse.STATUS.RECORDING_ERROR(0)._Description))
                                File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                            End If
                        Else
                            ' A failed call already wrote its message in the catch above.
                            errorBuilder.Clear()
                            errorBuilder.AppendLine(String.Format("{0} - {1}: There was an error processing this file. No response returned from the eRecording Service.", Now.ToString("hh:mm:ss"), imageName))
                            File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                        End If
                    Next
                Else
                    errorBuilder.AppendLine(String.Format("{0}: next_G2G_package_number option not set. Please update Document Pro to at least 2018.1.", Now.ToString("hh:mm:ss")))
                    File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
                End If
            Else
                ' Both problems can be reported together in one entry. The folder's files stay
                ' where they are.
                If Not instrumentCodeValid Then
                    errorBuilder.AppendLine(String.Format("{0} - Instrument ({1}) does not exist or is not setup for eRecording.", Now.ToString("hh:mm:ss"), instrumentCode))
                    errorBuilder.AppendLine()
                End If

                If Not vendorCodeValid Then
                    errorBuilder.AppendLine(String.Format("{0} - eVendor ({1}) does not exist.", Now.ToString("hh:mm:ss"), vendorCode))
                    errorBuilder.AppendLine()
                End If

                File.AppendAllText(Path.Combine(errorFolder, errorFileName), errorBuilder.ToString())
            End If
        Next
        ' Only the client in use at the end is closed; earlier ones were aborted when their calls
        ' failed.
        eRecordingPluginClient.Close()
        Return totalErrors.ToString()
    End Function

    ''' <summary>
    ''' Splits a multi-page TIFF into single-page files and turns any page that is not already CCITT
    ''' Group 4 into 1-bit Group 4. When such a page is found, the original is moved aside into the
    ''' archive. Pages are then rescaled to 300x300 DPI, recombined over the original path, and the
    ''' page files are deleted.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcludedFromCodeCoverageScope)>
    Public Sub _checkAndConvertTifs(fileInfo As FileInfo, archivePath As String)
        _WriteEventLogEntry("G2G eRecording Plugin", String.Format("Entering _checkAndConvertTifs for file {0}", fileInfo.Name), EventLogEntryType.Information)
        Dim hasColor As Boolean = False
        Dim source As FileSystemImageSource = New FileSystemImageSource(fileInfo.FullName, True)
        ' Encoder used for converted pages: Group 4 compression, with PhotometricInterpretation
        ' forced to 0 (white is zero in TIFF) whether or not the tag already existed.
        Dim encoder As New TiffEncoder(TiffCompression.Group4FaxEncoding)
        encoder.TiffTags = New TiffTagCollection()

        Dim photometric As TiffTag = encoder.TiffTags.LookupTag(TiffTagID.PhotometricInterpretation)
        If photometric IsNot Nothing Then
            photometric.Data = 0
        Else
            photometric = New TiffTag(TiffTagID.PhotometricInterpretation, 0)
            encoder.TiffTags.Add(photometric)
        End If

        Dim start As Integer = 1
        ' Sized from the page count, so slot start-1 holds the file for page start. For scan.tif
        ' the pages become scan_1.tif, scan_2.tif and so on.
        Dim imageFileArray(source.Count - 1) As String
        While source.HasMoreImages()
            Dim img As AtalaImage = source.AcquireNext()
            Dim imageName As String = String.Format("{0}_{1}{2}", fileInfo.FullName.Replace(fileInfo.Extension, ""), start, fileInfo.Extension)
            ' Each page is first saved with a default encoder so its compression tag can be read
            ' back from that file.
            img.Save(imageName, New TiffEncoder(), Nothing)
            'If the image is color (not group 4), convert it to black and white with dynamic threshold command
            ' Tag 259 is the TIFF Compression tag and 4 is CCITT Group 4. Any other value sends
            ' the page through conversion and marks the file as having colour, even when the page
            ' is already 1-bit.
            Dim compression As Integer = Convert.ToInt32(TiffDecoder.GetTiffTag(TiffTagID.Compression, imageName, 0).Data)
            If compression <> 4 Then
                hasColor = True
                ' Pages that are not already 1-bit are thresholded to black and white. Pages that
                ' are already 1-bit skip this and are only re-encoded.
                If img.PixelFormat <> PixelFormat.Pixel1bppIndexed Then
                    Dim thresh As DynamicThresholdCommand = New DynamicThresholdCommand()
                    img = thresh.Apply(img).Image
                    img.Save(imageName, New TiffEncoder(), Nothing)
                End If
                ' FileMode.Create truncates the page file, so the Group 4 encoding replaces the
                ' earlier save.
                Using fileStream As FileStream = New FileStream(imageName, FileMode.Create)
                    encoder.Save(fileStream, img, Nothing)
                End Using
                imageFileArray(start - 1) = imageName
                start = start + 1
            Else
                'We don't have to do anything here since originally group 4 tiffs
                'can be stored to the database
                imageFileArray(start - 1) = imageName
                start = start + 1
            End If
            img.Dispose()
        End While
        ' The source is released before the original file is renamed below.
        source.Dispose()
        ' If any page needed conversion, the untouched original is renamed with _color and moved
        ' to the archive, which frees its path for the combined output. A name clash adds a
        ' counter: scan_color.tif, then scan_color_1.tif.
        If hasColor = True Then
            Dim imageNameColor As String = fileInfo.FullName.Replace(fileInfo.Extension, "") + "_color" + fileInfo.Extension
            File.Move(fileInfo.FullName, imageNameColor)
            Dim colorArchiveName As String = String.Format("{0}_color{1}", fileInfo.Name.Replace(fileInfo.Extension, String.Empty), fileInfo.Extension)
            Dim count As Integer = 1
            Do While File.Exists(Path.Combine(archivePath, colorArchiveName))
                colorArchiveName = String.Format("{0}{1}_{2}{3}", fileInfo.Name.Replace(fileInfo.Extension, String.Empty), "_color", count, fileInfo.Extension)
                count = count + 1
            Loop
            If Not Directory.Exists(archivePath) Then
                Directory.CreateDirectory(archivePath)
            End If
            File.Move(imageNameColor, Path.Combine(archivePath, colorArchiveName))
        End If

        'Convert all image resolutions to 300x300
        For Each image As String In imageFileArray
            ' Pages already at 300 DPI on both axes are left alone. Others are resampled and
            ' overwritten with Group 4 compression.
            Dim startImage As New AtalaImage(image)

            If startImage.Resolution.X <> 300 OrElse startImage.Resolution.Y <> 300 Then
                Try
                    _WriteEventLogEntry("G2G eRecording Plugin", String.Format("Attempting to set resolution of {0} to 300x300", image), EventLogEntryType.Information)
                    Using resizedImage As AtalaImage = _ChangeImageResolution(300, 300, startImage)
                        'Save resized image to file created earlier
                        Using fileStream As FileStream = New FileStream(image, FileMode.Create)

                            resizedImage.Save(fileStream, New TiffEncoder(TiffCompression.Group4FaxEncoding), Nothing)
                        End Using
                    End Using
                Catch ex As Exception
                    ' A failed resample is only logged. The page keeps its earlier file and
                    ' resolution, and the loop goes on.
                    _WriteEventLogEntry("G2G eRecording Plugin", String.Format("Unable to convert {0} to 300x300 DPI. Unsupported source image or source too large. Image saved with existing resolution of {1}x{2}", image, startImage.Resolution.X, startImage.Resolution.Y), EventLogEntryType.Information)
                End Try

            End If
            startImage.Dispose()
        Next

        'Multi page the contents back into one file
        TiffDocument.Combine(fileInfo.FullName, imageFileArray)
        'Delete the single page tiff files from the system
        For Each singlePageFile As String In imageFileArray
            ' Page files are removed only after the combined file has been written from them.
            File.Delete(singlePageFile)
        Next
        _WriteEventLogEntry("G2G eRecording Plugin", String.Format("Leaving _checkAndConvertTifs for file {0}", fileInfo.Name), EventLogEntryType.Information)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Sub RemovePackageImages(ePackageNumber As String, ignoreNewPackages As Boolean)
        _eRecordingDal.Value.RemovePackageImages(ePackageNumber, ignoreNewPackages)
    End Sub

    Public Function SaveERejectionReason(reason As DocuProCommon.POCO.ERejectionReason, doValidation As Boolean) As List(Of ValidationItem)
        Dim validationItems As New List(Of ValidationItem)
        ' When the caller turns validation off, the write always runs.
        If doValidation = True Then
            validationItems = _ValidateERejectionReason(reason)
        End If
        If Not validationItems.Any() Then
            ' An id of 0, which equals Nothing for an Integer, means a new record to add; any
            ' other id updates the existing one.
            If reason.ERejectionReasonId = Nothing Then
                _eRecordingDal.Value.AddERejectionReason(reason)
            Else
                _eRecordingDal.Value.UpdateERejectionReason(reason)
            End If
        End If
        Return validationItems
    End Function

    Public Function SaveEVendor(eVendorEntity As DocuProCommon.POCO.EVendor, doValidation As Boolean) As List(Of ValidationItem)
        Dim validationItems As New List(Of ValidationItem)

        ' Same flow as SaveERejectionReason: optional validation, then an add for id 0 and an
        ' update otherwise.
        If doValidation = True Then
            validationItems = _ValidateEVendor(eVendorEntity)
        End If

        If Not validationItems.Any() Then
            If eVendorEntity.EVendorID = Nothing Then
                _eRecordingDal.Value.AddEVendor(eVendorEntity)
            Else
                _eRecordingDal.Value.UpdateEVendor(eVendorEntity)
            End If
        End If

        Return validationItems
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function GetDocumentId(packageId As Integer, sequence As Integer) As Integer
        Return _eRecordingDal.Value.GetDocumentId(packageId, sequence)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function GetPackageId(packageNumber As String, vendorCode As String) As Integer
        Return _eRecordingDal.Value.GetPackageId(packageNumber, vendorCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function GetPendingTaskCount(workflowTaskId As Integer) As Integer
        Return _eRecordingDal.Value.GetPendingTaskCount(workflowTaskId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Function GetTempERecordingDocumentField(ePackageId As Integer, sequence As Integer, fieldType As ERecordingDocTempFieldTypes) As TemporaryERecordingDocumentFieldEntity
        Return _eRecordingDal.Value.GetTempERecordingDocumentField(ePackageId, sequence, fieldType)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Sub SaveTemporaryERecordingDocumentField(tempField As TemporaryERecordingDocumentFieldEntity)
        _eRecordingDal.Value.SaveTemporaryERecordingDocumentField(tempField)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleMethodCall)>
    Public Sub UpdatePackageStatus(ePackageID As Integer, statusId As Integer)
        _eRecordingDal.Value.UpdatePackageStatus(ePackageID, statusId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcludedFromCodeCoverageScope)>
    Public Sub WriteG2GImagesToResponseFolder(images As List(Of DocuProCommon.POCO.ImageInfo), resourcePath As String, responseFolder As String, instrumentCode As String, vendorCode As String)
        ' Images missing from disk are skipped. Present ones are copied, not moved, into a folder
        ' named instrumentCode_vendorCode, the pattern ProcessG2GERecordingPackages parses from
        ' submission folder names.
        For Each image As DocuProCommon.POCO.ImageInfo In images
            'Build path to current location of image
            Dim imagePath As String = Path.Combine(resourcePath, "images", image.RelativePath, image.Filename)

            'Build path to destination of image in response folder
            Dim responsePath As String = Path.Combine(responseFolder, String.Format("{0}_{1}", instrumentCode, vendorCode))

            'If the image exists, create the response folder if it doesn't exist, then write the image
            If (File.Exists(imagePath)) Then
                If (Not Directory.Exists(responsePath)) Then
                    Directory.CreateDirectory(responsePath)
                End If

                ' File.Copy is called without the overwrite flag, so it throws if the response
                ' folder already holds a file of that name.
                File.Copy(imagePath, Path.Combine(responsePath, image.Filename))
            End If
        Next
    End Sub

#Region "G2G eRecording -- Create PRIA Objects"

    ''' <summary>
    ''' Assembles the request tree top-down, with each _Create* helper building one branch. Most
    ''' party and name fields are empty strings; only the vendor code and name, instrument code and
    ''' name, package number, timestamp and the file itself carry data.
    ''' </summary>
    <ExcludeFromCodeCoverage>
    Private Function _CreateRequestGroup(instrumentCode As String, vendorCode As String, imageFile As FileInfo, nextPackageNumber As String) As PRIA.REQUEST_GROUP
        Dim requestGroup As New PRIA.REQUEST_GROUP

        requestGroup.PRIAVersionIdentifier = "2.4.1"
        requestGroup.REQUESTING_PARTY = _CreateRequestingParty(vendorCode)
        requestGroup.RECEIVING_PARTY = _CreateReceivingParty()
        requestGroup.SUBMITTING_PARTY = _CreateSubmittingParty(vendorCode)
        requestGroup.REQUEST = _CreateRequest(instrumentCode, imageFile, nextPackageNumber)

        Return requestGroup
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateRequest(instrumentCode As String, imageFile As FileInfo, nextPackageNumber As String) As PRIA.REQUEST_GROUPREQUEST
        Dim request As New PRIA.REQUEST_GROUPREQUEST

        request.InternalAccountIdentifier = String.Empty
        ' Local time formatted as yyyy-MM-ddTHH:mm:ss, with no offset.
        request.RequestDateTime = Now.ToString("yyyy-MM-ddTHH:mm:ss")
        request.PRIA_REQUEST = _CreatePriaRequest(instrumentCode, imageFile, nextPackageNumber)

        Return request
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreatePriaRequest(instrumentCode As String, imageFile As FileInfo, nextPackageNumber As String) As PRIA.REQUEST_GROUPREQUESTPRIA_REQUEST
        Dim priaRequest As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUEST

        priaRequest.PACKAGE = _CreatePackage(instrumentCode, imageFile, nextPackageNumber)

        Return priaRequest
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreatePackage(instrumentCode As String, imageFile As FileInfo, nextPackageNumber As String) As PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGE
        Dim pkg As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGE
        Dim optionsDal As New OptionsDal(Me._connectionString)

        pkg._Comment = String.Empty
        ' Example: with nextPackageNumber "000041", the identifier is G2G-000041 and the stored
        ' option becomes "000042". D6 pads to at least six digits, so 999999 becomes 1000000.
        pkg._Identifier = String.Format("{0}{1}", "G2G-", nextPackageNumber)

        'Increment next_G2G_package_number option to keep up to date
        Dim nextPkg As Long = CLng(nextPackageNumber)
        nextPackageNumber = (nextPkg + 1).ToString("D6")
        ' The new value is stored at once, so a number is used up even when the request later
        ' fails to send.
        optionsDal.SetOption(New OptionCriteria("next_G2G_package_number") With {.OptionValue = nextPackageNumber})

        pkg.PRIA_DOCUMENT = New List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENT)
        pkg.PRIA_DOCUMENT.Add(_CreatePriaDocument(instrumentCode, imageFile))

        Return pkg
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreatePriaDocument(instrumentCode As String, imageFile As FileInfo) As PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENT
        Dim doc As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENT
        Dim instrumentDal As New InstrumentDal(Me._connectionString)

        ' Each request holds exactly one document, sequence 1, with one grantor and one grantee
        ' whose fields are all empty strings.
        doc.RecordableDocumentSequenceIdentifier = "1"
        ' The document type is the instrument's name, looked up from its code.
        doc.RecordableDocumentType = instrumentDal.GetInstrumentName(instrumentCode)
        doc._Code = instrumentCode
        doc._UniqueIdentifier = "0"
        doc.GRANTOR = _CreatePriaGrantors()
        doc.GRANTEE = _CreatePriaGrantees()
        doc.EMBEDDED_FILE = New List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILE)
        doc.EMBEDDED_FILE.Add(_CreateEmbeddedFile(imageFile))

        Return doc
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreatePriaGrantors() As List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTOR)
        Dim grantors As New List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTOR)
        Dim grantor As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTOR

        grantor._City = String.Empty
        grantor._PostalCode = String.Empty
        grantor._State = String.Empty
        grantor._StreetAddress = String.Empty
        grantor._StreetAddress2 = String.Empty
        grantor._FirstName = String.Empty
        grantor._LastName = String.Empty
        grantor._MiddleName = String.Empty
        grantor._NameSuffix = String.Empty

        grantors.Add(grantor)

        Return grantors
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreatePriaGrantees() As List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTEE)
        Dim grantees As New List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTEE)
        Dim grantee As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTEE

        grantee._City = String.Empty
        grantee._PostalCode = String.Empty
        grantee._State = String.Empty
        grantee._StreetAddress = String.Empty
        grantee._StreetAddress2 = String.Empty
        grantee._FirstName = String.Empty
        grantee._LastName = String.Empty
        grantee._MiddleName = String.Empty
        grantee._NameSuffix = String.Empty

        grantees.Add(grantee)

        Return grantees
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateEmbeddedFile(imageFile As FileInfo) As PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILE
        Dim embedFile As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILE

        embedFile.EmbeddedFileName = imageFile.Name
        ' File type and MIME type are fixed to TIFF because only .tif* files reach this builder.
        embedFile.EmbeddedFileType = "tiff"
        embedFile.EmbeddedFileVersion = String.Empty
        embedFile.FileDescription = String.Empty
        embedFile.FileEncodingType = "base64"
        embedFile.MIMEType = "image/tiff"
        embedFile._ID = String.Empty
        embedFile.DOCUMENT = New List(Of PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILEDOCUMENT)
        embedFile.DOCUMENT.Add(_CreateDocument(imageFile))

        Return embedFile
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateDocument(imageFile As FileInfo) As PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILEDOCUMENT
        Dim document As New PRIA.REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILEDOCUMENT

        document._DocumentNonRecordableIndicator = "N"

        ' This is not ideal for larger images. The improvement would be to stream them from disk.
        Dim imageBytes As Byte() = File.ReadAllBytes(imageFile.FullName)
        ' The TIFF bytes travel inline as base64 in the request XML, matching the FileEncodingType
        ' set by _CreateEmbeddedFile.
        document.Value = Convert.ToBase64String(imageBytes)

        Return document
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateSubmittingParty(vendorCode As String) As PRIA.REQUEST_GROUPSUBMITTING_PARTY
        Dim submittingParty As New PRIA.REQUEST_GROUPSUBMITTING_PARTY

        ' The submitting party is identified by the vendor code, which the caller has already
        ' upper-cased.
        submittingParty._Identifier = vendorCode
        Return submittingParty
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateReceivingParty() As PRIA.REQUEST_GROUPRECEIVING_PARTY
        Dim receivingParty As New PRIA.REQUEST_GROUPRECEIVING_PARTY

        receivingParty._Identifier = String.Empty

        Return receivingParty
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateRequestingParty(vendorCode As String) As PRIA.REQUEST_GROUPREQUESTING_PARTY
        Dim requestingParty As New PRIA.REQUEST_GROUPREQUESTING_PARTY
        Dim name As String

        ' The vendor name from the DAL is the only requesting-party field that is filled in.
        name = _eRecordingDal.Value.GetEVendorName(vendorCode)

        requestingParty._City = String.Empty
        requestingParty._State = String.Empty
        requestingParty._Country = String.Empty
        requestingParty._Name = name
        requestingParty._PostalCode = String.Empty
        requestingParty._StreetAddress = String.Empty
        requestingParty._StreetAddress2 = String.Empty

        requestingParty.CONTACT_DETAIL = _CreateRequestingPartyContactDetail()

        Return requestingParty
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateRequestingPartyContactDetail() As PRIA.REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAIL
        Dim contactDetail As New PRIA.REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAIL

        contactDetail._Name = String.Empty
        contactDetail.CONTACT_POINT = _CreateRequestingPartyContactDetailContactPoint()

        Return contactDetail
    End Function

    <ExcludeFromCodeCoverage>
    Private Function _CreateRequestingPartyContactDetailContactPoint() As PRIA.REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAILCONTACT_POINT
        Dim contactPoint As New PRIA.REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAILCONTACT_POINT

        contactPoint._RoleType = String.Empty
        contactPoint._Type = String.Empty
        contactPoint._TypeOtherDescription = String.Empty
        contactPoint._Value = String.Empty

        Return contactPoint
    End Function

#End Region

#Region "Validation"

    Private Function _ValidateERejectionReason(reason As DocuProCommon.POCO.ERejectionReason) As List(Of ValidationItem)
        Dim validationItems As New List(Of ValidationItem)
        ' The uniqueness query runs only when a sort order is present; a missing one is reported
        ' by the required check below. The reason's own id is passed along with the sort value.
        Dim sortUsed As Boolean = reason.SortOrder.HasValue AndAlso _eRecordingDal.Value.IsRejectionReasonSortUsed(reason.SortOrder.Value, reason.ERejectionReasonId)

        ' Every check runs and every failure is collected, so the caller can show them all
        ' together.
        If sortUsed = True Then
            validationItems.Add(New ValidationItem("eRejection Reason with sort order already exists. Please enter another value for the sort order.", ErrorSeverity.Blocker))
        End If
        If String.IsNullOrWhiteSpace(reason.Reason) Then
            validationItems.Add(New ValidationItem("Reason is required. Please enter a reason.", ErrorSeverity.Blocker))
        End If
        If Not reason.SortOrder.HasValue Then
            validationItems.Add(New ValidationItem("Sort order is required. Please enter a sort order.", ErrorSeverity.Blocker))
        End If

        Return validationItems
    End Function

    Private Function _ValidateEVendor(vendor As DocuProCommon.POCO.EVendor) As List(Of ValidationItem)
        Dim validationItems As New List(Of ValidationItem)
        Dim nameUsed As Boolean = _eRecordingDal.Value.DoesEVendorNameExist(vendor.VendorName, vendor.EVendorID)
        Dim codeUsed As Boolean = _eRecordingDal.Value.DoesEVendorCodeExist(vendor.VendorCode, vendor.EVendorID)
        ' Username uniqueness is checked only for non-G2G vendors, but a blank username is still
        ' rejected for every vendor below.
        Dim usernameUsed As Boolean = Not vendor.IsG2GVendor AndAlso _eRecordingDal.Value.DoesEVendorUsernameExist(vendor.Username, vendor.EVendorID)

        If nameUsed = True Then
            validationItems.Add(New ValidationItem("A vendor already exists with this name. Please enter a different name.", ErrorSeverity.Blocker))
        End If
        If codeUsed = True Then
            validationItems.Add(New ValidationItem("A vendor already exists with this code. Please enter a different code.", ErrorSeverity.Blocker))
        End If
        If usernameUsed = True Then
            validationItems.Add(New ValidationItem("A vendor already exists with this username. Please enter a different username.", ErrorSeverity.Blocker))
        End If
        ' A CustomerID of 0 counts as no customer selected.
        If vendor.CustomerID = 0 Then
            validationItems.Add(New ValidationItem("Customer is required. Please select a customer.", ErrorSeverity.Blocker))
        End If
        If String.IsNullOrWhiteSpace(vendor.VendorName) Then
            validationItems.Add(New ValidationItem("Vendor name is required. Please enter a name.", ErrorSeverity.Blocker))
        End If
        If String.IsNullOrWhiteSpace(vendor.VendorCode) Then
            validationItems.Add(New ValidationItem("Vendor code is required. Please enter a code.", ErrorSeverity.Blocker))
        End If
        If String.IsNullOrWhiteSpace(vendor.Password) Then
            validationItems.Add(New ValidationItem("Password is required. Please enter a password.", ErrorSeverity.Blocker))
        End If
        ' VB string <> treats Nothing and "" as equal, so two blank passwords pass this check but
        ' still fail the required-password check above.
        If vendor.Password <> vendor.RetypePassword Then
            validationItems.Add(New ValidationItem("Passwords do not match.", ErrorSeverity.Blocker))
        End If
        If String.IsNullOrWhiteSpace(vendor.Username) Then
            validationItems.Add(New ValidationItem("Username is required. Please enter a username.", ErrorSeverity.Blocker))
        End If

        Return validationItems
    End Function

#End Region

#Region "SystemCalls"

    <ExcludeFromCodeCoverage>
    Private Sub _WriteEventLogEntry(eventSource As String, message As String, entryType As EventLogEntryType)
        ' Writes to the Windows event log under the source name passed in; every caller in this
        ' class uses G2G eRecording Plugin.
        EventLog.WriteEntry(eventSource, message, entryType)
    End Sub

#End Region

    ''' <summary>
    ''' Resamples so the page keeps its physical size at the new DPI: each axis is scaled by target
    ''' resolution over current resolution. Example: a 1700x2200 page at 200 DPI scales by 1.5 to
    ''' 2550x3300 and is stamped 300x300 DPI. A new image is returned, which the caller disposes.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExcludedFromCodeCoverageScope)>
    Private Function _ChangeImageResolution(x As Integer, y As Integer, sourceImage As AtalaImage) As AtalaImage
        Dim desiredDpi As Dpi = New Dpi(x, y, ResolutionUnit.DotsPerInch)
        Dim proportion As Single = CType(desiredDpi.X, Single) / CType(sourceImage.Resolution.X, Single)

        Dim proportionY As Single = CType(desiredDpi.Y, Single) / CType(sourceImage.Resolution.Y, Single)

        Dim scale = New PointF(proportion, proportionY)
        ' Create a new size, based on the scale
        Dim scaledSize As SizeF = New SizeF(scale.X * sourceImage.Width,
                         scale.Y * sourceImage.Height)
        ' ToSize truncates fractional pixels, so a width of 1000.6 becomes 1000.
        Dim resampleCommand As New ResampleCommand(scaledSize.ToSize())
        Dim resampledImage As AtalaImage = resampleCommand.Apply(sourceImage).Image
        resampledImage.Resolution = desiredDpi
        Return resampledImage
    End Function
End Class
End Namespace
