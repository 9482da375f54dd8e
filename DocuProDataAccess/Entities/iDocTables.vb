Namespace DocuProDataAccess.Entities
    ' The rows of the county iDoc, iDoc registry and vendor tables whose DocuProCommon classes share a simple name
    ' with other mapped classes (EF6 allows one class per simple name in a model); the DALs copy between them.

    Public Class iDocCountyDocumentRow
        Public Property DocumentId As Integer
        Public Property DocumentProDocumentId As Integer
        Public Property DocumentNumber As String
        Public Property DepartmentName As String
        Public Property LastUpdated As Date?
    End Class

    Public Class iDocCountyImageRow
        Public Property ImageId As Integer
        Public Property DocumentId As Integer
        Public Property RelativePath As String
        Public Property Filename As String
        Public Property PageNumber As Integer?
    End Class

    Public Class iDocCountyHistoricalIndexRow
        Public Property HistoricalIndexId As Integer
        Public Property DocumentProListingId As Integer
        Public Property ParentId As Integer?
        Public Property Name As String
    End Class

    Public Class iDocCountyHistoricalIndexImageRow
        Public Property HistoricalIndexImageId As Integer
        Public Property HistoricalIndexId As Integer
        Public Property RelativePath As String
        Public Property Filename As String
        Public Property PageNumber As Integer
    End Class

    Public Class iDocMasterUserRow
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property EmailAddress As String
    End Class

    ''' <summary>
    ''' A customer (county) of the vendor: its key and the DocuPro version assigned to it.
    ''' </summary>
    Public Class ApexCustomerRow
        Public Property CustomerId As Long
        Public Property CustomerKey As String
        Public Property Name As String
        Public Property AssignedDocuProVersion As String
    End Class
End Namespace
