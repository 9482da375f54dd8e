Namespace DocuProCommon.iDocSync
    ''' <summary>
    ''' A recorded document as the iDoc export writes it (one XML file each), with its page images.
    ''' </summary>
    Public Class Document
        Public Property DocumentId As Integer
        Public Property Number As String
        Public Property Department As String
        ''' <summary>The name of the document's primary instrument.</summary>
        Public Property Instrument As String
        Public Property DateRecorded As Date?
        <Xml.Serialization.XmlArrayItem("Image")>
        Public Property Images As New List(Of DocumentImage)
    End Class

    ''' <summary>
    ''' What an iDoc export run did: its errors (none when it succeeded), the new sync time and the count of
    ''' documents written.
    ''' </summary>
    Public Class iDocExportResults
        Public Property Errors As New List(Of String)
        Public Property LastSyncTime As String
        Public Property ExportedDocumentCount As Integer
    End Class

    ''' <summary>
    ''' The government lots of every township/range/section, written to gov_lots.xml.
    ''' </summary>
    Public Class GovernmentLots
        <Xml.Serialization.XmlElement("GovernmentLot")>
        Public Property Lots As New List(Of GovernmentLot)
    End Class

    Public Class GovernmentLot
        ''' <summary>Formatted per the options max_twp_digits, use_trs_prefix and use_trs_suffix, e.g. "T007N".</summary>
        Public Property Township As String
        ''' <summary>Formatted per max_rge_digits, use_trs_prefix and use_trs_suffix, e.g. "R12W".</summary>
        Public Property Range As String
        Public Property Section As String
        Public Property Name As String
    End Class

    ''' <summary>
    ''' The instruments (document types) exported to iDoc, written to instruments.xml.
    ''' </summary>
    Public Class iDocExportInstruments
        <Xml.Serialization.XmlElement("Instrument")>
        Public Property Instruments As New List(Of iDocExportInstrument)
    End Class

    Public Class iDocExportInstrument
        Public Property InstrumentId As Integer
        Public Property Code As String
        Public Property Name As String
    End Class

    ''' <summary>
    ''' The documents removed from iDoc since the last sync, written to removals.xml.
    ''' </summary>
    Public Class iDocExportRemovals
        <Xml.Serialization.XmlElement("Removal")>
        Public Property Removals As New List(Of iDocExportRemoval)
    End Class

    Public Class iDocExportRemoval
        Public Property DocumentId As Integer
        Public Property Number As String
        Public Property DateRemoved As Date?
    End Class

    ''' <summary>
    ''' A notification about a customer's iDoc sync.
    ''' </summary>
    Public Class IDocSyncNotificationEntity
        Public Property Id As Long
        Public Property CustomerId As Long
        Public Property NotificationDate As Date
        Public Property Message As String
    End Class
End Namespace
