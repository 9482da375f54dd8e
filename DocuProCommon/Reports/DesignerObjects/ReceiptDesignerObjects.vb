Imports DocuProCommon.Reports.POCO

Namespace DocuProCommon.Reports.DesignerObjects
    ''' <summary>
    ''' A receipt printout as the report designer binds it: texts ready to print.
    ''' </summary>
    Public Class ReceiptDesignerDataItem
        ''' <summary>
        ''' Not initialised, so it is Nothing until filled; a layout bound to an unset list gets no
        ''' rows.
        ''' </summary>
        Public Property ReceiptItems As List(Of ReceiptDesignerReceiptItem)
        ''' <summary>
        ''' ReceiptPaymentItem is defined in Reports.POCO, which this file imports.
        ''' </summary>
        Public Property Payments As List(Of ReceiptPaymentItem)
        ''' <summary>
        ''' The totals are already formatted Strings, so the designer prints them as given and
        ''' cannot add them up again.
        ''' </summary>
        Public Property TotalFees As String
        Public Property TotalAmountReceived As String
        Public Property TotalAmountCharged As String
        Public Property ChangeDue As String
        Public Property ReceiptNumber As String
        Public Property ReceiptDate As String
        Public Property ReceiptMemo As String
        Public Property ReprintDate As String
        ''' <summary>
        ''' The one Boolean among the printed texts, so a layout can test it to mark a voided
        ''' receipt.
        ''' </summary>
        Public Property Void As Boolean
        Public Property CustomerName As String
        Public Property CustomerAddress As String
        Public Property CustomerAddressLine2 As String
        Public Property CustomerCity As String
        Public Property CustomerState As String
        Public Property CustomerZip As String
        Public Property CustomerEmail As String
        ''' <summary>
        ''' A formatted text like the totals; it has no counterpart on ReceiptDataItem.
        ''' </summary>
        Public Property CustomerBalance As String
        Public Property ReturnName As String
        Public Property ReturnAddress As String
        Public Property ReturnAddressLine2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property Username As String
        Public Property UserFullName As String
        Public Property UserInitials As String
        Public Property CashDrawer As String
        ''' <summary>
        ''' The county, office and clerk fields below have no counterpart on ReceiptDataItem, so
        ''' they are filled from elsewhere before binding.
        ''' </summary>
        Public Property CountyName As String
        Public Property CountySeat As String
        Public Property OfficeName As String
        Public Property OfficeAddress As String
        Public Property OfficeAddressLine2 As String
        Public Property OfficeCity As String
        Public Property OfficeState As String
        Public Property OfficeZip As String
        Public Property ClerkName As String
    End Class

    ''' <summary>
    ''' A single printed line of the receipt, with all values as text ready for the designer.
    ''' </summary>
    Public Class ReceiptDesignerReceiptItem
        Public Property ReceiptItemID As Integer
        Public Property InstrumentType As String
        Public Property InstrumentCode As String
        Public Property DocumentNumber As String
        ''' <summary>
        ''' Three forms of the document number are carried so each layout can choose which one to
        ''' print.
        ''' </summary>
        Public Property DocumentNumberPrefixed As String
        Public Property DocumentNumberAlternate As String
        ''' <summary>
        ''' Formatted text like the receipt totals, not a Decimal.
        ''' </summary>
        Public Property Amount As String
        Public Property PaidFromPOAAmount As String
        ''' <summary>
        ''' Holds a single name, even though a document may list several parties.
        ''' </summary>
        Public Property FirstGrantor As String
        Public Property FirstGrantee As String
        Public Property FirstAssessorNumber As String
        Public Property Book As String
        Public Property Page As String
        Public Property VolCert As String
        Public Property Pages As String
        ''' <summary>
        ''' Carries the receipt number as text on each line, so a line layout can print it without
        ''' reaching the receipt header.
        ''' </summary>
        Public Property ReceiptNumberDetail As String
    End Class
End Namespace
