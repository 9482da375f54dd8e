Namespace DocuProCommon.Entities
    Public Class EventLogEntity
        Public Property EventLogId As Integer
        Public Property Title As String
        Public Property Details As String
        ''' <summary>An EventItemTypes value.</summary>
        Public Property ItemType As Integer
        Public Property ItemId As Integer
        Public Property UserId As Integer
        Public Property Workstation As String
        Public Property EntryDateTime As Date
        Public Property EventDateTime As Date
    End Class

    Public Class ZipCodeEntity
        Public Property ZipCodeId As Integer
        Public Property Code As String
        Public Property City As String
        Public Property State As String
    End Class

    Public Class ExportProfileEntity
        Public Property ProfileID As Integer
        Public Property Name As String
        Public Property Workstation As String
        Public Property ClassFilterList As String
        Public Property DeptFilterList As String
        Public Property ControlState As String
        Public Property Password As String
        Public Property LastExport As Date?
    End Class

    Public Class StateEntity
        Public Property StateId As Integer
        Public Property Abbreviation As String
        Public Property Name As String
    End Class

    ''' <summary>
    ''' A shortcut of the shell's menu: shown where OfficeState (when set) is the office's state, the module
    ''' (a 2-character ModuleKey) is licensed and the user holds SecurityKey (when set).
    ''' </summary>
    Public Class MenuItemEntity
        Public Property MenuItemID As Integer
        Public Property MenuItemTypeID As Integer
        Public Property DisplayText As String
        ''' <summary>Display text with {option_key} tokens, filled in from the options.</summary>
        Public Property LookupDisplayText As String
        Public Property SecurityKey As String
        Public Property ModuleKey As String
        Public Property OfficeState As String
    End Class

    ''' <summary>
    ''' An instrument (document type), with the tabs and labels its documents show. DepartmentInstruments and
    ''' InstrumentGroups are its links, saved by the instrument DAL.
    ''' </summary>
    Public Class InstrumentEntity
        Public Property InstrumentId As Integer
        Public Property Name As String
        Public Property Code As String
        Public Property IsDocumentType As Boolean?
        Public Property Active As Boolean?
        Public Property BookTypeId As Integer?
        Public Property FieldGroupId As Integer?
        Public Property WorkflowSchemaId As Integer?
        Public Property ERecordingSchemaId As Integer?
        Public Property ERecord As Boolean?
        Public Property CanRelease As Boolean?
        Public Property Restricted As Boolean?
        Public Property ExportToiDoc As Boolean?
        Public Property HasLabelsDefined As Boolean?
        Public Property DocLabel As String
        Public Property DocumentLabel2 As String
        Public Property Party1 As String
        Public Property Party2 As String
        Public Property ShowMainTab As Boolean?
        Public Property ShowFeeTab As Boolean?
        Public Property ShowRelatingTab As Boolean?
        Public Property ShowExtendedTab As Boolean?
        Public Property ShowAssessorTab As Boolean?
        Public Property ShowCollateralTab As Boolean?
        Public Property ShowLegalsTab As Boolean?
        Public Property ShowBirthTab As Boolean?
        Public Property ShowDeathTab As Boolean?
        Public Property ShowCPLTab As Boolean?
        Public Property ShowBusinessRegistrationTab As Boolean?
        Public Property LienSearch As Boolean?
        Public Property SalesReport As Boolean?
        Public Property MortgageRegistration As Boolean?
        Public Property PT55 As Boolean?
        Public Property DepartmentInstruments As New List(Of POCO.DepartmentInstrument)
        Public Property InstrumentGroups As New List(Of InstrumentGroupInstrumentEntity)
    End Class

    ''' <summary>
    ''' The membership of an instrument in an instrument group.
    ''' </summary>
    Public Class InstrumentGroupInstrumentEntity
        Public Property InstrumentGroupInstrumentId As Integer
        Public Property InstrumentGroupId As Integer
        Public Property InstrumentId As Integer
    End Class

    Public Class UserEntity
        Public Property UserId As Integer
        Public Property UserName As String
        Public Property FullName As String
        Public Property IsPublicPrintingUser As Boolean
    End Class

    Public Class FeeInputEntity
        Public Property FeeInputId As Integer
        Public Property Code As String
        Public Property Name As String
        Public Property MaxLength As Integer?
        ''' <summary>The kind of value: a type code (b, d, i, n, t, tm, p) that ConvertFeeInputCodeToName names.</summary>
        Public Property Type As String
        Public Property InternalType As String
        ''' <summary>The custom-field group whose values the input offers, if any.</summary>
        Public Property LookupGroup As Integer?
        Public Property SortOrder As Integer?
        ''' <summary>The custom field the value is taken from, if any.</summary>
        Public Property CustomFieldID As Integer?
    End Class
End Namespace
