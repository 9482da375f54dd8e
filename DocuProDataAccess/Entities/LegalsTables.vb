Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' A legal as converted from an older system (table LKUPLegalsConversion), the source of the TRS lookup.
    ''' </summary>
    Public Class LegalsConversionEntity
        ''' <summary>
        ''' Township, range and section are stored as text, so lookups match them as strings, not as
        ''' numbers.
        ''' </summary>
        Public Property LegalsConversionId As Integer
        Public Property LegalTownship As String
        Public Property LegalRange As String
        Public Property LegalSection As String
    End Class

    ''' <summary>
    ''' SubdivisionID links a unit to its subdivision by value only; no relationship is configured,
    ''' so EF creates no foreign key and loads no navigation for it.
    ''' </summary>
    Public Class SubdivisionUnitEntity
        Public Property SubdivisionUnitId As Integer
        Public Property SubdivisionID As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Like units, aliases hold a plain SubdivisionID with no configured relationship.
    ''' </summary>
    Public Class SubdivisionAliasEntity
        Public Property SubdivisionAliasId As Integer
        Public Property SubdivisionID As Integer
        Public Property Name As String
    End Class

    Public Class JurisdictionEntity
        Public Property JurisdictionId As Integer
        Public Property Code As String
    End Class

    ''' <summary>
    ''' A government lot within a township/range/section.
    ''' </summary>
    Public Class GovernmentLotEntity
        ''' <summary>
        ''' TownshipRangeSectionID holds the key of a TownshipRangeSectionEntity row, but only as a
        ''' plain value with no mapped relationship.
        ''' </summary>
        Public Property GovernmentLotId As Integer
        Public Property TownshipRangeSectionID As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' DocuProDB.OnModelCreating picks up these configuration classes through AddFromAssembly,
    ''' which needs each one to have a public parameterless constructor; no DbSet on DocuProDB
    ''' exposes their types, so queries reach them through Set(Of T)().
    ''' </summary>
    Public Class CityEntityConfiguration
        Inherits EntityTypeConfiguration(Of CityEntity)
        Public Sub New()
            ToTable("Cities")
            HasKey(Function(e) e.CityId)
            ' Subdivisions is left unmapped, so EF never fills it from the database or saves it.
            Ignore(Function(e) e.Subdivisions)
        End Sub
    End Class

    Public Class SubdivisionEntityConfiguration
        Inherits EntityTypeConfiguration(Of SubdivisionEntity)
        Public Sub New()
            ToTable("Subdivisions")
            ' The key property is named SubdivisionID with a capital D, so other entities refer to
            ' subdivisions under that same name.
            HasKey(Function(e) e.SubdivisionID)
        End Sub
    End Class

    Public Class TownshipRangeSectionEntityConfiguration
        Inherits EntityTypeConfiguration(Of TownshipRangeSectionEntity)
        Public Sub New()
            ToTable("TownshipRangeSections")
            HasKey(Function(e) e.TownshipRangeSectionID)
        End Sub
    End Class

    Public Class LegalEntityConfiguration
        Inherits EntityTypeConfiguration(Of LegalEntity)
        Public Sub New()
            ToTable("Legals")
            HasKey(Function(e) e.LegalId)
        End Sub
    End Class

    Public Class LegalsConversionEntityConfiguration
        Inherits EntityTypeConfiguration(Of LegalsConversionEntity)
        Public Sub New()
            ' The table name differs from the entity name, so it must be given explicitly.
            ToTable("LKUPLegalsConversion")
            HasKey(Function(e) e.LegalsConversionId)
        End Sub
    End Class

    Public Class SubdivisionUnitEntityConfiguration
        Inherits EntityTypeConfiguration(Of SubdivisionUnitEntity)
        Public Sub New()
            ToTable("SubdivisionUnits")
            HasKey(Function(e) e.SubdivisionUnitId)
        End Sub
    End Class

    Public Class SubdivisionAliasEntityConfiguration
        Inherits EntityTypeConfiguration(Of SubdivisionAliasEntity)
        Public Sub New()
            ToTable("SubdivisionAliases")
            HasKey(Function(e) e.SubdivisionAliasId)
        End Sub
    End Class

    Public Class JurisdictionEntityConfiguration
        Inherits EntityTypeConfiguration(Of JurisdictionEntity)
        Public Sub New()
            ToTable("Jurisdictions")
            HasKey(Function(e) e.JurisdictionId)
        End Sub
    End Class

    Public Class GovernmentLotEntityConfiguration
        Inherits EntityTypeConfiguration(Of GovernmentLotEntity)
        Public Sub New()
            ToTable("GovernmentLots")
            HasKey(Function(e) e.GovernmentLotId)
        End Sub
    End Class
End Namespace
