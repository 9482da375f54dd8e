Namespace DocuProCommon.Criteria
    ''' <summary>
    ''' Names an option: its key, and the workstation or user it belongs to (neither for a global option),
    ''' with the value to write and the defaults to apply when it is blank.
    ''' </summary>
    Public Class OptionCriteria
        Public Property OptionKey As String
        Public Property OptionValue As String
        Public Property WorkstationName As String
        Public Property UserId As Long?
        Public Property DefaultStringValue As String
        Public Property DefaultIntegerValue As Integer?
        Public Property DefaultBooleanValue As Boolean?

        ''' <summary>
        ''' The older name of DefaultBooleanValue.
        ''' </summary>
        Public Property BooleanReturnValueIfOptionDoesntExist As Boolean?
            Get
                Return DefaultBooleanValue
            End Get
            Set(value As Boolean?)
                DefaultBooleanValue = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(optionKey As String)
            Me.OptionKey = optionKey
        End Sub
    End Class

    ''' <summary>
    ''' The export profiles of one workstation, or of all when WorkstationName is blank.
    ''' </summary>
    Public Class ExportProfileCriteria
        Public Property WorkstationName As String
    End Class

    ''' <summary>
    ''' A state by id, abbreviation or name; the criteria that are set must all match.
    ''' </summary>
    Public Class StateCriteria
        Public Property StateId As Integer?
        Public Property Abbreviation As String
        Public Property Name As String
    End Class
End Namespace

Namespace DocuProCommon.Criteria
    Public Class UserCriteria
        Public Property IncludeAllUserEntry As Boolean?
    End Class

    Public Class CustomerCriteria
        Public Property IncludeBlankItemAtTop As Boolean
        Public Property IncludeInactive As Boolean
    End Class

    Public Class DepartmentCriteria
        Public Property IncludeAdditionalItemFirst As Boolean
        Public Property AdditionalFirstItemText As String
    End Class

    Public Class DashboardCriteria
        Public Property IncludeAllCategory As Boolean
    End Class
End Namespace
