Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.Mapping
    ''' <summary>
    ''' The tables of documents' parties, links, certificates, workflow, custom fields and instruments.
    ''' </summary>
    Friend Class DocumentMappings
        ''' <summary>
        ''' Each nested configuration is Friend, so only code in this assembly can create and
        ''' register it. Each one chains HasKey onto the configuration object that ToTable returns.
        ''' </summary>
        Friend Class Parties
            Inherits EntityTypeConfiguration(Of PartyEntity)
            Public Sub New()
                ' PartyId is set as the key because EF6's convention would look for Id or
                ' PartyEntityId.
                ToTable("Parties").HasKey(Function(e) e.PartyId)
            End Sub
        End Class

        Friend Class MarriagePartyRaces
            Inherits EntityTypeConfiguration(Of MarriagePartyRacesEntity)
            Public Sub New()
                ToTable("MarriagePartyRaces").HasKey(Function(e) e.MarriagePartyRaceId)
            End Sub
        End Class

        Friend Class RelatedDocuments
            Inherits EntityTypeConfiguration(Of RelatedDocumentEntity)
            Public Sub New()
                ToTable("RelatedDocuments").HasKey(Function(e) e.RelatedDocumentId)
            End Sub
        End Class

        Friend Class DocumentInstruments
            Inherits EntityTypeConfiguration(Of DocumentInstrumentEntity)
            Public Sub New()
                ' DocumentInstrumentEntity has its own key, DocumentInstrumentId, so the model
                ' lets a document carry several instrument rows.
                ToTable("DocumentInstruments").HasKey(Function(e) e.DocumentInstrumentId)
            End Sub
        End Class

        Friend Class TorrensCertificates
            Inherits EntityTypeConfiguration(Of TorrensCertificateEntity)
            Public Sub New()
                ' The key is CertificateId, not TorrensCertificateId, so a rename of that property
                ' has to be matched here.
                ToTable("TorrensCertificates").HasKey(Function(e) e.CertificateId)
            End Sub
        End Class

        Friend Class TorrensCertificateTypes
            Inherits EntityTypeConfiguration(Of TorrensCertificateTypeEntity)
            Public Sub New()
                ToTable("TorrensCertificateTypes").HasKey(Function(e) e.CertificateTypeId)
            End Sub
        End Class

        Friend Class WorkflowSchemas
            Inherits EntityTypeConfiguration(Of WorkflowSchemaEntity)
            Public Sub New()
                ToTable("WorkflowSchemas").HasKey(Function(e) e.WorkflowSchemaId)
            End Sub
        End Class

        Friend Class WorkflowTasks
            Inherits EntityTypeConfiguration(Of WorkflowTaskEntity)
            Public Sub New()
                ' WorkflowTaskEntity is keyed by TaskId. With neither Id nor WorkflowTaskEntityId
                ' present, dropping this HasKey would leave the entity keyless and model building
                ' would fail.
                ToTable("WorkflowTasks").HasKey(Function(e) e.TaskId)
            End Sub
        End Class

        Friend Class WorkflowTaskUsers
            Inherits EntityTypeConfiguration(Of WorkflowTaskUserEntity)
            Public Sub New()
                ToTable("WorkflowTaskUsers").HasKey(Function(e) e.WorkflowTaskUserId)
            End Sub
        End Class

        Friend Class WorkflowTaskOptions
            Inherits EntityTypeConfiguration(Of WorkflowTaskOptionEntity)
            Public Sub New()
                ToTable("WorkflowTaskOptions").HasKey(Function(e) e.WorkflowTaskOptionId)
            End Sub
        End Class

        Friend Class PendingWorkflowEvents
            Inherits EntityTypeConfiguration(Of PendingWorkflowEventEntity)
            Public Sub New()
                ToTable("PendingWorkflowEvents").HasKey(Function(e) e.PendingWorkflowEventId)
            End Sub
        End Class

        Friend Class AutoIndexConfidences
            Inherits EntityTypeConfiguration(Of AutoIndexConfidence)
            Public Sub New()
                ' AutoIndexConfidence is a DocuProCommon class mapped as is. Its key,
                ' AutoIndexConfidenceId, already matches EF6's convention, and HasKey states it
                ' explicitly.
                ToTable("AutoIndexConfidences").HasKey(Function(e) e.AutoIndexConfidenceId)
            End Sub
        End Class

        Friend Class CustomFieldGroups
            Inherits EntityTypeConfiguration(Of CustomFieldGroup)
            Public Sub New()
                ToTable("CustomFieldGroups").HasKey(Function(e) e.FieldGroupId)
                ' Fields and AssociatedInstruments are left out of the model, so EF neither loads
                ' nor saves them. After a query they hold only what the class itself sets, and any
                ' contents must be supplied outside EF.
                Ignore(Function(e) e.Fields)
                Ignore(Function(e) e.AssociatedInstruments)
            End Sub
        End Class

        Friend Class CustomFields
            Inherits EntityTypeConfiguration(Of CustomField)
            Public Sub New()
                ' CustomField has no Ignore calls, so its public read-write properties of
                ' supported types map to columns of the same name in CustomFields.
                ToTable("CustomFields").HasKey(Function(e) e.CustomFieldId)
            End Sub
        End Class

        Friend Class DocumentCustomFieldValues
            Inherits EntityTypeConfiguration(Of DocumentCustomFieldValueEntity)
            Public Sub New()
                ' Each stored value is keyed by its own DocumentCustomFieldValueId rather than a
                ' composite key, so the model does not prevent two rows with the same document and
                ' field.
                ToTable("DocumentCustomFieldValues").HasKey(Function(e) e.DocumentCustomFieldValueId)
            End Sub
        End Class

        Friend Class InstrumentGroups
            Inherits EntityTypeConfiguration(Of InstrumentGroupEntity)
            Public Sub New()
                ToTable("InstrumentGroups").HasKey(Function(e) e.InstrumentGroupId)
            End Sub
        End Class

        Friend Class InstrumentGroupInstruments
            Inherits EntityTypeConfiguration(Of InstrumentGroupInstrumentEntity)
            Public Sub New()
                ' Join rows between instrument groups and instruments get their own surrogate key,
                ' InstrumentGroupInstrumentId, instead of a composite key.
                ToTable("InstrumentGroupInstruments").HasKey(Function(e) e.InstrumentGroupInstrumentId)
            End Sub
        End Class

        Friend Class BookTypes
            Inherits EntityTypeConfiguration(Of BookTypeEntity)
            Public Sub New()
                ToTable("BookTypes").HasKey(Function(e) e.BookTypeId)
            End Sub
        End Class

        Friend Class ReportDefinitions
            Inherits EntityTypeConfiguration(Of ReportDefinition)
            Public Sub New()
                ' ReportDefinition comes from DocuProCommon.Reports.POCO.
                ' ReportSubdefinitionEntity rows point to it by ReportDefinitionId.
                ToTable("ReportDefinitions").HasKey(Function(e) e.ReportDefinitionId)
            End Sub
        End Class

        Friend Class InstrumentTypeReportDefinitions
            Inherits EntityTypeConfiguration(Of InstrumentTypeReportDefinitionEntity)
            Public Sub New()
                ' Keyed by InstrumentTypeReportDefinitionId. No relationship to instrument types
                ' or report definitions is declared here.
                ToTable("InstrumentTypeReportDefinitions").HasKey(Function(e) e.InstrumentTypeReportDefinitionId)
            End Sub
        End Class
    End Class
End Namespace
