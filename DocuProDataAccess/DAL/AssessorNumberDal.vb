Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    Public Class AssessorNumberDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The assessor numbers of the documents, by document and order.
        ''' </summary>
        Public Function GetAssessorNumbersByDocumentId(criteria As AssessorNumberCriteria) As List(Of AssessorNumber)
            ' A missing filter list becomes an empty one, so Contains matches nothing and the
            ' result is an empty list.
            Dim documentIds = If(criteria.DocumentIDFilters, New List(Of Integer))
            Using context = CreateContext()
                Dim rows = context.Set(Of AssessorNumberEntity)().Where(Function(a) documentIds.Contains(a.DocumentId))
                ' When the flag is set, numbers that are Nothing, empty or only spaces are
                ' dropped.
                If criteria.FilterOutBlankAssessorNumber1Records Then rows = rows.Where(Function(a) a.AssessorNumber1 IsNot Nothing AndAlso a.AssessorNumber1.Trim() <> "")
                ' Numbers are ordered by document, then SortOrder, with the id breaking ties.
                Dim numbers = rows.OrderBy(Function(a) a.DocumentId).ThenBy(Function(a) a.SortOrder).ThenBy(Function(a) a.AssessorNumberId).
                    Select(Function(a) New AssessorNumber With {.DocumentId = a.DocumentId, .Number = a.AssessorNumber1}).ToList()
                If criteria.IncludeDuplicates Then Return numbers
                ' GroupBy runs in memory here and keeps the order in which each pair first
                ' appears. Its first member is the lowest-ordered occurrence. For example,
                ' document 5 with "A", "B", "A" gives "A", "B".
                Return numbers.GroupBy(Function(a) New With {Key a.DocumentId, Key a.Number}).Select(Function(g) g.First()).ToList()
            End Using
        End Function
    End Class
End Namespace
