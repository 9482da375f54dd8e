Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' Maps MarriageLicenseEntity to the MarriageLicenses table and keys it. The setting takes
    ''' effect once an instance is added to a DbModelBuilder's Configurations. The other classes in
    ''' this file follow the same ToTable-then-HasKey pattern.
    ''' </summary>
    Public Class MarriageLicenseConfiguration
        Inherits EntityTypeConfiguration(Of MarriageLicenseEntity)
        Public Sub New()
            ToTable("MarriageLicenses")
            ' HasKey is required here because EF6 looks by convention for a property named Id or
            ' MarriageLicenseEntityId. LicenseId matches neither, so without this line building
            ' the model fails with no key defined.
            HasKey(Function(e) e.LicenseId)
        End Sub
    End Class

    Public Class MarriageGenderConfiguration
        Inherits EntityTypeConfiguration(Of MarriageGenderEntity)
        Public Sub New()
            ' ToTable names the table outright; otherwise EF6 would pluralize the class name into
            ' a table called MarriageGenderEntities.
            ToTable("MarriageGenders")
            HasKey(Function(e) e.GenderId)
        End Sub
    End Class

    Public Class MarriageEndReasonConfiguration
        Inherits EntityTypeConfiguration(Of MarriageEndReasonEntity)
        Public Sub New()
            ToTable("MarriageEndReasons")
            HasKey(Function(e) e.EndReasonId)
        End Sub
    End Class

    Public Class MarriageRaceConfiguration
        Inherits EntityTypeConfiguration(Of MarriageRaceEntity)
        Public Sub New()
            ToTable("MarriageRaces")
            HasKey(Function(e) e.RaceId)
        End Sub
    End Class

    Public Class MarriageStateConfiguration
        Inherits EntityTypeConfiguration(Of MarriageStateEntity)
        Public Sub New()
            ToTable("MarriageStates")
            HasKey(Function(e) e.StateId)
        End Sub
    End Class

    Public Class MarriageFieldTypeConfiguration
        Inherits EntityTypeConfiguration(Of MarriageFieldTypeEntity)
        Public Sub New()
            ToTable("MarriageFieldTypes")
            HasKey(Function(e) e.FieldTypeId)
        End Sub
    End Class

    Public Class MarriageStateFieldConfiguration
        Inherits EntityTypeConfiguration(Of MarriageStateFieldEntity)
        Public Sub New()
            ToTable("MarriageStateFields")
            HasKey(Function(e) e.MarriageStateFieldId)
        End Sub
    End Class
End Namespace
