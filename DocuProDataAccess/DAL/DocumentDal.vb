Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums

Namespace DocuProDataAccess.DAL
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
            Dim documentType As Integer = EventItemTypes.Document
            Using context = CreateContext()
                Return context.Checkouts.Any(Function(c) c.ItemId = documentId AndAlso c.ItemType = documentType AndAlso
                    (Not userId.HasValue OrElse c.UserId <> userId.Value))
            End Using
        End Function

        ''' <summary>
        ''' The image rows of the document, by page.
        ''' </summary>
        Public Function GetImagesForDocument(documentId As Integer) As List(Of ImageEntity)
            Using context = CreateContext()
                Return context.Set(Of ImageEntity)().AsNoTracking().Where(Function(i) i.DocumentId = documentId).
                    OrderBy(Function(i) i.PageNumber).ThenBy(Function(i) i.ImageId).ToList()
            End Using
        End Function
    End Class
End Namespace
