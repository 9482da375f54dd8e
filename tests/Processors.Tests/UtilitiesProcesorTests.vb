Imports System.Security.Cryptography
Imports DocuProCommon
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProDataAccess

Namespace Processors.Tests
    ''' <summary>
    ''' The older utilities class, where its rules differ from UtilitiesProcessor's.
    ''' </summary>
    <Collection("Database")>
    Public Class UtilitiesProcesorTests
        Private ReadOnly _db As DatabaseFixture
        ''' <summary>
        ''' Several tests compare this older class with a UtilitiesProcessor built on the same
        ''' connection.
        ''' </summary>
        Private ReadOnly _processor As UtilitiesProcesor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New UtilitiesProcesor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub OptionsAreRawWithoutDefaultsOrEncryption()
            ' DefaultStringValue is ignored: a missing option reads as an empty string. The next
            ' line confirms the read did not create the option.
            Assert.Equal("", _processor.GetOption(New OptionCriteria("office_name") With {.DefaultStringValue = "Recorder"}))
            Assert.False(_processor.DoesOptionExist(New OptionCriteria("office_name")))
            _processor.SetOption(New OptionCriteria("erecording_password") With {.OptionValue = "pw1"})
            ' The value reads back exactly as set, with no encryption applied.
            Assert.Equal("pw1", _processor.GetOption(New OptionCriteria("erecording_password")))
            ' When the option is not found, the result is BooleanReturnValueIfOptionDoesntExist,
            ' which is True here.
            Assert.True(_processor.GetBooleanOption(New OptionCriteria("req_book_type") With {.BooleanReturnValueIfOptionDoesntExist = True}))
        End Sub

        <Fact>
        Public Sub ZoomNamesAreTheSameViewersAsUtilitiesProcessors()
            _processor.SaveDefaultZoom(DefaultZoomTypes.DocuProHI, "WS-P", "75")
            Assert.Equal("75", _processor.GetDefaultZoom(DefaultZoomTypes.DocuProHI, "WS-P"))
            ' A zoom saved under DocuProHI reads back through UtilitiesProcessor under Color for
            ' the same workstation. Both types therefore map to one stored setting.
            Assert.Equal("75", New UtilitiesProcessor(_db.ConnectionString).GetDefaultZoom(DefaultZoomTypes.Color, "WS-P"))
        End Sub

        <Fact>
        Public Sub NamesPageRangesAndStrings()
            Assert.Equal("Q", _processor.GetMiddleNameFromFullNameString("Doe, John Q", NameFormats.LastNameFirstNameMiddleNameSuffix))
            ' Unlike UtilitiesProcessor, the display text keeps the space after the dropped comma.
            Assert.Equal("1-3, 5", _processor.ParsePrintRangeStringIntoPagesToPrint("1-3,5", 10).DisplayString)
            ' The range 4-9 is clipped to the page count of 5, giving 4 and 5.
            Assert.Equal({4, 5}, _processor.InterpretPageRange("4-9", 5))
            ' "-2" means pages 1 through 2. Merged with 5-8, this gives 1, 2, 5, 6, 7, 8 in
            ' ascending order.
            Assert.Equal({1, 2, 5, 6, 7, 8}, _processor.InterpretPageRange("5-8,-2", 10))
            ' Hash returns a lowercase hexadecimal digest.
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", _processor.Hash("abc"))
            ' Its key is not UtilitiesProcessor's.
            Dim cipherText = New UtilitiesProcessor(_db.ConnectionString).EncryptString("text")
            Assert.Throws(Of CryptographicException)(Sub() _processor.DecryptString(cipherText))
            Assert.Equal(0, _processor.GetOverrideDaysRemaining())
            Assert.False(_processor.IsLicensedFor("ER", "server1", "docupro"))
        End Sub

        <Fact>
        Public Sub ASavedZipCodeIsAddedThenUpdated()
            Dim zip As New ZipCodeEntity With {.Code = "62703", .City = "Springfield", .State = "IL"}
            _processor.SaveZipCode(zip)
            zip.City = "Capital City"
            ' The second save with the same code updates the existing row. The change is then read
            ' back through UtilitiesProcessor.
            _processor.SaveZipCode(zip)
            Assert.Equal("Capital City", New UtilitiesProcessor(_db.ConnectionString).GetZipCodeEntity("62703").City)
        End Sub

        <Fact>
        Public Sub CopiedProfileTakesThePasswordButNotTheLastExport()
            Dim source As New ExportProfileEntity With {.Name = "Weekly", .Workstation = "WS1", .DeptFilterList = "3", .Password = "pw", .LastExport = New Date(2024, 1, 2)}
            _db.Insert(source)
            ' The copy takes the password and department filter. LastExport stays null, so the new
            ' profile counts as never exported.
            Dim copyId = _processor.CopyExportProfile(New Arguments.CopyExportProfileArgs With {.ProfileIdToCopy = source.ProfileID, .NewProfileName = "Weekly copy", .WorkstationName = "WS3"})
            Using context As New DocuProDB(_db.ConnectionString)
                Dim copy = context.ExportProfiles.Find(copyId)
                Assert.Equal("pw", copy.Password)
                Assert.Null(copy.LastExport)
                Assert.Equal("3", copy.DeptFilterList)
            End Using
        End Sub

        <Fact>
        Public Sub MigrationsAreAppliedAndUndone()
            Dim name = _db.DatabaseName & "_p"
            ' Uses a separate empty database, so migrations start from nothing. The Finally block
            ' drops it even when an assertion fails.
            Dim processor As New UtilitiesProcesor(_db.CreateEmptyDatabase(name))
            Try
                ' The empty database has 2 pending migrations.
                Assert.Equal(2, processor.GetPendingDBUpdatesList().Count)
                processor.PerformDatabaseMigrations()
                Assert.Equal(0, processor.GetPendingMigrationsCount())
                Assert.Equal(2, processor.GetNumberOfMigrationsRan())
                ' Target "0" reverts both migrations. Both become pending again, and the Options
                ' table is gone.
                processor.DowngradeDatabaseToTargetMigration("0")
                Assert.Equal(2, processor.GetPendingMigrationsCount())
                Using context As New DocuProDB(_db.ServerConnectionString & ";Database=" & name)
                    Assert.Equal(0, context.Database.SqlQuery(Of Long)("SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'Options'").Single())
                End Using
            Finally
                _db.Execute($"DROP DATABASE `{name}`")
            End Try
        End Sub

        <Fact>
        Public Sub WorkstationDetailsLeaveOutDotNetAndShellVersions()
            _processor.UpdateWorkstationDetails("2019.1")
            Using context As New DocuProDB(_db.ConnectionString)
                ' The row is keyed on the current machine name and Windows user. MaxDotNetVersion
                ' stays null while CPU is filled in.
                Dim details = context.WorkstationDetails.Single(Function(w) w.WorkstationName = Environment.MachineName AndAlso w.WindowsUser = Environment.UserName)
                Assert.Null(details.MaxDotNetVersion)
                Assert.False(String.IsNullOrEmpty(details.CPU))
            End Using
        End Sub
    End Class
End Namespace
