' Moves audit records out of the database into zipped XML files, filters records loaded back from
' such an archive in memory, and fills dropdown lists either from an archive or from the database.
' All database work goes through DAL objects that are built on first use, from the connection
' string given to the constructor or, when that is missing or blank, from the DAL's parameterless
' constructor. ArchiveRecords writes and zips the XML before it deletes the same records from the
' database, so rows leave the live tables only after the archive has been saved.
Imports System.IO
Imports System.Linq.Expressions
Imports DocuProCommon
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.Core.Enums
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities.DocuproAuditing
Imports DocuProCommon.Enums
Imports DocuProCommon.JsonObjects
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Services.Dtos
Imports DocuProDataAccess.DAL
Imports Ionic.Zip
Imports MoreLinq

Namespace Processors
Public Class AuditingProcessor

    ''' <summary>
    ''' Assigned in _InitializeDals; no DAL object is constructed until a method first reads .Value.
    ''' </summary>
    Private _auditingDal As Lazy(Of AuditingDal)
    Private _optionsDal As Lazy(Of OptionsDal)
    ''' <summary>
    ''' Stays Nothing with the parameterless constructor, which makes both loaders fall back to the
    ''' DALs' parameterless constructors.
    ''' </summary>
    Private ReadOnly _connectionString As String

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TRIVIAL_CONSTRUCTOR)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TRIVIAL_CONSTRUCTOR)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.BROKEN_IO)>
    Public Sub ArchiveRecords(startDate As String, stopDate As DateTime, auditStorageFilePath As String, databaseName As String)
        ' startDate never reaches the query; it only appears in the file names, while stopDate
        ' drives both the read here and the delete at the end.
        Dim auditingResponse = _auditingDal.Value.GetAuditingResponse(stopDate, databaseName)

        If (Not Directory.Exists(auditStorageFilePath)) Then
            Directory.CreateDirectory(auditStorageFilePath)
        End If

        Dim xml = auditingResponse.ToXml()
        ' startDate is inserted exactly as passed, while stopDate is formatted as yyyyMMdd, so the
        ' XML and zip names share the same stem.
        Dim pathAndFile = Path.Combine(auditStorageFilePath,
                                       $"DPAuditingArchive_{startDate}_{stopDate.ToString("yyyyMMdd")}.xml")
        File.WriteAllText(pathAndFile, xml)

        ' Probes for a free zip name: if the stem's .zip exists it tries the stem with (1), then
        ' (2), and so on, so this call saves next to older archives rather than over them.
        Dim archiveFileName = Path.ChangeExtension(pathAndFile, ".zip")
        Dim count = 1
        Dim exists = True
        While (exists)
            exists = File.Exists(archiveFileName)
            If (exists) Then
                archiveFileName = Path.Combine(auditStorageFilePath,
                                               $"DPAuditingArchive_{startDate}_{stopDate.ToString("yyyyMMdd")}({count}).zip")
                count += 1
            End If
        End While

        Using zip As New ZipFile
            ' An empty archive directory places the XML at the zip's root instead of under its
            ' full disk path.
            zip.AddFile(pathAndFile, String.Empty)
            zip.Save(archiveFileName)
        End Using

        ' The loose XML is removed only after the zip is saved, and the database delete comes
        ' last; if any earlier step throws, the records remain in the database.
        File.Delete(pathAndFile)
        _auditingDal.Value.DeleteAuditRecords(stopDate, databaseName)
    End Sub

    ''' <summary>
    ''' Each non-blank text criterion adds a case-insensitive equality filter, and each cleared
    ''' Include flag removes one record type, using type ids 1 for insert, 2 for update and 3 for
    ''' delete.
    ''' </summary>
    Public Function GetAuditRecordsFromArchive(auditingResponse As AuditingResponse, criteria As AuditResultsCriteria) As List(Of AuditRecordEntity)
        Dim deleteType = 3
        Dim insertType = 1
        Dim updateType = 2

        ' This first filter compares DatabaseName as stored, case included, and drops records
        ' updated after EndDate; the later database filter can only narrow it further.
        Dim items = From ae In auditingResponse.AuditRecords
                    Where ae.DatabaseName = criteria.DatabaseName And
                    ae.UpdateDate <= criteria.EndDate

        ' Each block below wraps results in another Where; nothing is evaluated until ToList at
        ' the end, so the filters apply together in one pass.
        Dim results = From ae In items
                      Select ae

        If (Not String.IsNullOrWhiteSpace(criteria.DatabaseName)) Then
            results = From result In results
                      Where result.DatabaseName.ToUpper() = criteria.DatabaseName.ToUpper()
        End If

        If (Not String.IsNullOrWhiteSpace(criteria.TableName)) Then
            results = From result In results
                      Where result.TableName.ToUpper() = criteria.TableName.ToUpper()
        End If

        If (Not String.IsNullOrWhiteSpace(criteria.UserName)) Then
            results = From result In results
                      Where result.UserName.ToUpper() = criteria.UserName.ToUpper()
        End If

        If (Not String.IsNullOrWhiteSpace(criteria.FieldName)) Then
            results = From result In results
                      Where result.FieldName.ToUpper() = criteria.FieldName.ToUpper()
        End If

        ' Compares against NewValue only, so once a FieldValue is given, records with a blank
        ' NewValue are always excluded.
        If (Not String.IsNullOrWhiteSpace(criteria.FieldValue)) Then
            results = From result In results
                      Where Not String.IsNullOrWhiteSpace(result.NewValue) AndAlso
                              result.NewValue.ToUpper() = criteria.FieldValue.ToUpper()
        End If

        If (Not String.IsNullOrWhiteSpace(criteria.IdentifyingFieldValue)) Then
            results = From result In results
                      Where result.IdentifyingField.ToUpper() = criteria.IdentifyingFieldValue.ToUpper()
        End If

        ' Example: with IncludeInserts and IncludeDeletes false and IncludeUpdates true, only
        ' records with TypeId 2 remain.
        If (Not criteria.IncludeInserts) Then
            results = From result In results
                      Where result.TypeId <> insertType
        End If

        If (Not criteria.IncludeUpdates) Then
            results = From result In results
                      Where result.TypeId <> updateType
        End If

        If (Not criteria.IncludeDeletes) Then
            results = From result In results
                      Where result.TypeId <> deleteType
        End If
        Return results.ToList()
    End Function
#Region "Retrieve Audit Record / Order By Fields"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.BROKEN_IO)>
    Public Function GetAuditRecordRangeFromDatabase() As AuditResultsRange
        Return _auditingDal.Value.GetAuditRecordRangeFromDatabase()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.BROKEN_IO)>
    Public Function GetAuditRecordsFromDatabase(criteria As AuditResultsCriteria) As List(Of AuditRecordEntity)
        Return _auditingDal.Value.GetAuditRecordsFromDatabase(criteria)
    End Function
#End Region
#Region "Dropdown Items/Lists"
    ''' <summary>
    ''' If ShouldPullFromArchive is set and SourceArchive is Nothing, or the list type matches no
    ''' case, the list stays empty apart from the optional blank item.
    ''' </summary>
    Public Function GetDropdownListing(criteria As AuditListingCriteria) As List(Of StringValueComboBoxItem)
        Dim result As New List(Of StringValueComboBoxItem)
        Select Case criteria.ListType
            Case AuditListTypes.DATABASE
                If (criteria.ShouldPullFromArchive AndAlso criteria.SourceArchive IsNot Nothing) Then
                    ' Sorting happens before DistinctBy keeps the first record for each value, so
                    ' the list is ascending with one entry per name; unlike the other archive
                    ' branches, this one is not limited to criteria.Database.
                    result = (From ae In criteria.SourceArchive.AuditRecords
                              Order By ae.DatabaseName).DistinctBy(Function(item) item.DatabaseName).Select(Function(item) New StringValueComboBoxItem With {.DisplayText = item.DatabaseName, .Value = item.DatabaseName}).ToList()
                ElseIf (Not criteria.ShouldPullFromArchive) Then
                    result = _auditingDal.Value.GetDatabasesForDropdown()
                End If
            Case AuditListTypes.FIELD
                If (criteria.ShouldPullFromArchive AndAlso criteria.SourceArchive IsNot Nothing) Then
                    ' The archive branches filter on criteria.Database with exact case, while the
                    ' DAL branches receive it as an argument instead.
                    result = (From ae In criteria.SourceArchive.AuditRecords
                              Where ae.DatabaseName = criteria.Database
                              Order By ae.FieldName).DistinctBy(Function(item) item.FieldName).Select(Function(item) New StringValueComboBoxItem With {.DisplayText = item.FieldName, .Value = item.FieldName}).ToList()
                ElseIf (Not criteria.ShouldPullFromArchive) Then
                    result = _auditingDal.Value.GetFieldsForDropdown(criteria.Database)
                End If
            Case AuditListTypes.TABLE
                If (criteria.ShouldPullFromArchive AndAlso criteria.SourceArchive IsNot Nothing) Then
                    result = (From ae In criteria.SourceArchive.AuditRecords
                              Where ae.DatabaseName = criteria.Database
                              Order By ae.TableName).DistinctBy(Function(item) item.TableName).Select(Function(item) New StringValueComboBoxItem With {.DisplayText = item.TableName, .Value = item.TableName}).ToList()
                ElseIf (Not criteria.ShouldPullFromArchive) Then
                    result = _auditingDal.Value.GetTablesForDropdown(criteria.Database)
                End If
            Case AuditListTypes.USER
                If (criteria.ShouldPullFromArchive AndAlso criteria.SourceArchive IsNot Nothing) Then
                    result = (From ae In criteria.SourceArchive.AuditRecords
                              Where ae.DatabaseName = criteria.Database
                              Order By ae.UserName).DistinctBy(Function(item) item.UserName).Select(Function(item) New StringValueComboBoxItem With {.DisplayText = item.UserName, .Value = item.UserName}).ToList()
                ElseIf (Not criteria.ShouldPullFromArchive) Then
                    result = _auditingDal.Value.GetUsersForDropdown(criteria.Database)
                End If
        End Select

        ' Inserted after the list is built, so the blank entry comes first even when the list is
        ' otherwise empty.
        If (criteria.IncludeInitialBlankItem) Then
            result.Insert(0, New StringValueComboBoxItem(String.Empty, String.Empty))
        End If
        Return result
    End Function
#End Region
#Region "Configure Dals"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TRIVIAL_CONSTRUCTOR)>
    Private Sub _InitializeDals()
        ' The lambdas read _connectionString only when .Value is first accessed; the constructor
        ' sets it before calling this method.
        _auditingDal = New Lazy(Of AuditingDal)(Function() _LoadAuditingDal())
        _optionsDal = New Lazy(Of OptionsDal)(Function() _LoadOptionsDal())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TRIVIAL_CONSTRUCTOR)>
    Private Function _LoadAuditingDal() As AuditingDal
        ' A whitespace-only connection string is treated the same as a missing one.
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New AuditingDal()
        End If
        Return New AuditingDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.TRIVIAL_CONSTRUCTOR)>
    Private Function _LoadOptionsDal() As OptionsDal
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New OptionsDal()
        End If
        Return New OptionsDal(_connectionString)
    End Function

#End Region
End Class

End Namespace
