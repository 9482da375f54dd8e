' Exports new and changed documents as one XML file each into a base export folder, copies their
' image files beside them, and then writes four summary files: stats, instruments, government lots
' and removals. DoExport drives every stage in a fixed order. All stages share the Errors list of
' one iDocExportResults, and each stage checks that list before going on, so the first failure
' skips every later stage. When FTP export is on, the folder is zipped, every other file is
' deleted, and what remains is uploaded with retries. Only a run with no errors stores its sync
' time back as an option. Progress goes to two text logs beside the assembly and, when enabled, to
' the Windows event log.
Imports System.Diagnostics
Imports System.IO
Imports System.Xml.Serialization
Imports DocuProCommon
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProCommon.iDocSync
Imports DocuProCommon.Enums
Imports DocuProCommon.Core.Factories
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.Core.Attributes
Imports System.Reflection
Imports DocuProDataAccess
Imports Ionic.Zip
Imports NTPClient

Namespace Processors
''' <summary>
''' Each DAL is built on first use. The only state that lasts between calls is the current export
''' log file name, so one instance can drive several exports.
''' </summary>
Public Class iDocSyncProcessor
    ''' <summary>
    ''' Nothing when the parameterless constructor is used. A value that is Nothing, empty or
    ''' whitespace makes every _Load...Dal method use the DAL's parameterless constructor.
    ''' UtilitiesProcessor is given this value as it stands.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Each Lazy holds a factory set in _InitializeDals, so building the processor opens no DAL.
    ''' The first .Value call creates it, and later calls reuse that same instance for the life of
    ''' the processor.
    ''' </summary>
    Private _optionsDal As Lazy(Of DAL.OptionsDal),
            _iDocSyncDal As Lazy(Of DAL.iDocSyncDal),
            _partyDal As Lazy(Of DAL.PartyDal),
            _legalsDal As Lazy(Of DAL.LegalsDal),
            _assessorNumberDal As Lazy(Of DAL.AssessorNumberDal),
            _collateralInformationDal As Lazy(Of DAL.CollateralInformationDal),
            _customFieldsDal As Lazy(Of DAL.CustomFieldsDal),
            _documentClassDal As Lazy(Of DAL.DocumentClassDal)

    ''' <summary>
    ''' Read once from the "temp_log_filename" option the first time a current-log write or
    ''' truncation needs it, then kept. A change to that option during the instance's life is not
    ''' picked up.
    ''' </summary>
    Private _currentLogFileName As String

    ''' <summary>
    ''' These four names, along with each document's "&lt;Number&gt;.xml", are the files written
    ''' into the base export folder, and they go into the FTP zip.
    ''' </summary>
    Private Const STATS_FILE_NAME As String = "stats.xml"
    Private Const GOVERNMENT_LOTS_FILE_NAME As String = "gov_lots.xml"
    Private Const INSTRUMENTS_FILE_NAME As String = "instruments.xml"
    Private Const REMOVALS_FILE_NAME As String = "removals.xml"
    ''' <summary>
    ''' Used when the "temp_log_filename" option is missing or blank.
    ''' </summary>
    Private Const DEFAULT_CURRENT_EXPORT_LOG_FILE_NAME As String = "CurrentExportLog.txt"
    ''' <summary>
    ''' The full log is only ever appended to. No code here truncates it, unlike the current export
    ''' log.
    ''' </summary>
    Private Const LOG_FILE_NAME As String = "SyncLog.txt"
    ''' <summary>
    ''' Used only when the "TimeServerAddress" app setting is absent. The two-argument If replaces
    ''' only Nothing, so an empty setting is passed to the client as it is.
    ''' </summary>
    Private Const TIME_SERVER As String = "tick.usno.navy.mil"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Public Sub New()
        _InitializeDals()
        _InitializeEventLog()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString

        _InitializeDals()
        _InitializeEventLog()
    End Sub

    ''' <summary>
    ''' Every read of this property makes a fresh network time query. A single log line or error
    ''' message can therefore cost one round trip, and two reads in a row can differ slightly. If
    ''' anything throws, such as a timeout or an unreachable host, the local clock is used instead.
    ''' One run can therefore mix server and local times.
    ''' </summary>
    Public ReadOnly Property CurrentDateTime As DateTime
        Get
            Try
                ' The app setting wins when present. Otherwise the constant server is queried.
                Dim timeClient As New NTPClient.NTPClient(If(System.Configuration.ConfigurationManager.AppSettings("TimeServerAddress"), TIME_SERVER))
                timeClient.Connect(False)
                Return timeClient.TransmitTimestamp
            Catch ex As Exception
                Return Now()
            End Try
        End Get
    End Property

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Logging)>
    Public Function DoesCustomerHaveiDocSyncHistory(customerId As Integer) As Boolean
        Return _iDocSyncDal.Value.DoesCustomerHaveiDocSyncHistory(customerId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Public Function DoExport(iDocExportCriteria As iDocExportCriteria) As iDocExportResults
        WriteEventLog("Entering main DoExport Function in Processor", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
        Dim syncDateTime As Date
        Dim exportResults As New iDocExportResults

        ' Kept outside the Try so the batch loop can pass it to the DAL and to _CopyImages.
        Dim resourcePath = String.Empty
        ' Starts as an empty list, so if the id query fails, the later Nothing/Any check simply
        ' skips the batch loop.
        Dim documentsToExport As New List(Of Integer)

        Try
            WriteEventLog("Getting & Setting Resource Path", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
            ' The root folder for stored files. Images are read from its "Images" subfolder, and
            ' the DAL also receives it for each batch.
            resourcePath = _optionsDal.Value.GetOptionValue(New OptionCriteria With {.OptionKey = "resource_path"})

            ' A blank path adds an error, which skips every later stage. Errors found this early
            ' are only returned, not written to the text logs.
            If String.IsNullOrWhiteSpace(resourcePath) Then
                exportResults.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: Resource path is not set in DocuPro.")
            End If
        Catch ex As Exception
            exportResults.Errors.Add(ex.ToString())
            WriteEventLog(ex.ToString(), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
        End Try

        If Not (exportResults.Errors.Any()) Then
            Dim documentsToExportForiDoc As List(Of iDocSync.Document)

            Try
                ' Both times are taken before the id query runs, so a document changed while it
                ' runs is exported again by the next run. syncDateTime becomes the
                ' ExportDateTime attribute in stats.xml.
                syncDateTime = CurrentDateTime

                exportResults.LastSyncTime = CurrentDateTime.ToString("M/d/yyyy h:mm:ss tt")
                ' If this throws, documentsToExport stays an empty list. The folder below is still
                ' cleared or created, but the error then stops everything after it.
                documentsToExport = _iDocSyncDal.Value.GetNewAndChangedDocumentIdsForiDocExport(iDocExportCriteria)
            Catch ex As Exception
                exportResults.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: Encountered an error retrieving document data.")
                WriteEventLog(ex.ToString(), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
            End Try

            WriteEventLog("Initializing Export Directory", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
            ' Removes the previous run's files so that the zip and upload contain only this run's
            ' output. It runs even when the id query above failed.
            _InitializeExportDirectory(iDocExportCriteria, exportResults)
            WriteEventLog("Done Initializing Export Directory", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
            If Not (exportResults.Errors.Any()) Then
                Dim totalDocumentCount As Integer = 0
                ' When no ids come back, no document XML is written, but the four summary files,
                ' FTP and the last sync update still run. The exported count is 0.
                If (documentsToExport IsNot Nothing AndAlso documentsToExport.Any()) Then
                    Dim listDocumentsToExport As New List(Of Integer)
                    Dim totalCount As Integer = documentsToExport.Count
                    Dim processedCount As Integer = 0
                    listDocumentsToExport.AddRange(documentsToExport)
                    WriteEventLog("Iterating documents...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                    ' The ids are taken from the front in batches of 1000, which keeps each DAL
                    ' fetch bounded. For example, 2500 ids give batches of 1000, 1000 and 500,
                    ' processedCount becomes 1000, 2000 and 2500, and the loop ends.
                    While processedCount < totalCount

                        Try
                            Dim listOfDocumentIdsToProcess As List(Of Integer) = listDocumentsToExport.Take(1000).ToList()
                            processedCount += listOfDocumentIdsToProcess.Count
                            listDocumentsToExport.RemoveRange(0, listOfDocumentIdsToProcess.Count)
                            ' Reassigned on every pass. A batch sees only the documents fetched
                            ' for its own ids.
                            documentsToExportForiDoc = _iDocSyncDal.Value.GetDocumentsForiDocSync(listOfDocumentIdsToProcess, resourcePath)
                        Catch ex As Exception
                            WriteEventLog(ex.ToString(), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                            exportResults.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: Encountered the following error retrieving document data.")
                            ' A failed fetch ends the loop. Later batches are not tried, and the
                            ' Else branch below writes the error to the logs.
                            Exit While
                        End Try

                        'If no errors were generated for the previous Document Generation
                        If Not (exportResults.Errors.Any()) Then
                            ' The error check above covers the whole list. After one batch records
                            ' an XML or image error, the loop still fetches the remaining batches
                            ' but writes nothing for them. Within a batch, images are copied after
                            ' its XML files, even if the XML step added errors.
                            If documentsToExportForiDoc.Any() Then
                                'TOTAL ATTEMPTED / SUCCESSFULL EXPORT. 

                                totalDocumentCount += _GenerateDocumentXMLFiles(iDocExportCriteria, documentsToExportForiDoc, exportResults)
                                _CopyImages(iDocExportCriteria, documentsToExportForiDoc, resourcePath, exportResults)
                            End If
                        End If
                    End While
                    WriteEventLog("Done iterating documents...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                End If

                ' The four summary files are written in this order. Each one adds its own error
                ' and the next one still runs. If errors already exist, none of them is written,
                ' and the collected errors are logged instead.
                If (Not (exportResults.Errors.Any())) Then
                    _WriteStats(syncDateTime, iDocExportCriteria.BaseExportFolder, exportResults)
                    _WriteInstruments(iDocExportCriteria.BaseExportFolder, exportResults)
                    _WriteGovernmentLots(iDocExportCriteria.BaseExportFolder, exportResults)
                    ' The previous sync time from the criteria is passed on, so the DAL can pick
                    ' removals since then. It may be Nothing.
                    _WriteRemovals(iDocExportCriteria.BaseExportFolder, iDocExportCriteria.LastSyncDateTime, exportResults)
                Else
                    _WriteErrorsToLogs(exportResults.Errors)
                End If

                ' Set whether or not errors occurred, so a caller can see partial progress.
                exportResults.ExportedDocumentCount = totalDocumentCount

                'FTP Zips Files and Sends to External FTP After all operations...So Errors On FTP Will Not Prevent Any Sub Exports
                If (Not (exportResults.Errors.Any()) AndAlso iDocExportCriteria.FTPExport) Then
                    WriteEventLog("Beginning FTP Export", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                    Try
                        ' The error list is empty at this point, so a non-empty result here means
                        ' _WriteErrorsToLogs logs exactly the FTP errors.
                        Dim ftpErrors As List(Of String) = _FTPDocuments(iDocExportCriteria)

                        If ftpErrors.Any Then
                            exportResults.Errors.AddRange(ftpErrors)
                            _WriteErrorsToLogs(exportResults.Errors)
                        End If
                        WriteEventLog("Completed FTP Export", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                    Catch ex As Exception
                        ' Reached when something outside _FTPDocuments' own handlers throws, for
                        ' example deleting a non-zip file or listing the folder.
                        Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Error occurred during FTP process: {ex.ToString()}"

                        exportResults.Errors.Add(errorMessage)

                        ' A blank line goes to both logs first, so the message stands apart from
                        ' earlier entries. The same pattern is used throughout.
                        _WriteToFullLog(String.Empty)
                        _WriteToCurrentExportLog(String.Empty)

                        _WriteToFullLog(errorMessage)
                        _WriteToCurrentExportLog(errorMessage)
                    End Try
                End If

                ' Only a run with no errors at all writes the completion block and advances the
                ' stored sync time. Any failure, including an FTP failure, leaves the previous
                ' value unchanged.
                If (Not (exportResults.Errors.Any())) Then
                    _PerformFinalExportLogging(exportResults.ExportedDocumentCount)

                    ' The option key is built from the subset's text. For example, a subset that
                    ' renders as "daily" gives "last_daily_sync".
                    Dim lastSyncSetting As String = $"last_{iDocExportCriteria.SubsetToExport}_sync"
                    _optionsDal.Value.SetOption(New OptionCriteria() With {.OptionKey = lastSyncSetting, .OptionValue = exportResults.LastSyncTime})
                End If
            End If
        End If

        Return exportResults
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Public Sub PerformInitialExportLogging()
        Dim exportBeginMessage As String = $"{CurrentDateTime.ToString()}: Beginning export"

        _WriteToFullLog(exportBeginMessage)

        _StartNewCurrentFileLog()

        _WriteToCurrentExportLog(exportBeginMessage)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Public Function PerformInitialExportValidation(filter As String, filePath As String) As iDocExportResults
        Dim exportValidationResults As New iDocExportResults

        If (String.IsNullOrWhiteSpace(filter) OrElse
            (Not (filter.Equals("none", StringComparison.OrdinalIgnoreCase)) AndAlso
            (Not (filter.Equals("archive", StringComparison.OrdinalIgnoreCase))) AndAlso
            (Not (filter.Equals("validated", StringComparison.OrdinalIgnoreCase))))) Then
            exportValidationResults.Errors.Add("Unable to Export: The 'Filter' parameter is not set to one of the valid options of ""none"", ""validated"" or ""archive"".")
        End If

        If (String.IsNullOrWhiteSpace(filePath)) Then
            exportValidationResults.Errors.Add("Unable to Export: The 'File Path' property is not set.")
        End If

        If (exportValidationResults.Errors.Any()) Then
            _WriteErrorsToLogs(exportValidationResults.Errors)
        End If

        Return exportValidationResults
    End Function

    ''' <summary>
    ''' An Id of 0 marks a new notification. The DAL's insert supplies the new id, which is
    ''' returned. Any other Id, including a negative one, is updated in place, and that Id is
    ''' returned unchanged.
    ''' </summary>
    Public Function SaveIDocSyncNotification(notification As IDocSyncNotificationEntity) As Long
        Dim notificationId As Long = notification.Id

        If (notification.Id = 0) Then
            notificationId = _iDocSyncDal.Value.AddIDocSyncNotification(notification)
        Else
            _iDocSyncDal.Value.UpdateIDocSyncNotification(notification)
        End If

        Return notificationId
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Public Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)
        Try
            If (isLoggingEnabled) Then
                If Not EventLog.SourceExists("iDoc Export Plugin") Then
                    EventLog.CreateEventSource("iDoc Export Plugin", "Application")
                End If

                EventLog.WriteEntry("iDoc Export Plugin", message, entryType)
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Sub _InitializeDals()
        _iDocSyncDal = New Lazy(Of DAL.iDocSyncDal)(Function()
                                                        Return _LoadiDocSyncDal()
                                                    End Function)

        _optionsDal = New Lazy(Of DAL.OptionsDal)(Function()
                                                      Return _LoadOptionsDal()
                                                  End Function)

        _partyDal = New Lazy(Of DAL.PartyDal)(Function()
                                                  Return _LoadPartyDal()
                                              End Function)

        _legalsDal = New Lazy(Of DAL.LegalsDal)(Function()
                                                    Return _LoadLegalsDal()
                                                End Function)

        _assessorNumberDal = New Lazy(Of DAL.AssessorNumberDal)(Function()
                                                                    Return _LoadAssessorNumberDal()
                                                                End Function)

        _collateralInformationDal = New Lazy(Of DAL.CollateralInformationDal)(Function()
                                                                                  Return _LoadCollateralInformationDal()
                                                                              End Function)

        _customFieldsDal = New Lazy(Of DAL.CustomFieldsDal)(Function()
                                                                Return _LoadCustomFieldsDal()
                                                            End Function)

        _documentClassDal = New Lazy(Of DAL.DocumentClassDal)(Function()
                                                                  Return _LoadDocumentClassDal()
                                                              End Function)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadAssessorNumberDal() As DAL.AssessorNumberDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.AssessorNumberDal()
        Else
            Return New DAL.AssessorNumberDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadCollateralInformationDal() As DAL.CollateralInformationDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.CollateralInformationDal()
        Else
            Return New DAL.CollateralInformationDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadCustomFieldsDal() As DAL.CustomFieldsDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.CustomFieldsDal()
        Else
            Return New DAL.CustomFieldsDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadDocumentClassDal() As DAL.DocumentClassDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.DocumentClassDal()
        Else
            Return New DAL.DocumentClassDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadiDocSyncDal() As DAL.iDocSyncDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.iDocSyncDal()
        Else
            Return New DAL.iDocSyncDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadLegalsDal() As DAL.LegalsDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.LegalsDal()
        Else
            Return New DAL.LegalsDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadOptionsDal() As DAL.OptionsDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.OptionsDal()
        Else
            Return New DAL.OptionsDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Function _LoadPartyDal() As DAL.PartyDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New DAL.PartyDal()
        Else
            Return New DAL.PartyDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorToDal)>
    Private Sub _SetCurrentExportLogFileName()
        Dim utilities As New UtilitiesProcessor(_connectionString)
        Dim logFileName As String = utilities.GetOption(New OptionCriteria() With {.OptionKey = "temp_log_filename"})

        If (String.IsNullOrWhiteSpace(logFileName)) Then
            logFileName = DEFAULT_CURRENT_EXPORT_LOG_FILE_NAME
        End If

        _currentLogFileName = logFileName
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _CopyImages(iDocExportCriteria As iDocExportCriteria,
                            documents As List(Of iDocSync.Document),
                            resourcePath As String, exportResults As iDocExportResults)

        Dim imageIsQualifiedForCopy As Boolean

        For Each iDocDocument In documents.Where(Function(item) item.Images IsNot Nothing)
            For Each image In iDocDocument.Images
                imageIsQualifiedForCopy = False

                Dim imagePath As String = Path.Combine(resourcePath, "Images", image.RelativePath, image.Filename)
                ' True whenever either date is missing. Otherwise it is True when the image
                ' changed at or after the last sync. For example, with a last sync of 10:00, an
                ' image modified at 10:00 gives True and one modified at 09:00 gives False.
                Dim shouldUpdate As Boolean? = If(iDocExportCriteria.LastSyncDateTime.HasValue AndAlso image.LastModified.HasValue, image.LastModified.Value >= iDocExportCriteria.LastSyncDateTime.Value, True)

                ' A False result is replaced by whether the filter is Archive. Under Archive every
                ' image qualifies whatever its date. Under other filters only the image dates
                ' decide.
                shouldUpdate = If(shouldUpdate Is Nothing OrElse Not shouldUpdate, (iDocExportCriteria.FilterOption = iDocExportFilterOptions.Archive), shouldUpdate)

                If True = shouldUpdate Then
                    If File.Exists(imagePath) Then 'This check is here so it supports the "archive" option when the user sets "Filter" = "none"
                        imageIsQualifiedForCopy = True
                    End If
                End If

                If imageIsQualifiedForCopy Then
                    If (iDocExportCriteria.LocalExport) Then
                        ' Images are placed flat in the export folder root by file name alone, and
                        ' Copy overwrites. Two images with the same Filename under different
                        ' RelativePaths therefore end up as one file, the last one copied.
                        Dim exportImagePath As String = Path.Combine(iDocExportCriteria.BaseExportFolder, image.Filename)

                        If File.Exists(imagePath) Then
                            ' The derived exception types are caught before their bases:
                            ' ArgumentNullException before ArgumentException, and PathTooLong,
                            ' DirectoryNotFound and FileNotFound before IOException. Moving a base
                            ' catch earlier would stop the more specific message from ever
                            ' appearing.
                            Try
                                File.Copy(imagePath, exportImagePath, True)
                            Catch ex As UnauthorizedAccessException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: The user does not have the required permissions to copy the image."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As ArgumentNullException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: The source or destination is empty."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As ArgumentException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: The source or destination is empty or contains one or more invalid characters as defined by InvalidPathChars."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As PathTooLongException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: The specified path, file name or both exceed the system-defined maximum length (paths must be less than 248 characters and file names must be less than 260 characters)."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As DirectoryNotFoundException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: The path specified in the source or destination path cannot be found (for example, it is on a mapped drive that is not accessible)."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As FileNotFoundException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: Source file was not found."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As NotSupportedException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: Source filename or destination filename is in an invalid format."

                                exportResults.Errors.Add(errorMessage)
                            Catch ex As IOException
                                Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Unable to copy image {imagePath} to {exportImagePath}: An IO error has occurred."

                                exportResults.Errors.Add(errorMessage)
                            End Try
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Function _FTPDocuments(iDocExportCriteria As iDocExportCriteria) As List(Of String)
        WriteEventLog("Entering _FTPDocuments Method", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
        Dim listOfProcessingErrors As New List(Of String)
        ' Created before the zip exists. EnumerateFiles at the deletion step reads the folder as
        ' it is then, so it sees the zip and any segments.
        Dim baseExportFolder As New DirectoryInfo(iDocExportCriteria.BaseExportFolder)
        Dim zipFileName As String
        Dim zipFilePath As String
        Dim responseMessage As String

        WriteEventLog("Validating FTP Settings", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
        ' Validation errors are only returned here. DoExport writes them to the logs.
        listOfProcessingErrors.AddRange(_ValidateFTPSettings(iDocExportCriteria))
        If Not listOfProcessingErrors.Any() Then
            WriteEventLog("Done validating FTP settings: Settings OK", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
            Try
                WriteEventLog("Creating Zip File for FTP", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                ' The name has the form "<subset>Export_yyyyMMdd_HHmmss.zip". HH is the 24-hour
                ' clock, so a 2:05:09 PM run gives "140509". Date and time come from two separate
                ' clock reads.
                zipFileName = String.Format("{0}Export_{1}_{2}.zip", iDocExportCriteria.SubsetToExport, (CurrentDateTime.Date.ToString("yyyyMMdd")), CurrentDateTime.ToString("HHmmss"))
                zipFilePath = Path.Combine(iDocExportCriteria.BaseExportFolder, zipFileName)
                Using zipArchive As New ZipFile()
                    ' The segment size is taken as millions of bytes. For example, 50 gives
                    ' 50,000,000-byte segments, which DotNetZip writes as .z01, .z02 and so on
                    ' plus a final .zip. A value of 0 leaves the archive in one piece.
                    zipArchive.MaxOutputSegmentSize = 1000000 * iDocExportCriteria.ArchiveSegmentSize
                    ' The empty directory name puts the files at the archive root. The entries are
                    ' gathered before Save creates the zip file, so the archive does not contain
                    ' itself.
                    zipArchive.AddDirectory(iDocExportCriteria.BaseExportFolder, String.Empty)

                    ' The classic zip format records the entry count in 16 bits and sizes in 32
                    ' bits, so 65535 entries and 4 GB are its ceilings. Zip64 is used as necessary,
                    ' when the folder holds more entries or bytes than that.
                    zipArchive.UseZip64WhenSaving = Zip64Option.AsNecessary

                    zipArchive.Save(zipFilePath)
                End Using
                WriteEventLog("Done creating Zip file for FTP", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
            Catch ex As Exception
                WriteEventLog("Creating Zip File for failed: " & ex.ToString(), EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                listOfProcessingErrors.Add($"{CurrentDateTime.ToString()}: Unable to transmit to the FTP site: Exception occurred compressing files into zip archive.")

                _WriteToFullLog(String.Empty)
                _WriteToCurrentExportLog(String.Empty)

                responseMessage = $"{CurrentDateTime.ToString()}: Error compressing files: {ex.ToString()}"

                _WriteToFullLog(responseMessage)
                _WriteToCurrentExportLog(responseMessage)
            End Try


            If Not listOfProcessingErrors.Any() Then
                WriteEventLog("Completed creating Zip File for FTP", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                WriteEventLog("Attempting to remove all files other than .zip file", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                ' Keeps every file whose extension starts with ".z". That covers the .zip and any
                ' .z01-style split segments, so all segments survive and are uploaded. Every other
                ' file, including the XML files and images, is deleted, leaving only the archive
                ' to send.
                For Each sourceFile In baseExportFolder.EnumerateFiles().Where(Function(result) (Not (result.Extension.ToLower.StartsWith(".z", StringComparison.OrdinalIgnoreCase))))
                    sourceFile.Delete()
                Next
                WriteEventLog("Successfully removed all files other than .zip file", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                Dim successfullySent As Boolean = False
                Dim retryNumber As Integer = 0


                ' Attempts run FTPRetryCount + 1 times at most. For example, 2 allows three
                ' attempts, with 15-minute waits before the second and third, so up to 30 minutes
                ' of waiting. A negative count makes no attempt and adds no error.
                While Not successfullySent AndAlso retryNumber <= iDocExportCriteria.FTPRetryCount

                    WriteEventLog("Attempting to transmit to FTP site. Try: " & retryNumber + 1, EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                    ' One attempt sends every file left in the folder. An exception or a failed
                    ' upload stops the remaining files for that attempt, and the next attempt
                    ' starts again from the first file. Every exception message is added to the
                    ' returned list even if a later attempt succeeds. DoExport treats any returned
                    ' error as a failure.
                    Try
                        If retryNumber > 0 Then
                            ' Blocks the calling thread for the whole wait. DoExport does not
                            ' return until every retry is used up or an attempt succeeds.
                            Threading.Thread.Sleep(TimeSpan.FromMinutes(15))
                        End If
                        Dim tempBaseDir As New DirectoryInfo(iDocExportCriteria.BaseExportFolder)
                        ' The folder is listed again on each attempt. After the deletion above, it
                        ' holds only the archive file or files.
                        Dim filesToSend As FileInfo() = tempBaseDir.GetFiles()

                        For Each oFileInfo As FileInfo In filesToSend
                            WriteEventLog("Attempting to transmit the file " & oFileInfo.Name & " via FTP.", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                            Dim exportFactory As AExternalFactory

                            ' Only the SFTP mode uses the SFTP factory. Every other transfer mode
                            ' goes through the FTP zip factory. The address is the trimmed host
                            ' followed directly by the remote path, for example "H" and "/in/"
                            ' give "H/in/". The remote path itself is not trimmed.
                            If iDocExportCriteria.FTPTransferMode = FTPTransferMode.SFTP Then
                                exportFactory = New FileExportSFTPFactory(_connectionString, oFileInfo.Name, New FTPCredential() With {
                                         .Username = iDocExportCriteria.FTPUsername.Trim(),
                                         .Password = iDocExportCriteria.FTPPassword.Trim(),
                                         .Address = $"{iDocExportCriteria.FTPHost.Trim()}{iDocExportCriteria.RemoteFTPPath}"
                                     })

                            Else
                                exportFactory = New ZipExportFTPFactory(_connectionString, oFileInfo.Name, New FTPCredential() With {
                                         .Username = iDocExportCriteria.FTPUsername.Trim(),
                                         .Password = iDocExportCriteria.FTPPassword.Trim(),
                                         .Address = $"{iDocExportCriteria.FTPHost.Trim()}{iDocExportCriteria.RemoteFTPPath}"
                                     })
                            End If

                            ' The whole file is read into memory before sending, so memory use
                            ' grows with the file size. A smaller archive segment size keeps each
                            ' upload smaller.
                            Using uploadStream As New MemoryStream()
                                Using sourceStream As New FileStream(oFileInfo.FullName, FileMode.Open)
                                    sourceStream.CopyTo(uploadStream)

                                    ' The upload uses passive FTP mode.
                                    Dim transferFTPResponseResult = exportFactory.Send(Of MemoryStream)(uploadStream, ExternalFactoryConversionType.None, FTPMode.Passive)


                                    ' The attempt is judged by the last file handled. A failure
                                    ' sets this False and leaves the loop, while a run where every
                                    ' file succeeds leaves it True and ends the retries.
                                    successfullySent = transferFTPResponseResult.Successful

                                    ' An upload counts as successful only when the factory reports
                                    ' success and returns no error messages. A failed upload that
                                    ' throws no exception is written to the logs and added to the
                                    ' returned error list.
                                    If Not successfullySent OrElse (transferFTPResponseResult.ErrorMessages IsNot Nothing AndAlso transferFTPResponseResult.ErrorMessages.Any) Then


                                        successfullySent = False
                                        responseMessage = $"{CurrentDateTime.ToString()}: Upload of {oFileInfo.Name} failed. {Environment.NewLine}Error Message: {transferFTPResponseResult.Message}"
                                        listOfProcessingErrors.Add(responseMessage)

                                        WriteEventLog(responseMessage, EventLogEntryType.Error, iDocExportCriteria.EnableLogging)

                                        _WriteToFullLog(String.Empty)
                                        _WriteToCurrentExportLog(String.Empty)

                                        _WriteToFullLog(responseMessage)
                                        _WriteToCurrentExportLog(responseMessage)
                                        _WriteToFullLog(String.Empty)
                                        _WriteToCurrentExportLog(String.Empty)

                                        ' The success flag is always False here, but it is logged
                                        ' so the server's answer appears in the logs.
                                        responseMessage = $"{CurrentDateTime.ToString()}: Send Success Response From FTP Server: {successfullySent}"
                                        WriteEventLog(responseMessage, EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                                        _WriteToFullLog(responseMessage)
                                        _WriteToCurrentExportLog(responseMessage)

                                        If (transferFTPResponseResult.ErrorMessages IsNot Nothing) Then
                                            responseMessage = $"{CurrentDateTime.ToString()}: FTP Errors Collection Count: {transferFTPResponseResult.ErrorMessages.Count}"
                                            WriteEventLog(responseMessage, EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                                            _WriteToFullLog(String.Empty)
                                            _WriteToCurrentExportLog(String.Empty)

                                            _WriteToFullLog(responseMessage)
                                            _WriteToCurrentExportLog(responseMessage)


                                            ' Each error from the factory is written on its own.
                                            ' The full log gets two blank lines before each one,
                                            ' while the current log gets only the message.
                                            For Each errorMsg In transferFTPResponseResult.ErrorMessages
                                                successfullySent = False
                                                responseMessage = $"{CurrentDateTime.ToString()}: Error occurred transferring files: {errorMsg}: "

                                                WriteEventLog(responseMessage, EventLogEntryType.Error, iDocExportCriteria.EnableLogging)

                                                _WriteToFullLog(String.Empty)
                                                _WriteToFullLog(String.Empty)

                                                _WriteToFullLog(responseMessage)
                                                _WriteToCurrentExportLog(responseMessage)
                                            Next
                                        End If
                                        ' As after an exception, the attempt ends here and the next
                                        ' attempt sends every file again.
                                        Exit For
                                    Else
                                        responseMessage = $"{CurrentDateTime.ToString()}: Upload of {oFileInfo.Name} succeeded"
                                        WriteEventLog(responseMessage, EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                                        _WriteToFullLog(String.Empty)
                                        _WriteToFullLog(String.Empty)

                                        _WriteToFullLog(responseMessage)
                                        _WriteToCurrentExportLog(responseMessage)
                                    End If
                                End Using
                            End Using
                        Next
                    Catch ex As Exception
                        ' Holds the full exception text. It is added to the returned list, so
                        ' DoExport fails even if a later attempt succeeds.
                        Dim errorMessage As String = $"{CurrentDateTime.ToString()}: Error sending file: {ex.ToString()}"
                        listOfProcessingErrors.Add(errorMessage)
                        WriteEventLog(errorMessage, EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                        _WriteToFullLog(String.Empty)
                        _WriteToCurrentExportLog(String.Empty)

                        _WriteToFullLog(errorMessage)
                        _WriteToCurrentExportLog(errorMessage)
                    End Try
                    ' Incremented after every attempt, successful or not. The loop ends either on
                    ' success or when the count passes FTPRetryCount.
                    retryNumber += 1
                End While

            End If
        Else
            WriteEventLog("Done validating FTP settings: Validation Failed", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
        End If
        WriteEventLog("Leaving _FTPDcuments Function", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
        Return listOfProcessingErrors
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Function _GenerateDocumentXMLFiles(iDocExportCriteria As iDocExportCriteria,
                                               documentsToExport As List(Of iDocSync.Document),
                                               exportResult As iDocExportResults) As Integer

        ' Each document becomes "<Number>.xml" in the export folder, so two documents with the
        ' same Number leave only the last one written. The check covers the whole shared error
        ' list, so an error from an earlier batch or image copy stops this batch before its first
        ' file. The return value counts only the files written in this call.
        Dim exportedDocumentsCount As Integer = 0

        For Each iDoc In documentsToExport
            Dim filename As String = $"{iDoc.Number}.xml"
            Dim filePath As String = Path.Combine(iDocExportCriteria.BaseExportFolder, filename)

            If Not exportResult.Errors.Any Then
                If _HandleDocumentCreation(iDoc, exportResult, filePath) Then
                    exportedDocumentsCount += 1
                End If
            Else
                Exit For
            End If

        Next

        Return exportedDocumentsCount
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Function _GetLocalPath() As String
        Dim returnValue As String = String.Empty

        ' Get the name and path of the executing (this) assembly.
        Dim codeBase As String = Assembly.GetExecutingAssembly.CodeBase

        ' Create a URI for the path.
        Dim assemblyUri As Uri = New Uri(codeBase)

        ' Get the path without the file prefix.
        ' WARNING: Note that a UNC path will still have two leading backslashes.
        Dim assemblyPath As String = assemblyUri.LocalPath

        If (File.Exists(assemblyPath)) Then
            Dim assemblyFileInfo As FileInfo = New FileInfo(assemblyPath)

            returnValue = assemblyFileInfo.DirectoryName
        End If

        Return returnValue
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Function _HandleDocumentCreation(iDocDocument As iDocSync.Document,
                                             exportResult As iDocExportResults,
                                             filePath As String) As Boolean
        ' Returns False after any caught file error. Exceptions of other types, such as one thrown
        ' while building the XML, are not caught here or in DoExport, so they leave DoExport.
        Dim returnSuccess As Boolean

        Try
            ' CreateText overwrites an existing file and writes UTF-8.
            Using writer As StreamWriter = File.CreateText(filePath)
                writer.Write(iDocDocument.ToXml())
                returnSuccess = True
            End Using
        Catch ex As NotSupportedException
            Dim errorMessage As String = $"Unable to Export File {filePath}: The export path cannot be found (IE it is on a mapped drive that is not accessible)."

            exportResult.Errors.Add(errorMessage)
        Catch ex As DirectoryNotFoundException
            Dim errorMessage As String = $"Unable to Export File {filePath}: The export path cannot be found (IE it is on a mapped drive that is not accessible)."

            exportResult.Errors.Add(errorMessage)
        Catch ex As PathTooLongException
            Dim errorMessage As String = $"Unable to Export File {filePath}: The export path exceeds the allowed limit of 260 characters."

            exportResult.Errors.Add(errorMessage)
        Catch ex As UnauthorizedAccessException
            Dim errorMessage As String = $"Unable to Export File {filePath}: User does not have required permission to create files in the directory specified in the 'File Path' property."

            exportResult.Errors.Add(errorMessage)
        Catch ex As ArgumentNullException
            Dim errorMessage As String = $"Unable to Export File {filePath}: There is an empty path."

            exportResult.Errors.Add(errorMessage)
        Catch ex As ArgumentException
            Dim errorMessage As String = $"Unable to Export File {filePath}: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars."

            exportResult.Errors.Add(errorMessage)
        Catch ex As IOException
            Dim errorMessage As String = $"Unable to Export File {filePath}. IO Exception Occured"

            exportResult.Errors.Add(errorMessage)
        End Try

        Return returnSuccess
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
    Private Sub _InitializeEventLog()
        Try
            If Not EventLog.SourceExists("iDoc Export Plugin") Then
                EventLog.CreateEventSource("iDoc Export Plugin", "Application")
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _InitializeExportDirectory(iDocExportCriteria As iDocExportCriteria,
                                           exportResult As iDocExportResults)
        Try
            If (Directory.Exists(iDocExportCriteria.BaseExportFolder) = False) Then
                Directory.CreateDirectory(iDocExportCriteria.BaseExportFolder)
            Else
                Dim targetDirectoryInfo As New DirectoryInfo(iDocExportCriteria.BaseExportFolder)
                For Each targetFileInfo In targetDirectoryInfo.EnumerateFiles()
                    targetFileInfo.Delete()
                Next
            End If
        Catch ex As NotSupportedException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: The value specified in the 'File Path' property is invalid because it contains a colon ("":"") that is not part of the drive label (""C:\"").")
        Catch ex As DirectoryNotFoundException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: The specified value in the 'File Path' property is invalid (for example, it resides on a mapped drive that is not accessible).")
        Catch ex As PathTooLongException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: The value specified in the 'File Path' property exceeds the allowed 248 characters.")
        Catch ex As IOException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: Invalid directory specified in the 'File Path' property or the network name is not known.")
        Catch ex As UnauthorizedAccessException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: The directory specified in the 'File Path' property does not exist and the current user does not have the appropriate permissions to create it.")
        Catch ex As ArgumentNullException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: The 'File Path' property is not set.")
        Catch ex As ArgumentException
            exportResult.Errors.Add($"{CurrentDateTime.ToString()}: Unable to export: Invalid directory specified in the 'File Path' property.")
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _PerformFinalExportLogging(count As Integer)
        Dim exportFinishMessage As String = $"{CurrentDateTime.ToString("M/d/yyyy h:mm:ss tt")}: Export completed - exported {count} documents."

        _WriteToFullLog(String.Empty)
        _WriteToFullLog(exportFinishMessage)
        _WriteToFullLog("********************************************************************************************************************")

        _WriteToCurrentExportLog(String.Empty)
        _WriteToCurrentExportLog(exportFinishMessage)
        _WriteToCurrentExportLog("********************************************************************************************************************")
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteStats(syncDateTime As DateTime,
                            baseExportPath As String,
                            exportResults As iDocExportResults)

        Dim currentIDocSettings As String = _optionsDal.Value.GetOptionValue(New OptionCriteria With {.OptionKey = "iDoc_dates"})
        Dim statsXElement As XElement = <stats ExportDateTime=<%= syncDateTime.ToString("M/d/yyyy h:mm:ss tt") %>></stats>

        If (Not (String.IsNullOrWhiteSpace(currentIDocSettings))) Then
            statsXElement.Add(XElement.Parse(currentIDocSettings))
        End If

        Dim exportFilePath = Path.Combine(baseExportPath, STATS_FILE_NAME)

        Try
            statsXElement.Save(exportFilePath)
        Catch ex As Exception
            exportResults.Errors.Add("Unable to write 'stats.xml' file - An exception occurred.")
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _StartNewCurrentFileLog()
        If (String.IsNullOrWhiteSpace(_currentLogFileName)) Then
            _SetCurrentExportLogFileName()
        End If

        Dim localPath = _GetLocalPath()

        If (Not (String.IsNullOrWhiteSpace(localPath))) Then
            If (Directory.Exists(localPath)) Then
                Dim exportFilePath = Path.Combine(localPath, _currentLogFileName)

                Using outfile As New StreamWriter(exportFilePath, False)
                    outfile.Flush()
                    outfile.Close()
                End Using
            End If
        End If
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorToDal)>
    Private Function _ValidateFTPSettings(iDocExportCriteria As iDocExportCriteria) As List(Of String)
        Dim validationErrors As New List(Of String)

        If (String.IsNullOrWhiteSpace(iDocExportCriteria.FTPHost)) Then
            validationErrors.Add($"{CurrentDateTime.ToString()}: Unable to transmit files: FTP Host is not set.")
        End If

        If (String.IsNullOrWhiteSpace(iDocExportCriteria.FTPUsername)) Then
            validationErrors.Add($"{CurrentDateTime.ToString()}: Unable to transmit files: FTP username is not set.")
        End If

        If (String.IsNullOrWhiteSpace(iDocExportCriteria.FTPPassword)) Then
            validationErrors.Add($"{CurrentDateTime.ToString()}: Unable to transmit files: FTP password is not set.")
        End If

        If (iDocExportCriteria.FTPPort = 0) Then
            validationErrors.Add($"{CurrentDateTime.ToString()}: Unable to transmit files: FTP Port is not set.")
        End If

        Return validationErrors
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteErrorsToLogs(errors As List(Of String))
        _WriteToFullLog(String.Empty)
        _WriteToCurrentExportLog(String.Empty)

        _WriteToFullLog("----------------------------------------------------------------------------------------------------")
        _WriteToCurrentExportLog("----------------------------------------------------------------------------------------------------")

        _WriteToFullLog("Errors:")
        _WriteToCurrentExportLog("Errors:")

        For Each errorMessage In errors
            _WriteToFullLog(errorMessage)
            _WriteToCurrentExportLog(errorMessage)
            _WriteToFullLog(String.Empty)
            _WriteToCurrentExportLog(String.Empty)
        Next

        _WriteToFullLog("----------------------------------------------------------------------------------------------------")
        _WriteToCurrentExportLog("----------------------------------------------------------------------------------------------------")
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteGovernmentLots(baseExportFolder As String, exportResult As iDocExportResults)
        Dim utilities As New UtilitiesProcessor(_connectionString)
        Dim exportPath As String = Path.Combine(baseExportFolder, GOVERNMENT_LOTS_FILE_NAME)
        Dim maxTwpDigits As String = _optionsDal.Value.GetOptionValue(New OptionCriteria With {.OptionKey = "max_twp_digits"})
        Dim useTrsPrefix As Boolean = utilities.GetBooleanOption(New OptionCriteria With {.OptionKey = "use_trs_prefix"})
        Dim useTrsSuffix As Boolean = utilities.GetBooleanOption(New OptionCriteria() With {.OptionKey = "use_trs_suffix"})
        Dim maxRgeDigits As String = _optionsDal.Value.GetOptionValue(New OptionCriteria With {.OptionKey = "max_rge_digits"})
        ' A non-numeric or blank option gives 0. IsNumeric also accepts decimals, which CInt
        ' rounds half to even, so "2.5" gives 2 and "3.5" gives 4. A numeric value too large for
        ' Integer makes CInt throw an OverflowException.
        Dim maxTwp As Integer = If(IsNumeric(maxTwpDigits), CInt(maxTwpDigits), 0)
        Dim maxRge As Integer = If(IsNumeric(maxRgeDigits), CInt(maxRgeDigits), 0)
        Dim governmentLotsData As GovernmentLots = _iDocSyncDal.Value.GetGovernmentLotsForExport(maxTwp, useTrsPrefix, useTrsSuffix, maxRge)

        Try
            Using writer As StreamWriter = File.CreateText(exportPath)
                writer.Write(governmentLotsData.ToXml())
            End Using
        Catch ex As NotSupportedException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible).")
        Catch ex As DirectoryNotFoundException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible).")
        Catch ex As PathTooLongException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: The export path exceeds the allowed limit of 260 characters.")
        Catch ex As UnauthorizedAccessException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: User does not have required permission to create files in the directory specified in the 'File Path' property.")
        Catch ex As ArgumentNullException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: There is an empty path.")
        Catch ex As ArgumentException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars.")
        Catch ex As IOException
            exportResult.Errors.Add($"Unable to Export 'gov_lots.xml' file: The following IO exception occurred:{ex.Message}.")
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteInstruments(baseExportFolder As String, exportResult As iDocExportResults)
        Dim exportPath As String = Path.Combine(baseExportFolder, INSTRUMENTS_FILE_NAME)
        Dim instrumentData = _iDocSyncDal.Value.GetInstrumentsForiDocExport()

        Try
            Using writer As StreamWriter = File.CreateText(exportPath)
                writer.Write(instrumentData.ToXml())
            End Using
        Catch ex As NotSupportedException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible).")
        Catch ex As DirectoryNotFoundException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible).")
        Catch ex As PathTooLongException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: The export path exceeds the allowed limit of 260 characters.")
        Catch ex As UnauthorizedAccessException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: User does not have required permission to create files in the directory specified in the 'File Path' property.")
        Catch ex As ArgumentNullException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: There is an empty path.")
        Catch ex As ArgumentException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars.")
        Catch ex As IOException
            exportResult.Errors.Add($"Unable to Export 'instruments.xml' file: The following IO exception occurred:{ex.Message}.")
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteRemovals(baseExportFolder As String, lastSyncDateTime As Date?, exportResult As iDocExportResults)
        Dim exportPath As String = Path.Combine(baseExportFolder, REMOVALS_FILE_NAME)
        Dim removalsData = _iDocSyncDal.Value.GetRemovalsForiDocExport(lastSyncDateTime)

        Try
            Using writer As StreamWriter = File.CreateText(exportPath)
                writer.Write(removalsData.ToXml())
            End Using
        Catch ex As NotSupportedException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible).")
        Catch ex As DirectoryNotFoundException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible).")
        Catch ex As PathTooLongException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: The export path exceeds the allowed limit of 260 characters.")
        Catch ex As UnauthorizedAccessException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: User does not have required permission to create files in the directory specified in the 'File Path' property.")
        Catch ex As ArgumentNullException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: There is an empty path.")
        Catch ex As ArgumentException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars.")
        Catch ex As IOException
            exportResult.Errors.Add($"Unable to Export 'removals.xml' file: The following IO exception occurred:{ex.Message}.")
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteToCurrentExportLog(logMessage As String)
        If (String.IsNullOrWhiteSpace(_currentLogFileName)) Then
            _SetCurrentExportLogFileName()
        End If

        _WriteToLog(logMessage, _currentLogFileName)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Logging)>
    Private Sub _WriteToFullLog(logMessage As String)
        _WriteToLog(logMessage, LOG_FILE_NAME)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Driver)>
    Private Sub _WriteToLog(message As String, filename As String)
        Dim localPath = _GetLocalPath()

        If (Not (String.IsNullOrWhiteSpace(localPath))) Then
            If (Directory.Exists(localPath)) Then
                Dim logPath = Path.Combine(localPath, filename)

                Using outfile As New StreamWriter(logPath, True)
                    outfile.WriteLine(message)
                    outfile.Close()
                End Using
            End If
        End If
    End Sub
End Class
End Namespace
