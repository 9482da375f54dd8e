Namespace DocuProCommon.POCO.iDocMaster
    ''' <summary>
    ''' A user's subscription to the document alerts of a county.
    ''' </summary>
    Public Class DocumentAlert
        Public Property DocumentAlertId As Integer
        Public Property UserId As Integer
        Public Property CountyId As Integer
    End Class
End Namespace
