Namespace DocuProCommon.Arguments
    ''' <summary>
    ''' Export of the historical index (all top-level listings, or one listing) into ExportPath, optionally zipped.
    ''' </summary>
    Public Class ExportHistoricalIndexArgs
        Public Property HistoricalIndexId As Integer?
        Public Property IncludeRestricted As Boolean
        Public Property ExportPath As String
        Public Property CreateZip As Boolean
    End Class

    ''' <summary>
    ''' Export of the book vault (all top-level entries, or one entry) into ExportPath, optionally zipped.
    ''' </summary>
    Public Class ExportBookVaultArgs
        Public Property BookVaultId As Integer?
        Public Property IncludeRestricted As Boolean
        Public Property IncludeInactive As Boolean
        Public Property ExportPath As String
        Public Property CreateZip As Boolean
    End Class
End Namespace
