Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.Mapping
    ''' <summary>
    ''' The eRecording tables: rejection reasons, vendors, packages with their documents, images and rejections,
    ''' and the field values kept while a package document is indexed.
    ''' </summary>
    Friend Class ERecordingMappings
        ''' <summary>
        ''' Each nested Friend configuration maps one eRecording class, from DocuProCommon or
        ''' DocuProDataAccess.Entities, to its table and key.
        ''' </summary>
        Friend Class ERejectionReasons
            Inherits EntityTypeConfiguration(Of ERejectionReason)
            Public Sub New()
                ToTable("ERejectionReasons").HasKey(Function(e) e.ERejectionReasonId)
            End Sub
        End Class

        Friend Class EVendors
            Inherits EntityTypeConfiguration(Of EVendor)
            Public Sub New()
                ToTable("EVendors").HasKey(Function(e) e.EVendorID)
                ' RetypePassword is kept out of the model, so EVendors needs no column for it and
                ' its value is never written or read by EF. Any comparison with the password it
                ' repeats has to happen before saving.
                Ignore(Function(e) e.RetypePassword)
            End Sub
        End Class

        Friend Class EPackages
            Inherits EntityTypeConfiguration(Of EPackageEntity)
            Public Sub New()
                ToTable("EPackages").HasKey(Function(e) e.EPackageId)
            End Sub
        End Class

        Friend Class EPackageDocuments
            Inherits EntityTypeConfiguration(Of EPackageDocumentEntity)
            Public Sub New()
                ' EPackageDocuments, EPackageImages and EPackageRejections each have their own
                ' key. No relationship to EPackages is configured in these classes.
                ToTable("EPackageDocuments").HasKey(Function(e) e.EPackageDocumentId)
            End Sub
        End Class

        Friend Class EPackageImages
            Inherits EntityTypeConfiguration(Of EPackageImageEntity)
            Public Sub New()
                ToTable("EPackageImages").HasKey(Function(e) e.EPackageImageId)
            End Sub
        End Class

        Friend Class EPackageRejections
            Inherits EntityTypeConfiguration(Of EPackageRejectionEntity)
            Public Sub New()
                ToTable("EPackageRejections").HasKey(Function(e) e.EPackageRejectionId)
            End Sub
        End Class

        Friend Class TemporaryERecordingDocumentFields
            Inherits EntityTypeConfiguration(Of TemporaryERecordingDocumentFieldEntity)
            Public Sub New()
                ' Keyed by TemporaryERecordingDocumentFieldId, so several field rows for the same
                ' package document can sit in the table together.
                ToTable("TemporaryERecordingDocumentFields").HasKey(Function(e) e.TemporaryERecordingDocumentFieldId)
            End Sub
        End Class
    End Class
End Namespace
