Imports System.IO
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL

Namespace Processors.Tests
    ''' <summary>
    ''' Tests in the same xUnit collection never run in parallel with each other, and the
    ''' DatabaseFixture they receive points at one shared database. Rows a test inserts can
    ''' therefore still be there for later tests, which is why assertions here look for their own
    ''' descriptions and ids rather than exact totals.
    ''' </summary>
    <Collection("Database")>
    Public Class MarriageLicenseProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As MarriageLicenseProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            ' xUnit builds a new instance of this class for each test, so every test gets a fresh
            ' processor on the fixture's connection string.
            _processor = New MarriageLicenseProcessor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub ReferenceDataAndStateFieldSettingsAreReadAndUpdated()
            Dim gender As New MarriageGenderEntity With {.Description = "Gender ML"}
            Dim reason As New MarriageEndReasonEntity With {.Description = "Annulment ML"}
            Dim race As New MarriageRaceEntity With {.Description = "Race ML", .ExportValue = 7, .IsActive = True}
            Dim state As New MarriageStateEntity With {.Abbreviation = "KY", .Name = "Kentucky ML"}
            Dim fieldType As New MarriageFieldTypeEntity With {.Name = "Text ML"}
            _db.Insert(gender, reason, race, state, fieldType)
            ' Only the first two fields are both Kentucky and License. One Witness differs by
            ' context and the other by state, so the Kentucky/License query must filter on both to
            ' return exactly two names.
            _db.Insert(_Field("GroomName", MarriageStates.Kentucky, FieldValidationContexts.License, fieldType.FieldTypeId),
                       _Field("BrideName", MarriageStates.Kentucky, FieldValidationContexts.License, fieldType.FieldTypeId),
                       _Field("Witness", MarriageStates.Kentucky, FieldValidationContexts.Application, fieldType.FieldTypeId),
                       _Field("Witness", MarriageStates.IllinoisOgle, FieldValidationContexts.License, fieldType.FieldTypeId))

            Assert.Contains(_processor.GetGenderEntities(), Function(g) g.GenderId = gender.GenderId AndAlso g.Description = "Gender ML")
            Assert.Equal(reason.EndReasonId, _processor.GetMarriageEndReasonEntity(New MarriageEndReasonCriteria With {.Description = "Annulment ML"}).EndReasonId)
            Assert.Equal("Race ML", _processor.GetMarriageRaceEntity(New MarriageRaceCriteria With {.RaceId = race.RaceId}).Description)
            ' An ExportValue stored as the number 7 comes back from this lookup as the string "7".
            Assert.Equal("7", _processor.GetRaceExportValue(race.RaceId))
            Assert.Equal(state.StateId, _processor.GetMarriageStateEntity(New StateCriteria With {.Abbreviation = "KY", .Name = "Kentucky ML"}).StateId)
            ' StateId alone would match, but the Name does not, and the result is Nothing. So
            ' every criteria field that is set must match.
            Assert.Null(_processor.GetMarriageStateEntity(New StateCriteria With {.StateId = state.StateId, .Name = "Ohio"}))
            Assert.Contains(_processor.GetMarriageFieldTypes(), Function(t) t.FieldTypeId = fieldType.FieldTypeId)

            Dim fields = _processor.GetMarriageFieldsForState(MarriageStates.Kentucky, FieldValidationContexts.License)
            ' GroomName was inserted before BrideName yet is listed second, so this query orders
            ' by field name. That ordering makes fields(1) the GroomName row below.
            Assert.Equal({"BrideName", "GroomName"}, fields.Select(Function(f) f.FieldName))
            fields(1).IsRequired = True
            fields.Add(_Field("Officiant", MarriageStates.Kentucky, FieldValidationContexts.License, fieldType.FieldTypeId))
            ' One update call both saves the changed IsRequired flag on an existing row and
            ' inserts the new Officiant row.
            _processor.UpdateMarriageLicenseSettings(fields)
            ' BrideName and Officiant stay False because _Field never sets IsRequired; only
            ' GroomName was switched on.
            Assert.Equal({"BrideName False", "GroomName True", "Officiant False"},
                _processor.GetMarriageFieldsForState(MarriageStates.Kentucky, FieldValidationContexts.License).Select(Function(f) $"{f.FieldName} {f.IsRequired}"))
        End Sub

        <Fact>
        Public Sub RacesAreFilteredByExportValueAndActivity()
            ' R2 leaves ExportValue at its default and R3 leaves IsActive at its default, so R2
            ' counts as uncoded and R3 as inactive.
            _db.Insert(New MarriageRaceEntity With {.Description = "R1 coded", .ExportValue = 1, .IsActive = True},
                       New MarriageRaceEntity With {.Description = "R2 uncoded", .IsActive = True},
                       New MarriageRaceEntity With {.Description = "R3 inactive", .ExportValue = 3})
            ' In VB's Like, # matches one digit, so only these three "R<digit> ..." rows survive
            ' from the shared table. Substring(0, 2) trims each to "R1", "R2" or "R3".
            Dim races = Function(onlyCoded As Boolean, inactive As Boolean) _processor.GetRaces(onlyCoded, inactive).
                Where(Function(r) r.Description Like "R# *").Select(Function(r) r.Description.Substring(0, 2))
            ' Worked table: onlyCoded drops R2, and including inactive adds R3. So (False, False)
            ' gives R1 and R2, (True, True) gives R1 and R3.
            Assert.Equal({"R1", "R2"}, races(False, False))
            Assert.Equal({"R1"}, races(True, False))
            Assert.Equal({"R1", "R3"}, races(True, True))
            Assert.Equal({"R1", "R2", "R3"}, races(False, True))
        End Sub

        <Fact>
        Public Sub StateFromTextMatchesTheNamesIgnoringCase()
            ' Every member name round-trips in both all-upper and all-lower case, so the match
            ' ignores case.
            For Each state As MarriageStates In [Enum].GetValues(GetType(MarriageStates))
                Assert.Equal(state, _processor.GetMarriageStateFromString(state.ToString().ToUpper()))
                Assert.Equal(state, _processor.GetMarriageStateFromString(state.ToString().ToLower()))
            Next
            ' A text that matches no member name yields the value 0 rather than an exception.
            Assert.Equal(0, CInt(_processor.GetMarriageStateFromString("Illinois Cook")))
            ' Nothing is not treated as unmatched text: it throws NullReferenceException.
            Assert.Throws(Of NullReferenceException)(Sub() _processor.GetMarriageStateFromString(Nothing))
        End Sub

        <Fact>
        Public Sub LicenseAndMasterControlNumbersInUse()
            Dim license As New MarriageLicenseEntity With {.LicenseNumber = "ML-120100", .MasterControlNumber = "MCN-120100"}
            _db.Insert(license)
            ' The second argument is a license id to leave out. With 0, the stored number counts
            ' as used; with the license's own id it does not, so a license is not blocked by its
            ' own number.
            Assert.True(_processor.IsLicenseNumberUsed("ML-120100", 0))
            Assert.False(_processor.IsLicenseNumberUsed("ML-120100", license.LicenseId))
            Assert.False(_processor.IsLicenseNumberUsed("ML-120101", 0))
            Assert.True(_processor.IsMasterControlNumberUsed("MCN-120100"))
            Assert.False(_processor.IsMasterControlNumberUsed("MCN-120101"))
        End Sub

        <Fact>
        Public Sub RecordedImagesComeFromTheResourceFolderLicenseDocumentFirst()
            ' A new GUID-named folder under the temp path keeps runs from sharing image files.
            Dim resources = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Dim options As New OptionsDal(_db.ConnectionString)
            Dim resourcePath As New OptionCriteria("resource_path") With {.OptionValue = resources}
            ' The shared database may already hold resource_path from an earlier test, so the
            ' option is updated when present and added otherwise.
            If options.DoesOptionExist(resourcePath) Then options.SetOption(resourcePath) Else options.AddOption(resourcePath)
            ' Files are laid out as resource_path\images\RelativePath\Filename, the location the
            ' processor reads for each ImageEntity.
            Directory.CreateDirectory(Path.Combine(resources, "images", "A1"))
            File.WriteAllBytes(Path.Combine(resources, "images", "A1", "lic.tif"), {1, 2, 3})
            File.WriteAllBytes(Path.Combine(resources, "images", "A1", "rec.tif"), {4, 5})

            Dim recorded As New ImageEntity With {.DocumentId = 120002, .PageNumber = 1, .RelativePath = "A1", .Filename = "rec.tif"}
            Dim licensePage As New ImageEntity With {.DocumentId = 120001, .PageNumber = 1, .RelativePath = "A1", .Filename = "lic.tif"}
            ' Page 2 of the license document names a file that is never written, and no entry for
            ' it appears in the result.
            Dim missing As New ImageEntity With {.DocumentId = 120001, .PageNumber = 2, .RelativePath = "A1", .Filename = "gone.tif"}
            Dim license As New MarriageLicenseEntity With {.LicenseNumber = "ML-120001", .DocumentID = 120001, .RecordedDocID = 120002}
            ' This license has no DocumentID and a RecordedDocID of 0, so it has no pages to
            ' return.
            Dim noDocuments As New MarriageLicenseEntity With {.LicenseNumber = "ML-120003", .RecordedDocID = 0}
            _db.Insert(recorded, licensePage, missing, license, noDocuments)

            Dim images = _processor.GetRecordedImageInfo(license.LicenseId)
            ' The recorded page was inserted first, yet the license document's page comes first in
            ' the result.
            Assert.Equal({licensePage.ImageId, recorded.ImageId}, images.Select(Function(i) i.ImageId))
            ' Each image's file bytes are returned as Base64: {1, 2, 3} becomes "AQID" and {4, 5}
            ' becomes "BAU=".
            Assert.Equal({"AQID", "BAU="}, images.Select(Function(i) i.ImageAsBase64String))
            Assert.Equal({"lic.tif", "rec.tif"}, images.Select(Function(i) i.ImageFileInfo.Name))
            ' ImageFileInfo describes the file on disk; lic.tif holds 3 bytes.
            Assert.Equal(3, images(0).ImageFileInfo.Length)
            Assert.Empty(_processor.GetRecordedImageInfo(noDocuments.LicenseId))
            Directory.Delete(resources, True)
        End Sub

        ''' <summary>
        ''' IsRequired is left at its default of False.
        ''' </summary>
        Private Shared Function _Field(name As String, state As MarriageStates, context As FieldValidationContexts, fieldTypeId As Integer) As MarriageStateFieldEntity
            Return New MarriageStateFieldEntity With {.FieldName = name, .MarriageState = state, .ValidationContext = context, .FieldTypeId = fieldTypeId}
        End Function
    End Class
End Namespace
