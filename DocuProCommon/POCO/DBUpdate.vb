Namespace DocuProCommon.POCO
    ''' <summary>
    ''' A line that tells the user what a pending database update changes.
    ''' </summary>
    Public Class DBUpdate
        Public Property Description As String

        Public Sub New()
        End Sub

        Public Sub New(description As String)
            Me.Description = description
        End Sub
    End Class
End Namespace
