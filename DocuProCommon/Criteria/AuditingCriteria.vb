Imports DocuProCommon.Enums
Imports DocuProCommon.POCO

Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' A search of audit records: those of DatabaseName up to EndDate; blank texts do not filter; the change
    ''' types whose Include flag is False are left out.
    ''' </summary>
    Public Class AuditResultsCriteria
        Public Property DatabaseName As String
        Public Property TableName As String
        Public Property UserName As String
        Public Property FieldName As String
        ''' <summary>The new value searched for.</summary>
        Public Property FieldValue As String
        Public Property IdentifyingFieldValue As String
        Public Property EndDate As Date
        Public Property IncludeInserts As Boolean
        Public Property IncludeUpdates As Boolean
        Public Property IncludeDeletes As Boolean
    End Class

    ''' <summary>
    ''' Which drop-down list to fill, from the database or from a loaded archive; Database narrows the field,
    ''' table and user lists.
    ''' </summary>
    Public Class AuditListingCriteria
        Public Property ListType As AuditListTypes
        Public Property ShouldPullFromArchive As Boolean
        Public Property SourceArchive As AuditingResponse
        Public Property Database As String
        Public Property IncludeInitialBlankItem As Boolean
    End Class
End Namespace
