Imports System.Data.SqlClient
Imports DocuProCommon.Entities.iDocMaster
Imports DocuProCommon.POCO.iDocMaster
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    <Collection("Database")>
    Public Class iDocMasterProcessorTests
        ''' <summary>
        ''' Shared database fixture from the "Database" collection.
        ''' </summary>
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As iDocMasterProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            ' One processor per test instance, built on the fixture's connection string.
            _processor = New iDocMasterProcessor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub CountyConnectionImagePathAndCustomerComeFromTheRegistry()
            _db.Insert(New CountyEntity With {.CountyKey = "IDM-SANGAMON", .Name = "Sangamon", .CustomerId = 150101, .DatabaseServer = "db.sangamon",
                .DatabaseName = "idoc_sangamon", .ImagePath = "/srv/idoc/sangamon"})

            ' The returned string is parsed to check its parts: server and catalog come from the
            ' county row. The login is the fixed SQL user DocuProServer with a non-empty password,
            ' not integrated security.
            Dim builder As New SqlConnectionStringBuilder(_processor.GetCountyConnectionString("IDM-SANGAMON"))
            Assert.Equal("db.sangamon", builder.DataSource)
            Assert.Equal("idoc_sangamon", builder.InitialCatalog)
            Assert.Equal("DocuProServer", builder.UserID)
            Assert.False(builder.IntegratedSecurity)
            Assert.False(String.IsNullOrEmpty(builder.Password))
            ' An unknown county key yields an empty string, not an exception.
            Assert.Equal("", _processor.GetCountyConnectionString("IDM-UNKNOWN"))

            Assert.Equal("/srv/idoc/sangamon", _processor.GetCountyImagePath("IDM-SANGAMON"))
            Assert.Equal(150101, _processor.GetCustomerId("IDM-SANGAMON"))
            ' An unknown county key yields customer id 0.
            Assert.Equal(0, _processor.GetCustomerId("IDM-UNKNOWN"))
        End Sub

        <Fact>
        Public Sub DocumentAlertCountiesSettingsUsersAndDates()
            ' Only Macon has document alerts enabled, so Logan, inserted beside it, must be
            ' missing from the alert counties.
            Dim alerted As New CountyEntity With {.CountyKey = "IDM-MACON", .Name = "Macon", .CustomerId = 150102, .DocumentAlertsEnabled = True}
            Dim user As New iDocMasterUserRow With {.UserName = "idm-alert-user", .EmailAddress = "alerts@macon.example"}
            _db.Insert(alerted, New CountyEntity With {.CountyKey = "IDM-LOGAN", .Name = "Logan", .CustomerId = 150103}, user)
            ' Inserted after the user and county so it can use their generated ids.
            Dim alert As New DocumentAlert With {.UserId = user.UserId, .CountyId = alerted.CountyId}
            _db.Insert(alert)

            Assert.Contains(_processor.GetAllDocAlertCounties(), Function(c) c.CountyKey = "IDM-MACON")
            Assert.DoesNotContain(_processor.GetAllDocAlertCounties(), Function(c) c.CountyKey = "IDM-LOGAN")
            Assert.Contains(_processor.GetDocumentAlertSettings(), Function(a) a.DocumentAlertId = alert.DocumentAlertId AndAlso a.UserId = user.UserId)
            Assert.Equal("alerts@macon.example", _processor.GetUserById(user.UserId).EmailAddress)

            ' No last-alert date before the first set; afterwards the exact stored value, down to
            ' the second, must come back.
            Assert.Null(_processor.GetLastDocAlertDate("IDM-MACON"))
            _processor.SetLastDocAlertDate("IDM-MACON", New Date(2019, 3, 4, 5, 6, 7))
            Assert.Equal(New Date(2019, 3, 4, 5, 6, 7), _processor.GetLastDocAlertDate("IDM-MACON").Value)

            ' The history row must be stored with its document id, found again by alert id.
            _processor.AddDocumentAlertHistory(New DocumentAlertHistoryEntity With {.DocumentAlertId = alert.DocumentAlertId, .DocumentId = 150104, .AlertDate = Date.Today})
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.Equal(150104, context.Set(Of DocumentAlertHistoryEntity)().Single(Function(h) h.DocumentAlertId = alert.DocumentAlertId).DocumentId)
            End Using
        End Sub
    End Class
End Namespace
