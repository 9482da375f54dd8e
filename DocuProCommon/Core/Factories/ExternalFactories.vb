Imports System.IO
Imports System.Net
Imports Renci.SshNet

Namespace DocuProCommon.Core.Factories
    ''' <summary>
    ''' How Send turns its data into the bytes it uploads. With either member a Stream (all of it, from the
    ''' start) or a byte array is sent as it is.
    ''' </summary>
    Public Enum ExternalFactoryConversionType
        None
        RawBinary
    End Enum

    ''' <summary>
    ''' How an FTP upload moves its data. Both members give a binary (image) transfer over a passive data
    ''' connection; SFTP has no such modes.
    ''' </summary>
    Public Enum FTPMode
        Binary
        Passive
    End Enum

    ''' <summary>
    ''' The login for an upload. Address is the host, optionally with ":port", followed by the folder, e.g.
    ''' "127.0.0.1/upload"; the folder is taken from the login folder, as in an ftp:// address.
    ''' </summary>
    Public Class FTPCredential
        Public Property Username As String
        Public Property Password As String
        Public Property Address As String
    End Class

    ''' <summary>
    ''' What an upload did: Successful, a Message, and the error messages of a failure (empty on success).
    ''' </summary>
    Public Class AExportResult
        Public Property Successful As Boolean
        Public Property Message As String
        Public Property ErrorMessages As New List(Of String)
    End Class

    ''' <summary>
    ''' Uploads data as the file FileName into the folder of the credential's address. Send never throws: a failed
    ''' upload gives an unsuccessful result with the errors.
    ''' </summary>
    Public MustInherit Class AExternalFactory
        Protected ReadOnly FileName As String
        Protected ReadOnly Credential As FTPCredential

        ''' <param name="connectionString">The county database of the export; the upload itself does not use it.</param>
        Protected Sub New(connectionString As String, fileName As String, credential As FTPCredential)
            Me.FileName = fileName
            Me.Credential = credential
        End Sub

        Public Function Send(Of T)(data As T, conversionType As ExternalFactoryConversionType, mode As FTPMode) As AExportResult
            Try
                Dim target = Upload(_ToBytes(data))
                Return New AExportResult With {.Successful = True, .Message = $"Uploaded {FileName} to {target}."}
            Catch ex As Exception
                Dim result As New AExportResult With {.Message = $"Upload of {FileName} to {Credential.Address} failed: {ex.Message}"}
                Dim current As Exception = ex
                While current IsNot Nothing
                    result.ErrorMessages.Add(current.Message)
                    current = current.InnerException
                End While
                Return result
            End Try
        End Function

        ''' <summary>
        ''' Sends the bytes and returns where they went; throws when the upload fails.
        ''' </summary>
        Protected MustOverride Function Upload(content As Byte()) As String

        ''' <summary>
        ''' The address of the file: the credential's address (given the scheme when it has none) plus FileName.
        ''' </summary>
        Protected Function TargetUri(scheme As String) As Uri
            Dim address = Credential.Address.Trim()
            If Not address.Contains("://") Then address = $"{scheme}://{address}"
            Return New Uri(New Uri(address.TrimEnd("/"c) & "/"), Uri.EscapeDataString(FileName))
        End Function

        Private Shared Function _ToBytes(data As Object) As Byte()
            If TypeOf data Is Byte() Then Return DirectCast(data, Byte())
            If TypeOf data Is MemoryStream Then Return DirectCast(data, MemoryStream).ToArray()
            Dim stream = TryCast(data, Stream)
            If stream Is Nothing Then Throw New ArgumentException($"Only a Stream or a byte array can be sent, not {If(data?.GetType().Name, "Nothing")}.")
            stream.Position = 0
            Using copy As New MemoryStream()
                stream.CopyTo(copy)
                Return copy.ToArray()
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Uploads over FTP (the framework's FtpWebRequest).
    ''' </summary>
    Public Class ZipExportFTPFactory
        Inherits AExternalFactory

        Public Sub New(connectionString As String, fileName As String, credential As FTPCredential)
            MyBase.New(connectionString, fileName, credential)
        End Sub

        Protected Overrides Function Upload(content As Byte()) As String
            Dim target = TargetUri("ftp")
            Dim request = DirectCast(WebRequest.Create(target), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.Credentials = New NetworkCredential(Credential.Username, Credential.Password)
            request.UseBinary = True
            request.UsePassive = True
            request.ContentLength = content.Length
            Using requestStream = request.GetRequestStream()
                requestStream.Write(content, 0, content.Length)
            End Using
            Using response = DirectCast(request.GetResponse(), FtpWebResponse)
                If response.StatusCode <> FtpStatusCode.ClosingData AndAlso response.StatusCode <> FtpStatusCode.FileActionOK Then
                    Throw New WebException($"The FTP server answered {CInt(response.StatusCode)} {response.StatusDescription}")
                End If
            End Using
            Return target.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Uploads over SFTP (SSH.NET), replacing a file of the same name.
    ''' </summary>
    Public Class FileExportSFTPFactory
        Inherits AExternalFactory

        Private Const DefaultPort As Integer = 22

        Public Sub New(connectionString As String, fileName As String, credential As FTPCredential)
            MyBase.New(connectionString, fileName, credential)
        End Sub

        Protected Overrides Function Upload(content As Byte()) As String
            Dim target = TargetUri("sftp")
            Dim remotePath = Uri.UnescapeDataString(target.AbsolutePath).TrimStart("/"c)
            Using client As New SftpClient(target.Host, If(target.Port > 0, target.Port, DefaultPort), Credential.Username, Credential.Password)
                client.Connect()
                Using stream As New MemoryStream(content)
                    client.UploadFile(stream, remotePath, True)
                End Using
                client.Disconnect()
            End Using
            Return target.ToString()
        End Function
    End Class
End Namespace
