Imports System.Collections

' STUB: a small replacement for System.Management's WMI query classes, whose Mono build throws
' NotImplementedException. It answers the one query the processors make, "Select * from Win32_Processor",
' from what lscpu says of this machine (x86 or Arm): one object per physical processor, with Name and MaxClockSpeed (MHz).
Namespace System.Management
    Public Class ManagementObjectSearcher
        Private ReadOnly _queryString As String

        Public Sub New(queryString As String)
            _queryString = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            If Not _queryString.Trim().Equals("Select * from Win32_Processor", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException($"Only the Win32_Processor query is answered here, not: {_queryString}")
            End If
            Return New ManagementObjectCollection(_ReadProcessors())
        End Function

        ''' <summary>
        ''' One per physical processor (socket) that lscpu lists: the first model name it gives (an Arm machine with two
        ''' kinds of cores has one for each) and the highest maximum MHz of its processors, or their current MHz without one.
        ''' </summary>
        Private Shared Function _ReadProcessors() As List(Of ManagementObject)
            Dim name = _Lscpu("").Select(Function(l) l.Trim()).FirstOrDefault(Function(l) l.StartsWith("Model name:"))?.Substring(11).Trim()
            Return _Lscpu("-p=SOCKET,MAXMHZ,MHZ").Where(Function(l) l <> "" AndAlso Not l.StartsWith("#")).Select(Function(l) l.Split(","c)).
                GroupBy(Function(f) f(0)).Select(Function(socket) New ManagementObject(New Dictionary(Of String, Object) From {
                    {"Name", name}, {"MaxClockSpeed", CUInt(Math.Round(socket.Max(Function(f) Val(If(f(1) <> "", f(1), f(2))))))}})).ToList()
        End Function

        Private Shared Function _Lscpu(arguments As String) As String()
            Dim start As New ProcessStartInfo("lscpu", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            start.EnvironmentVariables("LC_ALL") = "C" ' English labels and decimal points
            Using lscpu = Process.Start(start)
                Return lscpu.StandardOutput.ReadToEnd().Split(CChar(vbLf))
            End Using
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly _objects As List(Of ManagementObject)

        Friend Sub New(objects As List(Of ManagementObject))
            _objects = objects
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _objects.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObject
        Private ReadOnly _properties As Dictionary(Of String, Object)

        Friend Sub New(properties As Dictionary(Of String, Object))
            _properties = properties
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return _properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
