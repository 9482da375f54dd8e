Imports System.Xml.Serialization

' A PRIA eRecording response: RESPONSE_GROUP XML. Only the parts the G2G submission reads are here: the package
' identifier the service answers with, and the recording errors of a rejected package.
Namespace DocuProCommon.PRIA
    <XmlRoot("RESPONSE_GROUP")>
    Public Class RESPONSE_GROUP
        Public Property RESPONSE As RESPONSE_GROUPRESPONSE
        Public Property STATUS As RESPONSE_GROUPSTATUS
    End Class

    Public Class RESPONSE_GROUPRESPONSE
        Public Property RESPONSE_DATA As RESPONSE_GROUPRESPONSERESPONSE_DATA
    End Class

    Public Class RESPONSE_GROUPRESPONSERESPONSE_DATA
        Public Property PRIA_RESPONSE As RESPONSE_GROUPRESPONSERESPONSE_DATAPRIA_RESPONSE
    End Class

    Public Class RESPONSE_GROUPRESPONSERESPONSE_DATAPRIA_RESPONSE
        Public Property PACKAGE As RESPONSE_GROUPRESPONSERESPONSE_DATAPRIA_RESPONSEPACKAGE
    End Class

    Public Class RESPONSE_GROUPRESPONSERESPONSE_DATAPRIA_RESPONSEPACKAGE
        <XmlAttribute> Public Property _Identifier As String
    End Class

    ''' <summary>
    ''' RECORDING_ERROR is Nothing when the response has none.
    ''' </summary>
    Public Class RESPONSE_GROUPSTATUS
        <XmlElement> Public Property RECORDING_ERROR As RESPONSE_GROUPSTATUSRECORDING_ERROR()
    End Class

    Public Class RESPONSE_GROUPSTATUSRECORDING_ERROR
        <XmlAttribute> Public Property _Description As String
    End Class
End Namespace
