Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' Rows persist across the tests of this collection, so each test works with its own literal
    ''' ids.
    ''' </summary>
    <Collection("Database")>
    Public Class DocumentProcessorsTests
        Private ReadOnly _db As DatabaseFixture

        Public Sub New(db As DatabaseFixture)
            _db = db
        End Sub

        ''' <summary>
        ''' The fixture's Insert writes the generated DocumentId back, and the tests then use it for
        ''' parties and links.
        ''' </summary>
        Private Function _Document(number As String, Optional recorded As Date? = Nothing) As DocumentEntity
            Dim document As New DocumentEntity With {.DocumentNumber = number, .DateRecorded = recorded}
            _db.Insert(document)
            Return document
        End Function

        <Fact>
        Public Sub PartiesAreFilteredNamedAndRenumbered()
            Dim document = _Document("P-1")
            ' Two grantors with sort values 5 and 9, the primary one holding the higher value,
            ' plus one grantee.
            _db.Insert(New PartyEntity With {.DocumentId = document.DocumentId, .PartyType = PartyTypes.Grantor, .PartyName = "Zed Smith", .SortOrder = 5},
                       New PartyEntity With {.DocumentId = document.DocumentId, .PartyType = PartyTypes.Grantor, .PartyName = "Ann Smith", .IsPrimary = True, .SortOrder = 9},
                       New PartyEntity With {.DocumentId = document.DocumentId, .PartyType = PartyTypes.Grantee, .PartyName = "Bank", .IsPrimary = True, .SortOrder = 1})
            Dim processor As New PartyProcessor(_db.ConnectionString)
            Dim criteria As New PartyCriteria With {.PartyType = PartyTypes.Grantor, .DocumentIds = New List(Of Integer) From {document.DocumentId}}

            ' The first correction reports 2 changed rows. Afterwards the primary grantor, Ann
            ' Smith, comes before Zed Smith despite her stored sort of 9. A second run finds
            ' nothing to change and returns 0.
            Assert.Equal(2, processor.CorrectPartySorts(document.DocumentId, document.DocumentId))
            Assert.Equal({"Ann Smith", "Zed Smith"}, processor.GetPartiesByDocumentId(criteria).Select(Function(p) p.PartyName))
            ' OnlyPrimary keeps just the primary grantor and ExcludePrimary keeps just the others.
            ' The PartyType filter keeps the grantee out of all three results.
            criteria.OnlyPrimary = True
            Assert.Equal({"Ann Smith"}, processor.GetPartiesByDocumentId(criteria).Select(Function(p) p.PartyName))
            criteria.OnlyPrimary = False
            criteria.ExcludePrimary = True
            Assert.Equal({"Zed Smith"}, processor.GetPartiesByDocumentId(criteria).Select(Function(p) p.PartyName))
            ' GetAllNames is not limited by party type, so the grantee's name appears.
            Assert.Contains("Bank", processor.GetAllNames())
            Assert.Equal(0, processor.CorrectPartySorts(document.DocumentId, document.DocumentId))
        End Sub

        <Fact>
        Public Sub PartyRacesAreReplaced()
            Dim processor As New PartyProcessor(_db.ConnectionString)
            processor.SaveRaces(50001, New List(Of MarriagePartyRacesEntity) From {New MarriagePartyRacesEntity With {.RaceId = 3}, New MarriagePartyRacesEntity With {.RaceId = 1}})
            ' The second save replaces the first set instead of merging with it: race 1 is gone
            ' and only 2 and 3 remain, each tied to party 50001.
            processor.SaveRaces(50001, New List(Of MarriagePartyRacesEntity) From {New MarriagePartyRacesEntity With {.RaceId = 2}, New MarriagePartyRacesEntity With {.RaceId = 3}})
            Assert.Equal({2, 3}, processor.GetRacesForParty(50001))
            Assert.All(processor.GetRaceEntitiesForParty(50001), Sub(r) Assert.Equal(50001, r.PartyId))
        End Sub

        <Fact>
        Public Sub RelatedDocumentLinks()
            Dim deed = _Document("R-100")
            Dim release = _Document("R-200")
            Dim processor As New RelatedDocumentProcessor(_db.ConnectionString)
            ' The link runs from the release to the deed and stores the deed's number with it.
            processor.AddRelatedDocumentEntity(New RelatedDocumentEntity With {.DocumentId = release.DocumentId, .RelatedId = deed.DocumentId, .RelatedDocNumber = "R-100"})

            Assert.True(processor.RelatedExists(release.DocumentId, deed.DocumentId))
            ' Looked up from the release, the link yields the stored number R-100. Looked up from
            ' the deed, it yields the release's own document number, R-200.
            Assert.Equal({"R-100"}, processor.GetRelatedFromDocumentsByDocumentId(New List(Of Integer) From {release.DocumentId}).Select(Function(r) r.RelatedDocNumber))
            Assert.Equal({"R-200"}, processor.GetRelatedToDocumentsByDocumentId(New List(Of Integer) From {deed.DocumentId}).Select(Function(r) r.DocumentNumber))
            ' Removal is keyed by the document id and the related number, not by the related id.
            processor.RemoveRelatedDocumentRecord(release.DocumentId, "R-100")
            Assert.False(processor.RelatedExists(release.DocumentId, deed.DocumentId))
        End Sub

        <Fact>
        Public Sub TorrensCertificatesAndTheirTypes()
            Dim type As New TorrensCertificateTypeEntity With {.Name = "Owner's duplicate", .InternalType = TorrensCertificateInternalTypes.OwnersDuplicate}
            _db.Insert(type)
            Dim processor As New TorrensCertificateProcessor(_db.ConnectionString)
            Dim certificate As New TorrensCertificateEntity With {.CertificateNumber = "T-5001", .CertificateTypeId = type.CertificateTypeId}
            processor.AddTorrensCertificateEntity(certificate)

            ' The add writes CertificateId back. An unknown number gives 0 rather than an error.
            Assert.Equal(certificate.CertificateId, processor.GetCertificateID("T-5001"))
            Assert.Equal(0, processor.GetCertificateID("T-missing"))
            Assert.Equal(TorrensCertificateInternalTypes.OwnersDuplicate, processor.GetCertificateInternalTypeForCertificateType(type.CertificateTypeId))
            ' With IncludeDummyFirstItem, the first entry shows FirstItemText. Without it, the
            ' first entry has a nonzero value, so no placeholder is added.
            Dim types = processor.GetCertificateTypesForSelection(New TorrensCertificateLookupItemCriteria With {.IncludeDummyFirstItem = True, .FirstItemText = "(any)"})
            Assert.Equal("(any)", types(0).DisplayText)
            Assert.Contains("Owner's duplicate", types.Select(Function(t) t.DisplayText))
            Assert.NotEqual(0, processor.GetCertificateTypesForSelection(New TorrensCertificateLookupItemCriteria())(0).Value)
        End Sub

        <Fact>
        Public Sub AutoDocumentIndexingIsOnUnlessTheOptionSaysNo()
            Dim processor As New TorrensCertificateProcessor(_db.ConnectionString)
            Dim utilities As New UtilitiesProcessor(_db.ConnectionString)
            ' With no option row, the setting reads as on.
            Assert.True(processor.GetAutoDocumentIndexingOption())
            ' Both an all-capitals and a mixed-case value turn the setting off. "no thanks" leaves
            ' it on, so only those whole words count.
            For Each value In {"FALSE", "No"}
                utilities.SetOption(New OptionCriteria("torrens_AutoDocumentIndexing") With {.OptionValue = value})
                Assert.False(processor.GetAutoDocumentIndexingOption())
            Next
            utilities.SetOption(New OptionCriteria("torrens_AutoDocumentIndexing") With {.OptionValue = "no thanks"})
            Assert.True(processor.GetAutoDocumentIndexingOption())
        End Sub

        <Fact>
        Public Sub GrantorGranteeExportRows()
            Dim instrument As New InstrumentEntity With {.Name = "WARRANTY DEED"}
            _db.Insert(instrument)
            ' E-2 is recorded a day before E-1, and only E-2 has a primary instrument.
            Dim first = _Document("E-2", New Date(2024, 5, 1))
            Dim second = _Document("E-1", New Date(2024, 5, 2))
            _db.Insert(New DocumentInstrumentEntity With {.DocumentId = first.DocumentId, .InstrumentId = instrument.InstrumentId, .IsPrimary = True},
                       New PartyEntity With {.DocumentId = first.DocumentId, .PartyType = PartyTypes.Grantee, .PartyName = "Buyer"},
                       New PartyEntity With {.DocumentId = first.DocumentId, .PartyType = PartyTypes.Grantor, .PartyName = "Seller", .IsPrimary = True},
                       New PartyEntity With {.DocumentId = second.DocumentId, .PartyType = PartyTypes.Grantor, .PartyName = "Owner"})

            ' Id 50999 matches no document and contributes no row.
            Dim rows = New ExportProcessor(_db.ConnectionString).GetDataForGrantorGranteeCSVExport(New List(Of Integer) From {first.DocumentId, second.DocumentId, 50999})
            ' E-1's row comes first although it was recorded later. Within E-2, the grantor row
            ' precedes the grantee row.
            Assert.Equal({"E-1 Owner Grantor", "E-2 Seller Grantor", "E-2 Buyer Grantee"}, rows.Select(Function(r) $"{r.DocumentNumber} {r.PartyName} {r.PartyType}"))
            ' The instrument name comes from E-2's primary instrument row.
            Assert.Equal("WARRANTY DEED", rows(1).InstrumentName)
        End Sub
    End Class

    <Collection("Database")>
    Public Class WorkflowProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As WorkflowProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New WorkflowProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Each queue gets a new schema with a random suffix, so names do not repeat across tests,
        ''' plus one task and one pending event per id. Each event is created a minute after the
        ''' previous one, so queue order follows argument order.
        ''' </summary>
        Private Function _Queue(ParamArray documentIds As Integer()) As WorkflowTaskEntity
            Dim schema As New WorkflowSchemaEntity With {.Name = "Indexing " & Guid.NewGuid().ToString("N").Substring(0, 6)}
            _db.Insert(schema)
            Dim task As New WorkflowTaskEntity With {.WorkflowSchemaId = schema.WorkflowSchemaId, .Name = "Verify", .SortOrder = 1}
            _db.Insert(task)
            For i = 0 To documentIds.Length - 1
                _db.Insert(New PendingWorkflowEventEntity With {.DocumentId = documentIds(i), .TaskId = task.TaskId, .Priority = 1, .CreatedDate = New Date(2024, 1, 1).AddMinutes(i)})
            Next
            Return task
        End Function

        <Fact>
        Public Sub FirstAvailableDocumentSkipsCheckedOutOnes()
            Dim task = _Queue(50101, 50102, 50103)
            Dim checkouts As New CheckoutProcessor(_db.ConnectionString)
            ' A user other than the one asking below checks out the first queued document.
            checkouts.CheckOut(50101, EventItemTypes.Document, 50150, "WS1", "Indexing")
            Dim criteria As New DocumentCheckoutCriteria
            Dim queue As New PendingWorkflowTasksCriteria With {.TaskId = task.TaskId}

            ' The checked-out document is skipped for the next free one, 50102, and the chosen id
            ' is also written into criteria.DocumentId.
            Assert.Equal(50102, _processor.GetFirstAvailableDocumentIdForQueue(queue, criteria))
            Assert.Equal(50102, criteria.DocumentId)
            ' For the user holding the checkout, that user's own document is not skipped.
            Assert.Equal(50101, _processor.GetFirstAvailableDocumentIdForQueue(queue, New DocumentCheckoutCriteria With {.UserId = 50150}))
            ' The pending count still includes the checked-out document.
            Assert.Equal(3, _processor.GetPendingTaskCount(queue))
            ' A task with no pending events returns 0.
            Assert.Equal(0, _processor.GetFirstAvailableDocumentIdForQueue(New PendingWorkflowTasksCriteria With {.TaskId = 50199}, criteria))
        End Sub

        <Fact>
        Public Sub CheckedOutDocumentsStayInWorkflow()
            Dim task = _Queue(50111, 50112)
            Call New CheckoutProcessor(_db.ConnectionString).CheckOut(50111, EventItemTypes.Document, 50150, "WS1", "Indexing")

            ' A checked-out document yields one Warning whose message embeds the number text
            ' passed in. A document nobody holds yields no warning.
            Dim warning = _processor.GetWorkFlowRemovalValidationItems(Tuple.Create(50111, "2024-111")).Single()
            Assert.Equal("Document 2024-111 is checked out and will not be removed from workflow, Check in the document if you would like remove it.", warning.Message)
            Assert.Equal(ErrorSeverity.Warning, warning.Severity)
            Assert.Empty(_processor.GetWorkFlowRemovalValidationItems(Tuple.Create(50112, "2024-112")))

            ' Removal leaves the checked-out document in its Verify task. The free document leaves
            ' workflow, and its current state shows TaskId 0.
            _processor.RemoveFromWorkFlow(50111)
            _processor.RemoveFromWorkFlow(50112)
            Assert.Equal("Verify", _processor.GetDocumentCurrentState(50111).TaskName)
            Assert.Equal(0, _processor.GetDocumentCurrentState(50112).TaskId)
        End Sub

        <Fact>
        Public Sub TasksSchemasOptionsAndAccess()
            Dim task = _Queue(50121)
            ' These rows give user 50160 access to the task and add a confidence level for the
            ' lookup below.
            _db.Insert(New WorkflowTaskUserEntity With {.TaskId = task.TaskId, .UserId = 50160}, New AutoIndexConfidence With {.Name = "High", .Threshold = 0.9D})
            ' The instrument points at the task's schema through ERecordingSchemaId, which the
            ' schema lookup by instrument follows.
            Dim instrument As New InstrumentEntity With {.Name = "eRecorded deed", .ERecordingSchemaId = task.WorkflowSchemaId}
            _db.Insert(instrument)

            Assert.True(_processor.UserHasAccess(task.TaskId, 50160))
            Assert.False(_processor.UserHasAccess(task.TaskId, 50161))
            Assert.Equal(1, _processor.GetWorkflowTasks(New WorkflowTaskCriteria With {.WorkflowSchemaId = task.WorkflowSchemaId}).Single().PendingCount)
            Dim schemas = _processor.GetSchemasForDropDown(New WorkflowSchemaCriteria With {.AddBlankItem = True})
            ' The blank item shows empty text and value 0.
            Assert.Equal({"", "0"}, {schemas(0).DisplayText, schemas(0).Value.ToString()})
            Assert.Contains(task.WorkflowSchemaId, schemas.Select(Function(s) s.Value))
            Assert.Equal(task.WorkflowSchemaId, _processor.GetWorkflowSchemaEntityByInstrument(instrument.InstrumentId).WorkflowSchemaId)
            Assert.Contains("High", _processor.GetAutoIndexConfidences().Select(Function(c) c.Name))

            ' An unset task option reads as an empty string, and of two saves the later value is
            ' the one read back.
            Assert.Equal("", _processor.GetTaskOptionValue("auto_assign", task.TaskId))
            _processor.SaveTaskOption(task.TaskId, "auto_assign", "yes")
            _processor.SaveTaskOption(task.TaskId, "auto_assign", "no")
            Assert.Equal("no", _processor.GetTaskOptionValue("auto_assign", task.TaskId))
        End Sub
    End Class

    <Collection("Database")>
    Public Class CustomFieldsProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As CustomFieldsProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New CustomFieldsProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Fields built here pass the rules checked below: Text type, length 50 and the given sort.
        ''' </summary>
        Private Shared Function _Field(name As String, sort As Integer) As CustomField
            Return New CustomField With {.FieldName = name, .FieldType = "Text", .MaxLength = 50, .SortOrder = sort}
        End Function

        <Fact>
        Public Sub GroupSaveDiffsFieldsAndInstruments()
            Dim one As New InstrumentEntity With {.Name = "CF one"}
            Dim two As New InstrumentEntity With {.Name = "CF two"}
            Dim three As New InstrumentEntity With {.Name = "CF three"}
            _db.Insert(one, two, three)
            ' The first save has two fields and two instruments, and the edit below changes both
            ' lists.
            Dim group As New CustomFieldGroup With {.GroupName = "Parcel", .TabName = "Parcel info",
                .Fields = New List(Of CustomField) From {_Field("PIN", 1), _Field("Acres", 2)},
                .AssociatedInstruments = New List(Of AssociatedInstrument) From {New AssociatedInstrument With {.InstrumentId = one.InstrumentId}, New AssociatedInstrument With {.InstrumentId = two.InstrumentId}}}
            Assert.Empty(_processor.SaveCustomFieldGroup(group, True))
            Assert.True(group.FieldGroupId > 0)

            ' The saved group is edited in place: one field renamed, Acres dropped, Zoning added,
            ' and the instruments moved from one and two to two and three. The next save makes the
            ' stored group match.
            Dim saved = _processor.GetCustomFieldsGroupList().Single(Function(g) g.FieldGroupId = group.FieldGroupId)
            saved.Fields(0).FieldName = "Parcel number"
            saved.Fields.RemoveAt(1)
            saved.Fields.Add(_Field("Zoning", 3))
            saved.AssociatedInstruments = New List(Of AssociatedInstrument) From {New AssociatedInstrument With {.InstrumentId = two.InstrumentId}, New AssociatedInstrument With {.InstrumentId = three.InstrumentId}}
            Assert.Empty(_processor.SaveCustomFieldGroup(saved, True))

            Dim reread = _processor.GetCustomFieldsGroupList().Single(Function(g) g.FieldGroupId = group.FieldGroupId)
            Assert.Equal({"Parcel number", "Zoning"}, reread.Fields.Select(Function(f) f.FieldName))
            ' The instrument ids are sorted because their read-back order is not checked.
            Assert.Equal({two.InstrumentId, three.InstrumentId}, reread.AssociatedInstruments.Select(Function(i) i.InstrumentId).OrderBy(Function(i) i))

            _processor.DeleteCustomFieldGroup(reread)
            Assert.DoesNotContain(_processor.GetCustomFieldsGroupList(), Function(g) g.FieldGroupId = group.FieldGroupId)
            ' The link to a group is kept on the instrument row, and deleting the group clears it
            ' to Nothing.
            Assert.Null(New DocuProDB(_db.ConnectionString).Instruments.Find(two.InstrumentId).FieldGroupId)
        End Sub

        <Fact>
        Public Sub GroupValidationMessagesBlockTheSave()
            ' Saved with validation off, this group takes the name and tab that the next group
            ' reuses.
            _processor.SaveCustomFieldGroup(New CustomFieldGroup With {.GroupName = "Used group", .TabName = "Used tab", .Fields = New List(Of CustomField) From {_Field("A", 1)}}, False)
            Dim duplicate As New CustomFieldGroup With {.GroupName = "Used group", .TabName = "Used tab"}
            ' Three rules fire together, in this order: group name taken, tab name taken, and no
            ' fields.
            Assert.Equal({"Field Group name already exists. Please enter another name.", "Tab name already exists. Please enter a different label caption.",
                "Field groups must contain at least one custom field."}, _processor.SaveCustomFieldGroup(duplicate, True).Select(Function(v) v.Message))
            Assert.Equal(0, duplicate.FieldGroupId)
            ' A group name of a single space counts as blank, just like the empty tab name.
            Assert.Equal({"Please enter a field group name.", "Please enter a tab label caption.", "Field groups must contain at least one custom field."},
                _processor.SaveCustomFieldGroup(New CustomFieldGroup With {.GroupName = " ", .TabName = ""}, True).Select(Function(v) v.Message))
        End Sub

        <Fact>
        Public Sub FieldUsedOnADocumentCannotBeDeleted()
            ' A value row for field 50202 is enough to block its deletion, with no field row
            ' inserted at all.
            _db.Insert(New DocumentCustomFieldValueEntity With {.DocumentId = 50201, .CustomFieldId = 50202, .FieldValue = "x"})
            Assert.Equal({"This field cannot be deleted because it is used on a document."}, _processor.CanDeleteCustomField(50202).Select(Function(v) v.Message))
            Assert.Empty(_processor.CanDeleteCustomField(50203))
        End Sub

        <Fact>
        Public Sub FieldTypesAndFieldValidation()
            ' The True argument puts a blank entry first, and BooleanCheckBox is shown as "Check
            ' Box".
            Dim types = _processor.GetFieldDataTypes(True)
            Assert.Equal({"", "Text", "Number", "Currency", "Date", "BooleanCheckBox", "List"}, types.Select(Function(t) t.Value))
            Assert.Equal("Check Box", types(5).DisplayText)

            Dim blank As New CustomField With {.FieldName = " ", .SortOrder = 0}
            ' A whitespace name, sort order 0 and no field type give three messages, in this
            ' order.
            Assert.Equal({"Please enter a name for the field.", "Please enter a value for Sort Order greater than zero.", "Please choose a field type from the list."},
                _processor.ValidateCustomField(blank, New List(Of String), New List(Of Integer)).Select(Function(v) v.Message))
            Dim duplicate As New CustomField With {.FieldName = "pin", .SortOrder = 2, .FieldType = "Text", .MaxLength = 256}
            ' Names are compared regardless of case, so "pin" matches "PIN". Sort order 2 is
            ' already taken, and 256 is above the Text limit of 255.
            Assert.Equal({"Duplicate field name. Please rename this field.", "Duplicate sort order value. Please enter a new value.", "Please enter a value for MaxLength between 1 and 255."},
                _processor.ValidateCustomField(duplicate, New List(Of String) From {"PIN", "Acres"}, New List(Of Integer) From {1, 2}).Select(Function(v) v.Message))
            ' With sort order left unset, the message asks for an integer, unlike the explicit 0
            ' above. A List field with no values asks for semicolon-separated values, and "list"
            ' in lower case is still recognized.
            Assert.Equal({"Please enter an integer value for sort order.", "Please enter your list values separated by semicolons."},
                _processor.ValidateCustomField(New CustomField With {.FieldName = "Kind", .FieldType = "list"}, New List(Of String), New List(Of Integer)).Select(Function(v) v.Message))
            ' A Currency field needs no MaxLength, and sort order 4 is not yet taken.
            Assert.Empty(_processor.ValidateCustomField(New CustomField With {.FieldName = "Amount", .FieldType = "Currency", .SortOrder = 4}, New List(Of String), New List(Of Integer) From {1}))
        End Sub

        <Fact>
        Public Sub OlderClassOffersItsOwnTypesAndRules()
            Dim older As New CustomeFieldsProcessor(_db.ConnectionString)
            ' This processor offers a different set of types and, given False, no blank entry.
            Assert.Equal({"Text", "DocumentList", "List", "MultiList", "DateTime", "DateRange"}, older.GetFieldDataTypes(False).Select(Function(t) t.Value))
            ' A Text field needs a length from 1 to 255.
            Assert.Equal({"Please enter a value for MaxLength between 1 and 255."},
                older.ValidateCustomField(New CustomField With {.FieldName = "Note", .FieldType = "Text", .MaxLength = 0, .SortOrder = 1}, New List(Of String), New List(Of Integer)).Select(Function(v) v.Message))
            ' An unset MaxLength also gives exactly one message.
            Assert.Single(older.ValidateCustomField(New CustomField With {.FieldName = "Note", .FieldType = "Text", .SortOrder = 1}, New List(Of String), New List(Of Integer)))

            _processor.SaveCustomFieldGroup(New CustomFieldGroup With {.GroupName = "Older", .TabName = "Older tab", .Fields = New List(Of CustomField) From {_Field("B", 1)}}, False)
            ' A group saved through the newer processor is read and deleted by the older one, so
            ' both work on the same stored groups.
            Dim group = older.GetCustomFieldsGroupList().Single(Function(g) g.GroupName = "Older")
            older.DeleteCustomFieldGroup(group)
            Assert.DoesNotContain(older.GetCustomFieldsGroupList(), Function(g) g.GroupName = "Older")
        End Sub
    End Class
End Namespace
