Imports System.ComponentModel

Namespace DocuProCommon.Enums
    ''' <summary>
    ''' Marital status of a decedent, as a death record states it.
    ''' </summary>
    Public Enum MaritalStatus
        <Description("Unknown")> Unknown = 0
        <Description("Never Married")> NeverMarried = 1
        <Description("Married")> Married = 2
        <Description("Married, but Separated")> Separated = 3
        <Description("Widowed")> Widowed = 4
        <Description("Divorced")> Divorced = 5
    End Enum
End Namespace
