Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Reads documents, their images and instrument rows, and checkout state. Changes to single
    ''' document fields go through one helper that also stamps who modified the document and when.
    ''' </summary>
    Public Class DocumentDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' True when the document is checked out, by anyone but the criteria's user when one is given.
        ''' </summary>
        Public Function IsDocumentCheckedOut(criteria As DocumentCheckoutCriteria) As Boolean
            Dim documentId = criteria.DocumentId
            Dim userId = criteria.UserId
            ' The enum is converted to Integer so the query compares ItemType with a plain integer
            ' value.
            Dim documentType As Integer = EventItemTypes.Document
            Using context = CreateContext()
                ' With no UserId, any checkout counts. With a UserId, only checkouts by other
                ' users count. For example, if document 10 is checked out by user 3, user 3 gets
                ' False while user 4 or no user gets True.
                Return context.Checkouts.Any(Function(c) c.ItemId = documentId AndAlso c.ItemType = documentType AndAlso
                    (Not userId.HasValue OrElse c.UserId <> userId.Value))
            End Using
        End Function

        ''' <summary>
        ''' The image rows of the document, by page.
        ''' </summary>
        Public Function GetImagesForDocument(documentId As Integer) As List(Of ImageEntity)
            Using context = CreateContext()
                ' ImageId breaks ties between rows with the same page number, so their order is
                ' stable.
                Return context.Set(Of ImageEntity)().AsNoTracking().Where(Function(i) i.DocumentId = documentId).
                    OrderBy(Function(i) i.PageNumber).ThenBy(Function(i) i.ImageId).ToList()
            End Using
        End Function

        Public Function GetDocumentEntity(documentId As Integer, includeRelated As Boolean) As DocumentEntity
            Using context = CreateContext()
                Return context.Documents.AsNoTracking().FirstOrDefault(Function(d) d.DocumentId = documentId)
            End Using
        End Function

        ''' <summary>
        ''' The document's number, "" when there is no such document.
        ''' </summary>
        Public Function GetDocumentNumberForDocumentID(documentId As Integer) As String
            Using context = CreateContext()
                ' If coalesces Nothing to String.Empty, which covers both a missing document and a
                ' document whose number is null.
                Return If(context.Documents.Where(Function(d) d.DocumentId = documentId).Select(Function(d) d.DocumentNumber).FirstOrDefault(), String.Empty)
            End Using
        End Function

        ''' <summary>
        ''' The document's primary instrument row (where it was recorded), else its first one.
        ''' </summary>
        Public Function GetPrimaryDocumentInstrumentEntity(documentId As Integer, includeRelated As Boolean) As DocumentInstrumentEntity
            Using context = CreateContext()
                ' Sorting IsPrimary descending puts True first, and the lowest
                ' DocumentInstrumentId wins among equal rows. The result is Nothing when the
                ' document has no instrument rows.
                Return context.Set(Of DocumentInstrumentEntity)().AsNoTracking().Where(Function(d) d.DocumentId = documentId).
                    OrderByDescending(Function(d) d.IsPrimary).ThenBy(Function(d) d.DocumentInstrumentId).FirstOrDefault()
            End Using
        End Function

        Public Sub UpdateDateReturned(documentId As Integer, dateReturned As Date?, userId As Long)
            _UpdateDocument(documentId, userId, Sub(d) d.DateReturned = dateReturned)
        End Sub

        Public Sub UpdateValidationDate(documentId As Integer, validatedDate As Date?, userId As Long)
            _UpdateDocument(documentId, userId, Sub(d) d.ValidatedDate = validatedDate)
        End Sub

        ''' <summary>
        ''' Find returns a tracked entity, so the change, the user stamp and the local Date.Now time
        ''' are all written by the one SaveChanges call. A missing document makes the call a no-op.
        ''' </summary>
        Private Sub _UpdateDocument(documentId As Integer, userId As Long, change As Action(Of DocumentEntity))
            Using context = CreateContext()
                Dim document = context.Documents.Find(documentId)
                If document Is Nothing Then Return
                change(document)
                document.ModifiedByUserId = userId
                document.ModifiedDate = Date.Now
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
