Imports DocuProCommon.Core
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums

Namespace DocuProCommon.POCO
    ''' <summary>
    ''' A row of the instrument grid, as it is listed and edited there.
    ''' </summary>
    Public Class InstrumentListItem
        ''' <summary>
        ''' The instrument's key; zero is the default on a new row until a saved id is set.
        ''' </summary>
        Public Property InstrumentID As Integer
        Public Property InstrumentName As String
        Public Property InstrumentCode As String
        Public Property Active As Boolean
        Public Property ReceiptItemOnly As Boolean
        ''' <summary>
        ''' Nullable, so a row can carry no book type at all; Nothing here is distinct from an id of
        ''' zero.
        ''' </summary>
        Public Property BookTypeID As Integer?
        ''' <summary>
        ''' Nullable like BookTypeID; Nothing means no custom field group is linked.
        ''' </summary>
        Public Property CustomFieldGroupId As Integer?
        Public Property WorkflowSchemaID As Integer?
        Public Property ERecordingSchemaID As Integer?
        ''' <summary>
        ''' A plain Boolean, so False both when the option is turned off and when it was never set.
        ''' </summary>
        Public Property UseInstrumentsLabelDefinitions As Boolean
        Public Property CanRelease As Boolean
        Public Property RestrictFromPublic As Boolean
        Public Property ExportToIDoc As Boolean
        Public Property AllowInERecording As Boolean
        Public Property GrantorLabel As String
        Public Property GranteeLabel As String
        Public Property PrimaryDocumentLabel As String
        Public Property SecondaryDocumentLabel As String
        ''' <summary>
        ''' These three nullable format ids appear on SaveInstrumentArgs under other names
        ''' (CPLRenewalFormat, BusinessRegistrationFormFormat, BusinessRegistrationRenewalFormat).
        ''' No shared type links the two classes, so copying between them must pair each field by
        ''' hand.
        ''' </summary>
        Public Property ConcealedPistolLicenseRenewalFormatId As Integer?
        Public Property BusinessRegistrationFormFormatId As Integer?
        Public Property BusinessRegistrationRenewalFormFormatId As Integer?
    End Class

    ''' <summary>
    ''' A report layout (form) of a report type.
    ''' </summary>
    Public Class ReportDefinition
        ''' <summary>
        ''' Identifies the layout; InstrumentForm.ReportDefinitionId holds values of this id.
        ''' </summary>
        Public Property ReportDefinitionId As Integer
        Public Property Name As String
        ''' <summary>A ReportTypes value.</summary>
        Public Property ReportType As Integer
        ''' <summary>The report designer's layout.</summary>
        Public Property Layout As String
    End Class

    ''' <summary>
    ''' The form an instrument type prints for a report type.
    ''' </summary>
    Public Class InstrumentForm
        Public Property InstrumentId As Integer
        ''' <summary>
        ''' This is typed as the ReportTypes enum, while ReportDefinition.ReportType holds the same
        ''' kind of value as a plain Integer. Matching a form to its definitions therefore needs a
        ''' conversion between the two.
        ''' </summary>
        Public Property ReportType As ReportTypes
        Public Property ReportDefinitionId As Integer
        ''' <summary>
        ''' Holds the name to show beside ReportDefinitionId, so a list of forms can be displayed
        ''' without loading each definition.
        ''' </summary>
        Public Property ReportName As String
    End Class
End Namespace

Namespace DocuProCommon.POCO.Results
    Public Class InstrumentImportResult
        ''' <summary>
        ''' Created empty with the result, so an importer can add items at once and a caller can
        ''' count them without a null check.
        ''' </summary>
        Public Property ValidationResults As New List(Of ValidationItem)
        Public Property ImportedInstrumentCount As Integer
    End Class
End Namespace

Namespace DocuProCommon.DocumentAPI
    ''' <summary>
    ''' An instrument as the document API lists it.
    ''' </summary>
    Public Class APIInstrument
        Public Property InstrumentId As Integer
        Public Property Name As String
        Public Property Code As String
        Public Property IsDocumentType As Boolean
    End Class
End Namespace

Namespace DocuProCommon.Criteria
    Public Class InstrumentCriteria
        ''' <summary>
        ''' When True, callers expect a leading extra entry in the list, with
        ''' AdditionalItemFirstText as its text.
        ''' </summary>
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalItemFirstText As String
        Public Property ActiveOnly As Boolean
    End Class

    Public Class InstrumentGroupCriteria
        Public Property IncludeAdditionalItemFirst As Boolean
        ''' <summary>
        ''' Named AdditionalFirstItemText here, unlike AdditionalItemFirstText on
        ''' InstrumentCriteria; code handling both classes must use each name as it stands.
        ''' </summary>
        Public Property AdditionalFirstItemText As String
    End Class
End Namespace

Namespace DocuProCommon.Arguments
    ''' <summary>
    ''' An instrument to save, with its report formats and the links removed in the dialog.
    ''' </summary>
    Public Class SaveInstrumentArgs
        Public Property Instrument As InstrumentEntity
        ''' <summary>
        ''' Holds the name as it was before editing, so the save can compare it with Instrument's
        ''' current name.
        ''' </summary>
        Public Property OriginalInstrumentName As String
        Public Property CPLRenewalFormat As Integer?
        Public Property BusinessRegistrationFormFormat As Integer?
        Public Property BusinessRegistrationRenewalFormat As Integer?
        ''' <summary>
        ''' This list and the two below start empty rather than Nothing, so a dialog with nothing to
        ''' report can leave them untouched.
        ''' </summary>
        Public Property OtherInstrumentCodes As New List(Of String)
        ''' <summary>
        ''' Qualified as POCO.DepartmentInstrument because this class sits in the Arguments
        ''' namespace, outside POCO.
        ''' </summary>
        Public Property RemovedDepartmentInstruments As New List(Of POCO.DepartmentInstrument)
        Public Property RemovedInstrumentGroups As New List(Of InstrumentGroupInstrumentEntity)
    End Class
End Namespace
