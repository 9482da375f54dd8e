Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Customers, their group memberships and their account entries. Rows are CustomerEntity
    ''' objects, and most callers get Customer objects that CopyProperties fills by matching
    ''' property names.
    ''' </summary>
    Public Class CustomerDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Customers"
        Public Function GetCustomer(customerId As Integer) As Customer
            Dim row = GetById(customerId)
            ' An unknown id gives Nothing. Otherwise the entity's properties are copied into a new
            ' Customer wherever the names match.
            Return If(row Is Nothing, Nothing, CopyProperties(row, New Customer()))
        End Function

        Public Function GetById(customerId As Integer) As CustomerEntity
            Using context = CreateContext()
                ' Returns the detached row itself rather than a Customer.
                Return context.Customers.AsNoTracking().FirstOrDefault(Function(c) c.CustomerId = customerId)
            End Using
        End Function

        ''' <summary>
        ''' Inserts the customer; its new id is written back.
        ''' </summary>
        Public Sub AddCustomer(customer As Customer)
            Using context = CreateContext()
                ' Customer properties with no counterpart on the entity are ignored. A Nothing
                ' value copied into a value-type property becomes that type's default.
                Dim row = CopyProperties(customer, New CustomerEntity())
                context.Customers.Add(row)
                context.SaveChanges()
                ' The new id must be copied back, because the caller's Customer is not the object
                ' that was saved.
                customer.CustomerId = row.CustomerId
            End Using
        End Sub

        Public Sub UpdateCustomer(customer As Customer)
            Using context = CreateContext()
                ' A new entity marked Modified overwrites every mapped column with the Customer's
                ' values. When no row has the id, SaveChanges throws because no row was affected.
                context.Entry(CopyProperties(customer, New CustomerEntity())).State = EntityState.Modified
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Deletes the customer with its group memberships and account entries.
        ''' </summary>
        Public Sub DeleteCustomer(customerId As Integer)
            Using context = CreateContext()
                ' Memberships and account entries are removed in the same SaveChanges as the
                ' customer, so they commit together.
                context.CustomerGroupMembers.RemoveRange(context.CustomerGroupMembers.Where(Function(m) m.CustomerId = customerId))
                context.CustomerLedger.RemoveRange(context.CustomerLedger.Where(Function(l) l.CustomerId = customerId))
                context.Customers.RemoveRange(context.Customers.Where(Function(c) c.CustomerId = customerId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Active customers (all with IncludeInactive) by selection name.
        ''' </summary>
        Public Function GetCustomers(criteria As CustomerCriteria) As List(Of Customer)
            Using context = CreateContext()
                ' AsEnumerable moves the copying into memory, since reflection cannot be
                ' translated into SQL. Filtering and the selection-name order still run in the
                ' database.
                Return _Customers(context, criteria).AsEnumerable().Select(Function(c) CopyProperties(c, New Customer())).ToList()
            End Using
        End Function

        Public Function GetCustomerDropDownItems(criteria As CustomerCriteria) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' The StandardComboBoxItem constructor takes arguments, which LINQ to Entities
                ' cannot translate, so items are built after AsEnumerable.
                Return _Customers(context, criteria).AsEnumerable().Select(Function(c) New StandardComboBoxItem(c.CustomerId, c.SelectionName)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Id, selection name and name of the active customers; the same for every user.
        ''' </summary>
        Public Function GetCustomerLookup(userId As Integer) As List(Of CustomerLookup)
            Using context = CreateContext()
                ' The default CustomerCriteria selects the active customers. The
                ' object-initializer projection runs in SQL, so only three columns are read.
                Return _Customers(context, New CustomerCriteria()).
                    Select(Function(c) New CustomerLookup With {.CustomerId = c.CustomerId, .SelectionName = c.SelectionName, .Name = c.Name}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The active customer with that e-mail address (in any case) and password, Nothing when there is none.
        ''' </summary>
        Public Function GetAuthenticatedCustomer(email As String, password As String) As CustomerEntity
            Using context = CreateContext()
                Dim address = If(email, String.Empty).Trim().ToLower()
                Return context.Customers.AsNoTracking().FirstOrDefault(Function(c) c.EMail.ToLower() = address AndAlso c.Password = password AndAlso
                    c.IsActive = True)
            End Using
        End Function

        Public Function GetSelectionNameFromCustomerName(customerName As String) As String
            Using context = CreateContext()
                ' Gives an empty string rather than Nothing when no customer has the name. When
                ' several customers share the name, the database picks which one is returned.
                Return If(context.Customers.Where(Function(c) c.Name = customerName).Select(Function(c) c.SelectionName).FirstOrDefault(), String.Empty)
            End Using
        End Function

        Public Function IsCustomerNameUsed(customerNameToCheck As String, customerIdToExclude As Integer) As Boolean
            ' Passing the customer's own id lets a rename keep its current name.
            Return AnyRow(Of CustomerEntity)(Function(c) c.Name = customerNameToCheck AndAlso c.CustomerId <> customerIdToExclude)
        End Function

        Public Function IsCustomerSelectionNameUsed(selectionName As String, customerIdToExclude As Integer) As Boolean
            Return AnyRow(Of CustomerEntity)(Function(c) c.SelectionName = selectionName AndAlso c.CustomerId <> customerIdToExclude)
        End Function

        ''' <summary>
        ''' The sum of the customer's account entries up to the date.
        ''' </summary>
        Public Function GetCustomerBalance(customerId As Integer, asOfDate As Date) As Decimal
            Using context = CreateContext()
                ' Casting to Decimal? makes Sum over no rows return Nothing instead of throwing,
                ' and If then turns that into 0. The comparison is inclusive and includes any time
                ' part of the dates.
                Return If(context.CustomerLedger.Where(Function(l) l.CustomerId = customerId AndAlso l.EntryDate <= asOfDate).
                    Sum(Function(l) CType(l.Amount, Decimal?)), 0D)
            End Using
        End Function

        Public Function IsCustomerAssociatedWithReceipts(customerId As Integer) As Boolean
            ' True when any receipt row references the customer.
            Return AnyRow(Of ReceiptEntity)(Function(r) r.CustomerId = customerId)
        End Function

        Public Function IsCustomerAssociatedWithDocuments(customerId As Integer) As Boolean
            ' True when any document row references the customer.
            Return AnyRow(Of DocumentEntity)(Function(d) d.CustomerId = customerId)
        End Function

        Public Function GetNumberOfCustomersUsingReturnMethodAsDefault(returnMethodId As Integer) As Integer
            Using context = CreateContext()
                ' Inactive customers are counted too.
                Return context.Customers.Count(Function(c) c.DefaultReturnMethodId = returnMethodId)
            End Using
        End Function

        Public Function GetNumberOfCustomersUsingSourceAsDefault(sourceId As Integer) As Integer
            Using context = CreateContext()
                Return context.Customers.Count(Function(c) c.DefaultSourceId = sourceId)
            End Using
        End Function

        ''' <summary>
        ''' Every distinct e-mail address that customers have.
        ''' </summary>
        Public Function GetAllCustomerEmailAddresses() As List(Of EmailAddress)
            Using context = CreateContext()
                ' Nothing and empty addresses are removed in SQL, and Distinct also runs there, so
                ' case handling follows the database collation.
                Return context.Customers.Where(Function(c) c.EMail IsNot Nothing AndAlso c.EMail <> "").Select(Function(c) c.EMail).Distinct().
                    AsEnumerable().Select(Function(e) New EmailAddress With {.EmailAddress = e}).ToList()
            End Using
        End Function
#End Region

#Region "Groups"
        Public Sub AddCustomerGroup(customerId As Integer, groupId As Integer)
            ' The membership row is inserted directly, with no check for an existing one.
            SaveEntity(New CustomerGroupMemberEntity With {.CustomerId = customerId, .GroupId = groupId}, EntityState.Added)
        End Sub

        Public Sub DeleteCustomerGroup(customerId As Integer, groupId As Integer)
            ' Removes every row that has this customer and group pair.
            DeleteRows(Of CustomerGroupMemberEntity)(Function(m) m.CustomerId = customerId AndAlso m.GroupId = groupId)
        End Sub

        Public Function GetGroupsForSelection() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' Ordering runs in SQL, and the combo box items are built in memory after
                ' AsEnumerable.
                Return context.CustomerGroups.OrderBy(Function(g) g.Name).AsEnumerable().Select(Function(g) New StandardComboBoxItem(g.GroupId, g.Name)).ToList()
            End Using
        End Function
#End Region

        Private Shared Function _Customers(context As DocuProDB, criteria As CustomerCriteria) As IQueryable(Of CustomerEntity)
            ' AsNoTracking means nothing returned from this query is tracked, so changes must go
            ' back through UpdateCustomer.
            Dim customers = context.Customers.AsNoTracking()
            If Not criteria.IncludeInactive Then customers = customers.Where(Function(c) c.IsActive = True)
            ' Every caller of _Customers receives this selection-name order.
            Return customers.OrderBy(Function(c) c.SelectionName)
        End Function
    End Class
End Namespace
