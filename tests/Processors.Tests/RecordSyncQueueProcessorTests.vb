Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProDataAccess

Namespace Processors.Tests
    <Collection("Database")>
    Public Class RecordSyncQueueProcessorTests
        Private ReadOnly _db As DatabaseFixture

        ''' <summary>
        ''' xUnit supplies the one DatabaseFixture instance shared by every class in the "Database"
        ''' collection, and tests in that collection do not run in parallel with each other.
        ''' </summary>
        Public Sub New(db As DatabaseFixture)
            _db = db
        End Sub

        ''' <summary>
        ''' Runs the test on a migrated database of its own (the queues take every changed row of a database), with
        ''' resource_path pointing at a new folder.
        ''' </summary>
        Private Sub _WithOwnDatabase(test As Action(Of String, String))
            ' A GUID in "N" format gives each run its own folder name, so runs never see image
            ' files left by another run.
            Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Try
                _db.WithOwnDatabase(
                    Sub(connectionString)
                        ' resource_path is set before the test body runs because image payloads
                        ' read their bytes from "Images" below this folder, as the files written
                        ' by the image tests show.
                        Call New UtilitiesProcessor(connectionString).SetOption(New OptionCriteria("resource_path") With {.OptionValue = folder})
                        test(connectionString, folder)
                    End Sub)
            Finally
                ' Runs even when the test throws; the existence check covers tests that never
                ' create the folder.
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub ChangedAndRemovedDocumentsAreQueuedAndSentAsPayloads()
            _WithOwnDatabase(
                Sub(connectionString, folder)
                    ' The cut-off is one day back, so anything changed "now" falls after it and
                    ' anything dated before it stays out of the queue.
                    Dim lastSync = Date.Now.AddDays(-1)
                    Dim deed As New DocumentEntity With {.DocumentNumber = "Q-1", .LastModified = Date.Now}
                    Dim gone As New DocumentEntity With {.DocumentNumber = "Q-2", .DateRemoved = Date.Now}
                    _db.InsertInto(connectionString, deed, gone)
                    Dim newPage As New ImageEntity With {.DocumentId = deed.DocumentId, .PageNumber = 1, .RelativePath = "2024", .Filename = "q1.tif", .LastModified = Date.Now}
                    ' This page is dated four days back, before the last sync, so it is not
                    ' queued; the single image payload asserted below depends on that.
                    Dim oldPage As New ImageEntity With {.DocumentId = deed.DocumentId, .PageNumber = 2, .RelativePath = "2024", .Filename = "q2.tif", .LastModified = lastSync.AddDays(-3)}
                    _db.InsertInto(connectionString, newPage, oldPage)
                    Directory.CreateDirectory(Path.Combine(folder, "Images", "2024"))
                    ' Only q1.tif exists on disk, and its three bytes become the expected Base64
                    ' string.
                    File.WriteAllBytes(Path.Combine(folder, "Images", "2024", "q1.tif"), {1, 2, 3})

                    Dim processor As New RecordSyncQueueProcessor(connectionString)
                    processor.PopulateRecordSyncQueue(New iDocExportCriteria With {.LastSyncDateTime = lastSync})
                    ' A second processor instance reads the queue, so the rows written by
                    ' PopulateRecordSyncQueue live in the database and not in the processor
                    ' object.
                    Dim payloads = New RecordSyncQueueProcessor(connectionString).GetRecordSyncQueueProcessArgs("CK1", False)

                    ' Each entry is TypeID/ActionID and number: the changed deed is 1/2, the
                    ' removed deed is 1/3, and the new page is 2/2. Sorting the strings makes the
                    ' check independent of payload order.
                    Assert.Equal({"1/2 Q-1", "1/3 Q-2", "2/2 Q-1"}, payloads.Select(Function(p) $"{p.SyncQueueRecord.TypeID}/{p.SyncQueueRecord.ActionID} {p.SyncQueueRecord.DocumentNumber}").OrderBy(Function(t) t))
                    Dim image = payloads.Single(Function(p) p.ImageArgs IsNot Nothing).ImageArgs
                    ' The county key passed to GetRecordSyncQueueProcessArgs is copied onto the
                    ' image payload together with the document number and the file's Base64
                    ' content.
                    Assert.Equal({"CK1", "Q-1", Convert.ToBase64String({1, 2, 3})}, {image.CountyKey, image.DocumentNumber, image.ImageAsBase64String})
                    Assert.Equal("Q-1", payloads.Single(Function(p) p.DocumentArgs IsNot Nothing AndAlso p.SyncQueueRecord.ActionID = 2).DocumentArgs.Document.Number)
                    ' The removal payload still identifies the removed row by its DocumentId.
                    Assert.Equal(gone.DocumentId, payloads.Single(Function(p) p.SyncQueueRecord.ActionID = 3).DocumentArgs.Document.DocumentId)
                End Sub)
        End Sub

        <Fact>
        Public Sub AFirstSyncQueuesTheDocumentsAndTheRemovals()
            _WithOwnDatabase(
                Sub(connectionString, folder)
                    _db.InsertInto(connectionString, New DocumentEntity With {.DocumentNumber = "F-1", .LastModified = Date.Now},
                                   New DocumentEntity With {.DocumentNumber = "F-2", .DateRemoved = Date.Now})
                    Dim processor As New RecordSyncQueueProcessor(connectionString)
                    ' Criteria with no LastSyncDateTime act as a first sync: every changed
                    ' document and every removal is queued.
                    processor.PopulateRecordSyncQueue(New iDocExportCriteria())
                    Assert.Equal({"1/2 F-1", "1/3 F-2"}, processor.GetRecordSyncQueueProcessArgs("CK1", False).
                        Select(Function(p) $"{p.SyncQueueRecord.TypeID}/{p.SyncQueueRecord.ActionID} {p.SyncQueueRecord.DocumentNumber}").OrderBy(Function(t) t))
                End Sub)
        End Sub

        <Fact>
        Public Sub TheNewestRemovalWinsAndSettlesEveryRowOfItsItem()
            _WithOwnDatabase(
                Sub(connectionString, folder)
                    Dim processor As New RecordSyncQueueProcessor(connectionString)
                    ' Three queue rows for the same item: change, removal, change. They collapse
                    ' into a single payload that carries the removal and all three row ids.
                    For Each action In {2, 3, 2}
                        ' No document 155001 is inserted, so the number Q-9 on the payload can
                        ' only come from the queue row itself.
                        processor.AddQueueRecord(New AddSyncQueueRecordArgs With {.QueueRecord = New RecordSyncQueueEntity With {
                            .DocumentID = 155001, .DocumentNumber = "Q-9", .TypeID = 1, .ActionID = action, .ProcessID = 1}})
                    Next
                    Dim payload = processor.GetRecordSyncQueueProcessArgs("CK1", False).Single()
                    Assert.Equal(3, payload.SyncQueueRecord.ActionID)
                    Assert.Equal(3, payload.SyncQueueIdsForItem.Count)
                    Assert.Equal("Q-9", payload.DocumentArgs.Document.Number)

                    ' After one row is marked checked with a message, it is no longer offered, and
                    ' the payload keeps the other two ids.
                    processor.MarkDocumentSyncQueueItemAsChecked(payload.SyncQueueRecord, payload.SyncQueueIdsForItem.Take(1).ToList(), "sent")
                    Assert.Equal(2, processor.GetRecordSyncQueueProcessArgs("CK1", False).Single().SyncQueueIdsForItem.Count)
                    ' RemoveDocumentSyncQueueRecords and DeleteQueueRecord each drop one more row.
                    ' After that nothing is pending, and only the checked row remains in the
                    ' table, still holding its message.
                    processor.RemoveDocumentSyncQueueRecords(payload.SyncQueueIdsForItem.Skip(1).Take(1).ToList())
                    processor.DeleteQueueRecord(New RecordSyncQueueEntity With {.RecordSyncID = payload.SyncQueueIdsForItem.Last()})
                    Assert.Empty(processor.GetRecordSyncQueueProcessArgs("CK1", False))
                    Using context As New DocuProDB(connectionString)
                        Assert.Equal("sent", context.Set(Of RecordSyncQueueEntity)().Single().Message)
                    End Using
                End Sub)
        End Sub

        <Fact>
        Public Sub ChangedListingsAreQueuedAndSentWithTheirImages()
            _WithOwnDatabase(
                Sub(connectionString, folder)
                    ' The parent was last changed nine days ago, before the cut-off, so only the
                    ' book and its page are queued.
                    Dim parent As New HistoricalIndexListingEntity With {.Name = "Deeds", .LastModified = Date.Now.AddDays(-9)}
                    _db.InsertInto(connectionString, parent)
                    Dim book As New HistoricalIndexListingEntity With {.Name = "Book 1", .ParentId = parent.HistoricalIndexListingId, .LastModified = Date.Now}
                    _db.InsertInto(connectionString, book)
                    _db.InsertInto(connectionString, New HistoricalIndexImageEntity With {.HistoricalIndexListingId = book.HistoricalIndexListingId, .PageNumber = 1,
                        .RelativePath = "HI", .FileName = "p1.tif", .LastModified = Date.Now})
                    Directory.CreateDirectory(Path.Combine(folder, "Images", "HI"))
                    File.WriteAllBytes(Path.Combine(folder, "Images", "HI", "p1.tif"), {9})

                    Dim processor As New RecordSyncQueueProcessor(connectionString)
                    processor.PopulateHistoricalIndexSyncQueue(New iDocExportCriteria With {.LastSyncDateTime = Date.Now.AddDays(-1)})
                    Dim payloads = processor.GetHistoricalIndexSyncQueueProcessArgs("CK2", False)
                    ' TypeID 3 is the listing and 4 is its image, one payload each.
                    Assert.Equal({3, 4}, payloads.Select(Function(p) p.SyncQueueRecord.TypeID).OrderBy(Function(t) t))
                    Assert.Equal("Book 1", payloads.Single(Function(p) p.ListingArgs IsNot Nothing).ListingArgs.HistoricalIndex.Name)
                    Dim image = payloads.Single(Function(p) p.ImageArgs IsNot Nothing).ImageArgs
                    ' The image payload names its own listing ("Book 1") and carries that
                    ' listing's parent id, here the Deeds row.
                    Assert.Equal({"Book 1", parent.HistoricalIndexListingId.ToString(), Convert.ToBase64String({9})}, {image.ListingName, image.ListingParentId.ToString(), image.ImageAsBase64String})

                    ' Removing every id of every payload leaves the historical-index queue empty.
                    processor.RemoveHistoricalIndexSyncQueueRecords(payloads.SelectMany(Function(p) p.SyncQueueIdsForItem).ToList())
                    Assert.Empty(processor.GetHistoricalIndexSyncQueueProcessArgs("CK2", False))
                End Sub)
        End Sub

        <Fact>
        Public Sub AnImageOfATopLevelListingIsSentWithParentZero()
            _WithOwnDatabase(
                Sub(connectionString, folder)
                    Dim plats As New HistoricalIndexListingEntity With {.Name = "Plats", .LastModified = Date.Now}
                    _db.InsertInto(connectionString, plats)
                    _db.InsertInto(connectionString, New HistoricalIndexImageEntity With {.HistoricalIndexListingId = plats.HistoricalIndexListingId, .PageNumber = 1,
                        .RelativePath = "HI", .FileName = "p1.tif", .LastModified = Date.Now})
                    Dim processor As New RecordSyncQueueProcessor(connectionString)
                    processor.PopulateHistoricalIndexSyncQueue(New iDocExportCriteria With {.LastSyncDateTime = Date.Now.AddDays(-1)})
                    Dim image = processor.GetHistoricalIndexSyncQueueProcessArgs("CK2", False).Single(Function(p) p.ImageArgs IsNot Nothing).ImageArgs
                    ' A listing with no ParentId sends 0 as the parent of its image.
                    Assert.Equal(("Plats", 0), (image.ListingName, image.ListingParentId))
                End Sub)
        End Sub

        <Fact>
        Public Sub ARemovedListingImageGetsEmptyImageArgsAndAMissingListingItsId()
            _WithOwnDatabase(
                Sub(connectionString, folder)
                    ' Queue rows are inserted directly for ids that have no listing or image rows.
                    ' Both are removals (ActionID 3): one for an image (type 4) and one for a
                    ' listing (type 3).
                    _db.InsertInto(connectionString, New HistoricalIndexRecordSyncQueueEntity With {
                        .HistoricalIndexListingID = 155101, .HistoricalIndexImageID = 155102, .TypeID = 4, .ActionID = 3, .DateTimeStamp = Date.Now},
                        New HistoricalIndexRecordSyncQueueEntity With {.HistoricalIndexListingID = 155103, .TypeID = 3, .ActionID = 3, .DateTimeStamp = Date.Now})
                    Dim payloads = New RecordSyncQueueProcessor(connectionString).GetHistoricalIndexSyncQueueProcessArgs("CK2", False)
                    Dim payload = payloads.Single(Function(p) p.SyncQueueRecord.TypeID = 4)
                    Assert.NotNull(payload.ImageArgs)
                    ' The image removal still gets an ImageArgs object, but with no image in it.
                    Assert.Null(payload.ImageArgs.Image)
                    ' The removed listing's row is gone: the removal carries its id alone.
                    Assert.Equal(155103, payloads.Single(Function(p) p.SyncQueueRecord.TypeID = 3).ListingArgs.HistoricalIndex.DocumentProListingId)
                End Sub)
        End Sub

        <Fact>
        Public Sub NetworkTimeAndEventLog()
            ' This test uses the shared database, because neither call touches the sync queues.
            Dim processor As New RecordSyncQueueProcessor(_db.ConnectionString)
            ' The processor's current time must lie within a minute of the local clock.
            Assert.InRange(processor.CurrentDateTime, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
            ' The test passes as long as writing the entry does not throw.
            processor.WriteEventLog("sync check", EventLogEntryType.Information, True)
        End Sub
    End Class
End Namespace
