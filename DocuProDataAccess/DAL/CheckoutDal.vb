Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Tracks who holds an item, keyed by item id and item type. Each holder is a row identified by
    ''' user, workstation and application, so one user at two workstations holds two separate rows.
    ''' IsCheckedOut, CheckOut and the five-argument CheckIn all use that same key.
    ''' </summary>
    Public Class CheckoutDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Whether someone other than this user, workstation and application holds the item.
        ''' </summary>
        Public Function IsCheckedOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String) As CheckoutResponse
            Using context = CreateContext()
                ' The caller's rows are excluded only when user, workstation and application all
                ' match. For example, user 5 at WS1 asking about an item that user 5 holds at WS2
                ' sees it as checked out. When several others hold the item, the oldest checkout
                ' is reported.
                Dim holder = context.Checkouts.Where(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType AndAlso
                    Not (c.UserId = userId AndAlso c.Workstation = workstation AndAlso c.ApplicationId = applicationId)).
                    OrderBy(Function(c) c.CheckoutDate).FirstOrDefault()
                ' With no other holder, the response carries no holder fields.
                If holder Is Nothing Then Return New CheckoutResponse()
                ' The user name is read by a separate query and is Nothing when no user row has
                ' that id.
                Return New CheckoutResponse With {.IsCheckedOut = True, .UserId = holder.UserId, .Workstation = holder.Workstation,
                    .ApplicationId = holder.ApplicationId, .CheckoutDate = holder.CheckoutDate,
                    .UserName = context.Users.Where(Function(u) u.UserId = holder.UserId).Select(Function(u) u.UserName).FirstOrDefault()}
            End Using
        End Function

        ''' <summary>
        ''' Records that the user holds the item, once.
        ''' </summary>
        Public Sub CheckOut(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
            Using context = CreateContext()
                ' Repeating the call with the same five values leaves a single row, and the first
                ' CheckoutDate is kept.
                If Not _Find(context, itemId, itemType, userId, workstation, applicationId).Any() Then
                    context.Checkouts.Add(New CheckoutEntity With {.ItemId = itemId, .ItemType = itemType, .UserId = userId,
                        .Workstation = workstation, .ApplicationId = applicationId, .CheckoutDate = Date.Now})
                    context.SaveChanges()
                End If
            End Using
        End Sub

        Public Sub CheckIn(itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String)
            Using context = CreateContext()
                ' Removes only the caller's own rows and leaves other holders in place. When no
                ' row matches, nothing happens.
                context.Checkouts.RemoveRange(_Find(context, itemId, itemType, userId, workstation, applicationId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Releases the item from whoever holds it.
        ''' </summary>
        Public Sub CheckIn(itemId As Integer, itemType As Integer)
            ' Unlike the five-argument overload, this removes every holder's row for the item.
            DeleteRows(Of CheckoutEntity)(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType)
        End Sub

        Public Function GetCheckouts() As List(Of CheckOutItem)
            Using context = CreateContext()
                ' The group join with DefaultIfEmpty is a left join. A checkout whose user row is
                ' missing still appears, with UserName Nothing.
                Return (From c In context.Checkouts
                        Group Join u In context.Users On c.UserId Equals u.UserId Into users = Group
                        From u In users.DefaultIfEmpty()
                        Order By c.CheckoutDate
                        Select New CheckOutItem With {.CheckoutId = c.CheckoutId, .ItemId = c.ItemId, .ItemType = c.ItemType, .UserId = c.UserId,
                            .UserName = u.UserName, .Workstation = c.Workstation, .ApplicationId = c.ApplicationId, .CheckoutDate = c.CheckoutDate}).ToList()
            End Using
        End Function

        Public Sub DeleteCheckout(checkoutId As Integer)
            ' An id that matches no row deletes nothing and raises no error.
            DeleteRows(Of CheckoutEntity)(Function(c) c.CheckoutId = checkoutId)
        End Sub

        Private Shared Function _Find(context As DocuProDB, itemId As Integer, itemType As Integer, userId As Integer, workstation As String, applicationId As String) As IQueryable(Of CheckoutEntity)
            ' The database compares the strings, so case sensitivity for workstation and
            ' application follows its collation.
            Return context.Checkouts.Where(Function(c) c.ItemId = itemId AndAlso c.ItemType = itemType AndAlso c.UserId = userId AndAlso
                c.Workstation = workstation AndAlso c.ApplicationId = applicationId)
        End Function
    End Class
End Namespace
