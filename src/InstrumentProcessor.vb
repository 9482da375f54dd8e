' Validates, saves, deletes and bulk-imports instrument records, and passes many read queries
' straight through to the data-access layer. Every public method reaches the database through
' three lazily built DAL objects (instrument, options, department), which share the connection
' string given to the constructor or use their own parameterless constructors when none is given.
' Saves are validated first: a list of ValidationItem is built, and writes happen only when that
' list comes back empty. SaveInstrumentListItems and ImportInstruments each build
' SaveInstrumentArgs and feed them into SaveInstrument with validation turned off. Both first
' apply their own checks to the whole batch and save nothing if any check fails.
Imports System.IO
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.DocumentAPI
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Results
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Arguments

Namespace Processors
Public Class InstrumentProcessor

    ''' <summary>
    ''' Each DAL is wrapped in Lazy, so it is built on first .Value access rather than in the
    ''' constructor. A method that touches only the instrument DAL never creates the options or
    ''' department DAL.
    ''' </summary>
    Private _instrumentDal As Lazy(Of InstrumentDal)
    Private _optionsDal As Lazy(Of OptionsDal)
    Private _departmentDal As Lazy(Of DepartmentDal)
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, and the _Load functions then fall
    ''' back to each DAL's parameterless constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String

#Region "Constructors"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New()
        ' Must run in every constructor, because the Lazy fields are not initialized where they
        ' are declared and any method would otherwise meet a null field.
        _InitializeDals()
    End Sub


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Public Sub New(connectionString As String)
        ' The Lazy factories read this field when they are first evaluated, not when they are
        ' created, so it must hold its final value before any DAL is used.
        _connectionString = connectionString
        _InitializeDals()
    End Sub

#End Region

#Region "Private Methods"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Sub _InitializeDals()
        ' The lambdas close over this instance, so each factory sees _connectionString as it
        ' stands at first use.
        _instrumentDal = New Lazy(Of InstrumentDal)(Function() _LoadInstrumentDal())
        _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
        _departmentDal = New Lazy(Of DepartmentDal)(Function() _LoadDepartmentDal())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadDepartmentDal() As DepartmentDal
        ' A null, empty or whitespace-only connection string selects the parameterless
        ' constructor, and any other value is passed through unchanged. The other two _Load
        ' functions follow the same rule.
        Return If(String.IsNullOrWhiteSpace(_connectionString), New DepartmentDal(), New DepartmentDal(_connectionString))
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadInstrumentDal() As InstrumentDal
        Return If(String.IsNullOrWhiteSpace(_connectionString), New InstrumentDal(), New InstrumentDal(_connectionString))
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
    Private Function _LoadOptionsDal() As OptionsDal
        Return If(String.IsNullOrWhiteSpace(_connectionString), New OptionsDal(), New OptionsDal(_connectionString))
    End Function

    ''' <summary>
    ''' Collects every problem in one pass instead of stopping at the first, so the caller can show
    ''' them all together. BlockSave and Information entries share the list, and SaveInstrument
    ''' declines to write whenever the list holds any entry at all.
    ''' </summary>
    Private Function _ValidateInstrument(saveArgs As SaveInstrumentArgs) As List(Of ValidationItem)
        Dim response As New List(Of ValidationItem)

        ' Read once up front and used only by the department-instrument loop below. Every option
        ' flag in this method counts as on when its value is "yes" in any letter case or exactly
        ' lowercase "true"; "True" or "TRUE" leaves it off.
        Dim feeStructureValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_fee_structure"))
        Dim feeStructureOptionRequired = feeStructureValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                    feeStructureValue.Equals("true")

        If String.IsNullOrWhiteSpace(saveArgs.Instrument.Name) Then
            response.Add(New ValidationItem("Please enter an instrument name.", ErrorSeverity.BlockSave, 0))
        Else
            ' Runs only for a non-blank name, and the instrument's own id is passed along with it.
            ' That id is 0 for an instrument not yet saved.
            Dim isNameUsed As Boolean = _instrumentDal.Value.IsInstrumentNameUsed(saveArgs.Instrument.Name, saveArgs.Instrument.InstrumentId)
            If isNameUsed Then
                response.Add(New ValidationItem("Instrument name is already in use.", ErrorSeverity.BlockSave, 0))
            End If

            ' Applies only to an existing record (id above 0) whose name differs from
            ' OriginalInstrumentName when case is ignored. Renaming "Deed" to "DEED" adds nothing,
            ' while "Deed" to "Warranty Deed" adds the notice. The notice has Information
            ' severity, yet it still keeps SaveInstrument from writing.
            If saveArgs.Instrument.InstrumentId > 0 AndAlso (Not saveArgs.Instrument.Name.Equals(saveArgs.OriginalInstrumentName, StringComparison.OrdinalIgnoreCase)) Then
                response.Add(New ValidationItem("All documents assigned to this type will inherit this new name.", ErrorSeverity.Information, 0))
            End If

        End If

        'Make sure there is at least one department instrument, and if a department instrument is for a department that requires it, that
        'there is a fee structure attached.
        If Not saveArgs.Instrument.DepartmentInstruments.Any Then
            ' An empty collection blocks the save whatever the fee-structure option says, and in
            ' that case the per-department checks are skipped.
            response.Add(New ValidationItem("This instrument is not associated with any departments.", ErrorSeverity.BlockSave, 0))
        Else
            'Make sure department instruments are valid
            If feeStructureOptionRequired Then
                ' Each department instrument without a fee structure yields its own message, so
                ' two such rows give two entries. Rows that already have a FeeStructureID are
                ' passed over whatever their department.
                For Each departmentInstrument In saveArgs.Instrument.DepartmentInstruments
                    If Not departmentInstrument.FeeStructureID.HasValue Then
                        If departmentInstrument.DepartmentId.HasValue Then
                            ' One department lookup per offending row, used only to put the
                            ' department's name into the message.
                            Dim departmentName As String = _departmentDal.Value.GetDepartmentName(departmentInstrument.DepartmentId.Value)
                            response.Add(New ValidationItem($"{departmentName} requires a fee structure.", ErrorSeverity.BlockSave, 0))
                        Else
                            response.Add(New ValidationItem("Instrument does not have a department", ErrorSeverity.BlockSave, 0))
                        End If
                    End If
                Next
            End If
        End If

        ' A blank code is an error only when the req_inst_code option is on. A non-blank code is
        ' always checked for reuse, with the instrument's id passed alongside it.
        If String.IsNullOrWhiteSpace(saveArgs.Instrument.Code) Then
            Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_inst_code"))
            Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                    lookupValue.Equals("true")

            If optionRequired Then
                response.Add(New ValidationItem("Please enter an instrument code.", ErrorSeverity.BlockSave, 0))
            End If
        Else
            Dim isCodeUsed As Boolean = _instrumentDal.Value.IsInstrumentCodeUsed(saveArgs.Instrument.Code, saveArgs.Instrument.InstrumentId)
            If isCodeUsed Then
                response.Add(New ValidationItem("Instrument code is already in use.", ErrorSeverity.BlockSave, 0))
            End If

        End If

        ' The book type, extended field set and workflow schema checks share one shape. Each
        ' applies only when IsDocumentType is True (Nothing counts as False) and treats a missing
        ' id and an id of 0 alike. It then reads its own option, and only when the gap exists, to
        ' decide whether the gap blocks the save.
        If (If(saveArgs.Instrument.IsDocumentType, False) AndAlso (Not saveArgs.Instrument.BookTypeId.HasValue OrElse saveArgs.Instrument.BookTypeId = 0)) Then
            Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_book_type"))
            Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                    lookupValue.Equals("true")

            If optionRequired Then
                response.Add(New ValidationItem("Please select a book type.", ErrorSeverity.BlockSave, 0))
            End If
        End If

        If (If(saveArgs.Instrument.IsDocumentType, False) AndAlso (Not saveArgs.Instrument.FieldGroupId.HasValue OrElse saveArgs.Instrument.FieldGroupId = 0)) Then
            Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_ext_field_set"))
            Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                    lookupValue.Equals("true")

            If optionRequired Then
                response.Add(New ValidationItem("Please select an extended field set.", ErrorSeverity.BlockSave, 0))
            End If
        End If

        If (If(saveArgs.Instrument.IsDocumentType, False) AndAlso (Not saveArgs.Instrument.WorkflowSchemaId.HasValue OrElse saveArgs.Instrument.WorkflowSchemaId = 0)) Then
            Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_workflow_schema"))
            Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                    lookupValue.Equals("true")

            If optionRequired Then
                response.Add(New ValidationItem("Please select a workflow schema.", ErrorSeverity.BlockSave, 0))
            End If
        End If

        ' Unlike the three checks above, the eRecording schema is required whenever ERecord is
        ' True, with no option to relax it.
        If (If(saveArgs.Instrument.ERecord, False) AndAlso (Not saveArgs.Instrument.ERecordingSchemaId.HasValue OrElse saveArgs.Instrument.ERecordingSchemaId = 0)) Then
            response.Add(New ValidationItem("Please select an eRecording schema.", ErrorSeverity.BlockSave, 0))
        End If


        ' These three format checks add only Information notices, and a Nothing format counts the
        ' same as 0. Example: ShowCPLTab True with CPLRenewalFormat Nothing gives one notice,
        ' while ShowCPLTab Nothing gives none.
        If If(saveArgs.Instrument.ShowCPLTab, False) AndAlso (If(saveArgs.CPLRenewalFormat, 0) = 0) Then
            response.Add(New ValidationItem("There is no CPL renewal format selected.", ErrorSeverity.Information, 0))
        End If

        If If(saveArgs.Instrument.ShowBusinessRegistrationTab, False) AndAlso (If(saveArgs.BusinessRegistrationFormFormat, 0) = 0) Then
            response.Add(New ValidationItem("There is no Business Registration form format selected.", ErrorSeverity.Information, 0))
        End If

        If If(saveArgs.Instrument.ShowBusinessRegistrationTab, False) AndAlso (If(saveArgs.BusinessRegistrationRenewalFormat, 0) = 0) Then
            response.Add(New ValidationItem("There is no Business Registration renewal format selected.", ErrorSeverity.Information, 0))
        End If

        Return response
    End Function

    ''' <summary>
    ''' A lighter check used for grid rows saved in bulk. Each message is prefixed with the
    ''' instrument name so rows can be told apart in the combined list, and only active rows get the
    ''' book type, field set, workflow and eRecording checks.
    ''' </summary>
    Private Function _ValidateInstrumentListItem(ByVal saveArgs As SaveInstrumentArgs) As List(Of ValidationItem)
        Dim response As New List(Of ValidationItem)
        ' The DAL is queried even for a blank code, but the second condition keeps a blank code
        ' from ever counting as a duplicate.
        Dim dupeCode As Boolean = _instrumentDal.Value.IsInstrumentCodeUsed(saveArgs.Instrument.Code, saveArgs.Instrument.InstrumentId) AndAlso Not String.IsNullOrWhiteSpace(saveArgs.Instrument.Code)

        If Not dupeCode Then
            ' The batch comparison uses case-sensitive Equals, so "ab" and "AB" in two rows do not
            ' match here. Example: if rows 5 and 7 are both coded "ABC", each finds the other's
            ' code in OtherInstrumentCodes, and both rows are flagged.
            If saveArgs.Instrument.Code IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(saveArgs.Instrument.Code) Then
                ' Check to see if dupeCode was set by the function immediatly above or this code.  This code is to check the other codes within the set.
                dupeCode = saveArgs.OtherInstrumentCodes.Any(Function(item) (Not String.IsNullOrWhiteSpace(item)) AndAlso item IsNot Nothing AndAlso item.Equals(saveArgs.Instrument.Code))
            End If
        End If

        ' The 15-character limit is checked only when the code is not a duplicate, so a duplicate
        ' code that is also too long reports just the duplicate message.
        If dupeCode Then
            response.Add(New ValidationItem($"{saveArgs.Instrument.Name}: This instrument code ({saveArgs.Instrument.Code}) is already used.", ErrorSeverity.BlockSave, 0))
        Else
            If saveArgs.Instrument.Code IsNot Nothing AndAlso saveArgs.Instrument.Code.Length > 15 Then
                response.Add(New ValidationItem($"{saveArgs.Instrument.Name}: Instrument code cannot exceed 15 characters.", ErrorSeverity.BlockSave, 0))
            End If
        End If

        ' Inactive rows skip every remaining check, and an Active of Nothing counts as inactive.
        If If(saveArgs.Instrument.Active, False) Then
            If (If(saveArgs.Instrument.IsDocumentType, False) AndAlso (Not saveArgs.Instrument.BookTypeId.HasValue OrElse saveArgs.Instrument.BookTypeId = 0)) Then
                Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_book_type"))
                Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                        lookupValue.Equals("true")

                If optionRequired Then
                    response.Add(New ValidationItem($"{saveArgs.Instrument.Name}: Please select a book type.", ErrorSeverity.BlockSave, 0))
                End If
            End If

            If (If(saveArgs.Instrument.IsDocumentType, False) AndAlso (Not saveArgs.Instrument.FieldGroupId.HasValue OrElse saveArgs.Instrument.FieldGroupId = 0)) Then
                Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_ext_field_set"))
                Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                        lookupValue.Equals("true")

                If optionRequired Then
                    response.Add(New ValidationItem($"{saveArgs.Instrument.Name}: Please select an extended field set.", ErrorSeverity.BlockSave, 0))
                End If
            End If

            If (If(saveArgs.Instrument.IsDocumentType, False) AndAlso (Not saveArgs.Instrument.WorkflowSchemaId.HasValue OrElse saveArgs.Instrument.WorkflowSchemaId = 0)) Then
                Dim lookupValue As String = _optionsDal.Value.GetOptionValue(New OptionCriteria("req_workflow_schema"))
                Dim optionRequired = lookupValue.Equals("yes", StringComparison.OrdinalIgnoreCase) OrElse
                        lookupValue.Equals("true")

                If optionRequired Then
                    response.Add(New ValidationItem($"{saveArgs.Instrument.Name}: Please select a workflow schema.", ErrorSeverity.BlockSave, 0))
                End If
            End If

            ' As in _ValidateInstrument, the eRecording schema is required without any option, but
            ' here only for active rows.
            If (If(saveArgs.Instrument.ERecord, False) AndAlso (Not saveArgs.Instrument.ERecordingSchemaId.HasValue OrElse saveArgs.Instrument.ERecordingSchemaId = 0)) Then
                response.Add(New ValidationItem($"{saveArgs.Instrument.Name}: Please select an eRecording schema.", ErrorSeverity.BlockSave, 0))
            End If
        End If

        Return response
    End Function

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Both associations are looked up before anything is deleted, so the caller gets both messages
    ''' when both apply.
    ''' </summary>
    Public Function DeleteInstrument(instrumentID As Integer) As List(Of ValidationItem)
        Dim resp As New List(Of ValidationItem)

        Dim isInstrumentAssociatedWithReceipts As Boolean = _instrumentDal.Value.IsInstrumentAssociatedWithReceipts(instrumentID)
        Dim isInstrumentAssociatedWithDocuments As Boolean = _instrumentDal.Value.IsInstrumentAssociatedWithDocuments(instrumentID)

        If isInstrumentAssociatedWithReceipts Then
            resp.Add(New ValidationItem("This instrument is associated with previous receipts and cannot be deleted.", ErrorSeverity.BlockSave, 0))
        End If
        If isInstrumentAssociatedWithDocuments Then
            resp.Add(New ValidationItem("This instrument is associated with previous documents and cannot be deleted.", ErrorSeverity.BlockSave, 0))
        End If

        'If no validations, then make the deletes from the database.
        If Not resp.Any() Then
            ' The deletes run only when neither association exists. The department-instrument rows
            ' for the instrument are removed first and the instrument row last.
            _instrumentDal.Value.DeleteDepartmentInstrumentsForInstrument(instrumentID)
            _instrumentDal.Value.DeleteInstrument(instrumentID)
        End If

        Return resp

    End Function

    ''' <summary>
    ''' Members marked PassThrough return the DAL's result unchanged. GetVolumesForDropDown also
    ''' adds the optional blank entry.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBooksForDropDown() As List(Of String)
        Return _instrumentDal.Value.GetBooksForDropDown()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetVolumesForDropDown(includeBlankFirstItem As Boolean) As List(Of String)

        ' The blank entry is inserted at index 0 of the list the DAL returned, ahead of every
        ' volume.
        Dim volumeList As List(Of String) = _instrumentDal.Value.GetVolumesForDropDown()

        If includeBlankFirstItem Then
            volumeList.Insert(0, String.Empty)
        End If

        Return volumeList
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetBookTypeAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Return _instrumentDal.Value.GetBookTypeAssociatedInstrumentsList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetCustomFieldGroupAssociatedInstrumentsList() As List(Of AssociatedInstrument)
        Return _instrumentDal.Value.GetCustomFieldGroupAssociatedInstrumentsList()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetDuplicatedInstrumentNames() As List(Of String)
        Return _instrumentDal.Value.GetDuplicatedInstrumentNames()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetFeeItemsForDepartmentAndInstrument(instrumentId As Integer, departmentId As Integer) As List(Of FeeItemEntity)
        Return _instrumentDal.Value.GetFeeItemsForDepartmentAndInstrument(instrumentId, departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetFeeStructureDepartmentInstruments(feeStructureId As Integer, departmentId As Integer) As List(Of DepartmentInstrument)
        Return _instrumentDal.Value.GetFeeStructureDepartmentInstruments(feeStructureId, departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetReportDefinitionsForInstrumentType(instrumentTypeId As Integer) As List(Of ReportDefinition)
        Return _instrumentDal.Value.GetReportDefinitionsForInstrumentType(instrumentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentByName(instrumentName As String) As InstrumentEntity
        Return _instrumentDal.Value.GetInstrumentByName(instrumentName)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentListing(criteria As InstrumentCriteria) As List(Of InstrumentListItem)
        Return _instrumentDal.Value.GetInstrumentListing(criteria)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentIDsAssciatedToBookType(bookTypeID As Integer) As List(Of Integer)
        Return _instrumentDal.Value.GetInstrumentIDsAssciatedToBookType(bookTypeID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentFormsForInstrumentType(instrumentTypeId As Integer) As List(Of InstrumentForm)
        Return _instrumentDal.Value.GetInstrumentFormsForInstrumentType(instrumentTypeId)
    End Function

    ''' <summary>
    ''' Prepends a placeholder item with value 0 and the caller's text when asked. Otherwise the
    ''' DAL's items come back as returned.
    ''' </summary>
    Public Function GetInstrumentGroupComboBoxItems(criteria As InstrumentGroupCriteria) As List(Of StandardComboBoxItem)
        Dim response As List(Of StandardComboBoxItem) = _instrumentDal.Value.GetInstrumentGroupComboBoxItems()
        If criteria.IncludeAdditionalItemFirst Then
            response.Insert(0, New StandardComboBoxItem(0, criteria.AdditionalFirstItemText))
        End If

        Return response
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentCount() As Integer
        Return _instrumentDal.Value.GetInstrumentCount()
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentEntity(instrumentId As Integer, includeInstrumentGroups As Boolean) As InstrumentEntity
        Return _instrumentDal.Value.GetInstrumentEntity(instrumentId, includeInstrumentGroups)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentFormsForInstrumentAndReportType(instrumentTypes As List(Of Integer), reportType As ReportTypes) As List(Of InstrumentForm)
        Return _instrumentDal.Value.GetInstrumentFormsForInstrumentAndReportType(instrumentTypes, reportType)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetInstrumentsForDocumentAPI() As List(Of APIInstrument)
        Return _instrumentDal.Value.GetInstrumentsForDocumentAPI()
    End Function

    ''' <summary>
    ''' Uses the same placeholder pattern as GetInstrumentGroupComboBoxItems, taking the text from
    ''' AdditionalItemFirstText. The placeholder's value is 0.
    ''' </summary>
    Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
        Dim response As List(Of StandardComboBoxItem) = _instrumentDal.Value.GetInstrumentsForSelection(criteria)

        If criteria.IncludeAdditionalItemFirst Then
            response.Insert(0, New StandardComboBoxItem(0, criteria.AdditionalItemFirstText))
        End If

        Return response
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId As Integer, reportType As ReportTypes) As Integer
        Return _instrumentDal.Value.GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId, reportType)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Integration)>
    Public Function ImportInstruments(filePath As String) As InstrumentImportResult
        Dim result As New InstrumentImportResult()
        Dim instImportList As New List(Of InstrumentEntity)

        ' Create an instance of StreamReader to read from our file.
        Dim sr As New StreamReader(filePath)

        ' Used to iterate over the lines
        Dim I As Integer
        Dim line As String

        ' Create our List of InstrumentEntities

        While sr.Peek() >= 0
            line = sr.ReadLine()

            'Ignore first line
            If I > 0 Then
                ' Splits on single tab characters and keeps the empty fields between adjacent
                ' tabs, so a line needs exactly nine tabs to give ten fields.
                Dim splitLines As String() = line.Split(vbTab)

                'Check row for proper number of values. Should be 10.
                If splitLines.Count <> 10 Then
                    ' Example: a line with eight tabs gives nine fields and triggers this message,
                    ' after which no later line is read.
                    result.ValidationResults.Add(New ValidationItem($"Data line {I} does not have the correct number of fields (10). Fields can be blank, but the tab delimiter must still be there.", ErrorSeverity.BlockSave, 0))

                    'Clear the data and exit on failure
                    instImportList.Clear()
                    Exit While
                Else
                    ' Each field not taken from the file gets a fixed default here. An imported
                    ' instrument therefore starts with the main, fee and relating tabs shown and
                    ' all other tabs off.
                    Dim ent As New InstrumentEntity()

                    'Set defaults
                    ent.BookTypeId = 0
                    ent.FieldGroupId = 0
                    ent.ShowMainTab = True
                    ent.ShowFeeTab = True
                    ent.ShowRelatingTab = True
                    ent.ShowExtendedTab = False
                    ent.ShowAssessorTab = False
                    ent.ShowCollateralTab = False
                    ent.ShowLegalsTab = False
                    ent.DocLabel = String.Empty
                    ent.LienSearch = False
                    ent.WorkflowSchemaId = 0
                    ent.DocumentLabel2 = String.Empty
                    ent.SalesReport = False
                    ent.MortgageRegistration = False
                    ent.PT55 = False
                    ent.HasLabelsDefined = False
                    ent.ERecordingSchemaId = 0
                    ent.ExportToiDoc = False
                    ent.ShowBirthTab = False
                    ent.ShowDeathTab = False
                    ent.ShowCPLTab = False
                    ent.ShowBusinessRegistrationTab = False

                    ' Columns 0 and 1 are copied as they stand, blank or not, with no uniqueness
                    ' check; column 2 is never read.
                    ent.Name = splitLines(0) 'Name is required
                    ent.Code = splitLines(1) 'Code is required
                    'No book type id
                    'No FieldGroupID
                    If IsNumeric(splitLines(3)) AndAlso (CDbl(splitLines(3)) = 0 OrElse CDbl(splitLines(3)) = 1) Then
                        ' Each flag column accepts a numeric value equal to 0 or 1, or a blank
                        ' that takes a default. Anything else adds an error and leaves the
                        ' property unset. IsDocumentType and Active default to True when blank,
                        ' while CanRelease, Restricted and ERecord default to False.
                        ent.IsDocumentType = CBool(splitLines(3))
                    ElseIf String.IsNullOrWhiteSpace(splitLines(3)) Then
                        ent.IsDocumentType = True
                    Else
                        result.ValidationResults.Add(New ValidationItem($"The value for ""IsDocumentType"" is not valid on data line {I}.", ErrorSeverity.BlockSave, 0))
                    End If
                    ent.Party1 = splitLines(4)
                    ent.Party2 = splitLines(5)
                    If IsNumeric(splitLines(6)) AndAlso (CDbl(splitLines(6)) = 0 OrElse CDbl(splitLines(6)) = 1) Then
                        ent.Active = CBool(splitLines(6))
                    ElseIf String.IsNullOrWhiteSpace(splitLines(6)) Then
                        ent.Active = True
                    Else
                        result.ValidationResults.Add(New ValidationItem($"The value for ""Active"" is not valid on data line {I}.", ErrorSeverity.BlockSave, 0))
                    End If

                    If IsNumeric(splitLines(7)) AndAlso (CDbl(splitLines(7)) = 0 OrElse CDbl(splitLines(7)) = 1) Then
                        ent.CanRelease = CBool(splitLines(7))
                    ElseIf String.IsNullOrWhiteSpace(splitLines(7)) Then
                        ent.CanRelease = False
                    Else
                        result.ValidationResults.Add(New ValidationItem($"The value for ""CanRelease"" is not valid on data line {I}.", ErrorSeverity.BlockSave, 0))
                    End If

                    If IsNumeric(splitLines(8)) AndAlso (CDbl(splitLines(8)) = 0 OrElse CDbl(splitLines(8)) = 1) Then
                        ent.Restricted = CBool(splitLines(8))
                    ElseIf String.IsNullOrWhiteSpace(splitLines(8)) Then
                        ent.Restricted = False
                    Else
                        result.ValidationResults.Add(New ValidationItem($"The value for ""Restricted"" is not valid on data line {I}.", ErrorSeverity.BlockSave, 0))
                    End If

                    If IsNumeric(splitLines(9)) AndAlso (CDbl(splitLines(9)) = 0 OrElse CDbl(splitLines(9)) = 1) Then
                        ent.ERecord = CBool(splitLines(9))
                    ElseIf String.IsNullOrWhiteSpace(splitLines(9)) Then
                        ent.ERecord = False
                    Else
                        result.ValidationResults.Add(New ValidationItem($"The value for ""ERecord"" is not valid on data line {I}.", ErrorSeverity.BlockSave, 0))
                    End If

                    ' An entity with a bad flag value is still added here; the check after the
                    ' loop discards the whole list.
                    instImportList.Add(ent)
                End If
            End If
            I += 1
        End While

        ' Close the file.
        sr.Dispose()

        'If there were any validation errors, clear the import list so no instruments are imported
        If result.ValidationResults.Any Then
            ' Makes the import all-or-nothing: one message of any kind empties the list, so
            ' ImportedInstrumentCount stays 0.
            instImportList.Clear()
        End If

        If instImportList.Any Then
            ' One args object is reused for every row, and only its Instrument changes between
            ' saves. Every other setting on it keeps its initial value for all rows.
            Dim args As New SaveInstrumentArgs()

            'Process the Instrument import
            For Each inst In instImportList
                args.Instrument = inst
                ' Saves without validation, so the name, code and department checks in
                ' _ValidateInstrument are not applied to imported rows. The count rises once per
                ' call whatever SaveInstrument returns.
                SaveInstrument(args, False)
                result.ImportedInstrumentCount += 1
            Next

        End If

        Return result
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function IsInstrumentCodeValid(instrumentCode As String) As Boolean
        Return _instrumentDal.Value.IsInstrumentCodeValidERecordingInstrument(instrumentCode)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function IsInstrumentDocumentType(instrumentId As Integer) As Boolean
        Return _instrumentDal.Value.IsInstrumentDocumentType(instrumentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub UpdateDepartmentInstrumentFeeStructureId(departmentId As Integer, instrumentId As Integer, feeStructureId As Integer?)
        _instrumentDal.Value.UpdateDepartmentInstrumentFeeStructureId(departmentId, instrumentId, feeStructureId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub UpdateInstrumentTypeReportDefinition(instrumentTypeId As Integer, reportType As ReportTypes, reportDefinitionId As Integer?)
        _instrumentDal.Value.UpdateInstrumentTypeReportDefinition(instrumentTypeId, reportType, reportDefinitionId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function DoesInstrumentHaveFeeItemsForDepartment(instrumentId As Integer, departmentId As Integer) As Boolean
        Return _instrumentDal.Value.DoesInstrumentHaveFeeItemsForDepartment(instrumentId, departmentId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function DoesInstrumentUseAutoBook(instrumentId As Integer) As Boolean
        Return _instrumentDal.Value.DoesInstrumentUseAutoBook(instrumentId)
    End Function

    ''' <summary>
    ''' Validation is optional. When it is skipped the list starts empty and the write always
    ''' proceeds. When it runs, any entry at all, Information notices included, prevents the write,
    ''' and the list is returned to the caller.
    ''' </summary>
    Public Function SaveInstrument(args As SaveInstrumentArgs, doValidation As Boolean) As List(Of ValidationItem)
        Dim response As New List(Of ValidationItem)

        If doValidation Then
            response = _ValidateInstrument(args)
        End If

        If Not response.Any Then
            ' Id 0 marks a new instrument, which is added; any other id is updated after the
            ' listed removals.
            If args.Instrument.InstrumentId = 0 Then
                _instrumentDal.Value.AddInstrument(args.Instrument)
            Else
                'Delete any removed department instruments.
                For Each cToRemove In args.RemovedDepartmentInstruments
                    ' Removals are applied before UpdateInstrument and only for existing
                    ' instruments. A new instrument ignores RemovedDepartmentInstruments and
                    ' RemovedInstrumentGroups.
                    _instrumentDal.Value.DeleteDepartmentInstrument(cToRemove)
                Next

                'Delete any removed instrument groups.
                For Each cToRemove In args.RemovedInstrumentGroups
                    _instrumentDal.Value.DeleteInstrumentGroupInstrument(cToRemove)
                Next

                _instrumentDal.Value.UpdateInstrument(args.Instrument)
            End If

            ' Runs for both new and existing instruments, using args.Instrument.InstrumentId as it
            ' stands after the add or update. For each report type the format is passed only while
            ' its tab flag is True, and a False or Nothing flag passes Nothing instead. Both
            ' business registration report types follow ShowBusinessRegistrationTab.
            _instrumentDal.Value.UpdateInstrumentTypeReportDefinition(args.Instrument.InstrumentId, ReportTypes.CPLData, If(args.Instrument.ShowCPLTab.GetValueOrDefault(), args.CPLRenewalFormat, Nothing))
            _instrumentDal.Value.UpdateInstrumentTypeReportDefinition(args.Instrument.InstrumentId, ReportTypes.BusinessRegistrationData, If(args.Instrument.ShowBusinessRegistrationTab.GetValueOrDefault(), args.BusinessRegistrationFormFormat, Nothing))
            _instrumentDal.Value.UpdateInstrumentTypeReportDefinition(args.Instrument.InstrumentId, ReportTypes.BusinessRegistrationRenewalData, If(args.Instrument.ShowBusinessRegistrationTab.GetValueOrDefault(), args.BusinessRegistrationRenewalFormat, Nothing))
        End If

        Return response
    End Function

    ''' <summary>
    ''' Works in two passes: the first builds and optionally validates one SaveInstrumentArgs per
    ''' row, and the second saves them. Saving happens only when no row produced any message, so one
    ''' failing row holds back the whole batch.
    ''' </summary>
    Public Function SaveInstrumentListItems(itemsToSave As List(Of InstrumentListItem), doValidation As Boolean) As List(Of ValidationItem)
        Dim response As New List(Of ValidationItem)
        Dim args As New List(Of SaveInstrumentArgs)

        For Each cItem In itemsToSave
            Dim cArg As New SaveInstrumentArgs()
            cArg.BusinessRegistrationFormFormat = cItem.BusinessRegistrationFormFormatId
            cArg.BusinessRegistrationRenewalFormat = cItem.BusinessRegistrationRenewalFormFormatId
            cArg.CPLRenewalFormat = cItem.ConcealedPistolLicenseRenewalFormatId
            ' Starts from the stored entity and overwrites only the fields the grid carries, so
            ' the remaining fields keep their stored values. Instrument groups are not requested
            ' here.
            cArg.Instrument = Me.GetInstrumentEntity(cItem.InstrumentID, False)
            cArg.Instrument.Active = cItem.Active
            ' The ids mapped from 0 here and below pair with the validators, which treat a missing
            ' id and an id of 0 the same way.
            cArg.Instrument.BookTypeId = If(cItem.BookTypeID = 0, Nothing, cItem.BookTypeID)
            ' The grid's flag is the inverse of IsDocumentType: a receipt-only row is not a
            ' document type.
            cArg.Instrument.IsDocumentType = Not cItem.ReceiptItemOnly
            cArg.Instrument.Code = cItem.InstrumentCode
            cArg.Instrument.Party1 = cItem.GrantorLabel
            cArg.Instrument.Party2 = cItem.GranteeLabel
            cArg.Instrument.HasLabelsDefined = cItem.UseInstrumentsLabelDefinitions
            cArg.Instrument.DocLabel = cItem.PrimaryDocumentLabel
            cArg.Instrument.DocumentLabel2 = cItem.SecondaryDocumentLabel
            cArg.Instrument.FieldGroupId = If(cItem.CustomFieldGroupId = 0, Nothing, cItem.CustomFieldGroupId)
            cArg.Instrument.WorkflowSchemaId = If(cItem.WorkflowSchemaID = 0, Nothing, cItem.WorkflowSchemaID)
            cArg.Instrument.CanRelease = cItem.CanRelease
            cArg.Instrument.Restricted = cItem.RestrictFromPublic
            cArg.Instrument.ExportToiDoc = cItem.ExportToIDoc
            cArg.Instrument.ERecord = cItem.AllowInERecording
            cArg.Instrument.ERecordingSchemaId = If(cItem.ERecordingSchemaID = 0, Nothing, cItem.ERecordingSchemaID)
            ' Gathers the codes of every other row, told apart by InstrumentID, for the batch
            ' duplicate check in _ValidateInstrumentListItem. Blank codes are included here and
            ' filtered out there.
            cArg.OtherInstrumentCodes = itemsToSave.Where(Function(item) Not item.InstrumentID = cItem.InstrumentID).Select(Function(item) item.InstrumentCode).ToList()
            args.Add(cArg)

            If doValidation Then
                response.AddRange(_ValidateInstrumentListItem(cArg))
            End If
        Next

        If Not response.Any Then
            For Each cArg In args
                ' Saves with validation off because these rows face only the list-item rules
                ' above, not _ValidateInstrument, and no rules at all when doValidation is False.
                SaveInstrument(cArg, False)
            Next
        End If

        Return response

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub TruncateInstrumentsTable()
        _instrumentDal.Value.TruncateInstrumentsTable()
    End Sub

#End Region

End Class
End Namespace
