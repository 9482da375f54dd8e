Namespace DocuProCommon.Core
    ''' <summary>
    ''' Text for reports: amounts, address blocks and initials.
    ''' </summary>
    Public NotInheritable Class FormatHelpers
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The consideration and the mortgage amount that are set and not zero, as currency, joined with " / ";
        ''' "" when neither is.
        ''' </summary>
        Public Shared Function FormatConsiderationMortgageString(consideration As Decimal?, mortgageAmount As Decimal?) As String
            Return String.Join(" / ", {consideration, mortgageAmount}.Where(Function(a) a.GetValueOrDefault() <> 0D).Select(Function(a) FormatCurrency(a.Value)))
        End Function

        ''' <summary>
        ''' The name, the address lines and "City, ST Zip", one a line (CR LF); blank parts are left out.
        ''' </summary>
        Public Shared Function FormatAddress(addressLine1 As String, addressLine2 As String, city As String, state As String, zip As String, name As String) As String
            Dim stateZip = $"{state} {zip}".Trim()
            Dim lastLine = String.Join(", ", {city, stateZip}.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).Select(Function(p) p.Trim()))
            Return String.Join(vbCrLf, {name, addressLine1, addressLine2, lastLine}.Where(Function(l) Not String.IsNullOrWhiteSpace(l)).Select(Function(l) l.Trim()))
        End Function

        ''' <summary>
        ''' The first letter of each word of the name, in capitals: "Jane q. Clerk" gives "JQC"; Nothing gives "".
        ''' </summary>
        Public Shared Function FormatInitials(fullName As String) As String
            If String.IsNullOrWhiteSpace(fullName) Then Return String.Empty
            Return String.Concat(fullName.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(w) Char.ToUpper(w(0))))
        End Function
    End Class
End Namespace
