Imports DocuProCommon
Imports DocuProCommon.Entities
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
    ''' <summary>
    ''' Resolves the public printing department from the "public_printing_department" option and
    ''' checks a user's access to it.
    ''' </summary>
    Public Class PublicPrintingProcessor

#Region "Declarations"
        Private _optionsDal As Lazy(Of OptionsDal)
        Private _userDal As Lazy(Of UserDal)
        Private _departmentDal As Lazy(Of DepartmentDal)
        Private ReadOnly _connectionString As String

#End Region

#Region "Constructors"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New(ByVal connectionString As String)
            'we need to have the constructor so that we can inject the connection string...since we don't know (at this level) what 
            'environment we are running under, we could hardcode something in here, but it would have to be something like prod each time
            'when in actuality, we want this processor to run on whatever the conn string says to run on
            _connectionString = connectionString
            _InitializeDals()
        End Sub
#End Region

#Region "Initializers"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Sub _InitializeDals()
            _departmentDal = New Lazy(Of DepartmentDal)(Function() _LoadDepartmentDal())
            _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
            _userDal = New Lazy(Of UserDal)(Function() _LoadUserDal())
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadDepartmentDal() As DepartmentDal
            Dim dal As DepartmentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New DepartmentDal()
            Else
                dal = New DepartmentDal(_connectionString)
            End If

            Return dal
        End Function
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadOptionsDal() As OptionsDal
            Dim dal As OptionsDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New OptionsDal()
            Else
                dal = New OptionsDal(_connectionString)
            End If

            Return dal
        End Function
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadUserDal() As UserDal
            Dim dal As UserDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New UserDal()
            Else
                dal = New UserDal(_connectionString)
            End If

            Return dal
        End Function
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' If the option is missing or not numeric, the response is returned with none of its
        ''' fields set. No user or department lookup is made in that case.
        ''' </summary>
        Public Function DoesUserHaveAccessToPublicPrintingDepartment(userID As Long) As CanAccessPublicPrintingDepartmentResponse
            Dim response As New CanAccessPublicPrintingDepartmentResponse

            'get the option that holds the dept
            Dim value As String = _optionsDal.Value.GetOptionValue(New OptionCriteria With {.OptionKey = "public_printing_department"})

            'make sure it is a number
            If IsNumeric(value) Then
                response.PublicPrintingDepartmentId = CLng(value)
                'if the option is there and has a value, then check to see if the user can access it
                response.CanAccessPublicPrintingDepartment = _userDal.Value.CanUserAccessDepartment(userID, CLng(value))

                'also try to get the dept name
                response.PublicPrintingDepartmentName = _departmentDal.Value.GetDepartmentName(CInt(value))
            End If

            Return response
        End Function
#End Region

    End Class
End Namespace
