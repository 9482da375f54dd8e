Imports System.ServiceModel
Imports System.ServiceModel.Channels

Namespace DocuProCommon.Arguments
    ''' <summary>
    ''' A G2G run: the folders of "instrument_vendor" subfolders to submit, archive into and answer in, and
    ''' where the eRecording plugin service listens.
    ''' </summary>
    Public Class SubmitG2GPriaPackageArgs
        Public Property SubmissionFolder As String
        Public Property ArchiveFolder As String
        Public Property ResponseFolder As String
        Public Property Binding As Binding
        Public Property EndpointAddress As EndpointAddress
    End Class
End Namespace
