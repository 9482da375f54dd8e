Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A row of the error log.
    ''' </summary>
    Public Class ErrorLogEntity
        Public Property ErrorLogId As Integer
        Public Property ErrorDate As Date
        Public Property ErrorMessage As String
        Public Property StackTrace As String
        Public Property UserName As String
        Public Property WorkstationName As String
        Public Property Emailed As Boolean
        Public Property EmailedDate As Date?
    End Class
End Namespace
