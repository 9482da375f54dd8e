Imports System.Net.Mail

Namespace DocuProCommon.Validators
    Public Class EmailValidator
        ''' <summary>
        ''' True when the text is one plain address (local part, "@", domain with a dot), without a display name.
        ''' </summary>
        Public Shared Function IsEmailValid(emailAddress As String) As Boolean
            If String.IsNullOrWhiteSpace(emailAddress) Then Return False
            Try
                Dim parsed As New MailAddress(emailAddress)
                Return parsed.Address = emailAddress.Trim() AndAlso parsed.Host.Contains(".")
            Catch ex As FormatException
                Return False
            End Try
        End Function
    End Class
End Namespace
