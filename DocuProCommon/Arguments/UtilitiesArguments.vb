Imports DocuProCommon.Enums

Namespace DocuProCommon.Arguments
    ''' <summary>
    ''' One event log entry: a title and details, the kind and id of the item it concerns, and who
    ''' logged it from where.
    ''' </summary>
    Public Class EventLogArgs
        Public Property Title As String
        Public Property Details As String
        Public Property ItemType As EventItemTypes
        Public Property ItemId As Integer
        Public Property UserId As Integer
        Public Property Workstation As String
        ''' <summary>
        ''' Left unset, this stays the default of Date, midnight of 1 January 0001.
        ''' </summary>
        Public Property EntryDateTime As Date
    End Class

    ''' <summary>
    ''' The id of the export profile to copy, the name its copy gets, and a workstation name.
    ''' </summary>
    Public Class CopyExportProfileArgs
        Public Property ProfileIdToCopy As Integer
        Public Property NewProfileName As String
        Public Property WorkstationName As String
    End Class

    ''' <summary>
    ''' The row that tells which server and database version a county runs.
    ''' </summary>
    Public Class DPServerInfoArgs
        ''' <summary>
        ''' CountyID is text, unlike the numeric ids elsewhere in these arguments; the three fields
        ''' match CountyServerInfoEntity without its id and UpdatedDate.
        ''' </summary>
        Public Property CountyID As String
        Public Property ServerName As String
        Public Property SQLServerVersion As String
    End Class

    ''' <summary>
    ''' The inventory row of a workstation and its Windows user.
    ''' </summary>
    Public Class UpdateWorkstationDetailsArgs
        ''' <summary>
        ''' Every field is text, IsInternetConnected included; they match
        ''' CountyWorkstationDetailEntity without its id and UpdatedDate.
        ''' </summary>
        Public Property CustomerId As String
        Public Property WindowsUser As String
        Public Property WorkstationName As String
        Public Property CPU As String
        Public Property CPUArchitechture As String
        Public Property Memory As String
        Public Property OperatingSystem As String
        Public Property Domain As String
        Public Property ComputerDescription As String
        Public Property ScreenResolution As String
        Public Property IsInternetConnected As String
        Public Property DocuProVersion As String
        Public Property MaxDotNetVersion As String
        Public Property ShellVersion As String
    End Class
End Namespace
