Namespace DocuProCommon.Reports.POCO
    ''' <summary>
    ''' A revenue account whose transactions in a range were all adjustments, with their total.
    ''' </summary>
    Public Class RevenueAccountAdjustmentReportItem
        Public Property AccountId As Integer
        Public Property AccountName As String
        Public Property AdjustmentTotal As Decimal
    End Class

    ''' <summary>
    ''' The total of one fee item on a receipt.
    ''' </summary>
    Public Class ReceiptFeeItemBreakdown
        Public Property FeeItemId As Integer
        Public Property FeeItemName As String
        Public Property Amount As Decimal
    End Class
End Namespace
