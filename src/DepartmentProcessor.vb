' Validates and saves department records with their instrument links, blocks deletion of
' departments tied to documents, users or instruments, and otherwise passes calls straight to a
' department data access object. The department and options data access objects are each created
' on first use. They use the stored connection string when one was given and their parameterless
' constructors when it is blank. Saving runs the optional validation first and writes only when it
' returns no items. Deleting removes the department before its options. Outcomes come back as
' lists of ValidationItem, which are empty on success.
#Region " Imports "

Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core.CommonDefaults
Imports DocuProCommon.Core.ExtensionMethods
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core
Imports DocuProCommon.Enums

#End Region

Namespace Processors
Public Class DepartmentProcessor

#Region " Private Cached Objects "
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, which makes both loaders fall back
    ''' to the data access objects' parameterless constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Lazy holds off building the data access object until .Value is first read, and then reuses
    ''' that one instance for the rest of this processor's calls.
    ''' </summary>
    Private _departmentDal As Lazy(Of DocuProDataAccess.DAL.DepartmentDal)
    Private _optionsDal As Lazy(Of DocuProDataAccess.DAL.OptionsDal)

#End Region

#Region " Constructors "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New()
        ' Without this call both Lazy fields stay Nothing, and every public method would throw
        ' NullReferenceException on .Value.
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Public Sub New(connectionString As String)
        Me._connectionString = connectionString
        _InitializeDals()
    End Sub

#End Region

#Region " Private Methods "

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Sub _InitializeDals()
        ' The factory lambdas run on first .Value access rather than here, so they read
        ' _connectionString at that later moment.
        _departmentDal = New Lazy(Of DocuProDataAccess.DAL.DepartmentDal)(Function() _LoadDepartmentDal())
        _optionsDal = New Lazy(Of DocuProDataAccess.DAL.OptionsDal)(Function() _LoadOptionsDal())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadDepartmentDal() As DocuProDataAccess.DAL.DepartmentDal
        ' A whitespace-only string counts as absent, so "  " gets the same parameterless
        ' constructor as Nothing.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DocuProDataAccess.DAL.DepartmentDal
        End If
        Return New DocuProDataAccess.DAL.DepartmentDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Initialization)>
    Private Function _LoadOptionsDal() As DocuProDataAccess.DAL.OptionsDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New DocuProDataAccess.DAL.OptionsDal
        End If
        Return New DocuProDataAccess.DAL.OptionsDal(_connectionString)
    End Function

    ''' <summary>
    ''' Gathers every problem it finds instead of stopping at the first one. The name check passes
    ''' the department's own id alongside its name.
    ''' </summary>
    Private Function _ValidateDepartment(department As Department) As List(Of ValidationItem)

        Dim validationItems As List(Of ValidationItem) = New List(Of ValidationItem)

        Dim departmentNameExists As Boolean = _departmentDal.Value.IsDepartmentNameUsed(department.Name, department.DepartmentId)
        If departmentNameExists Then
            validationItems.Add(New ValidationItem("Department name already exists. Please enter another name.", ErrorSeverity.Critical, 0))
        End If

        ' The block is entered when any of the three numbering flags is set, even though the flags
        ' call for different checks inside it.
        If department.UseAutoNumbering Or department.UseAutoNumberingForDirectIndexing Or department.ResetIncrementalAtStartOfYear Then
            'Need to validate the formats because we know we are using them.
            If department.ResetIncrementalAtStartOfYear AndAlso (Not department.UseAutoNumbering AndAlso Not department.UseAutoNumberingForDirectIndexing) Then
                validationItems.Add(New ValidationItem("You must select one of the Auto Number options in order to use the Reset Incremental option.", ErrorSeverity.Critical, 0))
            Else
                If String.IsNullOrWhiteSpace(department.AutoDocumentNumberingFormat) Then
                    validationItems.Add(New ValidationItem("You must enter a format for the Document Number.", ErrorSeverity.Critical, 0))
                Else
                    ' Passes only if both brackets exist and the first "[" comes before the first
                    ' "]". For example, "DOC-[YYYY]" passes, "]A[" fails because index 2 is not
                    ' below index 0, and "ABC" fails because neither bracket is present.
                    If Not (department.AutoDocumentNumberingFormat.Contains("[") AndAlso _
                            department.AutoDocumentNumberingFormat.Contains("]")) OrElse _
                            department.AutoDocumentNumberingFormat.IndexOf("[", StringComparison.OrdinalIgnoreCase) >= department.AutoDocumentNumberingFormat.IndexOf("]", StringComparison.OrdinalIgnoreCase) Then
                        validationItems.Add(New ValidationItem("Format must be enclosed in square brackets.", ErrorSeverity.Critical, 0))
                    End If
                End If
            End If
            ' This check is independent of the format outcome, so a single save can report both a
            ' format error and a missing incremental.
            If department.NextIncremental Is Nothing AndAlso (department.UseAutoNumbering OrElse department.UseAutoNumberingForDirectIndexing) Then
                validationItems.Add(New ValidationItem("You must enter the next available incremental.", ErrorSeverity.Critical, 0))
            End If
        End If

        ' This rule stands apart from the numbering rules and applies whatever the auto-number
        ' settings are.
        If department.ShowOtherValidatedDateOnSearch AndAlso department.DateValidatedOnSearch Is Nothing Then
            validationItems.Add(New ValidationItem("You must enter a validation date for the search screen.", ErrorSeverity.Critical, 0))
        End If

        Return validationItems

    End Function

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' All three association queries run before any decision is made, so the caller receives every
    ''' blocking reason at once rather than only the first.
    ''' </summary>
    Public Function DeleteDepartmentAlongWithOptions(departmentId As Integer) As List(Of ValidationItem)
        Dim associatedDocs As Boolean = _departmentDal.Value.IsDepartmentAssociatedWithDocuments(departmentId)
        Dim associatedUsers As Boolean = _departmentDal.Value.IsDepartmentAssociatedWithUsers(departmentId)
        Dim associatedInstruments As Boolean = _departmentDal.Value.IsDepartmentAssociatedWithInstruments(departmentId)
        Dim validationItems As List(Of ValidationItem) = New List(Of ValidationItem)

        If associatedDocs Then validationItems.Add(New ValidationItem("This department is associated with one or more documents and cannot be deleted.", ErrorSeverity.Critical, 0))
        If associatedUsers Then validationItems.Add(New ValidationItem("This department is associated with one or more users and cannot be deleted.", ErrorSeverity.Critical, 0))
        If associatedInstruments Then validationItems.Add(New ValidationItem("This department is associated with one or more instruments and cannot be deleted.", ErrorSeverity.Critical, 0))
        ' Only when no association was found does the department row get deleted, followed by its
        ' options rows.
        If Not validationItems.Any() Then
            _departmentDal.Value.DeleteDepartment(departmentId)
            _optionsDal.Value.DeleteOptionsForDepartment(departmentId)
        End If

        Return validationItems
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetDepartment(departmentId As Integer) As Department
        Return _departmentDal.Value.GetDepartment(departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetDepartmentsList() As List(Of DepartmentListItem)
        Return _departmentDal.Value.GetDepartmentsList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetDepartmentName(departmentId As Integer) As String
        Return _departmentDal.Value.GetDepartmentName(departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetDepartmentsForEditInstrumentFormGrid(instrumentID As Integer) As Object
        Return _departmentDal.Value.GetDepartmentsForEditInstrumentFormGrid(instrumentID)
    End Function

    ''' <summary>
    ''' The criteria argument is dereferenced directly, so passing Nothing throws.
    ''' </summary>
    Public Function GetDepartmentsForSelection(criteria As DocuProCommon.Criteria.DepartmentCriteria) As List(Of StandardComboBoxItem)
        Dim departments = _departmentDal.Value.GetDepartmentsForSelection(criteria)

        If criteria.IncludeAdditionalItemFirst Then
            Dim newItem = New DocuProCommon.POCO.Lookups.StandardComboBoxItem With {
                .Value = 0,
                .DisplayText = If(criteria.AdditionalFirstItemText Is Nothing, String.Empty, criteria.AdditionalFirstItemText)
            }
            ' The placeholder with Value 0 is inserted into the list returned by the data access
            ' object, putting it first.
            departments.Insert(0, newItem)
        End If

        Return departments
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetDepartmentsThatResetIncrementalAnnually() As List(Of String)
        Return _departmentDal.Value.GetDepartmentsThatResetIncrementalAnnually()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetFeeStructureForDepartmentAndInstrument(departmentId As Integer, instrumentId As Integer) As FeeStructure
        Return _departmentDal.Value.GetFeeStructureForDepartmentAndInstrument(departmentId, instrumentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub ResetNextAvailableDocumentNumberForApplicableDepartments()
        _departmentDal.Value.ResetNextAvailableDocumentNumberForApplicableDepartments()
    End Sub

    ''' <summary>
    ''' When doValidation is False the list stays empty, so the write always goes ahead.
    ''' </summary>
    Public Function SaveDepartment(department As Department, doValidation As Boolean) As List(Of ValidationItem)
        Dim validationItems As List(Of ValidationItem) = New List(Of ValidationItem)

        If doValidation Then
            validationItems = _ValidateDepartment(department)
        End If

        'If no validation issues...
        If Not validationItems.Any Then
            ' An id of 0 marks a new department that still needs inserting.
            If department.DepartmentId = 0 Then
                'Save the department.
                _departmentDal.Value.AddDepartment(department)
                ' department.DepartmentId is read after AddDepartment, so the instrument links use
                ' whatever id that call leaves on the object.
                _departmentDal.Value.AddDepartmentInstruments(department.DepartmentId, department.Instruments)
            Else
                'Update the department
                _departmentDal.Value.UpdateDepartment(department)
                'Save the instruments
                'First check to see if we need to update the department instruments
                Dim instrumentsFromDb = _departmentDal.Value.GetDepartmentInstruments(department.DepartmentId)
                ' Differences are matched on InstrumentId. With the database holding {1, 2} and
                ' the UI holding {2, 3}, this list is {3} and the next one is {1}, while 2 is left
                ' untouched.
                Dim instrumentsNotInDb = department.Instruments.Where(Function(instrument) Not instrumentsFromDb.Any(Function(item) instrument.InstrumentId = item.InstrumentId)).ToList()
                Dim instrumentsNotInUi = instrumentsFromDb.Where(Function(instrument) Not department.Instruments.Any(Function(item) instrument.InstrumentId = item.InstrumentId)).ToList()
                For Each instrument In instrumentsNotInDb
                    _departmentDal.Value.AddDepartmentInstrument(department.DepartmentId, instrument.InstrumentId)
                Next
                For Each instrument In instrumentsNotInUi
                    ' Removal receives the item loaded from the database rather than only its id.
                    _departmentDal.Value.RemoveDepartmentInstrument(instrument)
                Next
            End If
        End If

        Return validationItems
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub IncrementDepartmentNextAvailableDocumentNumber(departmentId As Integer)
        _departmentDal.Value.IncrementDepartmentNextAvailableDocumentNumber(departmentId)
    End Sub

#End Region

End Class
End Namespace
