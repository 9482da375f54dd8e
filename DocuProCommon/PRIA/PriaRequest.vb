Imports System.Xml.Serialization

' A PRIA (Property Records Industry Association) eRecording request: REQUEST_GROUP XML, with data points as
' attributes and repeated elements side by side. Only the parts the G2G submission fills are here.
Namespace DocuProCommon.PRIA
    ''' <summary>
    ''' XmlRoot names the document element REQUEST_GROUP. Properties without attributes become child
    ''' elements named after the property, and properties marked XmlAttribute become attributes of
    ''' that element.
    ''' </summary>
    <XmlRoot("REQUEST_GROUP")>
    Public Class REQUEST_GROUP
        Public Property REQUESTING_PARTY As REQUEST_GROUPREQUESTING_PARTY
        Public Property RECEIVING_PARTY As REQUEST_GROUPRECEIVING_PARTY
        Public Property SUBMITTING_PARTY As REQUEST_GROUPSUBMITTING_PARTY
        Public Property REQUEST As REQUEST_GROUPREQUEST
        ''' <summary>
        ''' Written as an attribute of the root element, holding the version text the caller
        ''' supplies.
        ''' </summary>
        <XmlAttribute> Public Property PRIAVersionIdentifier As String
    End Class

    Public Class REQUEST_GROUPREQUESTING_PARTY
        Public Property CONTACT_DETAIL As REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAIL
        ''' <summary>
        ''' XmlSerializer uses the property name as written, so the attribute is "_Name" with its
        ''' underscore. Renaming any underscored property here changes the XML that is produced.
        ''' </summary>
        <XmlAttribute> Public Property _Name As String
        <XmlAttribute> Public Property _StreetAddress As String
        <XmlAttribute> Public Property _StreetAddress2 As String
        <XmlAttribute> Public Property _City As String
        <XmlAttribute> Public Property _State As String
        <XmlAttribute> Public Property _PostalCode As String
        <XmlAttribute> Public Property _Country As String
    End Class

    Public Class REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAIL
        Public Property CONTACT_POINT As REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAILCONTACT_POINT
        <XmlAttribute> Public Property _Name As String
    End Class

    Public Class REQUEST_GROUPREQUESTING_PARTYCONTACT_DETAILCONTACT_POINT
        <XmlAttribute> Public Property _RoleType As String
        <XmlAttribute> Public Property _Type As String
        <XmlAttribute> Public Property _TypeOtherDescription As String
        <XmlAttribute> Public Property _Value As String
    End Class

    Public Class REQUEST_GROUPRECEIVING_PARTY
        ''' <summary>
        ''' The only data point of the receiving party, written as the attribute "_Identifier".
        ''' </summary>
        <XmlAttribute> Public Property _Identifier As String
    End Class

    Public Class REQUEST_GROUPSUBMITTING_PARTY
        <XmlAttribute> Public Property _Identifier As String
    End Class

    Public Class REQUEST_GROUPREQUEST
        Public Property PRIA_REQUEST As REQUEST_GROUPREQUESTPRIA_REQUEST
        <XmlAttribute> Public Property InternalAccountIdentifier As String
        ''' <summary>
        ''' A String rather than a Date, so the caller must format the timestamp; the serializer
        ''' writes the text unchanged.
        ''' </summary>
        <XmlAttribute> Public Property RequestDateTime As String
    End Class

    Public Class REQUEST_GROUPREQUESTPRIA_REQUEST
        Public Property PACKAGE As REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGE
    End Class

    Public Class REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGE
        ''' <summary>
        ''' XmlElement on a list writes each item as its own PRIA_DOCUMENT element directly inside
        ''' PACKAGE. Without it, XmlSerializer would wrap the items in one container element. A
        ''' Nothing list writes no elements.
        ''' </summary>
        <XmlElement> Public Property PRIA_DOCUMENT As List(Of REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENT)
        <XmlAttribute> Public Property _Identifier As String
        <XmlAttribute> Public Property _Comment As String
    End Class

    Public Class REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENT
        ''' <summary>
        ''' GRANTOR, GRANTEE and EMBEDDED_FILE each repeat flat inside PRIA_DOCUMENT. The element
        ''' name comes from the property name, not from the item's class.
        ''' </summary>
        <XmlElement> Public Property GRANTOR As List(Of REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTOR)
        <XmlElement> Public Property GRANTEE As List(Of REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTEE)
        <XmlElement> Public Property EMBEDDED_FILE As List(Of REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILE)
        ''' <summary>
        ''' Like every attribute in this model, it is a String, so ordering or numbering is whatever
        ''' text the caller sets.
        ''' </summary>
        <XmlAttribute> Public Property RecordableDocumentSequenceIdentifier As String
        <XmlAttribute> Public Property RecordableDocumentType As String
        <XmlAttribute> Public Property _Code As String
        <XmlAttribute> Public Property _UniqueIdentifier As String
    End Class

    ''' <summary>
    ''' A party of a document: the same data points for grantors and grantees.
    ''' </summary>
    Public MustInherit Class PriaParty
        ''' <summary>
        ''' These attributes are declared once on the MustInherit base. Both grantor and grantee
        ''' elements inherit them and serialize with the same attribute set.
        ''' </summary>
        <XmlAttribute> Public Property _FirstName As String
        <XmlAttribute> Public Property _MiddleName As String
        <XmlAttribute> Public Property _LastName As String
        <XmlAttribute> Public Property _NameSuffix As String
        <XmlAttribute> Public Property _StreetAddress As String
        <XmlAttribute> Public Property _StreetAddress2 As String
        <XmlAttribute> Public Property _City As String
        <XmlAttribute> Public Property _State As String
        <XmlAttribute> Public Property _PostalCode As String
    End Class

    ''' <summary>
    ''' An empty subclass; it gives the GRANTOR list its own item type while sharing every attribute
    ''' with GRANTEE.
    ''' </summary>
    Public Class REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTOR
        Inherits PriaParty
    End Class

    Public Class REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTGRANTEE
        Inherits PriaParty
    End Class

    Public Class REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILE
        ''' <summary>
        ''' Also a flat repeated element, so one embedded file can carry several DOCUMENT children.
        ''' </summary>
        <XmlElement> Public Property DOCUMENT As List(Of REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILEDOCUMENT)
        <XmlAttribute> Public Property _ID As String
        <XmlAttribute> Public Property EmbeddedFileName As String
        <XmlAttribute> Public Property EmbeddedFileType As String
        <XmlAttribute> Public Property EmbeddedFileVersion As String
        <XmlAttribute> Public Property FileDescription As String
        ''' <summary>
        ''' Names the encoding of the text held in each DOCUMENT child's Value.
        ''' </summary>
        <XmlAttribute> Public Property FileEncodingType As String
        <XmlAttribute> Public Property MIMEType As String
    End Class

    ''' <summary>
    ''' The file's content, in the FileEncodingType of its EMBEDDED_FILE (base64), as the element's text.
    ''' </summary>
    Public Class REQUEST_GROUPREQUESTPRIA_REQUESTPACKAGEPRIA_DOCUMENTEMBEDDED_FILEDOCUMENT
        <XmlAttribute> Public Property _DocumentNonRecordableIndicator As String
        ''' <summary>
        ''' XmlText makes this string the element's text content instead of an attribute or child
        ''' element, so large file content stays inline in the XML.
        ''' </summary>
        <XmlText> Public Property Value As String
    End Class
End Namespace
