Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' Shares the "Database" collection, so these tests run one at a time against the same
    ''' database. Names carry a "Legals" prefix and ids sit in the 60000 range, and the test that
    ''' needs an empty TRS table clears it first.
    ''' </summary>
    <Collection("Database")>
    Public Class LegalsProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As LegalsProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New LegalsProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Prefixes each message with its severity, so assertions check Error or Warning as well as
        ''' the text.
        ''' </summary>
        Private Shared Function _Messages(items As IEnumerable(Of DocuProCommon.Core.ValidationItem)) As String()
            Return items.Select(Function(v) $"{v.Severity}: {v.Message}").ToArray()
        End Function

        ''' <summary>
        ''' Reads the event log directly for one title and user, ordered by ItemId so document ids
        ''' compare in a fixed order. ToList runs the query before the interpolated strings are
        ''' built in memory.
        ''' </summary>
        Private Function _Events(title As String, userId As Integer) As String()
            Using context As New DocuProDB(_db.ConnectionString)
                Return context.EventLogs.Where(Function(e) e.Title = title AndAlso e.UserId = userId).OrderBy(Function(e) e.ItemId).ToList().
                    Select(Function(e) $"{e.ItemType}/{e.ItemId} {e.Workstation}: {e.Details}").ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Dumps the whole TownshipRangeSections table in id order as "id:TownshipDirection
        ''' RangeDirection Section", e.g. "3:12N 5W 7".
        ''' </summary>
        Private Function _TRSRows() As String()
            Using context As New DocuProDB(_db.ConnectionString)
                Return context.Set(Of TownshipRangeSectionEntity)().OrderBy(Function(t) t.TownshipRangeSectionID).ToList().
                    Select(Function(t) $"{t.TownshipRangeSectionID}:{t.Township}{t.TownshipDirection} {t.Range}{t.RangeDirection} {t.Section}").ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Saves a new city as user 60001 from workstation "WS" and asserts that no message comes
        ''' back. Callers then read the CityId the save set on the item.
        ''' </summary>
        Private Function _City(name As String) As CityEditItem
            Dim city As New CityEditItem With {.Name = name}
            Assert.Empty(_processor.SaveCity(city, False, 60001, "WS"))
            Return city
        End Function

        ''' <summary>
        ''' cityId is nullable, so subdivisions can be saved without a city. Any message fails the
        ''' assertion here, so a clash stops the test at once.
        ''' </summary>
        Private Function _Subdivision(cityId As Integer?, name As String, Optional code As String = Nothing) As SubdivisionEditItem
            Dim subdivision As New SubdivisionEditItem With {.CityId = cityId, .Name = name, .Code = code}
            Assert.Empty(_processor.SaveSubdivision(subdivision, False))
            Return subdivision
        End Function

        <Fact>
        Public Sub TRSLookupIsBuiltFromTheConvertedLegals()
            ' This row is missing from the result below, so CreateTRSLookupFromData clears the
            ' table before filling it.
            _db.Insert(New TownshipRangeSectionEntity With {.Township = "99", .Range = "99", .Section = "1"})
            ' Prefix letters and leading zeros are dropped and spaces trimmed. So T012N, R05W, 07
            ' becomes township 12 N, range 5 W, section 7; 037 becomes 37, beyond 36; and " T10N "
            ' is trimmed to give the 10N 1W 1 row.
            For Each row In {({"T012N", "R05W", "07"}), ({"T12S", "R5E", "7"}), ({"T9N", "R10W", "36"}), ({"T10N", "R1W", "037"}),
                             ({"T10N", "R1W", "0"}), ({"T10N", "R1W", "A"}), ({"T10N", "R1W", Nothing}), ({" T10N ", "R1W", "1"}),
                             ({"T10", "R2", "2"}), ({"TN", "R1W", "3"})}
                _db.Insert(New LegalsConversionEntity With {.LegalTownship = row(0), .LegalRange = row(1), .LegalSection = row(2)})
            Next
            _processor.CreateTRSLookupFromData()
            ' Sections 37, 0, A and blank are dropped, a township without digits is not valid, 12/5/7 keeps the first
            ' directions seen, and the rows go in by string order (10 before 9) from id 1.
            Assert.Equal({"1:10N 1W 1", "2:10 2 2", "3:12N 5W 7", "4:9N 10W 36"}, _TRSRows())
        End Sub

        <Fact>
        Public Sub CitiesAreValidatedSavedListedAndRenamesLogged()
            ' A name of one space counts as missing and is reported as an error.
            Assert.Equal({"Error: City name is required."}, _Messages(_processor.SaveCity(New CityEditItem With {.Name = " "}, False, 60001, "WS")))
            Dim city = _City("Legals Springfield")
            Assert.True(city.CityId > 0)
            ' The duplicate check ignores case.
            Assert.Equal({"Error: City name already exists."}, _Messages(_processor.SaveCity(New CityEditItem With {.Name = "legals springfield"}, False, 60001, "WS")))
            Dim subdivision = _Subdivision(city.CityId, "Legals Evergreen")
            ' Document 60010 has two legals in this city and 60011 has one; the log below gets one
            ' entry per document.
            _db.Insert(New LegalEntity With {.DocumentId = 60011, .CityId = city.CityId}, New LegalEntity With {.DocumentId = 60010, .CityId = city.CityId},
                       New LegalEntity With {.DocumentId = 60010, .CityId = city.CityId})

            Dim item = _processor.GetCityGridItems().Single(Function(c) c.CityId = city.CityId)
            Assert.Equal({"Legals Evergreen"}, item.Subdivisions.Select(Function(s) s.Name))
            Assert.Equal({"Legals Evergreen"}, _processor.GetCityEntities(True).Single(Function(c) c.CityId = city.CityId).Subdivisions.Select(Function(s) s.Name))
            ' False skips loading subdivisions.
            Assert.Empty(_processor.GetCityEntities(False).Single(Function(c) c.CityId = city.CityId).Subdivisions)

            item.Name = "Legals Shelbyville"
            ' Without confirmation the rename returns only a warning and is not stored, as the
            ' next lookup by the old name shows.
            Assert.Equal({"Warning: Changes to this city name will be reflected on all documents that reference it."}, _Messages(_processor.SaveCity(item, False, 60002, "WS-L")))
            Assert.Equal(city.CityId, _processor.GetCityId("Legals Springfield"))
            ' With True the rename is saved. The user id and workstation passed here end up in the
            ' log entries.
            Assert.Empty(_processor.SaveCity(item, True, 60002, "WS-L"))
            Assert.Equal(city.CityId, _processor.GetCityId("Legals Shelbyville"))
            ' GetCityId returns 0 for a name with no city.
            Assert.Equal(0, _processor.GetCityId("Legals Springfield"))
            Dim details = "WS-L: City name changed from Legals Springfield to Legals Shelbyville."
            ' Entries are ordered by document id, and 60010 appears once despite its two legals.
            Assert.Equal({$"{EventItemTypes.Document:D}/60010 {details}", $"{EventItemTypes.Document:D}/60011 {details}"}, _Events("City Change", 60002))
        End Sub

        <Fact>
        Public Sub CityDeleteIsBlockedWhileDocumentsOrSubdivisionsUseIt()
            Dim busy = _City("Legals Busytown")
            Dim idle = _City("Legals Idletown")
            _Subdivision(busy.CityId, "Legals Busy Acres")
            _db.Insert(New LegalEntity With {.DocumentId = 60020, .CityId = busy.CityId})
            Dim busyItem = _processor.GetCityGridItems().Single(Function(c) c.CityId = busy.CityId)
            ' Both blocking reasons come back in one call, documents first.
            Assert.Equal({"Error: This city is referenced by existing documents and cannot be deleted.",
                          "Error: This city contains subdivisions.  Please remove them before deleting this city."}, _Messages(_processor.DeleteCity(busyItem)))
            Assert.Equal(busy.CityId, _processor.GetCityId("Legals Busytown"))
            Assert.Empty(_processor.DeleteCity(idle))
            Assert.Equal(0, _processor.GetCityId("Legals Idletown"))
        End Sub

        <Fact>
        Public Sub SubdivisionsAreValidatedWithinTheirCitySavedAndListed()
            Dim north = _City("Legals North")
            Dim south = _City("Legals South")
            Assert.Equal({"Error: Subdivision name is required."}, _Messages(_processor.SaveSubdivision(New SubdivisionEditItem With {.CityId = north.CityId}, False)))
            Dim oak = _Subdivision(north.CityId, "Oak Park", "OP")
            ' The same name and code are allowed in a different city.
            _Subdivision(south.CityId, "Oak Park", "OP")
            ' Empty and blank codes are saved without clashing; Pine's blank code reads back as ""
            ' in the grid.
            _Subdivision(north.CityId, "Elm", "")
            _Subdivision(north.CityId, "Pine", " ")
            ' Name and code clashes are both reported, and both checks ignore case within the
            ' city.
            Assert.Equal({"Error: Subdivision name already exists.", "Error: Subdivision code already exists."},
                         _Messages(_processor.SaveSubdivision(New SubdivisionEditItem With {.CityId = north.CityId, .Name = "oak park", .Code = "op"}, False)))

            Dim item = _processor.GetSubdivisionGridItems(north.CityId).Single(Function(s) s.SubdivisionID = oak.SubdivisionID)
            item.Name = "Oak Grove"
            item.Notes = "Platted 1901" & vbCrLf & "Replatted 1950"
            ' Same warning-then-confirm pattern as city renames.
            Assert.Equal({"Warning: Changes to this subdivision name will be reflected on all documents that reference it."}, _Messages(_processor.SaveSubdivision(item, False)))
            Assert.Empty(_processor.SaveSubdivision(item, True))
            Assert.Equal(oak.SubdivisionID, _processor.GetSubdivisionId("Oak Grove"))

            Dim jurisdiction As New JurisdictionEntity With {.Code = "J-60"}
            ' Two units and one alias give the "2/1" counts below.
            _db.Insert(jurisdiction, New SubdivisionUnitEntity With {.SubdivisionID = oak.SubdivisionID}, New SubdivisionUnitEntity With {.SubdivisionID = oak.SubdivisionID},
                       New SubdivisionAliasEntity With {.SubdivisionID = oak.SubdivisionID})
            item.JurisdictionId = jurisdiction.JurisdictionId
            ' Resaving stores the jurisdiction link, which is read back as its code.
            _processor.SaveSubdivision(item, True)
            Dim grid = _processor.GetSubdivisionGridItems(north.CityId)
            ' Grid rows come in name order.
            Assert.Equal({"Elm", "Oak Grove", "Pine"}, grid.Select(Function(s) s.Name))
            Dim row = grid(1)
            ' OriginalName reflects the saved name, Township is blank without a TRS, and the notes
            ' are cut at their first line break.
            Assert.Equal({"Oak Grove", "OP", "", "Platted 1901...", "2/1", "J-60"},
                         {row.OriginalName, row.Code, row.Township, row.NotesTruncated, $"{row.UnitsCount}/{row.AliasCount}", row.JurisdictionCode})
            Assert.Equal("", grid(2).Code)

            _db.Insert(New LegalEntity With {.DocumentId = 60031, .SubdivisionId = oak.SubdivisionID}, New LegalEntity With {.DocumentId = 60030, .SubdivisionId = oak.SubdivisionID})
            ' Logging is a separate call from SaveSubdivision and writes one entry per document
            ' that references the subdivision.
            _processor.LogSubdivisionNameChange(New SubdivisionNameChangeArgs With {.SubdivisionID = oak.SubdivisionID, .OriginalName = "Oak Park", .NewName = "Oak Grove", .UserId = 60003, .WorkstationName = "WS-S"})
            Dim details = "WS-S: Subdivision name changed from Oak Park to Oak Grove."
            Assert.Equal({$"{EventItemTypes.Document:D}/60030 {details}", $"{EventItemTypes.Document:D}/60031 {details}"}, _Events("Subdivision Change", 60003))
        End Sub

        <Fact>
        Public Sub SubdivisionDeleteIsBlockedWhileDocumentsUseIt()
            Dim used = _Subdivision(Nothing, "Legals Used Heights")
            Dim unused = _Subdivision(Nothing, "Legals Unused Heights")
            _db.Insert(New LegalEntity With {.DocumentId = 60040, .SubdivisionId = used.SubdivisionID})
            Assert.Equal({"Error: This subdivision is referenced by existing documents and cannot be deleted."}, _Messages(_processor.DeleteSubdivision(used.SubdivisionID)))
            Assert.Equal(used.SubdivisionID, _processor.GetSubdivisionId("Legals Used Heights"))
            Assert.Empty(_processor.DeleteSubdivision(unused.SubdivisionID))
            ' Unlike GetCityId, a missing subdivision name yields Nothing.
            Assert.Null(_processor.GetSubdivisionId("Legals Unused Heights"))
        End Sub

        <Fact>
        Public Sub SubdivisionsAreCountedAndTruncated()
            _Subdivision(Nothing, "Legals Count A")
            _Subdivision(Nothing, "Legals Count B")
            ' At least two, because subdivisions from other tests share the database.
            Assert.True(_processor.GetSubdivisionCount() >= 2)
            ' The count afterwards is 0 regardless of what other tests left behind.
            _processor.TruncateSubdivisionsTable()
            Assert.Equal(0, _processor.GetSubdivisionCount())
        End Sub

        <Fact>
        Public Sub NotesAreCutAtTheFirstLineBreakOrAt100Characters()
            Dim long150 = New String("x"c, 150)
            ' A CRLF after some text cuts the notes there and adds "...", so "first", CRLF,
            ' "second" gives "first...".
            Assert.Equal("first...", _processor.TruncateNotes("first" & vbCrLf & "second"))
            ' A CRLF at the very start leaves the text unchanged.
            Assert.Equal(vbCrLf & "second", _processor.TruncateNotes(vbCrLf & "second"))
            ' A lone LF does not count as a break.
            Assert.Equal("first" & vbLf & "second", _processor.TruncateNotes("first" & vbLf & "second"))
            ' Text over 100 characters keeps 97 and adds "...", giving exactly 100: 150 x's become
            ' 97 x's plus "...".
            Assert.Equal(New String("x"c, 97) & "...", _processor.TruncateNotes(long150))
            ' A CRLF at index 101 lies beyond the cut, so the length rule applies.
            Assert.Equal(New String("x"c, 97) & "...", _processor.TruncateNotes(long150.Insert(101, vbCrLf)))
            ' Exactly 100 characters are returned unchanged.
            Assert.Equal(New String("x"c, 100), _processor.TruncateNotes(New String("x"c, 100)))
        End Sub

        <Fact>
        Public Sub SortKeysAndFractions()
            ' Township and range keys are zero-padded to seven characters and keep the last seven
            ' when longer: "123456789" gives "3456789" and Nothing gives "0000000". Section keys
            ' use two characters, so "7" gives "07" and "123" gives "23".
            Assert.Equal({"0000012", "3456789", "0000000", "07", "36", "23"}, {_processor.ReturnTRSGridTownshipOrRangeSort("12"),
                _processor.ReturnTRSGridTownshipOrRangeSort("123456789"), _processor.ReturnTRSGridTownshipOrRangeSort(Nothing),
                _processor.ReturnTRSGridSectionSort("7"), _processor.ReturnTRSGridSectionSort("36"), _processor.ReturnTRSGridSectionSort("123")})
            ' A fraction is trimmed and given a leading "." unless it already starts with one; an
            ' empty fraction stays empty.
            Assert.Equal({".1/2", ".1/4", ". 1/2", ""}, {_processor.ReturnTRSGridFraction("1/2"), _processor.ReturnTRSGridFraction(" 1/4 "),
                _processor.ReturnTRSGridFraction(". 1/2"), _processor.ReturnTRSGridFraction("")})
        End Sub

        <Fact>
        Public Sub TRSRecordsAreSavedListedAndDeleted()
            Using context As New DocuProDB(_db.ConnectionString)
                ' Clears the table with raw SQL so the grid and drop-downs below see only the
                ' three rows saved here.
                context.Database.ExecuteSqlCommand("DELETE FROM `TownshipRangeSections`")
            End Using
            Dim a As New TownshipRangeSectionEntity With {.Township = "12", .TownshipDirection = "N", .Range = "5", .RangeDirection = "W", .Section = "8", .SectionTemplateId = 3}
            Dim b As New TownshipRangeSectionEntity With {.Township = "9", .Range = "10", .Section = "36", .SectionTemplateId = 0}
            ' Saved first with a padded township; the resave below stores "9".
            Dim c As New TownshipRangeSectionEntity With {.Township = " 9 ", .Range = "5", .Section = "1", .TownshipFraction = ".1/2"}
            For Each trs In {a, b, c}
                _processor.SaveTRS(trs)
            Next
            a.Section = "7"
            ' Resaving an existing row updates it in place and keeps its id, so the grid still has
            ' three rows.
            _processor.SaveTRS(a)
            c.Township = "9"
            _processor.SaveTRS(c)
            ' Two government lots on a give the lot count 2 below.
            _db.Insert(New GovernmentLotEntity With {.TownshipRangeSectionID = a.TownshipRangeSectionID}, New GovernmentLotEntity With {.TownshipRangeSectionID = a.TownshipRangeSectionID})

            Dim grid = _processor.GetTRSGridItems(New TRSCriteria())
            ' The default order is township, then range, then section sort key: c (9, 5) and b (9,
            ' 10) come before a (12).
            Assert.Equal({c.TownshipRangeSectionID, b.TownshipRangeSectionID, a.TownshipRangeSectionID}, grid.Select(Function(t) t.TRSId))
            ' Rows are sorted as strings before comparing. A template id of 0 and a missing one
            ' both read back blank.
            Assert.Equal({"12|N|5|W|7|3|2|0000012 0000005 07", "9||10||36||0|0000009 0000010 36", "9||5||1||0|0000009 0000005 01"},
                grid.Select(Function(t) $"{t.Township}|{t.TownshipDirection}|{t.Range}|{t.RangeDirection}|{t.Section}|{t.SectionTemplateId}|{t.GovernmentLotCount}|{t.TownshipSort} {t.RangeSort} {t.SectionSort}").OrderBy(Function(s) s))
            ' Section-first order puts c (01) before a (07) and b (36).
            Assert.Equal({c.TownshipRangeSectionID, a.TownshipRangeSectionID, b.TownshipRangeSectionID},
                _processor.GetTRSGridItems(New TRSCriteria With {.UseSectionTownshipRangeOrder = True}).Select(Function(t) t.TRSId))

            ' True adds a first item with value 1000 and no text; the townships follow in numeric
            ' order, 9 before 12.
            Assert.Equal({"1000:", "9:9", "12:12"}, _processor.GetTownshipsForDropdown(True, Nothing).Select(Function(i) $"{i.Value}:{i.DisplayText}"))
            ' The second argument keeps only townships paired with that range.
            Assert.Equal({"9"}, _processor.GetTownshipsForDropdown(False, "10").Select(Function(i) i.DisplayText))
            Assert.Equal({"5", "10"}, _processor.GetRangesForDropdown(False, "9").Select(Function(i) i.DisplayText))

            _db.Insert(New LegalEntity With {.DocumentId = 60050, .Township = "12N", .Range = "5W", .Section = "7"})
            Dim inUse = "Warning: This TRS is used on one or more documents. Removing it will remove from documents it is used on."
            ' Row a matches the legal's 12N 5W 7, so without confirmation only a warning is
            ' returned and the row stays.
            Assert.Equal({inUse}, _Messages(_processor.DeleteTRS(a.TownshipRangeSectionID, "12N", "5W", "7", False)))
            Assert.Equal(3, _processor.GetTRSGridItems(New TRSCriteria()).Count)
            ' With confirmation the same warning is returned but the row is removed, leaving only
            ' c after b is deleted.
            Assert.Equal({inUse}, _Messages(_processor.DeleteTRS(a.TownshipRangeSectionID, "12N", "5W", "7", True)))
            ' b is not used on any legal, so it is deleted with no message.
            Assert.Empty(_processor.DeleteTRS(b.TownshipRangeSectionID, "9", "10", "36", False))
            Assert.Equal({c.TownshipRangeSectionID}, _processor.GetTRSGridItems(New TRSCriteria()).Select(Function(t) t.TRSId))
        End Sub

        <Fact>
        Public Sub LegalsOfDocumentsAndSurveyNames()
            Dim city = _City("Legals Riverside")
            Dim subdivision = _Subdivision(city.CityId, "Legals Riverbend")
            _db.Insert(New LegalEntity With {.DocumentId = 60100, .SortOrder = 2, .SurveyName = "Legals Survey B"},
                       New LegalEntity With {.DocumentId = 60100, .SortOrder = 1, .CityId = city.CityId, .SubdivisionId = subdivision.SubdivisionID, .SurveyName = "Legals Survey A"},
                       New LegalEntity With {.DocumentId = 60101, .SortOrder = 1, .SurveyName = "Legals Survey A"},
                       New LegalEntity With {.DocumentId = 60102, .SortOrder = 1})
            ' Legals come back by SortOrder, with blank city and subdivision names where none is
            ' linked.
            Assert.Equal({"1 Legals Riverside/Legals Riverbend", "2 /"}, _processor.GetDocumentLegals(60100).Select(Function(l) $"{l.SortOrder} {l.CityName}/{l.SubdivisionName}"))
            ' Only legals of the listed documents come back, ordered by document and then by sort
            ' order.
            Assert.Equal({"60100/1", "60100/2", "60101/1"}, _processor.GetLegalsByDocumentId(New LegalsCriteria With {.DocumentIdFilter = New List(Of Integer) From {60100, 60101}}).
                Select(Function(l) $"{l.DocumentId}/{l.SortOrder}"))
            Dim surveys = _processor.GetSurveyNamesForDropDown()
            ' Each survey name is listed once, even when several legals share it.
            Assert.Single(surveys.Where(Function(n) n = "Legals Survey A"))
            Assert.Contains("Legals Survey B", surveys)
        End Sub

        <Fact>
        Public Sub LegalSortsAreRenumberedWithinTheDocumentRange()
            ' Document 60500 has sorts 5, 1, 1; 60501 already has 1, 2; 60600 lies outside the
            ' range passed below.
            _db.Insert(New LegalEntity With {.DocumentId = 60500, .SortOrder = 5}, New LegalEntity With {.DocumentId = 60500, .SortOrder = 1},
                       New LegalEntity With {.DocumentId = 60500, .SortOrder = 1}, New LegalEntity With {.DocumentId = 60501, .SortOrder = 1},
                       New LegalEntity With {.DocumentId = 60501, .SortOrder = 2}, New LegalEntity With {.DocumentId = 60600, .SortOrder = 3})
            ' The call returns 2 here. Afterwards 60500's sorts read 1, 2, 3, and 60600, outside
            ' the range, keeps its 3.
            Assert.Equal(2, _processor.CorrectLegalSorts(60500, 60599))
            Assert.Equal({1, 2, 3}, _processor.GetDocumentLegals(60500).Select(Function(l) l.SortOrder))
            Assert.Equal({3}, _processor.GetDocumentLegals(60600).Select(Function(l) l.SortOrder))
        End Sub
    End Class
End Namespace
