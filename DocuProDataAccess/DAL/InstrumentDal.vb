Imports DocuProCommon.Criteria
Imports DocuProCommon.DocumentAPI
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    Public Class InstrumentDal
        Inherits DalBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passes the connection string on to the base class. Every method below opens and disposes
        ''' of its own context.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Instruments"
        ''' <summary>
        ''' The instrument with its department links (and, when asked, its group memberships); Nothing when there is none.
        ''' </summary>
        Public Function GetInstrumentEntity(instrumentId As Integer, includeInstrumentGroups As Boolean) As InstrumentEntity
            Using context = CreateContext()
                ' Loaded detached, so the department and group lists assigned below are plain
                ' lists on a detached object.
                Dim instrument = context.Instruments.AsNoTracking().FirstOrDefault(Function(i) i.InstrumentId = instrumentId)
                If instrument Is Nothing Then Return Nothing
                ' The department links are read straight from their table by InstrumentId rather
                ' than through a navigation property. This takes a second query.
                instrument.DepartmentInstruments = context.DepartmentInstruments.AsNoTracking().Where(Function(l) l.InstrumentId = instrumentId).ToList()
                If includeInstrumentGroups Then
                    ' When includeInstrumentGroups is False, this method loads no group
                    ' memberships.
                    instrument.InstrumentGroups = context.Set(Of InstrumentGroupInstrumentEntity)().AsNoTracking().Where(Function(g) g.InstrumentId = instrumentId).ToList()
                End If
                Return instrument
            End Using
        End Function

        Public Function GetInstrumentByName(instrumentName As String) As InstrumentEntity
            Using context = CreateContext()
                ' The query selects only the id. FirstOrDefault on an Integer gives 0 when no name
                ' matches, so 0 means "not found". Because no order is given, when names are
                ' duplicated, whichever row the database returns first is used.
                Dim id = context.Instruments.Where(Function(i) i.Name = instrumentName).Select(Function(i) i.InstrumentId).FirstOrDefault()
                ' GetInstrumentEntity opens a second context while this one is still open, and
                ' loads the full instrument with its department links but not its groups.
                Return If(id = 0, Nothing, GetInstrumentEntity(id, False))
            End Using
        End Function

        ''' <summary>
        ''' Inserts the instrument with its department links and groups; its new id is written back.
        ''' </summary>
        Public Sub AddInstrument(instrument As InstrumentEntity)
            ' The instrument is saved first, so the new id written back to it is there for
            ' _SaveLinks to stamp onto each link and membership.
            SaveEntity(instrument, EntityState.Added)
            _SaveLinks(instrument)
        End Sub

        ''' <summary>
        ''' Updates the instrument, adds its new department links and groups and updates the others.
        ''' </summary>
        Public Sub UpdateInstrument(instrument As InstrumentEntity)
            SaveEntity(instrument, EntityState.Modified)
            ' Links and memberships with id 0 are added and the rest are updated. Entries dropped
            ' from the lists are not deleted here; DeleteDepartmentInstrument and
            ' DeleteInstrumentGroupInstrument do that.
            _SaveLinks(instrument)
        End Sub

        Public Sub DeleteInstrument(instrumentId As Integer)
            Using context = CreateContext()
                ' Group memberships are removed together with the instrument in one SaveChanges.
                ' Department links are not removed here; DeleteDepartmentInstrumentsForInstrument
                ' handles them.
                context.Set(Of InstrumentGroupInstrumentEntity)().RemoveRange(context.Set(Of InstrumentGroupInstrumentEntity)().Where(Function(g) g.InstrumentId = instrumentId))
                ' RemoveRange over a query loads the matching row first, so an unknown id removes
                ' nothing.
                context.Instruments.RemoveRange(context.Instruments.Where(Function(i) i.InstrumentId = instrumentId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Empties the instruments table (data conversion).
        ''' </summary>
        Public Sub TruncateInstrumentsTable()
            Using context = CreateContext()
                ' Empties the whole table, unlike DeleteInstrument, and touches no related table.
                context.Database.ExecuteSqlCommand("TRUNCATE TABLE `Instruments`")
            End Using
        End Sub

        Public Function IsInstrumentNameUsed(name As String, instrumentId As Integer) As Boolean
            ' The instrument's own id is excluded, so saving an instrument with its current name
            ' is not a clash. With 0 for an unsaved instrument, every row counts.
            Return AnyRow(Of InstrumentEntity)(Function(i) i.Name = name AndAlso i.InstrumentId <> instrumentId)
        End Function

        ''' <summary>
        ''' True when another instrument has the code; a blank code is never used.
        ''' </summary>
        Public Function IsInstrumentCodeUsed(code As String, instrumentId As Integer) As Boolean
            ' Blank codes return before any query, so several instruments may all have no code.
            If String.IsNullOrWhiteSpace(code) Then Return False
            Return AnyRow(Of InstrumentEntity)(Function(i) i.Code = code AndAlso i.InstrumentId <> instrumentId)
        End Function

        Public Function IsInstrumentAssociatedWithReceipts(instrumentId As Integer) As Boolean
            ' True as soon as one receipt item names the instrument. Used to tell whether the
            ' instrument is referenced elsewhere.
            Return AnyRow(Of ReceiptItemEntity)(Function(r) r.InstrumentId = instrumentId)
        End Function

        Public Function IsInstrumentAssociatedWithDocuments(instrumentId As Integer) As Boolean
            Return AnyRow(Of DocumentInstrumentEntity)(Function(d) d.InstrumentId = instrumentId)
        End Function

        ''' <summary>
        ''' True when an eRecording instrument (active, ERecord set) has the code.
        ''' </summary>
        Public Function IsInstrumentCodeValidERecordingInstrument(instrumentCode As String) As Boolean
            ' The code must match, ERecord must be True, and Active must not be False.
            Return AnyRow(Of InstrumentEntity)(Function(i) i.Code = instrumentCode AndAlso i.ERecord = True AndAlso i.Active <> False)
        End Function

        Public Function IsInstrumentDocumentType(instrumentId As Integer) As Boolean
            ' Also False when no instrument has the id.
            Return AnyRow(Of InstrumentEntity)(Function(i) i.InstrumentId = instrumentId AndAlso i.IsDocumentType = True)
        End Function

        ''' <summary>
        ''' True when the instrument's book type assigns book and page automatically.
        ''' </summary>
        Public Function DoesInstrumentUseAutoBook(instrumentId As Integer) As Boolean
            Using context = CreateContext()
                ' BookTypeId is nullable, so the book type's key is cast to Integer? to match it.
                ' An instrument with no book type, or an unknown id, joins nothing and gives
                ' False.
                Return context.Instruments.Where(Function(i) i.InstrumentId = instrumentId).
                    Join(context.Set(Of BookTypeEntity)(), Function(i) i.BookTypeId, Function(b) CType(b.BookTypeId, Integer?), Function(i, b) b).Any(Function(b) b.AutoBook)
            End Using
        End Function

        Public Function GetInstrumentCount() As Integer
            Using context = CreateContext()
                Return context.Instruments.Count()
            End Using
        End Function

        Public Function GetDuplicatedInstrumentNames() As List(Of String)
            Using context = CreateContext()
                ' The grouping runs in the database, so whether names differing only in case count
                ' as duplicates follows the column's collation. Each duplicated name is listed
                ' once, in order.
                Return context.Instruments.GroupBy(Function(i) i.Name).Where(Function(g) g.Count() > 1).Select(Function(g) g.Key).OrderBy(Function(n) n).ToList()
            End Using
        End Function

        Public Function GetInstrumentsForDocumentAPI() As List(Of APIInstrument)
            Using context = CreateContext()
                ' Instruments whose Active is False are left out, and the rest are ordered by
                ' name.
                Return context.Instruments.Where(Function(i) i.Active <> False).OrderBy(Function(i) i.Name).
                    Select(Function(i) New APIInstrument With {.InstrumentId = i.InstrumentId, .Name = i.Name, .Code = i.Code, .IsDocumentType = i.IsDocumentType = True}).ToList()
            End Using
        End Function

        Public Function GetInstrumentsForSelection(criteria As InstrumentCriteria) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' AsEnumerable moves the work into memory before the StandardComboBoxItem
                ' constructor is called, because a query projection can only use parameterless
                ' construction.
                Return _Instruments(context, criteria).AsEnumerable().Select(Function(i) New StandardComboBoxItem(i.InstrumentId, i.Name)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The instrument grid: each instrument with its three report formats.
        ''' </summary>
        Public Function GetInstrumentListing(criteria As InstrumentCriteria) As List(Of InstrumentListItem)
            Using context = CreateContext()
                ' The whole instrument-to-report link table is read once, so the three lookups per
                ' instrument below run in memory instead of as a query per row.
                Dim formats = context.Set(Of InstrumentTypeReportDefinitionEntity)().ToList()
                ' Returns Nothing when the instrument has no link for that report type. For
                ' example, instrument 7 linked to definition 40 for CPLData gets 40 as its
                ' ConcealedPistolLicenseRenewalFormatId and Nothing for both business registration
                ' formats.
                Dim format = Function(instrumentId As Integer, reportType As ReportTypes) formats.
                    Where(Function(f) f.InstrumentId = instrumentId AndAlso f.ReportType = reportType).Select(Function(f) CType(f.ReportDefinitionId, Integer?)).FirstOrDefault()
                ' GetValueOrDefault turns each nullable flag's Nothing into False. ReceiptItemOnly
                ' is the inverse of IsDocumentType, so an instrument whose IsDocumentType is
                ' Nothing is listed as receipt-item only.
                Return _Instruments(context, criteria).AsEnumerable().Select(Function(i) New InstrumentListItem With {
                    .InstrumentID = i.InstrumentId, .InstrumentName = i.Name, .InstrumentCode = i.Code, .Active = i.Active.GetValueOrDefault(),
                    .ReceiptItemOnly = Not i.IsDocumentType.GetValueOrDefault(), .BookTypeID = i.BookTypeId, .CustomFieldGroupId = i.FieldGroupId,
                    .WorkflowSchemaID = i.WorkflowSchemaId, .ERecordingSchemaID = i.ERecordingSchemaId, .UseInstrumentsLabelDefinitions = i.HasLabelsDefined.GetValueOrDefault(),
                    .CanRelease = i.CanRelease.GetValueOrDefault(), .RestrictFromPublic = i.Restricted.GetValueOrDefault(), .ExportToIDoc = i.ExportToiDoc.GetValueOrDefault(),
                    .AllowInERecording = i.ERecord.GetValueOrDefault(), .GrantorLabel = i.Party1, .GranteeLabel = i.Party2, .PrimaryDocumentLabel = i.DocLabel,
                    .SecondaryDocumentLabel = i.DocumentLabel2, .ConcealedPistolLicenseRenewalFormatId = format(i.InstrumentId, ReportTypes.CPLData),
                    .BusinessRegistrationFormFormatId = format(i.InstrumentId, ReportTypes.BusinessRegistrationData),
                    .BusinessRegistrationRenewalFormFormatId = format(i.InstrumentId, ReportTypes.BusinessRegistrationRenewalData)}).ToList()
            End Using
        End Function

        Private Shared Function _Instruments(context As DocuProDB, criteria As InstrumentCriteria) As IQueryable(Of InstrumentEntity)
            Dim instruments = context.Instruments.AsNoTracking()
            ' Criteria may be Nothing, which gives every instrument. Only ActiveOnly drops the
            ' instruments whose Active is False.
            If criteria IsNot Nothing AndAlso criteria.ActiveOnly Then instruments = instruments.Where(Function(i) i.Active <> False)
            Return instruments.OrderBy(Function(i) i.Name)
        End Function
#End Region

#Region "Book types, custom field groups, books and volumes"
        Public Function GetInstrumentIDsAssciatedToBookType(bookTypeID As Integer) As List(Of Integer)
            Using context = CreateContext()
                ' Ids come back in ascending order. A book type with no instruments gives an empty
                ' list.
                Return context.Instruments.Where(Function(i) i.BookTypeId = bookTypeID).Select(Function(i) i.InstrumentId).OrderBy(Function(i) i).ToList()
            End Using
        End Function

        Public Function GetInstrumentIDsAssciatedToCustomFieldGroup(fieldGroupId As Integer) As List(Of Integer)
            Using context = CreateContext()
                Return context.Instruments.Where(Function(i) i.FieldGroupId = fieldGroupId).Select(Function(i) i.InstrumentId).OrderBy(Function(i) i).ToList()
            End Using
        End Function

        Public Function GetBookTypeAssociatedInstrumentsList() As List(Of AssociatedInstrument)
            ' A BookTypeId of 0 is treated the same as Nothing: no association.
            Return _AssociatedInstruments(Function(i) i.BookTypeId.HasValue AndAlso i.BookTypeId.Value <> 0)
        End Function

        Public Function GetCustomFieldGroupAssociatedInstrumentsList() As List(Of AssociatedInstrument)
            ' A FieldGroupId of 0 is treated the same as Nothing: no association.
            Return _AssociatedInstruments(Function(i) i.FieldGroupId.HasValue AndAlso i.FieldGroupId.Value <> 0)
        End Function

        Public Sub ClearFieldGroupId(instrumentId As Integer)
            ' Stores Nothing rather than 0, so the instrument drops out of
            ' GetCustomFieldGroupAssociatedInstrumentsList.
            _SetFieldGroupId(instrumentId, Nothing)
        End Sub

        Public Sub UpdateFieldGroupId(instrumentId As Integer, fieldGroupId As Integer)
            _SetFieldGroupId(instrumentId, fieldGroupId)
        End Sub

        ''' <summary>
        ''' The books documents were recorded in, in order.
        ''' </summary>
        Public Function GetBooksForDropDown() As List(Of String)
            Using context = CreateContext()
                ' Only non-empty books are kept, each once. They are sorted as text by the
                ' database, so "10" comes before "9".
                Return context.Set(Of DocumentInstrumentEntity)().Where(Function(d) d.Book IsNot Nothing AndAlso d.Book <> "").
                    Select(Function(d) d.Book).Distinct().OrderBy(Function(b) b).ToList()
            End Using
        End Function

        Public Function GetVolumesForDropDown() As List(Of String)
            Using context = CreateContext()
                ' Same as GetBooksForDropDown, but for the VolCert column.
                Return context.Set(Of DocumentInstrumentEntity)().Where(Function(d) d.VolCert IsNot Nothing AndAlso d.VolCert <> "").
                    Select(Function(d) d.VolCert).Distinct().OrderBy(Function(v) v).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The filter is an expression rather than a delegate, so it is translated into the SQL
        ''' WHERE instead of running over every row in memory.
        ''' </summary>
        Private Function _AssociatedInstruments(filter As Expressions.Expression(Of Func(Of InstrumentEntity, Boolean))) As List(Of AssociatedInstrument)
            Using context = CreateContext()
                Return context.Instruments.Where(filter).OrderBy(Function(i) i.Name).
                    Select(Function(i) New AssociatedInstrument With {.InstrumentId = i.InstrumentId, .InstrumentName = i.Name, .BookTypeId = i.BookTypeId, .FieldGroupId = i.FieldGroupId}).ToList()
            End Using
        End Function

        Private Sub _SetFieldGroupId(instrumentId As Integer, fieldGroupId As Integer?)
            Using context = CreateContext()
                ' Find returns a tracked entity, so changing FieldGroupId is enough for
                ' SaveChanges to write it. An unknown id returns without saving.
                Dim instrument = context.Instruments.Find(instrumentId)
                If instrument Is Nothing Then Return
                instrument.FieldGroupId = fieldGroupId
                context.SaveChanges()
            End Using
        End Sub
#End Region

#Region "Groups, departments and fee structures"
        Public Function GetInstrumentGroupComboBoxItems() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' Sorting runs in the database. Only the constructor call of StandardComboBoxItem
                ' runs in memory after AsEnumerable.
                Return context.Set(Of InstrumentGroupEntity)().OrderBy(Function(g) g.Name).AsEnumerable().
                    Select(Function(g) New StandardComboBoxItem(g.InstrumentGroupId, g.Name)).ToList()
            End Using
        End Function

        Public Sub DeleteInstrumentGroupInstrument(membership As InstrumentGroupInstrumentEntity)
            Using context = CreateContext()
                Dim table = context.Set(Of InstrumentGroupInstrumentEntity)()
                ' Only the membership's id is used. The row is found by query, so an object
                ' holding an id with no row deletes nothing.
                table.RemoveRange(table.Where(Function(g) g.InstrumentGroupInstrumentId = membership.InstrumentGroupInstrumentId))
                context.SaveChanges()
            End Using
        End Sub

        Public Sub DeleteDepartmentInstrument(link As DepartmentInstrument)
            ' Only the link's DepartmentInstrumentId is used to pick the row.
            DeleteRows(Of DepartmentInstrument)(Function(l) l.DepartmentInstrumentId = link.DepartmentInstrumentId)
        End Sub

        Public Sub DeleteDepartmentInstrumentsForInstrument(instrumentId As Integer)
            ' Removes every department link of the instrument, whichever department it belongs to.
            DeleteRows(Of DepartmentInstrument)(Function(l) l.InstrumentId = instrumentId)
        End Sub

        ''' <summary>
        ''' The department's links that charge by the fee structure.
        ''' </summary>
        Public Function GetFeeStructureDepartmentInstruments(feeStructureId As Integer, departmentId As Integer) As List(Of DepartmentInstrument)
            Using context = CreateContext()
                ' Returned detached, with AsNoTracking.
                Return context.DepartmentInstruments.AsNoTracking().Where(Function(l) l.FeeStructureId = feeStructureId AndAlso l.DepartmentId = departmentId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Sets (or, with Nothing, clears) the fee structure of the instrument's link to the department.
        ''' </summary>
        Public Sub UpdateDepartmentInstrumentFeeStructureId(departmentId As Integer, instrumentId As Integer, feeStructureId As Integer?)
            Using context = CreateContext()
                ' Every link matching the department and instrument is changed. If there is none,
                ' SaveChanges has nothing to write.
                For Each link In context.DepartmentInstruments.Where(Function(l) l.DepartmentId = departmentId AndAlso l.InstrumentId = instrumentId)
                    link.FeeStructureId = feeStructureId
                Next
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' True when the fee structure of the instrument's link to the department has fee items.
        ''' </summary>
        Public Function DoesInstrumentHaveFeeItemsForDepartment(instrumentId As Integer, departmentId As Integer) As Boolean
            Using context = CreateContext()
                ' A link whose FeeStructureId is Nothing joins no fee item, so this gives False,
                ' as it does when there is no link at all.
                Return context.DepartmentInstruments.Where(Function(l) l.DepartmentId = departmentId AndAlso l.InstrumentId = instrumentId).
                    Join(context.FeeItems, Function(l) l.FeeStructureId, Function(f) CType(f.FeeStructureId, Integer?), Function(l, f) f).Any()
            End Using
        End Function

        ''' <summary>
        ''' The fee items of the fee structure the instrument is charged by in the department.
        ''' </summary>
        Public Function GetFeeItemsForDepartmentAndInstrument(instrumentId As Integer, departmentId As Integer) As List(Of FeeItemEntity)
            Using context = CreateContext()
                ' The same join as DoesInstrumentHaveFeeItemsForDepartment. After AsEnumerable,
                ' each fee item is copied through CopyProperties into a new FeeItemEntity, so the
                ' objects returned are not the ones the query materialised.
                Return context.DepartmentInstruments.Where(Function(l) l.DepartmentId = departmentId AndAlso l.InstrumentId = instrumentId).
                    Join(context.FeeItems, Function(l) l.FeeStructureId, Function(f) CType(f.FeeStructureId, Integer?), Function(l, f) f).
                    OrderBy(Function(f) f.FeeItemId).AsEnumerable().Select(Function(f) CopyProperties(f, New FeeItemEntity())).ToList()
            End Using
        End Function

        Private Sub _SaveLinks(instrument As InstrumentEntity)
            For Each link In instrument.DepartmentInstruments
                ' Stamping the instrument's id lets links built before the instrument existed
                ' point at the id AddInstrument has just written back.
                link.InstrumentId = instrument.InstrumentId
                ' An id of 0 marks a link as new. Each link is saved by its own SaveEntity call
                ' rather than in one batch.
                SaveEntity(link, If(link.DepartmentInstrumentId = 0, EntityState.Added, EntityState.Modified))
            Next
            For Each membership In instrument.InstrumentGroups
                membership.InstrumentId = instrument.InstrumentId
                ' The same rule as for department links: an id of 0 means the membership is added.
                SaveEntity(membership, If(membership.InstrumentGroupInstrumentId = 0, EntityState.Added, EntityState.Modified))
            Next
        End Sub
#End Region

#Region "Report definitions"
        Public Function GetReportDefinitionsForInstrumentType(instrumentTypeId As Integer) As List(Of ReportDefinition)
            Using context = CreateContext()
                ' The instrumentTypeId is matched against the link's InstrumentId column. The
                ' definitions come back ordered by report type.
                Return context.Set(Of InstrumentTypeReportDefinitionEntity)().Where(Function(l) l.InstrumentId = instrumentTypeId).
                    Join(context.Set(Of ReportDefinition)(), Function(l) l.ReportDefinitionId, Function(d) d.ReportDefinitionId, Function(l, d) d).
                    AsNoTracking().OrderBy(Function(d) d.ReportType).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The definition the instrument type prints for the report type, 0 when it has none.
        ''' </summary>
        Public Function GetReportDefinitionIdForInstrumentTypeAndReportType(instrumentId As Integer, reportType As ReportTypes) As Integer
            ' The enum is turned into an Integer local, so the query compares integer columns with
            ' a plain parameter.
            Dim type As Integer = reportType
            Using context = CreateContext()
                ' FirstOrDefault on an Integer gives 0 when there is no link.
                Return context.Set(Of InstrumentTypeReportDefinitionEntity)().Where(Function(l) l.InstrumentId = instrumentId AndAlso l.ReportType = type).
                    Select(Function(l) l.ReportDefinitionId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' Links the instrument type to the definition for the report type; Nothing removes the link.
        ''' </summary>
        Public Sub UpdateInstrumentTypeReportDefinition(instrumentTypeId As Integer, reportType As ReportTypes, reportDefinitionId As Integer?)
            Dim type As Integer = reportType
            Using context = CreateContext()
                Dim table = context.Set(Of InstrumentTypeReportDefinitionEntity)()
                ' The link is loaded tracked, so the edit or removal below is picked up by
                ' SaveChanges.
                Dim link = table.FirstOrDefault(Function(l) l.InstrumentId = instrumentTypeId AndAlso l.ReportType = type)
                ' There are three cases. Nothing deletes an existing link and does nothing
                ' otherwise. A value with no link adds one. A value with a link repoints it. For
                ' example, instrument 7 with CPLData and 40 adds the link the first time and
                ' changes its definition on later calls.
                If Not reportDefinitionId.HasValue Then
                    If link IsNot Nothing Then table.Remove(link)
                ElseIf link Is Nothing Then
                    table.Add(New InstrumentTypeReportDefinitionEntity With {.InstrumentId = instrumentTypeId, .ReportType = type, .ReportDefinitionId = reportDefinitionId.Value})
                Else
                    link.ReportDefinitionId = reportDefinitionId.Value
                End If
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetInstrumentFormsForInstrumentType(instrumentTypeId As Integer) As List(Of InstrumentForm)
            ' Passing Nothing as the type returns the forms of every report type.
            Return _InstrumentForms(New List(Of Integer) From {instrumentTypeId}, Nothing)
        End Function

        Public Function GetInstrumentFormsForInstrumentAndReportType(instrumentTypes As List(Of Integer), reportType As ReportTypes) As List(Of InstrumentForm)
            Return _InstrumentForms(instrumentTypes, reportType)
        End Function

        Private Function _InstrumentForms(instrumentIds As List(Of Integer), onlyType As ReportTypes?) As List(Of InstrumentForm)
            ' 0 stands for "every report type" in the query below.
            Dim type = If(onlyType.HasValue, CInt(onlyType.Value), 0)
            Using context = CreateContext()
                ' The join keeps only links whose definition exists. AsEnumerable then lets the
                ' integer report type be converted to the ReportTypes enum in memory while
                ' building each InstrumentForm.
                Return (From l In context.Set(Of InstrumentTypeReportDefinitionEntity)()
                        Join d In context.Set(Of ReportDefinition)() On l.ReportDefinitionId Equals d.ReportDefinitionId
                        Where instrumentIds.Contains(l.InstrumentId) AndAlso (type = 0 OrElse l.ReportType = type)
                        Order By l.InstrumentId, l.ReportType
                        Select l.InstrumentId, l.ReportType, l.ReportDefinitionId, d.Name).AsEnumerable().
                    Select(Function(f) New InstrumentForm With {.InstrumentId = f.InstrumentId, .ReportType = CType(f.ReportType, ReportTypes),
                        .ReportDefinitionId = f.ReportDefinitionId, .ReportName = f.Name}).ToList()
            End Using
        End Function
#End Region

#Region "eRecording"
        ''' <summary>
        ''' The name of the instrument with the code, Nothing when there is none.
        ''' </summary>
        Public Function GetInstrumentName(instrumentCode As String) As String
            Using context = CreateContext()
                ' No order is given, so if several instruments share the code, the name returned
                ' is whichever the database finds first.
                Return context.Instruments.Where(Function(i) i.Code = instrumentCode).Select(Function(i) i.Name).FirstOrDefault()
            End Using
        End Function
#End Region
    End Class
End Namespace
