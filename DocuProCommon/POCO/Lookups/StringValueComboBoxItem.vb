Namespace DocuProCommon.POCO.Lookups
    ''' <summary>
    ''' An entry of a pick list whose stored value is text.
    ''' </summary>
    Public Class StringValueComboBoxItem
        Public Property Value As String
        Public Property DisplayText As String

        Public Sub New()
        End Sub

        Public Sub New(value As String, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub
    End Class
End Namespace
