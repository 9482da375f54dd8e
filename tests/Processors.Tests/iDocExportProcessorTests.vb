Imports System.IO
Imports System.Threading
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProCommon.Enums
Imports DocuProCommon.iDocSync
Imports DocuProDataAccess
Imports DocuProDataAccess.DAL
Imports DocuProDataAccess.Entities
Imports Ionic.Zip

Namespace Processors.Tests
    ''' <summary>
    ''' The tests both versions of the iDoc export pass: iDocExportProcessor and iDocSyncProcessor, called late-bound.
    ''' Each test dates its rows after a sync time of its own, later than every earlier test's rows, so that an export
    ''' since that time sees only them. The FTP and SFTP servers (user idoctest, folder ~/upload) and NTP run on loopback.
    ''' </summary>
    Public MustInherit Class iDocExportTestsBase
        Implements IDisposable

        ''' <summary>
        ''' Local disk path of the folder the criteria reach as "/upload" on the loopback server;
        ''' the upload test compares and deletes the pieces here directly.
        ''' </summary>
        Protected Const UploadFolder As String = "/home/idoctest/upload"
        ''' <summary>
        ''' Shared counter in ticks, far in the future. Each new test instance adds ten days to it
        ''' atomically, so the first instance gets the start plus 10 days and the next the start
        ''' plus 20.
        ''' </summary>
        Private Shared _lastSince As Long = New Date(2140, 1, 1).Ticks
        ''' <summary>
        ''' CodeBase is a URI, so it is turned into a local path before taking its folder; the
        ''' processor's log files (SyncLog.txt, CurrentExportLog.txt, DebugLog.txt) are read from
        ''' here.
        ''' </summary>
        Protected Shared ReadOnly LogFolder As String = Path.GetDirectoryName(New Uri(GetType(iDocExportProcessor).Assembly.CodeBase).LocalPath)

        Protected ReadOnly _db As DatabaseFixture
        Protected ReadOnly _processor As Object
        ''' <summary>
        ''' Unique scratch folder per test instance, holding the resource tree ("res") and the
        ''' export output ("out"); Dispose deletes it recursively.
        ''' </summary>
        Protected ReadOnly _work As String = Path.Combine(Path.GetTempPath(), "idoc140_" & Guid.NewGuid().ToString("N"))
        ''' <summary>
        ''' Interlocked.Add returns the updated counter, so every instance gets a distinct sync time
        ''' ten days past the previous one. Rows a day or two either side of it stay out of every
        ''' other test's window.
        ''' </summary>
        Protected ReadOnly _since As New Date(Interlocked.Add(_lastSince, TimeSpan.FromDays(10).Ticks))
        ''' <summary>
        ''' Values the options had before this test touched them, written back by Dispose.
        ''' </summary>
        Private ReadOnly _previousOptions As New Dictionary(Of String, String)
        ''' <summary>
        ''' Eight hex characters. They form SubsetToExport ("T" &amp; tag), which in turn names this
        ''' test's last-sync option and the prefix of its uploaded archive files.
        ''' </summary>
        Protected ReadOnly _tag As String = Guid.NewGuid().ToString("N").Substring(0, 8)

        Protected Sub New(db As DatabaseFixture, processor As Object)
            _db = db
            _processor = processor
            ' Points the processor's resource root at this instance's work folder; AddImage writes
            ' image files beneath it under Images.
            SetOption("resource_path", Path.Combine(_work, "res"))
        End Sub

        ''' <summary>
        ''' Sets a (global) option; Dispose puts back the value it had, as other tests expect it.
        ''' </summary>
        Protected Sub SetOption(key As String, value As String)
            ' Only the first change to a key records the old value, so setting the same key twice
            ' still restores the original in Dispose.
            If Not _previousOptions.ContainsKey(key) Then _previousOptions(key) = GetOption(key)
            ' Writes go through UtilitiesProcessor, but reads (GetOption) and the restore in
            ' Dispose go through OptionsDal.
            Call New UtilitiesProcessor(_db.ConnectionString).SetOption(New OptionCriteria(key) With {.OptionValue = value})
        End Sub

        Protected Function GetOption(key As String) As String
            Return New OptionsDal(_db.ConnectionString).GetOptionValue(New OptionCriteria(key))
        End Function

        Protected Function NewCriteria() As iDocExportCriteria
            ' Local export into the work folder's "out", with loopback FTP settings already filled
            ' in; FTPExport is left unset, so only tests that switch it on upload anything.
            Return New iDocExportCriteria With {.BaseExportFolder = Path.Combine(_work, "out"), .LastSyncDateTime = _since,
                .SubsetToExport = "T" & _tag, .LocalExport = True, .FTPHost = "127.0.0.1", .FTPPort = 21, .RemoteFTPPath = "/upload",
                .FTPUsername = "idoctest", .FTPPassword = "idoctest-pw"}
        End Function

        ''' <summary>
        ''' A document recorded a day after the sync time, with an image file per name (changed then too).
        ''' </summary>
        Protected Function AddDocument(number As String, ParamArray imageFiles As String()) As DocumentEntity
            ' Dated one day after the sync time, so the document falls inside this test's export
            ' window.
            Dim doc As New DocumentEntity With {.DocumentNumber = number, .DateRecorded = _since.AddDays(1)}
            _db.Insert(doc)
            For Each name In imageFiles
                AddImage(doc, name, _since.AddDays(1), 1000)
            Next
            Return doc
        End Function

        ''' <summary>
        ''' Writes a real file under res/Images/b140 and a matching page-1 image row whose
        ''' RelativePath and Filename point at it.
        ''' </summary>
        Protected Sub AddImage(doc As DocumentEntity, name As String, lastModified As Date, size As Integer)
            Dim folder = Path.Combine(_work, "res", "Images", "b140")
            Directory.CreateDirectory(folder)
            ' VB array bounds are inclusive, so an upper bound of size - 1 gives exactly size
            ' bytes.
            Dim content(size - 1) As Byte
            ' Seeded with the size, so images of equal size get identical bytes. Random content
            ' barely compresses, which the zip-splitting test relies on.
            Call New Random(size).NextBytes(content)
            File.WriteAllBytes(Path.Combine(folder, name), content)
            _db.Insert(New ImageEntity With {.DocumentId = doc.DocumentId, .PageNumber = 1, .RelativePath = "b140", .Filename = name, .LastModified = lastModified})
        End Sub

        Protected Function Export(criteria As iDocExportCriteria) As iDocExportResults
            ' _processor is typed Object, so DoExport is resolved at run time on whichever
            ' processor the subclass passed in.
            Return _processor.DoExport(criteria)
        End Function

        Protected Function OutFile(name As String) As String
            Return Path.Combine(_work, "out", name)
        End Function

        Protected Shared Function LogLines(name As String) As String()
            Return File.ReadAllLines(Path.Combine(LogFolder, name))
        End Function

        <Fact>
        Public Sub ValidationNamesEachBadParameterAndLogsIt()
            ' "bogus" is not a known filter and " " is a blank path. Both errors are expected,
            ' filter first, then path.
            Dim result As iDocExportResults = _processor.PerformInitialExportValidation("bogus", " ")
            Assert.Equal({"Unable to Export: The 'Filter' parameter is not set to one of the valid options of ""none"", ""validated"" or ""archive"".",
                          "Unable to Export: The 'File Path' property is not set."}, result.Errors)
            Assert.Contains("Unable to Export: The 'File Path' property is not set.", LogLines("SyncLog.txt"))
            ' Filter names are accepted in any letter case.
            For Each accepted In {"NONE", "archive", "Validated"}
                Assert.Empty(DirectCast(_processor.PerformInitialExportValidation(accepted, "x"), iDocExportResults).Errors)
            Next
        End Sub

        <Fact>
        Public Sub InitialLoggingAppendsToTheSyncLogAndRestartsTheCurrentLog()
            ' Seeds the current log with a stale line. Single() below then proves the logging call
            ' started that file afresh, while SyncLog only had the same line appended.
            File.AppendAllText(Path.Combine(LogFolder, "CurrentExportLog.txt"), "old run" & Environment.NewLine)
            _processor.PerformInitialExportLogging()
            Dim line = LogLines("CurrentExportLog.txt").Single()
            Assert.EndsWith(": Beginning export", line)
            Assert.Equal(line, LogLines("SyncLog.txt").Last())
        End Sub

        <Fact>
        Public Sub EventLogEntriesAreWrittenOnlyWithLoggingOn()
            Dim folder = Path.Combine(_work, "eventlog")
            ' On Mono this variable sends EventLog writes to files under the given folder, so the
            ' test can count the entries written.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
            Try
                _processor.WriteEventLog("iDoc 140 off", EventLogEntryType.Error, False)
                _processor.WriteEventLog("iDoc 140 on", EventLogEntryType.Error, True)
            Finally
                ' Cleared in Finally so later event-log writes do not go to this folder, which
                ' Dispose deletes.
                Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            End Try
            ' Single() proves the call with logging off wrote nothing; only the second call
            ' produced an entry.
            Dim entry = File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "Application")).Single())
            Assert.Contains("Source: iDoc Export Plugin", entry)
            Assert.Contains("iDoc 140 on", entry)
        End Sub

        <Fact>
        Public Sub NetworkTimeComesFromTheTimeServer()
            ' Read from the loopback time server; it must lie within five seconds of the local
            ' clock.
            Dim serverTime As Date = _processor.CurrentDateTime
            Assert.InRange(serverTime, Date.Now.AddSeconds(-5), Date.Now.AddSeconds(5))
        End Sub

        <Fact>
        Public Sub SyncHistoryAndNotificationsAreKeptPerCustomer()
            _db.Insert(New iDocSyncHistoryEntity With {.CustomerId = 140001, .StartTime = Date.Now})
            Assert.True(_processor.DoesCustomerHaveiDocSyncHistory(140001))
            Assert.False(_processor.DoesCustomerHaveiDocSyncHistory(140002))

            Dim notification As New IDocSyncNotificationEntity With {.CustomerId = 140001, .NotificationDate = _since, .Message = "sent"}
            ' The first save inserts and returns a positive id. Saving the same entity again must
            ' update that row and return the same id, which the lookup below confirms.
            Dim id As Long = _processor.SaveIDocSyncNotification(notification)
            Assert.True(id > 0)
            notification.Message = "read"
            Assert.Equal(id, CLng(_processor.SaveIDocSyncNotification(notification)))
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.Equal("read", context.Set(Of IDocSyncNotificationEntity)().Find(id).Message)
            End Using
        End Sub

        <Fact>
        Public Sub ExportWritesDocumentsImagesAndReferenceFilesThenStoresTheSyncTime()
            Dim department As New DocuProCommon.POCO.Department With {.Name = "Recorder 140"}
            Dim deed As New InstrumentEntity With {.Name = "Deed 140", .Code = "D140", .ExportToiDoc = True}
            Dim hidden As New InstrumentEntity With {.Name = "Hidden 140", .ExportToiDoc = False}
            Dim trs As New TownshipRangeSectionEntity With {.Township = "7", .TownshipDirection = "N", .Range = "12", .RangeDirection = "W", .Section = "3"}
            _db.Insert(department, deed, hidden, trs)
            Dim doc = AddDocument("E140-1", "e1.tif")
            ' Removed inside the window; it is expected in removals.xml rather than as a document
            ' file.
            Dim removed As New DocumentEntity With {.DocumentNumber = "E140-GONE", .DateRemoved = _since.AddDays(2)}
            _db.Insert(removed, New DocumentInstrumentEntity With {.DocumentId = doc.DocumentId, .InstrumentId = deed.InstrumentId, .IsPrimary = True},
                       New GovernmentLotEntity With {.TownshipRangeSectionID = trs.TownshipRangeSectionID, .Name = "Lot " & _tag})
            Using context As New DocuProDB(_db.ConnectionString)
                context.Documents.Find(doc.DocumentId).DepartmentId = department.DepartmentId
                context.SaveChanges()
            End Using
            ' Worked case for the government lot: max_twp_digits 3 pads township "7" to "007". The
            ' non-numeric max_rge_digits leaves range "12" unpadded. The prefix/suffix options
            ' then give "T007N" and "R12W", and section "3" is unchanged. The iDoc_dates XML is
            ' copied into stats.xml.
            SetOption("iDoc_dates", "<dates first=""1/1/1900"" />") : SetOption("max_twp_digits", "3") : SetOption("max_rge_digits", "x")
            SetOption("use_trs_prefix", "yes") : SetOption("use_trs_suffix", "yes")
            Dim criteria = NewCriteria()
            ' Seeds the subset's last-sync option with a marker value, so the final assertion
            ' proves the export overwrote it with its own sync time.
            SetOption($"last_{criteria.SubsetToExport}_sync", "never")

            Dim result = Export(criteria)

            Assert.Empty(result.Errors)
            Assert.Equal(1, result.ExportedDocumentCount)
            Dim xml = XElement.Load(OutFile("E140-1.xml"))
            Assert.Equal({"E140-1", "Recorder 140", "Deed 140", "e1.tif"}, {xml.<Number>.Value, xml.<Department>.Value, xml.<Instrument>.Value, xml...<Filename>.Value})
            Assert.True(File.Exists(OutFile("e1.tif")))
            Dim stats = XElement.Load(OutFile("stats.xml"))
            Assert.NotNull(stats.@ExportDateTime)
            Assert.Equal("1/1/1900", stats.<dates>.@first)
            Dim instruments = XElement.Load(OutFile("instruments.xml")).<Instrument>.<Name>.Select(Function(e) e.Value)
            Assert.Contains("Deed 140", instruments)
            Assert.DoesNotContain("Hidden 140", instruments)
            Dim lot = XElement.Load(OutFile("gov_lots.xml")).<GovernmentLot>.Single(Function(e) e.<Name>.Value = "Lot " & _tag)
            Assert.Equal({"T007N", "R12W", "3"}, {lot.<Township>.Value, lot.<Range>.Value, lot.<Section>.Value})
            Assert.Equal("E140-GONE", XElement.Load(OutFile("removals.xml")).<Removal>.<Number>.Single().Value)
            Assert.Equal(result.LastSyncTime, GetOption($"last_{criteria.SubsetToExport}_sync"))
            ' Skips the last SyncLog line; the completion message is the one before it.
            Assert.EndsWith("Export completed - exported 1 documents.", LogLines("SyncLog.txt").Reverse().Skip(1).First())
        End Sub

        <Fact>
        Public Sub ImagesAreCopiedWhenChangedSinceTheLastSyncOrWithTheArchiveFilter()
            Dim doc = AddDocument("I140-1", "new.tif")
            ' Changed a day before the sync time, so only the Archive filter copies it.
            AddImage(doc, "old.tif", _since.AddDays(-1), 1000)
            ' Row with no file on disk and no LastModified; the exports must still finish without
            ' errors.
            _db.Insert(New ImageEntity With {.DocumentId = doc.DocumentId, .RelativePath = "b140", .Filename = "missing.tif"})
            Dim criteria = NewCriteria()

            Assert.Empty(Export(criteria).Errors)
            ' Only the document XML and the one image changed since the sync are copied; old.tif
            ' is skipped.
            Assert.Equal({"I140-1.xml", "new.tif"}, Directory.GetFiles(OutFile("")).Select(AddressOf Path.GetFileName).Where(Function(f) f.Contains("140") OrElse f.EndsWith(".tif")).OrderBy(Function(f) f))

            criteria.FilterOption = iDocExportFilterOptions.Archive
            Assert.Empty(Export(criteria).Errors)
            Assert.True(File.Exists(OutFile("old.tif")) AndAlso File.Exists(OutFile("new.tif")))

            ' With local export off, new.tif is no longer in the output folder after the export.
            criteria.LocalExport = False
            Assert.Empty(Export(criteria).Errors)
            Assert.False(File.Exists(OutFile("new.tif")))
        End Sub

        <Fact>
        Public Sub DocumentsAreExportedInBatchesOfAThousand()
            ' 1001 documents, one more than a thousand, so the last one, B140-1001, only appears
            ' if a second batch is exported.
            _db.Insert(Enumerable.Range(1, 1001).Select(Function(i) New DocumentEntity With {.DocumentNumber = $"B140-{i}", .DateRecorded = _since.AddDays(1)}).ToArray())
            Dim result = Export(NewCriteria())
            Assert.Empty(result.Errors)
            Assert.Equal(1001, result.ExportedDocumentCount)
            Assert.True(File.Exists(OutFile("B140-1001.xml")))
        End Sub

        <Theory>
        <InlineData(FTPTransferMode.FTP)>
        <InlineData(FTPTransferMode.SFTP)>
        Public Sub TheExportIsZippedInPiecesAndUploaded(mode As FTPTransferMode)
            AddDocument("U140-1", "big.tif")
            ' 1,200,000 random bytes are too large for one archive segment of size 1, so the zip
            ' splits into exactly two pieces (.z01, then .zip).
            AddImage(AddDocument("U140-2"), "big2.tif", _since.AddDays(1), 1200000)
            Dim criteria = NewCriteria()
            criteria.FTPExport = True
            criteria.FTPTransferMode = mode
            criteria.ArchiveSegmentSize = 1
            Try
                Dim result = Export(criteria)

                Assert.Empty(result.Errors)
                ' Sorted by name, "z01" comes before "zip", so pieces(0) is the first segment and
                ' pieces(1) the final .zip.
                Dim pieces = Directory.GetFiles(OutFile("")).Select(AddressOf Path.GetFileName).OrderBy(Function(f) f).ToArray()
                Assert.Equal({".z01", ".zip"}, pieces.Select(AddressOf Path.GetExtension))
                Assert.StartsWith($"{criteria.SubsetToExport}Export_", pieces(0))
                For Each piece In pieces
                    ' Each uploaded piece must match its local copy byte for byte.
                    Assert.Equal(File.ReadAllBytes(OutFile(piece)), File.ReadAllBytes(Path.Combine(UploadFolder, piece)))
                Next
                ' Opens the final .zip piece, through which DotNetZip reads the whole split
                ' archive.
                Using zip = ZipFile.Read(Path.Combine(UploadFolder, pieces(1)))
                    For Each name In {"U140-1.xml", "U140-2.xml", "big2.tif", "removals.xml"}
                        Assert.Contains(name, zip.EntryFileNames)
                    Next
                End Using
            Finally
                ' Removes this test's uploads by subset prefix, even when an assertion failed.
                For Each uploaded In Directory.GetFiles(UploadFolder, criteria.SubsetToExport & "*")
                    File.Delete(uploaded)
                Next
            End Try
        End Sub

        <Fact>
        Public Sub UploadProblemsAreReportedAndLeaveTheLastSyncAlone()
            AddDocument("F140-1")
            Dim criteria = NewCriteria()
            SetOption($"last_{criteria.SubsetToExport}_sync", "before")
            criteria.FTPExport = True
            criteria.FTPHost = " "
            criteria.FTPUsername = Nothing
            criteria.FTPPassword = ""
            criteria.FTPPort = 0
            ' Drops whatever precedes the first ": " so only the message text is compared.
            Dim messages = Export(criteria).Errors.Select(Function(e) e.Substring(e.IndexOf(": ") + 2))
            ' A blank host, missing username, empty password and port 0 each yield their own
            ' error, in this order.
            Assert.Equal({"Host", "username", "password", "Port"}.Select(Function(s) $"Unable to transmit files: FTP {s} is not set."), messages)

            criteria = NewCriteria()
            criteria.FTPExport = True
            ' With a wrong password the transfer fails, so the error names the export archive
            ' being uploaded.
            criteria.FTPPassword = "wrong"
            Dim failed = Export(criteria)
            Assert.Contains(failed.Errors, Function(e) e.Contains($"Upload of {criteria.SubsetToExport}Export_") AndAlso e.Contains("failed"))
            ' A failed upload must leave the seeded last-sync value untouched.
            Assert.Equal("before", GetOption($"last_{criteria.SubsetToExport}_sync"))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each setting In _previousOptions
                Call New OptionsDal(_db.ConnectionString).SetOption(New OptionCriteria(setting.Key) With {.OptionValue = setting.Value})
            Next
            ' Restores options first, then removes the work folder with everything the export
            ' wrote.
            If Directory.Exists(_work) Then Directory.Delete(_work, True)
        End Sub
    End Class

    <Collection("Database")>
    Public Class iDocExportProcessorTests
        Inherits iDocExportTestsBase

        Public Sub New(db As DatabaseFixture)
            MyBase.New(db, New iDocExportProcessor(db.ConnectionString))
        End Sub

        <Fact>
        Public Sub TheDebugLogIsWrittenOnlyInDebugMode()
            ' A separately built, strongly typed instance; WriteToDebugLog is called directly on
            ' it.
            Dim processor As New iDocExportProcessor(_db.ConnectionString)
            ' The sync time's ticks make the message unique to this test instance, so lines left
            ' in the shared log by earlier runs cannot match.
            processor.WriteToDebugLog("iDoc 140 quiet " & _since.Ticks, False)
            processor.WriteToDebugLog("iDoc 140 loud " & _since.Ticks, True)
            Dim log = File.ReadAllText(Path.Combine(LogFolder, "DebugLog.txt"))
            Assert.DoesNotContain("iDoc 140 quiet " & _since.Ticks, log)
            Assert.Contains(": iDoc 140 loud " & _since.Ticks, log)

            ' A debug log that cannot be written (here a folder stands in its place) does not stop an export.
            Dim logFile = Path.Combine(LogFolder, "DebugLog.txt")
            File.Delete(logFile)
            Directory.CreateDirectory(logFile)
            Try
                Dim criteria = NewCriteria()
                criteria.DebugMode = True
                AddDocument("S140-D")
                Assert.Empty(processor.DoExport(criteria).Errors)
                Assert.True(File.Exists(OutFile("S140-D.xml")))
            Finally
                Directory.Delete(logFile)
            End Try
        End Sub

        <Fact>
        Public Sub TheDocumentsToExportFollowTheFilterAndTheLastSync()
            Dim recorded = AddDocument("S140-1")
            Dim imageChanged As New DocumentEntity With {.DocumentNumber = "S140-2", .Validated = True}
            Dim changed As New DocumentEntity With {.DocumentNumber = "S140-3", .LastModified = _since, .Validated = True}
            Dim unchanged As New DocumentEntity With {.DocumentNumber = "S140-4", .DateRecorded = _since.AddDays(-1), .Validated = True}
            Dim removed As New DocumentEntity With {.DocumentNumber = "S140-5", .DateRecorded = _since.AddDays(1), .DateRemoved = _since}
            _db.Insert(imageChanged, changed, unchanged, removed)
            AddImage(imageChanged, "s2.tif", _since.AddHours(1), 10)
            Dim dal As New iDocExportDal(_db.ConnectionString)
            Dim criteria = NewCriteria()

            ' Included are the new recording, the document whose image changed after the sync, and
            ' one whose LastModified equals the sync time exactly. Excluded are the one recorded
            ' before it and the removed one. Assert.Equal compares in order, matching the order
            ' the rows were inserted.
            Assert.Equal({recorded.DocumentId, imageChanged.DocumentId, changed.DocumentId}, dal.GetNewAndChangedDocumentIdsForiDocExport(criteria))
            criteria.FilterOption = iDocExportFilterOptions.Validated
            ' The Validated filter drops S140-1, the only one of the three not marked validated.
            Assert.Equal({imageChanged.DocumentId, changed.DocumentId}, dal.GetNewAndChangedDocumentIdsForiDocExport(criteria))
            ' A full export ignores the sync time, so the unchanged document is included, but
            ' removed documents are still left out.
            criteria.FilterOption = iDocExportFilterOptions.FullExport
            Dim all = dal.GetNewAndChangedDocumentIdsForiDocExport(criteria)
            Assert.Contains(unchanged.DocumentId, all)
            Assert.DoesNotContain(removed.DocumentId, all)
        End Sub
    End Class
End Namespace
