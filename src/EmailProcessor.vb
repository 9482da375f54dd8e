' Checks a list of email addresses against the shared email validator and reports whether at least
' one of them fails.
Imports System.Net.Mail
Imports DocuProCommon
Imports DocuProCommon.Core

Namespace Processors
Public Class EmailProcessor

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NothingToTest)>
    Public Sub New()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NothingToTest)>
    Public Sub New(ByVal connectionString As String)
    End Sub

    Public Function AreAnyEmailAddressesInvalid(emailAddresses As List(Of String)) As Boolean
        ' Any stops at the first failing address; an empty list gives False, and a Nothing list
        ' throws ArgumentNullException.
        Return emailAddresses.Any(Function(emailAddress) Not Validators.EmailValidator.IsEmailValid(emailAddress))
    End Function

End Class
End Namespace
