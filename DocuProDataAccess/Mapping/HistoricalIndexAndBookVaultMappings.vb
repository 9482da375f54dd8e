Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.Mapping
    ''' <summary>
    ''' Maps historical index listings and their images, then book vault records and their images,
    ''' each to a named table and key.
    ''' </summary>
    Public Class HistoricalIndexListingEntityConfiguration
        Inherits EntityTypeConfiguration(Of HistoricalIndexListingEntity)
        Public Sub New()
            ToTable("HistoricalIndexListings")
            HasKey(Function(e) e.HistoricalIndexListingId)
        End Sub
    End Class

    Public Class HistoricalIndexImageEntityConfiguration
        Inherits EntityTypeConfiguration(Of HistoricalIndexImageEntity)
        Public Sub New()
            ToTable("HistoricalIndexImages")
            HasKey(Function(e) e.HistoricalIndexImageId)
        End Sub
    End Class

    Public Class BookVaultEntityConfiguration
        Inherits EntityTypeConfiguration(Of BookVaultEntity)
        Public Sub New()
            ' The table name BookVault is singular; without ToTable, EF6 would pluralize the class
            ' name to BookVaultEntities.
            ToTable("BookVault")
            HasKey(Function(e) e.BookVaultID)
        End Sub
    End Class

    Public Class BookVaultImageEntityConfiguration
        Inherits EntityTypeConfiguration(Of BookVaultImageEntity)
        Public Sub New()
            ToTable("BookVaultImages")
            ' The key property is BookVaultImagesID, plural and with a capital ID, so code and
            ' queries must use that exact name.
            HasKey(Function(e) e.BookVaultImagesID)
        End Sub
    End Class
End Namespace
