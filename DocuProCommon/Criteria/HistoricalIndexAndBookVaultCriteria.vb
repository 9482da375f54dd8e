Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' Which listings: one by id, the top-level ones or the children of ParentIdFilter; restricted ones only
    ''' with IncludeRestricted. Removed listings are never selected.
    ''' </summary>
    Public Class HistoricalIndexCriteria
        Public Property HistoricalIndexID As Integer?
        Public Property ParentIdFilter As Integer?
        Public Property OnlyTopLevelItems As Boolean
        Public Property IncludeRestricted As Boolean
    End Class

    ''' <summary>
    ''' Which book vault entries: one by id, the top-level ones or the children of ParentIdFilter; restricted
    ''' and removed (inactive) ones only when asked for.
    ''' </summary>
    Public Class BookVaultCriteria
        Public Property BookVaultID As Integer?
        Public Property ParentIdFilter As Integer?
        Public Property OnlyTopLevelItems As Boolean
        Public Property IncludeRestricted As Boolean
        Public Property IncludeInactive As Boolean
    End Class
End Namespace
