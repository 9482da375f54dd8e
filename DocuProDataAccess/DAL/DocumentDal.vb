Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    Public Class DocumentDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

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
