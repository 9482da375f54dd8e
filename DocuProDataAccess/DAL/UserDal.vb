Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Each method opens and disposes its own context, and users are matched by exact UserName or
    ''' UserId.
    ''' </summary>
    Public Class UserDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Users, departments and roles"
        ''' <summary>
        ''' True when one of the user's roles grants the security key.
        ''' </summary>
        Public Function IsUserAuthorized(userId As Integer, securityKey As String) As Boolean
            Using context = CreateContext()
                ' The join pairs the user's role rows with each role's permissions, and Any
                ' becomes a single existence query. A user with no roles, or an unknown id, gives
                ' False.
                Return context.UserRoles.Where(Function(r) r.UserId = userId).
                    Join(context.RolePermissions, Function(r) r.RoleId, Function(p) p.RoleId, Function(r, p) p).
                    Any(Function(p) p.SecurityKey = securityKey)
            End Using
        End Function

        Public Function GetUser(userName As String) As UserEntity
            Using context = CreateContext()
                ' This is an untracked read, and it returns Nothing when no user has that name.
                Return context.Users.AsNoTracking().FirstOrDefault(Function(u) u.UserName = userName)
            End Using
        End Function

        ''' <summary>
        ''' The user's id, 0 when there is no such user.
        ''' </summary>
        Public Function GetUserId(userName As String) As Integer
            Using context = CreateContext()
                Return context.Users.Where(Function(u) u.UserName = userName).Select(Function(u) u.UserId).FirstOrDefault()
            End Using
        End Function

        Public Function GetUserDepartments(userName As String) As List(Of Integer)
            Using context = CreateContext()
                ' The join runs through Users, so an unknown name yields an empty list rather than
                ' an error. The ids come back ascending.
                Return context.Users.Where(Function(u) u.UserName = userName).
                    Join(context.UserDepartments, Function(u) u.UserId, Function(d) d.UserId, Function(u, d) d.DepartmentId).OrderBy(Function(d) d).ToList()
            End Using
        End Function

        ''' <summary>
        ''' This gives the same result as the name overload without the join. VB picks this overload
        ''' for an Integer argument.
        ''' </summary>
        Public Function GetUserDepartments(userId As Integer) As List(Of Integer)
            Using context = CreateContext()
                Return context.UserDepartments.Where(Function(d) d.UserId = userId).Select(Function(d) d.DepartmentId).OrderBy(Function(d) d).ToList()
            End Using
        End Function

        Public Function CanUserAccessDepartment(userId As Long, departmentId As Long) As Boolean
            ' The Long ids are compared with the stored columns. No matching row means no access.
            Return AnyRow(Of UserDepartmentEntity)(Function(d) d.UserId = userId AndAlso d.DepartmentId = departmentId)
        End Function

        ''' <summary>
        ''' Users by full name, with their ids.
        ''' </summary>
        Public Function GetUsersForSelection(criteria As UserCriteria) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' A Nothing FullName falls back to UserName in the text. The sort is on FullName
                ' alone, so those users are placed wherever the database orders a NULL.
                Return context.Users.OrderBy(Function(u) u.FullName).AsEnumerable().
                    Select(Function(u) New StandardComboBoxItem(u.UserId, If(u.FullName, u.UserName))).ToList()
            End Using
        End Function

        Public Function GetUsersWithRoles() As List(Of UserWithRoles)
            Using context = CreateContext()
                ' All user-role rows are read once and matched to users in memory, which avoids
                ' one query per user. A user with no roles gets an empty RoleIds list.
                Dim roles = context.UserRoles.ToList()
                Return context.Users.OrderBy(Function(u) u.UserName).AsEnumerable().Select(Function(u) New UserWithRoles With {
                    .UserId = u.UserId, .UserName = u.UserName, .FullName = u.FullName,
                    .RoleIds = roles.Where(Function(r) r.UserId = u.UserId).Select(Function(r) r.RoleId).OrderBy(Function(r) r).ToList()}).ToList()
            End Using
        End Function

        Public Function IsPublicPrintingUser(userId As Long) As Boolean
            ' This is False both for an unknown id and for a user without the flag.
            Return AnyRow(Of UserEntity)(Function(u) u.UserId = userId AndAlso u.IsPublicPrintingUser)
        End Function

        Public Function DoesUserRoleExist(userId As Integer, roleId As Long) As Boolean
            Return AnyRow(Of UserRoleEntity)(Function(r) r.UserId = userId AndAlso r.RoleId = roleId)
        End Function

        Public Sub AddUserRole(userId As Integer, roleId As Long)
            ' Nothing here looks for an existing pair. DoesUserRoleExist is the check to run first
            ' if duplicates must be avoided.
            SaveEntity(New UserRoleEntity With {.UserId = userId, .RoleId = roleId}, EntityState.Added)
        End Sub

        Public Sub RemoveUserRole(userId As Integer, roleId As Long)
            ' Every row for the pair is deleted, and finding none is not an error.
            DeleteRows(Of UserRoleEntity)(Function(r) r.UserId = userId AndAlso r.RoleId = roleId)
        End Sub
#End Region

#Region "E-mail address book and signature"
        Public Sub AddUserEmailAddress(userId As Integer, emailAddress As String)
            ' The address is stored as given. DoesUserEmailAddressExist and
            ' UpdateUserEmailAddressLastUsed compare trimmed text, so callers pass it trimmed for
            ' those methods to find it. LastUsed starts at the local clock time.
            SaveEntity(New UserEmailAddressEntity With {.UserId = userId, .EmailAddress = emailAddress, .LastUsed = Date.Now}, EntityState.Added)
        End Sub

        Public Sub RemoveUserEmailAddress(userId As Integer, emailAddress As String)
            DeleteRows(Of UserEmailAddressEntity)(Function(e) e.UserId = userId AndAlso e.EmailAddress = emailAddress)
        End Sub

        Public Function DoesUserEmailAddressExist(userId As Integer, emailAddress As String) As Boolean
            ' A Nothing address throws here on Trim before any query runs.
            Dim stored = emailAddress.Trim()
            Return AnyRow(Of UserEmailAddressEntity)(Function(e) e.UserId = userId AndAlso e.EmailAddress = stored)
        End Function

        Public Sub UpdateUserEmailAddressLastUsed(userId As Integer, emailAddress As String)
            Dim stored = emailAddress.Trim()
            Using context = CreateContext()
                ' The rows are tracked, so setting LastUsed and calling SaveChanges updates them.
                ' No match leaves the table unchanged.
                For Each row In context.UserEmailAddresses.Where(Function(e) e.UserId = userId AndAlso e.EmailAddress = stored)
                    row.LastUsed = Date.Now
                Next
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' The user's addresses, the last used first.
        ''' </summary>
        Public Function GetUserEmailAddressListing(userId As Integer) As List(Of EmailAddress)
            Using context = CreateContext()
                ' The sort runs in the database, and the EmailAddress objects are built in memory
                ' afterwards.
                Return context.UserEmailAddresses.Where(Function(e) e.UserId = userId).OrderByDescending(Function(e) e.LastUsed).AsEnumerable().
                    Select(Function(e) New EmailAddress With {.EmailAddress = e.EmailAddress, .LastUsed = e.LastUsed}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The user's signature, "" when there is none.
        ''' </summary>
        Public Function GetEmailSignature(userId As Integer) As String
            Using context = CreateContext()
                ' The If turns both a missing row and a NULL signature into "".
                Return If(context.UserEmailSignatures.Where(Function(s) s.UserId = userId).Select(Function(s) s.Signature).FirstOrDefault(), String.Empty)
            End Using
        End Function

        Public Sub SaveEmailSignature(userId As Integer, signature As String)
            Using context = CreateContext()
                ' Find looks the row up by its key, the UserId, so each user has at most one
                ' signature row. The row is inserted the first time and overwritten after that.
                Dim row = context.UserEmailSignatures.Find(userId)
                If row Is Nothing Then
                    context.UserEmailSignatures.Add(New UserEmailSignatureEntity With {.UserId = userId, .Signature = signature})
                Else
                    row.Signature = signature
                End If
                context.SaveChanges()
            End Using
        End Sub
#End Region
    End Class
End Namespace
