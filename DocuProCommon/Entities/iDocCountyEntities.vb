Namespace DocuProCommon.Entities.iDocCounty
    ''' <summary>
    ''' A document in a county's iDoc database, linked to the records system's document by DocumentProDocumentId.
    ''' </summary>
    Public Class DocumentEntity
        Public Property DocumentId As Integer
        Public Property DocumentProDocumentId As Integer
        Public Property DocumentNumber As String
        Public Property DepartmentName As String
        ''' <summary>Set by the data layer when the row is inserted or updated.</summary>
        Public Property LastUpdated As Date?
    End Class

    ''' <summary>
    ''' A page image of an iDoc document; the file is RelativePath\Filename under the county's image path.
    ''' </summary>
    Public Class ImageEntity
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property RelativePath As String
        Public Property Filename As String
        Public Property PageNumber As Integer?
    End Class

    ''' <summary>
    ''' A historical-index listing (a folder of the index tree) in a county's iDoc database.
    ''' </summary>
    Public Class HistoricalIndexEntity
        Public Property HistoricalIndexId As Integer
        Public Property DocumentProListingId As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
    End Class

    Public Class HistoricalIndexImageEntity
        Public Property HistoricalIndexImageId As Integer
        Public Property HistoricalIndexId As Integer
        Public Property RelativePath As String
        Public Property Filename As String
        Public Property PageNumber As Integer
    End Class
End Namespace
