Namespace DocuProDataAccess.DAL
    Public Class BusinessRegistrationDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The id of the business registration filed as the document, 0 where there is none.
        ''' </summary>
        Public Function GetBusinessRegistrationIdByDocumentId(documentId As Integer) As Integer
            Using context = CreateContext()
                Return context.BusinessRegistrations.Where(Function(b) b.DocumentId = documentId).
                    Select(Function(b) b.BusinessRegistrationId).FirstOrDefault()
            End Using
        End Function
    End Class
End Namespace
