Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The page images of documents and the image-type lookup.
    ''' </summary>
    Public Class ImageDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Inserts the row; its new id is written back.
        ''' </summary>
        Public Sub AddImageEntity(image As ImageEntity)
            SaveEntity(image, EntityState.Added)
        End Sub

        Public Sub UpdateImage(image As ImageEntity)
            SaveEntity(image, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' The document's images in page order.
        ''' </summary>
        Public Function GetImagesByDocumentId(documentId As Integer) As List(Of ImageInfo)
            Return GetImagesForDocuments(New List(Of Integer) From {documentId})
        End Function

        ''' <summary>
        ''' The images of the documents, by document and page.
        ''' </summary>
        Public Function GetImagesForDocuments(documentIds As List(Of Integer)) As List(Of ImageInfo)
            Using context = CreateContext()
                Return context.Set(Of ImageEntity)().Where(Function(i) documentIds.Contains(i.DocumentId)).
                    OrderBy(Function(i) i.DocumentId).ThenBy(Function(i) i.PageNumber).
                    Select(Function(i) New ImageInfo With {.ImageId = i.ImageId, .DocumentId = i.DocumentId, .PageNumber = i.PageNumber,
                        .RelativePath = i.RelativePath, .Filename = i.Filename}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The image row, Nothing when there is none.
        ''' </summary>
        Public Function GetImageEntity(imageId As Integer) As ImageEntity
            Using context = CreateContext()
                Return context.Set(Of ImageEntity)().AsNoTracking().FirstOrDefault(Function(i) i.ImageId = imageId)
            End Using
        End Function

        Public Function GetImageEntitiesForDocument(documentId As Integer) As List(Of ImageEntity)
            Using context = CreateContext()
                Return context.Set(Of ImageEntity)().AsNoTracking().Where(Function(i) i.DocumentId = documentId).OrderBy(Function(i) i.PageNumber).ToList()
            End Using
        End Function

        Public Sub UpdateImageFileAndPath(imageId As Integer, relativePath As String, fileName As String)
            Using context = CreateContext()
                Dim image = context.Set(Of ImageEntity)().Single(Function(i) i.ImageId = imageId)
                image.RelativePath = relativePath
                image.Filename = fileName
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Stamps the image of that page of the document as modified now.
        ''' </summary>
        Public Sub UpdateLastModifiedDateToNow(documentId As Integer, pageNumber As Integer)
            Using context = CreateContext()
                For Each image In context.Set(Of ImageEntity)().Where(Function(i) i.DocumentId = documentId AndAlso i.PageNumber.Value = pageNumber)
                    image.LastModified = Now
                Next
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetImageTypeEntities() As List(Of ImageTypeEntity)
            Using context = CreateContext()
                Return context.Set(Of ImageTypeEntity)().AsNoTracking().OrderBy(Function(t) t.ImageTypeId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The document's images in page order, with the document's number.
        ''' </summary>
        Public Function GetPrintImageInfosForDocument(documentId As Integer) As List(Of PrintImageInfo)
            Using context = CreateContext()
                Return (From i In context.Set(Of ImageEntity)()
                        Join d In context.Documents On i.DocumentId Equals d.DocumentId
                        Where i.DocumentId = documentId
                        Order By i.PageNumber
                        Select New PrintImageInfo With {.ImageId = i.ImageId, .DocumentNumber = d.DocumentNumber, .PageNumber = i.PageNumber,
                            .RelativePath = i.RelativePath, .Filename = i.Filename}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The images whose relative path is the given folder or lies under it (compared as the database compares text).
        ''' </summary>
        Public Function GetImagesByPath(path As String) As List(Of PathCorrectionImage)
            Dim folder = path & "\"
            Using context = CreateContext()
                ' The prefix is compared as text: LIKE would read the backslashes of the paths as escapes.
                Return context.Set(Of ImageEntity)().Where(Function(i) i.RelativePath = path OrElse i.RelativePath.Substring(0, folder.Length) = folder).
                    OrderBy(Function(i) i.ImageId).
                    Select(Function(i) New PathCorrectionImage With {.ImageId = i.ImageId, .DocumentId = i.DocumentId,
                        .RelativePath = i.RelativePath, .Filename = i.Filename}).ToList()
            End Using
        End Function
    End Class
End Namespace
