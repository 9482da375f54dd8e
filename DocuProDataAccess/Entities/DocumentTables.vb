Namespace DocuProDataAccess.Entities
    Public Class TorrensCertificateTypeEntity
        Public Property CertificateTypeId As Integer
        Public Property Name As String
        ''' <summary>A TorrensCertificateInternalTypes value.</summary>
        Public Property InternalType As Integer
    End Class

    ''' <summary>
    ''' A step (queue) of a workflow schema.
    ''' </summary>
    Public Class WorkflowTaskEntity
        Public Property TaskId As Integer
        Public Property WorkflowSchemaId As Integer
        Public Property Name As String
        Public Property SortOrder As Integer
    End Class

    ''' <summary>
    ''' A user who may work a workflow task.
    ''' </summary>
    Public Class WorkflowTaskUserEntity
        Public Property WorkflowTaskUserId As Integer
        Public Property TaskId As Integer
        Public Property UserId As Integer
    End Class

    Public Class WorkflowTaskOptionEntity
        Public Property WorkflowTaskOptionId As Integer
        Public Property TaskId As Integer
        Public Property OptionKey As String
        Public Property OptionValue As String
    End Class

    ''' <summary>
    ''' A document waiting at a workflow task; lower Priority first, then the oldest.
    ''' </summary>
    Public Class PendingWorkflowEventEntity
        Public Property PendingWorkflowEventId As Integer
        Public Property DocumentId As Integer
        Public Property TaskId As Integer
        Public Property Priority As Integer
        Public Property CreatedDate As Date
    End Class

    ''' <summary>
    ''' The value a document holds in a custom field.
    ''' </summary>
    Public Class DocumentCustomFieldValueEntity
        Public Property DocumentCustomFieldValueId As Integer
        Public Property DocumentId As Integer
        Public Property CustomFieldId As Integer
        Public Property FieldValue As String
    End Class
End Namespace

Namespace DocuProDataAccess.Entities
    Public Class InstrumentGroupEntity
        Public Property InstrumentGroupId As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A book type; with AutoBook the book and page of its documents are assigned automatically.
    ''' </summary>
    Public Class BookTypeEntity
        Public Property BookTypeId As Integer
        Public Property Name As String
        Public Property AutoBook As Boolean
    End Class

    ''' <summary>
    ''' The report definition (form) an instrument type prints for a report type.
    ''' </summary>
    Public Class InstrumentTypeReportDefinitionEntity
        Public Property InstrumentTypeReportDefinitionId As Integer
        Public Property InstrumentId As Integer
        ''' <summary>A ReportTypes value.</summary>
        Public Property ReportType As Integer
        Public Property ReportDefinitionId As Integer
    End Class
End Namespace
