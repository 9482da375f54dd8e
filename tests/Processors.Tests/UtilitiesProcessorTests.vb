Imports System.IO
Imports System.Security.Cryptography
Imports DocuProCommon
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Entities.DocuproAuditing
Imports DocuProCommon.Enums
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities
Imports MySql.Data.MySqlClient

Namespace Processors.Tests
    ''' <summary>
    ''' Jobs of UtilitiesProcessor that need no database.
    ''' </summary>
    Public Class UtilitiesProcessorRulesTests
        Private ReadOnly _processor As New UtilitiesProcessor("Server=127.0.0.1;Database=unused")

        <Fact>
        Public Sub NamesAreSplitFromLastFirstMiddleSuffix()
            ' The padding on both ends shows that the parts are trimmed. The text before the comma
            ' is the last name, and the text after it is split on single spaces into first, middle
            ' and suffix.
            Const fullName = " Doe, John Quincy Jr. "
            Assert.Equal("Doe", _processor.GetLastNameFromFullNameString(fullName, NameFormats.Normal))
            Assert.Equal("John", _processor.GetFirstNameFromFullNameString(fullName, NameFormats.Normal))
            Assert.Equal("Quincy", _processor.GetMiddleNameFromFullNameString(fullName, NameFormats.Normal))
            Assert.Equal("Jr.", _processor.GetSuffixFromFullNameString(fullName, NameFormats.Normal))
        End Sub

        <Fact>
        Public Sub NameSplittingEdgeCases()
            ' A double space makes an empty part; missing parts, Nothing and other formats give "".
            Assert.Equal("", _processor.GetMiddleNameFromFullNameString("Doe, John  Q", NameFormats.Normal))
            ' "John  Q" splits into John, an empty part and Q. The empty part fills the middle
            ' slot, so Q is taken as the suffix.
            Assert.Equal("Q", _processor.GetSuffixFromFullNameString("Doe, John  Q", NameFormats.Normal))
            ' With only a first name after the comma, the suffix slot is empty and reads as "".
            Assert.Equal("", _processor.GetSuffixFromFullNameString("Doe, John", NameFormats.Normal))
            Assert.Equal("", _processor.GetLastNameFromFullNameString(Nothing, NameFormats.Normal))
            ' A NameFormats value other than Normal, cast from a raw integer, gets "" even for a
            ' well-formed name.
            Assert.Equal("", _processor.GetFirstNameFromFullNameString("Doe, John", CType(1, NameFormats)))
        End Sub

        <Fact>
        Public Sub PageRangesAreCappedSortedAndDistinct()
            ' Worked: the range 5-9 is cut to 5-7 by the maximum of 7. The range 0-3 gives only 1,
            ' 2 and 3, so there is no page zero. The lone 2 and 6 are duplicates and drop out, and
            ' the result comes back sorted.
            Assert.Equal({1, 2, 3, 5, 6, 7}, _processor.InterpretPageRange("5-9, 0-3,2,6", 7))
            ' Single pages are not capped here, only ranges.
            Assert.Equal({2, 12}, _processor.InterpretPageRange("12,2", 7))
        End Sub

        <Fact>
        Public Sub OpenRangesStartAtOneAndTakeNoBoundOfAnEarlierPart()
            ' The part "5-" has no upper bound and adds nothing. It does not borrow 9 from the
            ' earlier "8-9", so only 8 and 9 come back.
            Assert.Equal({8, 9}, _processor.InterpretPageRange("8-9,5-", 10))
            ' The part "-2" has no lower bound and starts at page 1, giving 1-2. The parts are
            ' sorted before the display text is built.
            Assert.Equal("1-2, 5-8", _processor.ParsePrintRangeStringIntoPagesToPrint("5-8,-2", 10).DisplayString)
        End Sub

        <Fact>
        Public Sub PrintRangeIsParsedIntoPagesAndDisplayText()
            ' Unlike InterpretPageRange, this parse drops the single page 12 because it exceeds
            ' the maximum of 10. Pages 1 to 3 and 5 remain and are shown as a range plus a single
            ' page.
            Dim results = _processor.ParsePrintRangeStringIntoPagesToPrint("5,1-3,12", 10)
            Assert.Equal({1, 2, 3, 5}, results.PagesToPrint)
            Assert.Equal("1-3, 5", results.DisplayString)

            ' A page entirely beyond the last page leaves an empty page list and an empty display
            ' string rather than an error.
            Dim beyond = _processor.ParsePrintRangeStringIntoPagesToPrint("12", 10)
            Assert.Empty(beyond.PagesToPrint)
            Assert.Equal("", beyond.DisplayString)
        End Sub

        <Fact>
        Public Sub PageListDisplayText()
            ' Runs of consecutive pages collapse to first-last, even a run of two such as 7-8.
            ' Lone pages stand alone, and all parts are joined by a comma and a space.
            Assert.Equal("1-3, 5, 7-8", _processor.GetPageRangeDisplayString(New List(Of Integer) From {1, 2, 3, 5, 7, 8}))
            ' An empty list gives an empty string.
            Assert.Equal("", _processor.GetPageRangeDisplayString(New List(Of Integer)))
        End Sub

        <Fact>
        Public Sub EncryptedStringsDecryptAndHashIsHexMd5()
            ' The cipher text must differ from the input and decrypt back to it exactly.
            Dim cipherText = _processor.EncryptString("Recorder of Deeds")
            Assert.NotEqual("Recorder of Deeds", cipherText)
            Assert.Equal("Recorder of Deeds", _processor.DecryptString(cipherText))
            ' Whitespace-only input to DecryptString returns "" instead of failing.
            Assert.Equal("", _processor.DecryptString(" "))
            ' Hash is expected to give the lowercase hexadecimal MD5 digest, and "" for Nothing.
            Assert.Equal("900150983cd24fb0d6963f7d28e17f72", _processor.Hash("abc"))
            Assert.Equal("", _processor.Hash(Nothing))
        End Sub

        <Fact>
        Public Sub ConnectionStringsAndConnectionTest()
            ' With the integrated-security flag False and a user and password given, both go into
            ' the string.
            Dim withLogin = _processor.CreateConnectionString("db1", "docupro", False, "clerk", "secret")
            Assert.Contains("User ID=clerk", withLogin)
            Assert.Contains("Password=secret", withLogin)
            ' With integrated security True, the supplied login is left out entirely.
            Assert.DoesNotContain("User ID", _processor.CreateConnectionString("db1", "docupro", True, "clerk", "secret"))
            ' With the flag False but no password argument, no login is written either.
            Assert.DoesNotContain("User ID", _processor.CreateConnectionString("db1", "docupro", False, "clerk"))
            ' Windows authentication to SQL Server: nothing here answers it.
            Assert.False(_processor.TestDatabaseConnection("127.0.0.1,1", "docupro"))
        End Sub

        <Fact>
        Public Sub NetworkTimeComesFromTheTimeServer()
            ' The time server on loopback serves this machine's clock.
            Dim actual = _processor.GetNetworkTime()
            ' The actual time is taken before either Date.Now read, so a one-minute window each
            ' way allows for the round trip.
            Assert.InRange(actual, Date.Now.AddMinutes(-1), Date.Now.AddMinutes(1))
        End Sub

        <Fact>
        Public Sub WithoutAnOverrideKeyFileNoOverrideDaysRemain()
            ' With no override key file present, the count is zero rather than negative or an
            ' error.
            Assert.Equal(0, _processor.GetOverrideDaysRemaining())
        End Sub
    End Class

    ''' <summary>
    ''' The xUnit collection "Database" makes these classes share one DatabaseFixture and run one
    ''' after another, not in parallel. Because rows persist across tests, each test uses its own
    ''' keys, such as item ids, zip codes and workstation names.
    ''' </summary>
    <Collection("Database")>
    Public Class UtilitiesProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As UtilitiesProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            ' Rows written through _processor and through DocuProDB contexts on the same
            ' connection string land in one database, so each can check the other.
            _processor = New UtilitiesProcessor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub EventLogRowsAndLastMarriageLicenseExport()
            _processor.AddEventLog(New EventLogArgs With {.Title = "Exported", .ItemType = EventItemTypes.MarriageLicense, .ItemId = 51,
                .UserId = 1, .Workstation = "WS1", .EntryDateTime = New Date(2024, 3, 1)})
            _processor.AddEventLogEntities(New List(Of EventLogEntity) From {
                New EventLogEntity With {.Title = "Exported", .ItemType = EventItemTypes.MarriageLicense, .ItemId = 51, .EventDateTime = New Date(2031, 5, 6)},
                New EventLogEntity With {.Title = "Modified", .ItemType = EventItemTypes.MarriageLicense, .ItemId = 51, .EventDateTime = New Date(2032, 1, 1)},
                New EventLogEntity With {.Title = "Exported", .ItemType = EventItemTypes.Document, .ItemId = 51, .EventDateTime = New Date(2033, 1, 1)}})

            ' Worked: of the rows for item 51, the "Modified" row and the Document export are
            ' later but skipped. The answer is the latest "Exported" row of type MarriageLicense,
            ' which is the first entity row, later than the AddEventLog row.
            Assert.Equal(New Date(2031, 5, 6), _processor.GetLastExportDateForMarriageLicense(51).Value)
            ' An item with no export row gives Nothing, not a default date.
            Assert.Null(_processor.GetLastExportDateForMarriageLicense(52))
        End Sub

        <Fact>
        Public Sub ZipCodesAreAddedEditedAndDeleted()
            Dim zip As New ZipCodeEntity With {.Code = "62701", .City = "Springfield", .State = "IL"}
            ' AddZipCode returns its validation messages, and an empty list means the row was
            ' saved.
            Assert.Empty(_processor.AddZipCode(zip))
            Assert.Equal("Springfield", _processor.GetZipCodeEntity("62701").City)

            zip.City = "Springfield City"
            ' EditZipCode updates the row found by code rather than adding a second one, which
            ' Single below would reject.
            Assert.Empty(_processor.EditZipCode(zip))
            Assert.Equal("Springfield City", _processor.GetZipCodes().Single(Function(z) z.Code = "62701").City)

            ' After DeleteZipCode, a lookup by that code returns Nothing.
            _processor.DeleteZipCode(zip)
            Assert.Null(_processor.GetZipCodeEntity("62701"))
        End Sub

        <Fact>
        Public Sub ZipCodeValidationMessages()
            Dim existing As New ZipCodeEntity With {.Code = "62702", .City = "Springfield", .State = "IL"}
            ' SaveZipCode both inserts this new code here and, further down, updates it.
            _processor.SaveZipCode(existing)

            ' Worked: a code with no city or state that is already stored yields all three
            ' messages, in the order city, state, duplicate code.
            Dim blank = _processor.AddZipCode(New ZipCodeEntity With {.Code = "62702"})
            Assert.Equal({"Zip code must have a City.", "Zip code must have a State.", "Code is already in use."}, blank.Select(Function(v) v.Message))
            Assert.All(blank, Sub(v) Assert.Equal(ErrorSeverity.UserError, v.Severity))
            ' Failed validation writes nothing, so the stored code still appears exactly once.
            Assert.Single(_processor.GetZipCodes(), Function(z) z.Code = "62702")
            ' An edit does not clash with its own row.
            Assert.Empty(_processor.ValidateZipCodes(existing, True))

            existing.City = "Capital City"
            ' Saving an entity whose code already exists changes its city in place.
            _processor.SaveZipCode(existing)
            Assert.Equal("Capital City", _processor.GetZipCodeEntity("62702").City)
        End Sub

        <Fact>
        Public Sub ExportProfilesAreCopiedListedAndDeleted()
            Dim source As New ExportProfileEntity With {.Name = "Daily", .Workstation = "WS1", .ClassFilterList = "1,2", .DeptFilterList = "3",
                .ControlState = "x=1", .Password = "pw", .LastExport = New Date(2024, 1, 2)}
            ' The source is inserted straight through the fixture so its ProfileID is set before
            ' the copy.
            _db.Insert(source)

            ' CopyExportProfile returns the new profile id, and the name and workstation of the
            ' copy come from the arguments.
            Dim copyId = _processor.CopyExportProfile(New CopyExportProfileArgs With {.ProfileIdToCopy = source.ProfileID, .NewProfileName = "Daily copy", .WorkstationName = "WS2"})
            Assert.True(_processor.DoesExportProfileExistForWorkstation("Daily copy", "WS2"))
            Assert.False(_processor.DoesExportProfileExistForWorkstation("Daily copy", "WS1"))
            Using context As New DocuProDB(_db.ConnectionString)
                Dim copy = context.ExportProfiles.Find(copyId)
                ' Filter lists, control state and last export date carry over to the copy, but the
                ' password is left Nothing.
                Assert.Equal({"1,2", "3", "x=1"}, {copy.ClassFilterList, copy.DeptFilterList, copy.ControlState})
                Assert.Equal(source.LastExport, copy.LastExport)
                Assert.Null(copy.Password)
            End Using
            ' A source id that matches no profile gives 0 instead of throwing.
            Assert.Equal(0, _processor.CopyExportProfile(New CopyExportProfileArgs With {.ProfileIdToCopy = -5, .NewProfileName = "None"}))

            _processor.UpdateExportProfileLastExportDateTime(copyId, New Date(2025, 6, 7, 8, 9, 10))
            ' The list for WS2 holds only the copy, because the source belongs to WS1.
            Assert.Equal({"Daily copy"}, _processor.GetExportProfileComboBoxItems(New ExportProfileCriteria With {.WorkstationName = "WS2"}).Select(Function(i) i.DisplayText))
            _processor.DeleteExportProfile(copyId)
            Assert.False(_processor.DoesExportProfileExistForWorkstation("Daily copy", "WS2"))
        End Sub

        <Fact>
        Public Sub PlainOptionsAreWrittenAndRead()
            _processor.SetOption(New OptionCriteria("county_name") With {.OptionValue = "Sangamon"})
            ' An option set without a workstation or user is global, so GetGlobalOption reads the
            ' same row.
            Assert.Equal("Sangamon", _processor.GetGlobalOption("county_name"))
            ' A second SetOption on the same key overwrites the value rather than adding another
            ' row.
            _processor.SetOption(New OptionCriteria("county_name") With {.OptionValue = "Cook"})
            Assert.Equal("Cook", _processor.GetOption(New OptionCriteria("county_name")))
            Assert.True(_processor.DoesOptionExist(New OptionCriteria("county_name")))
            ' The global row does not answer a lookup scoped to a workstation, so existence is
            ' checked per scope.
            Assert.False(_processor.DoesOptionExist(New OptionCriteria("county_name") With {.WorkstationName = "WS1"}))
        End Sub

        <Fact>
        Public Sub AConnectionStringMadeHereOpensTheDatabase()
            ' The fixture's server connection string is parsed only to reuse its server, user and
            ' password.
            Dim server As New MySqlConnectionStringBuilder(_db.ServerConnectionString)
            Dim made = _processor.CreateConnectionString(server.Server, _db.DatabaseName, False, server.UserID, server.Password)
            Assert.Contains("Integrated Security=False", made)
            ' A separate processor built on the made string writes an option that the
            ' fixture-based processor then reads, so both reach the same database.
            Call New UtilitiesProcessor(made).SetOption(New OptionCriteria("county_seat") With {.OptionValue = "Springfield"})
            Assert.Equal("Springfield", _processor.GetOption(New OptionCriteria("county_seat")))
        End Sub

        <Fact>
        Public Sub DefaultsAreStoredOnFirstRead()
            ' A missing key read with a string default returns the default and stores it, so the
            ' next read without a default gets it back.
            Assert.Equal("Main St", _processor.GetOption(New OptionCriteria("office_add1") With {.DefaultStringValue = "Main St"}))
            Assert.Equal("Main St", _processor.GetOption(New OptionCriteria("office_add1")))
            ' An integer default is stored as text, "25", which GetNumericOption later parses to
            ' 25.0.
            Assert.Equal("25", _processor.GetOption(New OptionCriteria("max_rge_digits") With {.DefaultIntegerValue = 25}))
            Assert.True(_processor.DoesOptionExist(New OptionCriteria("max_rge_digits")))
            Assert.Equal(25.0, _processor.GetNumericOption("max_rge_digits"))
            ' A stored value that is not numeric reads as 0.0.
            Assert.Equal(0.0, _processor.GetNumericOption("office_add1"))
        End Sub

        <Fact>
        Public Sub BooleanOptions()
            _processor.SetOption(New OptionCriteria("use_trs_prefix") With {.OptionValue = "YES"})
            _processor.SetOption(New OptionCriteria("use_trs_suffix") With {.OptionValue = "no"})
            ' "YES" reads as True, so the comparison ignores case.
            Assert.True(_processor.GetBooleanOption(New OptionCriteria("use_trs_prefix")))
            ' A stored "no" wins over a default of True.
            Assert.False(_processor.GetBooleanOption(New OptionCriteria("use_trs_suffix") With {.DefaultBooleanValue = True}))
            ' A missing key returns its boolean default, but unlike string and integer defaults it
            ' is not stored. The next read with no default therefore gives False.
            Assert.True(_processor.GetBooleanOption(New OptionCriteria("iDoc_dates") With {.DefaultBooleanValue = True}))
            Assert.False(_processor.GetBooleanOption(New OptionCriteria("iDoc_dates")))
        End Sub

        <Fact>
        Public Sub EncryptedOptionIsStoredEncryptedAndReadsBack()
            ' A key named in EncryptedOptions is written encrypted, as the raw row read below
            ' shows.
            _processor.SetOption(New OptionCriteria(EncryptedOptions.smtp_password.ToString()) With {.OptionValue = "hunter2"})
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.NotEqual("hunter2", context.Options.Single(Function(o) o.OptionKey = "smtp_password").OptionValue)
            End Using
            Assert.Equal("hunter2", _processor.GetOption(New OptionCriteria("smtp_password")))
            ' A second read returns the same text, so reading does not disturb the stored value.
            Assert.Equal("hunter2", _processor.GetOption(New OptionCriteria("smtp_password")))
            ' A value stored plain is encrypted on its first read, and reads right after that too.
            Using context As New DocuProDB(_db.ConnectionString)
                context.Options.Single(Function(o) o.OptionKey = "smtp_password").OptionValue = "plain7"
                context.SaveChanges()
            End Using
            Assert.Equal("plain7", _processor.GetOption(New OptionCriteria("smtp_password")))
            Assert.Equal("plain7", _processor.GetOption(New OptionCriteria("smtp_password")))
        End Sub

        <Fact>
        Public Sub DefaultZoomIsKeptPerWorkstationAndViewer()
            ' Zoom is kept per viewer type and workstation, so two types on one workstation hold
            ' separate values.
            _processor.SaveDefaultZoom(DefaultZoomTypes.Bwb, "WS-Z", "150")
            _processor.SaveDefaultZoom(DefaultZoomTypes.Normal, "WS-Z", "100")
            Assert.Equal("150", _processor.GetDefaultZoom(DefaultZoomTypes.Bwb, "WS-Z"))
            Assert.Equal("100", _processor.GetDefaultZoom(DefaultZoomTypes.Normal, "WS-Z"))
            ' A type with nothing saved gives "", and so does a value outside the enum.
            Assert.Equal("", _processor.GetDefaultZoom(DefaultZoomTypes.Color, "WS-Z"))
            Assert.Equal("", _processor.GetDefaultZoom(CType(7, DefaultZoomTypes), "WS-Z"))
        End Sub

        <Fact>
        Public Sub FormPositionsAreResetForWorkstationAndUser()
            ' Setting this position to 900 beforehand shows that the reset overwrites existing
            ' values, not only missing ones.
            _processor.SetOption(New OptionCriteria("main_window_location_x") With {.WorkstationName = "WS-R", .OptionValue = "900"})
            _processor.ResetFormPositions(77, "WS-R")
            ' After the reset, positions read "50" both for this workstation's keys and for the
            ' user's keys, including keys never set before.
            Assert.Equal("50", _processor.GetOption(New OptionCriteria("main_window_location_x") With {.WorkstationName = "WS-R"}))
            Assert.Equal("50", _processor.GetOption(New OptionCriteria("image_viewer_location_y") With {.WorkstationName = "WS-R"}))
            Assert.Equal("50", _processor.GetOption(New OptionCriteria("instrument_grid_location_y") With {.UserId = 77}))
        End Sub

        <Fact>
        Public Sub UnlicensedModulesAreNotLicensed()
            ' With no licence for ER in the test database, the module reads as unlicensed.
            Assert.False(_processor.IsLicensedFor("ER", "server1", "docupro"))
        End Sub

        <Fact>
        Public Sub MenuItemsFollowOfficeStateLicenceAndUserRights()
            ' User 9301 gets role 9, which holds only the "receipts" key. The instrument name is
            ' in capitals so its formatting in menu text can be checked.
            _db.Insert(New UserRoleEntity With {.UserId = 9301, .RoleId = 9}, New RolePermissionEntity With {.RoleId = 9, .SecurityKey = "receipts"},
                New InstrumentEntity With {.Name = "PAY ORDER", .Code = "PO"})
            _processor.SetOption(New OptionCriteria("office_state") With {.OptionValue = "IL"})
            _processor.SetOption(New OptionCriteria("clerk_name") With {.OptionValue = "Jane Roe"})
            ' The generated instrument id is read back so that pay_order_inst can refer to it.
            Dim instrumentId = New DocuProDB(_db.ConnectionString).Instruments.Single(Function(i) i.Code = "PO").InstrumentId
            _processor.SetOption(New OptionCriteria("pay_order_inst") With {.OptionValue = instrumentId.ToString()})
            _db.Insert(
                New MenuItemEntity With {.MenuItemID = 1001, .MenuItemTypeID = 1, .DisplayText = "Search"},
                New MenuItemEntity With {.MenuItemID = 1002, .MenuItemTypeID = 1, .DisplayText = "Kentucky form", .OfficeState = "KY"},
                New MenuItemEntity With {.MenuItemID = 1003, .MenuItemTypeID = 2, .DisplayText = "eRecording", .ModuleKey = "ER"},
                New MenuItemEntity With {.MenuItemID = 1004, .MenuItemTypeID = 1, .DisplayText = "Receipts", .SecurityKey = "receipts"},
                New MenuItemEntity With {.MenuItemID = 1005, .MenuItemTypeID = 1, .DisplayText = "Audit", .SecurityKey = "audit"},
                New MenuItemEntity With {.MenuItemID = 1006, .MenuItemTypeID = 3, .DisplayText = "Clerk", .LookupDisplayText = "Clerk {clerk_name}"},
                New MenuItemEntity With {.MenuItemID = 1007, .MenuItemTypeID = 3, .DisplayText = "Pay order", .LookupDisplayText = "New {pay_order_inst}"},
                New MenuItemEntity With {.MenuItemID = 1008, .MenuItemTypeID = 3, .DisplayText = "Seat", .LookupDisplayText = "{county_seat} office"})

            Dim shortcuts = _processor.GetAvailableMenuItemsText(9301, "server1", "docupro")
            ' Worked: Search passes, the KY item is dropped because office_state is IL, eRecording
            ' needs the unlicensed ER module, and Audit needs a key the role lacks. {clerk_name}
            ' is filled from its option, and {pay_order_inst} becomes the instrument name in title
            ' case. The county_seat item shows its plain DisplayText.
            Assert.Equal({"Search", "Receipts", "Clerk Jane Roe", "New Pay Order", "Seat"}, shortcuts.Select(Function(s) s.DisplayText))
            ' The last item, inserted with type id 3, comes back typed Utility.
            Assert.Equal(MenuItemTypes.Utility, shortcuts.Last().MenuItemTypeID)
            ' Lookup by description finds eRecording, inserted with type id 2, even though it is
            ' hidden from the menu list.
            Assert.Equal(MenuItemTypes.Report, _processor.GetMenuItemTypeFromDescription("eRecording"))
        End Sub

        <Fact>
        Public Sub MigrationsOnAFreshAndOnAMigratedDatabase()
            ' Migrations create and drop tables, so they run on a separate database named with a
            ' suffix, away from the shared one.
            Dim name = _db.DatabaseName & "_m"
            Dim processor As New UtilitiesProcessor(_db.CreateEmptyDatabase(name))
            Try
                ' A fresh empty database has both migrations pending, listed in order with their
                ' descriptions.
                Assert.Equal(2, processor.GetPendingMigrationsCount())
                Assert.Equal({"Creates the DocuPro database tables.", "Adds the record sync queue."}, processor.GetPendingDBUpdatesList().Select(Function(u) u.Description))
                Assert.False(processor.DoesDatabaseHaveRecordSyncQueueTables())

                ' After migrating, nothing is pending, both count as run, and the sync queue
                ' tables exist.
                processor.PerformDatabaseMigrations()
                Assert.Equal(0, processor.GetPendingMigrationsCount())
                Assert.Empty(processor.GetPendingDBUpdatesList())
                Assert.Equal(2, processor.GetNumberOfMigrationsRan())
                Assert.True(processor.DoesDatabaseHaveRecordSyncQueueTables())

                ' Migrating down to the initial migration undoes the second one, so one is pending
                ' again and the sync queue tables are gone.
                processor.UpdateDatabase("201701010000000_Initial")
                Assert.Equal(1, processor.GetPendingMigrationsCount())
                Assert.False(processor.DoesDatabaseHaveRecordSyncQueueTables())
            Finally
                ' The extra database is dropped even when an assertion fails.
                _db.Execute($"DROP DATABASE `{name}`")
            End Try
        End Sub

        <Fact>
        Public Sub BackupWritesTheTablesAndRowsToAFile()
            ' The apostrophe in the name shows how quotes inside values are escaped in the dump.
            _db.Insert(New StateEntity With {.Abbreviation = "WI", .Name = "Wisconsin's"})
            ' A fresh folder ensures that the file the backup writes is the only one there.
            Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            Try
                ' The file name is expected to begin with the database name and the given version
                ' text, each followed by an underscore.
                _processor.BackupDatabase(folder, _db.DatabaseName, "2019.2")
                Dim file = Directory.GetFiles(folder).Single()
                Assert.StartsWith(_db.DatabaseName & "_2019.2_", Path.GetFileName(file))
                Dim text = IO.File.ReadAllText(file)
                ' The table name may be quoted with backticks or double quotes.
                Assert.Matches("CREATE TABLE [`""]States[`""]", text)
                ' Values are written as quoted literals separated by a comma and a space, with the
                ' apostrophe escaped by a backslash.
                Assert.Contains("'WI', 'Wisconsin\'s'", text)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub AuditTriggerRecordsOptionChangesWhileTheOptionIsOn()
            _processor.SetOption(New OptionCriteria("office_city") With {.OptionValue = "Springfield"})
            _processor.SetOption(New OptionCriteria("audit_trigger_options") With {.OptionValue = "Yes"})
            ' SetAuditingTriggers reads audit_trigger_options when called, so it must run after
            ' the option changes. The change to Chicago happens while the triggers are on.
            _processor.SetAuditingTriggers()
            _processor.SetOption(New OptionCriteria("office_city") With {.OptionValue = "Chicago"})
            _processor.SetOption(New OptionCriteria("audit_trigger_options") With {.OptionValue = "No"})
            ' Turning the option off and applying again stops the recording, so the change to
            ' Peoria leaves no audit row.
            _processor.SetAuditingTriggers()
            _processor.SetOption(New OptionCriteria("office_city") With {.OptionValue = "Peoria"})

            Using context As New DocuProDB(_db.ConnectionString)
                Dim changes = context.AuditRecords.Where(Function(a) a.TableName = "Options" AndAlso a.FieldName = "OptionValue").Select(Function(a) a.NewValue).ToList()
                Assert.Contains("Chicago", changes)
                Assert.DoesNotContain("Peoria", changes)
            End Using
        End Sub

        <Fact>
        Public Sub ServerFactsComeFromTheServer()
            ' The server clock may differ from the local one by up to five minutes either way.
            Assert.InRange(_processor.GetServerDateAndTime(), Date.Now.AddMinutes(-5), Date.Now.AddMinutes(5))
            ' The rebuild is only expected to finish without throwing.
            _processor.RebuildDatabaseIndexes()

            ' Two updates for one county leave a single ServerInfo row holding the later server
            ' name. The version text comes from the server itself, which here is MariaDB.
            _processor.UpdateDocuProServerInfo(New DPServerInfoArgs With {.CountyID = "17167", .ServerName = "db1"})
            _processor.UpdateDocuProServerInfo(New DPServerInfoArgs With {.CountyID = "17167", .ServerName = "db2"})
            Using context As New DocuProDB(_db.ConnectionString)
                Dim info = context.ServerInfo.Single()
                Assert.Equal("db2", info.ServerName)
                Assert.Contains("MariaDB", info.SQLServerVersion)
            End Using
        End Sub

        <Fact>
        Public Sub WorkstationDetailsAreRecordedOncePerUserAndMachine()
            ' Two runs on one machine keep a single row, which holds the later version.
            _processor.UpdateWorkstationDetails("2019.2.6")
            _processor.UpdateWorkstationDetails("2019.2.7")
            Assert.Contains(Environment.MachineName, _processor.GetWorkstationNames())
            Using context As New DocuProDB(_db.ConnectionString)
                Dim details = context.WorkstationDetails.Single(Function(w) w.WorkstationName = Environment.MachineName)
                Assert.Equal("2019.2.7", details.DocuProVersion)
                ' lscpu runs under the C locale so the "Model name:" label is in English. This
                ' ties the test to a host with env and lscpu on the path.
                Dim lscpu = Process.Start(New ProcessStartInfo("env", "LC_ALL=C lscpu") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                ' Substring(11) skips the 11-character "Model name:" label, and the trimmed model
                ' must appear within the stored CPU text.
                Assert.Contains(lscpu.StandardOutput.ReadToEnd().Split(CChar(vbLf)).Select(Function(l) l.Trim()).First(Function(l) l.StartsWith("Model name:")).Substring(11).Trim(), details.CPU)
                ' Internet state is stored as the text "True", and memory as a number followed by
                ' " MB".
                Assert.Equal("True", details.IsInternetConnected)
                Assert.EndsWith(" MB", details.Memory)
            End Using
        End Sub

        <Fact>
        Public Sub LookupLists()
            _db.Insert(New DocumentClassEntity With {.Name = "Deeds"}, New FeeInputEntity With {.Code = "PG", .Name = "Pages", .MaxLength = 3},
                New StateEntity With {.Abbreviation = "IL", .Name = "Illinois"}, New UserEntity With {.UserName = "system"},
                New RegistrarEntity With {.Name = "A. Smith", .StartDate = New Date(2010, 1, 1), .EndDate = New Date(2016, 12, 31)},
                New RegistrarEntity With {.Name = "B. Jones", .StartDate = New Date(2017, 1, 1)})

            Assert.Contains("Deeds", _processor.GetClassComboBoxItems().Select(Function(i) i.DisplayText))
            Assert.Contains(_processor.GetFeeInputLengths(), Function(f) f.StringValue = "PG" AndAlso f.IntegerValue = 3)
            Dim states = _processor.GetStatesForSelection(True)
            ' With True, the state list starts with a blank entry of value 0, and the abbreviation
            ' list starts with a blank abbreviation.
            Assert.Equal(0, states(0).Value)
            Assert.Contains("Illinois", states.Select(Function(s) s.DisplayText))
            Assert.Equal("", _processor.GetStatesForSelection_AbbreviationAndName(True)(0).Abbreviation)
            Assert.Equal("Illinois", _processor.GetStateEntity(New StateCriteria With {.Abbreviation = "IL"}).Name)
            ' The inserted "system" user makes GetSystemUserId return a positive id.
            Assert.True(_processor.GetSystemUserId() > 0)
            ' Worked: a date within the first registrar's start and end picks that registrar,
            ' Nothing picks the open-ended second one, and a date before every start gives "".
            Assert.Equal("A. Smith", _processor.GetRegistrarOnDate(New Date(2012, 5, 5)))
            Assert.Equal("B. Jones", _processor.GetRegistrarOnDate(Nothing))
            Assert.Equal("", _processor.GetRegistrarOnDate(New Date(2001, 1, 1)))
        End Sub
    End Class
End Namespace
