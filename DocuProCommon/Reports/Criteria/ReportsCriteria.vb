Imports DocuProCommon.Enums

Namespace DocuProCommon.Reports.Criteria
    ''' <summary>
    ''' The documents recorded from BeginDate to EndDate (whole days; an empty end is open), and what the
    ''' fee-and-reception report adds to them. T is the row type the data layer fills.
    ''' </summary>
    Public Class FeeAndReceptionReportCriteria(Of T)
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
        ''' <summary>Print grantor and grantee names "Last, First" as "First Last".</summary>
        Public Property TransposeFirstAndLastName As Boolean
        Public Property TranspositionDeliminateCharachter As Char
        Public Property ShowClasses As Boolean
        Public Property ShowAssessorInfo As Boolean
        Public Property ShowCollateralInfo As Boolean
        Public Property ShowExtendedFields As Boolean
        ''' <summary>The characters a line of the extended information holds.</summary>
        Public Property LineLength As Integer
    End Class

    ''' <summary>
    ''' The receipts dated from BeginDate to EndDate (whole days), totalled by ReportType.
    ''' </summary>
    Public Class RevenueSummaryReportCriteria(Of T)
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
        Public Property ReportType As RevneueSummaryReceiptReportOptions
        Public Property ShowNumberOfInstruments As Boolean
        Public Property ShowNumberOfPages As Boolean
    End Class

    ''' <summary>
    ''' Which index (grantor, grantee or reception) of the documents recorded from BeginDate to EndDate.
    ''' </summary>
    Public Class IndexReportCriteria
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
        Public Property GrantorReport As Boolean
        Public Property GranteeReport As Boolean
        Public Property ReceptionReport As Boolean
        ''' <summary>Leave out the documents that have legals (and so load no legals).</summary>
        Public Property ExcludeDocumentsWithLegals As Boolean
    End Class

    ''' <summary>
    ''' The adjustments dated from BeginDate to EndDate (whole days).
    ''' </summary>
    Public Class AdjustmentReportCriteria
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
    End Class

    ''' <summary>
    ''' The documents recorded from BeginDate to EndDate (whole days).
    ''' </summary>
    Public Class AutoIndexAuditReportCriteria
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
    End Class

    ''' <summary>
    ''' The period of the PT-55 report: documents recorded from BeginDate to EndDate (whole days).
    ''' </summary>
    Public Class PT55ReportArgs
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
    End Class
End Namespace

Namespace DocuProCommon.Reports.Criteria.ReportCriteriaForms
    ''' <summary>
    ''' The births and/or deaths that happened from BeginDate to EndDate (whole days).
    ''' </summary>
    Public Class BirthDeathRecordsReportCriteria
        Public Property BeginDate As Date?
        Public Property EndDate As Date?
        Public Property IncludeBirths As Boolean
        Public Property IncludeDeaths As Boolean
    End Class
End Namespace
