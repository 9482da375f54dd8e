Imports System.Runtime.CompilerServices

Namespace DocuProCommon.Core.Extensions
    Public Module StringExtensions
        Private ReadOnly _invalidWindowsCharacters As Char() = "\/:*?""<>|".ToCharArray()

        ''' <summary>
        ''' The text with each character that Windows forbids in a file or folder name (\ / : * ? " &lt; &gt; |
        ''' and control characters) replaced by the replacement.
        ''' </summary>
        <Extension>
        Public Function ReplaceInvalidWindowsCharacters(value As String, replacement As String) As String
            Dim result As New Text.StringBuilder()
            For Each c In value
                If Char.IsControl(c) OrElse _invalidWindowsCharacters.Contains(c) Then result.Append(replacement) Else result.Append(c)
            Next
            Return result.ToString()
        End Function
    End Module
End Namespace
