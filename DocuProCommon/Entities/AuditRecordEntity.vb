Namespace DocuProCommon.Entities.DocuproAuditing
    ''' <summary>
    ''' One audited change of one field; TypeId 1 is an insert, 2 an update, 3 a delete.
    ''' </summary>
    Public Class AuditRecordEntity
        Public Property AuditRecordId As Integer
        Public Property DatabaseName As String
        Public Property TableName As String
        Public Property FieldName As String
        Public Property NewValue As String
        Public Property IdentifyingField As String
        Public Property UserName As String
        Public Property UpdateDate As Date
        Public Property TypeId As Integer
    End Class
End Namespace
