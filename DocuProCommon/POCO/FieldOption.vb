Namespace DocuProCommon.POCO
    ''' <summary>
    ''' One entry of the option list of a field on a form.
    ''' </summary>
    Public Class FieldOption
        Public Property FieldOptionId As Integer
        Public Property FormId As Integer
        Public Property FieldName As String
        Public Property OptionValue As String
        Public Property SortOrder As Integer
    End Class
End Namespace
