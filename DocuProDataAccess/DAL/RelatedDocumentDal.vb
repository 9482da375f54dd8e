Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Each link row pairs a document (DocumentId) with a document it points to (RelatedId), and
    ''' also stores that target's number (RelatedDocNumber); links are directional, so A→B and B→A
    ''' are separate rows.
    ''' </summary>
    Public Class RelatedDocumentDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Sub AddRelatedDocumentEntity(relatedDocument As RelatedDocumentEntity)
            ' Nothing here checks whether the same link already exists; RelatedExists answers that
            ' for a given pair.
            SaveEntity(relatedDocument, EntityState.Added)
        End Sub

        ''' <summary>
        ''' The links from these documents to others.
        ''' </summary>
        Public Function GetRelatedFromDocumentsByDocumentId(documentIds As List(Of Integer)) As List(Of RelatedFromDocument)
            Using context = CreateContext()
                ' The id list is applied in the database query, so an empty list returns an empty
                ' list. The sort is on the stored number text, so "10" comes before "9".
                Return context.Set(Of RelatedDocumentEntity)().Where(Function(r) documentIds.Contains(r.DocumentId)).OrderBy(Function(r) r.RelatedDocNumber).
                    Select(Function(r) New RelatedFromDocument With {.DocumentId = r.DocumentId, .RelatedId = r.RelatedId, .RelatedDocNumber = r.RelatedDocNumber}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The documents that link to these documents.
        ''' </summary>
        Public Function GetRelatedToDocumentsByDocumentId(documentIds As List(Of Integer)) As List(Of RelatedToDocument)
            Using context = CreateContext()
                ' This matches on RelatedId, the opposite direction to
                ' GetRelatedFromDocumentsByDocumentId, and joins Documents to get the linking
                ' document's number. The join is inner, so a link whose DocumentId has no
                ' Documents row is left out.
                Return context.Set(Of RelatedDocumentEntity)().Where(Function(r) documentIds.Contains(r.RelatedId)).
                    Join(context.Documents, Function(r) r.DocumentId, Function(d) d.DocumentId,
                         Function(r, d) New RelatedToDocument With {.DocumentId = r.DocumentId, .DocumentNumber = d.DocumentNumber, .RelatedId = r.RelatedId}).
                    OrderBy(Function(r) r.DocumentNumber).ToList()
            End Using
        End Function

        Public Function RelatedExists(documentId As Integer, relatedId As Integer) As Boolean
            ' This is checked in one direction only: a row for (relatedId, documentId) does not
            ' make this True.
            Return AnyRow(Of RelatedDocumentEntity)(Function(r) r.DocumentId = documentId AndAlso r.RelatedId = relatedId)
        End Function

        Public Sub RemoveRelatedDocumentRecord(documentId As Integer, relatedDocNumber As String)
            Using context = CreateContext()
                Dim table = context.Set(Of RelatedDocumentEntity)()
                ' The match is by the stored related number rather than RelatedId, and every row
                ' of the document with that number is removed. When nothing matches, SaveChanges
                ' has nothing to write.
                table.RemoveRange(table.Where(Function(r) r.DocumentId = documentId AndAlso r.RelatedDocNumber = relatedDocNumber))
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
