Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.Mapping
    ''' <summary>
    ''' The tables of print queues, return/validation batches and receipt items' return-to addresses.
    ''' </summary>
    Friend Class PrintAndBatchMappings
        Friend Class PrintQueues
            Inherits EntityTypeConfiguration(Of PrintQueueEntity)
            Public Sub New()
                ToTable("PrintQueues").HasKey(Function(e) e.PrintQueueID)
            End Sub
        End Class

        Friend Class PrintQueueItems
            Inherits EntityTypeConfiguration(Of PrintQueueItemEntity)
            Public Sub New()
                ToTable("PrintQueueItems").HasKey(Function(e) e.PrintQueueItemID)
            End Sub
        End Class

        Friend Class ReturnValidationBatches
            Inherits EntityTypeConfiguration(Of ReturnValidationBatchEntity)
            Public Sub New()
                ' Besides the key, this declares a one-to-many link. BatchDocuments holds the
                ' batch's documents, and each document's BatchId is the foreign key. WithRequired
                ' means a document cannot exist without a batch and has no navigation back to it.
                ' EF6 makes required relationships cascade on delete by default. Removing a
                ' document from BatchDocuments without deleting it makes SaveChanges fail, because
                ' BatchId cannot be set to null.
                ToTable("ReturnValidationBatches").HasKey(Function(e) e.BatchId).
                    HasMany(Function(e) e.BatchDocuments).WithRequired().HasForeignKey(Function(d) d.BatchId)
            End Sub
        End Class

        Friend Class ReturnValidationBatchDocuments
            Inherits EntityTypeConfiguration(Of ReturnValidationBatchDocumentEntity)
            Public Sub New()
                ToTable("ReturnValidationBatchDocuments").HasKey(Function(e) e.BatchDocumentId)
            End Sub
        End Class

        Friend Class ReceiptItemReturnTo
            Inherits EntityTypeConfiguration(Of ReceiptItemReturnToEntity)
            Public Sub New()
                ' Maps to the singular table ReceiptItemReturnTo, keyed by ReceiptItemReturnToId.
                ToTable("ReceiptItemReturnTo").HasKey(Function(e) e.ReceiptItemReturnToId)
            End Sub
        End Class
    End Class
End Namespace
