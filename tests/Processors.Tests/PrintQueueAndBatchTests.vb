Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Events
Imports DocuProCommon.POCO
Imports DocuProDataAccess

Namespace Processors.Tests
    ''' <summary>
    ''' Shares the "Database" collection and its single database with the other processor tests, so
    ''' these never run alongside them.
    ''' </summary>
    <Collection("Database")>
    Public Class PrintQueueProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As PrintQueueProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New PrintQueueProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Each page count becomes one document. Its fee amount starts at -1 so a test can tell
        ''' which documents the processor priced: an unpriced job leaves -1 in place.
        ''' </summary>
        Private Function _Job(instrumentId As Integer, certified As Boolean, ParamArray pages As Integer()) As CalculatePublicPrintingFeeArgs
            Return New CalculatePublicPrintingFeeArgs With {.PublicPrintingInstrumentId = instrumentId, .Certified = certified,
                .DocumentsToPrint = pages.Select(Function(p) New PublicPrintingDocument With {.PagesToPrintCount = p, .PublicPrintingFeeAmount = -1D}).ToList()}
        End Function

        <Fact>
        Public Sub PublicPrintingFeesFollowTheFormulas()
            ' Worked example: a certified document of 3 pages costs 3 * 0.333 = 0.999 plus 2 =
            ' 2.999, and a 1-page one 2.333. The blank "Unused" formula adds nothing to either
            ' amount.
            Dim fees As New FeeStructure With {.Name = "Copies", .IsActive = True, .FeeItems = New List(Of FeeItem) From {
                New FeeItem With {.Name = "Pages", .Formula = "[pages] * 0.333"}, New FeeItem With {.Name = "Certification", .Formula = "[certified] * 2 + [desc]0"},
                New FeeItem With {.Name = "Unused", .Formula = " "}}}
            _db.Insert(fees)
            ' The department ties instrument 80001 to this fee structure. SaveDepartment fills in
            ' DepartmentId, which each job then carries.
            Dim department As New Department With {.Name = "Public printing 8",
                .Instruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.InstrumentId = 80001, .FeeStructureId = fees.FeeStructureId}}}
            Call New DepartmentProcessor(_db.ConnectionString).SaveDepartment(department, False)

            Dim certified = _Job(80001, True, 3, 1)
            certified.PublicPrintingDepartmentId = department.DepartmentId
            ' Per-document amounts stay at three places, but the total is rounded to cents: 2.999
            ' + 2.333 = 5.332 becomes 5.33.
            Assert.Equal(5.33D, _processor.CalculatePublicPrintingFeesForPrintJob(certified))
            Assert.Equal({2.999D, 2.333D}, certified.DocumentsToPrint.Select(Function(d) d.PublicPrintingFeeAmount))

            Dim plain = _Job(80001, False, 3)
            plain.PublicPrintingDepartmentId = department.DepartmentId
            ' Uncertified, the certification item adds 0, so 0.999 rounds to a total of 1.00.
            Assert.Equal(1.0D, _processor.CalculatePublicPrintingFeesForPrintJob(plain))

            Dim unpriced = _Job(80002, True, 3)
            unpriced.PublicPrintingDepartmentId = department.DepartmentId
            ' Instrument 80002 has no fee structure in the department, so the total is 0 and the
            ' document keeps its -1.
            Assert.Equal(0D, _processor.CalculatePublicPrintingFeesForPrintJob(unpriced))
            Assert.Equal(-1D, unpriced.DocumentsToPrint.Single().PublicPrintingFeeAmount)
        End Sub

        <Fact>
        Public Sub PrintQueuesAreKeptWithTheirItems()
            ' With no open queue for this user and workstation, an empty entity with id 0 comes
            ' back instead of Nothing. The caller fills it in and saves it.
            Dim queue = _processor.GetOpenPrintQueueEntity(80010, "WS8")
            Assert.Equal(0L, queue.PrintQueueID)
            queue.UserId = 80010
            queue.Workstation = "WS8"
            queue.CreatedDate = Date.Now
            _processor.SavePrintQueueEntity(queue)
            Assert.Equal(queue.PrintQueueID, _processor.GetOpenPrintQueueEntity(80010, "WS8").PrintQueueID)

            ' Items can be added through either the entity or the plain PrintQueueItem; both land
            ' in the same queue.
            _processor.UpdatePrintQueueItemEntity(New PrintQueueItemEntity With {.PrintQueueID = queue.PrintQueueID, .DocumentId = 80020, .PageCount = 2, .Fee = 1.5D})
            _processor.UpdatePrintQueueItem(New PrintQueueItem With {.PrintQueueID = queue.PrintQueueID, .DocumentId = 80021, .PageCount = 1, .Fee = 0.75D})
            ' The total is 1.5 + 0.75 = 2.25.
            Assert.Equal(2.25D, _processor.GetPrintQueueTotal(queue.PrintQueueID))
            Dim first = _processor.GetPrintQueueItemsRelatedToDocument(80020).Single()
            first.Fee = 2D
            ' An item that already has an id is updated, not added again: the count stays 2 and
            ' the total becomes 2 + 0.75 = 2.75.
            _processor.UpdatePrintQueueItemEntity(first)
            Dim listed = _processor.GetPrintQueues(New PrintQueueCriteria With {.UserId = 80010, .OpenOnly = True}).Single()
            ' ItemCount is converted to Decimal so the count and the total can be compared in one
            ' array.
            Assert.Equal({2L, 2.75D}, {CDec(listed.ItemCount), listed.Total})

            listed.IsPrinted = True
            _processor.UpdatePrintQueue(listed)
            ' A printed queue no longer counts as open, so lookup again yields a new entity with
            ' id 0.
            Assert.Equal(0L, _processor.GetOpenPrintQueueEntity(80010, "WS8").PrintQueueID)
            ' GetPrintQueue still finds a printed queue by its id.
            Assert.True(_processor.GetPrintQueue(queue.PrintQueueID).IsPrinted)

            ' Items can be removed either by passing the item or by its id.
            _processor.DeletePrintQueueItem(first)
            _processor.DeletePrintQueueItemById(_processor.GetPrintQueueItemsRelatedToDocument(80021).Single().PrintQueueItemID)
            Assert.Empty(_processor.GetPrintQueueItems(queue.PrintQueueID))
            _processor.DeletePrintQueue(queue.PrintQueueID)
            Assert.Null(_processor.GetPrintQueue(queue.PrintQueueID))
        End Sub

        <Fact>
        Public Sub ReceiptItemReturnToAddress()
            Dim processor As New ReceiptItemReturnToProcessor(_db.ConnectionString)
            Dim address As New ReceiptItemReturnToEntity With {.ReceiptItemId = 80030, .Name = "Title Co", .City = "Springfield"}
            ' Adding returns the new row's id, which is greater than zero.
            Assert.True(processor.AddReceiptItemReturnTo(address) > 0)
            address.City = "Peoria"
            processor.UpdateReceiptItemReturnTo(address)
            Assert.Equal("Peoria", processor.GetByReceiptItemId(80030).City)
            ' Deletion and lookup are keyed by the receipt item id, not by the address row's own
            ' id.
            processor.DeleteReceiptItemReturnTo(80030)
            Assert.Null(processor.GetByReceiptItemId(80030))
        End Sub
    End Class

    <Collection("Database")>
    Public Class ReturnAndValidationBatchesProcessorTests
        Private ReadOnly _db As DatabaseFixture

        Public Sub New(db As DatabaseFixture)
            _db = db
        End Sub

        ''' <summary>
        ''' Builds two documents on primary instrument 80040: one returned on 5 Mar 2024 and one
        ''' validated on 5 Mar 2024. It then saves a batch whose Return entry remembers an original
        ''' return date of 9 Jan 2024 and whose Validate entry has no original date. Random
        ''' five-character suffixes keep document numbers distinct in the shared database, and the
        ''' type strings can be passed in another case.
        ''' </summary>
        Private Function _Batch(ByRef returned As DocumentEntity, ByRef validated As DocumentEntity, Optional returnType As String = "Return", Optional validateType As String = "Validate") As ReturnValidationBatchEntity
            returned = New DocumentEntity With {.DocumentNumber = "2024-" & Guid.NewGuid().ToString("N").Substring(0, 5), .DateRecorded = New Date(2024, 2, 1), .DateReturned = New Date(2024, 3, 5)}
            validated = New DocumentEntity With {.DocumentNumber = "2024-" & Guid.NewGuid().ToString("N").Substring(0, 5), .ValidatedDate = New Date(2024, 3, 5)}
            _db.Insert(returned, validated)
            _db.Insert(New DocumentInstrumentEntity With {.DocumentId = returned.DocumentId, .InstrumentId = 80040, .IsPrimary = True, .Book = "12", .Page = "34", .VolCert = "V1"},
                       New DocumentInstrumentEntity With {.DocumentId = validated.DocumentId, .InstrumentId = 80040, .IsPrimary = True})
            Dim batch As New ReturnValidationBatchEntity With {.BatchDate = Date.Today, .Description = "Batch " & returned.DocumentNumber,
                .NewReturnDate = New Date(2024, 3, 5), .NewValidationDate = New Date(2024, 3, 6), .BatchDocuments = New List(Of ReturnValidationBatchDocumentEntity) From {
                    New ReturnValidationBatchDocumentEntity With {.DocumentId = returned.DocumentId, .Type = returnType, .OriginalReturnDate = New Date(2024, 1, 9)},
                    New ReturnValidationBatchDocumentEntity With {.DocumentId = validated.DocumentId, .Type = validateType}}}
            Call New ReturnAndValidationBatchesProcessor(_db.ConnectionString).SaveBatchEntity(batch)
            Return batch
        End Function

        ''' <summary>
        ''' Reads entry types straight from the database context, not through the processor, to show
        ''' which batch documents remain.
        ''' </summary>
        Private Function _BatchDocumentTypes(batchId As Integer) As List(Of String)
            Using context As New DocuProDB(_db.ConnectionString)
                Return context.Set(Of ReturnValidationBatchDocumentEntity)().Where(Function(d) d.BatchId = batchId).Select(Function(d) d.Type).ToList()
            End Using
        End Function

        <Fact>
        Public Sub BatchIsListedAndPreviewed()
            Dim returned As DocumentEntity = Nothing, validated As DocumentEntity = Nothing
            Dim batch = _Batch(returned, validated)
            Dim processor As New ReturnAndValidationBatchesProcessor(_db.ConnectionString)

            Dim listing = processor.GetBatchListing(New ReturnAndValidationBatchCriteria())
            ' The first listing entry is a "Select Batch" placeholder ahead of the real batches.
            Assert.Equal("Select Batch", listing(0).DisplayText)
            Assert.Contains(listing, Function(b) b.Value = batch.BatchId)
            Assert.Equal(2, processor.GetBatchInformation(batch.BatchId).DocumentCount)

            Dim preview = processor.GetBatchForPreview(New ReturnValidateBatchReversalPreviewArgs With {.BatchId = batch.BatchId})
            ' Each entry's NewDate comes from the batch and is chosen by type: the Return entry
            ' gets NewReturnDate (5 Mar) and the Validate entry gets NewValidationDate (6 Mar).
            Assert.Equal({New Date(2024, 3, 5), New Date(2024, 3, 6)}, preview.Select(Function(p) p.NewDate.Value))
            Assert.Equal({CType(New Date(2024, 1, 9), Date?), Nothing}, preview.Select(Function(p) p.OriginalDate))
            ' The document number is left-padded with zeros to 20 characters.
            Assert.Equal(returned.DocumentNumber.PadLeft(20, "0"c), preview(0).PaddedDocumentNumber)
            ' Volcert, Book and Page come from the returned document's primary instrument.
            Assert.Equal({"V1", "12", "34"}, {preview(0).Volcert, preview(0).Book, preview(0).Page})
        End Sub

        <Fact>
        Public Sub ReversalRestoresDatesLogsAndRemovesTheBatch()
            Dim returned As DocumentEntity = Nothing, validated As DocumentEntity = Nothing
            Dim batch = _Batch(returned, validated)
            Dim progress = 0
            Dim onProgress As Action(Of Integer) = Sub(p) progress += 1
            ' The handler is removed in Finally so it does not stay on the shared aggregator for
            ' other tests.
            DocuProEventAggregator.GetEvent(Of ReverseReturnAndValidateBackgroundWorkerReportedProgress).Subscribe(onProgress)
            Try
                ' Reversing returns only keeps the batch and its validations.
                Dim response = New ReturnAndValidationBatchesProcessor(_db.ConnectionString).ReverseBatch(
                    New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseReturns = True, .UserID = 80050, .Workstation = "WS8"})
                Assert.Equal({1, 0}, {response.ReturnsReversed, response.ValidationsReversed})
                ' A reversed entry is removed from the batch, leaving only the Validate entry.
                Assert.Equal({"Validate"}, _BatchDocumentTypes(batch.BatchId))

                response = New ReturnAndValidationBatchesProcessor(_db.ConnectionString).ReverseBatch(
                    New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseReturns = True, .ReverseValidations = True, .UserID = 80050, .Workstation = "WS8"})
                ' The return entry is already gone, so the second run reverses only the
                ' validation.
                Assert.Equal({0, 1}, {response.ReturnsReversed, response.ValidationsReversed})
                ' Each of the two runs reversed one document and two progress reports were heard.
                Assert.Equal(2, progress)
            Finally
                DocuProEventAggregator.GetEvent(Of ReverseReturnAndValidateBackgroundWorkerReportedProgress).Unsubscribe(onProgress)
            End Try

            Using context As New DocuProDB(_db.ConnectionString)
                ' The returned date goes back to the entry's original 9 Jan 2024.
                Assert.Equal(New Date(2024, 1, 9), context.Documents.Find(returned.DocumentId).DateReturned.Value)
                ' The Validate entry had no original date, so the validated date is cleared.
                Assert.Null(context.Documents.Find(validated.DocumentId).ValidatedDate)
                Assert.Equal(80050L, context.Documents.Find(validated.DocumentId).ModifiedByUserId)
                Dim details = context.EventLogs.Where(Function(e) e.UserId = 80050 AndAlso e.Title = "Modified" AndAlso e.ItemType = 2).Select(Function(e) e.Details).ToList()
                ' The dates are interpolated with Date.ToString under the current culture, so the
                ' expected log text follows the same culture.
                Assert.Contains($"Return reversed through Return & Validation Reversal Tool. Returned date changed from {New Date(2024, 3, 5)} to {New Date(2024, 1, 9)}.", details)
                Assert.Contains($"Validation reversed through Return & Validation Reversal Tool. Validation date changed from {New Date(2024, 3, 5)} to NULL.", details)
                ' Once every entry has been reversed, the batch row itself is deleted.
                Assert.False(context.Set(Of ReturnValidationBatchEntity)().Any(Function(b) b.BatchId = batch.BatchId))
            End Using
        End Sub

        <Fact>
        Public Sub TypesInAnotherCaseArePreviewedAndReversed()
            Dim returned As DocumentEntity = Nothing, validated As DocumentEntity = Nothing
            ' Entry types are compared without regard to case, so "RETURN" and "validate" preview
            ' and reverse like "Return" and "Validate".
            Dim batch = _Batch(returned, validated, "RETURN", "validate")
            Dim processor As New ReturnAndValidationBatchesProcessor(_db.ConnectionString)
            Dim preview = processor.GetBatchForPreview(New ReturnValidateBatchReversalPreviewArgs With {.BatchId = batch.BatchId})
            Assert.Equal({New Date(2024, 3, 5), New Date(2024, 3, 6)}, preview.Select(Function(p) p.NewDate.Value))

            Dim response = processor.ReverseBatch(New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseReturns = True, .ReverseValidations = True, .UserID = 80053, .Workstation = "WS8"})
            Assert.Equal({1, 1}, {response.ReturnsReversed, response.ValidationsReversed})
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.Equal(New Date(2024, 1, 9), context.Documents.Find(returned.DocumentId).DateReturned.Value)
                Assert.Null(context.Documents.Find(validated.DocumentId).ValidatedDate)
            End Using
        End Sub

        <Fact>
        Public Sub CancelMidwayKeepsTheBatch()
            Dim returned As DocumentEntity = Nothing, validated As DocumentEntity = Nothing
            Dim batch = _Batch(returned, validated)

            ' A cancel heard after the processor is made and before its run starts stops that run.
            Dim early As New ReturnAndValidationBatchesProcessor(_db.ConnectionString)
            DocuProEventAggregator.GetEvent(Of ReturnAndValidateReversalBackgroundWorkerCancelled).Publish(True)
            Dim stopped = early.ReverseBatch(New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseReturns = True, .ReverseValidations = True, .UserID = 80051})
            ' A cancel published before the run starts ends it as cancelled with nothing reversed.
            Assert.Equal({True, False}, {stopped.WasCancelled, stopped.ReturnsReversed + stopped.ValidationsReversed > 0})
            Assert.Equal({"Return", "Validate"}, _BatchDocumentTypes(batch.BatchId).OrderBy(Function(t) t))

            Dim processor As New ReturnAndValidationBatchesProcessor(_db.ConnectionString)
            ' The cancel is published on the first progress report. The first document (the
            ' return) is reversed and the validation is not.
            Dim cancel As Action(Of Integer) = Sub(p) DocuProEventAggregator.GetEvent(Of ReturnAndValidateReversalBackgroundWorkerCancelled).Publish(True)
            DocuProEventAggregator.GetEvent(Of ReverseReturnAndValidateBackgroundWorkerReportedProgress).Subscribe(cancel)
            Try
                Dim response = processor.ReverseBatch(New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseReturns = True, .ReverseValidations = True, .UserID = 80051})
                Assert.True(response.WasCancelled)
                Assert.Equal({1, 0}, {response.ReturnsReversed, response.ValidationsReversed})
            Finally
                DocuProEventAggregator.GetEvent(Of ReverseReturnAndValidateBackgroundWorkerReportedProgress).Unsubscribe(cancel)
            End Try
            Assert.Equal({"Validate"}, _BatchDocumentTypes(batch.BatchId))

            ' The cancel ended that run only: the same processor then reverses the rest.
            Dim rest = processor.ReverseBatch(New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseValidations = True, .UserID = 80051})
            Assert.Equal({False, True}, {rest.WasCancelled, rest.ValidationsReversed = 1})
        End Sub

        <Fact>
        Public Sub AStoredBatchIsSavedWithANewDocument()
            Dim returned As DocumentEntity = Nothing, validated As DocumentEntity = Nothing
            Dim batch = _Batch(returned, validated)
            batch.BatchDocuments.Add(New ReturnValidationBatchDocumentEntity With {.DocumentId = returned.DocumentId, .Type = "Validate"})
            Call New ReturnAndValidationBatchesProcessor(_db.ConnectionString).SaveBatchEntity(batch)
            ' Saving a stored batch again adds only the new entry: the original two are not
            ' duplicated, giving three.
            Assert.Equal({"Return", "Validate", "Validate"}, _BatchDocumentTypes(batch.BatchId).OrderBy(Function(t) t))
        End Sub

        <Fact>
        Public Sub AProcessorMadeWithNewReversesInTheConfigFilesDatabase()
            ' The processor built with New takes its connection from the config file, so the
            ' fixture's connection string is written there first.
            _db.PutInConfigFile()
            Dim returned As DocumentEntity = Nothing, validated As DocumentEntity = Nothing
            Dim batch = _Batch(returned, validated)
            Dim response = New ReturnAndValidationBatchesProcessor().ReverseBatch(
                New ReverseBatchArgs With {.BatchId = batch.BatchId, .ReverseReturns = True, .ReverseValidations = True, .UserID = 80052, .Workstation = "WS8"})
            Assert.Equal({1, 1}, {response.ReturnsReversed, response.ValidationsReversed})
            ' Both entries are reversed, leaving no batch documents.
            Assert.Empty(_BatchDocumentTypes(batch.BatchId))
        End Sub
    End Class
End Namespace
