Namespace DocuProCommon.ExportClasses.FeeStructures
    ''' <summary>
    ''' A fee structure as one county exports it and another imports it (matched by name).
    ''' </summary>
    Public Class FeeStructureExport
        Public Property Name As String
        Public Property IsActive As Boolean
        Public Property FeeItems As New List(Of FeeItemExport)
    End Class

    Public Class FeeItemExport
        Public Property Name As String
        Public Property Formula As String
        Public Property AccountId As Integer?
        Public Property IsActive As Boolean
        Public Property ViewAsReceiptLineItem As Boolean
    End Class

    ''' <summary>
    ''' A fee input as exported (matched by code); CustomField is the input's CustomFieldID.
    ''' </summary>
    Public Class FeeInputExport
        Public Property Code As String
        Public Property Name As String
        Public Property Type As String
        Public Property InternalType As String
        Public Property LookupGroup As Integer?
        Public Property MaxLength As Integer?
        Public Property SortOrder As Integer?
        Public Property CustomField As Integer?
    End Class
End Namespace
