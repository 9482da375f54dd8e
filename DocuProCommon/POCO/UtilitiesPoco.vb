Imports DocuProCommon.Enums

Namespace DocuProCommon.POCO
    ''' <summary>
    ''' PagesToPrint is not initialised, so it is Nothing until set; DisplayString is the text form
    ''' shown to the user.
    ''' </summary>
    Public Class ParsePrintRangeResults
        Public Property PagesToPrint As List(Of Integer)
        Public Property DisplayString As String
    End Class

    Public Class MenuItemShortcut
        Public Property DisplayText As String
        Public Property MenuItemID As MenuItems
        Public Property MenuItemTypeID As MenuItemTypes
        Public Property SecurityKey As String
    End Class

    ''' <summary>
    ''' Pairs one text with one number, for lists that need both values.
    ''' </summary>
    Public Class StringIntegerContainer
        Public Property StringValue As String
        Public Property IntegerValue As Integer
    End Class
End Namespace

Namespace DocuProCommon.POCO.Lookups
    ''' <summary>
    ''' Declared in this file but placed in the Lookups namespace alongside the other pick-list
    ''' items.
    ''' </summary>
    Public Class StateDropDownItem
        Public Property StateId As Integer
        Public Property Abbreviation As String
        Public Property Name As String
    End Class
End Namespace
