Imports DocuProCommon.POCO

Namespace DocuProCommon.Reports.POCO
    ''' <summary>
    ''' What a row of the fee-and-reception report shows of a document; the Order members sort book, page and
    ''' volume by number (empty when not a number).
    ''' </summary>
    Public MustInherit Class FeeAndReceptionReportFields
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property Instrument As String
        Public Property Book As String
        Public Property BookOrder As Integer?
        Public Property Page As String
        Public Property PageOrder As Integer?
        Public Property VolCert As String
        Public Property VolOrder As Integer?
        Public Property Pages As Integer?
        Public Property Consideration As Decimal?
        Public Property DocumentDate As Date?
        Public Property RecordDateTime As Date?
        Public Property DateReturned As Date?
        Public Property FileNumber As String
        Public Property Notes As String
        Public Property UCCDescription As String
        ''' <summary>The first grantor's and grantee's names.</summary>
        Public Property Grantor As String
        Public Property Grantee As String
        Public Property ReceivedFrom As String
        Public Property ReturnTo As String
        Public Property ReturnAddressLine1 As String
        Public Property ReturnAddressLine2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
    End Class

    ''' <summary>
    ''' A document as the data layer reads it; Fees is the total of its receipt lines, empty when it has none.
    ''' </summary>
    Public Class FeeAndReceptionReportIntermediateItem
        Inherits FeeAndReceptionReportFields
        Public Property MortgageAmount As Decimal?
        Public Property Fees As Decimal?
    End Class

    Public Class FeeAndReceptionReportItem
        Inherits FeeAndReceptionReportFields
        Public Property Fees As Decimal
        Public Property ConsiderationMortgage As String
        Public Property FullReturnTo As String
        Public Property Classes As String
        Public Property AssessorNumbers As String
        Public Property Collateral As String
        ''' <summary>Rich text (RTF): each extended field as "name: value", the name in bold.</summary>
        Public Property ExtendedInfo As String
    End Class

    Public Class FeeAndReceptionReportInstrumentSummary
        Public Property Instrument As String
        Public Property DocumentCount As Integer
        Public Property Fees As Decimal
    End Class

    ''' <summary>
    ''' A value of one document that a report column shows.
    ''' </summary>
    Public Class ByDocumentReportAddditionalFieldData
        Public Property DocumentId As Integer
        Public Property FieldValue As String
    End Class

    ''' <summary>
    ''' A receipt's revenue in an account group (for one document), or a count row: AccountGroupId -2 counts
    ''' instruments and -1 pages, the count also in ReceiptTotal.
    ''' </summary>
    Public Class RevenueSummaryReportItem
        Public Property AccountGroupId As Integer
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date
        Public Property ReceiptDay As Date
        Public Property ReceiptYearAndMonth As String
        Public Property ReceiptMonth As Integer
        Public Property ReceiptYear As Integer
        Public Property CustomerName As String
        Public Property ReceiptTotal As Decimal
        Public Property Voided As Boolean
        Public Property DocumentId As Integer
        Public Property NumberOfInstruments As Integer
        Public Property NumberOfPages As Integer
    End Class

    Public Class IndexReportData
        Public Property Documents As List(Of IndexReportDocument)
        Public Property Grantors As List(Of PartySubreportItem)
        Public Property Grantees As List(Of PartySubreportItem)
        Public Property RelatedToDocuments As List(Of RelatedToDocument)
        Public Property RelatedFromDocuments As List(Of RelatedFromDocument)
        Public Property Legals As List(Of Legal)
    End Class

    Public Class IndexReportDocument
        Public Property DocumentID As Integer
        Public Property DocumentNumber As String
        Public Property RecordDateTime As Date?
        Public Property Instrument As String
        Public Property Book As String
        Public Property Page As String
    End Class

    Public Class PartySubreportItem
        Public Property DocID As Integer
        Public Property PartyID As Integer
        Public Property PartyName As String
    End Class

    ''' <summary>
    ''' The transaction an adjustment booked, with its receipt.
    ''' </summary>
    Public Class AdjustmentReportItem
        Public Property TransactionId As Integer
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As Integer
        Public Property ReceiptDate As Date
        Public Property AdjustmentType As String
        Public Property PaymentType As String
        Public Property ReferenceNumber As String
        Public Property Memo As String
        Public Property CustomerName As String
        Public Property AffectsCash As Boolean
        Public Property Amount As Decimal
    End Class

    Public Class AdjustmentSummaryItem
        Public Property AdjustmentType As String
        Public Property AffectsCash As Boolean
        Public Property Count As Integer
        Public Property Total As Decimal
    End Class

    Public Class ReceiptPaymentItem
        Public Property PaymentType As String
        Public Property PaymentReference As String
        Public Property Amount As Decimal
    End Class

    Public Class BusinessRegistrationReportItem
        Public Property BusinessRegistrationId As Integer
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property BusinessName As String
        Public Property RecordDateTime As Date?
    End Class

    Public Class CPLRenewalReportItem
        Public Property CPLId As Integer
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property LicenseeName As String
        Public Property LicenseNumber As String
        Public Property ExpirationDate As Date?
    End Class

    ''' <summary>
    ''' A document with the number of its items that were indexed automatically.
    ''' </summary>
    Public Class AutoIndexDocument
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property RecordDateTime As Date?
        Public Property AutoIndexedItemCount As Integer
    End Class

    ''' <summary>
    ''' A birth or death (RecordType "Birth" or "Death") with the document it is recorded on.
    ''' </summary>
    Public Class BirthDeathRecordsData
        Public Property RecordType As String
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property Name As String
        Public Property EventDate As Date?
        Public Property Place As String
        Public Property Sex As String
    End Class

    Public Class AbstractOfDeath
        Public Property DocumentNumber As String
        Public Property DateRecorded As Date?
        Public Property DecedentName As String
        Public Property DateOfDeath As Date?
        Public Property PlaceOfDeath As String
        Public Property Age As Integer?
        Public Property Sex As String
        Public Property CauseOfDeath As String
    End Class

    ''' <summary>
    ''' The totals of the PT-55 form: documents of PT-55 instruments recorded in the period.
    ''' </summary>
    Public Class PT55ReportData
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
        Public Property DocumentCount As Integer
        Public Property TotalConsideration As Decimal
        Public Property TotalFees As Decimal
    End Class
End Namespace
