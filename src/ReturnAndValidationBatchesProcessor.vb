' Serves a batch screen with three read paths and one write path over return and validation
' batches. GetBatchListing and GetBatchInformation pass batch data through, and GetBatchForPreview
' joins each batch document with its document record into display rows. ReverseBatch restores each
' document's original return or validation date, detaches it from the batch, logs the change and
' reports progress. ReverseBatch shares the _isCancelling flag with the cancel handler, which sets
' it while the loops read it between documents.
Imports DocuProCommon
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.Events
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess
Imports DocuProDataAccess.DAL

Namespace Processors
''' <summary>
''' Lists, previews and reverses return and validation batches. Each instance listens for the
''' reversal cancel event from construction until ReverseBatch finishes. A cancel heard before or
''' during a run stops that run, and the flag is cleared when the run ends.
''' </summary>
Public Class ReturnAndValidationBatchesProcessor

    ''' <summary>
    ''' Set only by the string constructor; ReverseBatch hands it to the EventLogDal it creates on
    ''' each run, while the two DAL fields below are built once per instance.
    ''' </summary>
    Private ReadOnly _connectionString As String
    Private ReadOnly _returnAndValidationBatchesDal As ReturnAndValidationBatchesDal
    Private ReadOnly _documentDal As DocumentDal
    ''' <summary>
    ''' Raised by _ReversalProcessCancelled and checked before each document in ReverseBatch, so
    ''' documents already handled stay reversed when a cancel arrives mid-loop.
    ''' </summary>
    Private _isCancelling As Boolean

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Public Sub New()
        _returnAndValidationBatchesDal = New ReturnAndValidationBatchesDal()
        _documentDal = New DocumentDal()

        DocuProEventAggregator.GetEvent(Of ReturnAndValidateReversalBackgroundWorkerCancelled).Subscribe(AddressOf _ReversalProcessCancelled)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _returnAndValidationBatchesDal = New ReturnAndValidationBatchesDal(connectionString)
        _documentDal = New DocumentDal(connectionString)

        DocuProEventAggregator.GetEvent(Of ReturnAndValidateReversalBackgroundWorkerCancelled).Subscribe(AddressOf _ReversalProcessCancelled)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBatchForPreview(args As ReturnValidateBatchReversalPreviewArgs) As List(Of ReturnAndValidatePreviewListingEntity)
        ' Read once and shared by every row: the new return and validation dates are batch-wide,
        ' while the original dates come from each document.
        Dim batchInfo As ReturnAndValidationBatchInformation = _returnAndValidationBatchesDal.GetBatchInformation(args.BatchId)
        Dim documents As List(Of ReturnValidationBatchDocumentEntity) = _returnAndValidationBatchesDal.GetBatchDocumentsForPreview(args)
        ' Each row picks its dates by document type, compared without case, so "RETURN" takes
        ' NewReturnDate and OriginalReturnDate, "validate" takes the validation pair, and any
        ' other type gets Nothing for both. Every property makes its own DAL call, and ToList runs
        ' them all before the method returns. The padded number is left-filled with zeros to 20
        ' characters, so "4512" becomes sixteen zeros followed by 4512, and numbers of 20 or more
        ' characters stay as they are.
        Return documents.Select(Function(doc) New ReturnAndValidatePreviewListingEntity With {
                                  .DocumentNumber = _documentDal.GetDocumentNumberForDocumentID(doc.DocumentId),
                                  .PaddedDocumentNumber = _documentDal.GetDocumentNumberForDocumentID(doc.DocumentId).PadLeft(20, "0"c),
                                  .NewDate = If(String.Equals(doc.Type, "Return", StringComparison.OrdinalIgnoreCase),
                                                batchInfo.NewReturnDate,
                                                If(String.Equals(doc.Type, "Validate", StringComparison.OrdinalIgnoreCase),
                                                   batchInfo.NewValidationDate,
                                                   Nothing)),
                                  .OriginalDate = If(String.Equals(doc.Type, "Return", StringComparison.OrdinalIgnoreCase),
                                                     doc.OriginalReturnDate,
                                                     If(String.Equals(doc.Type, "Validate", StringComparison.OrdinalIgnoreCase),
                                                        doc.OriginalValidationDate,
                                                        Nothing)),
                                  .RecordDate = _documentDal.GetDocumentEntity(doc.DocumentId, False).DateRecorded,
                                  .Volcert = _documentDal.GetPrimaryDocumentInstrumentEntity(doc.DocumentId, False).VolCert,
                                  .Book = _documentDal.GetPrimaryDocumentInstrumentEntity(doc.DocumentId, False).Book,
                                  .Page = _documentDal.GetPrimaryDocumentInstrumentEntity(doc.DocumentId, False).Page,
                                  .Type = doc.Type
                              }).ToList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBatchInformation(batchId As Integer) As ReturnAndValidationBatchInformation
        Return _returnAndValidationBatchesDal.GetBatchInformation(batchId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBatchListing(criteria As ReturnAndValidationBatchCriteria) As List(Of StandardComboBoxItem)
        Dim returnValidateBatches As List(Of StandardComboBoxItem) = _returnAndValidationBatchesDal.GetBatchListing(criteria)

        ' The placeholder takes id 0 at index 0, so every listed batch moves down one position and
        ' a selected id of 0 means no batch was chosen.
        returnValidateBatches.Insert(0, New StandardComboBoxItem(0, "Select Batch"))

        Return returnValidateBatches
    End Function

    Public Function ReverseBatch(args As ReverseBatchArgs) As ReturnAndValidateReversalResponse
        Dim response As New ReturnAndValidateReversalResponse

        Try
            ' Loads the batch with all its documents once; each loop below iterates a ToList copy
            ' of its filtered documents.
            Dim batchEntity As ReturnValidationBatchEntity = _returnAndValidationBatchesDal.GetBatchEntityWithDocuments(args.BatchId)

            Dim hasReturns As Boolean = batchEntity.BatchDocuments.Any(Function(doc) doc.Type.Equals("Return", StringComparison.OrdinalIgnoreCase))
            Dim hasValidations As Boolean = batchEntity.BatchDocuments.Any(Function(doc) doc.Type.Equals("Validate", StringComparison.OrdinalIgnoreCase))
            ' Starts True and turns False only when documents of a type exist but that type is not
            ' being reversed, so a batch with no returns can still be removed after reversing its
            ' validations alone.
            Dim removeBatch As Boolean = True
            Dim eventLogDal As New EventLogDal(_connectionString)

            If (args.ReverseReturns AndAlso hasReturns) Then
                For Each returnDocument In batchEntity.BatchDocuments.Where(Function(doc) doc.Type.Equals("Return", StringComparison.OrdinalIgnoreCase)).ToList()
                    ' Checked before each document, so a cancel leaves earlier documents reversed
                    ' and logged and stops before the next one; WasCancelled also skips the
                    ' validation phase and keeps the batch.
                    If (_isCancelling = True) Then
                        response.WasCancelled = True
                        Exit For
                    End If

                    Dim docEntity As DocumentEntity = _documentDal.GetDocumentEntity(returnDocument.DocumentId, False)
                    Dim returnEventLogEntity As New EventLogEntity()

                    ' Captures the document's current date for the log before the update below
                    ' overwrites it: "Unknown" when the document record is missing, "NULL" when it
                    ' has no returned date.
                    Dim docEntityDateReturned = If(docEntity IsNot Nothing, If(docEntity.DateReturned.HasValue, docEntity.DateReturned.Value.ToString(), "NULL"), "Unknown")
                    Dim returnDocDateReturned = If(returnDocument.OriginalReturnDate.HasValue, returnDocument.OriginalReturnDate.Value.ToString(), "NULL")

                    returnEventLogEntity.EntryDateTime = Now
                    returnEventLogEntity.EventDateTime = Now
                    returnEventLogEntity.ItemId = returnDocument.DocumentId
                    returnEventLogEntity.ItemType = EventItemTypes.Document
                    returnEventLogEntity.UserId = CInt(args.UserID)
                    returnEventLogEntity.Workstation = args.Workstation
                    returnEventLogEntity.Title = "Modified"
                    returnEventLogEntity.Details = $"Return reversed through Return & Validation Reversal Tool. Returned date changed from {docEntityDateReturned} to {returnDocDateReturned}."

                    ' For each document the order is: restore the original date, detach the
                    ' document from the batch, then write the log entry. An exception at any step
                    ' ends the run with the work for earlier documents already done.
                    _documentDal.UpdateDateReturned(returnDocument.DocumentId, returnDocument.OriginalReturnDate, args.UserID)
                    _returnAndValidationBatchesDal.RemoveBatchDocument(returnDocument)
                    eventLogDal.AddEventLogEntity(returnEventLogEntity)

                    ' The published value is always 0; each publish marks one finished document
                    ' rather than a percentage.
                    DocuProEventAggregator.GetEvent(Of ReverseReturnAndValidateBackgroundWorkerReportedProgress).Publish(0)

                    response.ReturnsReversed += 1
                Next
            ElseIf hasReturns Then
                ' Can't remove batch because we're not reversing returns.
                removeBatch = False
            End If

            ' Skipped entirely when the return phase was cancelled, so validations never run after
            ' a cancel.
            If (response.WasCancelled = False) Then
                If (args.ReverseValidations AndAlso hasValidations) Then
                    For Each validateDocument In batchEntity.BatchDocuments.Where(Function(doc) doc.Type.Equals("Validate", StringComparison.OrdinalIgnoreCase)).ToList()
                        If (_isCancelling = True) Then
                            response.WasCancelled = True
                            Exit For
                        End If

                        Dim docEntity As DocumentEntity = _documentDal.GetDocumentEntity(validateDocument.DocumentId, False)
                        Dim validateEventLogEntity As New EventLogEntity()

                        ' Same capture as for returns, using ValidatedDate in place of
                        ' DateReturned.
                        Dim docEntityValidatedDate = If(docEntity IsNot Nothing, If(docEntity.ValidatedDate.HasValue, docEntity.ValidatedDate.Value.ToString(), "NULL"), "Unknown")
                        Dim validateDocValidatedDate = If(validateDocument.OriginalValidationDate.HasValue, validateDocument.OriginalValidationDate.Value.ToString(), "NULL")

                        validateEventLogEntity.EntryDateTime = Now
                        validateEventLogEntity.EventDateTime = Now
                        validateEventLogEntity.ItemId = validateDocument.DocumentId
                        validateEventLogEntity.ItemType = EventItemTypes.Document
                        validateEventLogEntity.UserId = CInt(args.UserID)
                        validateEventLogEntity.Workstation = args.Workstation
                        validateEventLogEntity.Title = "Modified"
                        validateEventLogEntity.Details = $"Validation reversed through Return & Validation Reversal Tool. Validation date changed from {docEntityValidatedDate} to {validateDocValidatedDate}."

                        _documentDal.UpdateValidationDate(validateDocument.DocumentId, validateDocument.OriginalValidationDate, args.UserID)
                        _returnAndValidationBatchesDal.RemoveBatchDocument(validateDocument)
                        eventLogDal.AddEventLogEntity(validateEventLogEntity)

                        DocuProEventAggregator.GetEvent(Of ReverseReturnAndValidateBackgroundWorkerReportedProgress).Publish(0)

                        response.ValidationsReversed += 1
                    Next
                ElseIf hasValidations Then
                    ' Can't remove batch because we're not reversing validations.
                    removeBatch = False
                End If
            End If

            ' With three returns and two validations, ReverseReturns True and ReverseValidations
            ' False reverse the three returns, reach the validation ElseIf, and leave the batch in
            ' place holding its two validations.
            If (response.WasCancelled = False AndAlso removeBatch = True) Then
                ' Only remove the batch if we reversed all returns and/or validations and we did not cancel the reversal process.
                _returnAndValidationBatchesDal.RemoveBatch(batchEntity.BatchId)
            End If
        Finally
            ' Unsubscribe to the event when we're finished with it, doesn't matter what happens.
            ' Attempting to unsubscribe to an event after it has already been unsubscribed for does not
            ' throw an exception or do anything, so that unsubscribing for this event when removing the batch
            ' after a cancellation is not an issue.
            DocuProEventAggregator.GetEvent(Of ReturnAndValidateReversalBackgroundWorkerCancelled).Unsubscribe(AddressOf _ReversalProcessCancelled)
            ' A cancel of this run does not carry over to a later run of the same instance.
            _isCancelling = False
        End Try

        ' The counts cover only documents finished before a cancel; if an exception escapes, it
        ' propagates after the Finally runs and no response is returned.
        Return response
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub SaveBatchEntity(batchEntity As ReturnValidationBatchEntity)
        _returnAndValidationBatchesDal.SaveBatchEntity(batchEntity)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Private Sub _ReversalProcessCancelled(obj As Boolean)
        ' The Boolean payload is ignored; any publish of the event while subscribed marks the
        ' current or next run as cancelled.
        _isCancelling = True
    End Sub
End Class
End Namespace
