Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' Joins the "Database" collection, so these tests share one DatabaseFixture and do not run in
    ''' parallel with other tests in that collection. Assertions look up the rows each test inserted
    ''' rather than assuming the tables are empty.
    ''' </summary>
    <Collection("Database")>
    Public Class UserProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As UserProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            ' Builds the processor on the fixture's own connection string, so it reads exactly the
            ' rows that _db.Insert writes.
            _processor = New UserProcessor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub UserLookups()
            Dim clerk As New UserEntity With {.UserName = "jclerk", .FullName = "Jo Clerk"}
            Dim kiosk As New UserEntity With {.UserName = "kiosk", .FullName = "Public Kiosk", .IsPublicPrintingUser = True}
            ' The code relies on Insert filling in each UserId, because the department rows below
            ' are keyed on clerk.UserId.
            _db.Insert(clerk, kiosk)
            ' Departments are inserted as 4 and then 2. The expected {2, 4} therefore shows that
            ' both GetUserDepartments overloads return ids in ascending order.
            _db.Insert(New UserDepartmentEntity With {.UserId = clerk.UserId, .DepartmentId = 4}, New UserDepartmentEntity With {.UserId = clerk.UserId, .DepartmentId = 2})

            Assert.Equal("Jo Clerk", _processor.GetUser("jclerk").FullName)
            Assert.Equal(clerk.UserId, _processor.GetUserId("jclerk"))
            Assert.Equal({2, 4}, _processor.GetUserDepartments("jclerk"))
            Assert.Equal({2, 4}, _processor.GetUserDepartments(clerk.UserId))
            Assert.True(_processor.IsPublicPrintingUser(kiosk.UserId))
            Assert.False(_processor.IsPublicPrintingUser(clerk.UserId))

            ' With IncludeAllUserEntry the first item is an added "All" entry with value 0. The
            ' next lines check that without the flag the first item is a real user.
            Dim withAll = _processor.GetUsersForSelection(New UserCriteria With {.IncludeAllUserEntry = True})
            Assert.Equal("All", withAll(0).DisplayText)
            Assert.Equal(0, withAll(0).Value)
            Assert.Contains("Jo Clerk", withAll.Select(Function(u) u.DisplayText))
            Assert.NotEqual("All", _processor.GetUsersForSelection(New UserCriteria())(0).DisplayText)
        End Sub

        <Fact>
        Public Sub RoleIsGrantedOnceAndRevoked()
            Dim user As New UserEntity With {.UserName = "roles"}
            _db.Insert(user)
            _processor.SaveUserRole(user.UserId, 12, True)
            ' Granting role 12 a second time must not add a second row. The expected list holds 12
            ' only once.
            _processor.SaveUserRole(user.UserId, 12, True)
            _processor.SaveUserRole(user.UserId, 13, True)
            ' RoleIds holds Long values, so the expected array uses 12L and 13L.
            Assert.Equal({12L, 13L}, _processor.GetUsersWithRoles().Single(Function(u) u.UserId = user.UserId).RoleIds)

            _processor.SaveUserRole(user.UserId, 12, False)
            ' Revoking role 99, which was never granted, must not throw or change the roles. This
            ' leaves only 13.
            _processor.SaveUserRole(user.UserId, 99, False)
            Assert.Equal({13L}, _processor.GetUsersWithRoles().Single(Function(u) u.UserId = user.UserId).RoleIds)
        End Sub

        <Fact>
        Public Sub AddressBookMergesCustomerAddressesWithoutDuplicates()
            ' The two customers' emails differ only in letter case. The user's list also adds a
            ' third spelling, yet the listing must hold exactly one case-insensitive match across
            ' all three sources.
            _db.Insert(New CustomerEntity With {.Name = "Title Co", .SelectionName = "TITLECO", .EMail = "Orders@TitleCo.com"},
                       New CustomerEntity With {.Name = "Title Co 2", .SelectionName = "TITLECO2", .EMail = "orders@titleco.com"})
            ' The list mixes a padded address, an empty string and a blank string. 9501 is only a
            ' user id; no user row is inserted for it. The padded entry must be stored trimmed,
            ' and the blank entries must be dropped.
            _processor.UpdateUserEmailAddressList(New List(Of String) From {" zed@example.com ", "", "   ", "orders@titleco.com"}, 9501)
            ' The same address, sent again without padding, must not produce a second entry.
            _processor.UpdateUserEmailAddressList(New List(Of String) From {"zed@example.com"}, 9501)
            _processor.AddUserEmailAddress(9501, "gone@example.com")
            ' The address is added and then removed, so it must be absent from the listing.
            _processor.RemoveUserEmailAddress(9501, "gone@example.com")

            Dim listing = _processor.GetUserEmailAddressListing(9501).Select(Function(a) a.EmailAddress).ToList()
            Assert.Single(listing, "zed@example.com")
            ' The listing is compared to a sorted copy of itself, which proves it comes back in
            ' ascending order.
            Assert.Equal(listing.OrderBy(Function(a) a).ToList(), listing)
            Assert.Single(listing, Function(a) a.Equals("orders@titleco.com", StringComparison.OrdinalIgnoreCase))
            Assert.DoesNotContain("gone@example.com", listing)
            ' A null list raises ArgumentNullException instead of being treated as an empty list.
            Assert.Throws(Of ArgumentNullException)(Sub() _processor.UpdateUserEmailAddressList(Nothing, 9501))
        End Sub

        <Fact>
        Public Sub AnAddressSentWithSpacesTwiceIsStoredOnce()
            _processor.UpdateUserEmailAddressList(New List(Of String) From {" carol@z.net "}, 9503)
            ' Trimming happens before the duplicate check. The second padded send is therefore
            ' recognised as the same address, and the stored form has no spaces.
            _processor.UpdateUserEmailAddressList(New List(Of String) From {" carol@z.net "}, 9503)
            Assert.Single(_processor.GetUserEmailAddressListing(9503).Select(Function(a) a.EmailAddress), "carol@z.net")
        End Sub

        <Fact>
        Public Sub EmailSignatureIsSavedAndReplaced()
            ' A user with no saved signature gets an empty string, not Nothing.
            Assert.Equal("", _processor.GetEmailSignature(9502))
            _processor.SaveEmailSignature(9502, "Regards")
            ' The second save replaces the first signature rather than appending to it.
            _processor.SaveEmailSignature(9502, "Kind regards")
            Assert.Equal("Kind regards", _processor.GetEmailSignature(9502))
        End Sub
    End Class

    <Collection("Database")>
    Public Class CustomerProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As CustomerProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New CustomerProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Builds a customer meant to pass the validation rules tested below. It has a name, a
        ''' selection name, the Cash account type, an email made from the lowercased selection name,
        ''' a five-character zip and IsActive set.
        ''' </summary>
        Private Shared Function NewCustomer(selectionName As String) As Customer
            Return New Customer With {.Name = selectionName & " Inc", .SelectionName = selectionName, .AccountType = AccountTypes.Cash,
                .EMail = selectionName.ToLower() & "@example.com", .Zip = "62701", .IsActive = True}
        End Function

        <Fact>
        Public Sub CustomerIsSavedReadAndUpdated()
            Dim customer = NewCustomer("ACME")
            ' SaveCustomer returns the list of validation failures, which is empty on success.
            ' With the second argument True it validates first. It also sets CustomerId on insert.
            Assert.Empty(_processor.SaveCustomer(customer, True))
            Assert.True(customer.CustomerId > 0)
            customer.City = "Springfield"
            ' The second save now has an id, so it updates the row. The selection-name uniqueness
            ' rule must not count the customer against itself.
            Assert.Empty(_processor.SaveCustomer(customer, True))

            Assert.Equal("Springfield", _processor.GetCustomer(customer.CustomerId).City)
            Dim entity = _processor.GetById(customer.CustomerId)
            ' Credit was never set on the Customer, so the nullable flag reads back as False.
            Assert.False(entity.Credit.Value)
            Assert.True(entity.IsActive.Value)
            ' The second argument is a customer id to exclude. With 0 nothing is excluded and the
            ' name is found. With the owner's id the match is ignored.
            Assert.True(_processor.IsCustomerNameUsed("ACME Inc", 0))
            Assert.False(_processor.IsCustomerNameUsed("ACME Inc", customer.CustomerId))
            Assert.Equal("ACME", _processor.GetSelectionNameFromCustomerName("ACME Inc"))
        End Sub

        <Fact>
        Public Sub NullFlagsReadAsFalse()
            ' The row is inserted with every flag column left unset.
            Dim row As New CustomerEntity With {.Name = "Flags", .SelectionName = "FLAGS"}
            _db.Insert(row)
            Dim entity = _processor.GetById(row.CustomerId)
            ' GetById turns each unset flag into False. All five flags are checked at once as one
            ' array.
            Assert.Equal({False, False, False, False, False}, {entity.EmailReceipts, entity.Credit, entity.Debit, entity.IsActive, entity.PrintReturnLabels})
            ' An id with no row returns Nothing rather than throwing.
            Assert.Null(_processor.GetById(-1))
        End Sub

        <Fact>
        Public Sub EachValidationRuleHasItsMessageAndBlocksTheSave()
            Dim taken = NewCustomer("TAKEN")
            ' This customer is saved without validation only so that it holds the selection name
            ' TAKEN.
            _processor.SaveCustomer(taken, False)

            ' Each field breaks one rule. The name is whitespace only. The selection name is a
            ' duplicate. The email is empty while email receipts are on. A password is given
            ' without a valid email. No account type is set. The zip has 3 characters.
            Dim bad As New Customer With {.Name = " ", .SelectionName = "TAKEN", .EMail = "", .EmailReceipts = True, .Password = "pw", .Zip = "123"}
            ' All six failures are reported together in this fixed order; validation does not stop
            ' at the first one.
            Assert.Equal({
                "Customer must have a name. Please enter a name for this customer.",
                "Customer selection name is already used. Please enter a unique selection name for this customer.",
                "You must enter a valid email address for this customer. Please enter a valid email address.",
                "You must enter a valid email address before using customer login with a password.",
                "No account type selected. Please select an account type for this customer.",
                "Customer zip code must be at least 5 characters."}, _processor.SaveCustomer(bad, True).Select(Function(v) v.Message))
            ' CustomerId stays 0 because a failed validation prevents the insert.
            Assert.Equal(0, bad.CustomerId)

            Dim noSelection = NewCustomer("X")
            noSelection.SelectionName = ""
            noSelection.EMail = "not-an-address"
            ' An empty selection name gets its own message, separate from the duplicate message. A
            ' malformed email fails the same check as an empty one. There is no password here, so
            ' the login message does not appear.
            Assert.Equal({"Customer must have a selection name. Please enter a selection name for this customer.",
                "You must enter a valid email address for this customer. Please enter a valid email address."},
                _processor.SaveCustomer(noSelection, True).Select(Function(v) v.Message))
            ' Without validation anything is saved.
            Assert.Empty(_processor.SaveCustomer(bad, False))
            ' With validation off, even the invalid customer is inserted and gets an id.
            Assert.True(bad.CustomerId > 0)
        End Sub

        <Fact>
        Public Sub CashAccountNeedsAZeroBalance()
            Dim customer = NewCustomer("OWES")
            _processor.SaveCustomer(customer, True)
            ' The ledger entries are +40 and -15.5.
            _db.Insert(New CustomerLedgerEntity With {.CustomerId = customer.CustomerId, .EntryDate = New Date(2024, 1, 1), .Amount = 40D},
                       New CustomerLedgerEntity With {.CustomerId = customer.CustomerId, .EntryDate = New Date(2024, 2, 1), .Amount = -15.5D})
            ' The balance is counted as of a date between the two entries, so only the first entry
            ' counts: 40.
            Assert.Equal(40D, _processor.GetCustomerBalance(customer.CustomerId, New Date(2024, 1, 15)))
            ' Counted as of now, both entries count: 40 - 15.5 = 24.5.
            Assert.Equal(24.5D, _processor.GetCustomerBalance(customer.CustomerId, Date.Now))

            ' A Cash account needs a zero balance. The 24.5 balance therefore blocks the save with
            ' this single message.
            Assert.Equal({"Customer must have a $0.00 balance to be a cash account type."}, _processor.SaveCustomer(customer, True).Select(Function(v) v.Message))
            customer.AccountType = AccountTypes.Charge
            ' Charge has no balance rule, so the same customer now saves cleanly.
            Assert.Empty(_processor.SaveCustomer(customer, True))
        End Sub

        <Fact>
        Public Sub DeleteIsBlockedByReceiptsAndDocuments()
            Dim linked = NewCustomer("LINKED")
            Dim free = NewCustomer("FREE")
            _processor.SaveCustomer(linked, False)
            _processor.SaveCustomer(free, False)
            _db.Insert(New ReceiptEntity With {.ReceiptNumber = 1, .CustomerId = linked.CustomerId, .ReceiptDate = Date.Today},
                       New DocumentEntity With {.DocumentNumber = "2024-1", .CustomerId = linked.CustomerId})

            ' Both blockers are reported, receipts first. The next line confirms the customer was
            ' not deleted.
            Assert.Equal({"This customer is associated with previous receipts and cannot be deleted.",
                "This customer is associated with previous documents and cannot be deleted."}, _processor.DeleteCustomer(linked.CustomerId).Select(Function(v) v.Message))
            Assert.NotNull(_processor.GetCustomer(linked.CustomerId))
            ' With no linked rows, the delete succeeds. GetCustomer then returns Nothing.
            Assert.Empty(_processor.DeleteCustomer(free.CustomerId))
            Assert.Null(_processor.GetCustomer(free.CustomerId))
        End Sub

        <Fact>
        Public Sub PickListsAndLookup()
            _processor.SaveCustomer(NewCustomer("PICK"), False)
            ' IncludeBlankItemAtTop puts a placeholder first, with id 0 and an empty name.
            Dim customers = _processor.GetCustomers(New CustomerCriteria With {.IncludeBlankItemAtTop = True})
            Assert.Equal(0, customers(0).CustomerId)
            Assert.Equal("", customers(0).Name)
            Assert.Contains("PICK", customers.Select(Function(c) c.SelectionName))
            ' In the drop-down items, DisplayText carries the selection name, not the full name.
            Assert.Contains("PICK", _processor.GetCustomerDropDownItems(New CustomerCriteria()).Select(Function(c) c.DisplayText))
            Assert.Contains("PICK Inc", _processor.GetCustomerLookup(1).Select(Function(c) c.Name))
        End Sub

        <Fact>
        Public Sub GroupsAndTheirPickList()
            Dim group As New CustomerGroupEntity With {.Name = "Title companies"}
            _db.Insert(group)
            ' Passing True with a caption adds a leading entry with value -1 and that caption.
            Dim groups = _processor.GetGroupsForSelection(True, "(none)")
            Assert.Equal(-1, groups(0).Value)
            Assert.Equal("(none)", groups(0).DisplayText)
            Assert.Contains("Title companies", groups.Select(Function(g) g.DisplayText))

            _processor.AddCustomerGroup(77, group.GroupId)
            ' Customer 77 has no customer row. Adding the membership and then deleting it must
            ' leave nothing, which is checked directly through DocuProDB.
            _processor.DeleteCustomerGroup(77, group.GroupId)
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.False(context.CustomerGroupMembers.Any(Function(m) m.CustomerId = 77))
            End Using
        End Sub

        <Fact>
        Public Sub ReturnMethodAndSourceDeleteWarningsFollowTheCount()
            Dim one = NewCustomer("RM1")
            one.DefaultReturnMethodId = 801
            one.DefaultSourceId = 901
            Dim two = NewCustomer("RM2")
            ' Return method 801 is the default for two customers. Source 901 is the default for
            ' only one.
            two.DefaultReturnMethodId = 801
            _processor.SaveCustomer(one, False)
            _processor.SaveCustomer(two, False)

            ' The message includes the count and uses plural wording for 2 customers.
            Assert.Equal("This Return Method is associated with 2 customers. Do you want to delete the default on these customers records?",
                _processor.CanDeleteReturnMethod(801).Single().Message)
            ' For a single customer the wording switches to the singular.
            Assert.Equal("This Source Type is associated with 1 customer. Do you want to delete the default on this customer record?",
                _processor.CanDeleteSource(901).Single().Message)
            ' This check is reported with Warning severity.
            Assert.Equal(ErrorSeverity.Warning, _processor.CanDeleteSource(901).Single().Severity)
            ' A return method used by no customer yields no messages.
            Assert.Empty(_processor.CanDeleteReturnMethod(802))
        End Sub

        <Fact>
        Public Sub CustomerLogsInWithEmailAndPassword()
            Dim customer = NewCustomer("LOGIN")
            customer.Password = "s3cret"
            _processor.SaveCustomer(customer, True)
            ' The stored email is lowercase but the login uses uppercase, so the email match
            ' ignores case.
            Assert.Equal(customer.CustomerId, _processor.GetAuthenticatedCustomer("LOGIN@example.com", "s3cret").CustomerId)
            ' A wrong password returns Nothing instead of a customer.
            Assert.Null(_processor.GetAuthenticatedCustomer("login@example.com", "wrong"))
        End Sub
    End Class
End Namespace
