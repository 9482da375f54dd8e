Namespace DocuProCommon.iDocSync
    ''' <summary>
    ''' What the export of the historical index to iDoc wrote: the listing and image counts and any errors.
    ''' </summary>
    Public Class iDocHistoricalIndexExportResults
        Public Property Errors As New List(Of String)
        Public Property ExportedDocumentCount As Integer
        Public Property ExportedImageCount As Integer
    End Class

    ''' <summary>The listings written to historic.xml.</summary>
    Public Class HistoricalIndexListings
        Public Property Listings As List(Of HistoricalIndexExportListing)
    End Class

    Public Class HistoricalIndexExportListing
        Public Property HistoricalIndexListingId As String
        Public Property Name As String
        Public Property IsRestricted As String
        Public Property ParentId As Integer
    End Class

    ''' <summary>The images written to historic_images.xml.</summary>
    Public Class HistoricalIndexImages
        Public Property Images As List(Of HistoricalIndexImageRecord)
    End Class

    Public Class HistoricalIndexImageRecord
        Public Property HistoricalIndexListingId As String
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property PageNumber As String
    End Class
End Namespace
