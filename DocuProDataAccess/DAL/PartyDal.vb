Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    Public Class PartyDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The parties of the type on the documents, by document and sort order.
        ''' </summary>
        Public Function GetPartiesByDocumentId(criteria As PartyCriteria) As List(Of Party)
            ' The criteria values are copied to locals so the query lambdas capture plain values;
            ' PartyType is converted to Integer here to compare with the column.
            Dim documentIds = criteria.DocumentIds
            Dim partyType As Integer = criteria.PartyType
            Using context = CreateContext()
                Dim parties = context.Set(Of PartyEntity)().Where(Function(p) documentIds.Contains(p.DocumentId) AndAlso p.PartyType = partyType)
                ' Setting ExcludePrimary and OnlyPrimary together leaves no rows, since no party
                ' is both primary and not primary; with neither set, both kinds are returned.
                If criteria.ExcludePrimary Then parties = parties.Where(Function(p) Not p.IsPrimary)
                If criteria.OnlyPrimary Then parties = parties.Where(Function(p) p.IsPrimary)
                ' Sorting runs in the database; AsEnumerable moves to memory before
                ' CopyProperties, because LINQ to Entities cannot translate that call into SQL.
                Return parties.OrderBy(Function(p) p.DocumentId).ThenBy(Function(p) p.SortOrder).AsEnumerable().
                    Select(Function(p) CopyProperties(p, New Party())).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Every distinct party name, in order.
        ''' </summary>
        Public Function GetAllNames() As List(Of String)
            Using context = CreateContext()
                ' Distinct runs before OrderBy, so the sort is applied to the unique names only.
                Return context.Set(Of PartyEntity)().Select(Function(p) p.PartyName).Distinct().OrderBy(Function(n) n).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Numbers the parties of each document and type 1, 2, 3... (primary first, then by the old order and id)
        ''' for the documents in the id range; returns how many parties got a new number.
        ''' </summary>
        Public Function CorrectPartySorts(startingDocumentId As Long, endingDocumentId As Long) As Long
            Dim changed As Long
            Using context = CreateContext()
                ' All parties in the id range are loaded into this context, so the SortOrder
                ' changes made in the loop are tracked and written by the single SaveChanges
                ' below.
                Dim parties = context.Set(Of PartyEntity)().Where(Function(p) p.DocumentId >= startingDocumentId AndAlso p.DocumentId <= endingDocumentId).ToList()
                ' The group key pairs document and party type, so each type on a document gets its
                ' own sequence starting at 1.
                For Each documentParties In parties.GroupBy(Function(p) New With {Key p.DocumentId, Key p.PartyType})
                    Dim sort = 0
                    ' Example: primary id 7 with sort 2, then ids 4 and 9 both with sort 1;
                    ' primary comes first and the id breaks the tie, giving 7→1, 4→2, 9→3 and a
                    ' count of 3.
                    For Each party In documentParties.OrderByDescending(Function(p) p.IsPrimary).ThenBy(Function(p) p.SortOrder).ThenBy(Function(p) p.PartyId)
                        sort += 1
                        If party.SortOrder <> sort Then
                            party.SortOrder = sort
                            changed += 1
                        End If
                    Next
                Next
                ' Runs even when nothing changed; the returned count is of parties whose number
                ' differed, counted in the loop, not a figure reported by the database.
                context.SaveChanges()
            End Using
            Return changed
        End Function

        Public Function GetRaceEntitiesForParty(partyId As Integer) As List(Of MarriagePartyRacesEntity)
            Using context = CreateContext()
                ' The rows come back detached; editing them changes nothing in the database unless
                ' they are passed to SaveRaces.
                Return context.Set(Of MarriagePartyRacesEntity)().AsNoTracking().Where(Function(r) r.PartyId = partyId).OrderBy(Function(r) r.RaceId).ToList()
            End Using
        End Function

        Public Function GetRacesForParty(partyId As Integer) As List(Of Integer)
            Return GetRaceEntitiesForParty(partyId).Select(Function(r) r.RaceId).ToList()
        End Function

        ''' <summary>
        ''' Replaces the party's races with these.
        ''' </summary>
        Public Sub SaveRaces(partyId As Integer, races As List(Of MarriagePartyRacesEntity))
            Using context = CreateContext()
                Dim table = context.Set(Of MarriagePartyRacesEntity)()
                ' The old rows are marked for removal and the new ones added in the same context,
                ' so one SaveChanges swaps the whole set; an empty list clears the party's races,
                ' and only each race's RaceId is carried over.
                table.RemoveRange(table.Where(Function(r) r.PartyId = partyId))
                For Each race In races
                    table.Add(New MarriagePartyRacesEntity With {.PartyId = partyId, .RaceId = race.RaceId})
                Next
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
