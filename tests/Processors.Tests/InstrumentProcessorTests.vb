Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' The "Database" collection runs these tests one after another against a single
    ''' DatabaseFixture, so rows saved by one test stay in the shared database for the rest. Tests
    ''' that count rows, truncate tables or change office options run inside WithOwnDatabase
    ''' instead.
    ''' </summary>
    <Collection("Database")>
    Public Class InstrumentProcessorTests
        ''' <summary>
        ''' This fixture is injected by xUnit, and its ConnectionString points every processor built
        ''' here at the same shared database.
        ''' </summary>
        Private ReadOnly _db As DatabaseFixture
        ''' <summary>
        ''' Built once per test against the shared connection string; tests that use a private
        ''' database make their own InstrumentProcessor instead.
        ''' </summary>
        Private ReadOnly _processor As InstrumentProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New InstrumentProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Appends the first six hex digits of a new GUID to the given name, so calls with the same
        ''' prefix still give distinct department names in the shared database, e.g. "Recorder"
        ''' becomes something like "Recorder 3f9a1c". Callers read DepartmentId right after this
        ''' returns, so they rely on SaveDepartment setting the id on the object passed in.
        ''' </summary>
        Private Function _Department(name As String) As Department
            Dim department As New Department With {.Name = name & " " & Guid.NewGuid().ToString("N").Substring(0, 6)}
            Call New DepartmentProcessor(_db.ConnectionString).SaveDepartment(department, False)
            Return department
        End Function

        ''' <summary>
        ''' Builds the smallest instrument the tests start from: active, a document type, and linked
        ''' to exactly one department through a single DepartmentInstrument. Tests add links, flags
        ''' or formats to the returned args before saving.
        ''' </summary>
        Private Function _Args(name As String, code As String, departmentId As Integer) As SaveInstrumentArgs
            Return New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Name = name, .Code = code, .IsDocumentType = True, .Active = True,
                .DepartmentInstruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.DepartmentId = departmentId}}}}
        End Function

        <Fact>
        Public Sub InstrumentIsSavedWithLinksAndReportDefinitionsAndUpdated()
            Dim department = _Department("Recorder")
            Dim group As New InstrumentGroupEntity With {.Name = "Deeds group"}
            Dim form As New ReportDefinition With {.Name = "CPL renewal", .ReportType = ReportTypes.CPLData}
            ' Writes the group and the form straight to the database so their generated ids can be
            ' used as link targets below.
            _db.Insert(group, form)
            Dim args = _Args("QUIT CLAIM DEED", "QCD50", department.DepartmentId)
            args.Instrument.ShowCPLTab = True
            args.CPLRenewalFormat = form.ReportDefinitionId
            args.Instrument.InstrumentGroups.Add(New InstrumentGroupInstrumentEntity With {.InstrumentGroupId = group.InstrumentGroupId})
            ' With validation on, an empty result means no rule fired and the instrument, its
            ' department link, its group link and the CPL renewal format were saved.
            ' SaveInstrument leaves the new id on args.Instrument.
            Assert.Empty(_processor.SaveInstrument(args, True))

            ' The True argument is used wherever these tests read the link collections back; with
            ' False only scalar fields such as Code are checked.
            Dim saved = _processor.GetInstrumentEntity(args.Instrument.InstrumentId, True)
            Assert.Equal(department.DepartmentId, saved.DepartmentInstruments.Single().DepartmentId)
            Assert.Equal(group.InstrumentGroupId, saved.InstrumentGroups.Single().InstrumentGroupId)
            ' The CPL renewal format is stored as a report definition link of type CPLData, which
            ' each of the four lookups below finds by instrument id.
            Assert.Equal(form.ReportDefinitionId, _processor.GetReportDefinitionIdForInstrumentTypeAndReportType(saved.InstrumentId, ReportTypes.CPLData))
            Assert.Equal({"CPL renewal"}, _processor.GetReportDefinitionsForInstrumentType(saved.InstrumentId).Select(Function(d) d.Name))
            Assert.Equal({"CPL renewal"}, _processor.GetInstrumentFormsForInstrumentAndReportType(New List(Of Integer) From {saved.InstrumentId}, ReportTypes.CPLData).Select(Function(f) f.ReportName))
            Assert.Single(_processor.GetInstrumentFormsForInstrumentType(saved.InstrumentId))

            ' A rename is only a notice, but with validation on any notice stops the save.
            Dim rename As New SaveInstrumentArgs With {.Instrument = saved, .OriginalInstrumentName = saved.Name, .CPLRenewalFormat = form.ReportDefinitionId}
            saved.Name = "QUITCLAIM DEED"
            ' The Removed lists name the existing link rows to delete, while the replacement
            ' collections below hold the rows to add. Here the department link is swapped for a
            ' new department and every group link is dropped.
            rename.RemovedDepartmentInstruments.Add(saved.DepartmentInstruments.Single())
            rename.RemovedInstrumentGroups.AddRange(saved.InstrumentGroups)
            saved.DepartmentInstruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.DepartmentId = _Department("Other").DepartmentId}}
            saved.InstrumentGroups = New List(Of InstrumentGroupInstrumentEntity)
            ' Only the rename notice comes back. The assertions after the second save show that
            ' the department and group changes are applied then.
            Assert.Equal({"All documents assigned to this type will inherit this new name."}, _processor.SaveInstrument(rename, True).Select(Function(v) v.Message))
            ' Clearing ShowCPLTab before the second save drops the CPL renewal link even though
            ' CPLRenewalFormat is still set, which is why the lookup below returns 0.
            saved.ShowCPLTab = False
            ' False skips validation, so the rename notice is not raised and the save goes
            ' through.
            Assert.Empty(_processor.SaveInstrument(rename, False))

            ' Found under the new name, so the rename itself was stored.
            Dim updated = _processor.GetInstrumentByName("QUITCLAIM DEED")
            Assert.NotEqual(department.DepartmentId, updated.DepartmentInstruments.Single().DepartmentId)
            Assert.Empty(_processor.GetInstrumentEntity(updated.InstrumentId, True).InstrumentGroups)
            ' A lookup with no matching link yields 0 rather than Nothing.
            Assert.Equal(0, _processor.GetReportDefinitionIdForInstrumentTypeAndReportType(updated.InstrumentId, ReportTypes.CPLData))
        End Sub

        <Fact>
        Public Sub EachValidationRuleFollowsTheOfficeOptions()
            ' WithOwnDatabase hands the test a separate database, so turning on the required-field
            ' options and truncating the instruments table do not touch the shared one.
            _db.WithOwnDatabase(
                Sub(connectionString)
                    Dim processor As New InstrumentProcessor(connectionString)
                    Dim utilities As New UtilitiesProcessor(connectionString)
                    ' Setting each option to "YES" turns on its rule: fee structure per
                    ' department, instrument code, book type, extended field set and workflow
                    ' schema.
                    For Each key In {"req_fee_structure", "req_inst_code", "req_book_type", "req_ext_field_set", "req_workflow_schema"}
                        utilities.SetOption(New OptionCriteria(key) With {.OptionValue = "YES"})
                    Next
                    Dim department As New Department With {.Name = "Land records"}
                    Call New DepartmentProcessor(connectionString).SaveDepartment(department, False)
                    ' Saved without validation only to take the name MORTGAGE and the code MTG, so
                    ' the next save collides on both.
                    Dim taken = _Args("MORTGAGE", "MTG", department.DepartmentId)
                    processor.SaveInstrument(taken, False)

                    Dim args = _Args("MORTGAGE", "MTG", department.DepartmentId)
                    ' The Land records link from _Args has no fee structure, and the two added
                    ' links have no department; these produce the fee structure and department
                    ' messages.
                    args.Instrument.DepartmentInstruments.Add(New DepartmentInstrument With {.FeeStructureId = 1})
                    args.Instrument.DepartmentInstruments.Add(New DepartmentInstrument())
                    args.Instrument.ERecord = True
                    args.Instrument.ShowBusinessRegistrationTab = True
                    ' The whole list is compared in order, so reordering the rules inside
                    ' SaveInstrument breaks this assertion. ERecord without an eRecording schema
                    ' adds one message, and ShowBusinessRegistrationTab without form or renewal
                    ' formats adds the last two.
                    Assert.Equal({"Instrument name is already in use.", "Land records requires a fee structure.", "Instrument does not have a department",
                        "Instrument code is already in use.", "Please select a book type.", "Please select an extended field set.", "Please select a workflow schema.",
                        "Please select an eRecording schema.", "There is no Business Registration form format selected.",
                        "There is no Business Registration renewal format selected."}, processor.SaveInstrument(args, True).Select(Function(v) v.Message))

                    ' A name of one space is treated as empty. With no department links and no
                    ' code, three messages come back.
                    Dim bare As New SaveInstrumentArgs With {.Instrument = New InstrumentEntity With {.Name = " "}}
                    Assert.Equal({"Please enter an instrument name.", "This instrument is not associated with any departments.", "Please enter an instrument code."},
                        processor.SaveInstrument(bare, True).Select(Function(v) v.Message))
                    ' Only the MORTGAGE row saved without validation exists, so none of the failed
                    ' saves inserted anything.
                    Assert.Equal(1, processor.GetInstrumentCount())

                    ' "True" in capitals does not count as on.
                    utilities.SetOption(New OptionCriteria("req_inst_code") With {.OptionValue = "True"})
                    Assert.DoesNotContain("Please enter an instrument code.", processor.SaveInstrument(bare, True).Select(Function(v) v.Message))

                    ' Empties the instruments table of this private database, as the count then
                    ' confirms.
                    processor.TruncateInstrumentsTable()
                    Assert.Equal(0, processor.GetInstrumentCount())
                End Sub)
        End Sub

        <Fact>
        Public Sub GridRowsAreCheckedTogetherAndSaved()
            Dim department = _Department("Grid")
            Dim first = _Args("GRID ONE", "G50A", department.DepartmentId)
            Dim second = _Args("GRID TWO", "G50B", department.DepartmentId)
            second.Instrument.ShowBusinessRegistrationTab = True
            _processor.SaveInstrument(first, False)
            _processor.SaveInstrument(second, False)
            ' A listing with empty criteria returns every instrument in the shared database. The
            ' rows are narrowed to the GRID prefix and ordered by name, putting GRID ONE at index
            ' 0 and GRID TWO at index 1.
            Dim rows = _processor.GetInstrumentListing(New InstrumentCriteria()).Where(Function(r) r.InstrumentName.StartsWith("GRID ")).OrderBy(Function(r) r.InstrumentName).ToList()

            ' G50B is still stored for GRID TWO. The check rejects it for GRID ONE even though
            ' GRID TWO is changing its own code in the same batch.
            rows(0).InstrumentCode = "G50B"
            ' "G50C-IS-MUCH-TOO-LONG" is 21 characters, over the 15-character limit.
            rows(1).InstrumentCode = "G50C-IS-MUCH-TOO-LONG"
            ' Each message is prefixed with the row's instrument name.
            Assert.Equal({"GRID ONE: This instrument code (G50B) is already used.", "GRID TWO: Instrument code cannot exceed 15 characters."},
                _processor.SaveInstrumentListItems(rows, True).Select(Function(v) v.Message))
            ' The rejected batch did not change GRID ONE's stored code.
            Assert.Equal("G50A", _processor.GetInstrumentEntity(first.Instrument.InstrumentId, False).Code)

            rows(0).InstrumentCode = "G50D"
            rows(1).InstrumentCode = "G50E"
            ' ReceiptItemOnly in a grid row is saved as IsDocumentType False, as checked below.
            rows(1).ReceiptItemOnly = True
            ' These format ids are not inserted as report definitions; the lookups below return
            ' them as stored.
            rows(1).BusinessRegistrationFormFormatId = 50501
            rows(1).BusinessRegistrationRenewalFormFormatId = 50502
            Assert.Empty(_processor.SaveInstrumentListItems(rows, True))
            Dim savedTwo = _processor.GetInstrumentEntity(second.Instrument.InstrumentId, False)
            Assert.Equal("G50E", savedTwo.Code)
            Assert.False(savedTwo.IsDocumentType)
            ' The form format goes to the form definition and the renewal format to the renewal one (mended slip).
            Assert.Equal(50501, _processor.GetReportDefinitionIdForInstrumentTypeAndReportType(savedTwo.InstrumentId, ReportTypes.BusinessRegistrationData))
            Assert.Equal(50502, _processor.GetReportDefinitionIdForInstrumentTypeAndReportType(savedTwo.InstrumentId, ReportTypes.BusinessRegistrationRenewalData))
        End Sub

        <Fact>
        Public Sub ImportIsAllOrNothing()
            ' A private database, so the instrument count reflects only what this test imports.
            _db.WithOwnDatabase(
                Sub(connectionString)
                    Dim processor As New InstrumentProcessor(connectionString)
                    Dim file = Path.GetTempFileName()
                    Try
                        ' There are ten tab-separated columns. The header line is skipped on
                        ' import, and each data line must have exactly ten fields.
                        Dim header = String.Join(vbTab, {"Name", "Code", "Unused", "IsDocumentType", "Party1", "Party2", "Active", "CanRelease", "Restricted", "ERecord"})
                        ' DEED leaves IsDocumentType and Active blank and sets CanRelease to "1"
                        ' and ERecord to "0". LIEN sets IsDocumentType and Active to "0".
                        IO.File.WriteAllLines(file, {header, String.Join(vbTab, {"DEED", "DD", "", "", "Grantor", "Grantee", "", "1", "", "0"}),
                                                     String.Join(vbTab, {"LIEN", "LN", "", "0", "", "", "0", "", "", ""})})
                        Dim result = processor.ImportInstruments(file)
                        Assert.Empty(result.ValidationResults)
                        Assert.Equal(2, result.ImportedInstrumentCount)
                        Dim deed = processor.GetInstrumentByName("DEED")
                        ' Blank IsDocumentType and Active are read as True, "1" as True and "0" as
                        ' False.
                        Assert.Equal({True, True, True, False}, {deed.IsDocumentType, deed.Active, deed.CanRelease, deed.ERecord})
                        Assert.False(processor.IsInstrumentDocumentType(processor.GetInstrumentByName("LIEN").InstrumentId))

                        ' "2" and "yes" are rejected; in these imports only "1", "0" and blank are
                        ' accepted.
                        IO.File.WriteAllLines(file, {header, String.Join(vbTab, {"PLAT", "PL", "", "2", "", "", "yes", "", "", ""})})
                        ' Both bad fields of one line are reported, and data lines are numbered
                        ' from 1 after the header.
                        Assert.Equal({"The value for ""IsDocumentType"" is not valid on data line 1.", "The value for ""Active"" is not valid on data line 1."},
                            processor.ImportInstruments(file).ValidationResults.Select(Function(v) v.Message))
                        IO.File.WriteAllLines(file, {header, String.Join(vbTab, {"PLAT", "PL", "", "1", "", "", "", "", "", ""}), "MAP" & vbTab & "MP"})
                        Dim shortLine = processor.ImportInstruments(file)
                        Assert.Equal({"Data line 2 does not have the correct number of fields (10). Fields can be blank, but the tab delimiter must still be there."},
                            shortLine.ValidationResults.Select(Function(v) v.Message))
                        ' Nothing is imported when any line fails, so PLAT is not saved either and
                        ' the count stays at the two earlier rows.
                        Assert.Equal(0, shortLine.ImportedInstrumentCount)
                        Assert.Equal(2, processor.GetInstrumentCount())
                    Finally
                        ' Deleting in Finally removes the temp file even when an assertion fails.
                        IO.File.Delete(file)
                    End Try
                End Sub)
        End Sub

        <Fact>
        Public Sub ImportedInstrumentsUseNoBookTypeOrFieldGroup()
            Dim file = Path.GetTempFileName()
            Try
                ' The first line is skipped whatever it holds, so a one-word header still lets the
                ' data line import.
                IO.File.WriteAllLines(file, {"header", String.Join(vbTab, {"IMPORTED 50", "IM50", "", "1", "", "", "", "", "", ""})})
                Assert.Equal(1, _processor.ImportInstruments(file).ImportedInstrumentCount)
                Dim id = _processor.GetInstrumentByName("IMPORTED 50").InstrumentId
                ' An imported instrument gets no book type or field group, so it appears in
                ' neither association list.
                Assert.DoesNotContain(_processor.GetBookTypeAssociatedInstrumentsList(), Function(i) i.InstrumentId = id)
                Assert.DoesNotContain(_processor.GetCustomFieldGroupAssociatedInstrumentsList(), Function(i) i.InstrumentId = id)
            Finally
                IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub DeleteIsBlockedWhileReceiptsOrDocumentsUseIt()
            Dim department = _Department("Delete")
            Dim used = _Args("USED INSTRUMENT", "USD50", department.DepartmentId)
            Dim unused = _Args("UNUSED INSTRUMENT", "UNU50", department.DepartmentId)
            _processor.SaveInstrument(used, False)
            _processor.SaveInstrument(unused, False)
            ' A receipt item and a document link are inserted straight into the database, for the
            ' used instrument only.
            _db.Insert(New ReceiptItemEntity With {.ReceiptId = 50601, .InstrumentId = used.Instrument.InstrumentId, .Description = "Deed", .Amount = 5D},
                       New DocumentInstrumentEntity With {.DocumentId = 50602, .InstrumentId = used.Instrument.InstrumentId})

            ' Both blocking reasons come back together, receipts first.
            Assert.Equal({"This instrument is associated with previous receipts and cannot be deleted.", "This instrument is associated with previous documents and cannot be deleted."},
                _processor.DeleteInstrument(used.Instrument.InstrumentId).Select(Function(v) v.Message))
            ' The blocked instrument is still readable afterwards.
            Assert.NotNull(_processor.GetInstrumentEntity(used.Instrument.InstrumentId, False))
            Assert.Empty(_processor.DeleteInstrument(unused.Instrument.InstrumentId))
            Assert.Null(_processor.GetInstrumentEntity(unused.Instrument.InstrumentId, False))
            ' After the delete, no department link for the unused instrument remains in this
            ' listing for the department.
            Assert.Empty(_processor.GetFeeStructureDepartmentInstruments(0, department.DepartmentId).Where(Function(l) l.InstrumentId = unused.Instrument.InstrumentId))
        End Sub

        <Fact>
        Public Sub ReadsListsAndDropDowns()
            Dim bookType As New BookTypeEntity With {.Name = "Auto", .AutoBook = True}
            Dim group As New InstrumentGroupEntity With {.Name = "Liens group"}
            _db.Insert(bookType, group)
            Dim department = _Department("Reads")
            Dim args = _Args("JUDGMENT", "JDG50", department.DepartmentId)
            args.Instrument.BookTypeId = bookType.BookTypeId
            args.Instrument.FieldGroupId = 50701
            args.Instrument.ERecord = True
            _processor.SaveInstrument(args, False)
            Dim id = args.Instrument.InstrumentId
            ' Two instruments named TWIN are inserted directly with no code. A document link
            ' carrying book B50 and volume V50 is also inserted, to feed the drop-down lists.
            _db.Insert(New InstrumentEntity With {.Name = "TWIN"}, New InstrumentEntity With {.Name = "TWIN"},
                       New DocumentInstrumentEntity With {.DocumentId = 50702, .InstrumentId = id, .Book = "B50", .VolCert = "V50"})

            ' The book type has AutoBook set, so the instrument that uses it reports auto book.
            Assert.True(_processor.DoesInstrumentUseAutoBook(id))
            ' The check holds for the stored code JDG50 and fails for TWIN, which is only a name.
            Assert.True(_processor.IsInstrumentCodeValid("JDG50"))
            Assert.False(_processor.IsInstrumentCodeValid("TWIN"))
            Assert.Contains("TWIN", _processor.GetDuplicatedInstrumentNames())
            Assert.Contains(_processor.GetInstrumentsForDocumentAPI(), Function(i) i.Code = "JDG50" AndAlso i.IsDocumentType)
            Assert.Equal({id}, _processor.GetInstrumentIDsAssciatedToBookType(bookType.BookTypeId))
            Assert.Contains(_processor.GetBookTypeAssociatedInstrumentsList(), Function(i) i.InstrumentId = id)
            Assert.Contains(_processor.GetCustomFieldGroupAssociatedInstrumentsList(), Function(i) i.InstrumentId = id AndAlso i.FieldGroupId = 50701)
            Assert.Contains("B50", _processor.GetBooksForDropDown())
            Dim volumes = _processor.GetVolumesForDropDown(True)
            ' Passing True puts an empty entry first in the volume list.
            Assert.Equal("", volumes(0))
            Assert.Contains("V50", volumes)
            ' With IncludeAdditionalItemFirst, the given text becomes the first combo item, ahead
            ' of the stored groups.
            Dim groups = _processor.GetInstrumentGroupComboBoxItems(New InstrumentGroupCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalFirstItemText = "(all)"})
            Assert.Equal("(all)", groups(0).DisplayText)
            Assert.Contains("Liens group", groups.Select(Function(g) g.DisplayText))
            Dim instruments = _processor.GetInstrumentsForSelection(New InstrumentCriteria With {.IncludeAdditionalItemFirst = True, .AdditionalItemFirstText = "(none)"})
            ' The added first item carries the value 0.
            Assert.Equal({"(none)", "0"}, {instruments(0).DisplayText, instruments(0).Value.ToString()})
            Assert.Contains("JUDGMENT", instruments.Select(Function(i) i.DisplayText))
        End Sub

        <Fact>
        Public Sub FeeStructureLinksOfAnInstrument()
            Dim fees As New FeeStructure With {.Name = "Lien fees", .IsActive = True, .FeeItems = New List(Of FeeItem) From {New FeeItem With {.Name = "Filing", .Formula = "10"}}}
            _db.Insert(fees)
            Dim department = _Department("Fees")
            Dim args = _Args("FEDERAL LIEN", "FL50", department.DepartmentId)
            _processor.SaveInstrument(args, False)
            Dim id = args.Instrument.InstrumentId

            ' The new department link has no fee structure yet, so there are no fee items.
            Assert.False(_processor.DoesInstrumentHaveFeeItemsForDepartment(id, department.DepartmentId))
            ' Setting the link's fee structure makes that structure's single Filing item reachable
            ' through the department and instrument.
            _processor.UpdateDepartmentInstrumentFeeStructureId(department.DepartmentId, id, fees.FeeStructureId)
            Assert.True(_processor.DoesInstrumentHaveFeeItemsForDepartment(id, department.DepartmentId))
            Assert.Equal({"Filing"}, _processor.GetFeeItemsForDepartmentAndInstrument(id, department.DepartmentId).Select(Function(f) f.Name))
            Assert.Equal({id}, _processor.GetFeeStructureDepartmentInstruments(fees.FeeStructureId, department.DepartmentId).Select(Function(l) l.InstrumentId))
            ' Passing Nothing clears the fee structure from the link, and its items are no longer
            ' returned.
            _processor.UpdateDepartmentInstrumentFeeStructureId(department.DepartmentId, id, Nothing)
            Assert.Empty(_processor.GetFeeItemsForDepartmentAndInstrument(id, department.DepartmentId))
        End Sub
    End Class
End Namespace
