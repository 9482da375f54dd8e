Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' A range of receipt dates; either end may be open.
    ''' </summary>
    Public Class TransactionCriteria
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
    End Class

    ''' <summary>
    ''' Active cash drawers (all with IncludeInactive), with an optional first entry for a pick list.
    ''' </summary>
    Public Class CashDrawerCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeInitialEntry As Boolean
        Public Property InitialEntryText As String
    End Class

    Public Class PaymentTypeCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeInitialEntry As Boolean
        Public Property InitialEntryText As String
    End Class

    Public Class ReceiptAdjustmentTypeCriteria
        Public Property IncludeInactive As Boolean
        Public Property IncludeInitialEntry As Boolean
        Public Property InitialEntryText As String
    End Class
End Namespace
