Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' The assessor numbers of the documents.
    ''' </summary>
    Public Class AssessorNumberCriteria
        Public Property DocumentIDFilters As New List(Of Integer)
        ''' <summary>Keep a number a document has more than once (otherwise each once).</summary>
        Public Property IncludeDuplicates As Boolean
        ''' <summary>Leave out the rows whose first assessor number is blank.</summary>
        Public Property FilterOutBlankAssessorNumber1Records As Boolean
    End Class
End Namespace
