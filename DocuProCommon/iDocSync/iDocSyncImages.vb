Namespace DocuProCommon.iDocSync
    ''' <summary>
    ''' An image of a document as the records system sends it to iDoc.
    ''' </summary>
    Public Class DocumentImage
        Public Property Filename As String
        Public Property Page As Integer
        Public Property ImageId As Integer
        ''' <summary>The folder of the file under the image store (resource_path\Images).</summary>
        Public Property RelativePath As String
        Public Property LastModified As Date?
    End Class

    Public Class HistoricalIndexImage
        Public Property Filename As String
        Public Property Page As Integer
        Public Property HistoricalIndexImageId As Integer
        Public Property LastModified As Date?
    End Class

    ''' <summary>
    ''' What updating an iDoc document or listing removed: the count of images and the last file error.
    ''' </summary>
    Public Class UpdateIDMParentObjectResponse
        Public Property ImagesRemoved As Integer
        Public Property ErrorMessage As String
    End Class
End Namespace
