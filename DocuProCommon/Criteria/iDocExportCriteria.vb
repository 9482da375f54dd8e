Imports DocuProCommon.Enums

Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' The settings of one iDoc export run: what to export, where to, and how to upload it.
    ''' </summary>
    Public Class iDocExportCriteria
        Public Property DebugMode As Boolean
        Public Property EnableLogging As Boolean
        Public Property BaseExportFolder As String
        ''' <summary>The time of the last successful export; Nothing exports everything.</summary>
        Public Property LastSyncDateTime As Date?
        Public Property FilterOption As iDocExportFilterOptions
        ''' <summary>Names the export: the option last_&lt;subset&gt;_sync and the archive &lt;subset&gt;Export_....zip.</summary>
        Public Property SubsetToExport As String
        Public Property LocalExport As Boolean
        Public Property FTPExport As Boolean
        ''' <summary>The size of the archive's pieces in millions of bytes; 0 for one piece.</summary>
        Public Property ArchiveSegmentSize As Integer
        Public Property FTPRetryCount As Integer
        Public Property FTPTransferMode As FTPTransferMode
        Public Property FTPHost As String
        Public Property FTPPort As Integer
        Public Property FTPUsername As String
        Public Property FTPPassword As String
        ''' <summary>The folder on the server, appended to the host as it is (e.g. "/upload").</summary>
        Public Property RemoteFTPPath As String
    End Class
End Namespace
