Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A fee structure with its fee items, as an import adds it.
    ''' </summary>
    Public Class FeeStructureEntity
        Public Property FeeStructureId As Integer
        Public Property Name As String
        Public Property IsActive As Boolean
        Public Property FeeItems As New List(Of FeeItemEntity)
    End Class

    Public Class FeeItemEntity
        Public Property FeeItemId As Integer
        Public Property FeeStructureId As Integer
        Public Property Name As String
        Public Property Formula As String
        Public Property AccountId As Integer?
        Public Property IsActive As Boolean
        Public Property ViewAsReceiptLineItem As Boolean
    End Class

    ''' <summary>
    ''' A note on what was done to a receipt.
    ''' </summary>
    Public Class EventLogReceiptDetailsEntity
        Public Property EventLogReceiptDetailId As Integer
        Public Property ReceiptId As Integer
        Public Property Details As String
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property EntryDateTime As Date
    End Class

    ''' <summary>
    ''' The value entered for a fee input (by its code) on a receipt item.
    ''' </summary>
    Public Class ReceiptInputEntity
        Public Property ReceiptInputId As Integer
        Public Property ReceiptItemId As Integer
        Public Property Code As String
        Public Property Value As String
    End Class

    ''' <summary>
    ''' An amount booked to a revenue account: a fee charged on a receipt item, a payment or an adjustment.
    ''' POAReceiptId is the payment-on-account receipt the amount was paid from (0 for none).
    ''' </summary>
    Public Class TransactionEntity
        Public Property TransactionId As Integer
        Public Property ReceiptId As Integer?
        Public Property ReceiptItemId As Integer?
        Public Property FeeItemId As Integer?
        Public Property AccountId As Integer?
        Public Property AffectsCash As Boolean
        Public Property TransactionType As String
        Public Property Amount As Decimal
        Public Property POAReceiptId As Integer
        Public Property PaymentType As String
        Public Property PaymentReference As String
        Public Property ReceiptVoid As Boolean
        Public Property Void As Boolean
    End Class

    Public Class ReceiptAdjustmentTypeEntity
        Public Property ReceiptAdjustmentTypeID As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property RevenueAccountID As Integer
        Public Property AffectsCash As Boolean
        Public Property IsNegative As Boolean
        Public Property PaymentTypeID As Integer?
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' Where documents come from (a submitter); its return methods say how they go back.
    ''' </summary>
    Public Class SourceEntity
        Public Property SourceId As Integer
        Public Property Name As String
    End Class

    Public Class ReturnMethodEntity
        Public Property ReturnMethodId As Integer
        Public Property SourceId As Integer
        Public Property Name As String
        Public Property PrintReturn As Boolean
    End Class
End Namespace
