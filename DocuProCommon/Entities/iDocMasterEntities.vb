Namespace DocuProCommon.Entities.iDocMaster
    ''' <summary>
    ''' A county in the iDoc registry: where its iDoc database and images are, and its document alert state.
    ''' </summary>
    Public Class CountyEntity
        Public Property CountyId As Integer
        Public Property CountyKey As String
        Public Property Name As String
        Public Property CustomerId As Integer
        Public Property DatabaseServer As String
        Public Property DatabaseName As String
        Public Property ImagePath As String
        Public Property DocumentAlertsEnabled As Boolean
        Public Property LastDocAlertDate As Date?
    End Class

    ''' <summary>
    ''' A registry user (a subscriber to document alerts).
    ''' </summary>
    Public Class UserEntity
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property EmailAddress As String
    End Class

    ''' <summary>
    ''' A document that an alert was sent for.
    ''' </summary>
    Public Class DocumentAlertHistoryEntity
        Public Property DocumentAlertHistoryId As Integer
        Public Property DocumentAlertId As Integer
        Public Property DocumentId As Integer
        Public Property AlertDate As Date
    End Class
End Namespace
