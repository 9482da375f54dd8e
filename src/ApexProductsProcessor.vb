' Exposes product-related data operations by forwarding each request to a single ApexProductsDal
' that is built on first use. Most public methods hand their arguments straight to the matching
' DAL call and return its result unchanged. GetiDocSyncLogs combines two log queries, each chosen
' by a flag on its criteria, into one list sorted newest first. UpdateServerInformation and
' UpdateWorkstationDetails each ask the DAL whether a matching row exists, then either update that
' row or add a new one.
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProCommon.POCO.ApexProducts
Imports DocuProCommon.Criteria.ApexProducts
Imports DocuProCommon.Arguments
Imports DocuProCommon.Entities
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
Public Class ApexProductsProcessor

    ''' <summary>
    ''' Wrapped in Lazy so that no DAL is constructed until a method first reads Value; every later
    ''' call reuses that same instance.
    ''' </summary>
    Private _apexProductsDal As Lazy(Of DocuProDataAccess.DAL.ApexProductsDal)

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Private Sub _InitializeDals()
        ' The factory runs once, on the first access of Value, not here in the constructor.
        _apexProductsDal = New Lazy(Of DocuProDataAccess.DAL.ApexProductsDal)(AddressOf _LoadApexProductsDal)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleInitialization)>
    Private Function _LoadApexProductsDal() As DocuProDataAccess.DAL.ApexProductsDal
        Return New DocuProDataAccess.DAL.ApexProductsDal()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function SaveDocumentAlertNotification(ByVal entity As DocumentAlertNotificationEntity) As Integer

        Return _apexProductsDal.Value.SaveDocumentAlertNotification(entity)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function SaveiDocSyncHistory(ByVal historyItem As iDocSyncHistoryEntity) As Integer

        Return _apexProductsDal.Value.SaveiDocSyncHistory(historyItem)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function SaveHistoricalIndexSyncHistory(ByVal historyItem As HistoricalIndexSyncHistoryEntity) As Integer

        Return _apexProductsDal.Value.SaveHistoricalIndexSyncHistory(historyItem)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function GetAssignedDocumentProVersion(ByVal customerKey As String) As String

        Return _apexProductsDal.Value.GetAssignedDocumentProVersion(customerKey)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function GetCustomerIdFromCustomerKey(ByVal customerKey As String) As Long

        Return _apexProductsDal.Value.GetCustomerIdFromCustomerKey(customerKey)

    End Function

    ''' <summary>
    ''' Each flag on the criteria adds one source of logs independently: with both true the list
    ''' holds document and historical index entries together, and with both false it comes back
    ''' empty without any DAL query.
    ''' </summary>
    Public Function GetiDocSyncLogs(ByVal criteria As iDocSyncLogCriteria) As List(Of iDocSyncLogEntry)

        Dim ret As New List(Of iDocSyncLogEntry)

        If criteria.ShowDocumentSyncLogs = True Then

            ret.AddRange(_apexProductsDal.Value.GetiDocDocumentSyncLogs(criteria))

        End If

        If criteria.ShowHistoricalIndexSyncLogs = True Then

            ret.AddRange(_apexProductsDal.Value.GetiDocHistoricalIndexSyncLogs(criteria))

        End If

        'sort the result
        Return ret.OrderByDescending(Function(log As iDocSyncLogEntry)
                                         ' Entries from both sources are interleaved by StartTime,
                                         ' newest first; OrderByDescending is a stable sort, so
                                         ' entries with equal StartTime keep the order they were
                                         ' added in, document logs ahead of historical index logs.
                                         Return log.StartTime
                                     End Function).
                                     ToList()


    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function GetServerInfo(ByVal countyId As Integer) As List(Of CountyServerInfoEntity)

        Return _apexProductsDal.Value.GetServerInfo(countyId)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleDataAccess)>
    Public Function GetWorkstationDetails(ByVal countyId As Integer) As List(Of CountyWorkstationDetailEntity)

        Return _apexProductsDal.Value.GetWorkstationDetails(countyId)

    End Function

    ''' <summary>
    ''' Writes server information as an upsert keyed on CountyID and ServerName: the existence check
    ''' decides whether the DAL updates the current row or inserts a new one.
    ''' </summary>
    Public Sub UpdateServerInformation(ByVal args As DPServerInfoArgs)

        'check to see if the record already exists

        Dim doesRecordExist As Boolean = _apexProductsDal.Value.DoesServerInformationRecordExist(args.CountyID, args.ServerName)

        If doesRecordExist = True Then

            _apexProductsDal.Value.UpdateDocuProServerInfo(args)

        Else

            _apexProductsDal.Value.AddDocuProServerInfo(args)

        End If

    End Sub

    ''' <summary>
    ''' Uses the same upsert pattern as UpdateServerInformation, but a record is matched on
    ''' CustomerId, WindowsUser and WorkstationName together, so a change to any of the three adds a
    ''' new row.
    ''' </summary>
    Public Sub UpdateWorkstationDetails(ByVal args As UpdateWorkstationDetailsArgs)

        'check to see if the record already exists
        Dim doesRecordExist As Boolean = _apexProductsDal.Value.DoesWorkstationDetailRecordExist(args.CustomerId, args.WindowsUser, args.WorkstationName)

        If doesRecordExist = True Then

            _apexProductsDal.Value.UpdateWorkstationDetails(args)

        Else

            _apexProductsDal.Value.AddWorkstationDetails(args)

        End If

    End Sub

End Class
End Namespace
