Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.Entities
Imports MySql.Data.MySqlClient

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Cities, subdivisions, the township/range/section (TRS) lookup and the legals of documents.
    ''' </summary>
    Public Class LegalsDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Cities"
        Public Function GetCityEntities(includeSubdivisions As Boolean) As List(Of CityEntity)
            Using context = CreateContext()
                ' AsNoTracking returns entities the context does not follow, so setting
                ' Subdivisions below changes only the returned objects and is never saved.
                Dim cities = context.Set(Of CityEntity)().AsNoTracking().OrderBy(Function(c) c.Name).ToList()
                If includeSubdivisions Then
                    ' Every subdivision that belongs to a city comes back in one query and is
                    ' matched to its city in memory, rather than with one query per city;
                    ' subdivisions with no city are left out.
                    Dim subdivisions = context.Set(Of SubdivisionEntity)().AsNoTracking().Where(Function(s) s.CityId.HasValue).ToList()
                    For Each city In cities
                        ' A city with no subdivisions gets an empty list, not Nothing.
                        city.Subdivisions = subdivisions.Where(Function(s) s.CityId = city.CityId).OrderBy(Function(s) s.Name).ToList()
                    Next
                End If
                Return cities
            End Using
        End Function

        Public Function GetCityGridItems() As List(Of CityEditItem)
            Using context = CreateContext()
                ' OriginalName starts equal to Name, so the name as loaded is kept beside the
                ' editable one.
                Return context.Set(Of CityEntity)().OrderBy(Function(c) c.Name).
                    Select(Function(c) New CityEditItem With {.CityId = c.CityId, .Name = c.Name, .OriginalName = c.Name}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The id of the city of that name, 0 when there is none.
        ''' </summary>
        Public Function GetCityId(cityName As String) As Integer
            Using context = CreateContext()
                ' With no match, FirstOrDefault yields the Integer default of 0. When several
                ' cities share the name, the query has no order, so which id comes back is not
                ' fixed.
                Return context.Set(Of CityEntity)().Where(Function(c) c.Name = cityName).Select(Function(c) c.CityId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' True when a city other than cityId has the name.
        ''' </summary>
        Public Function IsCityNameUsed(cityId As Integer, name As String) As Boolean
            ' Leaving out the city's own id lets an edited city keep its name without counting as
            ' a clash with itself.
            Return AnyRow(Of CityEntity)(Function(c) c.Name = name AndAlso c.CityId <> cityId)
        End Function

        Public Function IsCityUsedOnDocuments(cityId As Integer) As Boolean
            ' A city counts as in use when any legal row refers to it; DeleteCity does not make
            ' this check itself.
            Return AnyRow(Of LegalEntity)(Function(l) l.CityId = cityId)
        End Function

        Public Function GetDocumentIdsUsingCity(cityId As Integer) As List(Of Integer)
            Using context = CreateContext()
                ' Distinct lists a document once even when several of its legals name the city,
                ' and the ids come back in ascending order.
                Return context.Set(Of LegalEntity)().Where(Function(l) l.CityId = cityId).Select(Function(l) l.DocumentId).Distinct().OrderBy(Function(d) d).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the city; its new id is written back into the item.
        ''' </summary>
        Public Sub AddCity(item As CityEditItem)
            Dim city As New CityEntity With {.Name = item.Name}
            SaveEntity(city, EntityState.Added)
            ' The id is read from the entity only after SaveEntity has run, so these two lines
            ' must stay in this order.
            item.CityId = city.CityId
        End Sub

        Public Sub UpdateCity(item As CityEditItem)
            ' The row is not read first: a new entity holding the item's id and name is handed
            ' over in Modified state.
            SaveEntity(New CityEntity With {.CityId = item.CityId, .Name = item.Name}, EntityState.Modified)
        End Sub

        Public Sub DeleteCity(cityId As Integer)
            DeleteRows(Of CityEntity)(Function(c) c.CityId = cityId)
        End Sub
#End Region

#Region "Subdivisions"
        ''' <summary>
        ''' The subdivisions of the city (Nothing: of every city), with their unit and alias counts and jurisdiction code.
        ''' </summary>
        Public Function GetSubdivisionGridItems(cityId As Integer?) As List(Of SubdivisionEditItem)
            Using context = CreateContext()
                Dim subdivisions = context.Set(Of SubdivisionEntity)().AsQueryable()
                If cityId.HasValue Then
                    Dim id = cityId.Value
                    ' The value is copied into a local so the query captures a plain Integer.
                    ' Nothing runs against the database until ToList below.
                    subdivisions = subdivisions.Where(Function(s) s.CityId = id)
                End If
                ' The jurisdiction code and the two counts are subqueries inside the same SQL
                ' statement. A subdivision with no units or aliases gets 0, and JurisdictionCode
                ' is Nothing when no jurisdiction matches.
                Return (From s In subdivisions
                        Order By s.Name
                        Select New SubdivisionEditItem With {
                            .SubdivisionID = s.SubdivisionID, .CityId = s.CityId, .Name = s.Name, .OriginalName = s.Name, .Code = s.Code,
                            .Section = s.Section, .Township = s.Township, .Range = s.Range, .Notes = s.Notes, .Condo = s.Condo,
                            .JurisdictionId = s.JurisdictionId,
                            .JurisdictionCode = context.Set(Of JurisdictionEntity)().Where(Function(j) j.JurisdictionId = s.JurisdictionId).Select(Function(j) j.Code).FirstOrDefault(),
                            .UnitsCount = context.Set(Of SubdivisionUnitEntity)().Count(Function(u) u.SubdivisionID = s.SubdivisionID),
                            .AliasCount = context.Set(Of SubdivisionAliasEntity)().Count(Function(a) a.SubdivisionID = s.SubdivisionID)}).ToList()
            End Using
        End Function

        Public Function GetSubdivisionCount() As Integer
            Using context = CreateContext()
                ' The count is done by the database and no rows are loaded.
                Return context.Set(Of SubdivisionEntity)().Count()
            End Using
        End Function

        ''' <summary>
        ''' The id of the subdivision of that name, Nothing when there is none.
        ''' </summary>
        Public Function GetSubdivisionId(subdivisionName As String) As Integer?
            Using context = CreateContext()
                ' Casting to Integer? before FirstOrDefault makes a missing name give Nothing
                ' instead of 0, so a caller can tell it apart from a real id.
                Return context.Set(Of SubdivisionEntity)().Where(Function(s) s.Name = subdivisionName).
                    Select(Function(s) CType(s.SubdivisionID, Integer?)).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' True when another subdivision of the same city (or of no city) has the name.
        ''' </summary>
        Public Function IsSubdivisionNameUsed(subdivisionId As Integer, name As String, cityId As Integer?) As Boolean
            Using context = CreateContext()
                ' Names are unique only within a city. With cityId 3, a subdivision of the same
                ' name in city 5 is no clash; with Nothing, only subdivisions without a city are
                ' compared.
                Return _OfCity(context, cityId).Any(Function(s) s.Name = name AndAlso s.SubdivisionID <> subdivisionId)
            End Using
        End Function

        ''' <summary>
        ''' True when another subdivision of the same city (or of no city) has the code.
        ''' </summary>
        Public Function IsSubdivisionCodeUsed(subdivisionId As Integer, code As String, cityId As Integer?) As Boolean
            Using context = CreateContext()
                ' The code check uses the same per-city scope as the name check above.
                Return _OfCity(context, cityId).Any(Function(s) s.Code = code AndAlso s.SubdivisionID <> subdivisionId)
            End Using
        End Function

        Public Function IsSubdivisionUsedOnDocuments(subdivisionId As Integer) As Boolean
            ' This is the same rule as IsCityUsedOnDocuments, keyed on the subdivision.
            Return AnyRow(Of LegalEntity)(Function(l) l.SubdivisionId = subdivisionId)
        End Function

        Public Function GetDocumentIdsUsingSubdivision(subdivisionId As Integer) As List(Of Integer)
            Using context = CreateContext()
                ' As with cities, each document is listed once, in ascending order.
                Return context.Set(Of LegalEntity)().Where(Function(l) l.SubdivisionId = subdivisionId).Select(Function(l) l.DocumentId).Distinct().OrderBy(Function(d) d).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the subdivision; its new id is written back into the item.
        ''' </summary>
        Public Sub AddSubdivision(item As SubdivisionEditItem)
            Dim subdivision = CopyProperties(item, New SubdivisionEntity())
            SaveEntity(subdivision, EntityState.Added)
            ' The id is read only after SaveEntity has run, as in AddCity.
            item.SubdivisionID = subdivision.SubdivisionID
        End Sub

        Public Sub UpdateSubdivision(item As SubdivisionEditItem)
            ' As in UpdateCity, the row is not loaded first; the entity is built from the item.
            SaveEntity(CopyProperties(item, New SubdivisionEntity()), EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Deletes the subdivision with its units and aliases.
        ''' </summary>
        Public Sub DeleteSubdivision(subdivisionId As Integer)
            Using context = CreateContext()
                ' Each RemoveRange loads the matching rows and marks them deleted. Nothing reaches
                ' the database until SaveChanges, which sends the units, the aliases and the
                ' subdivision together in one transaction.
                context.Set(Of SubdivisionUnitEntity)().RemoveRange(context.Set(Of SubdivisionUnitEntity)().Where(Function(u) u.SubdivisionID = subdivisionId))
                context.Set(Of SubdivisionAliasEntity)().RemoveRange(context.Set(Of SubdivisionAliasEntity)().Where(Function(a) a.SubdivisionID = subdivisionId))
                context.Set(Of SubdivisionEntity)().RemoveRange(context.Set(Of SubdivisionEntity)().Where(Function(s) s.SubdivisionID = subdivisionId))
                context.SaveChanges()
            End Using
        End Sub

        Public Sub TruncateSubdivisionsTable()
            Using context = CreateContext()
                ' TRUNCATE in MySQL causes an implicit commit, so no transaction is opened around
                ' it. It removes every subdivision at once, leaves units and aliases untouched,
                ' and resets the table's AUTO_INCREMENT counter.
                context.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, "TRUNCATE TABLE `Subdivisions`")
            End Using
        End Sub

        ''' <summary>
        ''' Unlike in GetSubdivisionGridItems, Nothing here means the subdivisions that have no
        ''' city, not every subdivision.
        ''' </summary>
        Private Shared Function _OfCity(context As DocuProDB, cityId As Integer?) As IQueryable(Of SubdivisionEntity)
            If cityId.HasValue Then
                Dim id = cityId.Value
                Return context.Set(Of SubdivisionEntity)().Where(Function(s) s.CityId = id)
            End If
            Return context.Set(Of SubdivisionEntity)().Where(Function(s) Not s.CityId.HasValue)
        End Function
#End Region

#Region "Township/range/section lookup"
        ''' <summary>
        ''' The distinct township/range/section values of the converted legals (usp_GetValidUniqueTRSRecords).
        ''' </summary>
        Public Function GetValidUniqueTRSRecords() As List(Of LegalToTRSConversion)
            Using context = CreateContext()
                ' SqlQuery fills LegalToTRSConversion by matching the procedure's column names to
                ' its property names, and the rows it returns are not tracked.
                Return context.Database.SqlQuery(Of LegalToTRSConversion)("CALL usp_GetValidUniqueTRSRecords()").ToList()
            End Using
        End Function

        ''' <summary>
        ''' Empties the TRS lookup; the next row added gets the id seed.
        ''' </summary>
        Public Sub ReseedTRSTable(seed As Integer)
            Using context = CreateContext()
                ' TRUNCATE commits implicitly, so no transaction is opened. It also restarts the
                ' AUTO_INCREMENT counter, so with a seed of 1 or less the counter is left at its
                ' restarted value.
                context.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, "TRUNCATE TABLE `TownshipRangeSections`")
                ' With seed 500, a row with id 499 is inserted, which moves the counter to 500,
                ' and that row is then deleted; the next row added gets id 500. The insert names
                ' only the id column, so every other column must accept its default.
                If seed > 1 Then
                    ' AUTO_INCREMENT takes no parameter: a row at seed - 1, added and removed, moves the counter to seed.
                    context.Database.ExecuteSqlCommand("INSERT INTO `TownshipRangeSections` (`TownshipRangeSectionID`) VALUES (@id)", New MySqlParameter("@id", seed - 1))
                    ' Deleting the row does not lower the counter again.
                    context.Database.ExecuteSqlCommand("DELETE FROM `TownshipRangeSections` WHERE `TownshipRangeSectionID` = @id", New MySqlParameter("@id", seed - 1))
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Inserts the row; its new id is written back.
        ''' </summary>
        Public Sub AddTRSEntity(entity As TownshipRangeSectionEntity)
            ' The caller's own entity is saved, so the id written back lands in that same object.
            SaveEntity(entity, EntityState.Added)
        End Sub

        Public Sub UpdateTRSEntity(entity As TownshipRangeSectionEntity)
            ' Unlike UpdateCity, the caller's entity is passed in as it stands, with all of its
            ' values.
            SaveEntity(entity, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Deletes the TRS row with its government lots.
        ''' </summary>
        Public Sub DeleteTRS(trsId As Integer)
            Using context = CreateContext()
                ' The government lots are removed in the same SaveChanges as the TRS row, so none
                ' of this row's lots remain after it is gone.
                context.Set(Of GovernmentLotEntity)().RemoveRange(context.Set(Of GovernmentLotEntity)().Where(Function(g) g.TownshipRangeSectionID = trsId))
                context.Set(Of TownshipRangeSectionEntity)().RemoveRange(context.Set(Of TownshipRangeSectionEntity)().Where(Function(t) t.TownshipRangeSectionID = trsId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' True when a legal has this township, range and section (as formatted on legals).
        ''' </summary>
        Public Function IsTRSRecordUsedOnAnyLegals(township As String, range As String, section As String) As Boolean
            ' The three texts are compared exactly as they are stored on legals. Fraction and
            ' direction are not part of the test.
            Return AnyRow(Of LegalEntity)(Function(l) l.Township = township AndAlso l.Range = range AndAlso l.Section = section)
        End Function

        ''' <summary>
        ''' Every TRS row with its count of government lots; the section template id as text (Nothing for none).
        ''' </summary>
        Public Function GetTRSGridItems(criteria As TRSCriteria) As List(Of TRSGridItem)
            Using context = CreateContext()
                ' The lot count is a subquery in the same SQL statement. ToList ends the database
                ' part, and the TRSGridItem mapping below runs in memory.
                Dim rows = (From t In context.Set(Of TownshipRangeSectionEntity)()
                            Select New With {.Trs = t, .LotCount = context.Set(Of GovernmentLotEntity)().Count(Function(g) g.TownshipRangeSectionID = t.TownshipRangeSectionID)}).ToList()
                Return rows.Select(Function(r) New TRSGridItem With {
                    .TRSId = r.Trs.TownshipRangeSectionID, .Township = r.Trs.Township, .TownshipFraction = r.Trs.TownshipFraction,
                    .TownshipDirection = r.Trs.TownshipDirection, .Range = r.Trs.Range, .RangeFraction = r.Trs.RangeFraction,
                    .RangeDirection = r.Trs.RangeDirection, .Section = r.Trs.Section, .SectionTemplateId = r.Trs.SectionTemplateId?.ToString(),
                    .GovernmentLotCount = r.LotCount}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The distinct townships (of the range, when one is given); Value is the township's number.
        ''' </summary>
        Public Function GetTownshipsForDropdown(rangeFilter As String) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Dim rows = context.Set(Of TownshipRangeSectionEntity)().AsQueryable()
                ' A blank or whitespace-only filter means no filter, so every township comes back.
                If Not String.IsNullOrWhiteSpace(rangeFilter) Then rows = rows.Where(Function(t) t.Range = rangeFilter)
                Return _ComboBoxItems(rows.Select(Function(t) t.Township))
            End Using
        End Function

        ''' <summary>
        ''' The distinct ranges (of the township, when one is given); Value is the range's number.
        ''' </summary>
        Public Function GetRangesForDropdown(townshipFilter As String) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Dim rows = context.Set(Of TownshipRangeSectionEntity)().AsQueryable()
                ' The same rule applies here: a blank filter returns every range.
                If Not String.IsNullOrWhiteSpace(townshipFilter) Then rows = rows.Where(Function(t) t.Township = townshipFilter)
                Return _ComboBoxItems(rows.Select(Function(t) t.Range))
            End Using
        End Function

        Private Shared Function _ComboBoxItems(values As IQueryable(Of String)) As List(Of StandardComboBoxItem)
            ' The database drops Nothing and empty values and removes duplicates. Val then reads
            ' each text's leading number in memory: "12" gives 12 and "7N" gives 7, so "7" and
            ' "7N" share Value 7, while text that does not start with a digit gives 0. CInt rounds
            ' a fraction to even, so "2.5" becomes 2, and it overflows on a number beyond the
            ' Integer range.
            Return values.Where(Function(v) v IsNot Nothing AndAlso v <> "").Distinct().ToList().
                Select(Function(v) New StandardComboBoxItem(CInt(Val(v)), v)).ToList()
        End Function
#End Region

#Region "Legals of documents"
        Public Function GetLegalsByDocumentId(criteria As LegalsCriteria) As List(Of Legal)
            ' With no filter the list is empty, so Contains matches nothing and an empty list is
            ' returned rather than every legal.
            Dim documentIds = If(criteria.DocumentIdFilter, New List(Of Integer))
            Using context = CreateContext()
                ' Contains on the local list becomes an IN list in the SQL.
                Return _Legals(context, context.Set(Of LegalEntity)().Where(Function(l) documentIds.Contains(l.DocumentId)))
            End Using
        End Function

        Public Function GetDocumentLegals(documentId As Long) As List(Of Legal)
            Using context = CreateContext()
                ' This uses the same projection as GetLegalsByDocumentId, but for a single
                ' document.
                Return _Legals(context, context.Set(Of LegalEntity)().Where(Function(l) l.DocumentId = documentId))
            End Using
        End Function

        Public Function GetSurveyNamesForDropDown() As List(Of String)
            Using context = CreateContext()
                ' Null and empty names are dropped, and the rest are sorted by the database.
                Return context.Set(Of LegalEntity)().Where(Function(l) l.SurveyName IsNot Nothing AndAlso l.SurveyName <> "").
                    Select(Function(l) l.SurveyName).Distinct().OrderBy(Function(n) n).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Numbers the legals of each document in the id range 1, 2, ... in their present order; returns how many changed.
        ''' </summary>
        Public Function CorrectLegalSorts(startingDocumentId As Long, endingDocumentId As Long) As Integer
            Dim corrected = 0
            Using context = CreateContext()
                ' Both bounds are inclusive. The legals are loaded with tracking, so SaveChanges
                ' sees the SortOrder changes made below.
                Dim legals = context.Set(Of LegalEntity)().Where(Function(l) l.DocumentId >= startingDocumentId AndAlso l.DocumentId <= endingDocumentId).ToList()
                For Each documentLegals In legals.GroupBy(Function(l) l.DocumentId)
                    Dim sortOrder = 0
                    ' Ties on SortOrder are broken by LegalId so the result is repeatable. For
                    ' example, sort orders 0, 0, 5 on legals 10, 11, 12 become 1, 2, 3 and count
                    ' as 3 corrections, while 1, 2, 4 changes only the last one and counts as 1.
                    For Each legal In documentLegals.OrderBy(Function(l) l.SortOrder).ThenBy(Function(l) l.LegalId)
                        sortOrder += 1
                        If legal.SortOrder <> sortOrder Then
                            legal.SortOrder = sortOrder
                            corrected += 1
                        End If
                    Next
                Next
                ' One SaveChanges writes every change in the range; when nothing changed, no
                ' update is sent.
                context.SaveChanges()
            End Using
            Return corrected
        End Function

        Private Shared Function _Legals(context As DocuProDB, legals As IQueryable(Of LegalEntity)) As List(Of Legal)
            ' Legals come back ordered by document, then by sort order. The city and subdivision
            ' names are looked up by subquery in the same statement and are Nothing when no row
            ' matches the id.
            Return (From l In legals
                    Order By l.DocumentId, l.SortOrder
                    Select New Legal With {
                        .LegalId = l.LegalId, .DocumentId = l.DocumentId, .SortOrder = l.SortOrder, .CityId = l.CityId,
                        .CityName = context.Set(Of CityEntity)().Where(Function(c) c.CityId = l.CityId).Select(Function(c) c.Name).FirstOrDefault(),
                        .SubdivisionId = l.SubdivisionId,
                        .SubdivisionName = context.Set(Of SubdivisionEntity)().Where(Function(s) s.SubdivisionID = l.SubdivisionId).Select(Function(s) s.Name).FirstOrDefault(),
                        .Section = l.Section, .Township = l.Township, .Range = l.Range, .SurveyName = l.SurveyName}).ToList()
        End Function
#End Region
    End Class
End Namespace
