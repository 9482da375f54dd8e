Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The historical index: the listing tree and the page images of each listing.
    ''' </summary>
    Public Class HistoricalIndexDal
        Inherits DalBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passes the connection string on to the base class. Every method below opens its own
        ''' context through CreateContext and disposes of it before returning, so no entity returned
        ''' here stays attached to a live context.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Listings"
        ''' <summary>
        ''' The listings that are not removed, filtered as the criteria say (no filter set: all of them), by name.
        ''' </summary>
        Public Function GetHistoricalIndexEntities(criteria As HistoricalIndexCriteria) As List(Of HistoricalIndexListingEntity)
            ' Every filter set in the criteria is added with AND. Removed listings are dropped in
            ' all cases.
            Using context = CreateContext()
                Dim listings = context.Set(Of HistoricalIndexListingEntity)().AsNoTracking().Where(Function(l) Not l.Removed)
                ' Restricted listings are dropped only when at least one filter is set and
                ' IncludeRestricted is False. Criteria with no filter therefore return restricted
                ' listings too. For example, OnlyTopLevelItems alone with IncludeRestricted False
                ' gives only the top-level listings whose Restricted is Nothing or False.
                Dim filtered = criteria.HistoricalIndexID.HasValue OrElse criteria.OnlyTopLevelItems OrElse criteria.ParentIdFilter.HasValue
                ' Restricted is nullable, and Nothing counts as not restricted.
                If filtered AndAlso Not criteria.IncludeRestricted Then listings = listings.Where(Function(l) Not l.Restricted.HasValue OrElse Not l.Restricted.Value)
                If criteria.HistoricalIndexID.HasValue Then
                    ' The value is copied into a local so the query captures a plain integer
                    ' rather than reading the criteria object.
                    Dim id = criteria.HistoricalIndexID.Value
                    listings = listings.Where(Function(l) l.HistoricalIndexListingId = id)
                End If
                ' If this is combined with ParentIdFilter, the result is empty, because a row
                ' cannot both lack a parent and have one.
                If criteria.OnlyTopLevelItems Then listings = listings.Where(Function(l) Not l.ParentId.HasValue)
                If criteria.ParentIdFilter.HasValue Then
                    Dim parentId = criteria.ParentIdFilter.Value
                    listings = listings.Where(Function(l) l.ParentId.HasValue AndAlso l.ParentId.Value = parentId)
                End If
                ' The id breaks ties between equal names, so the order of same-named listings is
                ' stable from call to call.
                Return listings.OrderBy(Function(l) l.Name).ThenBy(Function(l) l.HistoricalIndexListingId).ToList()
            End Using
        End Function

        ''' <summary>The listing, or Nothing.</summary>
        Public Function GetListingEntity(historicalIndexListingId As Integer) As HistoricalIndexListingEntity
            Using context = CreateContext()
                ' The row comes back detached. To save changes made to it, pass it to
                ' UpdateListing.
                Return context.Set(Of HistoricalIndexListingEntity)().AsNoTracking().FirstOrDefault(Function(l) l.HistoricalIndexListingId = historicalIndexListingId)
            End Using
        End Function

        ''' <summary>The parent's id; Nothing for a top-level or unknown listing.</summary>
        Public Function GetParentId(historicalIndexId As Integer) As Integer?
            ' Loads the whole row through GetListingEntity just to read one column, so each call
            ' costs one query.
            Return GetListingEntity(historicalIndexId)?.ParentId
        End Function

        Public Function GetHistoricalIndexName(historicalIndexListingId As Integer) As String
            Return GetListingEntity(historicalIndexListingId)?.Name
        End Function

        ''' <summary>Inserts the listing and writes its new id back.</summary>
        Public Sub AddListing(listing As HistoricalIndexListingEntity)
            SaveEntity(listing, EntityState.Added)
        End Sub

        Public Sub UpdateListing(listing As HistoricalIndexListingEntity)
            ' The whole entity goes to SaveEntity as Modified. The flag and name setters below
            ' change a single column through _UpdateListing instead.
            SaveEntity(listing, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Whether another listing (not removed) under the same parent (Nothing: at the top) has the name.
        ''' </summary>
        Public Function IsNameUsed(parentId As Integer?, historicalIndexId As Integer, nameToCheck As String) As Boolean
            Using context = CreateContext()
                ' Removed listings never block a name. Excluding historicalIndexId lets a listing
                ' keep its own name when saved again. A new listing passes an id that no row has,
                ' so every row counts.
                Dim listings = context.Set(Of HistoricalIndexListingEntity)().Where(Function(l) Not l.Removed AndAlso l.Name = nameToCheck AndAlso l.HistoricalIndexListingId <> historicalIndexId)
                If parentId.HasValue Then
                    ' For example, if listing 12 under parent 5 is renamed to "Deeds", this
                    ' returns True only if another listing under 5 that is not removed is already
                    ' named "Deeds".
                    Dim parent = parentId.Value
                    Return listings.Any(Function(l) l.ParentId.HasValue AndAlso l.ParentId.Value = parent)
                End If
                ' With no parent, only other top-level listings are compared. A name used under
                ' some parent does not clash at the top.
                Return listings.Any(Function(l) Not l.ParentId.HasValue)
            End Using
        End Function

        Public Sub UpdateRemovedFlag(historicalIndexId As Integer, removed As Boolean)
            ' Removal only sets the flag. The row and its images stay in the tables.
            _UpdateListing(historicalIndexId, Sub(l) l.Removed = removed)
        End Sub

        Public Sub UpdateRestrictedFlag(historicalIndexId As Integer, isPrivate As Boolean)
            _UpdateListing(historicalIndexId, Sub(l) l.Restricted = isPrivate)
        End Sub

        Public Sub UpdateHistoricalIndexItemName(historicalIndexId As Integer, name As String)
            ' An unknown id changes nothing, and no error is raised.
            _UpdateListing(historicalIndexId, Sub(l) l.Name = name)
        End Sub

        Public Sub UpdateHistoricalIndexLastModified(historicalIndexId As Integer)
            ' Uses the local clock (Now), the same as the image stamps below.
            _UpdateListing(historicalIndexId, Sub(l) l.LastModified = Now)
        End Sub

        Public Function GetListingsCount() As Integer
            ' Counts every row, including removed ones, unlike GetHistoricalIndexEntities.
            Using context = CreateContext()
                Return context.Set(Of HistoricalIndexListingEntity)().Count()
            End Using
        End Function

        ''' <summary>Empties the listing and image tables.</summary>
        Public Sub TruncateTables()
            Using context = CreateContext()
                ' DoNotEnsureTransaction keeps Entity Framework from opening a transaction around
                ' the statement. Each truncate runs on its own, so if the second fails the images
                ' are already gone. The images, which point at listings through
                ' HistoricalIndexListingId, are emptied first.
                context.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, "TRUNCATE TABLE `HistoricalIndexImages`")
                context.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, "TRUNCATE TABLE `HistoricalIndexListings`")
            End Using
        End Sub

        ''' <summary>Changes the listing, when there is one.</summary>
        Private Sub _UpdateListing(historicalIndexId As Integer, change As Action(Of HistoricalIndexListingEntity))
            Using context = CreateContext()
                ' The row is loaded tracked (no AsNoTracking), so SaveChanges notices the edit
                ' that change makes and writes only that column.
                Dim listing = context.Set(Of HistoricalIndexListingEntity)().FirstOrDefault(Function(l) l.HistoricalIndexListingId = historicalIndexId)
                ' An unknown id returns before change runs, so callers get no error and nothing is
                ' written.
                If listing Is Nothing Then Return
                change(listing)
                context.SaveChanges()
            End Using
        End Sub
#End Region

#Region "Images"
        ''' <summary>The images of the listings that are not removed.</summary>
        Public Function GetImages() As List(Of HistoricalIndexImageEntity)
            Using context = CreateContext()
                Dim listings = context.Set(Of HistoricalIndexListingEntity)()
                ' The Any becomes a subquery on the listings table. Images whose listing is
                ' removed, or whose listing row does not exist, are left out. The results are
                ' grouped by listing and ordered by page within each listing.
                Return context.Set(Of HistoricalIndexImageEntity)().AsNoTracking().
                    Where(Function(i) listings.Any(Function(l) l.HistoricalIndexListingId = i.HistoricalIndexListingId AndAlso Not l.Removed)).OrderBy(Function(i) i.HistoricalIndexListingId).ThenBy(Function(i) i.PageNumber).ToList()
            End Using
        End Function

        ''' <summary>The images of the listing (their parent), by page.</summary>
        Public Function GetImagesByParent(historicalIndexListingId As Integer) As List(Of HistoricalIndexImageEntity)
            Using context = CreateContext()
                ' The image id breaks ties when two rows share a page number.
                Return context.Set(Of HistoricalIndexImageEntity)().AsNoTracking().Where(Function(i) i.HistoricalIndexListingId = historicalIndexListingId).
                    OrderBy(Function(i) i.PageNumber).ThenBy(Function(i) i.HistoricalIndexImageId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The images stored against the listing: an image row names only its own listing, so these are the
        ''' same rows as GetImagesByParent gives.
        ''' </summary>
        Public Function GetImagesByHistoricalIndex(historicalIndexId As Integer) As List(Of HistoricalIndexImageEntity)
            Return GetImagesByParent(historicalIndexId)
        End Function

        ''' <summary>Inserts the image row, stamped as changed now, and writes its new id back.</summary>
        Public Sub AddImage(image As HistoricalIndexImageEntity)
            ' Stamped before saving, so both the stored row and the caller's object carry the same
            ' time.
            image.LastModified = Date.Now
            SaveEntity(image, EntityState.Added)
        End Sub

        Public Sub UpdateImage(image As HistoricalIndexImageEntity)
            ' Restamped on every update, whatever changed.
            image.LastModified = Date.Now
            SaveEntity(image, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' The image row, Nothing when there is none.
        ''' </summary>
        Public Function GetImageEntity(historicalIndexImageId As Integer) As HistoricalIndexImageEntity
            Using context = CreateContext()
                Return context.Set(Of HistoricalIndexImageEntity)().AsNoTracking().FirstOrDefault(Function(i) i.HistoricalIndexImageId = historicalIndexImageId)
            End Using
        End Function

        Public Sub DeleteImage(image As HistoricalIndexImageEntity)
            Using context = CreateContext()
                ' Only the id of the argument is used. The matching row is found by query rather
                ' than by attaching the passed object, so an id with no row deletes nothing.
                Dim id = image.HistoricalIndexImageId
                context.Set(Of HistoricalIndexImageEntity)().RemoveRange(context.Set(Of HistoricalIndexImageEntity)().Where(Function(i) i.HistoricalIndexImageId = id))
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetImagesCount() As Integer
            ' Includes the images of removed listings.
            Using context = CreateContext()
                Return context.Set(Of HistoricalIndexImageEntity)().Count()
            End Using
        End Function
#End Region
    End Class
End Namespace
