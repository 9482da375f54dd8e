Namespace DocuProCommon.POCO.Lookups
    ''' <summary>
    ''' An adjustment type in a pick list, with what a new adjustment takes from it.
    ''' </summary>
    Public Class AdjustmentTypeComboBoxItem
        Inherits StandardComboBoxItem

        Public Property RevenueAccountId As Integer
        Public Property PaymentTypeId As Integer?
        Public Property Description As String
        Public Property AffectsCash As Boolean
        Public Property IsNegative As Boolean
        Public Property RevenueAccountName As String
        Public Property PaymentTypeName As String

        Public Sub New(value As Integer, displayText As String, revenueAccountId As Integer, paymentTypeId As Integer?, description As String,
                       affectsCash As Boolean, isNegative As Boolean, revenueAccountName As String, paymentTypeName As String)
            MyBase.New(value, displayText)
            Me.RevenueAccountId = revenueAccountId
            Me.PaymentTypeId = paymentTypeId
            Me.Description = description
            Me.AffectsCash = affectsCash
            Me.IsNegative = isNegative
            Me.RevenueAccountName = revenueAccountName
            Me.PaymentTypeName = paymentTypeName
        End Sub
    End Class

    ''' <summary>
    ''' A custom receipt layout: its id and name.
    ''' </summary>
    Public Class ReceiptReportComboBoxItem
        Inherits StandardComboBoxItem
    End Class
End Namespace
