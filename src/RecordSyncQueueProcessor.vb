' Builds and reads a queue of documents, document images, historical index listings and listing
' images that are due for export. PopulateRecordSyncQueue and PopulateHistoricalIndexSyncQueue get
' the ids of new and changed records from the export data access object. They fetch the full
' records in batches of 1000 into two instance lists, then write one queue row per record plus one
' per recently modified image. GetRecordSyncQueueProcessArgs and
' GetHistoricalIndexSyncQueueProcessArgs read the queue back and collapse all rows for one item
' into a single chosen row. They pair that row with its record and its image file as base64. The
' get methods search the lists that the populate methods filled before going to the database, so
' calling populate first on the same instance saves one fetch per item.
Option Strict On

Imports System.IO
Imports DocuProCommon.iDocSync
Imports DocuProCommon.POCO.iDocCounty
Imports DocuProDataAccess.DAL
Imports MoreLinq
Imports NTPClient
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
    Public Class RecordSyncQueueProcessor
        ''' <summary>
        ''' Stays Nothing when the parameterless constructor is used, which makes every _Load
        ''' function choose the parameterless data access constructor.
        ''' </summary>
        Private ReadOnly _connectionString As String
        ''' <summary>
        ''' Each data access object sits behind a Lazy wrapper, so it is only constructed the first
        ''' time its Value is read; both constructors assign the wrappers through _InitializeDals.
        ''' </summary>
        Private _recordSyncQueueDal As Lazy(Of RecordSyncQueueDal)
        Private _documentDal As Lazy(Of DocumentDal)
        Private _imageDal As Lazy(Of ImageDal)
        Private _historicalIndexDal As Lazy(Of HistoricalIndexDal)
        Private _instrumentDal As Lazy(Of InstrumentDal)
        Private _departmentDal As Lazy(Of DepartmentDal)
        Private _iDocExportDal As Lazy(Of iDocExportDal)
        Private _optionsDal As Lazy(Of OptionsDal)
        ''' <summary>
        ''' Documents fetched by PopulateRecordSyncQueue; GetRecordSyncQueueProcessArgs searches
        ''' this list by DocumentId before asking the database for a single document. Each populate
        ''' call on the same instance appends to it.
        ''' </summary>
        Private _documentsToExport As New List(Of Document)
        ''' <summary>
        ''' Plays the same role for historical index listings: it is filled by
        ''' PopulateHistoricalIndexSyncQueue and searched by GetHistoricalIndexSyncQueueProcessArgs.
        ''' </summary>
        Private _listingsToExport As New List(Of HistoricalIndex)
        ''' <summary>
        ''' Time server host used only when the TimeServerAddress app setting is absent.
        ''' </summary>
        Private Const TimeServer As String = "tick.usno.navy.mil"

        ''' <summary>
        ''' Return the date and time, using an external ntp service.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.EXTERNALCALLS)> _
        Public ReadOnly Property CurrentDateTime As Date
            Get
                ' Each read performs a fresh network time query. Any exception, such as an
                ' unreachable host, is caught and the local clock's Now is returned instead, so
                ' reading the property does not throw.
                Try
                    ' If returns the configured TimeServerAddress when the setting exists and
                    ' falls back to the TimeServer constant when AppSettings yields Nothing.
                    Dim ntp As New NTPClient.NTPClient(If(System.Configuration.ConfigurationManager.AppSettings("TimeServerAddress"), TimeServer))
                    ntp.Connect(False)
                    Return ntp.TransmitTimestamp
                Catch ex As Exception
                    Return Now
                End Try
            End Get
        End Property

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Public Sub New(connectionString As String)

            ' A null or whitespace string here ends up treated the same as the parameterless
            ' constructor by the _Load functions.
            _connectionString = connectionString

            _InitializeDals()

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Sub _InitializeDals()
            ' Only factory delegates are stored here, so nothing is constructed until a method
            ' reads Value. A Lazy built from a delegate is thread-safe by default, so concurrent
            ' first reads still produce one instance.
            _recordSyncQueueDal = New Lazy(Of RecordSyncQueueDal)(Function() _LoadRecordSyncQueueDal())
            _documentDal = New Lazy(Of DocumentDal)(Function() _LoadDocumentDal())
            _imageDal = New Lazy(Of ImageDal)(Function() _LoadImageDal())
            _instrumentDal = New Lazy(Of InstrumentDal)(Function() _LoadInstrumentDal())
            _departmentDal = New Lazy(Of DepartmentDal)(Function() _LoadDepartmentDal())
            _iDocExportDal = New Lazy(Of iDocExportDal)(Function() _LoadiDocExportDal())
            _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
            _historicalIndexDal = New Lazy(Of HistoricalIndexDal)(Function() _LoadHistoricalIndexDal())
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadHistoricalIndexDal() As HistoricalIndexDal

            ' Every _Load function follows this pattern: a null, empty or whitespace connection
            ' string selects the parameterless constructor, and any other string is passed
            ' through.
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New HistoricalIndexDal
            Else
                Return New HistoricalIndexDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadRecordSyncQueueDal() As RecordSyncQueueDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New RecordSyncQueueDal
            Else
                Return New RecordSyncQueueDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadDocumentDal() As DocumentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New DocumentDal
            Else
                Return New DocumentDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadImageDal() As ImageDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New ImageDal
            Else
                Return New ImageDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadInstrumentDal() As InstrumentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New InstrumentDal
            Else
                Return New InstrumentDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadDepartmentDal() As DepartmentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New DepartmentDal
            Else
                Return New DepartmentDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadiDocExportDal() As iDocExportDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New iDocExportDal
            Else
                Return New iDocExportDal(_connectionString)
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CONSTRUCTOR)> _
        Private Function _LoadOptionsDal() As OptionsDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New OptionsDal
            Else
                Return New OptionsDal(_connectionString)
            End If

        End Function

        ''' <summary>
        ''' Return the base64 string of the image on the given path, or return an empty string if the file doesn't exist.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.EXTERNALCALLS)> _
        Private Function _GetImageAsBase64(relativePath As String, fileName As String, resourcePath As String) As String

            ' For resourcePath D:\res, relativePath vol1 and fileName a.tif, this gives
            ' D:\res\Images\vol1\a.tif. Path.Combine drops earlier parts if a later part is
            ' rooted.
            Dim absoluteFilePath As String = Path.Combine(resourcePath, "Images", relativePath, fileName)

            ' A missing file yields an empty string instead of an exception, so an item whose file
            ' is gone still produces arguments. The whole file is read into memory, and base64
            ' turns every three bytes into four characters, so a 300-byte image becomes 400
            ' characters.
            If File.Exists(absoluteFilePath) Then
                Return System.Convert.ToBase64String(File.ReadAllBytes(absoluteFilePath))
            Else
                Return String.Empty
            End If

        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TODO)> _
        Public Sub AddQueueRecord(args As DocuProCommon.Arguments.AddSyncQueueRecordArgs)

            ' This method and the ones below up to WriteEventLog pass straight through to the
            ' queue data access object.
            _recordSyncQueueDal.Value.AddQueueItem(args.QueueRecord)

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TODO)> _
        Public Sub DeleteQueueRecord(queueRecord As DocuProCommon.Entities.RecordSyncQueueEntity)

            _recordSyncQueueDal.Value.DeleteQueueItem(queueRecord)

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TODO)> _
        Public Sub RemoveDocumentSyncQueueRecords(queueRecordIds As List(Of Integer))

            ' The Remove and Mark methods take a list of queue row ids, the same form as the
            ' SyncQueueIdsForItem lists built by the two Get methods, so one call covers every row
            ' collapsed into one item.
            _recordSyncQueueDal.Value.RemoveDocumentSyncQueueRecords(queueRecordIds)

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TODO)> _
        Public Sub RemoveHistoricalIndexSyncQueueRecords(queueRecordIds As List(Of Integer))

            _recordSyncQueueDal.Value.RemoveHistoricalIndexSyncQueueRecords(queueRecordIds)

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TODO)> _
        Public Sub MarkDocumentSyncQueueItemAsChecked(recordSyncQueueEntity As DocuProCommon.Entities.RecordSyncQueueEntity, queueRecordIds As List(Of Integer), message As String)

            _recordSyncQueueDal.Value.MarkDocumentSyncQueueItemAsChecked(recordSyncQueueEntity, queueRecordIds, message)

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TODO)> _
        Public Sub MarkHistoricalIndexSyncQueueItemAsChecked(recordSyncQueueEntity As DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity, queueRecordIds As List(Of Integer), message As String)

            _recordSyncQueueDal.Value.MarkHistoricalIndexSyncQueueItemAsChecked(recordSyncQueueEntity, queueRecordIds, message)

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.EXTERNALCALLS)> _
        Public Overloads Sub WriteEventLog(message As String, entryType As EventLogEntryType, isLoggingEnabled As Boolean)

            ' Any exception from event log access is swallowed, including the lack of rights that
            ' registering a new source commonly needs, so logging can never interrupt an export.
            Try
                If isLoggingEnabled Then
                    ' On first use the source is registered under the Application log; the
                    ' existence check runs on every call.
                    If Not EventLog.SourceExists("iDoc Sync Plugin") Then EventLog.CreateEventSource("iDoc Sync Plugin", "Application")
                    EventLog.WriteEntry("iDoc Sync Plugin", message, entryType)
                End If
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Queues listings whose ids the export data access object reports as new or changed, plus
        ''' each listing image modified since the last sync. Reading every queued listing into
        ''' _listingsToExport lets GetHistoricalIndexSyncQueueProcessArgs find them later without
        ''' another fetch.
        ''' </summary>
        Public Sub PopulateHistoricalIndexSyncQueue(iDocExportCriteria As DocuProCommon.Criteria.iDocExportCriteria)

            Dim resultsOutput As New iDocExportResults()
            Dim projectKey As String = String.Empty
            Dim historicalIndexIdsForExport As New List(Of Integer)
            Dim historicalIndexSyncQueueRecords As New List(Of DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity)

            ' Only ids come back here; the full listings are loaded in batches below.
            historicalIndexIdsForExport = _iDocExportDal.Value.GetNewAndChangeHistoricalIndexIdsForiDocExport(iDocExportCriteria)

            ' When no ids are returned, batching and queue building are skipped, but the
            ' still-empty list is passed to AddHistoricalIndexQueueItems at the end.
            If Not historicalIndexIdsForExport Is Nothing AndAlso historicalIndexIdsForExport.Any Then

                Dim procListingIds As New List(Of Integer)
                Dim totalCount As Integer = historicalIndexIdsForExport.Count
                Dim processedCount As Integer = 0

                procListingIds.AddRange(historicalIndexIdsForExport)

                WriteEventLog("Iterating Historical Index listings...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)

                ' Fetches in batches of at most 1000. With 2500 ids, the loop fetches 1000, 1000
                ' and then 500, and processedCount reaches 1000, 2000 and 2500 before the loop
                ' ends. Each batch is removed from the front of procListingIds so the next
                ' Take(1000) sees fresh ids.
                While processedCount < totalCount
                    Try
                        Dim currentProcListings = procListingIds.Take(1000).ToList()
                        processedCount += currentProcListings.Count
                        procListingIds.RemoveRange(0, currentProcListings.Count)
                        _listingsToExport.AddRange(_iDocExportDal.Value.GetHistoricalIndexListingsForIdocSync(currentProcListings, projectKey))
                    Catch ex As Exception
                        WriteEventLog(ex.ToString(), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                        resultsOutput.Errors.Add(String.Format("{0}: Unable to export: Encountered the following error retrieving document data.", CurrentDateTime.ToString()))
                        ' One failed batch stops all later batches, but listings from earlier
                        ' batches stay in _listingsToExport and are still queued.
                        Exit While
                    End Try
                End While

                WriteEventLog("Done iterating Historical Index listings...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                WriteEventLog("Adding Historical Index listings to queue...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                Try
                    'build record sync queue
                    For Each listing As HistoricalIndex In _listingsToExport
                        ' Every fetched listing gets a TypeID 3, ActionID 2 row, whether or not
                        ' any of its images qualify.
                        Dim queueEntity As New DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity With {.HistoricalIndexListingID = listing.DocumentProListingId, .ActionID = 2, .TypeID = 3, .ProcessID = 1}
                        historicalIndexSyncQueueRecords.Add(queueEntity)

                        For Each Image As HistoricalIndexImage In listing.Images

                            ' An image is queued when either timestamp is missing or when it was
                            ' modified at or after the last sync. With LastSyncDateTime at 10:00,
                            ' an image modified at 09:59 is skipped and one modified at 10:00 is
                            ' queued.
                            If Not Image.LastModified.HasValue OrElse Not iDocExportCriteria.LastSyncDateTime.HasValue OrElse Image.LastModified >= iDocExportCriteria.LastSyncDateTime.Value Then

                                Dim historicalIndexImageSyncQueueRecord As New DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity With {.HistoricalIndexListingID = listing.DocumentProListingId, .HistoricalIndexImageID = Image.HistoricalIndexImageId, .TypeID = 4, .ActionID = 2, .ProcessID = 1}

                                historicalIndexSyncQueueRecords.Add(historicalIndexImageSyncQueueRecord)

                            End If

                        Next

                    Next

                Catch ex As Exception
                    ' Rows built before the failure are kept and still written by the call after
                    ' the If block.
                    WriteEventLog(String.Format("Error populating Historical Index listings to sync queue: {0}", ex.Message), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                End Try

                WriteEventLog("Done adding Historical Index listings to queue...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)

            End If

            ' Runs whether or not any ids were found, and writes all listing and image rows in one
            ' call.
            _recordSyncQueueDal.Value.AddHistoricalIndexQueueItems(historicalIndexSyncQueueRecords)
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.EXTERNALCALLS)> _
        Public Sub PopulateRecordSyncQueue(iDocExportCriteria As DocuProCommon.Criteria.iDocExportCriteria)

            Dim resultsOutput As New iDocExportResults()
            Dim projectKey As String = String.Empty
            Dim documentIdsForExport As New List(Of Integer)
            Dim syncQueueRecords As New List(Of DocuProCommon.Entities.RecordSyncQueueEntity)

            ' Uses the same id lookup, 1000-id batching and failure handling as
            ' PopulateHistoricalIndexSyncQueue, but for documents and _documentsToExport.
            documentIdsForExport = _iDocExportDal.Value.GetNewAndChangedDocumentIdsForiDocExport(iDocExportCriteria)

            If Not documentIdsForExport Is Nothing AndAlso documentIdsForExport.Any Then

                Dim procDocIds As New List(Of Integer)
                Dim totalCount As Integer = documentIdsForExport.Count
                Dim processedCount As Integer = 0

                procDocIds.AddRange(documentIdsForExport)

                WriteEventLog("Iterating Documents...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)

                ' If a batch throws, later batches are skipped; documents fetched before the
                ' failure are still queued.
                While processedCount < totalCount
                    Try
                        Dim currentProcDocs = procDocIds.Take(1000).ToList()
                        processedCount += currentProcDocs.Count
                        procDocIds.RemoveRange(0, currentProcDocs.Count)
                        _documentsToExport.AddRange(_iDocExportDal.Value.GetDocumentsForiDocSync(currentProcDocs, projectKey))
                    Catch ex As Exception
                        WriteEventLog(ex.ToString(), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                        resultsOutput.Errors.Add(String.Format("{0}: Unable to export: Encountered the following error retrieving document data.", CurrentDateTime.ToString()))
                        Exit While
                    End Try
                End While

                WriteEventLog("Done iterating documents...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                WriteEventLog("Adding documents to queue...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                Try

                    'build record sync queue
                    For Each row As Document In _documentsToExport

                        ' Document rows carry the number and department as well as the id.
                        ' GetRecordSyncQueueProcessArgs reads those fields from the queue row when
                        ' it builds removal and image arguments.
                        Dim queueEntity As New DocuProCommon.Entities.RecordSyncQueueEntity With {.DocumentNumber = row.Number, .DocumentID = row.DocumentId, .DepartmentName = row.Department, .TypeID = 1, .ActionID = 2, .ProcessID = 1}
                        syncQueueRecords.Add(queueEntity)

                        For Each Image As DocumentImage In row.Images

                            ' Uses the same timestamp rule as listing images: when either date is
                            ' missing, the image is queued, and otherwise it is queued only if it
                            ' was modified at or after LastSyncDateTime.
                            If Not Image.LastModified.HasValue OrElse Not iDocExportCriteria.LastSyncDateTime.HasValue OrElse Image.LastModified >= iDocExportCriteria.LastSyncDateTime.Value Then

                                ' Image rows repeat the document's id, number and department next
                                ' to ImageID; the image arguments later take DepartmentName from
                                ' this row.
                                Dim imageSyncQueueRecord As New DocuProCommon.Entities.RecordSyncQueueEntity With {.DocumentNumber = row.Number, .DocumentID = row.DocumentId, .ImageID = Image.ImageId, .DepartmentName = row.Department, .TypeID = 2, .ActionID = 2, .ProcessID = 1}

                                syncQueueRecords.Add(imageSyncQueueRecord)

                            End If

                        Next

                    Next

                Catch ex As Exception
                    WriteEventLog(String.Format("Error populating documents to sync queue: {0}", ex.Message), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                End Try

                WriteEventLog("Done adding documents to queue...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)

            End If

            ' Removals are looked up whether or not any new or changed documents were found. When
            ' LastSyncDateTime is Nothing, GetValueOrDefault passes Date's default value, midnight
            ' on 1 January of year 1.
            Dim removedDocs As List(Of Document) = _recordSyncQueueDal.Value.GetRemovalsForiDocSync(iDocExportCriteria.LastSyncDateTime.GetValueOrDefault())
            If Not removedDocs Is Nothing AndAlso removedDocs.Any Then
                Try
                    WriteEventLog("Adding removals to queue...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                    For Each removedDoc In removedDocs
                        ' Removal rows get ActionID 3, which the Get methods check for to build
                        ' removal arguments, and they carry no DepartmentName.
                        Dim queueEntity As New DocuProCommon.Entities.RecordSyncQueueEntity With {.DocumentNumber = removedDoc.Number, .DocumentID = removedDoc.DocumentId, .TypeID = 1, .ActionID = 3, .ProcessID = 1}
                        ' Each removal is inserted at once with its own call, so removal rows
                        ' reach the queue before the rows written below. If one insert throws, the
                        ' remaining removals are skipped, but the batch below still runs.
                        _recordSyncQueueDal.Value.AddQueueItem(queueEntity)
                    Next
                    WriteEventLog("Done adding removals to queue...", EventLogEntryType.Information, iDocExportCriteria.EnableLogging)
                Catch ex As Exception
                    WriteEventLog(String.Format("Error populating removals to sync queue: {0}", ex.Message), EventLogEntryType.Error, iDocExportCriteria.EnableLogging)
                End Try
            End If

            ' Writes the collected document and image rows in one call, even when the list is
            ' empty.
            _recordSyncQueueDal.Value.AddQueueItems(syncQueueRecords)

        End Sub

        ''' <summary>
        ''' Returns one argument object per distinct listing or listing image in the historical
        ''' index queue. Each object carries the chosen queue row, the ids of all rows it stands
        ''' for, and listing or image data when the chosen action and type call for it.
        ''' </summary>
        Public Function GetHistoricalIndexSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of HistoricalIndexSyncQueueProcessArgs)

            WriteEventLog("Beginning to get items from historical index sync queue...", EventLogEntryType.Information, enableLogging)

            Dim historicalIndexArgsCollection As New List(Of HistoricalIndexSyncQueueProcessArgs)
            ' The resource_path option is the root folder that _GetImageAsBase64 combines with
            ' Images and each image's relative path.
            Dim resourcePath As String = _optionsDal.Value.GetOptionValue(New DocuProCommon.Criteria.OptionCriteria With {.OptionKey = "resource_path"})
            Dim toProcess As List(Of DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity) = _recordSyncQueueDal.Value.GetListOfSyncHistoricalIndexQueueItems
            ' MoreLinq's DistinctBy keeps the first row for each listing and image pair. Anonymous
            ' types with Key fields compare by value, so all rows for one listing with no image id
            ' count as a single listing-level item.
            Dim distinctRecords As IEnumerable(Of DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity) = toProcess.DistinctBy(Function(x) New With {Key x.HistoricalIndexListingID, Key x.HistoricalIndexImageID})

            For Each distinctRecord In distinctRecords

                Dim historicalIndexArgs As New HistoricalIndexSyncQueueProcessArgs
                Dim currentSyncRecord As New DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity
                Dim sortedSyncRecordEntities As List(Of DocuProCommon.Entities.HistoricalIndexRecordSyncQueueEntity)

                If distinctRecord.HistoricalIndexImageID.HasValue Then
                    ' Collects every queue row for this pair, newest first. HasValue is tested
                    ' before Value so listing-level rows, whose image id is Nothing, are excluded
                    ' without throwing.
                    sortedSyncRecordEntities = (From syncItem In toProcess Where syncItem.HistoricalIndexListingID = distinctRecord.HistoricalIndexListingID AndAlso syncItem.HistoricalIndexImageID.HasValue AndAlso syncItem.HistoricalIndexImageID.Value = distinctRecord.HistoricalIndexImageID.Value Order By syncItem.DateTimeStamp Descending).ToList
                Else
                    sortedSyncRecordEntities = (From syncItem In toProcess Where syncItem.HistoricalIndexListingID = distinctRecord.HistoricalIndexListingID AndAlso Not syncItem.HistoricalIndexImageID.HasValue Order By syncItem.DateTimeStamp Descending).ToList
                End If

                ' Rows with ActionID 3 or 1 outrank newer rows of other actions. Given rows at
                ' 09:00 action 2, 10:00 action 3 and 11:00 action 2, the 10:00 row is chosen;
                ' without such rows, the newest row wins.
                If sortedSyncRecordEntities.Any(Function(x) x.ActionID = 3 OrElse x.ActionID = 1) Then

                    currentSyncRecord = (From record In sortedSyncRecordEntities Where record.ActionID = 3 OrElse record.ActionID = 1).FirstOrDefault()

                Else

                    If sortedSyncRecordEntities.Any Then

                        currentSyncRecord = sortedSyncRecordEntities.FirstOrDefault()

                    End If

                End If

                ' Collects the ids of every row in the group, not only the chosen one, so the
                ' whole group can be removed or marked together.
                historicalIndexArgs.SyncQueueIdsForItem = (From record In sortedSyncRecordEntities Select record.RecordSyncID).ToList()

                ' Searches the listings cached by PopulateHistoricalIndexSyncQueue first; a miss
                ' triggers a single-id fetch below.
                Dim matchingHistoricalIndex As HistoricalIndex = (From hi In _listingsToExport Where hi.DocumentProListingId = currentSyncRecord.HistoricalIndexListingID Select hi).SingleOrDefault()

                If matchingHistoricalIndex Is Nothing Then

                    matchingHistoricalIndex = _iDocExportDal.Value.GetHistoricalIndexListingsForIdocSync(New List(Of Integer) From {currentSyncRecord.HistoricalIndexListingID}, String.Empty).FirstOrDefault()

                End If

                ' A non-removal row needs a matching listing. If none is found, neither
                ' ListingArgs nor ImageArgs is set, but the item is still returned with its queue
                ' record and ids.
                If currentSyncRecord.ActionID <> 3 AndAlso matchingHistoricalIndex IsNot Nothing Then

                    Select Case currentSyncRecord.TypeID
                        ' TypeID 3 is the type PopulateHistoricalIndexSyncQueue writes for
                        ' listings and TypeID 4 the type it writes for images; any other TypeID
                        ' leaves both argument fields unset.
                        Case 3
                            Dim historicalIndexListingArgs As New HistoricalIndexArgs With {.CountyKey = countyKey, .HistoricalIndex = matchingHistoricalIndex}
                            historicalIndexArgs.ListingArgs = historicalIndexListingArgs
                        Case 4
                            ' The image entity is looked up by the row's image id; when no entity
                            ' is found, the file content stays an empty string.
                            Dim matchingHistoricalImage As DocuProCommon.Entities.HistoricalIndexImageEntity = _historicalIndexDal.Value.GetImageEntity(currentSyncRecord.HistoricalIndexImageID.Value)
                            Dim imageAsString As String = String.Empty
                            If matchingHistoricalImage IsNot Nothing Then

                                imageAsString = _GetImageAsBase64(matchingHistoricalImage.RelativePath, matchingHistoricalImage.FileName, resourcePath)

                            End If
                            ' A listing with no parent gets ListingParentId 0 through If(ParentId,
                            ' 0).
                            Dim listingImageArgs As New HistoricalIndexImageArgs With {.Image = matchingHistoricalImage, .CountyKey = countyKey, .ImageAsBase64String = imageAsString, .DocumentProListingId = matchingHistoricalIndex.DocumentProListingId, .ListingName = matchingHistoricalIndex.Name, .ListingParentId = If(matchingHistoricalIndex.ParentId, 0)}
                            historicalIndexArgs.ImageArgs = listingImageArgs

                    End Select

                ElseIf currentSyncRecord.ActionID = 3 Then

                    Select Case currentSyncRecord.TypeID

                        Case 3
                            ' A removed listing is rebuilt around the row's listing id. The
                            ' null-conditional operator leaves Name and ParentId as Nothing when
                            ' no listing could be found.
                            Dim removedListing As New HistoricalIndex With {.DocumentProListingId = currentSyncRecord.HistoricalIndexListingID, .Name = matchingHistoricalIndex?.Name, .ParentId = matchingHistoricalIndex?.ParentId}
                            Dim removedListingArgs As New HistoricalIndexArgs With {.HistoricalIndex = removedListing, .CountyKey = countyKey}
                            historicalIndexArgs.ListingArgs = removedListingArgs
                        Case 4
                            ' An image removal gets an empty argument object; the row that
                            ' identifies the image is still attached through SyncQueueRecord.
                            historicalIndexArgs.ImageArgs = New HistoricalIndexImageArgs
                    End Select

                End If

                ' Every distinct pair adds exactly one item, whatever its action or type.
                historicalIndexArgs.SyncQueueRecord = currentSyncRecord
                historicalIndexArgsCollection.Add(historicalIndexArgs)

            Next

            WriteEventLog("Finished getting items from the Historical Index sync queue...", EventLogEntryType.Information, enableLogging)

            ' Items are ordered oldest first. At equal timestamps they are ordered by listing id,
            ' then listing-level items before images (False sorts before True), then by image id.
            ' A listing row and an image 7 row, both stamped 10:00 for listing 5, come out listing
            ' first.
            Return historicalIndexArgsCollection.OrderBy(Function(x) x.SyncQueueRecord.DateTimeStamp).ThenBy(Function(x) x.SyncQueueRecord.HistoricalIndexListingID).ThenBy(Function(x) x.SyncQueueRecord.HistoricalIndexImageID.HasValue).ThenBy(Function(x) x.SyncQueueRecord.HistoricalIndexImageID).ToList()

        End Function

        ''' <summary>
        ''' Does the same for the document queue, pairing each distinct document or document image
        ''' with its chosen row, every row id it covers, and document or image data.
        ''' </summary>
        Public Function GetRecordSyncQueueProcessArgs(countyKey As String, enableLogging As Boolean) As List(Of RecordSyncQueueProcessArgs)

            WriteEventLog("Beginning to get items from document sync queue...", EventLogEntryType.Information, enableLogging)

            Dim documentArgsCollection As New List(Of RecordSyncQueueProcessArgs)
            ' Supplies the same image root folder used by the historical index method.
            Dim resourcePath As String = _optionsDal.Value.GetOptionValue(New DocuProCommon.Criteria.OptionCriteria With {.OptionKey = "resource_path"})
            Dim toProcess As List(Of DocuProCommon.Entities.RecordSyncQueueEntity) = _recordSyncQueueDal.Value.GetListOfSyncDocumentQueueItems
            ' Groups by DocumentID and ImageID with value equality, so all rows for one document
            ' without an image id form a single item.
            Dim distinctRecords As IEnumerable(Of DocuProCommon.Entities.RecordSyncQueueEntity) = toProcess.DistinctBy(Function(x) New With {Key x.DocumentID, Key x.ImageID})

            For Each distinctRecord In distinctRecords

                Dim docArgs As New RecordSyncQueueProcessArgs
                Dim currentSyncRecord As New DocuProCommon.Entities.RecordSyncQueueEntity
                Dim sortedSyncRecordEntities As List(Of DocuProCommon.Entities.RecordSyncQueueEntity)

                If distinctRecord.ImageID.HasValue Then
                    ' HasValue guards the Value read, keeping document-level rows out of an
                    ' image's group; each group is sorted newest first.
                    sortedSyncRecordEntities = (From syncItem In toProcess Where syncItem.DocumentID = distinctRecord.DocumentID AndAlso syncItem.ImageID.HasValue AndAlso syncItem.ImageID.Value = distinctRecord.ImageID.Value Order By syncItem.DateTimeStamp Descending).ToList
                Else
                    sortedSyncRecordEntities = (From syncItem In toProcess Where syncItem.DocumentID = distinctRecord.DocumentID AndAlso Not syncItem.ImageID.HasValue Order By syncItem.DateTimeStamp Descending).ToList
                End If

                ' Applies the same priority rule as the historical index method: the newest
                ' ActionID 3 or 1 row wins over newer rows of other actions, and otherwise the
                ' newest row wins.
                If sortedSyncRecordEntities.Any(Function(x) x.ActionID = 3 OrElse x.ActionID = 1) Then

                    currentSyncRecord = (From record In sortedSyncRecordEntities Where record.ActionID = 3 OrElse record.ActionID = 1).FirstOrDefault()

                Else

                    If sortedSyncRecordEntities.Any Then

                        currentSyncRecord = sortedSyncRecordEntities.FirstOrDefault()

                    End If

                End If

                ' These ids cover every row collapsed into this item, for the Remove and Mark
                ' methods.
                docArgs.SyncQueueIdsForItem = (From record In sortedSyncRecordEntities Select record.RecordSyncID).ToList()

                ' Looks first in the documents cached by PopulateRecordSyncQueue, and falls back
                ' to a single-id fetch when the document is not there.
                Dim matchingDoc As Document = (From doc In _documentsToExport Where doc.DocumentId = currentSyncRecord.DocumentID Select doc).SingleOrDefault()

                If matchingDoc Is Nothing Then

                    matchingDoc = _iDocExportDal.Value.GetDocumentsForiDocSync(New List(Of Integer) From {currentSyncRecord.DocumentID}, String.Empty).FirstOrDefault()

                End If


                ' When no document is found for a non-removal row, the item is returned without
                ' DocumentArgs or ImageArgs.
                If currentSyncRecord.ActionID <> 3 AndAlso matchingDoc IsNot Nothing Then

                    Select Case currentSyncRecord.TypeID
                        ' TypeID 1 is written for documents and TypeID 2 for images by
                        ' PopulateRecordSyncQueue; any other TypeID leaves both argument fields
                        ' unset.
                        Case 1
                            Dim matchingDocumentArgs As New DocumentArgs With {.CountyKey = countyKey, .Document = matchingDoc}
                            docArgs.DocumentArgs = matchingDocumentArgs
                        Case 2
                            ' The document number comes from the matched document, while the
                            ' department comes from the queue row.
                            Dim matchingImage As DocuProCommon.Entities.ImageEntity = _imageDal.Value.GetImageEntity(currentSyncRecord.ImageID.Value)
                            Dim imageAsString As String = String.Empty
                            If matchingImage IsNot Nothing Then

                                imageAsString = _GetImageAsBase64(matchingImage.RelativePath, matchingImage.Filename, resourcePath)

                            End If
                            Dim matchingImageArgs As New ImageArgs With {.Image = matchingImage, .DocumentNumber = matchingDoc.Number, .CountyKey = countyKey, .DepartmentName = currentSyncRecord.DepartmentName, .ImageAsBase64String = imageAsString}
                            docArgs.ImageArgs = matchingImageArgs

                    End Select

                ElseIf currentSyncRecord.ActionID = 3 Then

                    Select Case currentSyncRecord.TypeID

                        Case 1
                            ' A removed document is rebuilt only from the queue row's number, id
                            ' and department, so no stored document is needed.
                            Dim removedDocument As New Document With {.Number = currentSyncRecord.DocumentNumber, .DocumentId = currentSyncRecord.DocumentID, .Department = currentSyncRecord.DepartmentName}
                            Dim removedDocumentArgs As New DocumentArgs With {.Document = removedDocument, .CountyKey = countyKey}
                            docArgs.DocumentArgs = removedDocumentArgs
                        Case 2
                            ' An image removal gets an empty ImageArgs, and the image is
                            ' identified through the attached SyncQueueRecord.
                            docArgs.ImageArgs = New ImageArgs
                    End Select

                End If

                docArgs.SyncQueueRecord = currentSyncRecord
                documentArgsCollection.Add(docArgs)

            Next

            WriteEventLog("Finished getting items from sync queue...", EventLogEntryType.Information, enableLogging)

            ' Uses the same ordering as the historical index method. Oldest timestamp comes first,
            ' then DocumentID, then document-level items before their images, then ImageID.
            Return documentArgsCollection.OrderBy(Function(x) x.SyncQueueRecord.DateTimeStamp).ThenBy(Function(x) x.SyncQueueRecord.DocumentID).ThenBy(Function(x) x.SyncQueueRecord.ImageID.HasValue).ThenBy(Function(x) x.SyncQueueRecord.ImageID).ToList()

        End Function

    End Class


End Namespace
