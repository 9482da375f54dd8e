Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The book vault: the entry tree and the image file of each entry.
    ''' </summary>
    Public Class BookVaultDal
        Inherits DalBase

        ''' <summary>
        ''' The base constructor reads the connection string named DocuProDB from the calling
        ''' program's config file and throws ConfigurationErrorsException when that entry is
        ''' missing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            ' A blank string falls back to the config file's connection string. In both cases a
            ' false Integrated Security key is stripped before the string is used.
            MyBase.New(connectionString)
        End Sub

#Region "Entries"
        ''' <summary>The entries the criteria select, by name.</summary>
        Public Function GetBookVaultEntities(criteria As BookVaultCriteria) As List(Of BookVaultEntity)
            Using context = CreateContext()
                ' Each call opens its own context and disposes it, so ToList must run inside the
                ' Using block. The entities come back detached. The id is a tiebreaker for entries
                ' that share a name, such as a removed and an active sibling both named "Deeds",
                ' which IsNameUsed allows.
                Return _Entries(context, criteria).AsNoTracking().OrderBy(Function(e) e.Name).ThenBy(Function(e) e.BookVaultID).ToList()
            End Using
        End Function

        ''' <summary>The entry, or Nothing.</summary>
        Public Function GetBookVaultEntity(bookVaultId As Integer) As BookVaultEntity
            Using context = CreateContext()
                ' No Removed or Restricted filter applies here, so removed and restricted entries
                ' are found as well.
                Return context.Set(Of BookVaultEntity)().AsNoTracking().FirstOrDefault(Function(e) e.BookVaultID = bookVaultId)
            End Using
        End Function

        ''' <summary>The parent's id; Nothing for a top-level or unknown entry.</summary>
        Public Function GetParentId(bookVaultId As Integer) As Integer?
            ' An unknown id and a top-level entry both give Nothing, so a caller cannot tell them
            ' apart from this result alone.
            Return GetBookVaultEntity(bookVaultId)?.ParentID
        End Function

        Public Function GetBookVaultName(bookVaultId As Integer) As String
            ' The null-conditional operator returns Nothing for an unknown id instead of throwing.
            Return GetBookVaultEntity(bookVaultId)?.Name
        End Function

        ''' <summary>Inserts the entry and writes its new id back.</summary>
        Public Sub AddBookVault(entity As BookVaultEntity)
            ' SaveEntity attaches the entity in a fresh context and saves it. Entity Framework
            ' then writes the key generated by the database into BookVaultID.
            SaveEntity(entity, EntityState.Added)
        End Sub

        Public Sub UpdateBookVault(entity As BookVaultEntity)
            ' Modified state sends every mapped column, so the whole row is overwritten with the
            ' entity's values. The single-field updates below go through _UpdateEntry and change
            ' only their own column.
            SaveEntity(entity, EntityState.Modified)
        End Sub

        ''' <summary>Whether the entry has a child that is not removed.</summary>
        Public Function HasActiveChildren(bookVaultId As Integer) As Boolean
            ' The HasValue test skips top-level rows. Only non-removed children count, so an entry
            ' whose children are all removed reports False.
            Return AnyRow(Of BookVaultEntity)(Function(e) e.ParentID.HasValue AndAlso e.ParentID.Value = bookVaultId AndAlso Not e.Removed)
        End Function

        ''' <summary>
        ''' Whether another entry under the same parent (Nothing: at the top) has the name, removed ones included:
        ''' they are exported with IncludeInactive into the same folder.
        ''' </summary>
        Public Function IsNameUsed(parentId As Integer?, bookVaultId As Integer, nameToCheck As String) As Boolean
            Using context = CreateContext()
                ' Excluding the entry's own id lets an entry keep its current name without a
                ' clash.
                Dim entries = context.Set(Of BookVaultEntity)().Where(Function(e) e.Name = nameToCheck AndAlso e.BookVaultID <> bookVaultId)
                If parentId.HasValue Then
                    ' The value is copied into a plain Integer for the query. Parent 7 checks only
                    ' siblings under 7, and Nothing checks only top-level entries, so the same
                    ' name may appear under different parents.
                    Dim parent = parentId.Value
                    Return entries.Any(Function(e) e.ParentID.HasValue AndAlso e.ParentID.Value = parent)
                End If
                Return entries.Any(Function(e) Not e.ParentID.HasValue)
            End Using
        End Function

        Public Sub UpdateRemovedFlag(bookVaultId As Integer, removed As Boolean)
            ' Only the Removed column is written. An unknown id changes nothing and raises no
            ' error.
            _UpdateEntry(bookVaultId, Sub(e) e.Removed = removed)
        End Sub

        Public Sub UpdateRestrictedFlag(bookVaultId As Integer, isPrivate As Boolean)
            ' The isPrivate argument is stored in the Restricted column.
            _UpdateEntry(bookVaultId, Sub(e) e.Restricted = isPrivate)
        End Sub

        Public Sub UpdateBookVaultItemName(bookVaultId As Integer, name As String)
            ' No IsNameUsed check happens here, so the caller must run that check first.
            _UpdateEntry(bookVaultId, Sub(e) e.Name = name)
        End Sub

        Public Function GetVaultCount() As Integer
            Using context = CreateContext()
                ' Counts every row, including removed and restricted ones.
                Return context.Set(Of BookVaultEntity)().Count()
            End Using
        End Function

        ''' <summary>Empties the entry and image tables.</summary>
        Public Sub TruncateTables()
            Using context = CreateContext()
                ' MySQL runs TRUNCATE with an implicit commit, so the statements run outside a
                ' transaction and cannot be rolled back. If the second statement fails, the images
                ' are already gone while the entries remain.
                context.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, "TRUNCATE TABLE `BookVaultImages`")
                context.Database.ExecuteSqlCommand(TransactionalBehavior.DoNotEnsureTransaction, "TRUNCATE TABLE `BookVault`")
            End Using
        End Sub

        ''' <summary>
        ''' Loads the tracked row, applies the change and saves it. Change tracking then updates
        ''' only the columns the delegate altered.
        ''' </summary>
        Private Sub _UpdateEntry(bookVaultId As Integer, change As Action(Of BookVaultEntity))
            Using context = CreateContext()
                Dim entry = context.Set(Of BookVaultEntity)().FirstOrDefault(Function(e) e.BookVaultID = bookVaultId)
                ' An unknown id returns silently, so the caller cannot tell whether a row was
                ' updated.
                If entry Is Nothing Then Return
                change(entry)
                context.SaveChanges()
            End Using
        End Sub

        Private Shared Function _Entries(context As DocuProDB, criteria As BookVaultCriteria) As IQueryable(Of BookVaultEntity)
            ' The query is composable and runs only when the caller enumerates it, which must
            ' happen before the context is disposed.
            Dim entries As IQueryable(Of BookVaultEntity) = context.Set(Of BookVaultEntity)()
            ' Each filter is added only when its criteria flag asks for it, and the filters
            ' combine with AND. For example, IncludeInactive False, IncludeRestricted True and
            ' ParentIdFilter 7 select the non-removed children of 7, restricted ones included.
            If Not criteria.IncludeInactive Then entries = entries.Where(Function(e) Not e.Removed)
            If Not criteria.IncludeRestricted Then entries = entries.Where(Function(e) Not e.Restricted)
            If criteria.BookVaultID.HasValue Then
                Dim id = criteria.BookVaultID.Value
                entries = entries.Where(Function(e) e.BookVaultID = id)
            End If
            ' Combining OnlyTopLevelItems with ParentIdFilter returns no rows, since no entry can
            ' both lack a parent and have one.
            If criteria.OnlyTopLevelItems Then entries = entries.Where(Function(e) Not e.ParentID.HasValue)
            If criteria.ParentIdFilter.HasValue Then
                Dim parentId = criteria.ParentIdFilter.Value
                entries = entries.Where(Function(e) e.ParentID.HasValue AndAlso e.ParentID.Value = parentId)
            End If
            Return entries
        End Function
#End Region

#Region "Images"
        ''' <summary>
        ''' The images of the entries the criteria select (with ParentIdFilter: the children of that entry).
        ''' </summary>
        Public Function GetImagesByParent(criteria As BookVaultCriteria) As List(Of BookVaultImageEntity)
            Using context = CreateContext()
                Dim entries = _Entries(context, criteria)
                ' The entry query is embedded as a subquery, so everything runs in one round trip.
                ' Images of removed or restricted entries drop out unless the criteria include
                ' those entries.
                Return context.Set(Of BookVaultImageEntity)().AsNoTracking().Where(Function(i) entries.Any(Function(e) e.BookVaultID = i.BookVaultID)).
                    OrderBy(Function(i) i.BookVaultID).ThenBy(Function(i) i.BookVaultImagesID).ToList()
            End Using
        End Function

        ''' <summary>The images of the entry itself (none for Nothing).</summary>
        Public Function GetImagesByBookVault(bookVaultId As Integer?) As List(Of BookVaultImageEntity)
            ' Nothing returns an empty list without opening a connection.
            If Not bookVaultId.HasValue Then Return New List(Of BookVaultImageEntity)()
            Dim id = bookVaultId.Value
            Using context = CreateContext()
                Return context.Set(Of BookVaultImageEntity)().AsNoTracking().Where(Function(i) i.BookVaultID = id).OrderBy(Function(i) i.BookVaultImagesID).ToList()
            End Using
        End Function

        ''' <summary>Inserts the image row and writes its new id back.</summary>
        Public Sub AddBookVaultImage(image As BookVaultImageEntity)
            ' SaveEntity writes the generated key into BookVaultImagesID.
            SaveEntity(image, EntityState.Added)
        End Sub

        Public Sub UpdateBookVaultImage(image As BookVaultImageEntity)
            ' Modified state overwrites every column of the image row.
            SaveEntity(image, EntityState.Modified)
        End Sub

        Public Sub DeleteImage(image As BookVaultImageEntity)
            Using context = CreateContext()
                ' Only the id is read from the argument, so the object need not be attached or
                ' fully loaded. A Nothing argument throws here.
                Dim id = image.BookVaultImagesID
                ' RemoveRange loads the matching rows, and SaveChanges deletes them. An id with no
                ' row deletes nothing and raises no error.
                context.Set(Of BookVaultImageEntity)().RemoveRange(context.Set(Of BookVaultImageEntity)().Where(Function(i) i.BookVaultImagesID = id))
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetImagesCount() As Integer
            Using context = CreateContext()
                ' Counts every image row, whatever its entry's state.
                Return context.Set(Of BookVaultImageEntity)().Count()
            End Using
        End Function
#End Region
    End Class
End Namespace
