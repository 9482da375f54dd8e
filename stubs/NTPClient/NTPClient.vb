Imports System.Net
Imports System.Net.Sockets

' STUB: a small replacement for the outside NTPClient library, which no package registry serves. It makes a real
' SNTP request (RFC 4330, UDP port 123) to the host given and reads the server's transmit timestamp.
Namespace NTPClient
    Public Class NTPClient
        Private Const NtpPort As Integer = 123
        Private Const TimeoutMilliseconds As Integer = 3000
        Private Shared ReadOnly NtpEpoch As New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        Private ReadOnly _host As String

        Public Sub New(host As String)
            _host = host
        End Sub

        ''' <summary>
        ''' The server's transmit timestamp of the last answer, in local time.
        ''' </summary>
        Public ReadOnly Property TransmitTimestamp As Date

        ''' <summary>
        ''' Asks the server for the time. Throws when there is no valid answer in time. Setting this machine's
        ''' clock (updateSystemTime True) is not done by this stand-in.
        ''' </summary>
        Public Sub Connect(updateSystemTime As Boolean)
            If updateSystemTime Then Throw New NotSupportedException("This stand-in does not set the system clock.")

            Dim request(47) As Byte
            request(0) = &H1B ' leap indicator 0, version 3, mode 3 (client)
            Dim answer As Byte()
            Using client As New UdpClient()
                client.Client.ReceiveTimeout = TimeoutMilliseconds
                client.Connect(_host, NtpPort)
                client.Send(request, request.Length)
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                answer = client.Receive(remote)
            End Using

            If answer.Length < 48 OrElse (answer(0) And 7) <> 4 Then Throw New InvalidOperationException("The answer is not an NTP server reply.")
            If answer(1) = 0 Then Throw New InvalidOperationException("The NTP server refused the request (kiss-o'-death).")

            Dim seconds As ULong = _ReadUInt32(answer, 40)
            Dim fraction As ULong = _ReadUInt32(answer, 44)
            Dim milliseconds = seconds * 1000UL + (fraction * 1000UL >> 32)
            _TransmitTimestamp = NtpEpoch.AddMilliseconds(milliseconds).ToLocalTime()
        End Sub

        Private Shared Function _ReadUInt32(data As Byte(), offset As Integer) As UInteger
            Return (CUInt(data(offset)) << 24) Or (CUInt(data(offset + 1)) << 16) Or (CUInt(data(offset + 2)) << 8) Or data(offset + 3)
        End Function
    End Class
End Namespace
