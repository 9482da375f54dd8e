Namespace DocuProCommon.POCO.Lookups
    ''' <summary>
    ''' An entry of a pick list: the number stored and the text shown.
    ''' </summary>
    Public Class StandardComboBoxItem
        Public Property Value As Integer
        Public Property DisplayText As String

        Public Sub New()
        End Sub

        Public Sub New(value As Integer, displayText As String)
            Me.Value = value
            Me.DisplayText = displayText
        End Sub
    End Class
End Namespace
