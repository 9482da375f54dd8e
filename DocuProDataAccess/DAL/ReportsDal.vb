Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.Criteria.ReportCriteriaForms
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The data of the county reports. A date range takes whole days, from BeginDate to the end of EndDate; an empty
    ''' end is open. A document's instrument, book and page are those of its primary instrument (else its first), its
    ''' grantor and grantee its first of each, and its fees the total of its lines on receipts that are not void.
    ''' </summary>
    Public Class ReportsDal
        Inherits DalBase

        ''' <summary>
        ''' This is the ItemType value that GetAutoIndexedLegalItemIds matches to pick the legal
        ''' entries among a document's auto-indexed items.
        ''' </summary>
        Private Const LegalItemType As String = "Legal"

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Registrations and licences"
        Public Function GetBusinessRegistrationReportData(businessRegistrationIds As List(Of Integer)) As List(Of BusinessRegistrationReportItem)
            Using context = CreateContext()
                ' The join is inner, so a registration whose document row is missing yields no
                ' row. Ids that match nothing are skipped without error, and an empty id list
                ' gives an empty result.
                Return (From b In context.BusinessRegistrations
                        Join d In context.Documents On b.DocumentId Equals d.DocumentId
                        Where businessRegistrationIds.Contains(b.BusinessRegistrationId)
                        Order By b.BusinessName
                        Select New BusinessRegistrationReportItem With {.BusinessRegistrationId = b.BusinessRegistrationId, .DocumentId = d.DocumentId,
                            .DocumentNumber = d.DocumentNumber, .BusinessName = b.BusinessName, .RecordDateTime = d.DateRecorded}).ToList()
            End Using
        End Function

        Public Function GetCPLRenewalReportData(cplIds As List(Of Integer)) As List(Of CPLRenewalReportItem)
            Using context = CreateContext()
                ' This works like the business registration query: an inner join to Documents,
                ' unknown ids dropped, and the rows sorted by licensee name.
                Return (From c In context.Set(Of ConcealedPistolLicenseEntity)()
                        Join d In context.Documents On c.DocumentId Equals d.DocumentId
                        Where cplIds.Contains(c.ConcealedPistolLicenseId)
                        Order By c.LicenseeName
                        Select New CPLRenewalReportItem With {.CPLId = c.ConcealedPistolLicenseId, .DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber,
                            .LicenseeName = c.LicenseeName, .LicenseNumber = c.LicenseNumber, .ExpirationDate = c.ExpirationDate}).ToList()
            End Using
        End Function
#End Region

#Region "Fee and reception, index and PT-55 reports"
        ''' <summary>
        ''' The documents recorded in the range, by record time and number.
        ''' </summary>
        Public Function GetFeeAndReceptionReportDocumentIds(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem)) As List(Of Integer)
            Using context = CreateContext()
                ' The order set here matters downstream: GetFeeAndReceptionReportDocuments emits
                ' its rows in the order of the id list it is given.
                Return _RecordedIn(context, criteria.BeginDate, criteria.EndDate).OrderBy(Function(d) d.DateRecorded).ThenBy(Function(d) d.DocumentNumber).
                    Select(Function(d) d.DocumentId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' A row for each of the documents, in the order of the ids.
        ''' </summary>
        Public Function GetFeeAndReceptionReportDocuments(criteria As FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem), documentIds As List(Of Integer)) As List(Of FeeAndReceptionReportIntermediateItem)
            Using context = CreateContext()
                ' This and each lookup below is one query over the whole id list, so the row count
                ' does not change the number of database round trips. The lookups are then read
                ' from memory per id.
                Dim documents = context.Documents.AsNoTracking().Where(Function(d) documentIds.Contains(d.DocumentId)).ToDictionary(Function(d) d.DocumentId)
                Dim instruments = _PrimaryInstruments(context, documentIds)
                Dim fees = _DocumentFees(context, documentIds)
                Dim grantors = _FirstPartyNames(context, documentIds, PartyTypes.Grantor)
                Dim grantees = _FirstPartyNames(context, documentIds, PartyTypes.Grantee)
                ' The loop walks documentIds, not the loaded documents. Ids with no document are
                ' dropped, and a repeated id produces a repeated row.
                Return documentIds.Where(Function(id) documents.ContainsKey(id)).Select(
                    Function(id)
                        ' CopyProperties fills the new item from the document entity. The lines
                        ' that follow set the fields derived from the instrument, party and fee
                        ' lookups.
                        Dim item = CopyProperties(documents(id), New FeeAndReceptionReportIntermediateItem())
                        Dim instrument = _Get(instruments, id)
                        item.RecordDateTime = documents(id).DateRecorded
                        ' Fees is Nothing, not 0, when the document has no line on a non-void
                        ' receipt. This keeps "no fees" distinct from a total of zero.
                        item.Fees = If(fees.ContainsKey(id), fees(id), CType(Nothing, Decimal?))
                        item.Grantor = _Get(grantors, id)
                        item.Grantee = _Get(grantees, id)
                        item.Instrument = instrument?.Name
                        item.Book = instrument?.Book
                        item.Page = instrument?.Page
                        item.VolCert = instrument?.VolCert
                        ' These numeric copies let book, page and volume sort as numbers, so book
                        ' "9" comes before "10". Text that is empty, Nothing, non-numeric (for
                        ' example "12A") or beyond Integer range gives Nothing.
                        item.BookOrder = _Number(item.Book)
                        item.PageOrder = _Number(item.Page)
                        item.VolOrder = _Number(item.VolCert)
                        Return item
                    End Function).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Per instrument, its documents among these and their fees (as the rows print them, without sign).
        ''' </summary>
        Public Function GetFeeAndReceptionReportInstrumentSummaries(documentIds As List(Of Integer)) As List(Of FeeAndReceptionReportInstrumentSummary)
            Using context = CreateContext()
                Dim instruments = _PrimaryInstruments(context, documentIds)
                Dim fees = _DocumentFees(context, documentIds)
                ' Distinct makes a repeated id count once. Documents without an instrument group
                ' under an empty name. A missing fee reads as 0 through _Get. Math.Abs adds the
                ' size of each total: for two documents of one instrument with fees 30 and -10,
                ' the result is DocumentCount 2 and Fees 40.
                Return documentIds.Distinct().GroupBy(Function(id) If(_Get(instruments, id)?.Name, String.Empty)).
                    Select(Function(g) New FeeAndReceptionReportInstrumentSummary With {.Instrument = g.Key, .DocumentCount = g.Count(),
                        .Fees = g.Sum(Function(id) Math.Abs(_Get(fees, id)))}).OrderBy(Function(s) s.Instrument).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The documents of the range with a party of the type(s) the criteria ask for, by number.
        ''' </summary>
        Public Function GetGrantorGranteeIndexReportData(criteria As IndexReportCriteria) As List(Of IndexReportDocument)
            ' If neither flag is set, the list stays empty and no party matches, so the report is
            ' empty.
            Dim types As New List(Of Integer)
            If criteria.GrantorReport Then types.Add(PartyTypes.Grantor)
            If criteria.GranteeReport Then types.Add(PartyTypes.Grantee)
            Using context = CreateContext()
                Dim parties = context.Set(Of PartyEntity)()
                ' Because the filter is an Any over parties rather than a join, a document with
                ' both a grantor and a grantee still appears once. The parties set is used inside
                ' the query as a subquery and is not loaded into memory.
                Return _IndexRows(context, _IndexDocuments(context, criteria).
                    Where(Function(d) parties.Any(Function(p) p.DocumentId = d.DocumentId AndAlso types.Contains(p.PartyType))).OrderBy(Function(d) d.DocumentNumber))
            End Using
        End Function

        ''' <summary>
        ''' The documents of the range, by record time and number.
        ''' </summary>
        Public Function GetReceptionIndexReportData(criteria As IndexReportCriteria) As List(Of IndexReportDocument)
            Using context = CreateContext()
                ' Ordering by number within the same record time keeps the order stable for
                ' documents recorded at the same moment.
                Return _IndexRows(context, _IndexDocuments(context, criteria).OrderBy(Function(d) d.DateRecorded).ThenBy(Function(d) d.DocumentNumber))
            End Using
        End Function

        ''' <summary>
        ''' The documents of PT-55 instruments recorded in the period: how many, their consideration and their fees.
        ''' </summary>
        Public Function GetPT55ReportData(criteria As PT55ReportArgs) As PT55ReportData
            Using context = CreateContext()
                ' All documents of the period are loaded, because the PT-55 flag is read from the
                ' in-memory instrument lookup rather than inside the query.
                Dim documents = _RecordedIn(context, criteria.BeginDate, criteria.EndDate).ToList()
                Dim documentIds = documents.Select(Function(d) d.DocumentId).ToList()
                Dim instruments = _PrimaryInstruments(context, documentIds)
                Dim fees = _DocumentFees(context, documentIds)
                ' A document counts only when its chosen instrument's PT55 flag is True. A missing
                ' instrument or an unset flag excludes it.
                Dim pt55 = documents.Where(Function(d) If(_Get(instruments, d.DocumentId)?.PT55, False)).ToList()
                ' A missing consideration adds 0, and a missing fee total adds 0 through _Get.
                ' Fees keep their stored sign here, unlike the instrument summaries.
                Return New PT55ReportData With {.BeginDate = criteria.BeginDate, .EndDate = criteria.EndDate, .DocumentCount = pt55.Count,
                    .TotalConsideration = pt55.Sum(Function(d) d.Consideration.GetValueOrDefault()), .TotalFees = pt55.Sum(Function(d) _Get(fees, d.DocumentId))}
            End Using
        End Function
#End Region

#Region "Receipts, adjustments and revenue"
        ''' <summary>
        ''' The receipt with its customer, user, cash drawer and the return address of its first document; Nothing when
        ''' there is no such receipt.
        ''' </summary>
        Public Function GetReceiptReportData(receiptId As Integer) As ReceiptDataItem
            Using context = CreateContext()
                Dim receipt = context.Receipts.AsNoTracking().FirstOrDefault(Function(r) r.ReceiptId = receiptId)
                If receipt Is Nothing Then Return Nothing
                ' The customer id is nullable (see GetValueOrDefault below), so a receipt without
                ' a customer reports CustomerID 0.
                Dim customerId = receipt.CustomerId, userId = receipt.UserId, drawerId = receipt.CashDrawerId
                ' A missing customer or user is replaced by an empty entity, so the property reads
                ' below give Nothing instead of failing.
                Dim customer = If(context.Customers.AsNoTracking().FirstOrDefault(Function(c) c.CustomerId = customerId), New CustomerEntity())
                Dim user = If(context.Users.AsNoTracking().FirstOrDefault(Function(u) u.UserId = userId), New UserEntity())
                ' Lines without a DocumentId drop out of the inner join, so this is the document
                ' of the lowest-numbered line that has one. When there is none, an empty entity
                ' makes every return-address field Nothing.
                Dim document = If((From i In context.Set(Of ReceiptItemEntity)()
                                   Join d In context.Documents On i.DocumentId Equals CType(d.DocumentId, Integer?)
                                   Where i.ReceiptId = receiptId
                                   Order By i.ReceiptItemId
                                   Select d).FirstOrDefault(), New DocumentEntity())
                ' CashDrawer is a separate query that returns Nothing when the receipt's drawer id
                ' matches no drawer.
                Return New ReceiptDataItem With {
                    .ReceiptID = receipt.ReceiptId, .ReceiptNumber = receipt.ReceiptNumber, .ReceiptDate = receipt.ReceiptDate, .ReceiptMemo = receipt.Memo,
                    .IsPOA = receipt.IsPOA, .Printed = receipt.Printed, .Void = receipt.IsVoid, .CustomerID = customerId.GetValueOrDefault(),
                    .CustomerName = customer.Name, .CustomerAddress = customer.AddressLine1, .CustomerAddressLine2 = customer.AddressLine2,
                    .CustomerCity = customer.City, .CustomerState = customer.State, .CustomerZip = customer.Zip, .CustomerEmail = customer.EMail,
                    .ReturnName = document.ReturnTo, .ReturnAddress = document.ReturnAddressLine1, .ReturnAddressLine2 = document.ReturnAddressLine2,
                    .ReturnCity = document.ReturnCity, .ReturnState = document.ReturnState, .ReturnZip = document.ReturnZip,
                    .Username = user.UserName, .UserFullName = user.FullName,
                    .CashDrawer = context.Set(Of CashDrawer)().Where(Function(d) d.CashDrawerId = drawerId).Select(Function(d) d.Name).FirstOrDefault()}
            End Using
        End Function

        ''' <summary>
        ''' The lines of the receipt, AmountPaid being what of each was paid from a payment on account. For a payment on
        ''' account (isPOA), the lines (of any receipt) paid from it, AmountPaid being what it paid.
        ''' </summary>
        Public Function GetReceiptReportReceiptItems(receiptId As Integer, isPOA As Boolean) As List(Of ReceiptItemDataItem)
            Using context = CreateContext()
                ' Only transactions attached to a receipt line count, because payments on account
                ' are recorded per line.
                Dim transactions = context.Set(Of TransactionEntity)().Where(Function(t) t.ReceiptItemId.HasValue AndAlso Not t.Void)
                ' For a payment on account, these are its spendings wherever they were applied.
                ' For an ordinary receipt, they are its own line transactions that carry a
                ' POAReceiptId other than 0, that is, the parts paid from an account.
                transactions = If(isPOA, transactions.Where(Function(t) t.POAReceiptId = receiptId), transactions.Where(Function(t) t.ReceiptId = receiptId AndAlso t.POAReceiptId <> 0))
                Dim paid = transactions.GroupBy(Function(t) t.ReceiptItemId.Value).Select(Function(g) New With {.ItemId = g.Key, .Amount = g.Sum(Function(t) t.Amount)}).
                    ToList().ToDictionary(Function(p) p.ItemId, Function(p) p.Amount)
                Dim paidIds = paid.Keys.ToList()
                ' For a payment on account, the lines are exactly those it paid, and they may sit
                ' on other receipts. For an ordinary receipt, every line is listed, and those not
                ' paid from an account get AmountPaid 0 through _Get.
                Dim receiptItems = If(isPOA, context.Set(Of ReceiptItemEntity)().Where(Function(i) paidIds.Contains(i.ReceiptItemId)),
                    context.Set(Of ReceiptItemEntity)().Where(Function(i) i.ReceiptId = receiptId))
                ' The instrument and document joins are left joins, so a line with neither is
                ' kept, with its instrument and document fields Nothing. The receipt join is inner
                ' and supplies each line's own receipt number.
                Dim rows = (From i In receiptItems
                            Join r In context.Receipts On i.ReceiptId Equals r.ReceiptId
                            Group Join instrument In context.Instruments On i.InstrumentId Equals CType(instrument.InstrumentId, Integer?) Into instruments = Group
                            From instrument In instruments.DefaultIfEmpty()
                            Group Join d In context.Documents On i.DocumentId Equals CType(d.DocumentId, Integer?) Into documents = Group
                            From d In documents.DefaultIfEmpty()
                            Order By i.ReceiptItemId
                            Select New With {.Item = i, r.ReceiptNumber, .InstrumentName = instrument.Name, .InstrumentCode = instrument.Code,
                                .DocumentNumber = d.DocumentNumber, .Pages = d.Pages}).ToList()
                ' Only lines that carry a document feed the per-document lookups, so those lookups
                ' never query for a missing id.
                Dim documentIds = rows.Where(Function(x) x.Item.DocumentId.HasValue).Select(Function(x) x.Item.DocumentId.Value).Distinct().ToList()
                Dim documentInstruments = _PrimaryInstruments(context, documentIds)
                Dim grantors = _FirstPartyNames(context, documentIds, PartyTypes.Grantor)
                Dim grantees = _FirstPartyNames(context, documentIds, PartyTypes.Grantee)
                ' Sorting happens in the database and grouping in memory. LINQ's in-memory GroupBy
                ' keeps the source order, so First is the number with the lowest SortOrder, ties
                ' going to the lowest id.
                Dim assessorNumbers = context.Set(Of AssessorNumberEntity)().Where(Function(a) documentIds.Contains(a.DocumentId)).
                    OrderBy(Function(a) a.SortOrder).ThenBy(Function(a) a.AssessorNumberId).ToList().
                    GroupBy(Function(a) a.DocumentId).ToDictionary(Function(g) g.Key, Function(g) g.First().AssessorNumber1)
                Return rows.Select(
                    Function(x)
                        ' A line without a document uses 0 here. Instrument and InstrumentCode
                        ' come from the line's own instrument, while Book, Page and VolCert come
                        ' from the document's primary instrument.
                        Dim documentId = x.Item.DocumentId.GetValueOrDefault()
                        Dim instrument = _Get(documentInstruments, documentId)
                        ' ChargeTotal is the line's full amount. AmountPaid is only the part
                        ' covered from an account, so the two differ whenever cash paid the rest.
                        Return New ReceiptItemDataItem With {.ReceiptItemId = x.Item.ReceiptItemId, .ReceiptNumber = CStr(x.ReceiptNumber), .DocumentId = documentId,
                            .DocumentNumber = x.DocumentNumber, .Description = x.Item.Description, .Instrument = x.InstrumentName, .InstrumentCode = x.InstrumentCode,
                            .ChargeTotal = x.Item.Amount, .AmountPaid = _Get(paid, x.Item.ReceiptItemId), .Pages = x.Pages?.ToString(),
                            .Grantor = _Get(grantors, documentId), .Grantee = _Get(grantees, documentId), .AssessorNumber = _Get(assessorNumbers, documentId),
                            .Book = instrument?.Book, .Page = instrument?.Page, .VolCert = instrument?.VolCert}
                    End Function).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The payments taken on the receipt: its transactions (not void) that are neither fees nor on a line.
        ''' </summary>
        Public Function GetReceiptReportPayments(receiptId As Integer, isPOA As Boolean) As List(Of ReceiptPaymentItem)
            Using context = CreateContext()
                ' Payments are told apart from other transactions of the receipt by having neither
                ' a fee item nor a receipt line. Ordering by TransactionId lists them in the order
                ' they were entered.
                Return context.Set(Of TransactionEntity)().
                    Where(Function(t) t.ReceiptId = receiptId AndAlso Not t.Void AndAlso Not t.FeeItemId.HasValue AndAlso Not t.ReceiptItemId.HasValue).
                    OrderBy(Function(t) t.TransactionId).
                    Select(Function(t) New ReceiptPaymentItem With {.PaymentType = t.PaymentType, .PaymentReference = t.PaymentReference, .Amount = t.Amount}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Fees: the total of the lines (for a payment on account, of what it paid); Received: the payments; Change:
        ''' what was received over the fees (none on a payment on account, whose rest stays on the account).
        ''' </summary>
        Public Function GetReceiptReportPaymentSummary(receiptId As Integer, isPOA As Boolean) As PaymentSummary
            ' Each call below opens its own context. For example, lines of 40 and 15 with payments
            ' of 60 give Fees 55, Received 60 and Change 5. Payments of 50 give Change 0, because
            ' Math.Max never lets change go negative.
            Dim fees = GetReceiptReportReceiptItems(receiptId, isPOA).Sum(Function(i) If(isPOA, i.AmountPaid, i.ChargeTotal))
            Dim received = GetReceiptReportPayments(receiptId, isPOA).Sum(Function(p) p.Amount)
            Return New PaymentSummary With {.Fees = fees, .Received = received, .Change = If(isPOA, 0D, Math.Max(0D, received - fees))}
        End Function

        ''' <summary>
        ''' The transactions (not void) of the adjustments dated in the range, by date and number.
        ''' </summary>
        Public Function GetReceiptAdjustmentReportItems(criteria As AdjustmentReportCriteria) As List(Of AdjustmentReportItem)
            Dim first, after As Date
            ' For example, a range from day 1 at 14:30 to day 3 at 09:00 becomes first = day 1
            ' midnight and after = day 4 midnight, so all of day 3 is included.
            _Range(criteria.BeginDate, criteria.EndDate, first, after)
            Using context = CreateContext()
                ' The transaction join is inner, so there is one row per non-void transaction and
                ' a receipt without transactions yields none. The customer join is left, so a
                ' missing customer gives CustomerName Nothing. A receipt counts as an adjustment
                ' only when it has an AdjustmentTypeId.
                Return (From r In context.Receipts
                        Join t In context.Set(Of TransactionEntity)() On CType(r.ReceiptId, Integer?) Equals t.ReceiptId
                        Group Join c In context.Customers On r.CustomerId Equals CType(c.CustomerId, Integer?) Into customers = Group
                        From c In customers.DefaultIfEmpty()
                        Where r.AdjustmentTypeId.HasValue AndAlso r.ReceiptDate >= first AndAlso r.ReceiptDate < after AndAlso Not t.Void
                        Order By r.ReceiptDate, r.ReceiptNumber, t.TransactionId
                        Select New AdjustmentReportItem With {.TransactionId = t.TransactionId, .ReceiptId = r.ReceiptId, .ReceiptNumber = r.ReceiptNumber,
                            .ReceiptDate = r.ReceiptDate, .AdjustmentType = t.TransactionType, .PaymentType = t.PaymentType, .ReferenceNumber = r.ReferenceNumber,
                            .Memo = r.Memo, .CustomerName = c.Name, .AffectsCash = t.AffectsCash, .Amount = t.Amount}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Per adjustment type and cash effect, the count and total of those transactions (not void), only those that
        ''' affect cash as asked when affectsCash is given.
        ''' </summary>
        Public Function GetReceiptAdjustmentSummaryItems(adjustmentTransactionIds As List(Of String), affectsCash As Boolean?) As List(Of AdjustmentSummaryItem)
            ' The ids arrive as text. Val reads the leading number, so "12" gives 12 and "abc"
            ' gives 0, and CInt then rounds, so "12.7" becomes 13.
            Dim ids = adjustmentTransactionIds.Select(Function(i) CInt(Val(i))).ToList()
            Using context = CreateContext()
                Dim transactions = context.Set(Of TransactionEntity)().Where(Function(t) ids.Contains(t.TransactionId) AndAlso Not t.Void).ToList()
                ' Filtering and grouping run in memory on the loaded transactions, and affectsCash
                ' Nothing keeps them all. For example, Refunds of 10 and 5 that affect cash plus a
                ' Refund of 3 that does not give two rows: (Refund, True, 2, 15) and (Refund,
                ' False, 1, 3).
                Return transactions.Where(Function(t) Not affectsCash.HasValue OrElse t.AffectsCash = affectsCash.Value).
                    GroupBy(Function(t) New With {Key t.TransactionType, Key t.AffectsCash}).
                    Select(Function(g) New AdjustmentSummaryItem With {.AdjustmentType = g.Key.TransactionType, .AffectsCash = g.Key.AffectsCash,
                        .Count = g.Count(), .Total = g.Sum(Function(t) t.Amount)}).OrderBy(Function(s) s.AdjustmentType).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Per receipt dated in the range, document (0 for none) and account group (0 for none), the total of its
        ''' transactions (not void) booked to revenue accounts, with the document's instrument and page counts.
        ''' </summary>
        Public Function GetRevenueSummaryReportData(criteria As RevenueSummaryReportCriteria(Of RevenueSummaryReportItem)) As List(Of RevenueSummaryReportItem)
            Dim first, after As Date
            _Range(criteria.BeginDate, criteria.EndDate, first, after)
            Using context = CreateContext()
                ' The inner join to revenue accounts keeps only transactions booked to one. The
                ' left join to receipt lines leaves DocumentId Nothing for transactions not on a
                ' line. Void receipts are kept and reported through Voided.
                Dim rows = (From t In context.Set(Of TransactionEntity)()
                            Join r In context.Receipts On t.ReceiptId Equals CType(r.ReceiptId, Integer?)
                            Join a In context.Set(Of RevenueAccountEntity)() On t.AccountId Equals CType(a.RevenueAccountId, Integer?)
                            Group Join i In context.Set(Of ReceiptItemEntity)() On t.ReceiptItemId Equals CType(i.ReceiptItemId, Integer?) Into items = Group
                            From i In items.DefaultIfEmpty()
                            Where Not t.Void AndAlso r.ReceiptDate >= first AndAlso r.ReceiptDate < after
                            Select New With {r.ReceiptNumber, r.ReceiptDate, r.CustomerId, r.IsVoid, a.AccountGroupId, .DocumentId = i.DocumentId, t.Amount}).ToList()
                Dim documentIds = rows.Where(Function(x) x.DocumentId.HasValue).Select(Function(x) x.DocumentId.Value).Distinct().ToList()
                ' A document whose page count is missing reports 0 pages.
                Dim pages = context.Documents.Where(Function(d) documentIds.Contains(d.DocumentId)).Select(Function(d) New With {d.DocumentId, d.Pages}).
                    ToList().ToDictionary(Function(d) d.DocumentId, Function(d) d.Pages.GetValueOrDefault())
                ' This counts every instrument link of the document, not just the primary one, and
                ' a document without links gets 0 through _Get.
                Dim instrumentCounts = context.Set(Of DocumentInstrumentEntity)().Where(Function(i) documentIds.Contains(i.DocumentId)).
                    GroupBy(Function(i) i.DocumentId).Select(Function(g) New With {.DocumentId = g.Key, .Count = g.Count()}).
                    ToList().ToDictionary(Function(c) c.DocumentId, Function(c) c.Count)
                ' A receipt without a customer is looked up as id 0.
                Dim customerIds = rows.Select(Function(x) x.CustomerId.GetValueOrDefault()).Distinct().ToList()
                Dim customers = context.Customers.Where(Function(c) customerIds.Contains(c.CustomerId)).Select(Function(c) New With {c.CustomerId, c.Name}).
                    ToList().ToDictionary(Function(c) c.CustomerId, Function(c) c.Name)
                ' The anonymous key compares its Key fields by value, Nothing included. For
                ' example, receipt 1001 with transactions of 10 and 5 to group 3 and 2 to group 4,
                ' all for document 42, gives two rows totalling 15 and 2. Each row repeats
                ' document 42's page and instrument counts.
                Return rows.GroupBy(Function(x) New With {Key x.ReceiptNumber, Key x.DocumentId, Key x.AccountGroupId}).Select(
                    Function(g)
                        ' The receipt date, customer and void flag are taken from the group's
                        ' first row.
                        Dim x = g.First()
                        Dim documentId = x.DocumentId.GetValueOrDefault()
                        ' The "yyyy-MM" text puts the four-digit year before the two-digit month,
                        ' so it sorts by time when compared as text.
                        Return New RevenueSummaryReportItem With {.AccountGroupId = x.AccountGroupId.GetValueOrDefault(), .ReceiptNumber = CStr(x.ReceiptNumber),
                            .ReceiptDateTime = x.ReceiptDate, .ReceiptDay = x.ReceiptDate.Date, .ReceiptYearAndMonth = x.ReceiptDate.ToString("yyyy-MM"),
                            .ReceiptMonth = x.ReceiptDate.Month, .ReceiptYear = x.ReceiptDate.Year, .CustomerName = _Get(customers, x.CustomerId.GetValueOrDefault()),
                            .Voided = x.IsVoid, .ReceiptTotal = g.Sum(Function(y) y.Amount), .DocumentId = documentId,
                            .NumberOfInstruments = _Get(instrumentCounts, documentId), .NumberOfPages = _Get(pages, documentId)}
                    End Function).OrderBy(Function(i) i.ReceiptDateTime).ThenBy(Function(i) i.ReceiptNumber).ToList()
            End Using
        End Function
#End Region

#Region "Report definitions"
        Public Function GetReportDefinitionComboBoxItemsByReportType(reportType As ReportTypes) As List(Of StandardComboBoxItem)
            ' The enum is converted to a plain Integer before the query, so the comparison is
            ' between integers.
            Dim type As Integer = reportType
            Using context = CreateContext()
                ' ToList comes before Select, so the StandardComboBoxItem constructor runs in
                ' memory rather than inside the database query.
                Return context.Set(Of ReportDefinition)().Where(Function(d) d.ReportType = type).OrderBy(Function(d) d.Name).ToList().
                    Select(Function(d) New StandardComboBoxItem(d.ReportDefinitionId, d.Name)).ToList()
            End Using
        End Function

        Public Function GetReportLayoutData(reportDefinitionId As Integer) As String
            Using context = CreateContext()
                ' This returns Nothing when no definition has that id.
                Return context.Set(Of ReportDefinition)().Where(Function(d) d.ReportDefinitionId = reportDefinitionId).Select(Function(d) d.Layout).FirstOrDefault()
            End Using
        End Function

        Public Function GetReportName(reportDefinitionId As Integer) As String
            Using context = CreateContext()
                Return context.Set(Of ReportDefinition)().Where(Function(d) d.ReportDefinitionId = reportDefinitionId).Select(Function(d) d.Name).FirstOrDefault()
            End Using
        End Function

        Public Function GetReportTypeForReportDefinition(reportDefinitionId As Integer) As ReportTypes
            Using context = CreateContext()
                ' When no definition matches, FirstOrDefault yields the column type's default
                ' value, which is then cast to ReportTypes.
                Return CType(context.Set(Of ReportDefinition)().Where(Function(d) d.ReportDefinitionId = reportDefinitionId).Select(Function(d) d.ReportType).FirstOrDefault(), ReportTypes)
            End Using
        End Function

        Public Sub RemoveSubdefinitionRecordsForReport(subDefinitionIds As List(Of Integer))
            Using context = CreateContext()
                Dim table = context.Set(Of ReportSubdefinitionEntity)()
                ' The matching rows are loaded and tracked so RemoveRange can delete them. Ids
                ' that match nothing are ignored.
                table.RemoveRange(table.Where(Function(s) subDefinitionIds.Contains(s.ReportSubdefinitionId)))
                context.SaveChanges()
            End Using
        End Sub
#End Region

#Region "Vital records"
        ''' <summary>
        ''' The births and/or deaths that happened in the range, by date and name.
        ''' </summary>
        Public Function GetBirthDeathRecords(criteria As BirthDeathRecordsReportCriteria) As List(Of BirthDeathRecordsData)
            Dim first, after As Date
            ' Events are compared against whole days, just like record dates.
            _Range(criteria.BeginDate, criteria.EndDate, first, after)
            Dim records As New List(Of BirthDeathRecordsData)
            Using context = CreateContext()
                ' If neither IncludeBirths nor IncludeDeaths is set, both blocks are skipped and
                ' the result is empty.
                If criteria.IncludeBirths Then
                    records.AddRange(From b In context.Set(Of BirthRecordEntity)()
                                     Join d In context.Documents On b.DocumentId Equals d.DocumentId
                                     Where b.DateOfBirth >= first AndAlso b.DateOfBirth < after
                                     Select New BirthDeathRecordsData With {.RecordType = "Birth", .DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber,
                                         .Name = b.ChildName, .EventDate = b.DateOfBirth, .Place = b.PlaceOfBirth, .Sex = b.Sex})
                End If
                If criteria.IncludeDeaths Then
                    records.AddRange(From r In context.Set(Of DeathRecordEntity)()
                                     Join d In context.Documents On r.DocumentId Equals d.DocumentId
                                     Where r.DateOfDeath >= first AndAlso r.DateOfDeath < after
                                     Select New BirthDeathRecordsData With {.RecordType = "Death", .DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber,
                                         .Name = r.DecedentName, .EventDate = r.DateOfDeath, .Place = r.PlaceOfDeath, .Sex = r.Sex})
                End If
            End Using
            ' The combined births and deaths are sorted together in memory, so the two kinds
            ' interleave by event date.
            Return records.OrderBy(Function(r) r.EventDate).ThenBy(Function(r) r.Name).ToList()
        End Function

        ''' <summary>
        ''' The death recorded as the document of that number; Nothing when there is none.
        ''' </summary>
        Public Function GetDeathAbstract(documentNumber As String) As AbstractOfDeath
            Using context = CreateContext()
                ' The query has no ordering, so if several death records share that document
                ' number, which one is returned is not fixed.
                Return (From r In context.Set(Of DeathRecordEntity)()
                        Join d In context.Documents On r.DocumentId Equals d.DocumentId
                        Where d.DocumentNumber = documentNumber
                        Select New AbstractOfDeath With {.DocumentNumber = d.DocumentNumber, .DateRecorded = d.DateRecorded, .DecedentName = r.DecedentName,
                            .DateOfDeath = r.DateOfDeath, .PlaceOfDeath = r.PlaceOfDeath, .Age = r.Age, .Sex = r.Sex, .CauseOfDeath = r.CauseOfDeath}).FirstOrDefault()
            End Using
        End Function

        Public Function DeathNumberExists(documentNumber As String) As Boolean
            Using context = CreateContext()
                ' The inner join means a death record without a document row is not counted as
                ' existing.
                Return (From r In context.Set(Of DeathRecordEntity)()
                        Join d In context.Documents On r.DocumentId Equals d.DocumentId
                        Where d.DocumentNumber = documentNumber).Any()
            End Using
        End Function
#End Region

#Region "Auto-index audit"
        ''' <summary>
        ''' The documents recorded in the range that have automatically indexed items, by number.
        ''' </summary>
        Public Function GetAutoIndexDocumentsByRange(criteria As AutoIndexAuditReportCriteria) As List(Of AutoIndexDocument)
            Using context = CreateContext()
                Dim items = context.Set(Of AutoIndexedItemEntity)()
                ' The Let becomes a per-document count subquery, so documents without auto-indexed
                ' items are filtered out in the database.
                Return (From d In _RecordedIn(context, criteria.BeginDate, criteria.EndDate)
                        Let itemCount = items.Count(Function(a) a.DocumentId = d.DocumentId)
                        Where itemCount > 0
                        Order By d.DocumentNumber
                        Select New AutoIndexDocument With {.DocumentId = d.DocumentId, .DocumentNumber = d.DocumentNumber, .RecordDateTime = d.DateRecorded,
                            .AutoIndexedItemCount = itemCount}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The ids of the document's legals that were indexed automatically.
        ''' </summary>
        Public Function GetAutoIndexedLegalItemIds(documentId As Long) As List(Of Integer?)
            ' CInt raises an OverflowException when the Long is outside Integer range.
            Dim id = CInt(documentId)
            Using context = CreateContext()
                ' ItemId is nullable, so the list can contain Nothing entries. They are listed in
                ' the order the items were stored.
                Return context.Set(Of AutoIndexedItemEntity)().Where(Function(a) a.DocumentId = id AndAlso a.ItemType = LegalItemType).
                    OrderBy(Function(a) a.AutoIndexedItemId).Select(Function(a) a.ItemId).ToList()
            End Using
        End Function

        Public Function GetRecordedDocumentCount(criteria As AutoIndexAuditReportCriteria) As Integer
            Using context = CreateContext()
                ' Unlike GetAutoIndexDocumentsByRange, this counts every document recorded in the
                ' range, whether or not it has auto-indexed items.
                Return _RecordedIn(context, criteria.BeginDate, criteria.EndDate).Count()
            End Using
        End Function
#End Region

#Region "Helpers"
        ''' <summary>
        ''' This holds one document's chosen instrument: Name and PT55 come from the instrument, and
        ''' Book, Page and VolCert come from the document-instrument link.
        ''' </summary>
        Private Class DocumentInstrumentRow
            Public Property DocumentId As Integer
            Public Property Name As String
            Public Property Book As String
            Public Property Page As String
            Public Property VolCert As String
            Public Property PT55 As Boolean?
        End Class

        ''' <summary>
        ''' The first day and the day after the last of a range (whole days; an empty end is open).
        ''' </summary>
        Private Shared Sub _Range(beginDate As Date?, endDate As Date?, ByRef first As Date, ByRef after As Date)
            ' A missing begin date falls back to a date early enough to include every record.
            first = If(beginDate, #1/1/1000#).Date
            ' The end moves to the midnight after the last day, so the comparisons against it must
            ' be strictly less-than.
            after = If(endDate.HasValue, endDate.Value.Date.AddDays(1), #12/31/9999#)
        End Sub

        Private Shared Function _RecordedIn(context As DocuProDB, beginDate As Date?, endDate As Date?) As IQueryable(Of DocumentEntity)
            Dim first, after As Date
            _Range(beginDate, endDate, first, after)
            ' The half-open test (>= first, < after) takes in every time of day on the end date
            ' and none of the next day.
            Return context.Documents.AsNoTracking().Where(Function(d) d.DateRecorded >= first AndAlso d.DateRecorded < after)
        End Function

        Private Shared Function _IndexDocuments(context As DocuProDB, criteria As IndexReportCriteria) As IQueryable(Of DocumentEntity)
            Dim documents = _RecordedIn(context, criteria.BeginDate, criteria.EndDate)
            ' When documents with legals are to be excluded, a not-exists subquery on legals
            ' removes them, still inside the database query.
            If Not criteria.ExcludeDocumentsWithLegals Then Return documents
            Dim legals = context.Set(Of LegalEntity)()
            Return documents.Where(Function(d) Not legals.Any(Function(l) l.DocumentId = d.DocumentId))
        End Function

        Private Shared Function _IndexRows(context As DocuProDB, documents As IQueryable(Of DocumentEntity)) As List(Of IndexReportDocument)
            ' The rows are materialised first. Their instruments are then fetched in one query and
            ' filled in memory, which keeps the order set by the caller's query.
            Dim rows = documents.Select(Function(d) New IndexReportDocument With {.DocumentID = d.DocumentId, .DocumentNumber = d.DocumentNumber, .RecordDateTime = d.DateRecorded}).ToList()
            Dim instruments = _PrimaryInstruments(context, rows.Select(Function(r) r.DocumentID).ToList())
            For Each row In rows
                Dim instrument = _Get(instruments, row.DocumentID)
                row.Instrument = instrument?.Name
                row.Book = instrument?.Book
                row.Page = instrument?.Page
            Next
            Return rows
        End Function

        Private Shared Function _PrimaryInstruments(context As DocuProDB, documentIds As List(Of Integer)) As Dictionary(Of Integer, DocumentInstrumentRow)
            ' Sorting by IsPrimary descending puts the primary link first, then links in the order
            ' they were stored. The in-memory GroupBy keeps that order, so First is the primary
            ' instrument, or the earliest link when none is primary. For example, links 11 (not
            ' primary) and 12 (primary) give 12. Documents without links are absent from the
            ' result.
            Return (From di In context.Set(Of DocumentInstrumentEntity)()
                    Join i In context.Instruments On di.InstrumentId Equals i.InstrumentId
                    Where documentIds.Contains(di.DocumentId)
                    Order By di.IsPrimary Descending, di.DocumentInstrumentId
                    Select New DocumentInstrumentRow With {.DocumentId = di.DocumentId, .Name = i.Name, .Book = di.Book, .Page = di.Page,
                        .VolCert = di.VolCert, .PT55 = i.PT55}).ToList().
                GroupBy(Function(r) r.DocumentId).ToDictionary(Function(g) g.Key, Function(g) g.First())
        End Function

        Private Shared Function _FirstPartyNames(context As DocuProDB, documentIds As List(Of Integer), partyType As PartyTypes) As Dictionary(Of Integer, String)
            ' The enum is converted to an Integer so the query compares plain integer values.
            Dim type As Integer = partyType
            ' The primary party comes first, then the lowest SortOrder, then the lowest PartyId.
            ' The in-memory grouping keeps that order for First.
            Return context.Set(Of PartyEntity)().Where(Function(p) documentIds.Contains(p.DocumentId) AndAlso p.PartyType = type).
                OrderByDescending(Function(p) p.IsPrimary).ThenBy(Function(p) p.SortOrder).ThenBy(Function(p) p.PartyId).
                Select(Function(p) New With {p.DocumentId, p.PartyName}).ToList().
                GroupBy(Function(p) p.DocumentId).ToDictionary(Function(g) g.Key, Function(g) g.First().PartyName)
        End Function

        ''' <summary>
        ''' Per document that has lines on receipts that are not void, their total.
        ''' </summary>
        Private Shared Function _DocumentFees(context As DocuProDB, documentIds As List(Of Integer)) As Dictionary(Of Integer, Decimal)
            ' Sums are computed in the database. A document with no line on a non-void receipt is
            ' absent from the result, so callers get either Nothing (fee rows) or 0 through _Get
            ' (totals).
            Return (From i In context.Set(Of ReceiptItemEntity)()
                    Join r In context.Receipts On i.ReceiptId Equals r.ReceiptId
                    Where i.DocumentId.HasValue AndAlso documentIds.Contains(i.DocumentId.Value) AndAlso Not r.IsVoid
                    Select i).GroupBy(Function(i) i.DocumentId.Value).Select(Function(g) New With {.DocumentId = g.Key, .Total = g.Sum(Function(i) i.Amount)}).
                ToList().ToDictionary(Function(f) f.DocumentId, Function(f) f.Total)
        End Function

        ''' <summary>
        ''' A missing key returns Nothing of T. That is Nothing for strings and rows, and 0 for
        ''' Decimal and Integer, which is why missing fees add 0 while missing names stay blank.
        ''' </summary>
        Private Shared Function _Get(Of T)(values As Dictionary(Of Integer, T), key As Integer) As T
            Dim value As T = Nothing
            values.TryGetValue(key, value)
            Return value
        End Function

        ''' <summary>
        ''' Integer.TryParse accepts surrounding spaces and a sign, so " 12 " gives 12 and "-3"
        ''' gives -3. Empty text, Nothing, other characters or a value out of range give Nothing.
        ''' </summary>
        Private Shared Function _Number(text As String) As Integer?
            Dim number As Integer
            Return If(Integer.TryParse(text, number), number, CType(Nothing, Integer?))
        End Function
#End Region
    End Class
End Namespace
