Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A document or document image waiting to be sent to iDoc. TypeID 1 is a document, 2 an image; ActionID 2 is
    ''' new or changed, 3 removed. Checked rows were handled (Message says how) and are not sent again.
    ''' </summary>
    Public Class RecordSyncQueueEntity
        Public Property RecordSyncID As Integer
        Public Property DocumentID As Integer
        Public Property DocumentNumber As String
        Public Property DepartmentName As String
        Public Property ImageID As Integer?
        Public Property TypeID As Integer
        Public Property ActionID As Integer
        Public Property ProcessID As Integer
        Public Property DateTimeStamp As Date
        Public Property Checked As Boolean
        Public Property Message As String
    End Class

    ''' <summary>
    ''' A historical-index listing (TypeID 3) or listing image (TypeID 4) waiting to be sent to iDoc.
    ''' </summary>
    Public Class HistoricalIndexRecordSyncQueueEntity
        Public Property RecordSyncID As Integer
        Public Property HistoricalIndexListingID As Integer
        Public Property HistoricalIndexImageID As Integer?
        Public Property TypeID As Integer
        Public Property ActionID As Integer
        Public Property ProcessID As Integer
        Public Property DateTimeStamp As Date
        Public Property Checked As Boolean
        Public Property Message As String
    End Class
End Namespace

Namespace DocuProCommon.Arguments
    Public Class AddSyncQueueRecordArgs
        Public Property QueueRecord As Entities.RecordSyncQueueEntity
    End Class
End Namespace

Namespace DocuProCommon.iDocSync
    ''' <summary>
    ''' A historical-index listing as the records system sends it to iDoc, with its images.
    ''' </summary>
    Public Class HistoricalIndex
        Public Property DocumentProListingId As Integer
        Public Property Name As String
        Public Property ParentId As Integer?
        Public Property Images As New List(Of HistoricalIndexImage)
    End Class
End Namespace

Namespace DocuProCommon.POCO.iDocCounty
    ''' <summary>
    ''' One document or image to send to iDoc, with the queue rows it settles.
    ''' </summary>
    Public Class RecordSyncQueueProcessArgs
        Public Property SyncQueueIdsForItem As List(Of Integer)
        Public Property DocumentArgs As DocumentArgs
        Public Property ImageArgs As ImageArgs
        Public Property SyncQueueRecord As Entities.RecordSyncQueueEntity
    End Class

    Public Class HistoricalIndexSyncQueueProcessArgs
        Public Property SyncQueueIdsForItem As List(Of Integer)
        Public Property ListingArgs As HistoricalIndexArgs
        Public Property ImageArgs As HistoricalIndexImageArgs
        Public Property SyncQueueRecord As Entities.HistoricalIndexRecordSyncQueueEntity
    End Class

    Public Class DocumentArgs
        Public Property CountyKey As String
        Public Property Document As iDocSync.Document
    End Class

    Public Class ImageArgs
        Public Property Image As Entities.ImageEntity
        Public Property DocumentNumber As String
        Public Property CountyKey As String
        Public Property DepartmentName As String
        Public Property ImageAsBase64String As String
    End Class

    Public Class HistoricalIndexArgs
        Public Property CountyKey As String
        Public Property HistoricalIndex As iDocSync.HistoricalIndex
    End Class

    Public Class HistoricalIndexImageArgs
        Public Property Image As Entities.HistoricalIndexImageEntity
        Public Property CountyKey As String
        Public Property ImageAsBase64String As String
        Public Property ListingName As String
        Public Property DocumentProListingId As Integer
        Public Property ListingParentId As Integer
    End Class
End Namespace
