Imports DocuPro.Common.Commands
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Core
Imports DocuProCommon.POCO.Lookups

Namespace Processors
    ''' <summary>
    ''' Builds combo-box items for the MaritalStatus enum. Each value is paired with the description
    ''' text from GetEnumDescription. The processor holds no state, so the parameterless constructor
    ''' does nothing.
    ''' </summary>
    Public Class DeathRecordsProcessor

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MillionDollarMethods)>
        Public Sub New()

        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.MillionDollarMethods)>
        Public Function GetMaritalStatusTypes() As List(Of StandardComboBoxItem)
            Dim maritalStatusItems As New List(Of StandardComboBoxItem)
            ' Enum.GetValues yields every member sorted by underlying value, so the list follows
            ' numeric order rather than declaration order.
            For Each status As MaritalStatus In [Enum].GetValues(GetType(MaritalStatus))
                ' The enum value itself is passed as the item's first argument, and its
                ' description as the second.
                maritalStatusItems.Add(New StandardComboBoxItem(status, status.GetEnumDescription()))
            Next
            ' A new list is built on every call, so a caller may change it without affecting later
            ' calls.
            Return maritalStatusItems
        End Function

    End Class
End Namespace
