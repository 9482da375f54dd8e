Namespace DocuProCommon.POCO
    ''' <summary>
    ''' A receipt as its printout heads it: customer, return address (of its first document), user and drawer.
    ''' </summary>
    Public Class ReceiptDataItem
        Public Property ReceiptID As Integer
        Public Property ReceiptNumber As Integer
        Public Property ReceiptDate As Date?
        Public Property ReceiptMemo As String
        Public Property IsPOA As Boolean
        Public Property Printed As Boolean
        Public Property Void As Boolean
        Public Property CustomerID As Integer
        Public Property CustomerName As String
        Public Property CustomerAddress As String
        Public Property CustomerAddressLine2 As String
        Public Property CustomerCity As String
        Public Property CustomerState As String
        Public Property CustomerZip As String
        Public Property CustomerEmail As String
        Public Property ReturnName As String
        Public Property ReturnAddress As String
        Public Property ReturnAddressLine2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property Username As String
        Public Property UserFullName As String
        Public Property CashDrawer As String
    End Class

    ''' <summary>
    ''' A line of a receipt printout: the charge, what of it was paid from a payment on account, and its document.
    ''' </summary>
    Public Class ReceiptItemDataItem
        Public Property ReceiptItemId As Integer
        Public Property ReceiptNumber As String
        Public Property DocumentId As Integer
        Public Property DocumentNumber As String
        Public Property Description As String
        Public Property Instrument As String
        Public Property InstrumentCode As String
        Public Property ChargeTotal As Decimal
        Public Property AmountPaid As Decimal
        Public Property Pages As String
        Public Property Grantor As String
        Public Property Grantee As String
        Public Property AssessorNumber As String
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
    End Class

    ''' <summary>
    ''' The totals of a receipt: charged, received and the change given back.
    ''' </summary>
    Public Class PaymentSummary
        Public Property Fees As Decimal
        Public Property Received As Decimal
        Public Property Change As Decimal
    End Class

    ''' <summary>
    ''' A vehicle (or other collateral) of a document.
    ''' </summary>
    Public Class CollateralInformation
        Public Property CollateralInformationId As Integer
        Public Property DocumentId As Integer
        Public Property Year As String
        Public Property Make As String
        Public Property VIN As String
        Public Property Notes As String
    End Class

    ''' <summary>
    ''' The value a document holds in a custom (extended) field, with the field's name.
    ''' </summary>
    Public Class CustomFieldResult
        Public Property DocumentId As Integer
        Public Property FieldName As String
        Public Property FieldValue As String
    End Class

    Public Class AssessorNumber
        Public Property DocumentId As Integer
        Public Property Number As String
    End Class

    Public Class DocumentClassItem
        Public Property DocumentId As Integer
        Public Property ClassName As String
    End Class
End Namespace
