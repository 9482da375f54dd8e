Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports MySql.Data.MySqlClient

' STUB: a stand-in for the eRecording plugin service (a server of the product's vendor that cannot be had). It
' listens on loopback over SOAP (BasicHttpBinding), takes a PRIA request (REQUEST_GROUP XML) and answers a PRIA
' response (RESPONSE_GROUP XML): the package identifier it received, or, when the request is not a valid PRIA
' package, a RECORDING_ERROR saying what is wrong. A valid package it records as a new ePackage (its number, status
' new) in the county database of the connection string it is given, as the real service does; it checks no credentials.
Namespace ERecordingPlugin
    <ServiceContract(Namespace:="http://tempuri.org/", Name:="IERecordingPlugin")>
    Public Interface IERecordingPlugin
        <OperationContract()>
        Function SubmitPackage(requestXml As String, userName As String, password As String) As String
    End Interface

    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Public Class ERecordingPluginService
        Implements IERecordingPlugin, IDisposable

        Private ReadOnly _host As ServiceHost
        Private ReadOnly _connectionString As String

        ''' <summary>Where the service listens: http://127.0.0.1:(a free port)/ERecordingPlugin.</summary>
        Public ReadOnly Property Address As EndpointAddress

        ''' <summary>
        ''' Starts listening on a free loopback port; accepted packages go to the database of the connection string.
        ''' </summary>
        Public Sub New(connectionString As String)
            _connectionString = connectionString
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Address = New EndpointAddress($"http://127.0.0.1:{port}/ERecordingPlugin")
            ' Requests carry whole base64 TIFF images.
            Dim binding As New BasicHttpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue}
            binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
            _host = New ServiceHost(Me)
            _host.AddServiceEndpoint(GetType(IERecordingPlugin), binding, Address.Uri)
            _host.Open()
        End Sub

        Public Function SubmitPackage(requestXml As String, userName As String, password As String) As String Implements IERecordingPlugin.SubmitPackage
            Dim identifier As String = Nothing
            Dim problem = _FindProblem(requestXml, identifier)
            Dim status As New XElement("STATUS", New XAttribute("_Condition", If(problem Is Nothing, "Success", "Failure")))
            If problem Is Nothing Then _RecordPackage(identifier)
            If problem IsNot Nothing Then status.Add(New XElement("RECORDING_ERROR", New XAttribute("_Code", "InvalidPackage"), New XAttribute("_Description", problem)))
            Return New XElement("RESPONSE_GROUP", New XAttribute("PRIAVersionIdentifier", "2.4.1"),
                New XElement("RESPONSE", New XAttribute("ResponseDateTime", Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                    New XElement("RESPONSE_DATA", New XElement("PRIA_RESPONSE", New XElement("PACKAGE", New XAttribute("_Identifier", If(identifier, "")))))),
                status).ToString()
        End Function

        ''' <summary>
        ''' Adds the package as the county's database gets it: its number, no vendor yet, status new (ERecordingDal.NewPackageStatusId).
        ''' </summary>
        Private Sub _RecordPackage(identifier As String)
            Using connection As New MySqlConnection(_connectionString),
                  command As New MySqlCommand("INSERT INTO `EPackages` (`PackageNumber`, `EVendorId`, `StatusId`) VALUES (@number, @vendor, @status)", connection)
                command.Parameters.AddWithValue("@number", identifier)
                command.Parameters.AddWithValue("@vendor", 0)
                command.Parameters.AddWithValue("@status", 1)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' What makes the request no valid PRIA package (Nothing when it is one): a REQUEST_GROUP whose PACKAGE has an
        ''' identifier and documents, each with a document type and embedded files that are base64 TIFF images.
        ''' </summary>
        Private Shared Function _FindProblem(requestXml As String, ByRef identifier As String) As String
            Dim root As XElement
            Try
                root = XElement.Parse(requestXml)
            Catch ex As Xml.XmlException
                Return "The request is not XML."
            End Try
            If root.Name.LocalName <> "REQUEST_GROUP" Then Return "The request is not a PRIA REQUEST_GROUP."
            Dim package = root.Element("REQUEST")?.Element("PRIA_REQUEST")?.Element("PACKAGE")
            If package Is Nothing Then Return "The request has no PACKAGE."
            identifier = CStr(package.Attribute("_Identifier"))
            If String.IsNullOrWhiteSpace(identifier) Then Return "The PACKAGE has no _Identifier."
            If Not package.Elements("PRIA_DOCUMENT").Any() Then Return "The PACKAGE has no PRIA_DOCUMENT."
            For Each document In package.Elements("PRIA_DOCUMENT")
                Dim sequence = CStr(document.Attribute("RecordableDocumentSequenceIdentifier"))
                If String.IsNullOrWhiteSpace(CStr(document.Attribute("RecordableDocumentType"))) Then Return $"PRIA_DOCUMENT {sequence} has no RecordableDocumentType."
                If Not document.Elements("EMBEDDED_FILE").Any() Then Return $"PRIA_DOCUMENT {sequence} has no EMBEDDED_FILE."
                For Each embedded In document.Elements("EMBEDDED_FILE")
                    If Not _IsBase64Tiff(embedded) Then Return $"EMBEDDED_FILE {CStr(embedded.Attribute("EmbeddedFileName"))} of PRIA_DOCUMENT {sequence} is not a base64 TIFF image."
                Next
            Next
            Return Nothing
        End Function

        Private Shared Function _IsBase64Tiff(embedded As XElement) As Boolean
            If CStr(embedded.Attribute("MIMEType")) <> "image/tiff" OrElse CStr(embedded.Attribute("FileEncodingType")) <> "base64" Then Return False
            Dim content = embedded.Element("DOCUMENT")?.Value
            If content Is Nothing Then Return False
            Dim bytes As Byte()
            Try
                bytes = Convert.FromBase64String(content)
            Catch ex As FormatException
                Return False
            End Try
            ' A TIFF file starts with "II*" NUL (little-endian) or "MM" NUL "*" (big-endian).
            Return bytes.Length > 8 AndAlso ((bytes(0) = &H49 AndAlso bytes(1) = &H49 AndAlso bytes(2) = 42 AndAlso bytes(3) = 0) OrElse
                                             (bytes(0) = &H4D AndAlso bytes(1) = &H4D AndAlso bytes(2) = 0 AndAlso bytes(3) = 42))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _host.State = CommunicationState.Opened Then _host.Close() Else _host.Abort()
        End Sub
    End Class
End Namespace
