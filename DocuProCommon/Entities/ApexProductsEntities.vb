Namespace DocuProCommon.Entities.ApexProducts
    ''' <summary>
    ''' A document alert e-mail sent to a customer's user.
    ''' </summary>
    Public Class DocumentAlertNotificationEntity
        Public Property DocumentAlertNotificationId As Integer
        Public Property CustomerId As Long
        Public Property EmailAddress As String
        Public Property DocumentCount As Integer
        Public Property NotificationDate As Date
    End Class

    ''' <summary>
    ''' One document sync run of a customer; EndTime and the counts are filled when it ends.
    ''' </summary>
    Public Class iDocSyncHistoryEntity
        Public Property iDocSyncHistoryId As Integer
        Public Property CustomerId As Long
        Public Property StartTime As Date
        Public Property EndTime As Date?
        Public Property ItemCount As Integer
        Public Property Message As String
    End Class

    Public Class HistoricalIndexSyncHistoryEntity
        Public Property HistoricalIndexSyncHistoryId As Integer
        Public Property CustomerId As Long
        Public Property StartTime As Date
        Public Property EndTime As Date?
        Public Property ItemCount As Integer
        Public Property Message As String
    End Class

    ''' <summary>
    ''' The database server a county runs, as it last reported it.
    ''' </summary>
    Public Class CountyServerInfoEntity
        Public Property CountyServerInfoId As Integer
        Public Property CountyID As String
        Public Property ServerName As String
        Public Property SQLServerVersion As String
        Public Property UpdatedDate As Date
    End Class

    ''' <summary>
    ''' A workstation of a county (customer) and its Windows user, as it last reported itself.
    ''' </summary>
    Public Class CountyWorkstationDetailEntity
        Public Property CountyWorkstationDetailId As Integer
        Public Property CustomerId As String
        Public Property WindowsUser As String
        Public Property WorkstationName As String
        Public Property CPU As String
        Public Property CPUArchitechture As String
        Public Property Memory As String
        Public Property OperatingSystem As String
        Public Property Domain As String
        Public Property ComputerDescription As String
        Public Property ScreenResolution As String
        Public Property IsInternetConnected As String
        Public Property DocuProVersion As String
        Public Property MaxDotNetVersion As String
        Public Property ShellVersion As String
        Public Property UpdatedDate As Date
    End Class
End Namespace
