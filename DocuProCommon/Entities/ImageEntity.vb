Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A page image of a document; the file is images\RelativePath\Filename under the resource_path option.
    ''' </summary>
    Public Class ImageEntity
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer?
        Public Property RelativePath As String
        Public Property Filename As String
    End Class
End Namespace
