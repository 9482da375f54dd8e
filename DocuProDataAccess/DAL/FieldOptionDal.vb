Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    Public Class FieldOptionDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The options of every field of a form, by field and then by sort order.
        ''' </summary>
        Public Function GetFieldOptions(formId As Integer) As List(Of FieldOption)
            Using context = CreateContext()
                Return context.FieldOptions.AsNoTracking().Where(Function(o) o.FormId = formId).
                    OrderBy(Function(o) o.FieldName).ThenBy(Function(o) o.SortOrder).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Adds the options without an id (the new ids are written back) and updates the others.
        ''' </summary>
        Public Sub SaveFieldOptions(options As List(Of FieldOption))
            Using context = CreateContext()
                For Each item In options
                    context.Entry(item).State = If(item.FieldOptionId = 0, EntityState.Added, EntityState.Modified)
                Next
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
