Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' Which eRejection reasons to list: one by id, or all when ERejectionReasonId is Nothing.
    ''' </summary>
    Public Class ERejectionReasonCriteria
        Public Property ERejectionReasonId As Integer?
    End Class
End Namespace
