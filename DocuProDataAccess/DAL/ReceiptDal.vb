Imports System.Linq.Expressions
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.ExportClasses.FeeStructures
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Receipts with their items, inputs and transactions, and what they are charged and paid by: cash drawers,
    ''' payment types, fee inputs, fee structures, adjustment types, sources and return methods.
    ''' A fee formula uses a fee input as its code in square brackets, e.g. "[pages] * 2".
    ''' </summary>
    Public Class ReceiptDal
        Inherits DalBase

        ''' <summary>The option that holds the receipt number the next receipt gets.</summary>
        Private Const NextReceiptNumberKey As String = "next_receipt_number"
        ''' <summary>
        ''' Receipt type that AddReceiptAdjustment writes on every adjustment receipt.
        ''' </summary>
        Private Const AdjustmentReceiptType As String = "Adjustment"
        ''' <summary>
        ''' Fee input code that DoesFeeStructureRequirePagesInput looks for in formulas, in the form
        ''' [pages].
        ''' </summary>
        Private Const PagesInputCode As String = "pages"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The connection string is kept so that DeleteReceipt can open an OptionsDal on the same
        ''' database.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Receipts"
        Public Function GetReceiptById(receiptId As Integer) As ReceiptEntity
            Using context = CreateContext()
                ' Returns a detached copy; changes to it reach the database only through
                ' UpdateReceipt.
                Return context.Receipts.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptId = receiptId)
            End Using
        End Function

        Public Sub UpdateReceipt(receipt As ReceiptEntity)
            ' The entity is saved in the Modified state, so the values it carries are what gets
            ' written for that receipt.
            SaveEntity(receipt, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Deletes the receipt with its items, their inputs and its transactions. With reverseAutoNumber, a receipt
        ''' holding the last number given out hands it back: next_receipt_number becomes its number again.
        ''' </summary>
        Public Sub DeleteReceipt(receiptId As Integer, reverseAutoNumber As Boolean)
            ' Declared outside the Using so the number is still available after the context is
            ' disposed, when the option is updated.
            Dim receiptNumber As Integer
            Using context = CreateContext()
                ' Find looks up by primary key; an unknown id returns before anything is deleted
                ' or renumbered.
                Dim receipt = context.Receipts.Find(receiptId)
                If receipt Is Nothing Then Return
                receiptNumber = receipt.ReceiptNumber
                Dim items = context.Set(Of ReceiptItemEntity)().Where(Function(i) i.ReceiptId = receiptId)
                ' The item ids are read first because the inputs are linked to receipt items, not
                ' to the receipt itself.
                Dim itemIds = items.Select(Function(i) i.ReceiptItemId).ToList()
                ' Inputs, items, transactions and the receipt are all removed by one SaveChanges,
                ' so a failure leaves the receipt and its rows in place.
                context.Set(Of ReceiptInputEntity)().RemoveRange(context.Set(Of ReceiptInputEntity)().Where(Function(i) itemIds.Contains(i.ReceiptItemId)))
                context.Set(Of ReceiptItemEntity)().RemoveRange(items)
                context.Set(Of TransactionEntity)().RemoveRange(context.Set(Of TransactionEntity)().Where(Function(t) t.ReceiptId = receiptId))
                context.Receipts.Remove(receipt)
                context.SaveChanges()
            End Using
            If Not reverseAutoNumber Then Return
            Dim options As New OptionsDal(ConnectionString)
            Dim criteria As New OptionCriteria(NextReceiptNumberKey)
            ' The number is handed back only if no later receipt has taken one: deleting receipt
            ' 41 while the option holds "42" sets it to "41", but if it holds "43" nothing
            ' changes. The values are compared as strings, so "042" would not match.
            If options.GetOptionValue(criteria) = CStr(receiptNumber + 1) Then
                criteria.OptionValue = CStr(receiptNumber)
                ' SetOption only updates an existing row; if the option row is missing, nothing is
                ' written.
                options.SetOption(criteria)
            End If
        End Sub

        ''' <summary>
        ''' Deletes the receipt as DeleteReceipt does, leaving the receipt numbers alone.
        ''' </summary>
        Public Sub RemoveReceipt(receiptId As Integer)
            DeleteReceipt(receiptId, False)
        End Sub

        ''' <summary>
        ''' The id of the receipt with that number, 0 when there is none.
        ''' </summary>
        Public Function GetIdByNumber(receiptNumber As String) As Integer
            Dim number As Integer
            ' Text that does not parse as an Integer returns 0 without querying the database.
            If Not Integer.TryParse(receiptNumber, number) Then Return 0
            Using context = CreateContext()
                ' Selecting the id column makes FirstOrDefault give 0 when no receipt has the
                ' number; no order is set, so if the number occurs twice, which id comes back is
                ' not fixed.
                Return context.Receipts.Where(Function(r) r.ReceiptNumber = number).Select(Function(r) r.ReceiptId).FirstOrDefault()
            End Using
        End Function

        Public Function GetReceiptTypes() As List(Of String)
            Using context = CreateContext()
                Return context.Receipts.Where(Function(r) r.ReceiptType <> "").Select(Function(r) r.ReceiptType).Distinct().OrderBy(Function(t) t).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Marks the receipt and its transactions void.
        ''' </summary>
        Public Sub VoidReceipt(receiptId As Integer, voidReason As String)
            Using context = CreateContext()
                Dim receipt = context.Receipts.Find(receiptId)
                If receipt Is Nothing Then Return
                ' Voiding keeps every row in place; VoidDate takes the local clock.
                receipt.IsVoid = True
                receipt.VoidReason = voidReason
                receipt.VoidDate = Date.Now
                For Each transaction In context.Set(Of TransactionEntity)().Where(Function(t) t.ReceiptId = receiptId)
                    ' Transactions get ReceiptVoid rather than Void, so a transaction voided on
                    ' its own keeps its own flag; _TransactionsInRange leaves out rows carrying
                    ' either flag.
                    transaction.ReceiptVoid = True
                Next
                context.SaveChanges()
            End Using
        End Sub

        Public Sub VoidTransaction(transactionId As Integer)
            Using context = CreateContext()
                Dim transaction = context.Set(Of TransactionEntity)().Find(transactionId)
                If transaction Is Nothing Then Return
                ' Only this transaction is flagged; the receipt and its other transactions are
                ' left unchanged.
                transaction.Void = True
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' The receipt as the void screen shows it; Total is the sum of its fee transactions (on a fee item or a line)
        ''' that are not void, so its payments are left out.
        ''' </summary>
        Public Function GetVoidReceipt(receiptId As Integer) As VoidReceipt
            Using context = CreateContext()
                Dim receipt = context.Receipts.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptId = receiptId)
                If receipt Is Nothing Then Return Nothing
                Dim result = CopyProperties(receipt, New VoidReceipt())
                result.CustomerName = _CustomerName(context, receipt.CustomerId)
                ' Example: fee transactions of 10 and 5 plus a payment transaction with neither a
                ' fee item nor a line give a Total of 15. ReceiptVoid is not checked, so a voided
                ' receipt still shows its total; the nullable cast lets an empty set sum to 0.
                result.Total = If(context.Set(Of TransactionEntity)().Where(Function(t) t.ReceiptId = receiptId AndAlso Not t.Void AndAlso (t.FeeItemId.HasValue OrElse t.ReceiptItemId.HasValue)).
                    Sum(Function(t) CType(t.Amount, Decimal?)), 0D)
                Return result
            End Using
        End Function

        Public Function GetReceiptTransactionsInfo(receiptId As Integer) As List(Of VoidTransactionInfo)
            Using context = CreateContext()
                ' Every transaction of the receipt, void or not, in TransactionId order.
                Return _Transactions(context, receiptId).AsEnumerable().Select(Function(t) CopyProperties(t, New VoidTransactionInfo())).ToList()
            End Using
        End Function

        Public Function GetSupportReceiptDetails(receiptId As Long) As SupportReceiptDetailsGridItem
            ' The Long id is narrowed to Integer; a value outside the Integer range makes CInt
            ' throw OverflowException before any query runs.
            Dim id = CInt(receiptId)
            Using context = CreateContext()
                Dim receipt = context.Receipts.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptId = id)
                If receipt Is Nothing Then Return Nothing
                Dim result = CopyProperties(receipt, New SupportReceiptDetailsGridItem())
                ' Copied to locals so the lambdas below compare against plain values rather than
                ' the tracked receipt.
                Dim drawerId = receipt.CashDrawerId, userId = receipt.UserId
                result.CustomerName = _CustomerName(context, receipt.CustomerId)
                ' Each name lookup returns Nothing when the drawer or user row no longer exists.
                result.CashDrawer = context.Set(Of CashDrawer)().Where(Function(d) d.CashDrawerId = drawerId).Select(Function(d) d.Name).FirstOrDefault()
                result.UserName = context.Users.Where(Function(u) u.UserId = userId).Select(Function(u) u.UserName).FirstOrDefault()
                Return result
            End Using
        End Function

        Public Function GetSupportReceiptItemsForReceipt(receiptId As Long) As List(Of SupportReceiptItemGridItem)
            Dim id = CInt(receiptId)
            Using context = CreateContext()
                ' A left join: items with no DocumentId, or whose document row is gone, are still
                ' listed, with DocumentNumber Nothing.
                Return (From i In context.Set(Of ReceiptItemEntity)()
                        Where i.ReceiptId = id
                        Group Join d In context.Documents On i.DocumentId Equals CType(d.DocumentId, Integer?) Into documents = Group
                        From d In documents.DefaultIfEmpty()
                        Order By i.ReceiptItemId
                        Select New SupportReceiptItemGridItem With {.ReceiptItemId = i.ReceiptItemId, .DocumentNumber = d.DocumentNumber,
                            .Description = i.Description, .Amount = i.Amount}).ToList()
            End Using
        End Function

        Public Function GetSupportTransactionItemsForReciept(receiptId As Long) As List(Of SupportTransactionGridItem)
            Using context = CreateContext()
                ' The same transactions and order as GetReceiptTransactionsInfo, copied into the
                ' support grid's type.
                Return _Transactions(context, CInt(receiptId)).AsEnumerable().Select(Function(t) CopyProperties(t, New SupportTransactionGridItem())).ToList()
            End Using
        End Function
#End Region

#Region "Receipt items, inputs and printouts"
        Public Function GetFeeInputsForReceipt(receiptItemId As Long) As List(Of ReceiptInputEntity)
            Dim id = CInt(receiptItemId)
            Using context = CreateContext()
                Return context.Set(Of ReceiptInputEntity)().AsNoTracking().Where(Function(i) i.ReceiptItemId = id).OrderBy(Function(i) i.ReceiptInputId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The value entered on the receipt item for the fee input with that code, "" when none was.
        ''' </summary>
        Public Function GetFeeInputValue(receiptItemId As Integer, code As String) As String
            Using context = CreateContext()
                ' If turns a missing input, or one stored as Nothing, into an empty string.
                Return If(context.Set(Of ReceiptInputEntity)().Where(Function(i) i.ReceiptItemId = receiptItemId AndAlso i.Code = code).
                    Select(Function(i) i.Value).FirstOrDefault(), String.Empty)
            End Using
        End Function

        Public Function GetFeeItemIDsUsedForReceiptItem(receiptItemId As Integer) As List(Of Integer)
            Using context = CreateContext()
                ' Only transactions linked to a fee item count, and void ones are included; each
                ' fee item id appears once, sorted ascending.
                Return context.Set(Of TransactionEntity)().Where(Function(t) t.ReceiptItemId = receiptItemId AndAlso t.FeeItemId.HasValue).
                    Select(Function(t) t.FeeItemId.Value).Distinct().OrderBy(Function(i) i).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Per receipt item, the total of each fee item that prints as a receipt line of its own.
        ''' </summary>
        Public Function GetFeeItemsToBeViewedAsReceiptLineItems(receiptId As Integer) As List(Of FeeItemAsReceiptItem)
            Using context = CreateContext()
                ' Runs in memory on the list from _FeeTransactions. Transactions without a receipt
                ' item fall under ReceiptItemId 0, and the group key is the fee item name, so two
                ' fee items with the same name on one line are added together.
                Return _FeeTransactions(context, receiptId).Where(Function(f) f.Item.ViewAsReceiptLineItem).
                    GroupBy(Function(f) New With {Key .ReceiptItemId = f.Transaction.ReceiptItemId.GetValueOrDefault(), Key f.Item.Name}).
                    Select(Function(g) New FeeItemAsReceiptItem With {.ReceiptItemId = g.Key.ReceiptItemId, .ItemName = g.Key.Name,
                        .Fees = g.Sum(Function(f) f.Transaction.Amount)}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The total of each fee item charged on the receipt.
        ''' </summary>
        Public Function GetReceiptReportFeeItems(receiptId As Integer) As List(Of ReceiptFeeItemBreakdown)
            Using context = CreateContext()
                ' The key holds the id as well as the name, so two fee items with the same name
                ' stay separate here, unlike in GetFeeItemsToBeViewedAsReceiptLineItems.
                Return _FeeTransactions(context, receiptId).GroupBy(Function(f) New With {Key f.Item.FeeItemId, Key f.Item.Name}).
                    Select(Function(g) New ReceiptFeeItemBreakdown With {.FeeItemId = g.Key.FeeItemId, .FeeItemName = g.Key.Name,
                        .Amount = g.Sum(Function(f) f.Transaction.Amount)}).ToList()
            End Using
        End Function

        Public Function GetActiveReportsCustomReceipts() As List(Of ReceiptReportComboBoxItem)
            Using context = CreateContext()
                ' Filtering and sorting run in the database; the combo items are built in memory
                ' after AsEnumerable.
                Return context.Set(Of CustomReceiptReportEntity)().Where(Function(r) r.IsActive).OrderBy(Function(r) r.Name).AsEnumerable().
                    Select(Function(r) New ReceiptReportComboBoxItem With {.Value = r.CustomReceiptReportId, .DisplayText = r.Name}).ToList()
            End Using
        End Function
#End Region

#Region "Cash drawers"
        Public Function GetCashDrawers(criteria As CashDrawerCriteria) As List(Of CashDrawer)
            Using context = CreateContext()
                Return _CashDrawers(context, criteria).ToList()
            End Using
        End Function

        Public Function GetCashDrawersForSelection(criteria As CashDrawerCriteria) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' AsEnumerable comes first because LINQ to Entities cannot call the
                ' StandardComboBoxItem constructor that takes arguments.
                Return _CashDrawers(context, criteria).AsEnumerable().Select(Function(d) New StandardComboBoxItem(d.CashDrawerId, d.Name)).ToList()
            End Using
        End Function

        Public Sub AddCashDrawer(cashDrawer As CashDrawer)
            SaveEntity(cashDrawer, EntityState.Added)
        End Sub

        Public Sub UpdateCashDrawer(cashDrawer As CashDrawer)
            SaveEntity(cashDrawer, EntityState.Modified)
        End Sub

        Public Sub DeleteCashDrawer(cashDrawerId As Integer)
            ' Nothing here checks for users or receipts; DoesCashDrawerHaveUsersAssociated and
            ' DoesCashDrawerHaveReceiptsAssociated let a caller check first.
            DeleteRows(Of CashDrawer)(Function(d) d.CashDrawerId = cashDrawerId)
        End Sub

        Public Function IsCashDrawerNameUsed(name As String, cashDrawerIdToExclude As Integer) As Boolean
            ' When renaming, pass the drawer's own id so its current name does not count as taken;
            ' for a new drawer, pass an id that no row has.
            Return AnyRow(Of CashDrawer)(Function(d) d.Name = name AndAlso d.CashDrawerId <> cashDrawerIdToExclude)
        End Function

        Public Function DoesCashDrawerHaveUsersAssociated(cashDrawerId As Integer) As Boolean
            Return AnyRow(Of UserCashDrawerEntity)(Function(u) u.CashDrawerId = cashDrawerId)
        End Function

        Public Function DoesCashDrawerHaveReceiptsAssociated(cashDrawerId As Integer) As Boolean
            Return AnyRow(Of ReceiptEntity)(Function(r) r.CashDrawerId = cashDrawerId)
        End Function
#End Region

#Region "Payment types"
        Public Function GetPaymentTypes(criteria As PaymentTypeCriteria) As List(Of PaymentType)
            Using context = CreateContext()
                Return _PaymentTypes(context, criteria).ToList()
            End Using
        End Function

        Public Function GetPaymentTypesForSelection(criteria As PaymentTypeCriteria) As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Return _PaymentTypes(context, criteria).AsEnumerable().Select(Function(p) New StandardComboBoxItem(p.PaymentTypeID, p.Name)).ToList()
            End Using
        End Function

        Public Sub AddPaymentType(paymentType As PaymentType)
            SaveEntity(paymentType, EntityState.Added)
        End Sub

        Public Sub UpdatePaymentType(paymentType As PaymentType)
            SaveEntity(paymentType, EntityState.Modified)
        End Sub

        Public Sub DeletePaymentType(paymentTypeId As Integer)
            DeleteRows(Of PaymentType)(Function(p) p.PaymentTypeID = paymentTypeId)
        End Sub

        Public Function IsPaymentTypeNameUsed(name As String, paymentTypeIdToExclude As Integer) As Boolean
            Return AnyRow(Of PaymentType)(Function(p) p.Name = name AndAlso p.PaymentTypeID <> paymentTypeIdToExclude)
        End Function

        Public Function IsPaymentTypeAssociatedWithAdjustmentType(paymentTypeId As Integer) As Boolean
            Return AnyRow(Of ReceiptAdjustmentTypeEntity)(Function(a) a.PaymentTypeID = paymentTypeId)
        End Function

        Public Function DoPaymentTypesHaveDefaultRefundTypeSet(paymentTypeIdToExclude As Integer) As Boolean
            ' Excluding the type being edited tells whether some other type is already the default
            ' refund, that is, whether making this one the default would give two.
            Return AnyRow(Of PaymentType)(Function(p) p.DefaultRefund AndAlso p.PaymentTypeID <> paymentTypeIdToExclude)
        End Function

        Public Function DoPaymentTypesHaveNonChargeDefaultSet(paymentTypeIdToExclude As Integer) As Boolean
            Return AnyRow(Of PaymentType)(Function(p) p.NonChargeDefault AndAlso p.PaymentTypeID <> paymentTypeIdToExclude)
        End Function

        Public Function IsReferenceRequiredForPaymentType(paymentTypeId As Integer) As Boolean
            ' Returns False both when the type does not exist and when it does not require a
            ' reference.
            Return AnyRow(Of PaymentType)(Function(p) p.PaymentTypeID = paymentTypeId AndAlso p.ReferenceRequired)
        End Function

        ''' <summary>
        ''' The id of the payment type that means cash, 0 when none does.
        ''' </summary>
        Public Function GetCashPaymentTypeID() As Integer
            Using context = CreateContext()
                ' If several types are marked as cash, the one with the lowest id is used.
                Return context.Set(Of PaymentType)().Where(Function(p) p.IsCash).OrderBy(Function(p) p.PaymentTypeID).Select(Function(p) p.PaymentTypeID).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The name of the payment type, "" for none.
        ''' </summary>
        Public Function GetPaymentTypeDescription(paymentTypeId As Integer?) As String
            Using context = CreateContext()
                Return If(context.Set(Of PaymentType)().Where(Function(p) p.PaymentTypeID = paymentTypeId).Select(Function(p) p.Name).FirstOrDefault(), String.Empty)
            End Using
        End Function
#End Region

#Region "Fee inputs"
        Public Function GetFeeInputs() As List(Of FeeInput)
            Using context = CreateContext()
                ' Sorted by SortOrder, with ties broken by name, in the database before the copy
                ' to FeeInput.
                Return context.FeeInputs.OrderBy(Function(f) f.SortOrder).ThenBy(Function(f) f.Name).AsEnumerable().
                    Select(Function(f) CopyProperties(f, New FeeInput())).ToList()
            End Using
        End Function

        Public Function GetFeeInputEntity(feeInputId As Integer) As FeeInputEntity
            Using context = CreateContext()
                Return context.FeeInputs.AsNoTracking().FirstOrDefault(Function(f) f.FeeInputId = feeInputId)
            End Using
        End Function

        ''' <summary>
        ''' Inserts the input; its new id is written back.
        ''' </summary>
        Public Sub AddFeeInput(feeInput As FeeInput)
            Dim row = CopyProperties(feeInput, New FeeInputEntity())
            SaveEntity(row, EntityState.Added)
            ' The id is read from the saved copy, because feeInput itself is not the object that
            ' was saved.
            feeInput.FeeInputId = row.FeeInputId
        End Sub

        Public Sub UpdateFeeInput(feeInput As FeeInput)
            SaveEntity(CopyProperties(feeInput, New FeeInputEntity()), EntityState.Modified)
        End Sub

        Public Sub DeleteFeeInput(feeInputId As Integer)
            DeleteRows(Of FeeInputEntity)(Function(f) f.FeeInputId = feeInputId)
        End Sub

        Public Sub AddFeeInputEntity(feeInput As FeeInputEntity)
            SaveEntity(feeInput, EntityState.Added)
        End Sub

        Public Function IsFeeInputCodeUsed(code As String, feeInputIdToExclude As Integer) As Boolean
            ' Fee formulas name an input by its code, so this check excludes the input's own id
            ' when it is edited.
            Return AnyRow(Of FeeInputEntity)(Function(f) f.Code = code AndAlso f.FeeInputId <> feeInputIdToExclude)
        End Function

        Public Function IsFeeInputNameUsed(name As String, feeInputIdToExclude As Integer) As Boolean
            Return AnyRow(Of FeeInputEntity)(Function(f) f.Name = name AndAlso f.FeeInputId <> feeInputIdToExclude)
        End Function

        ''' <summary>
        ''' True when a fee item's formula uses the input, as [code].
        ''' </summary>
        Public Function IsFeeInputUsedInAnyFeeStructures(feeInputCode As String) As Boolean
            Using context = CreateContext()
                ' The formulas are loaded and searched in memory because _UsesInput cannot be
                ' translated to SQL. The test is a case-sensitive substring match: code pages
                ' finds "[pages] * 2" but not "[Pages] * 2".
                Return context.FeeItems.Select(Function(f) f.Formula).AsEnumerable().Any(Function(f) _UsesInput(f, feeInputCode))
            End Using
        End Function

        Public Function GetCustomFieldsForSelection() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' AsEnumerable comes before the combo items are built, as in
                ' GetCashDrawersForSelection.
                Return context.Set(Of CustomField)().OrderBy(Function(f) f.FieldName).AsEnumerable().
                    Select(Function(f) New StandardComboBoxItem(f.CustomFieldId, f.FieldName)).ToList()
            End Using
        End Function

        Public Function GetCustomFieldGroupsForSelection() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Return context.Set(Of CustomFieldGroup)().OrderBy(Function(g) g.GroupName).AsEnumerable().
                    Select(Function(g) New StandardComboBoxItem(g.FieldGroupId, g.GroupName)).ToList()
            End Using
        End Function
#End Region

#Region "Fee structures and fee items"
        ''' <summary>
        ''' Every structure by name, with its fee items and the department-instrument links that use it.
        ''' </summary>
        Public Function GetFeeStructures() As List(Of FeeStructure)
            Using context = CreateContext()
                ' Include loads each structure's fee items in the same query; the result is
                ' detached, so later edits do not reach the database through this context.
                Dim structures = context.FeeStructures.AsNoTracking().Include(Function(f) f.FeeItems).OrderBy(Function(f) f.Name).ToList()
                ' The links are loaded once and matched in memory rather than queried per
                ' structure; a structure with no link ends up with an empty list.
                Dim links = context.DepartmentInstruments.AsNoTracking().Where(Function(l) l.FeeStructureId.HasValue).ToList()
                For Each feeStructure In structures
                    ' Value cannot throw here because the query above kept only links that have a
                    ' FeeStructureId.
                    feeStructure.DepartmentInstruments = links.Where(Function(l) l.FeeStructureId.Value = feeStructure.FeeStructureId).ToList()
                Next
                Return structures
            End Using
        End Function

        Public Function GetFeeStructuresForDropDown() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Return context.FeeStructures.OrderBy(Function(f) f.Name).AsEnumerable().Select(Function(f) New StandardComboBoxItem(f.FeeStructureId, f.Name)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the structure row (not its items); its new id is written back.
        ''' </summary>
        Public Sub AddFeeStructure(feeStructure As FeeStructure)
            ' _WithoutItems saves a copy with an empty item list, so adding the structure does not
            ' also insert its items; they are saved through AddFeeItem.
            Dim row = _WithoutItems(feeStructure)
            SaveEntity(row, EntityState.Added)
            ' The id is read from the saved copy, because feeStructure itself is not the object
            ' that was saved.
            feeStructure.FeeStructureId = row.FeeStructureId
        End Sub

        ''' <summary>
        ''' Updates the structure row; its items are given its id, for saving one by one.
        ''' </summary>
        Public Sub UpdateFeeStructure(feeStructure As FeeStructure)
            ' The items are not saved here; only their FeeStructureId is set in memory, and each
            ' one still has to go through AddFeeItem or UpdateFeeItem.
            SaveEntity(_WithoutItems(feeStructure), EntityState.Modified)
            For Each feeItem In feeStructure.FeeItems
                feeItem.FeeStructureId = feeStructure.FeeStructureId
            Next
        End Sub

        ''' <summary>
        ''' Deletes the structure with its fee items (which cannot stand without it).
        ''' </summary>
        Public Sub DeleteFeeStructure(feeStructureId As Integer)
            Using context = CreateContext()
                ' Items and structure are removed in one SaveChanges, so both go or neither does;
                ' rows in DepartmentInstruments that point at the structure are not touched.
                context.FeeItems.RemoveRange(context.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId))
                context.FeeStructures.RemoveRange(context.FeeStructures.Where(Function(f) f.FeeStructureId = feeStructureId))
                context.SaveChanges()
            End Using
        End Sub

        Public Sub DeleteFeeItemsForFeeStructure(feeStructureId As Integer)
            ' Removes only the items; the structure row stays.
            DeleteRows(Of FeeItem)(Function(f) f.FeeStructureId = feeStructureId)
        End Sub

        ''' <summary>
        ''' Inserts an imported structure with its fee items; the new structure id is written back.
        ''' </summary>
        Public Sub AddFeeStructureEntity(feeStructure As FeeStructureEntity)
            Using context = CreateContext()
                ' A new FeeStructure is built from the imported one and its items are copied into
                ' its FeeItems list, so adding it inserts the structure and its items in the same
                ' SaveChanges.
                Dim row As New FeeStructure With {.Name = feeStructure.Name, .IsActive = feeStructure.IsActive,
                    .FeeItems = feeStructure.FeeItems.Select(Function(i) CopyProperties(i, New FeeItem())).ToList()}
                context.FeeStructures.Add(row)
                context.SaveChanges()
                ' The new id is read from the added row and written back onto the imported entity.
                feeStructure.FeeStructureId = row.FeeStructureId
            End Using
        End Sub

        Public Function IsFeeStructureNameUsed(name As String, feeStructureIdToExclude As Integer) As Boolean
            Return AnyRow(Of FeeStructure)(Function(f) f.Name = name AndAlso f.FeeStructureId <> feeStructureIdToExclude)
        End Function

        Public Function IsFeeStructureAssociatedWithDepartmentInstruments(feeStructureId As Integer) As Boolean
            ' Links with no structure never match, because a nullable id compared with a number is
            ' not true.
            Return AnyRow(Of DepartmentInstrument)(Function(l) l.FeeStructureId = feeStructureId)
        End Function

        ''' <summary>
        ''' True when one of its fee items has been charged in a transaction.
        ''' </summary>
        Public Function IsFeeStructureUsedInTransactions(feeStructureId As Integer) As Boolean
            Using context = CreateContext()
                ' The fee side is cast to Integer? so the join key types match; transactions
                ' without a fee item drop out, and void transactions still count.
                Return (From t In context.Set(Of TransactionEntity)()
                        Join f In context.FeeItems On t.FeeItemId Equals CType(f.FeeItemId, Integer?)
                        Where f.FeeStructureId = feeStructureId).Any()
            End Using
        End Function

        ''' <summary>
        ''' True when a formula of the structure uses the page count, [pages].
        ''' </summary>
        Public Function DoesFeeStructureRequirePagesInput(feeStructureId As Integer) As Boolean
            Using context = CreateContext()
                ' The same in-memory substring test as IsFeeInputUsedInAnyFeeStructures, limited
                ' to this structure and to the pages code.
                Return context.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId).Select(Function(f) f.Formula).AsEnumerable().
                    Any(Function(f) _UsesInput(f, PagesInputCode))
            End Using
        End Function

        Public Function GetFeeItemEntitiesForFeeStructure(feeStructureId As Integer) As List(Of FeeItemEntity)
            Using context = CreateContext()
                ' Sorted by id in the database; each row is copied into a FeeItemEntity in memory.
                Return context.FeeItems.Where(Function(f) f.FeeStructureId = feeStructureId).OrderBy(Function(f) f.FeeItemId).AsEnumerable().
                    Select(Function(f) CopyProperties(f, New FeeItemEntity())).ToList()
            End Using
        End Function

        Public Sub AddFeeItem(feeItem As FeeItem)
            SaveEntity(feeItem, EntityState.Added)
        End Sub

        Public Sub UpdateFeeItem(feeItem As FeeItem)
            SaveEntity(feeItem, EntityState.Modified)
        End Sub

        Public Sub DeleteFeeItem(feeItemId As Integer)
            DeleteRows(Of FeeItem)(Function(f) f.FeeItemId = feeItemId)
        End Sub

        Public Sub UpdateFeeItemActiveStatus(feeItemId As Integer, isActive As Boolean)
            Using context = CreateContext()
                ' Find looks up by key; an unknown id returns without saving anything.
                Dim feeItem = context.FeeItems.Find(feeItemId)
                If feeItem Is Nothing Then Return
                feeItem.IsActive = isActive
                context.SaveChanges()
            End Using
        End Sub

        Public Function IsFeeItemNameUsedWithinFeeStructure(name As String, feeStructureId As Integer, feeItemIdToExclude As Integer) As Boolean
            ' A name only has to be unique within one structure; different structures may reuse an
            ' item name.
            Return AnyRow(Of FeeItem)(Function(f) f.Name = name AndAlso f.FeeStructureId = feeStructureId AndAlso f.FeeItemId <> feeItemIdToExclude)
        End Function
#End Region

#Region "Fee structure export and import"
        Public Function GetFeeStructuresForExport(feeStructureIds As List(Of Integer)) As List(Of FeeStructureExport)
            Using context = CreateContext()
                ' Include loads the items with their structures; each export gets only the
                ' structure's name, its active flag and its copied items.
                Return context.FeeStructures.Include(Function(f) f.FeeItems).Where(Function(f) feeStructureIds.Contains(f.FeeStructureId)).
                    OrderBy(Function(f) f.Name).AsEnumerable().Select(Function(f) New FeeStructureExport With {.Name = f.Name, .IsActive = f.IsActive,
                        .FeeItems = f.FeeItems.Select(Function(i) CopyProperties(i, New FeeItemExport())).ToList()}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The codes of the fee inputs that formulas of the structures use.
        ''' </summary>
        Public Function GetFeeInputCodesForFeeStructures(feeStructureIds As List(Of Integer)) As List(Of String)
            Using context = CreateContext()
                ' The formulas are loaded once, and each input code is then tested against all of
                ' them in memory. Example: the formulas "[pages] * 2" and "[copies] + 1" with
                ' inputs copies, pages and seals return copies and pages.
                Dim formulas = context.FeeItems.Where(Function(f) feeStructureIds.Contains(f.FeeStructureId)).Select(Function(f) f.Formula).ToList()
                Return context.FeeInputs.Select(Function(f) f.Code).OrderBy(Function(c) c).AsEnumerable().
                    Where(Function(c) formulas.Any(Function(f) _UsesInput(f, c))).ToList()
            End Using
        End Function

        Public Function GetFeeInputsForExport(feeInputCodes As List(Of String)) As List(Of FeeInputExport)
            Using context = CreateContext()
                Return context.FeeInputs.Where(Function(f) feeInputCodes.Contains(f.Code)).OrderBy(Function(f) f.Code).AsEnumerable().
                    Select(Function(f)
                               Dim export = CopyProperties(f, New FeeInputExport())
                               ' The export names this value CustomField rather than
                               ' CustomFieldID, so it is set explicitly after the copy.
                               export.CustomField = f.CustomFieldID
                               Return export
                           End Function).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The names, of those given, that a structure already has.
        ''' </summary>
        Public Function GetMatchingFeeStructures(names As List(Of String)) As List(Of String)
            Using context = CreateContext()
                ' The database does the comparison, so matching follows its rules for names.
                Return context.FeeStructures.Where(Function(f) names.Contains(f.Name)).Select(Function(f) f.Name).OrderBy(Function(n) n).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The codes, of those given, that no fee input has yet (compared as the database does, ignoring case).
        ''' </summary>
        Public Function GetUnmatchedFeeInputs(codes As List(Of String)) As List(Of String)
            Using context = CreateContext()
                ' The in-memory Except uses OrdinalIgnoreCase to agree with the database lookup
                ' above: given codes Pages and seals, with an input stored as pages, only seals is
                ' returned.
                Dim existing = context.FeeInputs.Where(Function(f) codes.Contains(f.Code)).Select(Function(f) f.Code).ToList()
                Return codes.Except(existing, StringComparer.OrdinalIgnoreCase).ToList()
            End Using
        End Function
#End Region

#Region "Receipt adjustment types"
        Public Function GetReceiptAdjustmentTypes(criteria As ReceiptAdjustmentTypeCriteria) As List(Of ReceiptAdjustmentType)
            ' A Nothing criteria returns only active types.
            Dim includeInactive = criteria IsNot Nothing AndAlso criteria.IncludeInactive
            Using context = CreateContext()
                ' includeInactive is a captured local, so the database sees a constant and returns
                ' every row when it is True.
                Return context.Set(Of ReceiptAdjustmentTypeEntity)().Where(Function(a) includeInactive OrElse a.IsActive).OrderBy(Function(a) a.Name).AsEnumerable().
                    Select(Function(a) CopyProperties(a, New ReceiptAdjustmentType())).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Every adjustment type by name, with the names of its revenue account and payment type.
        ''' </summary>
        Public Function GetReceiptAdjustmentTypesForSelection() As List(Of AdjustmentTypeComboBoxItem)
            Using context = CreateContext()
                ' Accounts and payment types are loaded whole and looked up in memory for each
                ' adjustment type; a missing account or payment type gives an empty name.
                Dim accounts = context.Set(Of RevenueAccountEntity)().ToList()
                Dim paymentTypes = context.Set(Of PaymentType)().ToList()
                Return context.Set(Of ReceiptAdjustmentTypeEntity)().OrderBy(Function(a) a.Name).AsEnumerable().
                    Select(Function(a) New AdjustmentTypeComboBoxItem(a.ReceiptAdjustmentTypeID, a.Name, a.RevenueAccountID, a.PaymentTypeID, a.Description,
                        a.AffectsCash, a.IsNegative, If(accounts.FirstOrDefault(Function(r) r.RevenueAccountId = a.RevenueAccountID)?.Name, String.Empty),
                        If(paymentTypes.FirstOrDefault(Function(p) a.PaymentTypeID.HasValue AndAlso p.PaymentTypeID = a.PaymentTypeID.Value)?.Name, String.Empty))).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the type; its new id is written back.
        ''' </summary>
        Public Sub AddReceiptAdjustmentType(adjustmentType As ReceiptAdjustmentType)
            Dim row = CopyProperties(adjustmentType, New ReceiptAdjustmentTypeEntity())
            SaveEntity(row, EntityState.Added)
            ' The id is read from the saved copy, because adjustmentType itself is not the object
            ' that was saved.
            adjustmentType.ReceiptAdjustmentTypeID = row.ReceiptAdjustmentTypeID
        End Sub

        Public Sub UpdateReceiptAdjustmentType(adjustmentType As ReceiptAdjustmentType)
            SaveEntity(CopyProperties(adjustmentType, New ReceiptAdjustmentTypeEntity()), EntityState.Modified)
        End Sub

        Public Sub DeleteReceiptAdjustmentType(receiptAdjustmentTypeId As Integer)
            DeleteRows(Of ReceiptAdjustmentTypeEntity)(Function(a) a.ReceiptAdjustmentTypeID = receiptAdjustmentTypeId)
        End Sub

        Public Function IsReceiptAdjustmentTypeNameUsed(name As String, adjustmentTypeIdToExclude As Integer) As Boolean
            Return AnyRow(Of ReceiptAdjustmentTypeEntity)(Function(a) a.Name = name AndAlso a.ReceiptAdjustmentTypeID <> adjustmentTypeIdToExclude)
        End Function

        ''' <summary>
        ''' True when the type's revenue account exists.
        ''' </summary>
        Public Function IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId As Integer) As Boolean
            Using context = CreateContext()
                ' An inner join: the result is False when the type does not exist, has no matching
                ' account id, or its account row is gone.
                Return (From a In context.Set(Of ReceiptAdjustmentTypeEntity)()
                        Join r In context.Set(Of RevenueAccountEntity)() On a.RevenueAccountID Equals r.RevenueAccountId
                        Where a.ReceiptAdjustmentTypeID = adjustmentTypeId).Any()
            End Using
        End Function

        Public Function GetAdjustmentTypeEntity(adjustmentTypeId As Integer) As ReceiptAdjustmentTypeEntity
            Using context = CreateContext()
                Return context.Set(Of ReceiptAdjustmentTypeEntity)().AsNoTracking().FirstOrDefault(Function(a) a.ReceiptAdjustmentTypeID = adjustmentTypeId)
            End Using
        End Function
#End Region

#Region "Adjustment receipts"
        ''' <summary>
        ''' The adjustment with that receipt id, Nothing when that receipt is no adjustment.
        ''' </summary>
        Public Function GetAdjustmentReceipt(receiptId As Long) As AdjustmentReceipt
            Dim id = CInt(receiptId)
            Using context = CreateContext()
                ' An adjustment is recognised by AdjustmentTypeId having a value, the same test
                ' _TransactionsInRange uses; ReceiptType is not checked here.
                Dim receipt = context.Receipts.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptId = id AndAlso r.AdjustmentTypeId.HasValue)
                Return If(receipt Is Nothing, Nothing, CopyProperties(receipt, New AdjustmentReceipt()))
            End Using
        End Function

        ''' <summary>
        ''' Inserts the adjustment as a receipt of type Adjustment, dated now unless it has a date; its new id is written back.
        ''' </summary>
        Public Sub AddReceiptAdjustment(adjustment As AdjustmentReceipt)
            Dim row = CopyProperties(adjustment, New ReceiptEntity())
            row.ReceiptType = AdjustmentReceiptType
            ' If on a nullable date uses the adjustment's date when it is set and the current
            ' local time otherwise.
            row.ReceiptDate = If(adjustment.ReceiptDate, Date.Now)
            SaveEntity(row, EntityState.Added)
            ' The id is read from the saved copy, because adjustment itself is not the object that
            ' was saved.
            adjustment.ReceiptId = row.ReceiptId
        End Sub

        ''' <summary>
        ''' Writes the adjustment's type, payment, amount, reference and memo, and removes the transaction booked for it
        ''' before: saving an adjustment books its transaction anew.
        ''' </summary>
        Public Sub UpdateReceiptAdjustment(adjustment As AdjustmentReceipt)
            Using context = CreateContext()
                Dim receipt = context.Receipts.Find(adjustment.ReceiptId)
                If receipt Is Nothing Then Return
                ' Only these five fields are copied; the receipt's date, number and other columns
                ' keep their stored values.
                receipt.AdjustmentTypeId = adjustment.AdjustmentTypeId
                receipt.PaymentTypeId = adjustment.PaymentTypeId
                receipt.Amount = adjustment.Amount
                receipt.ReferenceNumber = adjustment.ReferenceNumber
                receipt.Memo = adjustment.Memo
                Dim receiptId = receipt.ReceiptId
                ' Every transaction of the receipt is removed, whatever its kind, so the
                ' replacement has to be booked after this call, for example through
                ' AddTransaction.
                context.Set(Of TransactionEntity)().RemoveRange(context.Set(Of TransactionEntity)().Where(Function(t) t.ReceiptId = receiptId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' True when a receipt, adjustment or payment on account (all receipts) has the number.
        ''' </summary>
        Public Function IsReceiptNumberUsed(receiptNumber As Integer) As Boolean
            Return AnyRow(Of ReceiptEntity)(Function(r) r.ReceiptNumber = receiptNumber)
        End Function

        Public Sub AddTransaction(transaction As TransactionEntity)
            ' Added exactly as given; no check is made that the receipt or account it points to
            ' exists.
            SaveEntity(transaction, EntityState.Added)
        End Sub

        ''' <summary>
        ''' The sum of the adjustment transactions (not void) of the adjustments dated in the range.
        ''' </summary>
        Public Function GetAdjustmentTotal(criteria As TransactionCriteria) As Decimal
            Using context = CreateContext()
                ' Example: adjustment transactions of 20 and -5 and a sale of 100 in the range
                ' give 15; the nullable cast turns an empty range into 0.
                Return If(_TransactionsInRange(context, criteria).Where(Function(t) t.IsAdjustment).Sum(Function(t) CType(t.Amount, Decimal?)), 0D)
            End Using
        End Function

        ''' <summary>
        ''' Per revenue account whose transactions (not void) of the receipts dated in the range are all adjustments,
        ''' their total; by account name.
        ''' </summary>
        Public Function GetAccountsWithAdjustmentsOnlySummary(criteria As TransactionCriteria) As List(Of RevenueAccountAdjustmentReportItem)
            Using context = CreateContext()
                Dim accounts = context.Set(Of RevenueAccountEntity)().ToList()
                ' Filtering and projection run in the database, and the grouping runs in memory
                ' after ToList. Example: account A with adjustments of 10 and 15 gives 25, while
                ' account B with one adjustment and one sale is left out.
                Return _TransactionsInRange(context, criteria).Where(Function(t) t.AccountId.HasValue).ToList().
                    GroupBy(Function(t) t.AccountId.Value).Where(Function(g) g.All(Function(t) t.IsAdjustment)).
                    Select(Function(g) New RevenueAccountAdjustmentReportItem With {.AccountId = g.Key, .AdjustmentTotal = g.Sum(Function(t) t.Amount),
                        .AccountName = If(accounts.FirstOrDefault(Function(a) a.RevenueAccountId = g.Key)?.Name, String.Empty)}).
                    OrderBy(Function(i) i.AccountName).ToList()
            End Using
        End Function
#End Region

#Region "Payments on account"
        ''' <summary>
        ''' Deletes the transactions of the payment-on-account receipt.
        ''' </summary>
        Public Sub DeleteExistingPoaTransactions(poaId As Integer)
            ' Removes void and non-void transactions alike, matched by the payment on account's
            ' receipt id.
            DeleteRows(Of TransactionEntity)(Function(t) t.ReceiptId = poaId)
        End Sub

        ''' <summary>
        ''' True when a receipt has been paid from the payment on account.
        ''' </summary>
        Public Function DoesPoaHaveReceipt(poaId As Integer) As Boolean
            ' Looks at POAReceiptId, the payment on account a transaction drew on, rather than
            ' ReceiptId; void transactions do not count.
            Return AnyRow(Of TransactionEntity)(Function(t) t.POAReceiptId = poaId AndAlso Not t.Void)
        End Function
#End Region

#Region "Sources and return methods"
        Public Function GetSources() As List(Of SourceEntity)
            Using context = CreateContext()
                Return context.Set(Of SourceEntity)().AsNoTracking().OrderBy(Function(s) s.Name).ToList()
            End Using
        End Function

        Public Function GetReturnMethods(sourceId As Integer) As List(Of ReturnMethodEntity)
            Using context = CreateContext()
                Return context.Set(Of ReturnMethodEntity)().AsNoTracking().Where(Function(m) m.SourceId = sourceId).OrderBy(Function(m) m.Name).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Whether returns by the method of the source are printed; False when there is no such pair.
        ''' </summary>
        Public Function GetReturnMethodPrintReturn(sourceName As String, returnMethodName As String) As Boolean
            Using context = CreateContext()
                ' If several source and method pairs share these names, no order is set, so which
                ' one's flag is returned is not fixed.
                Return (From m In context.Set(Of ReturnMethodEntity)()
                        Join s In context.Set(Of SourceEntity)() On m.SourceId Equals s.SourceId
                        Where s.Name = sourceName AndAlso m.Name = returnMethodName
                        Select m.PrintReturn).FirstOrDefault()
            End Using
        End Function
#End Region

#Region "Helpers"
        ''' <summary>
        ''' The target of the projection in _TransactionsInRange; a plain class with settable
        ''' properties, which LINQ to Entities can build inside a query.
        ''' </summary>
        Private Class TransactionInRange
            Public Property AccountId As Integer?
            Public Property Amount As Decimal
            Public Property IsAdjustment As Boolean
        End Class

        ''' <summary>
        ''' Keeps each transaction together with its fee item after the join, so callers can group
        ''' by the item's id or name.
        ''' </summary>
        Private Class FeeTransaction
            Public Property Transaction As TransactionEntity
            Public Property Item As FeeItem
        End Class

        ''' <summary>
        ''' The active cash drawers (all with IncludeInactive) by name.
        ''' </summary>
        Private Shared Function _CashDrawers(context As DocuProDB, criteria As CashDrawerCriteria) As IQueryable(Of CashDrawer)
            Dim includeInactive = criteria IsNot Nothing AndAlso criteria.IncludeInactive
            ' Returned as a query, so each caller decides whether to materialise it directly or
            ' project it in memory.
            Return context.Set(Of CashDrawer)().AsNoTracking().Where(Function(d) includeInactive OrElse d.IsActive).OrderBy(Function(d) d.Name)
        End Function

        Private Shared Function _PaymentTypes(context As DocuProDB, criteria As PaymentTypeCriteria) As IQueryable(Of PaymentType)
            Dim includeInactive = criteria IsNot Nothing AndAlso criteria.IncludeInactive
            Return context.Set(Of PaymentType)().AsNoTracking().Where(Function(p) includeInactive OrElse p.IsActive).OrderBy(Function(p) p.Name)
        End Function

        Private Shared Function _UsesInput(formula As String, code As String) As Boolean
            ' A plain case-sensitive substring test: code pages matches "[pages]*2" but not
            ' "[Pages]" or "[ pages ]", and a Nothing formula gives False.
            Return formula IsNot Nothing AndAlso formula.Contains("[" & code & "]")
        End Function

        Private Shared Function _WithoutItems(feeStructure As FeeStructure) As FeeStructure
            ' The copy's item list is replaced with a new empty list, so the caller's FeeItems
            ' list is left untouched.
            Dim row = CopyProperties(feeStructure, New FeeStructure())
            row.FeeItems = New List(Of FeeItem)
            Return row
        End Function

        Private Shared Function _CustomerName(context As DocuProDB, customerId As Integer?) As String
            ' Returns Nothing when no customer matches.
            Return context.Customers.Where(Function(c) c.CustomerId = customerId).Select(Function(c) c.Name).FirstOrDefault()
        End Function

        Private Shared Function _Transactions(context As DocuProDB, receiptId As Integer) As IQueryable(Of TransactionEntity)
            Return context.Set(Of TransactionEntity)().AsNoTracking().Where(Function(t) t.ReceiptId = receiptId).OrderBy(Function(t) t.TransactionId)
        End Function

        ''' <summary>
        ''' The fee-item transactions (not void) of the receipt, with their fee items.
        ''' </summary>
        Private Shared Function _FeeTransactions(context As DocuProDB, receiptId As Integer) As List(Of FeeTransaction)
            ' The inner join drops transactions without a fee item, and ReceiptVoid is not
            ' checked. The sort by receipt item and then fee item is the order in which the
            ' in-memory GroupBy in the callers meets its groups.
            Return (From t In context.Set(Of TransactionEntity)()
                    Join f In context.FeeItems On t.FeeItemId Equals CType(f.FeeItemId, Integer?)
                    Where t.ReceiptId = receiptId AndAlso Not t.Void
                    Order By t.ReceiptItemId, f.FeeItemId
                    Select New FeeTransaction With {.Transaction = t, .Item = f}).ToList()
        End Function

        ''' <summary>
        ''' The transactions (not void) of the receipts dated in the range (whole days), each telling whether its receipt is an adjustment.
        ''' </summary>
        Private Shared Function _TransactionsInRange(context As DocuProDB, criteria As TransactionCriteria) As IQueryable(Of TransactionInRange)
            Dim receipts = context.Receipts.AsQueryable()
            If criteria.BeginDate.HasValue Then
                ' .Date drops the time of day, so a begin value at 3 pm still includes that whole
                ' day.
                Dim beginDate = criteria.BeginDate.Value.Date
                receipts = receipts.Where(Function(r) r.ReceiptDate >= beginDate)
            End If
            If criteria.EndDate.HasValue Then
                ' The end day is made inclusive by comparing against the next midnight: an end of
                ' day D at 2 pm gives ReceiptDate < midnight starting day D+1, so all of day D
                ' counts.
                Dim after = criteria.EndDate.Value.Date.AddDays(1)
                receipts = receipts.Where(Function(r) r.ReceiptDate < after)
            End If
            ' A transaction drops out when either its own Void flag or its receipt's ReceiptVoid
            ' flag is set.
            Return From t In context.Set(Of TransactionEntity)()
                   Join r In receipts On t.ReceiptId Equals CType(r.ReceiptId, Integer?)
                   Where Not t.Void AndAlso Not t.ReceiptVoid
                   Select New TransactionInRange With {.AccountId = t.AccountId, .Amount = t.Amount, .IsAdjustment = r.AdjustmentTypeId.HasValue}
        End Function
#End Region

        ''' <summary>
        ''' The id of the receipt with that number, 0 when there is none (as GetIdByNumber).
        ''' </summary>
        Public Function GetReceiptIDFromNumber(receiptNumber As String) As Integer
            ' Delegates to GetIdByNumber, so both calls share the same parsing and the same 0
            ' result.
            Return GetIdByNumber(receiptNumber)
        End Function
    End Class
End Namespace
