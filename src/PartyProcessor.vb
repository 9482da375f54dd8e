Imports System
Imports System.Collections.Generic
Imports DocuProCommon.Core.Attributes
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO

Namespace Processors
''' <summary>
''' Thin pass-through to PartyDal for parties, races and names. The DAL is created lazily on first
''' use.
''' </summary>
Public Class PartyProcessor
    ''' <summary>
    ''' Every public method reads this field's Value, so whichever is called first builds the DAL.
    ''' If that build throws, Lazy keeps the exception and rethrows it on each later access.
    ''' </summary>
    Private _partyDal As Lazy(Of PartyDal)

    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, which sends _LoadPartyDal to
    ''' PartyDal's parameterless constructor.
    ''' </summary>
    Private ReadOnly _connectionString As String

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Public Sub New(connectionString As String)
        ' ReadOnly, so it can only be set here in the constructor. The lazy factory reads it
        ' later, on first use.
        _connectionString = connectionString
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Private Sub _InitializeDals()
        ' Default Lazy mode builds the DAL at most once per processor, even when first accessed
        ' from several threads.
        _partyDal = New Lazy(Of PartyDal)(Function() As PartyDal
                                              ' The lambda captures this instance, so the
                                              ' connection string is read when Value is first
                                              ' accessed, not when the Lazy is created.
                                              Return _LoadPartyDal()
                                          End Function)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Plumbing)>
    Private Function _LoadPartyDal() As PartyDal
        ' A blank or whitespace-only connection string uses the DAL's parameterless constructor.
        If (String.IsNullOrWhiteSpace(_connectionString)) Then
            Return New PartyDal()
        End If

        Return New PartyDal(_connectionString)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetPartiesByDocumentId(criteria As PartyCriteria) As List(Of Party)
        ' The criteria object is forwarded unchanged; any validation or empty-result handling is
        ' done by PartyDal.
        Return _partyDal.Value.GetPartiesByDocumentId(criteria)
    End Function


    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetRaceEntitiesForParty(partyId As Integer) As List(Of MarriagePartyRacesEntity)
        Return _partyDal.Value.GetRaceEntitiesForParty(partyId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetRacesForParty(partyId As Integer) As List(Of Integer)
        Return _partyDal.Value.GetRacesForParty(partyId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Sub SaveRaces(partyId As Integer, races As List(Of MarriagePartyRacesEntity))
        ' Forwards the party id and list unchanged; how an empty or Nothing list is saved is
        ' decided by PartyDal.
        _partyDal.Value.SaveRaces(partyId, races)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function CorrectPartySorts(startingDocumentId As Long, endingDocumentId As Long) As Integer
        ' CInt narrows the DAL's result to Integer. A value outside Integer range raises
        ' OverflowException instead of wrapping.
        Return CInt(_partyDal.Value.CorrectPartySorts(startingDocumentId, endingDocumentId))
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.PassThrough)>
    Public Function GetAllNames() As List(Of String)
        Return _partyDal.Value.GetAllNames()
    End Function

End Class
End Namespace
