Imports System.IO
Imports System.Xml.Serialization
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities.DocuproAuditing
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports Ionic.Zip

Namespace Processors.Tests
    ''' <summary>
    ''' Each test audits a database of its own (an AuditRecords table like the fixture's), reached by name
    ''' through the fixture's connection string.
    ''' </summary>
    <Collection("Database")>
    Public Class AuditingProcessorTests
        Implements IDisposable

        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As AuditingProcessor
        Private ReadOnly _audited As String
        ''' <summary>
        ''' A fresh temporary folder for each test's archives; Dispose removes it with its contents.
        ''' </summary>
        Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

        Public Sub New(db As DatabaseFixture)
            _db = db
            ' The processor connects through the fixture's database; the audited database is named
            ' in each call or criteria, not in this connection string.
            _processor = New AuditingProcessor(db.ConnectionString)
            ' A random six-character suffix keeps each test's audited database apart from the
            ' fixture's database and from other runs.
            _audited = db.DatabaseName & "_" & Guid.NewGuid().ToString("N").Substring(0, 6)
            db.Execute($"CREATE DATABASE `{_audited}`")
            ' CREATE TABLE ... LIKE copies the fixture table's columns and indexes but none of its
            ' rows, so each test starts with an empty AuditRecords.
            db.Execute($"CREATE TABLE `{_audited}`.AuditRecords LIKE `{db.DatabaseName}`.AuditRecords")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Dispose runs after each test, pass or fail, so the extra database and folder never
            ' outlive it.
            _db.Execute($"DROP DATABASE `{_audited}`")
            If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
        End Sub

        ''' <summary>
        ''' Records keyed 1..6: key 4 belongs to another database, key 6 is after the 10th of January.
        ''' </summary>
        Private Function _Records() As List(Of AuditRecordEntity)
            ' TypeId 1, 2 and 3 act as insert, update and delete: the include-flag queries below
            ' drop key 1, keys 2 and 5, and key 3 respectively.
            Return New List(Of AuditRecordEntity) From {
                _Record("1", "Options", "Ann", "OptionValue", "Yes", 1),
                _Record("2", "Users", "Bob", "UserName", " ", 2),
                _Record("3", "Options", "Bob", "OptionValue", "yes", 3),
                _Record("4", "Options", "Cy", "Comment", "Yes", 2, "other"),
                _Record("5", "Users", "Eve", "UserName", "Ann", 2, day:=10),
                _Record("6", "Options", "Dee", "OptionValue", "No", 2, day:=20)}
        End Function

        Private Function _Record(key As String, table As String, user As String, field As String, value As String, typeId As Integer,
                                 Optional database As String = Nothing, Optional day As Integer = 1) As AuditRecordEntity
            ' UpdateDate falls at midnight, so key 5 (10 January) lands exactly on the stop date
            ' used by the archive and query tests.
            Return New AuditRecordEntity With {.IdentifyingField = key, .TableName = table, .UserName = user, .FieldName = field, .NewValue = value,
                .TypeId = typeId, .DatabaseName = If(database, _audited), .UpdateDate = New Date(2020, 1, day)}
        End Function

        Private Function _AuditedDb() As DocuProDB
            ' Unlike _processor, this context connects straight to the audited database.
            Return New DocuProDB($"{_db.ServerConnectionString};Database={_audited}")
        End Function

        Private Sub _InsertRecords()
            Using context = _AuditedDb()
                context.AuditRecords.AddRange(_Records())
                context.SaveChanges()
            End Using
        End Sub

        Private Function _RemainingKeys() As String
            Using context = _AuditedDb()
                Return String.Join(",", context.AuditRecords.OrderBy(Function(a) a.IdentifyingField).Select(Function(a) a.IdentifyingField))
            End Using
        End Function

        Private Shared Function _ReadArchive(fileName As String, entryName As String) As AuditingResponse
            ' Single requires the archive to hold exactly one entry; the name check then pins down
            ' that entry's name.
            Using zip = ZipFile.Read(fileName), stream = zip.Single().OpenReader()
                Assert.Equal(entryName, zip.Single().FileName)
                Return CType(New XmlSerializer(GetType(AuditingResponse)).Deserialize(stream), AuditingResponse)
            End Using
        End Function

        ''' <summary>
        ''' The keys of the records found in the archive, or in the database when there is none.
        ''' </summary>
        Private Function _Query(archive As AuditingResponse, setup As Action(Of AuditResultsCriteria)) As String
            ' These defaults alone give keys 1,2,3,5, since key 4 is in another database and key 6
            ' is past EndDate; each setup then changes one filter.
            Dim criteria As New AuditResultsCriteria With {.DatabaseName = _audited, .EndDate = New Date(2020, 1, 10),
                .IncludeInserts = True, .IncludeUpdates = True, .IncludeDeletes = True}
            setup(criteria)
            Dim records = If(archive Is Nothing, _processor.GetAuditRecordsFromDatabase(criteria), _processor.GetAuditRecordsFromArchive(archive, criteria))
            Return String.Join(",", records.Select(Function(a) a.IdentifyingField))
        End Function

        <Fact>
        Public Sub ArchiveZipsTheDatabasesRecordsUpToTheStopDateThenDeletesThem()
            _InsertRecords()
            ' The file name joins the first argument with the stop date written as yyyyMMdd.
            _processor.ArchiveRecords("20191201", New Date(2020, 1, 10), _folder, _audited)

            Dim archive = _ReadArchive(Path.Combine(_folder, "DPAuditingArchive_20191201_20200110.zip"), "DPAuditingArchive_20191201_20200110.xml")
            ' Key 5, dated exactly 10 January, is archived, so the stop date is inclusive.
            Assert.Equal({"1", "2", "3", "5"}, archive.AuditRecords.Select(Function(a) a.IdentifyingField).OrderBy(Function(k) k))
            Assert.Equal(New Date(2020, 1, 10), archive.AuditRecords.Single(Function(a) a.IdentifyingField = "5").UpdateDate)
            Assert.Equal({"DPAuditingArchive_20191201_20200110.zip"}, Directory.GetFiles(_folder).Select(Function(f) Path.GetFileName(f)))
            ' Key 4 sits in this same table but is kept, so archiving selects by the DatabaseName
            ' column and not by the table it reads.
            Assert.Equal("4,6", _RemainingKeys())
        End Sub

        <Fact>
        Public Sub ArchivesTakeTheFirstFreeNameAndRecordsStayUntilTheZipIsSaved()
            _InsertRecords()
            Dim baseName = Path.Combine(_folder, "DPAuditingArchive_X_20200102")
            Directory.CreateDirectory(baseName & "(1).zip")
            File.WriteAllText(baseName & ".zip", "older archive")
            File.WriteAllText(baseName & ".xml", "leftover")

            ' The first free name is a folder, so saving the zip fails: nothing is deleted.
            Assert.ThrowsAny(Of Exception)(Sub() _processor.ArchiveRecords("X", New Date(2020, 1, 2), _folder, _audited))
            ' All six keys remain after the failed save, so records are deleted only after the zip
            ' is written.
            Assert.Equal("1,2,3,4,5,6", _RemainingKeys())

            Directory.Delete(baseName & "(1).zip")
            _processor.ArchiveRecords("X", New Date(2020, 1, 2), _folder, _audited)
            ' This second run finds nothing left on or before 2 January and still writes a zip,
            ' one with an empty record list.
            _processor.ArchiveRecords("X", New Date(2020, 1, 2), _folder, _audited)
            Assert.Equal("older archive", File.ReadAllText(baseName & ".zip"))
            ' The first run put keys 1, 2 and 3 into (1).zip (key 4 belongs to another database)
            ' and left the existing plain .zip alone.
            Assert.Equal(3, _ReadArchive(baseName & "(1).zip", "DPAuditingArchive_X_20200102.xml").AuditRecords.Count)
            Assert.Empty(_ReadArchive(baseName & "(2).zip", "DPAuditingArchive_X_20200102.xml").AuditRecords)
            ' The leftover XML with the archive's base name is gone after archiving.
            Assert.False(File.Exists(baseName & ".xml"))
            Assert.Equal("4,5,6", _RemainingKeys())
        End Sub

        <Fact>
        Public Sub RecordsAreQueriedFromTheDatabaseWithTheFilters()
            _InsertRecords()
            Dim query = Function(setup As Action(Of AuditResultsCriteria)) _Query(Nothing, setup)
            Assert.Equal("1,2,3,5", query(Sub(c) c.IncludeInserts = True))
            ' Table, user and field names match whatever their case, so OPTIONS finds Options.
            Assert.Equal("1,3", query(Sub(c) c.TableName = "OPTIONS"))
            Assert.Equal("1,3", query(Sub(c) c.FieldValue = "yes"))
            Assert.Equal("2,3", query(Sub(c) c.UserName = "bob"))
            Assert.Equal("2,5", query(Sub(c) c.FieldName = "username"))
            Assert.Equal("3", query(Sub(c) c.IdentifyingFieldValue = "3"))
            Assert.Equal("1,2,5", query(Sub(c) c.IncludeDeletes = False))

            ' This processor's connection string names the audited database; the range spans all
            ' six rows, whatever key 4's database or key 6's date.
            Dim range = New AuditingProcessor($"{_db.ServerConnectionString};Database={_audited}").GetAuditRecordRangeFromDatabase()
            Assert.Equal(New Date(2020, 1, 1), range.EarliestDate.Value)
            Assert.Equal(New Date(2020, 1, 20), range.LatestDate.Value)
        End Sub

        <Fact>
        Public Sub ArchiveQueryAppliesEachFilterAndTheIncludeFlags()
            Dim archive As New AuditingResponse With {.AuditRecords = _Records()}
            Dim query = Function(setup As Action(Of AuditResultsCriteria)) _Query(archive, setup)
            Assert.Equal("1,2,3,5", query(Sub(c) c.IncludeInserts = True))
            ' The database name is compared case-sensitively against the archive: the upper-cased
            ' name matches nothing, while OPTIONS and YES below still match.
            Assert.Equal("", query(Sub(c) c.DatabaseName = _audited.ToUpper()))
            Assert.Equal("1,3", query(Sub(c) c.TableName = "OPTIONS"))
            Assert.Equal("2,3", query(Sub(c) c.UserName = "bob"))
            Assert.Equal("2,5", query(Sub(c) c.FieldName = "username"))
            Assert.Equal("1,3", query(Sub(c) c.FieldValue = "YES"))
            Assert.Equal("3", query(Sub(c) c.IdentifyingFieldValue = "3"))
            Assert.Equal("2,3,5", query(Sub(c) c.IncludeInserts = False))
            Assert.Equal("1,3", query(Sub(c) c.IncludeUpdates = False))
            Assert.Equal("1,2,5", query(Sub(c) c.IncludeDeletes = False))
            ' With every include flag off, no record passes.
            Assert.Equal("", query(Sub(c)
                                       c.IncludeInserts = False
                                       c.IncludeUpdates = False
                                       c.IncludeDeletes = False
                                   End Sub))
        End Sub

        <Fact>
        Public Sub DropDownListsComeFromTheArchiveOrTheDatabase()
            _InsertRecords()
            Dim archive As New AuditingResponse With {.AuditRecords = _Records()}
            ' The lambda captures the variable archive, so setting that variable to Nothing
            ' further down changes what later calls pass.
            Dim list = Function(type As AuditListTypes, fromArchive As Boolean, blank As Boolean)
                           Return _processor.GetDropdownListing(New AuditListingCriteria With {.ListType = type, .ShouldPullFromArchive = fromArchive,
                               .SourceArchive = archive, .Database = _audited, .IncludeInitialBlankItem = blank}).Select(Function(i) i.Value)
                       End Function
            Assert.Equal({_audited, "other"}, list(AuditListTypes.DATABASE, True, False))
            ' Values come out distinct and sorted; key 4's Comment field is missing because only
            ' the chosen database is listed.
            Assert.Equal({"OptionValue", "UserName"}, list(AuditListTypes.FIELD, True, False))
            Assert.Equal({"Options", "Users"}, list(AuditListTypes.TABLE, True, False))
            ' IncludeInitialBlankItem puts an empty value first; Dee (key 6, 20 January) is
            ' listed, so no date limit applies to listings.
            Assert.Equal({"", "Ann", "Bob", "Dee", "Eve"}, list(AuditListTypes.USER, True, True))
            ' An undefined list type gives an empty listing instead of an error.
            Assert.Empty(list(CType(9, AuditListTypes), True, False))

            ' The server may hold other databases, so only membership is checked here.
            Assert.Contains(_audited, list(AuditListTypes.DATABASE, False, False))
            Assert.Equal({"OptionValue", "UserName"}, list(AuditListTypes.FIELD, False, False))
            Assert.Equal({"", "Options", "Users"}, list(AuditListTypes.TABLE, False, True))
            Assert.Equal({"Ann", "Bob", "Dee", "Eve"}, list(AuditListTypes.USER, False, False))

            archive = Nothing
            ' With the archive gone, the archive listing holds just the blank item.
            Assert.Equal({""}, list(AuditListTypes.TABLE, True, True))
        End Sub
    End Class
End Namespace
