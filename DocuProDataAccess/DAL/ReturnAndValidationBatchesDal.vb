Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Each method opens its own context with CreateContext and disposes it before returning.
    ''' Entities handed out are therefore detached, and they must be attached again to be saved, as
    ''' SaveBatchEntity does.
    ''' </summary>
    Public Class ReturnAndValidationBatchesDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Function GetBatchInformation(batchId As Integer) As ReturnAndValidationBatchInformation
            Using context = CreateContext()
                ' This is an untracked read. An unknown id returns Nothing before the count query
                ' runs.
                Dim batch = context.Set(Of ReturnValidationBatchEntity)().AsNoTracking().FirstOrDefault(Function(b) b.BatchId = batchId)
                If batch Is Nothing Then Return Nothing
                Dim information = CopyProperties(batch, New ReturnAndValidationBatchInformation())
                ' The document count is a second query run in the database, so it is right even
                ' though no documents were loaded with the batch row.
                information.DocumentCount = context.Set(Of ReturnValidationBatchDocumentEntity)().Count(Function(d) d.BatchId = batchId)
                Return information
            End Using
        End Function

        ''' <summary>
        ''' The batch's documents (of the type asked for, when one is), in the order they were added.
        ''' </summary>
        Public Function GetBatchDocumentsForPreview(args As ReturnValidateBatchReversalPreviewArgs) As List(Of ReturnValidationBatchDocumentEntity)
            ' A type of Nothing or "" matches every type, because the Where tests for those before
            ' it compares d.Type.
            Dim batchId = args.BatchId
            Dim type = args.Type
            Using context = CreateContext()
                Return context.Set(Of ReturnValidationBatchDocumentEntity)().AsNoTracking().
                    Where(Function(d) d.BatchId = batchId AndAlso (type Is Nothing OrElse type = "" OrElse d.Type = type)).OrderBy(Function(d) d.BatchDocumentId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The batches, newest first, as "date - description".
        ''' </summary>
        Public Function GetBatchListing(criteria As ReturnAndValidationBatchCriteria) As List(Of StandardComboBoxItem)
            ' criteria may be Nothing. With no FromDate the date test is true for every batch.
            Dim fromDate = criteria?.FromDate
            Using context = CreateContext()
                ' Filtering and sorting run in the database, and AsEnumerable moves the rest into
                ' memory because LINQ to Entities cannot build StandardComboBoxItem through its
                ' constructor. Batches on the same date come highest BatchId first, and the "/" in
                ' the format follows the current culture's date separator.
                Return context.Set(Of ReturnValidationBatchEntity)().Where(Function(b) Not fromDate.HasValue OrElse b.BatchDate >= fromDate.Value).
                    OrderByDescending(Function(b) b.BatchDate).ThenByDescending(Function(b) b.BatchId).AsEnumerable().
                    Select(Function(b) New StandardComboBoxItem(b.BatchId, $"{b.BatchDate:MM/dd/yyyy} - {b.Description}")).ToList()
            End Using
        End Function

        Public Function GetBatchEntityWithDocuments(batchId As Integer) As ReturnValidationBatchEntity
            Using context = CreateContext()
                ' Include loads the documents in this same query, which is needed because the
                ' context is disposed on return. The result is Nothing when the id is unknown.
                Return context.Set(Of ReturnValidationBatchEntity)().AsNoTracking().Include(Function(b) b.BatchDocuments).FirstOrDefault(Function(b) b.BatchId = batchId)
            End Using
        End Function

        Public Sub RemoveBatchDocument(document As ReturnValidationBatchDocumentEntity)
            Using context = CreateContext()
                Dim table = context.Set(Of ReturnValidationBatchDocumentEntity)()
                ' Only the argument's BatchDocumentId is used. The matching row is loaded so
                ' RemoveRange can mark it deleted, and an id with no row saves nothing.
                table.RemoveRange(table.Where(Function(d) d.BatchDocumentId = document.BatchDocumentId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Deletes the batch with the documents it still holds.
        ''' </summary>
        Public Sub RemoveBatch(batchId As Integer)
            Using context = CreateContext()
                ' Both deletions are committed by the one SaveChanges below. An unknown id deletes
                ' nothing and raises no error.
                context.Set(Of ReturnValidationBatchDocumentEntity)().RemoveRange(context.Set(Of ReturnValidationBatchDocumentEntity)().Where(Function(d) d.BatchId = batchId))
                context.Set(Of ReturnValidationBatchEntity)().RemoveRange(context.Set(Of ReturnValidationBatchEntity)().Where(Function(b) b.BatchId = batchId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Adds the batch with its documents, or updates it and adds its new documents; new ids are written back.
        ''' </summary>
        Public Sub SaveBatchEntity(batch As ReturnValidationBatchEntity)
            Using context = CreateContext()
                ' A BatchId of 0 marks a new batch. Add marks the batch and every document
                ' reachable from it as Added, and SaveChanges writes the generated ids back into
                ' them.
                If batch.BatchId = 0 Then
                    context.Set(Of ReturnValidationBatchEntity)().Add(batch)
                Else
                    ' Each document is pointed at the batch and attached. A BatchDocumentId of 0
                    ' is inserted, and any other id has all its columns updated. Documents missing
                    ' from the collection are left in the table.
                    For Each document In batch.BatchDocuments
                        document.BatchId = batch.BatchId
                        context.Entry(document).State = If(document.BatchDocumentId = 0, EntityState.Added, EntityState.Modified)
                    Next
                    context.Entry(batch).State = EntityState.Modified
                End If
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
