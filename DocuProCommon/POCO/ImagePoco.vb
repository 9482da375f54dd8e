Namespace DocuProCommon.POCO
    ''' <summary>
    ''' A page image of a document: where its file lies.
    ''' </summary>
    Public Class ImageInfo
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property PageNumber As Integer?
        Public Property RelativePath As String
        Public Property Filename As String
    End Class

    ''' <summary>
    ''' A page image to print, with the number of its document.
    ''' </summary>
    Public Class PrintImageInfo
        Public Property ImageId As Integer
        Public Property DocumentNumber As String
        Public Property PageNumber As Integer?
        Public Property RelativePath As String
        Public Property Filename As String
    End Class

    ''' <summary>
    ''' An image row whose stored path is to be corrected.
    ''' </summary>
    Public Class PathCorrectionImage
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property RelativePath As String
        Public Property Filename As String
    End Class
End Namespace
