Namespace DocuProCommon.Entities
    ''' <summary>
    ''' One page image of a recorded document; the file lies under the image store at RelativePath\Filename.
    ''' </summary>
    Public Class ImageEntity
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer?
        Public Property RelativePath As String
        Public Property Filename As String
        Public Property ImageTypeId As Integer?
        Public Property LastModified As Date?
    End Class

    ''' <summary>
    ''' A kind of image file (the image-type lookup).
    ''' </summary>
    Public Class ImageTypeEntity
        Public Property ImageTypeId As Integer
        Public Property Name As String
    End Class
End Namespace
