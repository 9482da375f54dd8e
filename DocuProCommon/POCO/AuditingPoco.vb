Imports DocuProCommon.Entities.DocuproAuditing

Namespace DocuProCommon.POCO
    ''' <summary>
    ''' Audit records as archived: serialised to XML into the archive's zip, and read back from it.
    ''' </summary>
    Public Class AuditingResponse
        Public Property AuditRecords As New List(Of AuditRecordEntity)
    End Class

    ''' <summary>
    ''' The dates of the earliest and the latest audit record, both empty when there is none.
    ''' </summary>
    Public Class AuditResultsRange
        Public Property EarliestDate As Date?
        Public Property LatestDate As Date?
    End Class
End Namespace
