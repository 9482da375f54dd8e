Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.Entities
    Public Class ImageConfiguration
        Inherits EntityTypeConfiguration(Of ImageEntity)
        Public Sub New()
            ToTable("Images")
            HasKey(Function(e) e.ImageId)
        End Sub
    End Class
End Namespace
