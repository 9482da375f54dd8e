Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A listing of the historical index: a node of the tree (ParentId empty at the top) whose page images are
    ''' HistoricalIndexImageEntity rows. Removed listings are kept but no longer listed.
    ''' </summary>
    Public Class HistoricalIndexListingEntity
        Public Property HistoricalIndexListingId As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
        Public Property Restricted As Boolean?
        Public Property Removed As Boolean
        Public Property LastModified As Date?
    End Class

    ''' <summary>
    ''' A page image of a listing; the file is &lt;resource_path&gt;\Images\RelativePath\FileName.
    ''' </summary>
    Public Class HistoricalIndexImageEntity
        Public Property HistoricalIndexImageId As Integer
        Public Property HistoricalIndexListingId As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
        ''' <summary>When the image was added or last changed; the iDoc sync sends images changed since its last run.</summary>
        Public Property LastModified As Date?
    End Class

    ''' <summary>
    ''' An entry of the book vault tree (ParentID empty at the top). Removed entries are the inactive ones.
    ''' </summary>
    Public Class BookVaultEntity
        Public Property BookVaultID As Integer
        Public Property ParentID As Integer?
        Public Property Name As String
        Public Property Restricted As Boolean
        Public Property Removed As Boolean
    End Class

    ''' <summary>
    ''' The image file of a book vault entry, under &lt;resource_path&gt;\Images\RelativePath\FileName.
    ''' </summary>
    Public Class BookVaultImageEntity
        Public Property BookVaultImagesID As Integer
        Public Property BookVaultID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
    End Class
End Namespace
