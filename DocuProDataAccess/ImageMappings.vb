Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities

Namespace DocuProDataAccess
    ''' <summary>
    ''' Maps ImageEntity to Images, keyed by ImageId, and ImageTypeEntity below to ImageTypes, keyed
    ''' by ImageTypeId. Neither key fits EF6's Id or class-name-plus-Id convention.
    ''' </summary>
    Public Class ImageEntityConfiguration
        Inherits EntityTypeConfiguration(Of ImageEntity)

        Public Sub New()
            ToTable("Images")
            HasKey(Function(e) e.ImageId)
        End Sub
    End Class

    Public Class ImageTypeEntityConfiguration
        Inherits EntityTypeConfiguration(Of ImageTypeEntity)

        Public Sub New()
            ToTable("ImageTypes")
            HasKey(Function(e) e.ImageTypeId)
        End Sub
    End Class
End Namespace
