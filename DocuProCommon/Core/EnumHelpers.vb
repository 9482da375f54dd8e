Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace DocuProCommon.Core
    Public Module EnumHelpers
        ''' <summary>
        ''' The text of the member's Description attribute, or the member's name where it has none.
        ''' </summary>
        <Extension>
        Public Function GetEnumDescription(value As [Enum]) As String
            Dim field = value.GetType().GetField(value.ToString())
            Dim description = If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(description Is Nothing, value.ToString(), description.Description)
        End Function
    End Module
End Namespace
