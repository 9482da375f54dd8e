Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.Entities
    ''' <summary>
    ''' An assessor (parcel) number of a document, in the document's order.
    ''' </summary>
    Public Class AssessorNumberEntity
        Public Property AssessorNumberId As Integer
        ''' <summary>
        ''' DocumentId is a non-nullable Integer, so an entity created without setting it holds 0
        ''' and would be saved with DocumentId 0.
        ''' </summary>
        Public Property DocumentId As Integer
        ''' <summary>
        ''' AssessorNumber1 maps to a column of that same name, since no HasColumnName is
        ''' configured.
        ''' </summary>
        Public Property AssessorNumber1 As String
        ''' <summary>
        ''' SortOrder carries the number's position within the document. EF adds no ordering of its
        ''' own, so a reader wanting document order must sort by this value.
        ''' </summary>
        Public Property SortOrder As Integer
    End Class

    ''' <summary>
    ''' A class (DocumentClasses) given to a document.
    ''' </summary>
    Public Class DocumentClassLinkEntity
        Public Property DocumentClassLinkId As Integer
        Public Property DocumentId As Integer
        Public Property ClassId As Integer
    End Class

    ''' <summary>
    ''' A concealed pistol licence (CPL) recorded as a document.
    ''' </summary>
    Public Class ConcealedPistolLicenseEntity
        Public Property ConcealedPistolLicenseId As Integer
        Public Property DocumentId As Integer
        Public Property LicenseeName As String
        Public Property LicenseNumber As String
        ''' <summary>
        ''' ExpirationDate is Date?, so a licence with no recorded expiry stays Nothing (NULL). This
        ''' avoids Date.MinValue, which a SQL datetime column cannot hold.
        ''' </summary>
        Public Property ExpirationDate As Date?
    End Class

    Public Class BirthRecordEntity
        Public Property BirthRecordId As Integer
        Public Property DocumentId As Integer
        Public Property ChildName As String
        Public Property DateOfBirth As Date?
        Public Property PlaceOfBirth As String
        Public Property Sex As String
    End Class

    Public Class DeathRecordEntity
        Public Property DeathRecordId As Integer
        Public Property DocumentId As Integer
        Public Property DecedentName As String
        Public Property DateOfDeath As Date?
        Public Property PlaceOfDeath As String
        ''' <summary>
        ''' Age is Integer?, so an unknown age (Nothing) is kept apart from an age of 0.
        ''' </summary>
        Public Property Age As Integer?
        Public Property Sex As String
        Public Property CauseOfDeath As String
    End Class

    ''' <summary>
    ''' An item of a document (ItemType "Legal", "Party", ...; ItemId its row) filled in by automatic indexing.
    ''' </summary>
    Public Class AutoIndexedItemEntity
        Public Property AutoIndexedItemId As Integer
        Public Property DocumentId As Integer
        Public Property ItemType As String
        ''' <summary>
        ''' ItemId is nullable, so an item can be stored with its ItemType alone. ItemType is free
        ''' text, and nothing in this class restricts its values.
        ''' </summary>
        Public Property ItemId As Integer?
        ''' <summary>
        ''' Confidence, like other unconfigured decimals, is sent with EF6's default scale of 2, so
        ''' further decimal places are not kept.
        ''' </summary>
        Public Property Confidence As Decimal
    End Class

    ''' <summary>
    ''' A sub-report layout of a report definition.
    ''' </summary>
    Public Class ReportSubdefinitionEntity
        Public Property ReportSubdefinitionId As Integer
        Public Property ReportDefinitionId As Integer
        Public Property Layout As String
    End Class

    Public Class AssessorNumberConfiguration
        Inherits EntityTypeConfiguration(Of AssessorNumberEntity)
        Public Sub New()
            ToTable("AssessorNumbers")
            ' EF6's convention would look for AssessorNumberEntityId or Id, so HasKey names
            ' AssessorNumberId as the key.
            HasKey(Function(e) e.AssessorNumberId)
        End Sub
    End Class

    Public Class DocumentClassLinkConfiguration
        Inherits EntityTypeConfiguration(Of DocumentClassLinkEntity)
        Public Sub New()
            ToTable("DocumentClassLinks")
            HasKey(Function(e) e.DocumentClassLinkId)
        End Sub
    End Class

    Public Class CollateralInformationConfiguration
        Inherits EntityTypeConfiguration(Of CollateralInformation)
        Public Sub New()
            ' Maps CollateralInformation, a DocuProCommon.POCO class used directly as the entity,
            ' to a table of the same singular name.
            ToTable("CollateralInformation")
            HasKey(Function(e) e.CollateralInformationId)
        End Sub
    End Class

    Public Class ConcealedPistolLicenseConfiguration
        Inherits EntityTypeConfiguration(Of ConcealedPistolLicenseEntity)
        Public Sub New()
            ToTable("ConcealedPistolLicenses")
            HasKey(Function(e) e.ConcealedPistolLicenseId)
        End Sub
    End Class

    Public Class BirthRecordConfiguration
        Inherits EntityTypeConfiguration(Of BirthRecordEntity)
        Public Sub New()
            ToTable("BirthRecords")
            HasKey(Function(e) e.BirthRecordId)
        End Sub
    End Class

    Public Class DeathRecordConfiguration
        Inherits EntityTypeConfiguration(Of DeathRecordEntity)
        Public Sub New()
            ToTable("DeathRecords")
            HasKey(Function(e) e.DeathRecordId)
        End Sub
    End Class

    Public Class AutoIndexedItemConfiguration
        Inherits EntityTypeConfiguration(Of AutoIndexedItemEntity)
        Public Sub New()
            ToTable("AutoIndexedItems")
            HasKey(Function(e) e.AutoIndexedItemId)
        End Sub
    End Class

    Public Class ReportSubdefinitionConfiguration
        Inherits EntityTypeConfiguration(Of ReportSubdefinitionEntity)
        Public Sub New()
            ToTable("ReportSubdefinitions")
            ' Keyed by its own ReportSubdefinitionId. ReportDefinitionId is a plain column here,
            ' with no relationship declared to ReportDefinitions.
            HasKey(Function(e) e.ReportSubdefinitionId)
        End Sub
    End Class
End Namespace
