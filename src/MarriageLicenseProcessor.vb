' Gives callers one entry point for marriage-license data, mostly by forwarding each call
' unchanged to a MarriageLicenseDal. GetRecordedImageInfo does real work: it reads a resource root
' from the options DAL, loads the license, asks the document DAL for the images of the license's
' two document ids, and reads those image files from disk. Both constructors end by calling
' _InitializeDals, which wraps each DAL in a Lazy. No DAL is created until its Value is first
' read. At that point it is built with the stored connection string, or with the DAL's
' parameterless constructor when that string is blank.
Imports DocuProCommon
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Arguments
Imports System.IO
Imports DocuProCommon.Core.Attributes

Namespace Processors
    Public Class MarriageLicenseProcessor
        ''' <summary>
        ''' All three Lazy fields are assigned only in _InitializeDals. Any method that reads Value
        ''' before the constructor has run that method would hit a null field.
        ''' </summary>
        Private _marriageLicenseDal As Lazy(Of MarriageLicenseDal)
        Private _documentDal As Lazy(Of DocumentDal)
        Private _optionsDal As Lazy(Of OptionsDal)
        ''' <summary>
        ''' Stays Nothing when the parameterless constructor is used. The load functions treat
        ''' Nothing, empty and whitespace alike and fall back to each DAL's own default
        ''' connectivity.
        ''' </summary>
        Private _connectionString As String

#Region "Constructors"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Public Sub New(connectionString As String)
            ' Because the DALs are lazy, this value is read when a DAL's Value is first accessed,
            ' not during _InitializeDals itself.
            _connectionString = connectionString
            _InitializeDals()
        End Sub
#End Region


#Region "Public Methods"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetGenderEntities() As List(Of MarriageGenderEntity)
            Return _marriageLicenseDal.Value.GetGenderEntities()
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetMarriageEndReasonEntity(criteria As MarriageEndReasonCriteria) As MarriageEndReasonEntity
            Return _marriageLicenseDal.Value.GetMarriageEndReasonEntity(criteria)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetMarriageFieldsForState(marriageState As MarriageStates, context As FieldValidationContexts) As List(Of MarriageStateFieldEntity)
            Return _marriageLicenseDal.Value.GetMarriageFieldsForState(marriageState, context)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetMarriageFieldTypes() As List(Of MarriageFieldTypeEntity)
            Return _marriageLicenseDal.Value.GetMarriageFieldTypes()
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetMarriageRaceEntity(criteria As MarriageRaceCriteria) As MarriageRaceEntity
            Return _marriageLicenseDal.Value.GetMarriageRaceEntity(criteria)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetMarriageStateEntity(criteria As StateCriteria) As MarriageStateEntity
            Return _marriageLicenseDal.Value.GetMarriageStateEntity(criteria)
        End Function

        ''' <summary>
        ''' Matches the input case-insensitively against the names of seven enum members, in the
        ''' order listed; for example "kentucky" or "KENTUCKY" yields Kentucky. Unmatched text
        ''' yields the enum's zero value. A Nothing input throws NullReferenceException, because
        ''' Equals is called on it.
        ''' </summary>
        Public Function GetMarriageStateFromString(stateString As String) As MarriageStates
            Dim retState As MarriageStates = Nothing

            ' The accepted text is the member's ToString name, so renaming an enum member changes
            ' which strings are recognised.
            If stateString.Equals(MarriageStates.IllinoisCook.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.IllinoisCook
            ElseIf stateString.Equals(MarriageStates.IllinoisDeWitt.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.IllinoisDeWitt
            ElseIf stateString.Equals(MarriageStates.IllinoisLivingston.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.IllinoisLivingston
            ElseIf stateString.Equals(MarriageStates.IllinoisMclean.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.IllinoisMclean
            ElseIf stateString.Equals(MarriageStates.IllinoisMonroe.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.IllinoisMonroe
            ElseIf stateString.Equals(MarriageStates.IllinoisOgle.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.IllinoisOgle
            ElseIf stateString.Equals(MarriageStates.Kentucky.ToString(), StringComparison.OrdinalIgnoreCase) Then
                retState = MarriageStates.Kentucky
            End If

            Return retState
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetRaces(onlyRacesWithExportValue As Boolean, includeInactive As Boolean) As List(Of MarriageRaceEntity)
            Return _marriageLicenseDal.Value.GetRaces(onlyRacesWithExportValue, includeInactive)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function GetRaceExportValue(raceID As Integer) As String
            Return CStr(_marriageLicenseDal.Value.GetRaceExportValue(raceID).Value)
        End Function

        ''' <summary>
        ''' Builds the result from the images of DocumentID first, then appends those of
        ''' RecordedDocID. Each image becomes one MarriageExportImageInfo holding the file's bytes
        ''' as base64 and a FileInfo for it.
        ''' </summary>
        Public Function GetRecordedImageInfo(licenseId As Integer) As List(Of MarriageExportImageInfo)
            ' Read once and shared by both loops. Every image path is rooted at this option value.
            Dim resourcesPath As String = _optionsDal.Value.GetOptionValue(New OptionCriteria() With {.OptionKey = "resource_path"})
            Dim imagePath As String
            Dim imageInfoList As New List(Of MarriageExportImageInfo)

            'Get doc id
            Dim licEntity As MarriageLicenseEntity = _marriageLicenseDal.Value.GetLicenseEntity(licenseId)

            ' A Nothing, zero or negative id skips this document entirely, with no DAL image
            ' lookup.
            If licEntity.DocumentID.HasValue AndAlso licEntity.DocumentID.Value > 0 Then
                Dim images = _documentDal.Value.GetImagesForDocument(licEntity.DocumentID.Value)
                For Each img In images
                    Dim data = New MarriageExportImageInfo()
                    ' Starts empty; it is only overwritten when the file exists, and entries are
                    ' only kept in that case.
                    data.ImageAsBase64String = String.Empty

                    'Set images with binary data
                    data.ImageId = img.ImageId
                    ' For example, resource root R, RelativePath a\b and Filename x.tif give
                    ' R\images\a\b\x.tif. Path.Combine drops the earlier segments if a later one
                    ' is rooted.
                    imagePath = Path.Combine(resourcesPath, "images", img.RelativePath, img.Filename)
                    ' A missing file is skipped silently, so the list can be shorter than the
                    ' number of images the DAL returned.
                    If File.Exists(imagePath) Then
                        ' The whole file is held in memory, and its base64 form is about four
                        ' thirds of the byte count.
                        Dim bytes() As Byte = IO.File.ReadAllBytes(imagePath)
                        data.ImageAsBase64String = Convert.ToBase64String(bytes)
                        data.ImageFileInfo = New FileInfo(imagePath)

                        imageInfoList.Add(data)
                    End If
                Next
            End If

            'Get recorded doc id
            If licEntity.RecordedDocID.HasValue AndAlso licEntity.RecordedDocID.Value > 0 Then
                'get all images for recorded doc id (should only be one)
                Dim images = _documentDal.Value.GetImagesForDocument(licEntity.RecordedDocID.Value)
                ' Repeats the first loop for the recorded document, so its images come after the
                ' first document's images in the returned list.
                For Each img In images
                    Dim data = New MarriageExportImageInfo()
                    data.ImageAsBase64String = String.Empty

                    'set images with binary data
                    data.ImageId = img.ImageId
                    imagePath = Path.Combine(resourcesPath, "images", img.RelativePath, img.Filename)
                    If File.Exists(imagePath) Then
                        Dim bytes() As Byte = IO.File.ReadAllBytes(imagePath)
                        data.ImageAsBase64String = Convert.ToBase64String(bytes)
                        data.ImageFileInfo = New FileInfo(imagePath)

                        imageInfoList.Add(data)
                    End If
                Next
            End If

            ' Empty when neither id is positive or none of the image files exist on disk.
            Return imageInfoList
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function IsLicenseNumberUsed(licenseNumberToCheck As String, licenseIdToIgnore As Integer) As Boolean
            Return _marriageLicenseDal.Value.IsLicenseNumberUsed(licenseNumberToCheck, licenseIdToIgnore)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Function IsMasterControlNumberUsed(masterControlNumber As String) As Boolean
            Return _marriageLicenseDal.Value.IsMasterControlNumberUsed(masterControlNumber)
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.DalCall)>
        Public Sub UpdateMarriageLicenseSettings(marriageStateFieldEntities As List(Of MarriageStateFieldEntity))
            _marriageLicenseDal.Value.UpdateMarriageLicenseSettings(marriageStateFieldEntities)
        End Sub

#End Region


#Region "Private Methods"
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Sub _InitializeDals()
            ' Each lambda captures Me, so _connectionString is read at first Value access. Lazy(Of
            ' T) built from a factory alone runs that factory at most once, even across threads.
            _marriageLicenseDal = New Lazy(Of MarriageLicenseDal)(Function() _LoadMarriageLicenseDal())
            _documentDal = New Lazy(Of DocumentDal)(Function() _LoadDocumentDal())
            _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadMarriageLicenseDal() As MarriageLicenseDal
            Dim dal As MarriageLicenseDal

            ' Whitespace-only strings count as missing, so " " falls back to the DAL's default
            ' constructor instead of being passed on.
            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New MarriageLicenseDal()
            Else
                dal = New MarriageLicenseDal(_connectionString)
            End If

            Return dal
        End Function

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.InitializeDals)>
        Private Function _LoadDocumentDal() As DocumentDal
            Dim dal As DocumentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                dal = New DocumentDal()
            Else
                dal = New DocumentDal(_connectionString)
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
#End Region
    End Class
End Namespace
