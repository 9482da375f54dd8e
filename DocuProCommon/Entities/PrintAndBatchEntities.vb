Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A print job of a user at a workstation; open until it is printed.
    ''' </summary>
    Public Class PrintQueueEntity
        Public Property PrintQueueID As Long
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property CreatedDate As Date
        Public Property IsPrinted As Boolean
        Public Property CustomerId As Integer?
    End Class

    ''' <summary>
    ''' The pages of one document in a print job, with their fee.
    ''' </summary>
    Public Class PrintQueueItemEntity
        Public Property PrintQueueItemID As Integer
        Public Property PrintQueueID As Long
        Public Property DocumentId As Integer
        Public Property PagesToPrint As String
        Public Property PageCount As Integer
        Public Property Certified As Boolean
        Public Property Fee As Decimal
    End Class

    ''' <summary>
    ''' A batch of documents returned or validated together, with the dates it set.
    ''' </summary>
    Public Class ReturnValidationBatchEntity
        Public Property BatchId As Integer
        Public Property BatchDate As Date
        Public Property Description As String
        Public Property NewReturnDate As Date?
        Public Property NewValidationDate As Date?
        Public Property BatchDocuments As New List(Of ReturnValidationBatchDocumentEntity)
    End Class

    ''' <summary>
    ''' A document of a batch: Type "Return" or "Validate", with the date it had before the batch.
    ''' </summary>
    Public Class ReturnValidationBatchDocumentEntity
        Public Property BatchDocumentId As Integer
        Public Property BatchId As Integer
        Public Property DocumentId As Integer
        Public Property Type As String
        Public Property OriginalReturnDate As Date?
        Public Property OriginalValidationDate As Date?
    End Class

    ''' <summary>
    ''' One row of a batch preview.
    ''' </summary>
    Public Class ReturnAndValidatePreviewListingEntity
        Public Property DocumentNumber As String
        Public Property PaddedDocumentNumber As String
        Public Property NewDate As Date?
        Public Property OriginalDate As Date?
        Public Property RecordDate As Date?
        Public Property Volcert As String
        Public Property Book As String
        Public Property Page As String
        Public Property Type As String
    End Class

    ''' <summary>
    ''' Where the documents of a receipt item are returned to.
    ''' </summary>
    Public Class ReceiptItemReturnToEntity
        Public Property ReceiptItemReturnToId As Integer
        Public Property ReceiptItemId As Integer
        Public Property Name As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
    End Class
End Namespace

Namespace DocuProCommon.POCO
    Public Class PrintQueue
        Public Property PrintQueueID As Long
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property CreatedDate As Date
        Public Property IsPrinted As Boolean
        Public Property CustomerId As Integer?
        Public Property ItemCount As Integer
        Public Property Total As Decimal
    End Class

    Public Class PrintQueueItem
        Public Property PrintQueueItemID As Integer
        Public Property PrintQueueID As Long
        Public Property DocumentId As Integer
        Public Property PagesToPrint As String
        Public Property PageCount As Integer
        Public Property Certified As Boolean
        Public Property Fee As Decimal
    End Class

    ''' <summary>
    ''' A document of a public-printing job: the pages to print, and the fee the job computes for it.
    ''' </summary>
    Public Class PublicPrintingDocument
        Public Property DocumentId As Integer
        Public Property PagesToPrintCount As Integer
        Public Property PublicPrintingFeeAmount As Decimal
    End Class

    Public Class ReturnAndValidationBatchInformation
        Public Property BatchId As Integer
        Public Property BatchDate As Date
        Public Property Description As String
        Public Property NewReturnDate As Date?
        Public Property NewValidationDate As Date?
        Public Property DocumentCount As Integer
    End Class

    Public Class ReturnAndValidateReversalResponse
        Public Property WasCancelled As Boolean
        Public Property ReturnsReversed As Integer
        Public Property ValidationsReversed As Integer
    End Class
End Namespace

Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' The print jobs of a user and workstation (either may be left out), optionally only the open ones.
    ''' </summary>
    Public Class PrintQueueCriteria
        Public Property UserId As Integer?
        Public Property Workstation As String
        Public Property OpenOnly As Boolean
    End Class

    ''' <summary>
    ''' The batches on or after a date (all when Nothing).
    ''' </summary>
    Public Class ReturnAndValidationBatchCriteria
        Public Property FromDate As Date?
    End Class
End Namespace

Namespace DocuProCommon.Arguments
    Public Class CalculatePublicPrintingFeeArgs
        Public Property PublicPrintingDepartmentId As Integer
        Public Property PublicPrintingInstrumentId As Integer
        Public Property Certified As Boolean
        Public Property DocumentsToPrint As New List(Of POCO.PublicPrintingDocument)
    End Class

    ''' <summary>
    ''' The batch to preview; Type ("Return" or "Validate") limits it to one kind when set.
    ''' </summary>
    Public Class ReturnValidateBatchReversalPreviewArgs
        Public Property BatchId As Integer
        Public Property Type As String
    End Class

    Public Class ReverseBatchArgs
        Public Property BatchId As Integer
        Public Property ReverseReturns As Boolean
        Public Property ReverseValidations As Boolean
        Public Property UserID As Long
        Public Property Workstation As String
    End Class
End Namespace

Namespace DocuProCommon.Events
    ''' <summary>
    ''' The user cancelled a batch reversal.
    ''' </summary>
    Public Class ReturnAndValidateReversalBackgroundWorkerCancelled
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of Boolean)
    End Class

    ''' <summary>
    ''' A batch reversal finished one more document.
    ''' </summary>
    Public Class ReverseReturnAndValidateBackgroundWorkerReportedProgress
        Inherits Microsoft.Practices.Prism.Events.CompositePresentationEvent(Of Integer)
    End Class
End Namespace
