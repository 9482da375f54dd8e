Namespace DocuProCommon.Criteria.ApexProducts
    ''' <summary>
    ''' Which sync logs to read, of one customer or (CustomerId empty) of all.
    ''' </summary>
    Public Class iDocSyncLogCriteria
        Public Property ShowDocumentSyncLogs As Boolean
        Public Property ShowHistoricalIndexSyncLogs As Boolean
        Public Property CustomerId As Long?
    End Class
End Namespace
