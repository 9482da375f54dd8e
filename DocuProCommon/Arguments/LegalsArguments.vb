Namespace DocuProCommon.Arguments
    ''' <summary>
    ''' The city whose name changed, its name before and after, and the user and workstation that
    ''' made the change.
    ''' </summary>
    Public Class CityNameChangedArgs
        Public Property CityId As Integer
        Public Property OriginalName As String
        Public Property NewName As String
        Public Property UserId As Integer
        Public Property WorkstationName As String
    End Class

    ''' <summary>
    ''' Same shape as CityNameChangedArgs, for a subdivision.
    ''' </summary>
    Public Class SubdivisionNameChangeArgs
        Public Property SubdivisionID As Integer
        Public Property OriginalName As String
        Public Property NewName As String
        Public Property UserId As Integer
        Public Property WorkstationName As String
    End Class
End Namespace
