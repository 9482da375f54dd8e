' Builds grantor and grantee export rows for a set of documents. It combines document details from
' an export data access object with party lists from a party data access object. Both data access
' objects are created lazily on first use, using the connection string when one was supplied and
' the default constructor otherwise. The export method fetches document rows, queries grantors and
' then grantees for those documents, and joins each party to its document row.
Imports DocuProCommon
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProDataAccess.DAL
Imports DocuProCommon.POCO
Imports DocuProCommon.Enums
Imports DocuProCommon.Criteria

Namespace Processors  
Public Class ExportProcessor
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Neither wrapper builds its object until its first .Value call. _InitializeDals must
    ''' therefore run before any use, and both constructors call it.
    ''' </summary>
    Private _exportDal As Lazy(Of ExportDal)
    Private _partyDal As Lazy(Of PartyDal)

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.TrivialFunctions)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.TrivialFunctions)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.TrivialFunctions)>
    Private Sub _InitializeDals()
        _exportDal = New Lazy(Of ExportDal)(Function() _LoadExportDal())
        _partyDal = New Lazy(Of PartyDal)(Function() _LoadPartyDal())
    End Sub

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.TrivialFunctions)>
    Private Function _LoadExportDal() As ExportDal
        ' The parameterless constructor leaves _connectionString as Nothing, so it falls into this
        ' branch, as does a blank or whitespace string.
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New ExportDal()
        Else
            Return New ExportDal(_connectionString)
        End If
    End Function

    <Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.TrivialFunctions)>
    Private Function _LoadPartyDal() As PartyDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New PartyDal()
        Else
            Return New PartyDal(_connectionString)
        End If
    End Function

    Public Function GetDataForGrantorGranteeCSVExport(documentIds As List(Of Integer)) As List(Of GrantorGranteeExport)
        Dim exports As New List(Of GrantorGranteeExport)
        Dim grantorGranteeExports As List(Of GrantorGranteeExport) = _exportDal.Value.GetDataForGrantorGranteeCSVExport(documentIds)

        Dim partyCriteria As New PartyCriteria
        ' The incoming ids are replaced with the ids the export query actually returned, so
        ' parties are requested only for documents that have export data.
        documentIds = grantorGranteeExports.Select(Function(item) item.DocumentId).ToList
        'Get a list of grantors
        partyCriteria.PartyType = PartyTypes.Grantor
        partyCriteria.DocumentIds = documentIds
        partyCriteria.ExcludePrimary = False
        partyCriteria.OnlyPrimary = False
        ' The same criteria object is reused for the grantee query below. Only PartyType changes,
        ' so both queries share the document ids and the two false primary flags.
        Dim listOfGrantors As List(Of Party) = _partyDal.Value.GetPartiesByDocumentId(partyCriteria)

        'Get a list of grantees
        partyCriteria.PartyType = PartyTypes.Grantee
        Dim listOfGrantees As List(Of Party) = _partyDal.Value.GetPartiesByDocumentId(partyCriteria)

        For Each grantor In listOfGrantors
            ' SingleOrDefault throws if the export data holds two rows with the same DocumentId. A
            ' party whose document has no export row is skipped. For example, document 5 with two
            ' grantors and one grantee yields three rows.
            Dim match = grantorGranteeExports.SingleOrDefault(Function(item) item.DocumentId = grantor.DocumentId)
            If match IsNot Nothing Then
                Dim exportRow As New GrantorGranteeExport
                exportRow.DocumentId = match.DocumentId
                exportRow.DocumentNumber = match.DocumentNumber
                exportRow.InstrumentName = match.InstrumentName
                exportRow.RecordDateTime = match.RecordDateTime
                exportRow.PartyName = grantor.PartyName
                exportRow.PartyType = PartyTypes.Grantor.ToString
                exports.Add(exportRow)
            End If
        Next
        For Each grantee In listOfGrantees
            Dim match = grantorGranteeExports.SingleOrDefault(Function(item) item.DocumentId = grantee.DocumentId)
            If match IsNot Nothing Then
                Dim exportRow As New GrantorGranteeExport
                exportRow.DocumentId = match.DocumentId
                exportRow.DocumentNumber = match.DocumentNumber
                exportRow.InstrumentName = match.InstrumentName
                exportRow.RecordDateTime = match.RecordDateTime
                exportRow.PartyName = grantee.PartyName
                exportRow.PartyType = PartyTypes.Grantee.ToString
                exports.Add(exportRow)
            End If
        Next
        ' OrderBy is stable, so rows with equal keys keep insertion order, which puts grantors
        ' ahead of grantees.
        Return exports.OrderBy(Function(item) item.DocumentNumber).ThenBy(Function(item) item.RecordDateTime.Value).ToList()
    End Function
End Class
End Namespace
