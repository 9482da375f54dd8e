' Exports documents from the DocuPro database into a folder of per-document XML files and image
' copies. It adds stats, instruments, government-lot and removals XML files, and can zip the
' folder and upload it over FTP or SFTP with timed retries. DoExport drives the run, and every
' step reports failure by appending to the Errors list of one shared iDocExportResults; most later
' steps check that list first, so an error halts the chain. Progress goes to two text logs in the
' assembly's folder, the cumulative SyncLog.txt and a per-run log, plus an optional debug log.
' Timestamps come from an NTP query that falls back to the local clock.
Imports System.IO
Imports System.Management
Imports System.Xml.Serialization
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.Core.Factories
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.iDocSync
Imports DocuProDataAccess.DAL
Imports Ionic.Zip

Namespace Processors
''' <summary>
''' All fields are shared between calls with no locking: the connection string, the lazily built
''' DALs, the cached current-log name and the debug flag copied from the last DoExport criteria.
''' </summary>
Public Class iDocExportProcessor
    ''' <summary>
    ''' Left empty by the parameterless constructor; the DAL loaders then use the DALs' own
    ''' parameterless constructors, and UtilitiesProcessor receives it as it is.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Wrapped in Lazy so that no DAL is built, and no database is reached, until a method first
    ''' reads Value.
    ''' </summary>
    Private _optionsDal As Lazy(Of OptionsDal)
    Private _iDocExportDal As Lazy(Of iDocExportDal)

    ''' <summary>
    ''' Filled on first need from the temp_log_filename option and then kept for the life of this
    ''' instance, so a changed option is not seen until a new processor is created.
    ''' </summary>
    Private _currentLogFileName As String
    ''' <summary>
    ''' False until DoExport copies criteria.DebugMode into it, so debug entries from the
    ''' constructors, or from validation run before DoExport, are not written; after a run it keeps
    ''' that run's value.
    ''' </summary>
    Private _debugMode As Boolean

    ''' <summary>
    ''' The four data file names below are created inside criteria.BaseExportFolder and so get
    ''' zipped and uploaded; the three log names are created in the assembly's folder instead.
    ''' </summary>
    Private Const stats_file_name As String = "stats.xml"
    Private Const government_lots_file_name As String = "gov_lots.xml"
    Private Const instruments_file_name As String = "instruments.xml"
    Private Const removals_file_name As String = "removals.xml"
    Private Const default_current_export_log_file_name As String = "CurrentExportLog.txt"
    Private Const default_debug_export_log_file_name As String = "DebugLog.txt"
    Private Const log_file_name As String = "SyncLog.txt"
    ''' <summary>
    ''' Host used by CurrentDateTime when the TimeServerAddress app setting is absent.
    ''' </summary>
    Private Const time_server As String = "tick.usno.navy.mil"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Public Sub New()
        ' Both constructors only set up lazy DAL factories and register the event source; no
        ' database work happens here.
        _InitializeDals()
        _InitializeEventLog()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
        _InitializeEventLog()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Public ReadOnly Property CurrentDateTime() As Date
        Get
            Try
                ' Every read opens a fresh NTP query, so each timestamped message costs a network
                ' round trip. Any failure, including an unreachable host or a missing setting,
                ' silently returns the local clock, so two reads in one statement can come from
                ' different clocks.
                Dim NTP As New NTPClient.NTPClient(If(System.Configuration.ConfigurationManager.AppSettings("TimeServerAddress"), time_server))
                NTP.Connect(False)
                Return NTP.TransmitTimestamp
            Catch ex As Exception
                Return Now
            End Try
        End Get
    End Property

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Exclude)>
    Public Function DoesCustomerHaveiDocSyncHistory(ByVal customerId As Integer) As Boolean
        ' Passes straight through to the DAL; reading Value here builds the export DAL on first
        ' use.
        WriteToDebugLog("Entering DoesCustomerHaveiDocSyncHistory", _debugMode)
        Return _iDocExportDal.Value.DoesCustomerHaveiDocSyncHistory(customerId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Public Function DoExport(ByVal criteria As iDocExportCriteria) As iDocExportResults
        ' Set first so that every helper reading _debugMode follows this run's setting. The result
        ' object is returned on every path; the guarded steps report failure only through its
        ' Errors list, not by throwing.
        _debugMode = criteria.DebugMode
        WriteToDebugLog("Entering main DoExport Function in Processor", criteria.DebugMode)

        Dim timeOfExport As Date
        Dim iDocExportResult As New iDocExportResults
        Dim resourcePath As String = String.Empty
        Dim newChangedDocumentIds As New List(Of Integer)
        Dim exportedCount As Integer

        Try
            WriteToDebugLog("Getting & Setting Resource Path", criteria.DebugMode)
            ' The resource_path option value is passed to the document query and to _CopyImages
            ' as the image root.
            resourcePath = _optionsDal.Value.GetOptionValue(New OptionCriteria() With {.OptionKey = "resource_path"})

            If String.IsNullOrWhiteSpace(resourcePath) Then
                ' A blank value counts as an error even though reading the option succeeded; it
                ' skips the id query and directory setup and sends control to the outer failure
                ' branch.
                iDocExportResult.Errors.Add(String.Format("{0}: Unable to export: Resource path is not set in DocuPro.", Me.CurrentDateTime.ToString()))
            End If
            WriteToDebugLog("Done Setting Resource Path", criteria.DebugMode)
        Catch ex As Exception
            WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), criteria.DebugMode)
            iDocExportResult.Errors.Add(ex.ToString())
        End Try

        'Get the appropriate documents to export based on date restrictions or filter
        If Not iDocExportResult.Errors.Any() Then
            Try
                ' Taken before the id query runs, so a document changed while it runs is exported
                ' again by the next run. This value is written as ExportDateTime in stats.xml.
                timeOfExport = Me.CurrentDateTime
                ' A second time query, so the LastSyncTime stored later as the last-sync option
                ' can differ from the ExportDateTime written to stats.xml, by the query delay or
                ' by falling back to the local clock on only one of the two reads.
                iDocExportResult.LastSyncTime = Me.CurrentDateTime.ToString("M/d/yyyy h:mm:ss tt")
                WriteToDebugLog("Getting document IDs to Export", criteria.DebugMode)
                ' The criteria decides which documents count as new or changed. An empty or
                ' Nothing list skips the batch loop, yet the stats, instruments, government-lots
                ' and removals files are still written.
                newChangedDocumentIds = _iDocExportDal.Value.GetNewAndChangedDocumentIdsForiDocExport(criteria)

                WriteToDebugLog("Done Getting document IDs to Export", criteria.DebugMode)
            Catch ex As Exception
                WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), criteria.DebugMode)
                iDocExportResult.Errors.Add(String.Format("{0}: Unable to export: Encountered an error retrieving document data.", Me.CurrentDateTime.ToString()))
            End Try

            WriteToDebugLog("Initializing Export Directory", criteria.DebugMode)

            ' Either creates the base folder or deletes every file directly inside it, so files
            ' from an earlier run are gone before new ones are written. This step is reached even
            ' when the id query has recorded an error; the Errors check that follows then routes
            ' to the failure branch.
            _InitializeExportDirectory(criteria, iDocExportResult)
            WriteToDebugLog("Done Initializing Export Directory", criteria.DebugMode)

            If Not iDocExportResult.Errors.Any() Then
                If newChangedDocumentIds IsNot Nothing AndAlso newChangedDocumentIds.Any() Then
                    Dim documentIdList As New List(Of Integer)
                    ' Example: 2500 ids run as batches of 1000, 1000 and 500; completeCount
                    ' becomes 1000, 2000 and 2500, and the loop ends.
                    Dim totalCount As Integer = newChangedDocumentIds.Count
                    Dim completeCount As Integer = 0

                    ' Works on a copy, because processed ids are removed from its front so that
                    ' Take(1000) always reads the next unprocessed ids.
                    documentIdList.AddRange(newChangedDocumentIds)

                    WriteToDebugLog("Iterating documents...", criteria.DebugMode)

                    'the loop below handles 1000 documents at a time
                    While completeCount < totalCount
                        Dim idsProcessThisLoop As List(Of Integer)
                        Dim documents As List(Of Document)

                        Try
                            idsProcessThisLoop = documentIdList.Take(1000).ToList()
                            ' completeCount advances before the fetch, so a failed fetch is not
                            ' retried; its Catch leaves the loop with Exit While.
                            completeCount = completeCount + idsProcessThisLoop.Count
                            documentIdList.RemoveRange(0, idsProcessThisLoop.Count)

                            WriteToDebugLog("Getting document results from IDs", criteria.DebugMode)
                            documents = _iDocExportDal.Value.GetDocumentsForiDocSync(idsProcessThisLoop, resourcePath)
                            WriteToDebugLog("Done Getting document results from IDs", criteria.DebugMode)
                        Catch ex As Exception
                            WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), criteria.DebugMode)
                            iDocExportResult.Errors.Add(String.Format("{0}: Unable to export: Encountered the following error retrieving document data.", Me.CurrentDateTime.ToString()))
                            Exit While
                        End Try

                        ' documents is only read when the Try succeeded, since the Catch exits the
                        ' loop. An empty batch takes the Else branch, which only logs, and the
                        ' loop goes on because completeCount has already advanced. Once Errors is
                        ' non-empty, the remaining batches are still fetched but neither written
                        ' nor copied.
                        If Not iDocExportResult.Errors.Any() AndAlso documents.Any() Then
                            ' Adds the number of XML files actually written in this batch; the
                            ' Errors checks include failures from earlier batches, so an
                            ' image-copy error in one batch stops XML writing in the next.
                            exportedCount = exportedCount + _GenerateDocumentXMLFiles(criteria, documents, iDocExportResult)

                            If Not iDocExportResult.Errors.Any() Then
                                'if successful, now copy the images as well.
                                _CopyImages(criteria, documents, resourcePath, iDocExportResult)
                            End If
                        Else
                            WriteToDebugLog("Quitting - errors encountered above", criteria.DebugMode)
                        End If

                    End While

                    WriteToDebugLog("Done iterating documents...", criteria.DebugMode)

                End If

                If Not iDocExportResult.Errors.Any() Then
                    'Writes out the stats file
                    WriteToDebugLog("Writing Stats", criteria.DebugMode)
                    ' The four writers run in sequence with no Errors check between them, so a
                    ' failure in one does not skip the next; any recorded error still blocks the
                    ' FTP step and the last-sync update below.
                    _WriteStats(timeOfExport, criteria.BaseExportFolder, iDocExportResult)
                    WriteToDebugLog("Done Writing Stats", criteria.DebugMode)

                    WriteToDebugLog("Writing Instruments", criteria.DebugMode)
                    _WriteInstruments(criteria.BaseExportFolder, iDocExportResult)
                    WriteToDebugLog("Done Writing Instruments", criteria.DebugMode)

                    WriteToDebugLog("Writing Government Lots", criteria.DebugMode)
                    _WriteGovernmentLots(criteria.BaseExportFolder, iDocExportResult)
                    WriteToDebugLog("Done Writing Government Lots", criteria.DebugMode)

                    WriteToDebugLog("Writing Removals", criteria.DebugMode)
                    _WriteRemovals(criteria.BaseExportFolder, criteria.LastSyncDateTime, iDocExportResult)
                    WriteToDebugLog("Done Writing Removals", criteria.DebugMode)

                Else
                    WriteToDebugLog("Writing Errors To Logs", criteria.DebugMode)

                    'Exception encountered, write errors to logs
                    _WriteErrorsToLogs(iDocExportResult)
                    WriteToDebugLog("Done Writing Errors To Logs", criteria.DebugMode)
                End If

                ' Set on every path through this branch, including after failures, so callers see
                ' how many XML files were written before anything went wrong.
                iDocExportResult.ExportedDocumentCount = exportedCount

                ' Uploading needs both a clean run so far and criteria.FTPExport; with FTPExport
                ' off, the exported folder is left in place unzipped.
                If Not iDocExportResult.Errors.Any() AndAlso criteria.FTPExport Then

                    WriteToDebugLog("Beginning FTP Export", criteria.DebugMode)
                    Dim ftpErrors As List(Of String)
                    Try

                        ' _FTPDocuments returns its messages instead of adding them to Errors, and
                        ' they are copied across here. Any returned message counts as a failure,
                        ' including one from a failed pass that a later retry repaired, so such a
                        ' run skips the last-sync update.
                        ftpErrors = _FTPDocuments(criteria, iDocExportResult)

                        If ftpErrors.Any() Then
                            iDocExportResult.Errors.AddRange(ftpErrors)
                            _WriteErrorsToLogs(iDocExportResult)
                        End If

                        WriteToDebugLog("Completed FTP Export", criteria.DebugMode)
                    Catch ex As Exception
                        Dim errorMessage As String = String.Format("{0}: Error occurred during FTP process: {1}", Me.CurrentDateTime.ToString(), ex.ToString())
                        iDocExportResult.Errors.Add(errorMessage)

                        WriteToDebugLog(errorMessage, criteria.DebugMode)
                        WriteToDebugLog("Writing errors to logs", criteria.DebugMode)

                        ' Only exceptions that escape _FTPDocuments' own handlers arrive here; a
                        ' blank line and then the message go to both logs, matching the layout the
                        ' helpers use.
                        _WriteToFullLog(String.Empty, iDocExportResult)
                        _WriteToCurrentExportLog(String.Empty, iDocExportResult)

                        _WriteToFullLog(errorMessage, iDocExportResult)
                        _WriteToCurrentExportLog(errorMessage, iDocExportResult)

                        WriteToDebugLog("Done Writing errors to logs", criteria.DebugMode)
                    End Try
                Else
                    WriteToDebugLog("Quitting - errors encountered above", criteria.DebugMode)
                End If

                If Not iDocExportResult.Errors.Any() Then
                    'Since we are not erroring out completely, update options such as LastSyncDate option and perform logging.
                    WriteToDebugLog("Performing final export logging", criteria.DebugMode)
                    ' Writes the completion line with the document count to both logs; a problem
                    ' inside it goes only to the debug log and does not change the result.
                    _PerformFinalExportLogging(iDocExportResult)
                    WriteToDebugLog("Done Performing final export logging", criteria.DebugMode)

                    WriteToDebugLog("Updating last sync date option", criteria.DebugMode)

                    ' The key is built from SubsetToExport, so each subset keeps its own last-sync
                    ' value. The value stored is the LastSyncTime string set before the id query.
                    Dim optionKey As String = String.Format("last_{0}_sync", criteria.SubsetToExport)

                    ' Runs only when Errors is empty, so a failed run keeps the previous last-sync
                    ' value and the next run covers the same changes again.
                    _optionsDal.Value.SetOption(New OptionCriteria() With {.OptionKey = optionKey, .OptionValue = iDocExportResult.LastSyncTime})
                    WriteToDebugLog("Done Updating last sync date option", criteria.DebugMode)
                End If
            Else
                ' Reached when the id query, directory setup, batch processing or a later step
                ' before FTP added errors; the whole list is written as one block headed by the
                ' same text in both logs.
                WriteToDebugLog("Quitting - errors encountered above", criteria.DebugMode)

                'Exception, Write errors to logs and fail fast.
                Dim errorMessageLogOutput As New Text.StringBuilder()
                errorMessageLogOutput.AppendLine("The following errors occurred: ")
                errorMessageLogOutput.AppendLine()

                For Each errorText In iDocExportResult.Errors
                    errorMessageLogOutput.AppendLine(errorText)
                Next

                _WriteToFullLog(errorMessageLogOutput.ToString(), iDocExportResult)
                _WriteToCurrentExportLog(errorMessageLogOutput.ToString(), iDocExportResult)
            End If
        Else
            ' Reached only when reading the resource path failed or returned blank; the id query
            ' and directory setup never ran, so the export folder is left as it was.
            WriteToDebugLog("Quitting - errors encountered above", criteria.DebugMode)

            Dim errorMessageLogOutput As New Text.StringBuilder()
            errorMessageLogOutput.AppendLine("The following errors occurred: ")
            errorMessageLogOutput.AppendLine()

            For Each errorText In iDocExportResult.Errors
                errorMessageLogOutput.AppendLine(errorText)
            Next

            _WriteToFullLog(errorMessageLogOutput.ToString(), iDocExportResult)

            _WriteToCurrentExportLog(errorMessageLogOutput.ToString(), iDocExportResult)
        End If

        WriteToDebugLog("Leaving main DoExport Function in Processor", criteria.DebugMode)
        Return iDocExportResult
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Public Sub PerformInitialExportLogging()

        WriteToDebugLog("Entering PerformInitialExportLogging", _debugMode)
        Dim exportStartText As String = String.Format("{0}: Beginning export", Me.CurrentDateTime.ToString())

        _WriteToFullLog(exportStartText)

        _StartNewCurrentFileLog()

        _WriteToCurrentExportLog(exportStartText)
        WriteToDebugLog("Leaving PerformInitialExportLogging", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Public Function PerformInitialExportValidation(ByVal filter As String, ByVal filePath As String) As iDocExportResults
        WriteToDebugLog("Entering PerformInitialExportValidation", _debugMode)

        Dim initialValidationResults As New iDocExportResults

        If String.IsNullOrWhiteSpace(filter) OrElse Not (filter.Equals("none", StringComparison.OrdinalIgnoreCase) OrElse filter.Equals("archive", StringComparison.OrdinalIgnoreCase) OrElse filter.Equals("validated", StringComparison.OrdinalIgnoreCase)) Then
            initialValidationResults.Errors.Add("Unable to Export: The 'Filter' parameter is not set to one of the valid options of ""none"", ""validated"" or ""archive"".")

        End If

        If String.IsNullOrWhiteSpace(filePath) Then
            initialValidationResults.Errors.Add("Unable to Export: The 'File Path' property is not set.")
        End If

        If initialValidationResults.Errors.Any() Then
            _WriteErrorsToLogs(initialValidationResults)
        End If
        WriteToDebugLog("Leaving PerformInitialExportValidation", _debugMode)

        Return initialValidationResults
    End Function

    ''' <summary>
    ''' An Id of 0 marks a new notification, which is inserted, and the DAL's new id is returned.
    ''' Any other Id is updated in place and returned unchanged, so the return value is the stored
    ''' id in both cases.
    ''' </summary>
    Public Function SaveIDocSyncNotification(ByVal notification As IDocSyncNotificationEntity) As Long
        WriteToDebugLog("Entering SaveIDocSyncNotification", _debugMode)

        Dim newId As Long = notification.Id

        If notification.Id = 0 Then
            newId = _iDocExportDal.Value.AddIDocSyncNotification(notification)
        Else
            _iDocExportDal.Value.UpdateIDocSyncNotification(notification)
        End If

        WriteToDebugLog("Leaving SaveIDocSyncNotification", _debugMode)

        Return newId
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Public Sub WriteEventLog(ByVal message As String, ByVal entryType As EventLogEntryType, ByVal isLoggingEnabled As Boolean)
        WriteToDebugLog("Entering WriteEventLog", _debugMode)
        Try
            If isLoggingEnabled Then
                ' Check if the source exists.
                If Not (EventLog.SourceExists("iDoc Export Plugin")) Then
                    EventLog.CreateEventSource("iDoc Export Plugin", "Application")
                End If

                ' Log the entry.
                EventLog.WriteEntry("iDoc Export Plugin", message, entryType)
            End If
        Catch ex As Exception
            WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), _debugMode)
        End Try
        WriteToDebugLog("Leaving WriteEventLog", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Public Sub WriteToDebugLog(ByVal message As String, ByVal debugMode As Boolean)
        Try
            If debugMode AndAlso Not String.IsNullOrWhiteSpace(message) Then
                Dim outputFilePath As String = Path.Combine(_GetLocalPath(), default_debug_export_log_file_name)
                Dim logWriter As New Text.StringBuilder
                logWriter.AppendLine(String.Format("{0}: {1}", Now.ToString("yyyy-MM-dd HH:mm:ss tt"), message))
                IO.File.AppendAllText(outputFilePath, logWriter.ToString())
            End If
        Catch ex1 As Exception
            ' Write failures go to the Windows event log with logging forced on, since the debug
            ' file itself cannot be used. Debug mode is off meanwhile, so that WriteEventLog's
            ' own debug entries do not fail into here again.
            Dim wasDebugMode As Boolean = _debugMode
            _debugMode = False
            WriteEventLog(String.Format("Error: {0}", ex1.ToString()), EventLogEntryType.Error, True)
            _debugMode = wasDebugMode
        End Try
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Private Sub _InitializeDals()
        ' Each Lazy builds its DAL once on the first Value read, and later reads return that same
        ' instance.
        _iDocExportDal = New Lazy(Of iDocExportDal)(Function() _LoadiDocExportDal())
        _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Private Function _LoadiDocExportDal() As iDocExportDal
        ' A blank connection string selects the DAL's parameterless constructor, which decides its
        ' own connection source.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New iDocExportDal()
        Else
            Return New iDocExportDal(_connectionString)
        End If
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Private Function _LoadOptionsDal() As OptionsDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New OptionsDal()
        Else
            Return New OptionsDal(_connectionString)
        End If
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependency)>
    Private Sub _SetCurrentExportLogFileName()
        WriteToDebugLog("Entering _SetCurrentExportLogFileName", _debugMode)
        Dim utilitiesProcessor As New UtilitiesProcessor(_connectionString)

        ' The option is read through a new UtilitiesProcessor built with this instance's
        ' connection string.
        Dim tempLogFileName As String = utilitiesProcessor.GetOption(New OptionCriteria() With {.OptionKey = "temp_log_filename"})

        If String.IsNullOrWhiteSpace(tempLogFileName) Then
            ' With the option unset or blank, the per-run log falls back to CurrentExportLog.txt
            ' in the assembly's folder.
            tempLogFileName = default_current_export_log_file_name
        End If

        _currentLogFileName = tempLogFileName
        WriteToDebugLog("Leaving _SetCurrentExportLogFileName", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _CopyImages(ByVal criteria As iDocExportCriteria, ByVal documents As List(Of Document), ByVal resourcePath As String, ByVal exportResults As iDocExportResults)
        WriteToDebugLog("Entering _CopyImages", _debugMode)

        ' Documents with a Nothing Images collection are skipped rather than enumerated.
        For Each documentItem As Document In documents.Where(Function(item) item.Images IsNot Nothing)
            For Each image In documentItem.Images
                Dim fileExists As Boolean = False

                Dim sourceFilename As String = Path.Combine(resourcePath, "Images", image.RelativePath, image.Filename)

                'Get the full physical file path

                If (Not criteria.LastSyncDateTime.HasValue OrElse image.LastModified Is Nothing OrElse image.LastModified >= criteria.LastSyncDateTime.Value) OrElse criteria.FilterOption = iDocExportFilterOptions.FullExport Then

                    If System.IO.File.Exists(sourceFilename) Then
                        fileExists = True
                    End If

                End If

                If fileExists Then
                    If criteria.LocalExport Then
                        'Copy files if local export is enabled.

                        Dim destinationFileName As String = Path.Combine(criteria.BaseExportFolder, image.Filename)
                        If System.IO.File.Exists(sourceFilename) Then
                            ' The first matching Catch wins, so derived types must stay ahead of
                            ' their bases: ArgumentNullException before ArgumentException, and
                            ' PathTooLongException, DirectoryNotFoundException and
                            ' FileNotFoundException before IOException.
                            Try
                                System.IO.File.Copy(sourceFilename, destinationFileName, True)
                            Catch exUnauthorized As UnauthorizedAccessException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: The user does not have the required permissions to copy the image.", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)
                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)


                            Catch exArgumentNull As ArgumentNullException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: The source or destination is empty.", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)
                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)

                            Catch exArgument As ArgumentException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: The source or destination is empty or contains one or more invalid characters as defined by InvalidPathChars.", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)
                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)

                            Catch exPathTooLong As PathTooLongException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: The specified path, file name or both exceed the system-defined maximum length (paths must be less than 248 characters and file names must be less than 260 characters).", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)

                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)


                            Catch exDirectoryNotFound As DirectoryNotFoundException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: The path specified in the source or destination path cannot be found (for example, it is on a mapped drive that is not accessible).", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)
                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)

                            Catch exFileNotFound As FileNotFoundException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: Source file was not found.", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)
                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)

                            Catch exNotSupported As NotSupportedException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: Source filename or destination filename is in an invalid format.", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)

                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)

                            Catch exIo As IOException
                                Dim logMsg As String = String.Format("{0}: Unable to copy image {1} to {2}: An IO error has occurred.", Me.CurrentDateTime.ToString(), sourceFilename, destinationFileName)

                                WriteToDebugLog(logMsg, criteria.DebugMode)
                                exportResults.Errors.Add(logMsg)

                            End Try
                        End If

                    End If

                End If
            Next
        Next

        WriteToDebugLog("Leaving _CopyImages", _debugMode)
    End Sub


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Function _FTPDocuments(ByVal criteria As iDocExportCriteria, ByRef exportResults As iDocExportResults) As List(Of String)
        WriteToDebugLog("Entering _FTPDocuments", _debugMode)
        Dim exceptions As New List(Of String)

        ' Created before zipping and reused for the pruning pass below; the upload loop builds its
        ' own fresh instance for each pass.
        Dim di As New IO.DirectoryInfo(criteria.BaseExportFolder)

        WriteToDebugLog("Validating FTP Settings", criteria.DebugMode)
        ' On any validation message nothing is zipped or sent, and those messages alone are
        ' returned.
        exceptions.AddRange(_ValidateFTPSettings(criteria))

        If Not exceptions.Any() Then
            WriteToDebugLog("Done validating FTP settings: Settings OK", criteria.DebugMode)
            Dim zipFilename As String

            Try
                'Create the .zip file
                WriteToDebugLog("Creating Zip File for FTP", criteria.DebugMode)

                ' Name pattern: <SubsetToExport>Export_yyyyMMdd_HHmmss.zip. "HH" is the 24-hour
                ' clock, so two runs twelve hours apart on the same day get different names. The
                ' date and the time come from two separate time queries.
                zipFilename = String.Format("{0}Export_{1}_{2}.zip", criteria.SubsetToExport, Me.CurrentDateTime.Date.ToString("yyyyMMdd"), Me.CurrentDateTime.ToString("HHmmss"))

                Dim fullZipFilePath As String = System.IO.Path.Combine(criteria.BaseExportFolder, zipFilename)

                'Configure .zip creation settings. This only archives fies in the base folder, not in the Images or People folders,which we want.  This might need to be modified, separate, or changed in the future.
                Using zip As New ZipFile()
                    ' ArchiveSegmentSize is in millions of bytes: 50 gives segments of 50,000,000
                    ' bytes, written as .z01, .z02 and so on with a final .zip, and 0 leaves the
                    ' archive unsplit. The product is Integer, so a value above 2147 overflows,
                    ' throws and lands in the Catch below.
                    zip.MaxOutputSegmentSize = 1000000 * criteria.ArchiveSegmentSize
                    ' String.Empty places the folder's entries at the archive root rather than
                    ' under a folder name; the entries are listed before Save creates the archive,
                    ' so the archive does not include itself.
                    zip.AddDirectory(criteria.BaseExportFolder, String.Empty)

                    ' The classic zip format holds at most 65535 entries and 4 GB. Beyond either,
                    ' Zip64 must be allowed or saving fails, so it is allowed as necessary.
                    zip.UseZip64WhenSaving = Zip64Option.AsNecessary

                    zip.Save(fullZipFilePath)
                End Using

                WriteToDebugLog("Done creating Zip file for FTP", criteria.DebugMode)
            Catch ex As Exception
                WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), criteria.DebugMode)

                exceptions.Add(String.Format("{0}: Unable to transmit to the FTP site: Exception occurred compressing files into zip archive.", Me.CurrentDateTime.ToString()))

                'If exception, write error to log files
                _WriteToFullLog(String.Empty, exportResults)
                _WriteToCurrentExportLog(String.Empty, exportResults)

                Dim errorMessage As String = String.Format("{0}: Error compressing files: {1}", Me.CurrentDateTime.ToString(), ex.ToString())
                _WriteToFullLog(errorMessage, exportResults)
                _WriteToCurrentExportLog(errorMessage, exportResults)
            End Try
            If Not exceptions.Any() Then
                'Remove all other files besides the zipfile in the top level directory.
                'Because in this stage we only care about zip file.
                WriteToDebugLog("Completed creating Zip File for FTP", criteria.DebugMode)

                WriteToDebugLog("Attempting to remove all files other than .zip file", criteria.DebugMode)
                ' Extensions are compared without regard to case: .zip, .z01 and .z02 are kept,
                ' while .xml files and copied images are deleted. Only files at the top level are
                ' enumerated, so subfolders are untouched, and the upload below likewise sends
                ' only top-level files.
                For Each fileItem In di.EnumerateFiles().Where(Function(result) Not result.Extension.ToLower().StartsWith(".z", StringComparison.OrdinalIgnoreCase))
                    'fileitem will be *.zip, *.z01, *.z02 ---bunch of this

                    fileItem.Delete()

                Next
                WriteToDebugLog("Successfully removed all files other than .zip file", criteria.DebugMode)

                Dim successfullySent As Boolean = False
                ' Example: FTPRetryCount 2 allows passes 0, 1 and 2, three in all; each pass after
                ' the first sleeps 15 minutes on the calling thread, so the worst case blocks
                ' about 30 minutes plus transfer time. A negative count runs no pass and returns
                ' no message.
                Dim retryCount As Integer = 0

                While Not successfullySent AndAlso retryCount <= criteria.FTPRetryCount

                    WriteToDebugLog("Attempting to transmit to FTP site. Try: " & retryCount + 1, criteria.DebugMode)
                    Try
                        If retryCount > 0 Then
                            Threading.Thread.Sleep(TimeSpan.FromMinutes(15)) 'Wait to retry
                        End If
                        ' Re-read on every pass so the file list reflects the folder as it is at
                        ' that moment.
                        di = New IO.DirectoryInfo(criteria.BaseExportFolder)

                        'Loop through all files, zip file gets uploaded and then everything else
                        For Each file In di.GetFiles()

                            'Setup for transfer of files
                            WriteToDebugLog("Attempting to transmit the file " & file.Name & " via FTP.", criteria.DebugMode)
                            Dim exportFactory As AExternalFactory
                            If criteria.FTPTransferMode = FTPTransferMode.SFTP Then
                                'SFTP
                                WriteToDebugLog("Setting up SFTP Export Factory", criteria.DebugMode)
                                ' A new factory is built per file with that file's name. SFTP is
                                ' chosen only for FTPTransferMode.SFTP, and every other mode uses
                                ' the FTP factory. The address joins the trimmed host and
                                ' RemoteFTPPath with no separator, so "host" and "/in/" give
                                ' "host/in/". Validation has already rejected blank username,
                                ' password and host, so Trim is not reached with Nothing.
                                exportFactory = New FileExportSFTPFactory(_connectionString, file.Name, New FTPCredential() With {.Username = criteria.FTPUsername.Trim(), .Password = criteria.FTPPassword.Trim(), .Address = String.Format("{0}{1}", criteria.FTPHost.Trim(), criteria.RemoteFTPPath)})
                                WriteToDebugLog("Done Setting up SFTP Export Factory", criteria.DebugMode)

                            Else
                                'FTP
                                WriteToDebugLog("Setting up FTP Export Factory", criteria.DebugMode)
                                exportFactory = New ZipExportFTPFactory(_connectionString, file.Name, New FTPCredential() With {.Username = criteria.FTPUsername.Trim(), .Password = criteria.FTPPassword.Trim(), .Address = String.Format("{0}{1}", criteria.FTPHost.Trim(), criteria.RemoteFTPPath)})
                                WriteToDebugLog("Done Setting up FTP Export Factory", criteria.DebugMode)

                            End If

                            'Set Username, password, Ftp path, local file path
                            WriteToDebugLog("Initializing FTP Memory Stream", criteria.DebugMode)
                            ' Each file is read whole into memory before sending, so the segment
                            ' size chosen above bounds the memory used per upload.
                            Using memoryStream As New MemoryStream
                                WriteToDebugLog("Initializing FTP File Stream", criteria.DebugMode)
                                Using fileStream As New FileStream(file.FullName, FileMode.Open)
                                    WriteToDebugLog("Copying File Stream to Memory Stream", criteria.DebugMode)
                                    fileStream.CopyTo(memoryStream)

                                    'Do the FTP conversion send
                                    WriteToDebugLog("Attempting to send...", criteria.DebugMode)
                                    Dim ftpSendResult As AExportResult = exportFactory.Send(Of MemoryStream)(memoryStream, ExternalFactoryConversionType.RawBinary, FTPMode.Binary)
                                    ' successfullySent is set by every file. A failed file ends the
                                    ' pass, so after a pass it is True only when every file was
                                    ' sent. The While condition then tests that value.
                                    successfullySent = ftpSendResult.Successful

                                    ' A result reporting success but carrying any error message is
                                    ' still treated as a failure.
                                    If Not successfullySent OrElse (ftpSendResult.ErrorMessages IsNot Nothing AndAlso ftpSendResult.ErrorMessages.Any()) Then
                                        successfullySent = False

                                        Dim logMsg As String = String.Format("{0}: Upload of {1} failed. {2}Error Message: {3}", Me.CurrentDateTime.ToString(), file.Name, Environment.NewLine, ftpSendResult.Message)
                                        exceptions.Add(logMsg)
                                        WriteToDebugLog(logMsg, criteria.DebugMode)

                                        _WriteToFullLog(String.Empty, exportResults)
                                        _WriteToCurrentExportLog(String.Empty, exportResults)

                                        _WriteToFullLog(logMsg, exportResults)
                                        _WriteToCurrentExportLog(logMsg)


                                        _WriteToFullLog(String.Empty, exportResults)
                                        _WriteToCurrentExportLog(String.Empty, exportResults)

                                        Dim sendResultMessage = String.Format("{0}: Send Success Response From FTP Server: {1}", Me.CurrentDateTime.ToString(), successfullySent)
                                        _WriteToFullLog(sendResultMessage, exportResults)
                                        _WriteToCurrentExportLog(sendResultMessage, exportResults)

                                        ' Each item in ErrorMessages becomes one timestamped entry
                                        ' in both logs; these entries are not added to the
                                        ' returned list, which holds only the summary message
                                        ' above.
                                        If ftpSendResult.ErrorMessages IsNot Nothing Then
                                            logMsg = String.Format("{0}: FTP Errors Collection Count: {1}", Me.CurrentDateTime.ToString(), ftpSendResult.ErrorMessages.Count)
                                            WriteToDebugLog(logMsg, criteria.DebugMode)

                                            'The sendResult contains a list of error messages in the ErrorMessages member
                                            _WriteToFullLog(String.Empty, exportResults)
                                            _WriteToCurrentExportLog(String.Empty, exportResults)
                                            _WriteToFullLog(logMsg, exportResults)
                                            _WriteToCurrentExportLog(logMsg, exportResults)

                                            'Setup errors to be sent back up the chain
                                            For Each errorItem In ftpSendResult.ErrorMessages
                                                successfullySent = False
                                                logMsg = String.Format("{0}: Error occurred transferring files: {1}: ", Me.CurrentDateTime.ToString(), errorItem)
                                                WriteToDebugLog(logMsg, criteria.DebugMode)

                                                _WriteToFullLog(String.Empty, exportResults)
                                                _WriteToFullLog(String.Empty, exportResults)
                                                _WriteToFullLog(logMsg, exportResults)

                                                _WriteToCurrentExportLog(logMsg, exportResults)
                                            Next

                                        End If
                                        ' As after an exception, the pass ends here and the next
                                        ' pass sends every file again.
                                        Exit For
                                    Else
                                        Dim logMsg As String = String.Format("{0}: Upload of {1} succeeded", Me.CurrentDateTime.ToString(), file.Name)

                                        WriteToDebugLog(logMsg, criteria.DebugMode)

                                        _WriteToFullLog(String.Empty, exportResults)
                                        _WriteToFullLog(String.Empty, exportResults)
                                        _WriteToFullLog(logMsg, exportResults)
                                        _WriteToCurrentExportLog(logMsg, exportResults)
                                    End If
                                End Using


                            End Using

                        Next
                    Catch ex As Exception
                        ' An exception on any file ends the pass. The message is recorded, sent to
                        ' the event log when criteria.EnableLogging is set and written to both
                        ' logs, and then the While condition decides whether another pass runs.
                        Dim message As String = String.Format("{0}: Error sending file: {1}", Me.CurrentDateTime.ToString(), ex.ToString())
                        WriteToDebugLog(String.Format("Error: {0}", message), criteria.DebugMode)

                        exceptions.Add(message)
                        'Write Events to EventLogger
                        WriteEventLog(message, EventLogEntryType.Error, criteria.EnableLogging)

                        _WriteToFullLog(String.Empty, exportResults)
                        _WriteToCurrentExportLog(String.Empty, exportResults)

                        _WriteToFullLog(message, exportResults)
                        _WriteToCurrentExportLog(message, exportResults)
                    End Try

                    retryCount += 1

                End While
            End If

        Else
            WriteToDebugLog("Done validating FTP settings: Validation Failed", criteria.DebugMode)
        End If
        WriteToDebugLog("Leaving _FTPDocuments", _debugMode)
        Return exceptions
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Function _GenerateDocumentXMLFiles(ByVal iDocExportCriteria As iDocExportCriteria, ByVal documentsToExport As List(Of Document), ByVal exportResult As iDocExportResults) As Integer
        WriteToDebugLog("Entering _GenerateDocumentXMLFiles", _debugMode)

        Dim documentsProcessedSuccessfully As Integer = 0

        For Each document In documentsToExport
            Dim documentExportFileName As String = String.Format("{0}.xml", document.Number)
            Dim DocumentExportPath As String = Path.Combine(iDocExportCriteria.BaseExportFolder, documentExportFileName)

            If Not exportResult.Errors.Any() Then

                If _HandleDocumentCreation(document, exportResult, DocumentExportPath) Then
                    documentsProcessedSuccessfully = documentsProcessedSuccessfully + 1
                End If

            Else
                'stop processing
                Exit For
            End If
        Next

        WriteToDebugLog("Leaving _GenerateDocumentXMLFiles", _debugMode)

        Return documentsProcessedSuccessfully
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Function _GetLocalPath() As String
        Dim result As String = String.Empty
        Dim assemblyPath = System.Reflection.Assembly.GetExecutingAssembly.CodeBase
        Dim dllPath = New Uri(assemblyPath).LocalPath

        If IO.File.Exists(dllPath) Then
            Dim fi As New FileInfo(dllPath)
            result = fi.DirectoryName
        End If

        Return result
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Function _HandleDocumentCreation(ByVal document As Document, ByVal exportResult As iDocExportResults, ByVal filePath As String) As Boolean
        WriteToDebugLog("Entering _HandleDocumentCreation", _debugMode)

        Dim documentCreated As Boolean
        Try
            Using writer As StreamWriter = IO.File.CreateText(filePath)
                writer.Write(document.ToXml())
                documentCreated = True
            End Using
        Catch exNotSupported As NotSupportedException
            Dim errorMessage As String = String.Format("Unable to Export File {0}: The export path cannot be found (IE it is on a mapped drive that is not accessible).", filePath)

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exDirectoryNotFound As DirectoryNotFoundException
            Dim errorMessage As String = String.Format("Unable to Export File {0}: The export path cannot be found (IE it is on a mapped drive that is not accessible).", filePath)

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exPathTooLong As PathTooLongException
            Dim errorMessage As String = String.Format("Unable to Export File {0}: The export path exceeds the allowed limit of 260 characters.", filePath)
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exUnauthorized As UnauthorizedAccessException
            Dim errorMessage As String = String.Format("Unable to Export File {0}: User does not have required permission to create files in the directory specified in the 'File Path' property.", filePath)
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgumentNull As ArgumentNullException
            Dim errorMessage As String = String.Format("Unable to Export File {0}: There is an empty path.", filePath)
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgument As ArgumentException
            Dim errorMessage As String = String.Format("Unable to Export File {0}: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars.", filePath)
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exIO As IOException
            Dim errorMessage As String = String.Format("Unable to Export File {0}. IO Exception Occured", filePath)
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), _debugMode)
            exportResult.Errors.Add(errorMessage)
        End Try

        WriteToDebugLog("Leaving _HandleDocumentCreation", _debugMode)

        Return documentCreated
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Surface)>
    Private Sub _InitializeEventLog()
        WriteToDebugLog("Entering _InitializeEventLog", _debugMode)
        Try
            ' Check if the source exists.
            If Not EventLog.SourceExists("iDoc Export Plugin") Then
                EventLog.CreateEventSource("iDoc Export Plugin", "Application")
            End If
        Catch ex As Exception
            WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), _debugMode)
        End Try
        WriteToDebugLog("Leaving _InitializeEventLog", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _InitializeExportDirectory(ByVal criteria As iDocExportCriteria, ByVal exportResult As iDocExportResults)
        WriteToDebugLog("Entering _InitializeExportDirectory", _debugMode)
        Try
            If Not Directory.Exists(criteria.BaseExportFolder) Then
                Directory.CreateDirectory(criteria.BaseExportFolder)
            Else
                'Delete all documents in base export path
                Dim directoryInfo As New IO.DirectoryInfo(criteria.BaseExportFolder)
                For Each file In directoryInfo.EnumerateFiles()
                    file.Delete()
                Next
            End If
        Catch exNotSupported As NotSupportedException
            Dim errorMessage As String = String.Format("{0}: Unable to export: The value specified in the 'File Path' property is invalid because it contains a colon (""{1}"") that is not part of the drive label (""{2}"").", Me.CurrentDateTime.ToString(), ":", "C:\")

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exDirectoryNotFound As DirectoryNotFoundException
            Dim errorMessage As String = String.Format("{0}: Unable to export: The specified value in the 'File Path' property is invalid (for example, it resides on a mapped drive that is not accessible).", Me.CurrentDateTime.ToString())

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exPathTooLong As PathTooLongException
            Dim errorMessage As String = String.Format("{0}: Unable to export: The value specified in the 'File Path' property exceeds the allowed 248 characters.", Me.CurrentDateTime.ToString())
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exIOException As IOException

            Dim errorMessage As String = String.Format("{0}: Unable to export: Invalid directory specified in the 'File Path' property or the network name is not known.", Me.CurrentDateTime.ToString())
            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exUnauthorized As UnauthorizedAccessException
            Dim errorMessage As String = String.Format("{0}: Unable to export: The directory specified in the 'File Path' property does not exist and the current user does not have the appropriate permissions to create it.", Me.CurrentDateTime.ToString())

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exNull As ArgumentNullException
            Dim errorMessage As String = String.Format("{0}: Unable to export: The 'File Path' property is not set.", Me.CurrentDateTime.ToString())

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        Catch ex As ArgumentException
            Dim errorMessage As String = String.Format("{0}: Unable to export: Invalid directory specified in the 'File Path' property.", Me.CurrentDateTime.ToString())

            WriteToDebugLog(String.Format("Error: {0}", errorMessage), criteria.DebugMode)

            exportResult.Errors.Add(errorMessage)

        End Try
        WriteToDebugLog("Leaving _InitializeExportDirectory", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _PerformFinalExportLogging(ByRef results As iDocExportResults)
        WriteToDebugLog("Entering _PerformFinalExportLogging", _debugMode)
        Try
            Dim exportMessage As String = String.Format("{0}: Export completed - exported {1} documents.", Me.CurrentDateTime.ToString("M/d/yyyy h:mm:ss tt"), results.ExportedDocumentCount)

            _WriteToFullLog(String.Empty, results)
            _WriteToFullLog(exportMessage, results)
            _WriteToFullLog("********************************************************************************************************************", results)
            _WriteToCurrentExportLog(String.Empty, results)
            _WriteToCurrentExportLog(exportMessage, results)
            _WriteToCurrentExportLog("********************************************************************************************************************", results)

        Catch ex As Exception
            WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), _debugMode)
        End Try
        WriteToDebugLog("Leaving _PerformFinalExportLogging", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteStats(ByVal syncDateTime As Date, ByVal baseExportPath As String, ByVal exportResults As iDocExportResults)
        WriteToDebugLog("Entering _WriteStats", _debugMode)

        Dim iDocDates = _optionsDal.Value.GetOptionValue(New OptionCriteria() With {.OptionKey = "iDoc_dates"})

        ' The attribute uses the M/d/h form with an AM/PM marker, so a time of 14:05:09 appears as
        ' 2:05:09 PM.
        Dim stats As XElement = <stats ExportDateTime=<%= syncDateTime.ToString("M/d/yyyy h:mm:ss tt") %>></stats>

        With stats
            If Not String.IsNullOrWhiteSpace(iDocDates) Then
                .Add(XElement.Parse(iDocDates))
            End If
        End With

        Dim filePath As String = Path.Combine(baseExportPath, stats_file_name)

        Try
            stats.Save(filePath)
        Catch ex As Exception
            WriteToDebugLog(String.Format("Error: {0}", ex.ToString()), _debugMode)
            exportResults.Errors.Add("Unable to write 'stats.xml' file - An exception occurred.")
        End Try

        WriteToDebugLog("Leaving _WriteStats", _debugMode)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _StartNewCurrentFileLog()
        WriteToDebugLog("Entering _StartNewCurrentFileLog", _debugMode)
        'If no local file name is set, set it.
        If String.IsNullOrWhiteSpace(_currentLogFileName) Then
            _SetCurrentExportLogFileName()
        End If

        Dim localDirectory As String = _GetLocalPath()

        If Not String.IsNullOrWhiteSpace(localDirectory) AndAlso Directory.Exists(localDirectory) Then
            Dim fullPath As String = Path.Combine(localDirectory, _currentLogFileName)

            Using writer As StreamWriter = New StreamWriter(fullPath, False)
                'Truncate file
                writer.Flush()
                writer.Close()
            End Using
        End If
        WriteToDebugLog("Leaving _StartNewCurrentFileLog", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependency)>
    Private Function _ValidateFTPSettings(ByVal iDocExportCriteria As iDocExportCriteria) As List(Of String)
        WriteToDebugLog("Entering _ValidateFTPSettings", _debugMode)
        Dim exceptionResult As New List(Of String)
        'Check if Host exists
        If String.IsNullOrWhiteSpace(iDocExportCriteria.FTPHost) Then
            exceptionResult.Add(String.Format("{0}: Unable to transmit files: FTP Host is not set.", Me.CurrentDateTime.ToString()))
        End If

        'Check if Username exists
        If String.IsNullOrWhiteSpace(iDocExportCriteria.FTPUsername) Then
            exceptionResult.Add(String.Format("{0}: Unable to transmit files: FTP username is not set.", Me.CurrentDateTime.ToString()))
        End If

        'Check if Password exists
        If String.IsNullOrWhiteSpace(iDocExportCriteria.FTPPassword) Then
            exceptionResult.Add(String.Format("{0}: Unable to transmit files: FTP password is not set.", Me.CurrentDateTime.ToString()))
        End If

        'Check port
        If iDocExportCriteria.FTPPort = 0 Then
            exceptionResult.Add(String.Format("{0}: Unable to transmit files: FTP Port is not set.", Me.CurrentDateTime.ToString()))
        End If
        WriteToDebugLog("Leaving _ValidateFTPSettings", _debugMode)
        Return exceptionResult
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteErrorsToLogs(ByRef results As iDocExportResults)
        WriteToDebugLog("Entering _WriteErrorsToLogs", _debugMode)
        'Set for Full log
        _WriteToFullLog(String.Empty, results)
        _WriteToCurrentExportLog(String.Empty, results)

        _WriteToFullLog("----------------------------------------------------------------------------------------------------", results)
        _WriteToCurrentExportLog("----------------------------------------------------------------------------------------------------", results)

        _WriteToFullLog("Errors:", results)
        _WriteToCurrentExportLog("Errors:", results)

        For Each exceptionMessage As String In results.Errors
            ' Nothing is passed inside the loop so that a failed log write cannot add to the
            ' Errors collection being enumerated.
            _WriteToFullLog(exceptionMessage, Nothing)
            _WriteToCurrentExportLog(exceptionMessage, Nothing)

            _WriteToFullLog(String.Empty, Nothing)
            _WriteToCurrentExportLog(String.Empty, Nothing)
        Next
        _WriteToFullLog("----------------------------------------------------------------------------------------------------", results)
        _WriteToCurrentExportLog("----------------------------------------------------------------------------------------------------", results)
        WriteToDebugLog("Leaving _WriteErrorsToLogs", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteGovernmentLots(ByVal baseExportFolder As String, ByVal exportResult As iDocExportResults)
        WriteToDebugLog("Entering _WriteGovernmentLots", _debugMode)

        Dim utilitiesProcessor As New UtilitiesProcessor(_connectionString)

        Dim govLotExportFilePath As String = Path.Combine(baseExportFolder, government_lots_file_name)

        Dim max_twp_digits As String = _optionsDal.Value.GetOptionValue(New OptionCriteria() With {.OptionKey = "max_twp_digits"})
        Dim use_trs_prefix As Boolean = utilitiesProcessor.GetBooleanOption(New OptionCriteria() With {.OptionKey = "use_trs_prefix"})
        Dim use_trs_suffix As Boolean = utilitiesProcessor.GetBooleanOption(New OptionCriteria() With {.OptionKey = "use_trs_suffix"})
        Dim max_rge_digits As String = _optionsDal.Value.GetOptionValue(New OptionCriteria() With {.OptionKey = "max_rge_digits"})

        ' A digit option that is not numeric, including an empty one, becomes 0: "3" gives 3 and
        ' "abc" gives 0.
        Dim maxTwpDigits As Integer = If(IsNumeric(max_twp_digits), CType(max_twp_digits, Integer), 0)
        Dim maxRgeDigits As Integer = If(IsNumeric(max_rge_digits), CType(max_rge_digits, Integer), 0)

        Dim governmentLots As GovernmentLots = _iDocExportDal.Value.GetGovernmentLotsForExport(maxTwpDigits, use_trs_prefix, use_trs_suffix, maxRgeDigits)

        Try
            Using writer As StreamWriter = IO.File.CreateText(govLotExportFilePath)
                writer.Write(governmentLots.ToXml())
            End Using
        Catch exNotSupported As NotSupportedException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible). {0}", exNotSupported.ToString())
            WriteToDebugLog(errorMessage, _debugMode)
            exportResult.Errors.Add(errorMessage)
        Catch exDirectoryNotFound As DirectoryNotFoundException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible). {0}", exDirectoryNotFound.ToString())
            WriteToDebugLog(errorMessage, _debugMode)
            exportResult.Errors.Add(errorMessage)
        Catch exPathTooLong As PathTooLongException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: The export path exceeds the allowed limit of 260 characters. {0}", exPathTooLong.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exUnauthorized As UnauthorizedAccessException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: User does not have required permission to create files in the directory specified in the 'File Path' property. {0}", exUnauthorized.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgumentNull As ArgumentNullException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: There is an empty path. {0}", exArgumentNull.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgument As ArgumentException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars. {0}", exArgument.ToString())
            WriteToDebugLog(errorMessage, _debugMode)
            exportResult.Errors.Add(errorMessage)

        Catch exIo As IOException
            Dim errorMessage As String = String.Format("Unable to Export 'gov_lots.xml' file: The following IO exception occurred:{0}.", exIo.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        End Try
        WriteToDebugLog("Leaving _WriteGovernmentLots", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteInstruments(ByVal baseExportFolder As String, ByVal exportResult As iDocExportResults)

        WriteToDebugLog("Entering _WriteInstruments", _debugMode)
        Dim instrumentExportPath As String = Path.Combine(baseExportFolder, instruments_file_name)

        ' Fetched before the Try, so a DAL failure propagates rather than being recorded; the
        ' output file is created or overwritten each run.
        Dim iDocExportInstrument As iDocExportInstruments = _iDocExportDal.Value.GetInstrumentsForiDocExport

        Try
            Using writer As StreamWriter = IO.File.CreateText(instrumentExportPath)
                writer.Write(iDocExportInstrument.ToXml())
            End Using
        Catch exNotSupported As NotSupportedException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible). {0}", exNotSupported.ToString())
            WriteToDebugLog(errorMessage, _debugMode)
            exportResult.Errors.Add(errorMessage)
        Catch exDirectoryNotFound As DirectoryNotFoundException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible). {0}", exDirectoryNotFound.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exPathTooLong As PathTooLongException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: The export path exceeds the allowed limit of 260 characters. {0}", exPathTooLong.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exUnauthorized As UnauthorizedAccessException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: User does not have required permission to create files in the directory specified in the 'File Path' property. {0}", exUnauthorized.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgumentNull As ArgumentNullException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: There is an empty path. {0}", exArgumentNull.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgument As ArgumentException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars. {0}", exArgument.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exIo As IOException
            Dim errorMessage As String = String.Format("Unable to Export 'instruments.xml' file: The following IO exception occurred. {0}", exIo.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        End Try
        WriteToDebugLog("Leaving _WriteInstruments", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteRemovals(ByVal baseExportFolder As String, ByVal lastSyncDateTime As Date?, ByVal exportResult As iDocExportResults)
        WriteToDebugLog("Entering _WriteRemovals", _debugMode)

        Dim removalExportPath As String = Path.Combine(baseExportFolder, removals_file_name)

        ' criteria.LastSyncDateTime, which may be Nothing, is what the DAL uses to choose
        ' removals; as with the other writers, the query runs outside the Try.
        Dim removals As iDocExportRemovals = _iDocExportDal.Value.GetRemovalsForiDocExport(lastSyncDateTime)

        Try
            Using writer As StreamWriter = IO.File.CreateText(removalExportPath)
                writer.Write(removals.ToXml())
            End Using
        Catch exNotSupported As NotSupportedException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible). {0}", exNotSupported.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exDirectoryNotFound As DirectoryNotFoundException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: The export path cannot be found (IE it is on a mapped drive that is not accessible). {0}", exDirectoryNotFound.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exPathTooLong As PathTooLongException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: The export path exceeds the allowed limit of 260 characters. {0}", exPathTooLong.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exUnauthorized As UnauthorizedAccessException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: User does not have required permission to create files in the directory specified in the 'File Path' property. {0}", exUnauthorized.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgumentNull As ArgumentNullException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: There is an empty path. {0}", exArgumentNull.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exArgument As ArgumentException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: There is an empty path or the path contains one or more invalid characters as specified in InvalidPathsChars.{0}", exArgument.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        Catch exIo As IOException
            Dim errorMessage As String = String.Format("Unable to Export 'rermovals.xml' file: The following IO exception occurred: {0}", exIo.ToString())
            WriteToDebugLog(errorMessage, _debugMode)

            exportResult.Errors.Add(errorMessage)

        End Try
        WriteToDebugLog("Leaving _WriteRemovals", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteToCurrentExportLog(ByVal logMessage As String, Optional ByRef results As iDocExportResults = Nothing)
        WriteToDebugLog("Entering _WriteToCurrentExportLog", _debugMode)
        If String.IsNullOrWhiteSpace(_currentLogFileName) Then
            _SetCurrentExportLogFileName()
        End If

        _WriteToLog(logMessage, _currentLogFileName, results)
        WriteToDebugLog("Leaving _WriteToCurrentExportLog", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Exclude)>
    Private Sub _WriteToFullLog(ByVal logMessage As String, Optional ByRef results As iDocExportResults = Nothing)
        WriteToDebugLog("Entering _WriteToFullLog", _debugMode)
        ' SyncLog.txt is only ever appended to, so it keeps the history of every run.
        _WriteToLog(logMessage, log_file_name, results)
        WriteToDebugLog("Leaving _WriteToFullLog", _debugMode)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystem)>
    Private Sub _WriteToLog(ByVal message As String, ByVal filename As String, ByRef results As iDocExportResults)
        WriteToDebugLog("Entering _WriteToLog", _debugMode)
        Dim localDirectory As String = _GetLocalPath()

        If Not String.IsNullOrWhiteSpace(localDirectory) AndAlso Directory.Exists(localDirectory) Then

            Dim fullPath As String = Path.Combine(localDirectory, filename)
            Dim sw As StreamWriter

            Try
                sw = New StreamWriter(fullPath, True)
                Using (sw)
                    sw.WriteLine(message)
                    sw.Close()
                End Using


            Catch ex2 As Exception
                WriteToDebugLog(String.Format("Error: {0}", ex2.ToString()), _debugMode)

                ' sw is still Nothing when the StreamWriter constructor itself threw, hence the
                ' check before closing.
                If sw IsNot Nothing Then
                    sw.Close()
                    sw.Dispose()
                End If
                If results IsNot Nothing Then
                    results.Errors.Add(ex2.Message)
                End If
            End Try

        End If
        WriteToDebugLog("Leaving _WriteToLog", _debugMode)
    End Sub

End Class
End Namespace
