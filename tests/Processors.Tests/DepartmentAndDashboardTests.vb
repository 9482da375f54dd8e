Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' This class shares the collection's database, so departments and counters persist between
    ''' tests. Assertions use Contains wherever other tests' departments may also appear.
    ''' </summary>
    <Collection("Database")>
    Public Class DepartmentProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As DepartmentProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New DepartmentProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Passing True runs validation, and any message blocks the save. The validation test below
        ''' also shows False saving a department that would fail a rule.
        ''' </summary>
        Private Function _Messages(department As Department) As IEnumerable(Of String)
            Return _processor.SaveDepartment(department, True).Select(Function(v) v.Message)
        End Function

        <Fact>
        Public Sub NewDepartmentIsSavedWithItsInstrumentsAndEditedByDiff()
            Dim department As New Department With {.Name = "Recorder", .UseAutoNumbering = True, .AutoDocumentNumberingFormat = "R-[YYYY]", .NextIncremental = 5,
                .Instruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.InstrumentId = 50801}, New DepartmentInstrument With {.InstrumentId = 50802}}}
            ' An empty message list means the department was saved. The generated DepartmentId is
            ' written back, and the instrument ids are read back in the order given.
            Assert.Empty(_processor.SaveDepartment(department, True))
            Assert.True(department.DepartmentId > 0)
            Assert.Equal({50801, 50802}, _processor.GetDepartment(department.DepartmentId).Instruments.Select(Function(i) i.InstrumentId))

            ' The second save keeps 50802, drops 50801 and adds 50803, so the stored instruments
            ' end up equal to the new list. The rename is saved in the same call.
            department.Instruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.InstrumentId = 50802}, New DepartmentInstrument With {.InstrumentId = 50803}}
            department.Name = "Recorder of Deeds"
            Assert.Empty(_processor.SaveDepartment(department, True))
            Dim saved = _processor.GetDepartment(department.DepartmentId)
            Assert.Equal({50802, 50803}, saved.Instruments.Select(Function(i) i.InstrumentId))
            Assert.Equal("Recorder of Deeds", _processor.GetDepartmentName(department.DepartmentId))
            Assert.Contains(_processor.GetDepartmentsList(), Function(d) d.Name = "Recorder of Deeds")
        End Sub

        <Fact>
        Public Sub EachValidationRuleHasItsMessageAndBlocksTheSave()
            _processor.SaveDepartment(New Department With {.Name = "Taken"}, True)

            ' Four rules fire at once, in this order: duplicate name, auto numbering without a
            ' format, no next incremental, and the search validation date flag without a date.
            ' DepartmentId staying 0 shows that nothing was written.
            Dim department As New Department With {.Name = "Taken", .UseAutoNumbering = True, .ShowOtherValidatedDateOnSearch = True}
            Assert.Equal({"Department name already exists. Please enter another name.", "You must enter a format for the Document Number.",
                "You must enter the next available incremental.", "You must enter a validation date for the search screen."}, _Messages(department))
            Assert.Equal(0, department.DepartmentId)

            ' Resetting at the start of the year is refused unless some auto number option is on.
            Dim resetOnly As New Department With {.Name = "Reset only", .ResetIncrementalAtStartOfYear = True}
            Assert.Equal({"You must select one of the Auto Number options in order to use the Reset Incremental option."}, _Messages(resetOnly))

            ' Auto numbering for direct indexing also needs a bracketed format. Reversed brackets
            ' and missing brackets both fail, and NextIncremental is set so that only the format
            ' message appears.
            For Each numberFormat In {"DOC-]YYYY[", "DOC-YYYY"}
                Dim badFormat As New Department With {.Name = "Format " & numberFormat, .UseAutoNumberingForDirectIndexing = True, .AutoDocumentNumberingFormat = numberFormat, .NextIncremental = 1}
                Assert.Equal({"Format must be enclosed in square brackets."}, _Messages(badFormat))
            Next
            ' With validation off, the same department is saved despite the reset rule.
            Assert.Empty(_processor.SaveDepartment(resetOnly, False))
            Assert.True(resetOnly.DepartmentId > 0)
        End Sub

        <Fact>
        Public Sub DeleteIsBlockedWhileDocumentsUsersOrInstrumentsUseIt()
            Dim busy As New Department With {.Name = "Busy", .Instruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.InstrumentId = 50809}}}
            Dim idle As New Department With {.Name = "Idle"}
            _processor.SaveDepartment(busy, False)
            _processor.SaveDepartment(idle, False)
            ' Busy has one document, one user and one instrument, giving one blocking reason each.
            ' Idle owns only an option row, which does not block deletion and is removed along
            ' with the department.
            _db.Insert(New DocumentEntity With {.DocumentNumber = "D-1", .DepartmentId = busy.DepartmentId},
                       New UserDepartmentEntity With {.UserId = 9101, .DepartmentId = busy.DepartmentId},
                       New OptionEntity With {.OptionKey = "dept_printer", .OptionValue = "P1", .DepartmentId = idle.DepartmentId})

            ' All three reasons are returned together, in the order documents, users, instruments.
            Assert.Equal({"This department is associated with one or more documents and cannot be deleted.",
                "This department is associated with one or more users and cannot be deleted.",
                "This department is associated with one or more instruments and cannot be deleted."},
                _processor.DeleteDepartmentAlongWithOptions(busy.DepartmentId).Select(Function(v) v.Message))
            Assert.NotNull(_processor.GetDepartment(busy.DepartmentId))

            Assert.Empty(_processor.DeleteDepartmentAlongWithOptions(idle.DepartmentId))
            Assert.Null(_processor.GetDepartment(idle.DepartmentId))
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.False(context.Options.Any(Function(o) o.DepartmentId = idle.DepartmentId))
            End Using
        End Sub

        <Fact>
        Public Sub PickListsAndFeeStructure()
            Dim fees As New FeeStructure With {.Name = "Deeds", .IsActive = True, .FeeItems = New List(Of FeeItem) From {New FeeItem With {.Name = "Pages", .Formula = "[pages] * 1"}}}
            ' The insert writes FeeStructureId back before the department's instrument links to
            ' it.
            _db.Insert(fees)
            Dim department As New Department With {.Name = "Fees dept",
                .Instruments = New List(Of DepartmentInstrument) From {New DepartmentInstrument With {.InstrumentId = 50841, .FeeStructureId = fees.FeeStructureId}}}
            _processor.SaveDepartment(department, False)

            Dim feeStructure = _processor.GetFeeStructureForDepartmentAndInstrument(department.DepartmentId, 50841)
            Assert.Equal("Deeds", feeStructure.Name)
            Assert.Equal("[pages] * 1", feeStructure.FeeItems.Single().Formula)
            ' An instrument the department does not list returns Nothing rather than an empty
            ' structure.
            Assert.Null(_processor.GetFeeStructureForDepartmentAndInstrument(department.DepartmentId, 50842))

            Dim items = _processor.GetDepartmentsForSelection(New DepartmentCriteria With {.IncludeAdditionalItemFirst = True})
            ' The extra first item has value 0 and empty text, and comes ahead of the real
            ' departments.
            Assert.Equal(0, items(0).Value)
            Assert.Equal("", items(0).DisplayText)
            Assert.Contains("Fees dept", items.Select(Function(i) i.DisplayText))

            ' The grid rows come back as untyped objects, so their properties are read by name
            ' through late binding. Selected marks the departments that list instrument 50841.
            Dim grid = CType(_processor.GetDepartmentsForEditInstrumentFormGrid(50841), IEnumerable).Cast(Of Object)()
            Dim row = grid.Single(Function(r) CStr(CallByName(r, "Name", CallType.Get)) = "Fees dept")
            Assert.True(CBool(CallByName(row, "Selected", CallType.Get)))
        End Sub

        <Fact>
        Public Sub DocumentNumberCounters()
            Dim yearly As New Department With {.Name = "Yearly", .UseAutoNumbering = True, .ResetIncrementalAtStartOfYear = True, .NextIncremental = 40}
            Dim steady As New Department With {.Name = "Steady", .UseAutoNumbering = True, .NextIncremental = 7}
            _processor.SaveDepartment(yearly, False)
            _processor.SaveDepartment(steady, False)

            ' One increment moves Steady from 7 to 8.
            _processor.IncrementDepartmentNextAvailableDocumentNumber(steady.DepartmentId)
            Assert.Equal(8, _processor.GetDepartment(steady.DepartmentId).NextIncremental)
            Assert.Contains("Yearly", _processor.GetDepartmentsThatResetIncrementalAnnually())
            Assert.DoesNotContain("Steady", _processor.GetDepartmentsThatResetIncrementalAnnually())
            ' The reset touches only departments flagged to reset yearly: Yearly drops from 40 to
            ' 1, while Steady keeps 8.
            _processor.ResetNextAvailableDocumentNumberForApplicableDepartments()
            Assert.Equal(1, _processor.GetDepartment(yearly.DepartmentId).NextIncremental)
            Assert.Equal(8, _processor.GetDepartment(steady.DepartmentId).NextIncremental)
        End Sub
    End Class

    <Collection("Database")>
    Public Class DashboardProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As DashboardProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New DashboardProcessor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub DashboardIsValidatedSavedAndDeleted()
            Dim dashboard As New DashboardEntity With {.Name = "Cashier"}
            ' The first save writes the new Id back. The second save, on the same Id, updates
            ' IsShared in place.
            Assert.Empty(_processor.SaveDashboard(dashboard))
            Assert.True(dashboard.Id > 0)
            dashboard.IsShared = True
            Assert.Empty(_processor.SaveDashboard(dashboard))
            Assert.True(_processor.GetDashboardById(dashboard.Id).IsShared)
            ' The 0 excludes no dashboard from the check, so the saved one is found.
            Assert.True(_processor.DoesDashboardNameExist("Cashier", 0))

            Dim duplicate As New DashboardEntity With {.Name = "Cashier"}
            ' A clashing name blocks the save and Id stays 0L. The two spaces in the message are
            ' part of the expected text.
            Assert.Equal({"A dashboard with that name already exists.  Please enter a different name."}, _processor.SaveDashboard(duplicate).Select(Function(v) v.Message))
            Assert.Equal(0L, duplicate.Id)
            ' ValidateDashboard runs the rules without saving, and a name made only of whitespace
            ' is rejected.
            Assert.Equal({"Please enter a valid name for the new dashboard."}, _processor.ValidateDashboard(New DashboardEntity With {.Name = " "}).Select(Function(v) v.Message))

            _processor.DeleteDashboard(dashboard.Id)
            Assert.Null(_processor.GetDashboardById(dashboard.Id))
        End Sub

        <Fact>
        Public Sub DashboardsAUserSeesFollowThePermissions()
            ' The rows cover owned, shared and private dashboards of two owners, plus one
            ' dashboard with no owner, so each visibility rule has a case.
            _db.Insert(New DashboardEntity With {.Name = "County Dashboard"}, New DashboardEntity With {.Name = "Zeta mine", .OwnerUserId = 9601},
                       New DashboardEntity With {.Name = "Alpha shared", .OwnerUserId = 9602, .IsShared = True},
                       New DashboardEntity With {.Name = "Private other", .OwnerUserId = 9602})
            ' User 9601's role grants viewing shared dashboards and adding new ones. User 9603's
            ' role grants only dash_view_default_dashboard.
            _db.Insert(New UserRoleEntity With {.UserId = 9601, .RoleId = 61}, New UserRoleEntity With {.UserId = 9603, .RoleId = 62},
                       New RolePermissionEntity With {.RoleId = 61, .SecurityKey = "dash_view_shared"},
                       New RolePermissionEntity With {.RoleId = 61, .SecurityKey = "dash_add_dashboard"},
                       New RolePermissionEntity With {.RoleId = 62, .SecurityKey = "dash_view_default_dashboard"})

            ' 9601 sees its own dashboard and the shared one, but neither the unowned one nor
            ' another user's private one.
            Dim dashboards = _processor.GetUserDashboardList(9601)
            Dim names = dashboards.Select(Function(d) d.Name).ToList()
            Assert.Contains("Alpha shared", names)
            Assert.Contains("Zeta mine", names)
            Assert.DoesNotContain("County Dashboard", names)
            Assert.DoesNotContain("Private other", names)
            ' Every name except the last is in alphabetical order, so "Alpha shared" precedes
            ' "Zeta mine". The add permission appends "Add New..." at the end, with Id -1.
            Assert.Equal(names.Take(names.Count - 1).OrderBy(Function(n) n), names.Take(names.Count - 1))
            Assert.Equal("Add New...", names.Last())
            Assert.Equal(-1L, dashboards.Last().Id)
            ' Without the add or view-shared permissions, 9603 gets the unowned dashboard but no
            ' shared one and no add item.
            Dim other = _processor.GetUserDashboardList(9603).Select(Function(d) d.Name).ToList()
            Assert.Contains("County Dashboard", other)
            Assert.DoesNotContain("Alpha shared", other)
            Assert.DoesNotContain("Add New...", other)
        End Sub

        <Fact>
        Public Sub WidgetCategoriesAndIds()
            Dim clock As New WidgetEntity With {.Name = "Clock", .InternalKey = 701}
            Dim alerts As New WidgetEntity With {.Name = "Alerts", .InternalKey = 702}
            _db.Insert(New WidgetCategory With {.Name = "Time", .Widgets = New List(Of WidgetEntity) From {clock}})
            ' The clock row is loaded with Find in a second context, so "Office" links the
            ' existing widget instead of inserting a copy. Clock then belongs to two categories.
            Using context As New DocuProDB(_db.ConnectionString)
                Dim clockRow = context.Widgets.Find(clock.Id)
                context.WidgetCategories.Add(New WidgetCategory With {.Name = "Office", .Widgets = New List(Of WidgetEntity) From {clockRow, alerts}})
                context.SaveChanges()
            End Using

            ' With IncludeAllCategory, an "All" category comes first. It lists each widget once,
            ' even though Clock sits in two categories, with widgets ordered by name.
            Dim categories = _processor.GetWidgetCategories(New DashboardCriteria With {.IncludeAllCategory = True})
            Assert.Equal("All", categories(0).Name)
            Assert.Equal(1, categories(0).Widgets.Where(Function(w) w.Id = clock.Id).Count())
            Assert.Equal(categories(0).Widgets.OrderBy(Function(w) w.Name).Select(Function(w) w.Id), categories(0).Widgets.Select(Function(w) w.Id))
            Assert.NotEqual("All", _processor.GetWidgetCategories(New DashboardCriteria())(0).Name)
            Assert.Equal(clock.Id, _processor.GetWidgetIdFromName("Clock"))
            Assert.Equal(alerts.Id, _processor.GetWidgetIdFromInternalKey(702))
        End Sub

        <Fact>
        Public Sub UserWidgetsReplaceTheDefaultLayout()
            Dim widget As New WidgetEntity With {.Name = "Receipts today", .InternalKey = 711}
            Dim other As New WidgetEntity With {.Name = "Documents today", .InternalKey = 712}
            Dim dashboard As New DashboardEntity With {.Name = "Layout"}
            _db.Insert(widget, other, dashboard)
            ' A Nothing user id saves the dashboard's default layout, which any user without a
            ' layout of their own then receives.
            _processor.SaveUserDashboardWidgets(New List(Of UserDashboardWidgetEntity) From {
                New UserDashboardWidgetEntity With {.DashboardId = dashboard.Id, .WidgetId = widget.Id, .Position = 1},
                New UserDashboardWidgetEntity With {.DashboardId = dashboard.Id, .WidgetId = other.Id, .Position = 2}}, dashboard.Id, Nothing)
            Assert.Equal(2, _processor.GetUserDashboardWidgets(9611, CInt(dashboard.Id)).Count)
            Assert.True(_processor.IsWidgetNameUsed("Documents today", dashboard.Id))

            ' 9611's own layout replaces the default only for 9611. 9611 gets one widget, 9612
            ' still gets the two defaults, and the dashboard now holds 2 default rows plus 1 user
            ' row, making 3.
            _processor.SaveUserDashboardWidgets(New List(Of UserDashboardWidgetEntity) From {
                New UserDashboardWidgetEntity With {.DashboardId = dashboard.Id, .WidgetId = other.Id, .UserId = 9611, .Position = 1}}, dashboard.Id, 9611)
            Assert.Equal({"Documents today"}, _processor.GetUserDashboardWidgets(9611, CInt(dashboard.Id)).Select(Function(w) w.WidgetName))
            Assert.Equal(2, _processor.GetUserDashboardWidgets(9612, CInt(dashboard.Id)).Count)
            Assert.Equal(3, _processor.GetDashboardWidgets(dashboard.Id).Count)

            ' An empty list for 9611 leaves the dashboard with no widget rows at all, defaults
            ' included.
            _processor.SaveUserDashboardWidgets(New List(Of UserDashboardWidgetEntity), dashboard.Id, 9611)
            Assert.Empty(_processor.GetDashboardWidgets(dashboard.Id))
        End Sub
    End Class

    <Collection("Database")>
    Public Class CheckoutAndPublicPrintingTests
        Private ReadOnly _db As DatabaseFixture

        Public Sub New(db As DatabaseFixture)
            _db = db
        End Sub

        <Fact>
        Public Sub ItemsAreCheckedOutAndIn()
            Dim processor As New CheckoutProcessor(_db.ConnectionString)
            ' Checking out the same item again with the same values leaves a single checkout row
            ' for item 901, as the Single check below confirms.
            processor.CheckOut(901, 2, 1, "WS1", "Indexing")
            processor.CheckOut(901, 2, 1, "WS1", "Indexing")
            ' Asked with other user and workstation values, the item reads as checked out and
            ' reports the holder's workstation, WS1. Asked with the holder's own values, it does
            ' not.
            Assert.True(processor.IsCheckedOut(901, 2, 5, "WS5", "Indexing").IsCheckedOut)
            Assert.Equal("WS1", processor.IsCheckedOut(901, 2, 5, "WS5", "Indexing").Workstation)
            Assert.False(processor.IsCheckedOut(901, 2, 1, "WS1", "Indexing").IsCheckedOut)
            Assert.Single(processor.GetCheckouts(), Function(c) c.ItemId = 901)

            processor.CheckIn(901, 2, 1, "WS1", "Indexing")
            Assert.False(processor.IsCheckedOut(901, 2, 5, "WS5", "Indexing").IsCheckedOut)

            processor.CheckOut(902, 2, 1, "WS1", "Indexing")
            processor.CheckOut(902, 2, 3, "WS3", "Scanning")
            ' The two-argument check-in releases the item whichever holder and module took it, so
            ' both checkouts of 902 are gone afterwards.
            processor.CheckIn(902, 2)
            Assert.DoesNotContain(processor.GetCheckouts(), Function(c) c.ItemId = 902)

            processor.CheckOut(903, 2, 1, "WS1", "Indexing")
            processor.DeleteCheckout(processor.GetCheckouts().Single(Function(c) c.ItemId = 903).CheckoutId)
            Assert.DoesNotContain(processor.GetCheckouts(), Function(c) c.ItemId = 903)
        End Sub

        <Fact>
        Public Sub PublicPrintingDepartmentAccessFollowsTheOption()
            Dim processor As New PublicPrintingProcessor(_db.ConnectionString)
            Dim utilities As New UtilitiesProcessor(_db.ConnectionString)
            ' With no public printing option set, the result carries department id 0 and no
            ' department name.
            Dim none = processor.DoesUserHaveAccessToPublicPrintingDepartment(1)
            Assert.Equal(0L, none.PublicPrintingDepartmentId)
            Assert.Null(none.PublicPrintingDepartmentName)

            ' An option value that is not a department id still yields no name.
            utilities.SetOption(New OptionCriteria("public_printing_department") With {.OptionValue = "Public"})
            Assert.Null(processor.DoesUserHaveAccessToPublicPrintingDepartment(1).PublicPrintingDepartmentName)

            Dim department As New Department With {.Name = "Public printing"}
            Call New DepartmentProcessor(_db.ConnectionString).SaveDepartment(department, False)
            ' Only user 9921 is linked to the new department, so 9922 is refused once the option
            ' holds the department's id.
            _db.Insert(New UserDepartmentEntity With {.UserId = 9921, .DepartmentId = department.DepartmentId})
            utilities.SetOption(New OptionCriteria("public_printing_department") With {.OptionValue = department.DepartmentId.ToString()})

            Dim allowed = processor.DoesUserHaveAccessToPublicPrintingDepartment(9921)
            Assert.True(allowed.CanAccessPublicPrintingDepartment)
            Assert.Equal("Public printing", allowed.PublicPrintingDepartmentName)
            Assert.False(processor.DoesUserHaveAccessToPublicPrintingDepartment(9922).CanAccessPublicPrintingDepartment)
        End Sub
    End Class
End Namespace
