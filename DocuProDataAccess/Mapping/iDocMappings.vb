Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProCommon.Entities.iDocMaster
Imports DocuProCommon.POCO.iDocMaster
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.Mapping
    ''' <summary>
    ''' The tables of a county's iDoc database, of the iDoc registry and of the vendor (Apex products) database.
    ''' </summary>
    Friend Class iDocMappings
        ''' <summary>
        ''' Each nested class maps one entity type to an explicitly named table and a
        ''' single-property primary key, and a mapping applies only after an instance is added to a
        ''' DbModelBuilder's Configurations collection.
        ''' </summary>
        Friend Class CountyDocuments
            Inherits EntityTypeConfiguration(Of iDocCountyDocumentRow)
            Public Sub New()
                ' HasKey is needed because EF's key convention looks only for a property named Id
                ' or iDocCountyDocumentRowId, and building the model throws when no key is found.
                ToTable("iDocDocuments").HasKey(Function(e) e.DocumentId)
            End Sub
        End Class

        Friend Class CountyImages
            Inherits EntityTypeConfiguration(Of iDocCountyImageRow)
            Public Sub New()
                ' The key lambda is checked by the compiler, but the table name is a plain string,
                ' so a misspelling shows up only when a query or migration reaches the database.
                ToTable("iDocImages").HasKey(Function(e) e.ImageId)
            End Sub
        End Class

        Friend Class CountyHistoricalIndexes
            Inherits EntityTypeConfiguration(Of iDocCountyHistoricalIndexRow)
            Public Sub New()
                ' ToTable replaces the name EF would otherwise derive by pluralizing the type,
                ' here iDocCountyHistoricalIndexRows, with iDocHistoricalIndexes.
                ToTable("iDocHistoricalIndexes").HasKey(Function(e) e.HistoricalIndexId)
            End Sub
        End Class

        Friend Class CountyHistoricalIndexImages
            Inherits EntityTypeConfiguration(Of iDocCountyHistoricalIndexImageRow)
            Public Sub New()
                ToTable("iDocHistoricalIndexImages").HasKey(Function(e) e.HistoricalIndexImageId)
            End Sub
        End Class

        Friend Class RegistryCounties
            Inherits EntityTypeConfiguration(Of CountyEntity)
            Public Sub New()
                ' CountyId alone identifies a registry county row, so one context cannot track two
                ' rows with the same CountyId.
                ToTable("iDocCounties").HasKey(Function(e) e.CountyId)
            End Sub
        End Class

        Friend Class RegistryUsers
            Inherits EntityTypeConfiguration(Of iDocMasterUserRow)
            Public Sub New()
                ToTable("iDocUsers").HasKey(Function(e) e.UserId)
            End Sub
        End Class

        Friend Class RegistryDocumentAlerts
            Inherits EntityTypeConfiguration(Of DocumentAlert)
            Public Sub New()
                ' DocumentAlertId also matches the type-name-plus-Id convention, so this key only
                ' restates it, while the table name still differs from the pluralized
                ' DocumentAlerts.
                ToTable("iDocDocumentAlerts").HasKey(Function(e) e.DocumentAlertId)
            End Sub
        End Class

        Friend Class RegistryDocumentAlertHistory
            Inherits EntityTypeConfiguration(Of DocumentAlertHistoryEntity)
            Public Sub New()
                ' The table name is singular, and without ToTable EF would pluralize the type to
                ' DocumentAlertHistoryEntities.
                ToTable("iDocDocumentAlertHistory").HasKey(Function(e) e.DocumentAlertHistoryId)
            End Sub
        End Class

        Friend Class VendorCustomers
            Inherits EntityTypeConfiguration(Of ApexCustomerRow)
            Public Sub New()
                ToTable("ApexCustomers").HasKey(Function(e) e.CustomerId)
            End Sub
        End Class

        Friend Class VendorDocumentAlertNotifications
            Inherits EntityTypeConfiguration(Of DocumentAlertNotificationEntity)
            Public Sub New()
                ToTable("DocumentAlertNotifications").HasKey(Function(e) e.DocumentAlertNotificationId)
            End Sub
        End Class

        Friend Class VendorDocumentSyncHistory
            Inherits EntityTypeConfiguration(Of iDocSyncHistoryEntity)
            Public Sub New()
                ' The key property keeps the entity's lower-case spelling iDocSyncHistoryId, and
                ' renaming it on the entity fails to compile here.
                ToTable("iDocSyncHistory").HasKey(Function(e) e.iDocSyncHistoryId)
            End Sub
        End Class

        Friend Class VendorHistoricalIndexSyncHistory
            Inherits EntityTypeConfiguration(Of HistoricalIndexSyncHistoryEntity)
            Public Sub New()
                ToTable("HistoricalIndexSyncHistory").HasKey(Function(e) e.HistoricalIndexSyncHistoryId)
            End Sub
        End Class

        Friend Class VendorServerInfo
            Inherits EntityTypeConfiguration(Of CountyServerInfoEntity)
            Public Sub New()
                ToTable("CountyServerInfo").HasKey(Function(e) e.CountyServerInfoId)
            End Sub
        End Class

        Friend Class VendorWorkstationDetails
            Inherits EntityTypeConfiguration(Of CountyWorkstationDetailEntity)
            Public Sub New()
                ToTable("CountyWorkstationDetails").HasKey(Function(e) e.CountyWorkstationDetailId)
            End Sub
        End Class
    End Class
End Namespace
