Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' A business registration, filed as a recorded document.
    ''' </summary>
    Public Class BusinessRegistrationEntity
        Public Property BusinessRegistrationId As Integer
        Public Property DocumentId As Integer
        Public Property BusinessName As String
    End Class
End Namespace
