Imports DocuProCommon.Enums

Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' The parties of the documents, of one type; both flags False takes primary and other parties.
    ''' </summary>
    Public Class PartyCriteria
        Public Property PartyType As PartyTypes
        Public Property DocumentIds As New List(Of Integer)
        Public Property ExcludePrimary As Boolean
        Public Property OnlyPrimary As Boolean
        ''' <summary>Reports: swap the two parts of each name around DeliminateChar ("Smith, John" gives "John Smith").</summary>
        Public Property Deliminate As Boolean
        Public Property DeliminateChar As Char
    End Class

    Public Class TorrensCertificateLookupItemCriteria
        Public Property IncludeDummyFirstItem As Boolean?
        Public Property FirstItemText As String
    End Class

    ''' <summary>
    ''' A document, and the caller (user) whose own checkout does not count.
    ''' </summary>
    Public Class DocumentCheckoutCriteria
        Public Property DocumentId As Integer
        Public Property UserId As Integer?
    End Class

    ''' <summary>
    ''' The pending work of one workflow task (queue).
    ''' </summary>
    Public Class PendingWorkflowTasksCriteria
        Public Property TaskId As Integer
    End Class

    Public Class WorkflowSchemaCriteria
        Public Property AddBlankItem As Boolean
    End Class

    ''' <summary>
    ''' The tasks of one schema, or of all when WorkflowSchemaId is Nothing.
    ''' </summary>
    Public Class WorkflowTaskCriteria
        Public Property WorkflowSchemaId As Integer?
    End Class
End Namespace
