Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria.ApexProducts
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' Puts the class in the xUnit collection that shares one DatabaseFixture; tests of one
    ''' collection never run in parallel, so they can share the same database.
    ''' </summary>
    <Collection("Database")>
    Public Class ApexProductsProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As New ApexProductsProcessor()

        ''' <summary>
        ''' The processor's DAL reads the connection string named DocuProDB from the config file.
        ''' </summary>
        Public Sub New(db As DatabaseFixture)
            _db = db
            ' xUnit builds a new instance for each test, so this runs before every test of the
            ' class.
            db.PutInConfigFile()
        End Sub

        <Fact>
        Public Sub SyncHistoriesAndNotificationsAreSavedAndLogsMergedNewestFirst()
            Dim start = New Date(2019, 5, 1, 8, 0, 0)
            ' No other test in this file uses customer 150201, so the log queries below see only
            ' the rows saved here.
            Dim first As New iDocSyncHistoryEntity With {.CustomerId = 150201, .StartTime = start}
            Assert.True(_processor.SaveiDocSyncHistory(first) > 0)
            first.EndTime = start.AddMinutes(5)
            first.ItemCount = 12
            ' Saving the same entity again must return the id from the first save, so the row is
            ' updated instead of added; the ItemCount check below confirms that the update took.
            Assert.Equal(first.iDocSyncHistoryId, _processor.SaveiDocSyncHistory(first))
            _processor.SaveiDocSyncHistory(New iDocSyncHistoryEntity With {.CustomerId = 150201, .StartTime = start.AddHours(2)})
            _processor.SaveHistoricalIndexSyncHistory(New HistoricalIndexSyncHistoryEntity With {.CustomerId = 150201, .StartTime = start.AddHours(1)})
            _processor.SaveHistoricalIndexSyncHistory(New HistoricalIndexSyncHistoryEntity With {.CustomerId = 150201, .StartTime = start.AddHours(2), .Message = "tie"})
            Assert.True(_processor.SaveDocumentAlertNotification(New DocumentAlertNotificationEntity With {.CustomerId = 150201, .DocumentCount = 3, .NotificationDate = start}) > 0)

            ' Newest first; at equal start times the document log comes before the historical-index log.
            Dim logs = _processor.GetiDocSyncLogs(New iDocSyncLogCriteria With {.CustomerId = 150201, .ShowDocumentSyncLogs = True, .ShowHistoricalIndexSyncLogs = True})
            ' The saved starts were 8:00 and 10:00 for documents and 9:00 and 10:00 for historical
            ' index, which gives the hours 10, 10, 9, 8 in this order.
            Assert.Equal({"Document 10", "Historical Index 10", "Historical Index 9", "Document 8"}, logs.Select(Function(l) $"{l.LogType} {l.StartTime.Hour}"))
            Assert.Equal(12, logs.Last().ItemCount)
            Assert.All(_processor.GetiDocSyncLogs(New iDocSyncLogCriteria With {.CustomerId = 150201, .ShowHistoricalIndexSyncLogs = True}),
                Sub(l) Assert.Equal("Historical Index", l.LogType))
            ' With neither Show flag set, the query returns no logs at all rather than all of
            ' them.
            Assert.Empty(_processor.GetiDocSyncLogs(New iDocSyncLogCriteria With {.CustomerId = 150201}))
        End Sub

        <Fact>
        Public Sub CustomerKeyGivesVersionAndId()
            Dim customer As New ApexCustomerRow With {.CustomerKey = "APX-KEY-1", .Name = "Sangamon", .AssignedDocuProVersion = "2019.2.6"}
            _db.Insert(customer)
            Assert.Equal("2019.2.6", _processor.GetAssignedDocumentProVersion("APX-KEY-1"))
            ' Insert fills in CustomerId, so the id found by key must equal the generated one; an
            ' unknown key gives 0 instead of an error.
            Assert.Equal(customer.CustomerId, _processor.GetCustomerIdFromCustomerKey("APX-KEY-1"))
            Assert.Equal(0L, _processor.GetCustomerIdFromCustomerKey("APX-KEY-NONE"))
        End Sub

        <Fact>
        Public Sub ServerInfoAndWorkstationDetailsAreAddedOnceAndThenUpdated()
            _processor.UpdateServerInformation(New DPServerInfoArgs With {.CountyID = "150301", .ServerName = "db1", .SQLServerVersion = "10.1"})
            _processor.UpdateServerInformation(New DPServerInfoArgs With {.CountyID = "150301", .ServerName = "db1", .SQLServerVersion = "10.11"})
            _processor.UpdateServerInformation(New DPServerInfoArgs With {.CountyID = "150301", .ServerName = "db2", .SQLServerVersion = "10.5"})
            ' db1 is saved twice for county 150301, so 10.11 replaces 10.1 instead of being listed
            ' again; db2 becomes a second entry.
            Assert.Equal({"db1 10.11", "db2 10.5"}, _processor.GetServerInfo(150301).Select(Function(s) $"{s.ServerName} {s.SQLServerVersion}"))

            For Each version In {"2019.1", "2019.2"}
                _processor.UpdateWorkstationDetails(New UpdateWorkstationDetailsArgs With {.CustomerId = "150301", .WindowsUser = "clerk", .WorkstationName = "WS1", .DocuProVersion = version})
            Next
            _processor.UpdateWorkstationDetails(New UpdateWorkstationDetailsArgs With {.CustomerId = "150301", .WindowsUser = "deputy", .WorkstationName = "WS1", .DocuProVersion = "2019.1"})
            ' Two saves for clerk on WS1 leave one row with the later version; deputy on the same
            ' workstation gets its own row, so a row is keyed by user as well as workstation.
            Assert.Equal({"WS1 clerk 2019.2", "WS1 deputy 2019.1"}, _processor.GetWorkstationDetails(150301).Select(Function(w) $"{w.WorkstationName} {w.WindowsUser} {w.DocuProVersion}"))
        End Sub
    End Class
End Namespace
