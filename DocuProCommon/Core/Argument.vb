Namespace DocuProCommon.Core
    ''' <summary>
    ''' Guards for the arguments of public methods.
    ''' </summary>
    Public NotInheritable Class Argument
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws ArgumentException when the value is Nothing, empty or only white space.
        ''' </summary>
        Public Shared Sub IsNotNullOrWhiteSpace(value As String, paramName As String)
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException("The value must not be blank.", paramName)
        End Sub
    End Class
End Namespace
