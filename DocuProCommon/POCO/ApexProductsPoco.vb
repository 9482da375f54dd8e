Namespace DocuProCommon.POCO.ApexProducts
    ''' <summary>
    ''' A sync run in the merged log of document and historical-index syncs; LogType tells which.
    ''' </summary>
    Public Class iDocSyncLogEntry
        Public Property LogType As String
        Public Property CustomerId As Long
        Public Property StartTime As Date
        Public Property EndTime As Date?
        Public Property ItemCount As Integer
        Public Property Message As String
    End Class
End Namespace
