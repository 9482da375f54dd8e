Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.ExportClasses.FeeStructures
Imports DocuProCommon.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.DAL
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    ''' <summary>
    ''' Integration tests that drive ReceiptProcessor against the database shared by the "Database"
    ''' xUnit collection, so these tests do not run in parallel with the other tests in that
    ''' collection. Each test inserts its own rows through the fixture's Insert, then calls
    ''' processor methods and asserts what comes back, including the exact order of validation
    ''' messages. Names ending in 7 and numbers in the 70000 range mark this class's rows. List
    ''' checks use Contains or DoesNotContain, or filter by those values, so they still hold when
    ''' the database has rows from other tests. The receipt-number tests read and write the
    ''' "next_receipt_number" option through _NextReceiptNumber, and most fee tests build their data
    ''' with _Structure.
    ''' </summary>
    <Collection("Database")>
    Public Class ReceiptProcessorTests
        ''' <summary>
        ''' Collection fixture that xUnit injects. It supplies the connection string and the Insert
        ''' helper that these tests use to seed rows and get their generated ids back.
        ''' </summary>
        Private ReadOnly _db As DatabaseFixture
        ''' <summary>
        ''' xUnit creates a new instance of the class for each test, so each test gets its own
        ''' processor, all on the same connection string.
        ''' </summary>
        Private ReadOnly _processor As ReceiptProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New ReceiptProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Keeps the messages in the order the processor returned them, so Assert.Equal against an
        ''' array checks both which rules failed and the order they are reported in.
        ''' </summary>
        Private Shared Function _Messages(items As IEnumerable(Of ValidationItem)) As String()
            Return items.Select(Function(v) v.Message).ToArray()
        End Function

        ''' <summary>
        ''' With a value, stores it as the next receipt number and returns it as read back. With no
        ''' value, the criteria's OptionValue is Nothing, neither write runs, and the call only
        ''' reads. The return is a string, so callers compare it with text such as "70011".
        ''' </summary>
        Private Function _NextReceiptNumber(Optional setTo As Integer? = Nothing) As String
            Dim options As New OptionsDal(_db.ConnectionString)
            Dim criteria As New OptionCriteria("next_receipt_number") With {.OptionValue = setTo?.ToString()}
            ' Exactly one of the two writes runs. If the option exists it is updated here, and the
            ' existence check on the next line then sees it and skips the add. If it does not
            ' exist, this line is skipped and the next line adds it.
            If setTo.HasValue AndAlso options.DoesOptionExist(criteria) Then options.SetOption(criteria)
            If setTo.HasValue AndAlso Not options.DoesOptionExist(criteria) Then options.AddOption(criteria)
            ' Reading back after the write means the returned value is whatever the database now
            ' holds, not just the echoed argument.
            Return options.GetOptionValue(criteria)
        End Function

        Private Function _Structure(name As String, ParamArray formulas As String()) As FeeStructure
            Dim row As New FeeStructure With {.Name = name, .IsActive = True,
                .FeeItems = formulas.Select(Function(f, i) New FeeItem With {.Name = $"Fee {i}", .Formula = f, .AccountId = 70100}).ToList()}
            _db.Insert(row)
            Return row
        End Function

        ''' <summary>
        ''' Covers a full receipt round trip and the read-only views built from it: receipt types,
        ''' lookup by number, the support views, the void view, and the event-log detail.
        ''' </summary>
        <Fact>
        Public Sub ReceiptRecordsAndSupportViews()
            ' The related rows are inserted before the receipt because the receipt needs their
            ' generated ids.
            Dim customer As New CustomerEntity With {.Name = "Receipt Customer 7"}
            Dim drawer As New CashDrawer With {.Name = "Support Drawer 7", .IsActive = True}
            Dim user As New UserEntity With {.UserName = "receipt.clerk7"}
            Dim document As New DocumentEntity With {.DocumentNumber = "R7-DOC-1"}
            _db.Insert(customer, drawer, user, document)
            ' ReceiptType is left unset here; the test sets it later through GetReceiptById and
            ' UpdateReceipt to prove the update is written.
            Dim receipt As New ReceiptEntity With {.ReceiptNumber = 70001, .ReceiptDate = #2024-05-06#, .CustomerId = customer.CustomerId,
                .CashDrawerId = drawer.CashDrawerId, .UserId = user.UserId, .Workstation = "WS7"}
            _db.Insert(receipt)
            Dim item As New ReceiptItemEntity With {.ReceiptId = receipt.ReceiptId, .DocumentId = document.DocumentId, .Description = "Deed", .Amount = 20D}
            _db.Insert(item)
            ' Two transactions: a 20 cash charge tied to the item, and a voided 5 with no item.
            ' The views below report them in this order: amounts 20 then 5, void flags False then
            ' True.
            _db.Insert(New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .ReceiptItemId = item.ReceiptItemId, .Amount = 20D, .PaymentType = "Cash"},
                       New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .Amount = 5D, .Void = True})

            Dim loaded = _processor.GetReceiptById(receipt.ReceiptId)
            loaded.ReceiptType = "Recording 7"
            _processor.UpdateReceipt(loaded)
            ' After the update, the new type text shows up in the list of receipt types.
            Assert.Contains("Recording 7", _processor.GetReceiptTypes(False))
            ' Passing True puts an empty string first, giving a blank entry at the top of the
            ' list.
            Assert.Equal("", _processor.GetReceiptTypes(True)(0))
            ' The number is looked up as text.
            Assert.Equal(receipt.ReceiptId, _processor.GetIdByNumber("70001"))
            ' An unknown number gives 0 rather than throwing or returning Nothing.
            Assert.Equal(0, _processor.GetIdByNumber("70999"))

            ' The support details resolve the customer, drawer and user ids to their names, and
            ' carry the workstation text through unchanged.
            Dim details = _processor.GetSupportReceiptDetails(receipt.ReceiptId)
            Assert.Equal({"Recording 7", "Receipt Customer 7", "Support Drawer 7", "receipt.clerk7", "WS7"},
                         {details.ReceiptType, details.CustomerName, details.CashDrawer, details.UserName, details.Workstation})
            ' The item view takes its document number from the linked DocumentEntity, not from the
            ' item row.
            Assert.Equal(("R7-DOC-1", 20D), _processor.GetSupportReceiptItemsForReceipt(receipt.ReceiptId).Select(Function(i) (i.DocumentNumber, i.Amount)).Single())
            ' The support transaction view keeps the voided 5 alongside the 20.
            Assert.Equal({20D, 5D}, _processor.GetSupportTransactionItemsForReciept(receipt.ReceiptId).Select(Function(t) t.Amount))
            Assert.Equal({False, True}, _processor.GetReceiptTransactionsInfo(receipt.ReceiptId).Select(Function(t) t.Void))
            Dim voidView = _processor.GetVoidReceipt(receipt.ReceiptId)
            ' The expected total is 20, not 25, so the voided 5 (which also has no receipt item)
            ' is left out. IsVoid is False because the receipt itself was never voided, only one
            ' of its transactions.
            Assert.Equal(("Receipt Customer 7", 20D, False), (voidView.CustomerName, voidView.Total, voidView.IsVoid))

            ' There is no read method for these details, so the assertion queries the entity set
            ' directly through a fresh context.
            _processor.AddEventLogReceiptDetail(New EventLogReceiptDetailsEntity With {.ReceiptId = receipt.ReceiptId, .Details = "Reprinted", .UserId = 70001, .EntryDateTime = Now})
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.True(context.Set(Of EventLogReceiptDetailsEntity)().Any(Function(e) e.ReceiptId = receipt.ReceiptId AndAlso e.Details = "Reprinted"))
            End Using
        End Sub

        ''' <summary>
        ''' DeleteReceipt returns a receipt number to the counter only when the deleted receipt
        ''' holds the last issued number. RemoveReceipt deletes without touching the counter.
        ''' </summary>
        <Fact>
        Public Sub DeleteRemovesTheReceiptWithItsLinesAndGivesOnlyTheLastNumberBack()
            Dim older As New ReceiptEntity With {.ReceiptNumber = 70008, .ReceiptDate = Now}
            Dim last As New ReceiptEntity With {.ReceiptNumber = 70010, .ReceiptDate = Now}
            _db.Insert(older, last)
            Dim item As New ReceiptItemEntity With {.ReceiptId = last.ReceiptId, .Amount = 3D}
            _db.Insert(item)
            ' The input and the transaction hang off the item of the last receipt; the asserts
            ' after the delete check that both are gone with it.
            _db.Insert(New ReceiptInputEntity With {.ReceiptItemId = item.ReceiptItemId, .Code = "pages", .Value = "3"},
                       New TransactionEntity With {.ReceiptId = last.ReceiptId, .ReceiptItemId = item.ReceiptItemId, .Amount = 3D})

            ' Sets the counter one above the highest receipt used here (70010), so 70010 counts as
            ' the last issued number.
            _NextReceiptNumber(70011)
            _processor.DeleteReceipt(older.ReceiptId, True)
            ' Deleting 70008 leaves the counter at 70011, because 70008 is not one below it.
            Assert.Equal("70011", _NextReceiptNumber())
            _processor.DeleteReceipt(last.ReceiptId, True)
            ' Deleting 70010 gives its number back: 70011 minus 1 is 70010, so the counter now
            ' reads 70010.
            Assert.Equal("70010", _NextReceiptNumber())
            ' These four checks show the delete also removed the receipt's items, their fee inputs
            ' and its transactions.
            Assert.Null(_processor.GetReceiptById(last.ReceiptId))
            Assert.Empty(_processor.GetFeeInputsForReceipt(item.ReceiptItemId))
            Assert.Empty(_processor.GetSupportReceiptItemsForReceipt(last.ReceiptId))
            Assert.Empty(_processor.GetReceiptTransactionsInfo(last.ReceiptId))

            ' Re-creates receipt 70010 and puts the counter back at 70011 to compare RemoveReceipt
            ' with the case above.
            Dim again As New ReceiptEntity With {.ReceiptNumber = 70010, .ReceiptDate = Now}
            _db.Insert(again)
            _NextReceiptNumber(70011)
            _processor.RemoveReceipt(again.ReceiptId)
            Assert.Null(_processor.GetReceiptById(again.ReceiptId))
            ' Unlike DeleteReceipt, RemoveReceipt leaves the counter at 70011 even though the
            ' removed receipt was the last number.
            Assert.Equal("70011", _NextReceiptNumber())
        End Sub

        ''' <summary>
        ''' Checks the per-item fee views and report totals built from transactions on one receipt
        ''' item, and the active custom receipt report list.
        ''' </summary>
        <Fact>
        Public Sub ReceiptLineItemsAndPrintouts()
            Dim fees = _Structure("Lines 7", "5", "10")
            ' Only the first item is flagged, so only "Fee 0" should come back as a receipt line
            ' item. The False flag is used where no validation result is wanted; the calls at 171
            ' and 393 show that False returns no messages for input that fails with True.
            fees.FeeItems(0).ViewAsReceiptLineItem = True
            _processor.SaveFeeItem(fees.FeeItems(0), False)
            ' technology is "Fee 0" (formula "5") and recording is "Fee 1" (formula "10").
            Dim technology = fees.FeeItems(0).FeeItemId, recording = fees.FeeItems(1).FeeItemId
            Dim receipt As New ReceiptEntity With {.ReceiptNumber = 70020, .ReceiptDate = Now}
            _db.Insert(receipt)
            Dim item As New ReceiptItemEntity With {.ReceiptId = receipt.ReceiptId, .Amount = 17D}
            _db.Insert(item)
            ' Helper that builds a transaction on this receipt item for a given fee item, amount
            ' and void flag.
            Dim charge = Function(feeItemId As Integer, amount As Decimal, void As Boolean) New TransactionEntity With {.ReceiptId = receipt.ReceiptId,
                .ReceiptItemId = item.ReceiptItemId, .FeeItemId = feeItemId, .Amount = amount, .Void = void}
            ' Seeds a pages input, two technology charges (5 and 2), one recording charge of 10, a
            ' voided recording charge of 99, one active report layout and one inactive one.
            _db.Insert(New ReceiptInputEntity With {.ReceiptItemId = item.ReceiptItemId, .Code = "pages", .Value = "3"},
                       charge(technology, 5D, False), charge(technology, 2D, False), charge(recording, 10D, False), charge(recording, 99D, True),
                       New CustomReceiptReportEntity With {.Name = "Receipt 7 wide", .IsActive = True}, New CustomReceiptReportEntity With {.Name = "Receipt 7 old"})

            Assert.Equal("pages", _processor.GetFeeInputsForReceipt(item.ReceiptItemId).Single().Code)
            Assert.Equal("3", _processor.GetFeeInputValue(item.ReceiptItemId, "pages"))
            ' A code with no input on the item gives an empty string, not Nothing.
            Assert.Equal("", _processor.GetFeeInputValue(item.ReceiptItemId, "names"))
            ' technology has two transactions but is listed once. The expected ids are sorted
            ' ascending, so the method must return them in id order.
            Assert.Equal({technology, recording}.OrderBy(Function(i) i), _processor.GetFeeItemIDsUsedForReceiptItem(item.ReceiptItemId))
            ' Only the flagged fee item appears, with its charges summed per item: 5 plus 2 gives
            ' 7.
            Assert.Equal((item.ReceiptItemId, "Fee 0", 7D), _processor.GetFeeItemsToBeViewedAsReceiptLineItems(receipt.ReceiptId).
                Select(Function(l) (l.ReceiptItemId, l.ItemName, l.Fees)).Single())
            ' Per fee item totals: "Fee 0" is 5 + 2 = 7, and "Fee 1" is 10, leaving out the voided
            ' 99. The results are sorted by name before comparing because their order is not part
            ' of the check.
            Assert.Equal({("Fee 0", 7D), ("Fee 1", 10D)}, _processor.GetReceiptReportFeeItems(receipt.ReceiptId).Select(Function(f) (f.FeeItemName, f.Amount)).OrderBy(Function(f) f.FeeItemName))
            Dim layouts = _processor.GetActiveReportsCustomReceipts().Select(Function(r) r.DisplayText)
            Assert.Contains("Receipt 7 wide", layouts)
            ' The layout without IsActive set is not offered.
            Assert.DoesNotContain("Receipt 7 old", layouts)
        End Sub

        ''' <summary>
        ''' Covers cash drawer save validation, name checks, listing with and without inactive
        ''' drawers, and the delete rules for drawers in use.
        ''' </summary>
        <Fact>
        Public Sub CashDrawersAreValidatedListedAndDeletedOnlyWhenUnused()
            Dim front As New CashDrawer With {.Name = "Front 7", .IsActive = True}
            Dim back As New CashDrawer With {.Name = "Back 7"}
            ' A successful save returns no validation items and writes the generated id back onto
            ' the object passed in (checked on the next line).
            Assert.Empty(_processor.SaveCashDrawer(front, True))
            Assert.Empty(_processor.SaveCashDrawer(back, True))
            Assert.True(front.CashDrawerId > 0)
            ' An id of 0 stands for a new record, so any existing drawer with the name counts.
            ' Passing the drawer's own id leaves it out, so its own name does not count as used.
            Assert.True(_processor.IsCashDrawerNameUsed("Front 7", 0))
            Assert.False(_processor.IsCashDrawerNameUsed("Front 7", front.CashDrawerId))
            ' Default criteria list only active drawers; Back 7 was saved without IsActive.
            Assert.Contains(_processor.GetCashDrawers(New CashDrawerCriteria), Function(d) d.Name = "Front 7")
            Assert.DoesNotContain(_processor.GetCashDrawers(New CashDrawerCriteria), Function(d) d.Name = "Back 7")
            Dim criteria As New CashDrawerCriteria With {.IncludeInitialEntry = True, .IncludeInactive = True}
            ' With IncludeInitialEntry, the list starts with a value-0 placeholder. The call also
            ' writes its default text back onto the criteria object (checked two lines down), so
            ' the same object used later carries it.
            Dim pickList = _processor.GetCashDrawersForSelection(criteria)
            Assert.Equal((0, "Select Cash Drawer"), (pickList(0).Value, pickList(0).DisplayText))
            Assert.Equal("Select Cash Drawer", criteria.InitialEntryText)
            Assert.Contains(pickList, Function(i) i.DisplayText = "Back 7")

            ' Links Front 7 to a user and Back 7 to a receipt, to test the in-use rules.
            _db.Insert(New UserCashDrawerEntity With {.UserId = 70002, .CashDrawerId = front.CashDrawerId},
                       New ReceiptEntity With {.ReceiptNumber = 70030, .ReceiptDate = Now, .CashDrawerId = back.CashDrawerId})
            ' Reuses Front 7's id with Back 7's name and IsActive left unset. This trips two rules
            ' at once: a duplicate name, and deactivating a drawer that has users.
            Dim renamed As New CashDrawer With {.CashDrawerId = front.CashDrawerId, .Name = "Back 7"}
            Assert.Equal({"Cash Drawer name already exists. Please enter another name.",
                "This cash drawer is associated with one or more users and cannot be made inactive."}, _Messages(_processor.SaveCashDrawer(renamed, True)))
            Assert.Equal({"Name is required. Please enter a name."}, _Messages(_processor.SaveCashDrawer(New CashDrawer With {.Name = "", .IsActive = True}, True)))
            ' The refused saves changed nothing: Front 7 keeps its name and no blank-named drawer
            ' was created.
            Dim all = _processor.GetCashDrawers(New CashDrawerCriteria With {.IncludeInactive = True})
            Assert.Equal("Front 7", all.Single(Function(d) d.CashDrawerId = front.CashDrawerId).Name)
            Assert.DoesNotContain(all, Function(d) d.Name = "")

            Dim withUsers = _processor.DeleteCashDrawer(front.CashDrawerId)
            ' When users are linked, the delete is refused and CanDisable is False, because
            ' deactivating is refused as well.
            Assert.Equal({"This cash drawer is associated with one or more users and cannot be deleted or made inactive."}, _Messages(withUsers.ValidationItems))
            Assert.False(withUsers.CanDisable)
            Dim withReceipts = _processor.DeleteCashDrawer(back.CashDrawerId)
            ' When receipts are linked, the delete is refused but CanDisable is True, so the
            ' drawer can still be made inactive.
            Assert.Equal({"This cash drawer is associated with one or more receipts and cannot be deleted."}, _Messages(withReceipts.ValidationItems))
            Assert.True(withReceipts.CanDisable)
            Dim unchecked As New CashDrawer With {.Name = "Front 7", .IsActive = True}
            ' With False, the duplicate name "Front 7" is saved without any messages, giving an
            ' unused drawer that deletes cleanly on the next line.
            Assert.Empty(_processor.SaveCashDrawer(unchecked, False))
            Assert.Empty(_processor.DeleteCashDrawer(unchecked.CashDrawerId).ValidationItems)
            ' Reuses the criteria from 148, which includes inactive drawers, so Back 7 is expected
            ' in the list.
            Dim left = _processor.GetCashDrawers(criteria).Select(Function(d) d.CashDrawerId)
            Assert.Contains(front.CashDrawerId, left)
            Assert.Contains(back.CashDrawerId, left)
            Assert.DoesNotContain(unchecked.CashDrawerId, left)
        End Sub

        ''' <summary>
        ''' Covers payment type validation, including the rule that at most one type holds each of
        ''' the non-charge default and the default refund, plus lookups, the pick list and the
        ''' delete guard.
        ''' </summary>
        <Fact>
        Public Sub PaymentTypesKeepOneNonChargeDefaultAndOneDefaultRefund()
            Dim check As New PaymentType With {.Name = "Check 7", .IsActive = True, .ReferenceRequired = True, .DefaultRefund = True, .NonChargeDefault = True}
            ' DefaultRefund needs IsRefundType. The refused save leaves the id at 0, so nothing
            ' was written.
            Assert.Equal({"Payment type is set as default refund but the Refund box is not checked."}, _Messages(_processor.SavePaymentType(check, True)))
            Assert.Equal(0, check.PaymentTypeID)
            check.IsRefundType = True
            Assert.Empty(_processor.SavePaymentType(check, True))
            ' A second save of the same object is an update; no duplicate-name message appears
            ' because its own id is left out of the name check.
            Assert.Empty(_processor.SavePaymentType(check, True))
            Dim cash As New PaymentType With {.Name = "Cash 7", .IsCash = True, .IsActive = True}
            Assert.Empty(_processor.SavePaymentType(cash, True))
            Dim other As New PaymentType With {.Name = "Check 7", .NonChargeDefault = True, .DefaultRefund = True}
            ' Three messages in this order: the name taken by Check 7, then the non-charge default
            ' and the default refund already held by Check 7.
            Assert.Equal({"Payment Type name already exists. Please enter another name.", "Another payment type is set as the non charge default.",
                "Another payment type is set as the default refund."}, _Messages(_processor.SavePaymentType(other, True)))
            Assert.Equal({"Name is required. Please enter a name."}, _Messages(_processor.SavePaymentType(New PaymentType With {.Name = ""}, True)))
            Assert.Equal(0, other.PaymentTypeID)

            ' These checks ask whether a type other than the given id holds the flag. With 0,
            ' Check 7 counts; with Check 7's own id, no other type holds the default refund.
            Assert.True(_processor.DoPaymentTypesHaveDefaultRefundTypeSet(0))
            Assert.False(_processor.DoPaymentTypesHaveDefaultRefundTypeSet(check.PaymentTypeID))
            ' Cash 7 is not the non-charge default, but Check 7 is, so passing Cash 7's id gives
            ' True; excluding Check 7 gives False.
            Assert.True(_processor.DoPaymentTypesHaveNonChargeDefaultSet(cash.PaymentTypeID))
            Assert.False(_processor.DoPaymentTypesHaveNonChargeDefaultSet(check.PaymentTypeID))
            Assert.True(_processor.IsReferenceRequiredForPaymentType(check.PaymentTypeID))
            Assert.False(_processor.IsReferenceRequiredForPaymentType(cash.PaymentTypeID))
            ' Cash 7 is the type saved with IsCash, and its id is returned.
            Assert.Equal(cash.PaymentTypeID, _processor.GetCashPaymentTypeID())
            Assert.True(_processor.IsPaymentTypeNameUsed("Cash 7", 0))
            Assert.False(_processor.IsPaymentTypeNameUsed("Cash 7", cash.PaymentTypeID))
            ' When InitialEntryText is supplied, it is used as the placeholder text instead of the
            ' default.
            Dim pickList = _processor.GetPaymentTypesForSelection(New PaymentTypeCriteria With {.IncludeInitialEntry = True, .InitialEntryText = "Paid by"})
            Assert.Equal((0, "Paid by"), (pickList(0).Value, pickList(0).DisplayText))
            Assert.Contains(pickList, Function(i) i.Value = cash.PaymentTypeID AndAlso i.DisplayText = "Cash 7")
            Assert.Contains(_processor.GetPaymentTypes(New PaymentTypeCriteria), Function(p) p.Name = "Check 7" AndAlso p.IsRefundType)

            ' An adjustment type that points at Check 7 blocks its deletion.
            _db.Insert(New ReceiptAdjustmentTypeEntity With {.Name = "Refund by check 7", .PaymentTypeID = check.PaymentTypeID})
            Assert.Equal({"This payment type is associated with one or more Adjustment Types and cannot be deleted."}, _Messages(_processor.DeletePaymentType(check.PaymentTypeID)))
            Assert.Empty(_processor.DeletePaymentType(cash.PaymentTypeID))
            Dim left = _processor.GetPaymentTypes(New PaymentTypeCriteria With {.IncludeInactive = True}).Select(Function(p) p.PaymentTypeID)
            Assert.Contains(check.PaymentTypeID, left)
            ' Cash 7 is gone even from the list that includes inactive types, so the delete
            ' removed the row rather than deactivating it.
            Assert.DoesNotContain(cash.PaymentTypeID, left)
        End Sub

        ''' <summary>
        ''' Covers fee input save validation, code and name checks, and the rule that an input
        ''' referenced in a fee formula cannot be deleted.
        ''' </summary>
        <Fact>
        Public Sub FeeInputsAreValidatedAndNotDeletedWhileAFormulaUsesThem()
            ' Type codes follow the mapping tested at 250: "i" is Integer and "t" is Text.
            Dim pages As New FeeInput With {.Code = "fi7pages", .Name = "Pages 7", .Type = "i", .SortOrder = 1, .MaxLength = 4}
            Dim names As New FeeInput With {.Code = "fi7names", .Name = "Names 7", .Type = "t", .SortOrder = 2}
            Assert.Empty(_processor.SaveFeeInput(pages, True))
            Assert.Empty(_processor.SaveFeeInput(names, True))
            Assert.True(pages.FeeInputId > 0)
            names.Name = "Grantor names 7"
            Assert.Empty(_processor.SaveFeeInput(names, True))
            ' Saving an existing input with a changed name updates that same row, found by its id.
            Assert.Equal("Grantor names 7", _processor.GetFeeInputEntity(names.FeeInputId).Name)
            Assert.Contains(_processor.GetFeeInputs(), Function(f) f.Code = "fi7pages" AndAlso f.MaxLength = 4 AndAlso f.Type = "i")
            Assert.True(_processor.IsFeeInputCodeUsed("fi7pages", 0))
            Assert.False(_processor.IsFeeInputCodeUsed("fi7pages", pages.FeeInputId))
            Assert.True(_processor.IsFeeInputNameUsed("Pages 7", 0))
            Assert.False(_processor.IsFeeInputNameUsed("Pages 7", pages.FeeInputId))

            ' The copy repeats both the name and the code, and leaves Type and SortOrder unset,
            ' giving four messages in this order: name, code, type, sort order.
            Dim copy As New FeeInput With {.Code = "fi7pages", .Name = "Pages 7"}
            Assert.Equal({"Fee Input name already exists. Please enter another name.", "Fee Input code already in use by another input. Please enter another code.",
                "Type is required. Please select a type.", "Sort Order is required. Please enter a sort order."}, _Messages(_processor.SaveFeeInput(copy, True)))
            ' With blank name and code, but type and sort order given, only the two "required"
            ' messages appear, and no "already exists" message.
            Assert.Equal({"Name is required. Please enter a name.", "Code is required. Please enter a code."},
                         _Messages(_processor.SaveFeeInput(New FeeInput With {.Code = "", .Name = "", .Type = "t", .SortOrder = 3}, True)))
            Assert.Equal(0, copy.FeeInputId)

            ' The formula refers to the input by its code in brackets; the test expects this
            ' reference alone to block deleting fi7pages.
            _Structure("Uses fi7", "[fi7pages] * 2")
            Dim inUse = {"This Fee Input is is used on one or more fee items and cannot be deleted."}
            Assert.Equal(inUse, _Messages(_processor.DeleteFeeInput(pages.FeeInputId, "fi7pages")))
            ' The refused delete left the input in place.
            Assert.NotNull(_processor.GetFeeInputEntity(pages.FeeInputId))
            ' fi7names appears in no formula, so it is deleted and can no longer be loaded.
            Assert.Empty(_processor.DeleteFeeInput(names.FeeInputId, "fi7names"))
            Assert.Null(_processor.GetFeeInputEntity(names.FeeInputId))
        End Sub

        ''' <summary>
        ''' Covers the mapping from fee input type code to display name, and the custom field pick
        ''' lists.
        ''' </summary>
        <Fact>
        Public Sub FeeInputTypeCodesAndCustomFieldPickLists()
            ' Matching is case-sensitive: "tm" is Time but "TM" is Undefined, as is any other
            ' unknown code such as "x".
            Assert.Equal({"Boolean", "Date", "Integer", "Numeric", "Text", "Time", "Party", "Undefined", "Undefined"},
                         {"b", "d", "i", "n", "t", "tm", "p", "TM", "x"}.Select(Function(c) _processor.ConvertFeeInputCodeToName(c)))
            ' A blank code throws instead of falling through to Undefined.
            Assert.Throws(Of ArgumentException)(Function() _processor.ConvertFeeInputCodeToName(" "))

            Dim group As New CustomFieldGroup With {.GroupName = "Parcel 7", .TabName = "Parcel 7"}
            _db.Insert(group)
            _db.Insert(New CustomField With {.FieldGroupId = group.FieldGroupId, .FieldName = "Parcel number 7"})
            Dim fields = _processor.GetCustomFieldsForSelection(True)
            ' Passing True puts a value-0 entry with empty text first.
            Assert.Equal((0, ""), (fields(0).Value, fields(0).DisplayText))
            Assert.Contains(fields, Function(f) f.DisplayText = "Parcel number 7")
            Dim groups = _processor.GetCustomFieldGroupsForDropDown(True, "(none)")
            ' The group drop-down uses the text passed in for its value-0 first entry.
            Assert.Equal((0, "(none)"), (groups(0).Value, groups(0).DisplayText))
            Assert.Contains(groups, Function(g) g.Value = group.FieldGroupId AndAlso g.DisplayText = "Parcel 7")
        End Sub

        ''' <summary>
        ''' Covers saving fee structures together with their items, the related checks, and each of
        ''' the validation rules for structures and items.
        ''' </summary>
        <Fact>
        Public Sub FeeStructuresAreSavedWithTheirItemsAndValidated()
            Dim deeds As New FeeStructure With {.Name = "Deeds 7", .IsActive = True, .FeeItems = New List(Of FeeItem) From {
                New FeeItem With {.Name = "Base", .Formula = "10", .AccountId = 70100}, New FeeItem With {.Name = "Per page", .Formula = "[pages] * 2", .AccountId = 70100}}}
            Assert.Empty(_processor.SaveFeeStructure(deeds, True))
            ' Saving a new structure copies its generated id onto every item.
            Assert.All(deeds.FeeItems, Sub(i) Assert.Equal(deeds.FeeStructureId, i.FeeStructureId))
            ' Deeds 7 has a formula using [pages], so it needs the pages input. "Flat 7" has only
            ' the formula "5", so it does not.
            Assert.True(_processor.DoesFeeStructureRequirePagesInput(deeds.FeeStructureId))
            Assert.False(_processor.DoesFeeStructureRequirePagesInput(_Structure("Flat 7", "5").FeeStructureId))
            deeds.Name = "Deeds 7 2024"
            deeds.FeeItems.Add(New FeeItem With {.Name = "Stamp", .Formula = "1", .AccountId = 70100})
            Assert.Empty(_processor.SaveFeeStructure(deeds, True))
            ' The second save renames the structure and adds the Stamp item, leaving three items.
            ' Names are sorted before comparing because order is not part of the check.
            Assert.Equal({"Base", "Per page", "Stamp"}, _processor.GetFeeItemEntitiesForFeeStructure(deeds.FeeStructureId).Select(Function(i) i.Name).OrderBy(Function(n) n))
            Dim dropDown = _processor.GetFeeStructuresForDropDown(True, "None")
            ' The drop-down uses the text passed in for its value-0 first entry.
            Assert.Equal((0, "None"), (dropDown(0).Value, dropDown(0).DisplayText))
            Assert.Contains(dropDown, Function(i) i.Value = deeds.FeeStructureId AndAlso i.DisplayText = "Deeds 7 2024")
            Assert.True(_processor.IsFeeStructureNameUsed("Deeds 7 2024", 0))
            Assert.False(_processor.IsFeeStructureNameUsed("Deeds 7 2024", deeds.FeeStructureId))

            ' Links Deeds 7 to a department instrument, which blocks deactivating it.
            _db.Insert(New DepartmentInstrument With {.DepartmentId = 70003, .InstrumentId = 70004, .FeeStructureId = deeds.FeeStructureId})
            Assert.True(_processor.IsFeeStructureAssociatedWithDepartmentInstruments(deeds.FeeStructureId))
            ' GetFeeStructures loads each structure's department instruments along with it.
            Dim loaded = _processor.GetFeeStructures().Single(Function(f) f.FeeStructureId = deeds.FeeStructureId)
            Assert.Equal(70004, loaded.DepartmentInstruments.Single().InstrumentId)
            loaded.IsActive = False
            Assert.Equal({"This Fee Structure is associated with one or more department instruments and cannot be made inactive."}, _Messages(_processor.SaveFeeStructure(loaded, True)))
            Dim copy As New FeeStructure With {.Name = "Deeds 7 2024"}
            ' A copy with no items and a taken name gets two messages, name first.
            Assert.Equal({"Fee Structure name already exists. Please enter another name.", "Fee structures must contain at least one fee item. Please add at least one fee item."},
                         _Messages(_processor.SaveFeeStructure(copy, True)))
            ' With items present, a blank name is the only complaint.
            Assert.Equal({"Name is required. Please enter a name."}, _Messages(_processor.SaveFeeStructure(New FeeStructure With {.Name = "", .FeeItems = loaded.FeeItems}, True)))
            ' None of the refused saves changed the stored row: it is still active.
            Assert.True(_processor.GetFeeStructures().Single(Function(f) f.FeeStructureId = deeds.FeeStructureId).IsActive)
            Assert.Equal(0, copy.FeeStructureId)

            Dim stamp = loaded.FeeItems.Single(Function(i) i.Name = "Stamp")
            ' Item names must be unique within a structure. A new item named Stamp in Deeds 7 is
            ' refused, while the existing Stamp passes because its own id is left out.
            Assert.Equal({"Fee Item name already exists. Please enter another name."},
                         _Messages(_processor.ValidateFeeItem(New FeeItem With {.FeeStructureId = deeds.FeeStructureId, .Name = "Stamp", .Formula = "2", .AccountId = 70100})))
            Assert.Empty(_processor.ValidateFeeItem(stamp))
            ' An empty item gets three messages in this order: name, formula, account.
            Assert.Equal({"Name is required. Please enter a name for this fee.", "Formula is required. Please enter a formula for this fee.",
                "Account is required. Please select an account for this fee."}, _Messages(_processor.SaveFeeItem(New FeeItem With {.FeeStructureId = deeds.FeeStructureId}, True)))
            Assert.True(_processor.IsFeeItemNameUsedWithinFeeStructure("Stamp", 0, deeds.FeeStructureId))
            Assert.False(_processor.IsFeeItemNameUsedWithinFeeStructure("Stamp", stamp.FeeItemId, deeds.FeeStructureId))
            ' SaveFeeItem writes the new formula, and UpdateFeeItemActiveStatus deactivates the
            ' item. Both changes are visible when the items are reloaded.
            stamp.Formula = "3"
            Assert.Empty(_processor.SaveFeeItem(stamp, True))
            _processor.UpdateFeeItemActiveStatus(stamp.FeeItemId, False)
            Dim savedStamp = _processor.GetFeeItemEntitiesForFeeStructure(deeds.FeeStructureId).Single(Function(i) i.Name = "Stamp")
            Assert.Equal(("3", False), (savedStamp.Formula, savedStamp.IsActive))
            ' DeleteFeeItem removes the row entirely: only the two original items are left.
            _processor.DeleteFeeItem(stamp.FeeItemId)
            Assert.Equal({"Base", "Per page"}, _processor.GetFeeItemEntitiesForFeeStructure(deeds.FeeStructureId).Select(Function(i) i.Name).OrderBy(Function(n) n))
        End Sub

        ''' <summary>
        ''' Covers the delete rules for fee structures: refused when linked to instruments or used
        ''' in transactions, and what CanDisable reports in each case.
        ''' </summary>
        <Fact>
        Public Sub FeeStructureDeleteIsRefusedWhileLinkedOrCharged()
            Dim linked = _Structure("Linked 7", "1"), charged = _Structure("Charged 7", "1"), free = _Structure("Free 7", "1", "2")
            ' Links Linked 7 to an instrument, and books a transaction on Charged 7's only item.
            _db.Insert(New DepartmentInstrument With {.DepartmentId = 70005, .InstrumentId = 70006, .FeeStructureId = linked.FeeStructureId},
                       New TransactionEntity With {.FeeItemId = charged.FeeItems(0).FeeItemId, .Amount = 1D})

            Dim result = _processor.DeleteFeeStructure(linked.FeeStructureId)
            ' Linked to instruments: the delete is refused and CanDisable is False.
            Assert.Equal({"This Fee Structure is associated with one or more department instruments and cannot be deleted or disabled."}, _Messages(result.ValidationItems))
            Assert.False(result.CanDisable)
            result = _processor.DeleteFeeStructure(charged.FeeStructureId)
            ' Charged: the delete is refused but CanDisable is True, so the structure may still be
            ' made inactive.
            Assert.Equal({"This Fee Structure contains fee items that are used in transactions and cannot be deleted."}, _Messages(result.ValidationItems))
            Assert.True(result.CanDisable)
            Assert.Empty(_processor.DeleteFeeStructure(free.FeeStructureId).ValidationItems)

            Dim left = _processor.GetFeeStructures().Select(Function(f) f.Name)
            Assert.Contains("Linked 7", left)
            Assert.Contains("Charged 7", left)
            Assert.DoesNotContain("Free 7", left)
            ' Deleting Free 7 also removed both of its items.
            Assert.Empty(_processor.GetFeeItemEntitiesForFeeStructure(free.FeeStructureId))
        End Sub

        ''' <summary>
        ''' Covers export of fee structures with the inputs their formulas use, and import of
        ''' structures and of inputs the database does not yet have.
        ''' </summary>
        <Fact>
        Public Sub FeeStructuresExportWithTheirInputsAndImportWhatIsMissing()
            Dim exported = _Structure("Export 7", "[ex7pages] * [ex7copies]")
            ' Three inputs, of which only the first two appear in the exported formula.
            _db.Insert(New FeeInputEntity With {.Code = "ex7pages", .Name = "Export pages 7", .Type = "i", .SortOrder = 1, .CustomFieldID = 70102},
                       New FeeInputEntity With {.Code = "ex7copies", .Name = "Export copies 7", .Type = "i", .SortOrder = 2},
                       New FeeInputEntity With {.Code = "ex7unused", .Name = "Export unused 7", .Type = "t", .SortOrder = 3})
            Dim ids = New List(Of Integer) From {exported.FeeStructureId}
            Dim structureExport = _processor.GetFeeStructuresForExport(ids).Single()
            Assert.Equal(("Export 7", "[ex7pages] * [ex7copies]"), (structureExport.Name, structureExport.FeeItems.Single().Formula))
            Dim inputs = _processor.GetFeeInputsForExport(ids)
            ' Only the inputs referenced by the formula are exported, and ex7unused is left out.
            ' They come back copies first, which is not their SortOrder (pages is 1, copies is 2).
            Assert.Equal({"ex7copies", "ex7pages"}, inputs.Select(Function(i) i.Code))
            ' inputs(1) is ex7pages; its CustomFieldID of 70102 is exported as CustomField.
            Assert.Equal(70102, inputs(1).CustomField)

            Dim names = New List(Of String) From {"Export 7", "Import 7"}
            ' Only names that already exist come back, so "Import 7" is absent before the import.
            Assert.Equal({"Export 7"}, _processor.GetMatchingFeeStructures(names))
            ' The upper-case "EX7COPIES" still matches the stored ex7copies, so only the code that
            ' does not exist yet comes back.
            Assert.Equal({"im7stamps"}, _processor.GetUnmatchedFeeInputs(New List(Of String) From {"ex7pages", "EX7COPIES", "im7stamps"}))

            _processor.AddFeeStructureEntities(New List(Of FeeStructureEntity) From {New FeeStructureEntity With {.Name = "Import 7", .IsActive = True,
                .FeeItems = New List(Of FeeItemEntity) From {New FeeItemEntity With {.Name = "Stamps", .Formula = "[im7stamps]", .AccountId = 70101}}}})
            ' Adds the input named by the imported formula, with every field set so the next
            ' assertions can check each one is copied.
            _processor.AddMissingFeeInputsFromFeeStructureImport(New List(Of FeeInputExport) From {New FeeInputExport With {.Code = "im7stamps", .Name = "Stamps 7",
                .Type = "i", .InternalType = "count", .SortOrder = 4, .MaxLength = 2, .LookupGroup = 70104, .CustomField = 70103}})
            ' After the import, both names match.
            Assert.Equal(names, _processor.GetMatchingFeeStructures(names))
            Assert.Empty(_processor.GetUnmatchedFeeInputs(New List(Of String) From {"im7stamps"}))
            Dim imported = _processor.GetFeeInputs().Single(Function(f) f.Code = "im7stamps")
            ' Checks each field is copied from the export object, with CustomField stored as
            ' CustomFieldID.
            Assert.Equal("Stamps 7 i count 4 2 70104 70103", $"{imported.Name} {imported.Type} {imported.InternalType} {imported.SortOrder} {imported.MaxLength} {imported.LookupGroup} {imported.CustomFieldID}")
            Assert.Equal("[im7stamps]", _processor.GetFeeStructures().Single(Function(f) f.Name = "Import 7").FeeItems.Single().Formula)
        End Sub

        ''' <summary>
        ''' Covers adjustment type save validation, active and inactive listing, pick list names,
        ''' revenue account checks and delete.
        ''' </summary>
        <Fact>
        Public Sub AdjustmentTypesAreValidatedAndListed()
            Dim account As New RevenueAccountEntity With {.Name = "Adjustments 7"}
            Dim payment As New PaymentType With {.Name = "Adjust pay 7", .IsActive = True}
            _db.Insert(account, payment)
            ' A PaymentTypeID of 0 is stored as no payment type: the reloaded row's PaymentTypeID
            ' has no value.
            Dim refund As New ReceiptAdjustmentType With {.Name = "Refund 7", .Description = "Money back", .RevenueAccountID = account.RevenueAccountId,
                .AffectsCash = True, .IsNegative = True, .PaymentTypeID = 0, .IsActive = True}
            ' Credit 7 is saved inactive, and it points at revenue account 70105, for which this
            ' test inserts no row.
            Dim credit As New ReceiptAdjustmentType With {.Name = "Credit 7", .Description = "Credit", .RevenueAccountID = 70105, .AffectsCash = False,
                .IsNegative = False, .PaymentTypeID = payment.PaymentTypeID}
            Assert.Empty(_processor.SaveReceiptAdjustmentType(refund, True))
            Assert.Empty(_processor.SaveReceiptAdjustmentType(credit, True))
            Dim stored = _processor.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria).Single(Function(a) a.Name = "Refund 7")
            Assert.Equal((True, True, False), (stored.AffectsCash.Value, stored.IsNegative.Value, stored.PaymentTypeID.HasValue))
            ' Default criteria hide the inactive Credit 7.
            Assert.DoesNotContain(_processor.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria), Function(a) a.Name = "Credit 7")
            Dim pickList = _processor.GetReceiptAdjustmentTypesForSelection(New ReceiptAdjustmentTypeCriteria With {.IncludeInitialEntry = True, .InitialEntryText = "Choose"})
            Assert.Equal((0, "Choose"), (pickList(0).Value, pickList(0).DisplayText))
            ' Unlike the list at 375, the selection list includes the inactive Credit 7. Each
            ' entry carries the names behind its ids, with an empty string where there is no
            ' payment type (Refund 7) or no matching account (Credit 7).
            Assert.Equal(("Adjustments 7", ""), pickList.Where(Function(i) i.DisplayText = "Refund 7").Select(Function(i) (i.RevenueAccountName, i.PaymentTypeName)).Single())
            Assert.Equal(("", "Adjust pay 7"), pickList.Where(Function(i) i.DisplayText = "Credit 7").Select(Function(i) (i.RevenueAccountName, i.PaymentTypeName)).Single())
            ' True only for Refund 7, whose account row exists; Credit 7's account id has no
            ' matching row here.
            Assert.True(_processor.IsRevenueAccountSetupForAdjustmentType(refund.ReceiptAdjustmentTypeID))
            Assert.False(_processor.IsRevenueAccountSetupForAdjustmentType(credit.ReceiptAdjustmentTypeID))
            Assert.True(_processor.IsReceiptAdjustmentTypeNameUsed("Refund 7", 0))
            Assert.False(_processor.IsReceiptAdjustmentTypeNameUsed("Refund 7", refund.ReceiptAdjustmentTypeID))

            ' Five messages in this order: the taken name, the blank description, then the missing
            ' revenue account, Affects Cash and sign.
            Assert.Equal({"Adjustment Type name already exists. Please enter another name.", "Description is blank.", "Revenue Account is required. Please select a revenue account.",
                "Affects Cash is required. Please indicate if this adjustment affects cash.", "Positive or Negative is required. Please indicate if this adjustment is positive or negative."},
                _Messages(_processor.SaveReceiptAdjustmentType(New ReceiptAdjustmentType With {.Name = "Refund 7"}, True)))
            Assert.Equal({"Name is required. Please enter a name."}, _Messages(_processor.SaveReceiptAdjustmentType(New ReceiptAdjustmentType With {.Name = "",
                .Description = "d", .RevenueAccountID = 70105, .AffectsCash = False, .IsNegative = False}, True)))
            Dim undescribed As New ReceiptAdjustmentType With {.Name = "Undescribed 7", .RevenueAccountID = 70105, .AffectsCash = False, .IsNegative = False}
            ' A missing description alone is only a warning. With True the warning still stops the
            ' save, so the id stays 0. With False the same object saves.
            Assert.Equal(ErrorSeverity.Warning, _processor.SaveReceiptAdjustmentType(undescribed, True).Single().Severity)
            Assert.Equal(0, undescribed.ReceiptAdjustmentTypeID)
            Assert.Empty(_processor.SaveReceiptAdjustmentType(undescribed, False))
            ' Activating Credit 7 makes it appear in the default list.
            credit.IsActive = True
            Assert.Empty(_processor.SaveReceiptAdjustmentType(credit, True))
            Assert.Contains(_processor.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria), Function(a) a.Name = "Credit 7")
            _processor.DeleteReceiptAdjustmentType(undescribed.ReceiptAdjustmentTypeID)
            ' The deleted type is gone even from the list that includes inactive types.
            Assert.DoesNotContain(_processor.GetReceiptAdjustmentTypes(New ReceiptAdjustmentTypeCriteria With {.IncludeInactive = True}), Function(a) a.Name = "Undescribed 7")
        End Sub

        ''' <summary>
        ''' Covers saving adjustment receipts: numbering, the single booked transaction, updates,
        ''' refusal of a used number, range totals, voiding and event logging.
        ''' </summary>
        <Fact>
        Public Sub AdjustmentsTakeTheNextReceiptNumberAndBookOneTransaction()
            Dim account As New RevenueAccountEntity With {.Name = "Overpayments 7"}
            Dim fees As New RevenueAccountEntity With {.Name = "Fees 7"}
            Dim payment As New PaymentType With {.Name = "Adjustment check 7", .IsActive = True}
            _db.Insert(account, fees, payment)
            Dim writeOff As New ReceiptAdjustmentTypeEntity With {.Name = "Write-off 7", .RevenueAccountID = account.RevenueAccountId, .AffectsCash = True, .IsNegative = True}
            _db.Insert(writeOff)
            ' Builds a fresh adjustment each time it is called. The fixed receipt date falls
            ' inside the range used at 433.
            Dim newAdjustment = Function() New AdjustmentReceipt With {.AdjustmentTypeId = writeOff.ReceiptAdjustmentTypeID, .PaymentTypeId = payment.PaymentTypeID,
                .Amount = 25D, .ReferenceNumber = "CK-7", .ReceiptDate = #1999-03-05#}

            _NextReceiptNumber(70500)
            Dim adjustment = newAdjustment()
            ' The user id and workstation passed here are the ones the event-log check at 446
            ' filters on.
            Assert.Empty(_processor.SaveReceiptAdjustment(adjustment, 70007, "WS7"))
            Dim id = adjustment.ReceiptId.Value
            ' The adjustment takes the next number, 70500, and the counter moves on to "70501".
            Assert.Equal((70500, "70501"), (adjustment.ReceiptNumber, _NextReceiptNumber()))
            Dim transaction = _processor.GetSupportTransactionItemsForReciept(id).Single()
            ' The type IsNegative, so the entered 25 is booked as -25. The transaction shows the
            ' adjustment type name, the payment type name and the reference number.
            Assert.Equal((-25D, "Write-off 7", "Adjustment check 7", "CK-7"), (transaction.Amount, transaction.TransactionType, transaction.PaymentType, transaction.PaymentReference))
            ' The adjustment view gives the amount back as entered, a positive 25.
            Assert.Equal(25D, _processor.GetAdjustmentReceipt(id).Amount)
            ' Saving again with a ReceiptId updates the single transaction to -30 and takes no new
            ' number: the counter stays at "70501".
            adjustment.Amount = 30D
            Assert.Empty(_processor.SaveReceiptAdjustment(adjustment, 70007, "WS7"))
            Assert.Equal(-30D, _processor.GetSupportTransactionItemsForReciept(id).Single().Amount)
            Assert.Equal("70501", _NextReceiptNumber())

            ' Moving the counter back to 70500, which is already used, makes the next save fail
            ' with this message. It assigns no ReceiptId and leaves the counter at "70500".
            _NextReceiptNumber(70500)
            Dim refused = newAdjustment()
            Assert.Equal({"The next available receipt number has already been used on a receipt, adjustment or POA"}, _Messages(_processor.SaveReceiptAdjustment(refused, 70007, "WS7")))
            Assert.Equal((False, "70500"), (refused.ReceiptId.HasValue, _NextReceiptNumber()))

            ' A non-adjustment receipt in the same range with 12 on another account; the totals
            ' below do not include it.
            Dim sale As New ReceiptEntity With {.ReceiptNumber = 70510, .ReceiptDate = #1999-03-06#}
            _db.Insert(sale)
            _db.Insert(New TransactionEntity With {.ReceiptId = sale.ReceiptId, .AccountId = fees.RevenueAccountId, .Amount = 12D})
            Dim range As New TransactionCriteria With {.BeginDate = #1999-03-01#, .EndDate = #1999-03-31#}
            ' Only the adjustment counts: the total is -30, the updated amount, not -25 and not
            ' including the 12.
            Assert.Equal(-30D, _processor.GetAdjustmentTotal(range))
            Assert.Equal(("Overpayments 7", -30D), _processor.GetAccountsWithAdjustmentsOnlySummary(range).Select(Function(a) (a.AccountName, a.AdjustmentTotal)).Single())
            Dim openEnded As New TransactionCriteria With {.BeginDate = #1999-03-01#}
            ' With no EndDate, the call fills one in on the criteria object, so the summary runs
            ' up to a recent end date.
            Assert.Contains(_processor.GetAccountsWithAdjustmentsOnlySummary(openEnded), Function(a) a.AccountId = account.RevenueAccountId)
            Assert.True(openEnded.EndDate.Value > #2020-01-01#)

            ' Voids the receipt along with every transaction it has, listed by the ids that
            ' GetReceiptTransactionsInfo returns.
            _processor.VoidAdjustmentAndRelatedTransactions(New VoidAdjustmentArgs With {.ReceiptId = id, .VoidReason = "Entered twice", .UserId = 70007,
                .Workstation = "WS7", .TransactionIds = _processor.GetReceiptTransactionsInfo(id).Select(Function(t) t.TransactionId).ToList()})
            Dim voided = _processor.GetVoidReceipt(id)
            ' The void view shows the reason, and a total of 0 because every transaction is now
            ' void.
            Assert.Equal((True, "Entered twice", 0D), (voided.IsVoid, voided.VoidReason, voided.Total))
            ' A voided adjustment no longer counts in the range total.
            Assert.Equal(0D, _processor.GetAdjustmentTotal(range))
            Using context As New DocuProDB(_db.ConnectionString)
                ' Saving and voiding each wrote one event-log row for this receipt and user, in
                ' the order "Created" then "Adjustment Voided", and the creation details name the
                ' adjustment's number.
                Assert.Equal({"Created", "Adjustment Voided"}, context.EventLogs.Where(Function(e) e.ItemId = id AndAlso e.UserId = 70007).OrderBy(Function(e) e.EventLogId).
                    Select(Function(e) e.Title).ToArray())
                Assert.Equal("Adjustment 70500 was created.", context.EventLogs.First(Function(e) e.ItemId = id AndAlso e.Title = "Created").Details)
            End Using
        End Sub

        ''' <summary>
        ''' The end date of a range includes that whole day: an adjustment stamped mid-afternoon on
        ''' the end date still counts.
        ''' </summary>
        <Fact>
        Public Sub AdjustmentRangesTakeWholeDays()
            Dim account As New RevenueAccountEntity With {.Name = "Late adjustments 7"}
            _db.Insert(account)
            ' Only AdjustmentTypeId is set, with no type row behind it; the totals still treat the
            ' receipt as an adjustment.
            Dim adjustment As New ReceiptEntity With {.ReceiptNumber = 70520, .ReceiptDate = #1998-06-04 15:30#, .AdjustmentTypeId = 70520}
            _db.Insert(adjustment)
            _db.Insert(New TransactionEntity With {.ReceiptId = adjustment.ReceiptId, .AccountId = account.RevenueAccountId, .Amount = -15D})
            Dim range As New TransactionCriteria With {.BeginDate = #1998-06-03#, .EndDate = #1998-06-04#}
            Assert.Equal(-15D, _processor.GetAdjustmentTotal(range))
            Assert.Equal(-15D, _processor.GetAccountsWithAdjustmentsOnlySummary(range).Single().AdjustmentTotal)
        End Sub

        ''' <summary>
        ''' The void view total counts fee transactions only: the item charge of 30 counts, and the
        ''' matching payment of 30 with no item does not, so the total is 30 rather than 60.
        ''' </summary>
        <Fact>
        Public Sub VoidViewTotalsTheFeesNotThePayments()
            Dim receipt As New ReceiptEntity With {.ReceiptNumber = 70040, .ReceiptDate = #2024-05-07#}
            _db.Insert(receipt)
            Dim item As New ReceiptItemEntity With {.ReceiptId = receipt.ReceiptId, .Description = "Deed", .Amount = 30D}
            _db.Insert(item)
            _db.Insert(New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .ReceiptItemId = item.ReceiptItemId, .Amount = 30D},
                       New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .Amount = 30D, .PaymentType = "Cash"})
            Assert.Equal(30D, _processor.GetVoidReceipt(receipt.ReceiptId).Total)
        End Sub

        ''' <summary>
        ''' Covers payments on account: whether a POA has been drawn on, and removing a POA's own
        ''' transactions.
        ''' </summary>
        <Fact>
        Public Sub PaymentsOnAccount()
            Dim poa As New ReceiptEntity With {.ReceiptNumber = 70600, .ReceiptDate = Now, .IsPOA = True}
            Dim unused As New ReceiptEntity With {.ReceiptNumber = 70601, .ReceiptDate = Now, .IsPOA = True}
            Dim sale As New ReceiptEntity With {.ReceiptNumber = 70602, .ReceiptDate = Now}
            _db.Insert(poa, unused, sale)
            ' The sale's transaction draws 20 from the poa receipt through POAReceiptId. unused
            ' has no transaction pointing at it.
            _db.Insert(New TransactionEntity With {.ReceiptId = poa.ReceiptId, .Amount = 100D},
                       New TransactionEntity With {.ReceiptId = sale.ReceiptId, .Amount = 20D, .POAReceiptId = poa.ReceiptId})
            ' A POA counts as having a receipt when a transaction references it, so only poa gives
            ' True.
            Assert.True(_processor.DoesPoaHaveReceipt(poa.ReceiptId))
            Assert.False(_processor.DoesPoaHaveReceipt(unused.ReceiptId))
            ' Removes the 100 booked on the POA itself. The sale's transaction that references the
            ' POA is kept, as the last assertion shows.
            _processor.DeleteExistingPoaTransactions(poa.ReceiptId)
            Assert.Empty(_processor.GetReceiptTransactionsInfo(poa.ReceiptId))
            Assert.Single(_processor.GetReceiptTransactionsInfo(sale.ReceiptId))
        End Sub

        ''' <summary>
        ''' Covers listing return sources and their methods, and the print-return lookup.
        ''' </summary>
        <Fact>
        Public Sub ReturnSourcesAndMethods()
            Dim title As New SourceEntity With {.Name = "Title company 7"}, bank As New SourceEntity With {.Name = "Bank 7"}
            _db.Insert(title, bank)
            _db.Insert(New ReturnMethodEntity With {.SourceId = title.SourceId, .Name = "Mail", .PrintReturn = True},
                       New ReturnMethodEntity With {.SourceId = title.SourceId, .Name = "Pick up"},
                       New ReturnMethodEntity With {.SourceId = bank.SourceId, .Name = "Courier", .PrintReturn = True})
            Assert.Contains(_processor.GetSources(), Function(s) s.Name = "Bank 7")
            ' Only methods of the given source come back, so Courier, which belongs to Bank 7, is
            ' absent.
            Assert.Equal({"Mail", "Pick up"}, _processor.GetReturnMethods(title.SourceId).Select(Function(m) m.Name))
            ' The lookup is by source name and method name. A method of another source, such as
            ' Courier, gives False for Title company 7 even though it has PrintReturn set.
            Assert.True(_processor.GetReturnMethodPrintReturn("Title company 7", "Mail"))
            Assert.False(_processor.GetReturnMethodPrintReturn("Title company 7", "Pick up"))
            Assert.False(_processor.GetReturnMethodPrintReturn("Title company 7", "Courier"))
        End Sub
    End Class
End Namespace
