Imports System.Collections
Imports System.IO

' STUB: a small replacement for System.Management's WMI query classes, whose Mono build throws
' NotImplementedException. It answers the one query the processors make, "Select * from Win32_Processor",
' from this machine's /proc/cpuinfo: one object per physical processor, with Name and MaxClockSpeed (MHz).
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
        ''' Blocks of /proc/cpuinfo, one per logical processor, reduced to one per physical id.
        ''' </summary>
        Private Shared Function _ReadProcessors() As List(Of ManagementObject)
            Dim processors As New List(Of ManagementObject)
            Dim seen As New HashSet(Of String)
            For Each block In File.ReadAllText("/proc/cpuinfo").Split({vbLf & vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each line In block.Split(CChar(vbLf))
                    Dim colon = line.IndexOf(":"c)
                    If colon > 0 Then fields(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
                Next
                Dim physicalId As String = Nothing
                If Not fields.TryGetValue("physical id", physicalId) Then physicalId = processors.Count.ToString()
                If fields.ContainsKey("model name") AndAlso seen.Add(physicalId) Then
                    Dim speed As Double
                    Double.TryParse(If(fields.ContainsKey("cpu MHz"), fields("cpu MHz"), "0"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, speed)
                    processors.Add(New ManagementObject(New Dictionary(Of String, Object) From {
                        {"Name", fields("model name")}, {"MaxClockSpeed", CUInt(Math.Round(speed))}}))
                End If
            Next
            Return processors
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
