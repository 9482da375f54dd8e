Imports System.Windows.Forms
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.Reports.Criteria
Imports DocuProCommon.Reports.Criteria.ReportCriteriaForms
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess
Imports DocuProDataAccess.DAL
Imports DocuProDataAccess.Entities

Namespace Processors.Tests
    <Collection("Database")>
    Public Class ReportsProcessorTests
        Private ReadOnly _db As DatabaseFixture
        ''' <summary>
        ''' One processor against the shared database serves every test. The RP9 names, ids in the
        ''' 90xxx range and 1987 date ranges keep each test's rows apart from other rows there.
        ''' </summary>
        Private ReadOnly _processor As ReportsProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New ReportsProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' A document recorded at the time, with its primary instrument.
        ''' </summary>
        Private Function _Document(number As String, recorded As Date, instrument As InstrumentEntity, Optional document As DocumentEntity = Nothing) As DocumentEntity
            ' A caller may pass a prepared document to preset fields such as Consideration or
            ' ReturnTo; number and recorded date are always overwritten. The document is inserted
            ' first so its DocumentId exists for the primary instrument link, which always uses
            ' book B9, page 12.
            document = If(document, New DocumentEntity)
            document.DocumentNumber = number
            document.DateRecorded = recorded
            _db.Insert(document)
            _db.Insert(New DocumentInstrumentEntity With {.DocumentId = document.DocumentId, .InstrumentId = instrument.InstrumentId, .IsPrimary = True, .Book = "B9", .Page = "12"})
            Return document
        End Function

        Private Function _Instrument(name As String, Optional pt55 As Boolean = False) As InstrumentEntity
            ' The Code is the first three letters, upper-cased, so a name shorter than three
            ' characters makes Substring throw.
            Dim instrument As New InstrumentEntity With {.Name = name, .Code = name.Substring(0, 3).ToUpper(), .PT55 = pt55}
            _db.Insert(instrument)
            Return instrument
        End Function

        Private Function _Receipt(number As Integer, day As Date, ParamArray items As ReceiptItemEntity()) As ReceiptEntity
            Dim receipt As New ReceiptEntity With {.ReceiptNumber = number, .ReceiptDate = day}
            ' The receipt is inserted before its items so that ReceiptId is set when each item is
            ' pointed at it.
            _db.Insert(receipt)
            For Each item In items
                item.ReceiptId = receipt.ReceiptId
            Next
            _db.Insert(items)
            Return receipt
        End Function

        ''' <summary>
        ''' The report methods take List(Of Integer), and this builds one from a literal list of
        ''' ids.
        ''' </summary>
        Private Shared Function _Ids(ParamArray ids As Integer()) As List(Of Integer)
            Return ids.ToList()
        End Function

        <Fact>
        Public Sub RenewalItemsNeedExactlyOneMatch()
            Dim document = _Document("RP9-BR-1", #1987-01-05#, _Instrument("Registration RP9"))
            Dim registration As New BusinessRegistrationEntity With {.DocumentId = document.DocumentId, .BusinessName = "Acme RP9"}
            Dim licence As New ConcealedPistolLicenseEntity With {.DocumentId = document.DocumentId, .LicenseeName = "Pat Roe", .LicenseNumber = "CPL-9"}
            _db.Insert(registration, licence)

            ' An id with no row (90999) is simply left out, so the renewal data for two ids yields
            ' one item.
            Assert.Equal("Acme RP9", _processor.GetBusinessRegistrationRenewalReportData(_Ids(registration.BusinessRegistrationId, 90999)).Single().BusinessName)
            Assert.Equal("RP9-BR-1", _processor.GetBusinessRegistrationReportItem(registration.BusinessRegistrationId).DocumentNumber)
            ' A single-item lookup for an unknown id returns an empty item (BusinessName null,
            ' CPLId 0) rather than Nothing.
            Assert.Null(_processor.GetBusinessRegistrationReportItem(90999).BusinessName)
            Assert.Equal("CPL-9", _processor.GetCPLRenewalReportData(_Ids(licence.ConcealedPistolLicenseId)).Single().LicenseNumber)
            Assert.Equal("Pat Roe", _processor.GetCPLRenewalReportItem(licence.ConcealedPistolLicenseId).LicenseeName)
            Assert.Equal(0, _processor.GetCPLRenewalReportItem(90999).CPLId)
        End Sub

        <Fact>
        Public Sub FeeAndReceptionReportFillsAndFormatsTheDocuments()
            Dim deed = _Instrument("Deed RP9")
            ' Only the first document has a consideration, a return address and a receipt line, so
            ' the second shows the empty cases.
            Dim first = _Document("RP9-FR-1", #1987-02-03 10:00#, deed, New DocumentEntity With {.Consideration = 1000D,
                .ReturnTo = "Title Co", .ReturnAddressLine1 = "1 Main St", .ReturnCity = "Springfield", .ReturnState = "IL", .ReturnZip = "62701"})
            Dim second = _Document("RP9-FR-2", #1987-02-04 10:00#, deed)
            ' The only fee is -12.5 and belongs to the first document.
            _Receipt(90101, #1987-02-03#, New ReceiptItemEntity With {.DocumentId = first.DocumentId, .Amount = -12.5D})
            Dim deeds As New DocumentClassEntity With {.Name = "Deeds RP9"}, liens As New DocumentClassEntity With {.Name = "Liens RP9"}
            Dim remarks As New CustomField With {.FieldName = "Lender"}, rate As New CustomField With {.FieldName = "Rate", .SortOrder = 2}
            ' Three assessor rows: "101", a blank " " that must be dropped, and "202" with
            ' SortOrder 2. Two collateral rows: one with an empty VIN that must not leave a gap,
            ' and one with only year and make.
            _db.Insert(deeds, liens, remarks, rate,
                New PartyEntity With {.DocumentId = first.DocumentId, .PartyType = PartyTypes.Grantor, .PartyName = "Smith, John", .AddressLine1 = "5 Oak Ave", .City = "Salem", .State = "OR", .ZipCode = "97301"},
                New PartyEntity With {.DocumentId = first.DocumentId, .PartyType = PartyTypes.Grantee, .PartyName = "Acme, Inc, LLC"},
                New AssessorNumberEntity With {.DocumentId = first.DocumentId, .AssessorNumber1 = "101"}, New AssessorNumberEntity With {.DocumentId = first.DocumentId, .AssessorNumber1 = " "},
                New AssessorNumberEntity With {.DocumentId = first.DocumentId, .AssessorNumber1 = "202", .SortOrder = 2},
                New CollateralInformation With {.DocumentId = first.DocumentId, .Year = "2015", .Make = "Ford", .VIN = "", .Notes = "red"},
                New CollateralInformation With {.DocumentId = first.DocumentId, .Year = "2018", .Make = "Honda"})
            ' Liens is linked before Deeds, yet the report lists Deeds first, so the class names
            ' are ordered by name and not by link order.
            _db.Insert(New DocumentClassLinkEntity With {.DocumentId = first.DocumentId, .ClassId = liens.ClassId}, New DocumentClassLinkEntity With {.DocumentId = first.DocumentId, .ClassId = deeds.ClassId})
            For Each document In {first, second}
                _db.Insert(New DocumentCustomFieldValueEntity With {.DocumentId = document.DocumentId, .CustomFieldId = remarks.CustomFieldId, .FieldValue = "First National Bank"},
                           New DocumentCustomFieldValueEntity With {.DocumentId = document.DocumentId, .CustomFieldId = rate.CustomFieldId, .FieldValue = "5 percent"})
            Next

            ' EndDate is 1987-02-04 at midnight, yet the second document recorded at 10:00 that
            ' day is included, so the end date covers its whole day.
            Dim rows = _processor.GetFeeAndReceptionReportDocuments(New FeeAndReceptionReportCriteria(Of FeeAndReceptionReportIntermediateItem) With {
                .BeginDate = #1987-02-03#, .EndDate = #1987-02-04#, .TransposeFirstAndLastName = True, .TranspositionDeliminateCharachter = ","c,
                .ShowClasses = True, .ShowAssessorInfo = True, .ShowCollateralInfo = True, .ShowExtendedFields = True, .LineLength = 20})
            Assert.Equal({"RP9-FR-1", "RP9-FR-2"}, rows.Select(Function(r) r.DocumentNumber))
            ' A negative fee prints as its absolute value and a document without fees as 0; a name of three parts stays.
            Assert.Equal({12.5D, 0D}, rows.Select(Function(r) r.Fees))
            ' With TransposeFirstAndLastName and ',' as delimiter, "Smith, John" becomes "John
            ' Smith". Consideration is formatted as currency.
            Assert.Equal(("John Smith", "Acme, Inc, LLC", FormatCurrency(1000D)), (rows(0).Grantor, rows(0).Grantee, rows(0).ConsiderationMortgage))
            ' The return block is name, address line, then "City, ST Zip", joined by CRLF.
            Assert.Equal($"Title Co{vbCrLf}1 Main St{vbCrLf}Springfield, IL 62701", rows(0).FullReturnTo)
            ' Classes and assessor numbers are joined with a comma and two spaces, and the blank
            ' assessor number is dropped. Each collateral row's non-empty parts are joined by
            ' spaces, and the rows by "; ".
            Assert.Equal(("Deeds RP9,  Liens RP9", "101,  202", "2015 Ford red; 2018 Honda"), (rows(0).Classes, rows(0).AssessorNumbers, rows(0).Collateral))
            ' A document with no classes gets Nothing, not an empty string.
            Assert.Null(rows(1).Classes)
            ' The rich text is wrapped by words, every word kept, and the same for each document.
            Using box As New RichTextBox With {.Rtf = rows(0).ExtendedInfo}
                ' The fields appear in sort order (Lender before Rate, which has SortOrder 2) as
                ' "Name: value" pairs, split at spaces only, with LineLength 20 as the wrap width.
                Assert.Equal({"Lender: First", "National Bank Rate: 5", "percent"}, box.Text.Split(ChrW(10)))
            End Using
            Assert.Equal(rows(0).ExtendedInfo, rows(1).ExtendedInfo)

            Dim summary = _processor.GetFeeAndReceptionReportInstrumentSummaries(_Ids(first.DocumentId, second.DocumentId)).Single()
            ' Both documents share one instrument, so there is one summary: count 2, and fees
            ' 12.5, the absolute value of the single -12.5 line.
            Assert.Equal(("Deed RP9", 2, 12.5D), (summary.Instrument, summary.DocumentCount, summary.Fees))
            Dim parties = New PartyCriteria With {.DocumentIds = _Ids(first.DocumentId), .PartyType = PartyTypes.Grantor, .Deliminate = True, .DeliminateChar = ","c}
            Dim party = _processor.GetFeeAndReceptioniReportParties(parties).Single()
            ' With Deliminate set, the name is transposed, and PartyInformation adds the address
            ' under it on CRLF-separated lines, ending with "City, ST Zip".
            Assert.Equal(("John Smith", $"John Smith{vbCrLf}5 Oak Ave{vbCrLf}Salem, OR 97301"), (party.PartyName, party.PartyInformation))
            parties.Deliminate = False
            ' Without Deliminate, the stored name comes back unchanged.
            Assert.Equal("Smith, John", _processor.GetFeeAndReceptioniReportParties(parties).Single().PartyName)
        End Sub

        <Fact>
        Public Sub IndexReportLoadsWhatTheFlagsAsk()
            Dim deed = _Instrument("Quitclaim RP9")
            Dim withParties = _Document("RP9-IX-1", #1987-03-02 09:00#, deed)
            Dim bare = _Document("RP9-IX-2", #1987-03-03 09:00#, deed)
            _db.Insert(New PartyEntity With {.DocumentId = withParties.DocumentId, .PartyType = PartyTypes.Grantee, .PartyName = "Baker RP9"},
                       New PartyEntity With {.DocumentId = withParties.DocumentId, .PartyType = PartyTypes.Grantor, .PartyName = "Adams RP9"},
                       New RelatedDocumentEntity With {.DocumentId = withParties.DocumentId, .RelatedId = bare.DocumentId, .RelatedDocNumber = "RP9-IX-2"},
                       New LegalEntity With {.DocumentId = withParties.DocumentId, .SortOrder = 1, .Section = "7"})
            ' The end date 1987-03-03 includes the document recorded at 09:00 that day.
            Dim criteria As New IndexReportCriteria With {.BeginDate = #1987-03-01#, .EndDate = #1987-03-03#}

            ' With no report flag set, no documents are loaded at all (Nothing, not empty).
            Assert.Null(_processor.GetIndexReportData(criteria).Documents)
            ' Grantor (or grantee) takes precedence over reception: documents with grantors only, links loaded.
            criteria.GrantorReport = True
            criteria.ReceptionReport = True
            Dim report = _processor.GetIndexReportData(criteria)
            Assert.Equal({"RP9-IX-1"}, report.Documents.Select(Function(d) d.DocumentNumber))
            Assert.Equal("Adams RP9", report.Grantors.Single().PartyName)
            Assert.Equal("Baker RP9", report.Grantees.Single().PartyName)
            ' The related link is loaded from the document that holds it, so RelatedFromDocuments
            ' points at the bare document.
            Assert.Equal(bare.DocumentId, report.RelatedFromDocuments.Single().RelatedId)
            Assert.Equal("7", report.Legals.Single().Section)

            criteria.GrantorReport = False
            report = _processor.GetIndexReportData(criteria)
            ' The reception report alone lists both documents, including the one without parties,
            ' but leaves RelatedToDocuments unloaded.
            Assert.Equal({"RP9-IX-1", "RP9-IX-2"}, report.Documents.Select(Function(d) d.DocumentNumber))
            Assert.Null(report.RelatedToDocuments)
            criteria.ExcludeDocumentsWithLegals = True
            report = _processor.GetIndexReportData(criteria)
            ' ExcludeDocumentsWithLegals drops the document that has a legal; Legals then comes
            ' back empty rather than Nothing.
            Assert.Equal("RP9-IX-2", report.Documents.Single().DocumentNumber)
            Assert.Empty(report.Legals)
        End Sub

        <Fact>
        Public Sub AdjustmentReportListsAndSummarisesTheAdjustments()
            Dim refund = _Receipt(90201, #1987-04-02#)
            Dim writeOff = _Receipt(90202, #1987-04-03#)
            _Receipt(90203, #1987-04-03#)
            Using context As New DocuProDB(_db.ConnectionString)
                ' The adjustment type is set after insertion through a context. Receipt 90203 is
                ' left without one, so it never appears in the report.
                For Each receipt In context.Receipts.Where(Function(r) r.ReceiptNumber = 90201 OrElse r.ReceiptNumber = 90202)
                    receipt.AdjustmentTypeId = 90001
                Next
                context.SaveChanges()
            End Using
            ' The voided 99.00 write-off must not be counted, and only the refund has AffectsCash
            ' set.
            _db.Insert(New TransactionEntity With {.ReceiptId = refund.ReceiptId, .TransactionType = "Refund RP9", .AffectsCash = True, .Amount = -25D},
                       New TransactionEntity With {.ReceiptId = writeOff.ReceiptId, .TransactionType = "Write-off RP9", .Amount = 10D},
                       New TransactionEntity With {.ReceiptId = writeOff.ReceiptId, .TransactionType = "Write-off RP9", .Amount = 99D, .Void = True})

            Dim items = _processor.GetReceiptAdjustmentReportItems(New AdjustmentReportCriteria With {.BeginDate = #1987-04-01#, .EndDate = #1987-04-03#})
            ' One item per non-void transaction on an adjusted receipt, ordered by receipt number.
            Assert.Equal({"90201 Refund RP9 -25.00", "90202 Write-off RP9 10.00"}, items.Select(Function(i) $"{i.ReceiptNumber} {i.AdjustmentType} {i.Amount}"))
            Dim ids = items.Select(Function(i) CStr(i.TransactionId)).ToList()
            ' The summary takes the transaction ids as strings and groups them by adjustment type.
            ' With Nothing as the second argument every type is summarised; with True only the
            ' refund remains, the one transaction that affects cash.
            Assert.Equal({"Refund RP9 1 -25.00", "Write-off RP9 1 10.00"}, _processor.GetReceiptAdjustmentSummaryItems(ids, Nothing).Select(Function(s) $"{s.AdjustmentType} {s.Count} {s.Total}"))
            Assert.Equal("Refund RP9", _processor.GetReceiptAdjustmentSummaryItems(ids, True).Single().AdjustmentType)
        End Sub

        <Fact>
        Public Sub ReceiptPrintoutSplitsFeeLinesAndStampsReprints()
            Dim options As New OptionsDal(_db.ConnectionString)
            Dim clerkName As New OptionCriteria("clerk_name") With {.OptionValue = "Clerk RP9"}
            ' The option may already exist in the shared database, so it is updated or added as
            ' needed.
            If options.DoesOptionExist(clerkName) Then options.SetOption(clerkName) Else options.AddOption(clerkName)
            Dim customer As New CustomerEntity With {.Name = "Customer RP9", .City = "Salem"}
            ' The initials come from every word of the full name, upper-cased: "Jane q Clerk"
            ' gives "JQC".
            Dim user As New UserEntity With {.UserName = "rp9.clerk", .FullName = "Jane q Clerk"}
            Dim surcharge As New FeeStructure With {.Name = "Structure RP9", .FeeItems = {New FeeItem With {.Name = "Surcharge RP9", .ViewAsReceiptLineItem = True}}.ToList()}
            _db.Insert(customer, user, surcharge)
            ' Ledger entries on 1987-05-01 (50) and 1987-06-01 (20): the balance asserted below is
            ' 50, so the entry after the 1987-05-10 receipt is not counted.
            _db.Insert(New CustomerLedgerEntity With {.CustomerId = customer.CustomerId, .EntryDate = #1987-05-01#, .Amount = 50D},
                       New CustomerLedgerEntity With {.CustomerId = customer.CustomerId, .EntryDate = #1987-06-01#, .Amount = 20D})
            Dim document = _Document("RP9-RC-1", #1987-05-10#, _Instrument("Mortgage RP9"), New DocumentEntity With {.ReturnTo = "Bank RP9"})
            Dim line As New ReceiptItemEntity With {.DocumentId = document.DocumentId, .Description = "Mortgage of lot 9", .Amount = 25D}
            Dim receipt = _Receipt(90301, #1987-05-10 14:30#, line)
            Using context As New DocuProDB(_db.ConnectionString)
                Dim row = context.Receipts.Find(receipt.ReceiptId)
                row.CustomerId = customer.CustomerId
                row.UserId = user.UserId
                ' A receipt already marked printed gets a "Reprint: " stamp.
                row.Printed = True
                context.SaveChanges()
            End Using
            ' The 5.00 transaction ties the surcharge fee item, which is shown as its own receipt
            ' line, to the 25.00 document line. The 30.00 cash transaction is the payment.
            _db.Insert(New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .ReceiptItemId = line.ReceiptItemId, .FeeItemId = surcharge.FeeItems(0).FeeItemId, .Amount = 5D},
                       New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .PaymentType = "Cash", .Amount = 30D})

            Dim report = _processor.GetReceiptReportDataByReceiptNumber("90301")
            Assert.Equal(("90301", "05/10/1987 2:30 PM", "JQC", "Clerk RP9", "Bank RP9"), (report.ReceiptNumber, report.ReceiptDate, report.UserInitials, report.ClerkName, report.ReturnName))
            Assert.Equal(FormatCurrency(50D), report.CustomerBalance)
            Assert.StartsWith("Reprint: ", report.ReprintDate)
            ' The 5.00 fee moves out of the 25.00 charge onto a line of its own; a document line shows its description.
            Assert.Equal({("Mortgage of lot 9", "Doc #RP9-RC-1", FormatCurrency(20D)), ("Surcharge RP9", CStr(Nothing), FormatCurrency(5D))},
                         report.ReceiptItems.Select(Function(i) (i.InstrumentType, i.DocumentNumberPrefixed, i.Amount)))
            ' Total fees stay at 25.00; 30.00 received gives 5.00 change.
            Assert.Equal((FormatCurrency(25D), FormatCurrency(30D), FormatCurrency(5D)), (report.TotalFees, report.TotalAmountReceived, report.ChangeDue))
            Assert.Equal("Cash", report.Payments.Single().PaymentType)
            ' An unknown receipt number yields a report with no item list.
            Assert.Null(_processor.GetReceiptReportData(90999).ReceiptItems)
        End Sub

        <Fact>
        Public Sub RevenueSummaryGroupsAsTheOptionSays()
            Dim account As New RevenueAccountEntity With {.Name = "Recording RP9", .AccountGroupId = 90010}
            _db.Insert(account)
            Dim instrument = _Instrument("Lien RP9")
            ' Each tuple is receipt number, timestamp, page count and the transaction amounts
            ' posted to the single account in group 90010.
            For Each sale In {(90401, #1987-06-01 09:00#, 4, {10D, 5D}), (90402, #1987-06-01 15:00#, 2, {7D}), (90403, #1987-06-02 09:00#, 1, {3D})}
                Dim document = _Document($"RP9-RV-{sale.Item1}", sale.Item2, instrument, New DocumentEntity With {.Pages = sale.Item3})
                Dim line As New ReceiptItemEntity With {.DocumentId = document.DocumentId, .Amount = sale.Item4.Sum()}
                Dim receipt = _Receipt(sale.Item1, sale.Item2, line)
                _db.Insert(sale.Item4.Select(Function(a) New TransactionEntity With {.ReceiptId = receipt.ReceiptId, .ReceiptItemId = line.ReceiptItemId, .AccountId = account.RevenueAccountId, .Amount = a}).ToArray())
            Next
            ' The same range and count flags are used for every report type; only the grouping
            ' option changes.
            Dim rows = Function(type As RevneueSummaryReceiptReportOptions) _processor.GetRevenueSummaryReportData(New RevenueSummaryReportCriteria(Of RevenueSummaryReportItem) With {
                .BeginDate = #1987-06-01#, .EndDate = #1987-06-02#, .ReportType = type, .ShowNumberOfInstruments = True, .ShowNumberOfPages = True})

            ' Instrument counts go in rows of group -2, page counts in rows of group -1.
            Assert.Equal({"90401/90010/15", "90401/-2/1", "90401/-1/4", "90402/90010/7", "90402/-2/1", "90402/-1/2", "90403/90010/3", "90403/-2/1", "90403/-1/1"},
                         rows(RevneueSummaryReceiptReportOptions.receiptNumber).Select(Function(r) $"{r.ReceiptNumber}/{r.AccountGroupId}/{r.ReceiptTotal:0.##}"))
            ' By day, receipts 90401 and 90402 of 06-01 merge: 15 + 7 = 22 in group 90010, 2
            ' instruments, and 4 + 2 = 6 pages.
            Assert.Equal({"0601/90010/22", "0601/-2/2", "0601/-1/6", "0602/90010/3", "0602/-2/1", "0602/-1/1"},
                         rows(RevneueSummaryReceiptReportOptions.day).Select(Function(r) $"{r.ReceiptDay:MMdd}/{r.AccountGroupId}/{r.ReceiptTotal:0.##}"))
            ' By month the rows are not grouped: each receipt's rows, then one count row of each kind for the month.
            Assert.Equal({"90401/1987-06/90010/15", "90402/1987-06/90010/7", "90403/1987-06/90010/3", "/1987-06/-2/3", "/1987-06/-1/7"},
                         rows(RevneueSummaryReceiptReportOptions.monthYear).Select(Function(r) $"{r.ReceiptNumber}/{r.ReceiptYearAndMonth}/{r.AccountGroupId}/{r.ReceiptTotal:0.##}"))
        End Sub

        <Fact>
        Public Sub ReportDefinitionsAndLayouts()
            Dim form As New ReportDefinition With {.Name = "CPL form RP9", .ReportType = ReportTypes.CPLData, .Layout = "<layout id='9'/>"}
            _db.Insert(form)
            Dim kept As New ReportSubdefinitionEntity With {.ReportDefinitionId = form.ReportDefinitionId}, removed As New ReportSubdefinitionEntity With {.ReportDefinitionId = form.ReportDefinitionId}
            _db.Insert(kept, removed)

            ' Combo items carry the definition id as Value and its name as DisplayText.
            Assert.Contains(_processor.GetReportDefinitionComboBoxItemsByReportType(ReportTypes.CPLData), Function(i) i.Value = form.ReportDefinitionId AndAlso i.DisplayText = "CPL form RP9")
            Assert.Equal(("<layout id='9'/>", "CPL form RP9", ReportTypes.CPLData),
                         (_processor.GetReportLayoutData(form.ReportDefinitionId), _processor.GetReportName(form.ReportDefinitionId), _processor.GetReportTypeForReportDefinition(form.ReportDefinitionId)))
            ' Only the listed subdefinition id is deleted; the other subdefinition of the same
            ' definition stays.
            _processor.RemoveSubdefinitionRecordsForReport(_Ids(removed.ReportSubdefinitionId))
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.Equal({kept.ReportSubdefinitionId}, context.Set(Of ReportSubdefinitionEntity)().Where(Function(s) s.ReportDefinitionId = form.ReportDefinitionId).Select(Function(s) s.ReportSubdefinitionId))
            End Using
        End Sub

        <Fact>
        Public Sub VitalRecordsReports()
            Dim instrument = _Instrument("Vital RP9")
            Dim death = _Document("RP9-D-1", #1987-08-05#, instrument), birth = _Document("RP9-B-1", #1987-08-05#, instrument)
            _db.Insert(New DeathRecordEntity With {.DocumentId = death.DocumentId, .DecedentName = "Ann Roe", .DateOfDeath = #1987-08-03#, .Age = 80},
                       New BirthRecordEntity With {.DocumentId = birth.DocumentId, .ChildName = "Ben Roe", .DateOfBirth = #1987-08-02#})
            Dim criteria As New BirthDeathRecordsReportCriteria With {.BeginDate = #1987-08-01#, .EndDate = #1987-08-31#, .IncludeBirths = True, .IncludeDeaths = True}

            ' With both kinds included, rows come back birth before death, each with its record
            ' type, name and document number.
            Assert.Equal({"Birth Ben Roe RP9-B-1", "Death Ann Roe RP9-D-1"}, _processor.GetBirthDeathRecords(criteria).Select(Function(r) $"{r.RecordType} {r.Name} {r.DocumentNumber}"))
            criteria.IncludeBirths = False
            Assert.Equal("Ann Roe", _processor.GetBirthDeathRecords(criteria).Single().Name)
            Dim abstract = _processor.GetDeathAbstract("RP9-D-1")
            ' The abstract is looked up by document number, and Age is nullable.
            Assert.Equal(("Ann Roe", 80), (abstract.DecedentName, abstract.Age.Value))
            Assert.True(_processor.DeathNumberExists("RP9-D-1"))
            ' Only a document that has a death record counts as a death number; the birth document
            ' does not.
            Assert.False(_processor.DeathNumberExists("RP9-B-1"))
        End Sub

        <Fact>
        Public Sub AutoIndexAuditAndPT55Reports()
            Dim transfer = _Instrument("Transfer RP9", pt55:=True), other = _Instrument("Release RP9")
            Dim indexed = _Document("RP9-AI-1", #1987-09-01#, transfer, New DocumentEntity With {.Consideration = 100000D})
            _Document("RP9-AI-2", #1987-09-02#, other, New DocumentEntity With {.Consideration = 5D})
            _Receipt(90501, #1987-09-01#, New ReceiptItemEntity With {.DocumentId = indexed.DocumentId, .Amount = 40D})
            ' Two auto-indexed items of different types on the same document give it an item count
            ' of 2.
            _db.Insert(New AutoIndexedItemEntity With {.DocumentId = indexed.DocumentId, .ItemType = "Legal", .ItemId = 90101},
                       New AutoIndexedItemEntity With {.DocumentId = indexed.DocumentId, .ItemType = "Party", .ItemId = 90102})
            Dim range As New AutoIndexAuditReportCriteria With {.BeginDate = #1987-09-01#, .EndDate = #1987-09-02#}

            Assert.Equal({"RP9-AI-1 2"}, _processor.GetAutoIndexDocumentsByRange(range).Select(Function(d) $"{d.DocumentNumber} {d.AutoIndexedItemCount}"))
            ' Only the item of type "Legal" is returned, as a nullable Integer.
            Assert.Equal({CType(90101, Integer?)}, _processor.GetAutoIndexedLegalItemIds(indexed.DocumentId))
            ' Both documents recorded in the range are counted, whether or not they were
            ' auto-indexed.
            Assert.Equal(2, _processor.GetRecordedDocumentCount(range))
            Dim pt55 = _processor.GetPT55ReportData(New PT55ReportArgs With {.BeginDate = #1987-09-01#, .EndDate = #1987-09-02#})
            ' Only the PT55 instrument counts: one document, its 100000 consideration and its 40
            ' receipt line. The release and its consideration of 5 are left out.
            Assert.Equal((1, 100000D, 40D), (pt55.DocumentCount, pt55.TotalConsideration, pt55.TotalFees))
        End Sub
    End Class
End Namespace
