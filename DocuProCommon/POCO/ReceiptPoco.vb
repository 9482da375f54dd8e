Imports DocuProCommon.Core

Namespace DocuProCommon.POCO
    ''' <summary>
    ''' The outcome of a delete that may be refused: the reasons, and whether the item may be made inactive instead.
    ''' </summary>
    Public Class DeleteModelThatCanBeMadeInactiveResult
        Public Property ValidationItems As List(Of ValidationItem)
        Public Property CanDisable As Boolean
    End Class

    Public Class CashDrawer
        Public Property CashDrawerId As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property IsActive As Boolean
    End Class

    Public Class PaymentType
        Public Property PaymentTypeID As Integer
        Public Property Name As String
        ''' <summary>The payment type that means cash.</summary>
        Public Property IsCash As Boolean
        Public Property IsRefundType As Boolean
        Public Property DefaultRefund As Boolean
        Public Property NonChargeDefault As Boolean
        Public Property ReferenceRequired As Boolean
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' An input a fee formula can use as [Code].
    ''' </summary>
    Public Class FeeInput
        Public Property FeeInputId As Integer
        Public Property Code As String
        Public Property Name As String
        Public Property Type As String
        Public Property InternalType As String
        Public Property LookupGroup As Integer?
        Public Property MaxLength As Integer?
        Public Property SortOrder As Integer?
        Public Property CustomFieldID As Integer?
    End Class

    ''' <summary>
    ''' A kind of adjustment; AffectsCash and IsNegative are empty until the user chooses.
    ''' </summary>
    Public Class ReceiptAdjustmentType
        Public Property ReceiptAdjustmentTypeID As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property RevenueAccountID As Integer
        Public Property AffectsCash As Boolean?
        Public Property IsNegative As Boolean?
        Public Property PaymentTypeID As Integer?
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' An adjustment: a receipt that books one amount to the revenue account of its adjustment type.
    ''' </summary>
    Public Class AdjustmentReceipt
        Public Property ReceiptId As Integer?
        Public Property ReceiptNumber As Integer
        Public Property ReceiptDate As Date?
        Public Property CustomerId As Integer?
        Public Property AdjustmentTypeId As Integer
        Public Property PaymentTypeId As Integer?
        Public Property Amount As Decimal
        Public Property ReferenceNumber As String
        Public Property Memo As String
        Public Property IsVoid As Boolean
    End Class

    Public Class VoidReceipt
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As Integer
        Public Property ReceiptDate As Date
        Public Property CustomerName As String
        Public Property Total As Decimal
        Public Property IsVoid As Boolean
        Public Property VoidReason As String
    End Class

    Public Class VoidTransactionInfo
        Public Property TransactionId As Integer
        Public Property TransactionType As String
        Public Property PaymentType As String
        Public Property Amount As Decimal
        Public Property Void As Boolean
    End Class

    ''' <summary>
    ''' The total of one fee item on a receipt item, printed as a receipt line of its own.
    ''' </summary>
    Public Class FeeItemAsReceiptItem
        Public Property ReceiptItemId As Integer
        Public Property ItemName As String
        Public Property Fees As Decimal
    End Class

    Public Class SupportReceiptDetailsGridItem
        Public Property ReceiptId As Integer
        Public Property ReceiptNumber As Integer
        Public Property ReceiptDate As Date
        Public Property ReceiptType As String
        Public Property CustomerName As String
        Public Property CashDrawer As String
        Public Property UserName As String
        Public Property Workstation As String
        Public Property IsVoid As Boolean
        Public Property VoidReason As String
    End Class

    Public Class SupportReceiptItemGridItem
        Public Property ReceiptItemId As Integer
        Public Property DocumentNumber As String
        Public Property Description As String
        Public Property Amount As Decimal
    End Class

    Public Class SupportTransactionGridItem
        Public Property TransactionId As Integer
        Public Property ReceiptItemId As Integer?
        Public Property TransactionType As String
        Public Property PaymentType As String
        Public Property PaymentReference As String
        Public Property Amount As Decimal
        Public Property Void As Boolean
        Public Property ReceiptVoid As Boolean
    End Class
End Namespace
