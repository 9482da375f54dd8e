Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' An end reason by id or description; the criteria that are set must all match.
    ''' </summary>
    Public Class MarriageEndReasonCriteria
        Public Property EndReasonId As Integer?
        Public Property Description As String
    End Class

    ''' <summary>
    ''' A race by id or description; the criteria that are set must all match.
    ''' </summary>
    Public Class MarriageRaceCriteria
        Public Property RaceId As Integer?
        Public Property Description As String
    End Class
End Namespace
