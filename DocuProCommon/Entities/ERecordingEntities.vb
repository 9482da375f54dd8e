Imports DocuProCommon.Enums

Namespace DocuProCommon.Entities
    ''' <summary>
    ''' The rejection of an ePackage: for which reason, by which user, when.
    ''' </summary>
    Public Class EPackageRejectionEntity
        Public Property EPackageRejectionId As Integer
        Public Property EPackageId As Integer
        Public Property ERejectionReasonId As Integer
        Public Property UserId As Integer
        Public Property RejectionDate As Date
        Public Property Comment As String
    End Class

    ''' <summary>
    ''' A field value of an ePackage document (by package and document sequence), kept while it is being indexed.
    ''' </summary>
    Public Class TemporaryERecordingDocumentFieldEntity
        Public Property TemporaryERecordingDocumentFieldId As Integer
        Public Property EPackageId As Integer
        Public Property Sequence As Integer
        Public Property FieldType As ERecordingDocTempFieldTypes
        Public Property FieldValue As String
    End Class
End Namespace
