Imports System.IO

Namespace DocuProCommon.POCO
    ''' <summary>
    ''' One image file of a marriage licence for the export: its content as Base64 and the file's details.
    ''' </summary>
    Public Class MarriageExportImageInfo
        Public Property ImageId As Integer
        Public Property ImageAsBase64String As String
        Public Property ImageFileInfo As FileInfo
    End Class
End Namespace
