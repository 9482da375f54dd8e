Namespace DocuProCommon.Enums
    ''' <summary>
    ''' Which documents an iDoc export takes: those new or changed since the last sync (None), only validated ones
    ''' (Validated), or all of them with every image (Archive; FullExport is its other name).
    ''' </summary>
    Public Enum iDocExportFilterOptions
        None = 0
        Validated = 1
        Archive = 2
        FullExport = 2
    End Enum

    ''' <summary>
    ''' The protocol an iDoc export uploads its archive with.
    ''' </summary>
    Public Enum FTPTransferMode
        FTP = 0
        SFTP = 1
    End Enum
End Namespace
