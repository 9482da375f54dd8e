Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Looks up the names of the classes assigned to documents, via the link entity.
    ''' </summary>
    Public Class DocumentClassDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The class names of the documents, by document and name.
        ''' </summary>
        Public Function GetClassesByDocumentId(documentIds As List(Of Integer)) As List(Of DocumentClassItem)
            Using context = CreateContext()
                ' documentIds.Contains becomes a SQL IN list. Documents without classes are absent
                ' from the result, and an empty list gives an empty result. A document with
                ' several classes yields one row per class.
                Return (From l In context.Set(Of DocumentClassLinkEntity)()
                        Join c In context.DocumentClasses On l.ClassId Equals c.ClassId
                        Where documentIds.Contains(l.DocumentId)
                        Order By l.DocumentId, c.Name
                        Select New DocumentClassItem With {.DocumentId = l.DocumentId, .ClassName = c.Name}).ToList()
            End Using
        End Function
    End Class
End Namespace
