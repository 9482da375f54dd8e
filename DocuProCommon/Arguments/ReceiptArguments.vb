Namespace DocuProCommon.Arguments
    ''' <summary>
    ''' An adjustment to void, with the transactions to void along with it, and who voids it.
    ''' </summary>
    Public Class VoidAdjustmentArgs
        Public Property ReceiptId As Integer
        Public Property VoidReason As String
        Public Property TransactionIds As IEnumerable(Of Integer)
        Public Property UserId As Integer
        Public Property Workstation As String
    End Class
End Namespace
