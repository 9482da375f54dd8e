Namespace DocuProCommon.POCO
    ''' <summary>
    ''' A reason an ePackage may be rejected for, shown in SortOrder.
    ''' </summary>
    Public Class ERejectionReason
        Public Property ERejectionReasonId As Integer
        Public Property Reason As String
        Public Property SortOrder As Integer?
    End Class

    ''' <summary>
    ''' A submitter of ePackages (eRecording vendor), with the login it submits under and the customer it is billed as.
    ''' </summary>
    Public Class EVendor
        Public Property EVendorID As Integer
        Public Property VendorName As String
        Public Property VendorCode As String
        ''' <summary>A county (government-to-government) submitter; several may share a username.</summary>
        Public Property IsG2GVendor As Boolean
        Public Property Username As String
        Public Property Password As String
        ''' <summary>The password typed a second time on the form; not stored.</summary>
        Public Property RetypePassword As String
        Public Property CustomerID As Integer
    End Class

    ''' <summary>
    ''' An ePackage in a resubmission chain, with the number of the package it replaced ("" at the chain's start).
    ''' </summary>
    Public Class PriorPackage
        Public Property EPackageId As Integer
        Public Property PackageNumber As String
        Public Property PriorPackageNumber As String
    End Class
End Namespace
