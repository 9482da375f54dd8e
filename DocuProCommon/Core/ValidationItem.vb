Imports DocuProCommon.Enums

Namespace DocuProCommon.Core
    ''' <summary>
    ''' One message of a validation, with its severity and the id of the item it concerns (0 for none).
    ''' </summary>
    Public Class ValidationItem
        Public Property Message As String
        Public Property Severity As ErrorSeverity
        Public Property ItemId As Integer

        Public Sub New()
        End Sub

        Public Sub New(message As String, severity As ErrorSeverity, Optional itemId As Integer = 0)
            Me.Message = message
            Me.Severity = severity
            Me.ItemId = itemId
        End Sub
    End Class
End Namespace
