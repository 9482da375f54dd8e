Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace DocuProCommon.Processors
    ''' <summary>
    ''' The eRecording plugin service: takes a PRIA request (REQUEST_GROUP XML) from a submitter and answers a
    ''' PRIA response (RESPONSE_GROUP XML).
    ''' </summary>
    <ServiceContract(Namespace:="http://tempuri.org/", Name:="IERecordingPlugin")>
    Public Interface IERecordingPlugin
        <OperationContract()>
        Function SubmitPackage(requestXml As String, userName As String, password As String) As String
    End Interface

    ''' <summary>
    ''' The client of the eRecording plugin service, on the binding and address the caller gives.
    ''' </summary>
    Public Class ERecordingPluginClient
        Inherits ClientBase(Of IERecordingPlugin)
        Implements IERecordingPlugin

        Public Sub New(binding As Binding, remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function SubmitPackage(requestXml As String, userName As String, password As String) As String Implements IERecordingPlugin.SubmitPackage
            Return Channel.SubmitPackage(requestXml, userName, password)
        End Function
    End Class
End Namespace
