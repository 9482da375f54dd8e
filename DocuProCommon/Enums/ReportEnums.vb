Namespace DocuProCommon.Enums
    ''' <summary>
    ''' What the revenue summary report totals by (members spelt as callers use them).
    ''' </summary>
    Public Enum RevneueSummaryReceiptReportOptions
        receiptNumber
        day
        monthYear
    End Enum
End Namespace
