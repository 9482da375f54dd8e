Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.ServiceModel
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec
Imports Atalasoft.Imaging.Codec.Tiff
Imports Atalasoft.Imaging.Metadata
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess.DAL
Imports DocuProDataAccess.Entities
Imports ERecordingPlugin

Namespace Processors.Tests
    ''' <summary>
    ''' Tests in the "Database" collection share one DatabaseFixture, and xUnit does not run classes
    ''' of one collection in parallel, so rows inserted by one class remain visible to the others;
    ''' codes here start with ER13 and ids lie in the 130000s to keep them apart.
    ''' </summary>
    <Collection("Database")>
    Public Class ERecordingProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As ERecordingProcessor

        ''' <summary>
        ''' xUnit builds this class once per test, so each test starts with its own processor on the
        ''' fixture's connection string.
        ''' </summary>
        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New ERecordingProcessor(db.ConnectionString)
        End Sub

        ''' <summary>
        ''' Flattens validation results to their message texts, so one assertion checks both the
        ''' exact wording and the order of the messages.
        ''' </summary>
        Private Shared Function _Messages(items As IEnumerable(Of DocuProCommon.Core.ValidationItem)) As String()
            Return items.Select(Function(v) v.Message).ToArray()
        End Function

        ''' <summary>
        ''' Inserts straight through the fixture, so SaveEVendor's validation is not applied. The
        ''' username is the lower-cased code, so distinct codes give distinct usernames, and the
        ''' name defaults to "Vendor " plus the code.
        ''' </summary>
        Private Function _Vendor(code As String, Optional name As String = Nothing) As EVendor
            Dim vendor As New EVendor With {.VendorCode = code, .VendorName = If(name, "Vendor " & code), .Username = code.ToLower(), .Password = "pw", .CustomerID = 130001}
            _db.Insert(vendor)
            Return vendor
        End Function

        ''' <summary>
        ''' Saving with the second argument True demands a sort order, while False lets the same
        ''' reason save without one. Re-saving a reason under its own sort order must not trip the
        ''' duplicate rule, which is why the rename succeeds.
        ''' </summary>
        <Fact>
        Public Sub RejectionReasonsAreValidatedSavedListedAndDeletedUnlessUsed()
            Dim illegible As New ERejectionReason With {.Reason = "Illegible", .SortOrder = 130901}
            Assert.Empty(_processor.SaveERejectionReason(illegible, True))
            illegible.Reason = "Illegible pages"
            Assert.Empty(_processor.SaveERejectionReason(illegible, True))
            Assert.Equal({"Illegible pages"}, _processor.GetERejectionReasons(New ERejectionReasonCriteria With {.ERejectionReasonId = illegible.ERejectionReasonId}).Select(Function(r) r.Reason))

            ' A whitespace-only reason counts as missing, and both failures come back together,
            ' with the sort-order conflict first.
            Assert.Equal({"eRejection Reason with sort order already exists. Please enter another value for the sort order.", "Reason is required. Please enter a reason."},
                _Messages(_processor.SaveERejectionReason(New ERejectionReason With {.SortOrder = 130901, .Reason = " "}, True)))
            Dim unsorted As New ERejectionReason With {.Reason = "Unsorted"}
            Assert.Equal({"Sort order is required. Please enter a sort order."}, _Messages(_processor.SaveERejectionReason(unsorted, True)))
            Assert.Empty(_processor.SaveERejectionReason(unsorted, False))
            Assert.Contains(_processor.GetERejectionReasons(New ERejectionReasonCriteria()), Function(r) r.Reason = "Unsorted")

            ' A rejection row pointing at the reason is what marks it as used; the package and
            ' user ids it names are not inserted in this test.
            _db.Insert(New EPackageRejectionEntity With {.EPackageId = 130001, .ERejectionReasonId = illegible.ERejectionReasonId, .UserId = 130001, .RejectionDate = Now})
            Dim refused = _processor.DeleteERejectionReason(illegible.ERejectionReasonId)
            Assert.Equal({"This eRejection reason is used in one or more ePackages and cannot be deleted."}, _Messages(refused.ValidationItems))
            ' A refused delete still sets CanDisable, and the reason remains in the listing
            ' checked below.
            Assert.True(refused.CanDisable)
            Assert.Empty(_processor.DeleteERejectionReason(unsorted.ERejectionReasonId).ValidationItems)
            ' Passing Nothing as the criteria lists every reason, which shows that the used one
            ' survived and the unused one is gone.
            Dim left = _processor.GetERejectionReasons(Nothing).Select(Function(r) r.ERejectionReasonId)
            Assert.Contains(illegible.ERejectionReasonId, left)
            Assert.DoesNotContain(unsorted.ERejectionReasonId, left)
        End Sub

        ''' <summary>
        ''' The standard list starts with an empty entry, rendered as "|", followed by the four
        ''' named partners in this order.
        ''' </summary>
        <Fact>
        Public Sub VendorsAreListedNamedSavedAndDeletedUnlessUsed()
            Assert.Equal({"|", "SIMPLIFILE|Simplifile", "CSC|Corporation Service Company", "EPN|ePN (eRecording Partners Network)", "G2G|Government to Government"},
                _processor.GetStandardEVendorList().Select(Function(i) $"{i.Value}|{i.DisplayText}"))

            Dim vendor As New EVendor With {.VendorName = "Title Co 130", .VendorCode = "ER13TC", .Username = "er13tc", .Password = "pw", .RetypePassword = "pw", .CustomerID = 130001}
            ' The first save inserts and sets EVendorID. The second is an update, and reusing its
            ' own name, code and username does not count as a duplicate.
            Assert.Empty(_processor.SaveEVendor(vendor, True))
            vendor.VendorName = "Title Company 130"
            Assert.Empty(_processor.SaveEVendor(vendor, True))
            Assert.Equal("Title Company 130", _processor.GetEVendorName("ER13TC"))
            Assert.Contains(_processor.GetEVendorList(), Function(v) v.EVendorID = vendor.EVendorID AndAlso v.Username = "er13tc")
            ' Validity follows the stored vendors, so a code turns invalid once its vendor is
            ' deleted, as the last assertions show.
            Assert.True(_processor.IsEVendorCodeValid("ER13TC"))
            Assert.False(_processor.IsEVendorCodeValid("ER13XX"))

            Dim idle = _Vendor("ER13IDLE")
            ' A package referencing the vendor blocks its deletion; the vendor from _Vendor has no
            ' packages and is deleted.
            _db.Insert(New EPackageEntity With {.PackageNumber = "ER13-V1", .EVendorId = vendor.EVendorID})
            Assert.Equal({"This eVendor has been used in one or more ePackages and cannot be deleted."}, _Messages(_processor.DeleteEVendor(vendor.EVendorID)))
            Assert.Empty(_processor.DeleteEVendor(idle.EVendorID))
            Assert.True(_processor.IsEVendorCodeValid("ER13TC"))
            Assert.False(_processor.IsEVendorCodeValid("ER13IDLE"))
        End Sub

        <Fact>
        Public Sub EachVendorRuleHasItsMessageAndG2GVendorsMayShareAUsername()
            ' This vendor sets the name, code and username that the copy collides with. The copy
            ' also lacks a customer and has mismatched passwords, so five messages come back in
            ' this fixed order.
            _Vendor("ER13TAKEN", "Taken Co 130")
            Dim copy As New EVendor With {.VendorName = "Taken Co 130", .VendorCode = "ER13TAKEN", .Username = "er13taken", .Password = "a", .RetypePassword = "b"}
            Assert.Equal({"A vendor already exists with this name. Please enter a different name.", "A vendor already exists with this code. Please enter a different code.",
                "A vendor already exists with this username. Please enter a different username.", "Customer is required. Please select a customer.", "Passwords do not match."},
                _Messages(_processor.SaveEVendor(copy, True)))
            ' Failed validation leaves the entity unsaved, with EVendorID still 0.
            Assert.Equal(0, copy.EVendorID)

            ' An empty vendor yields only the required-field messages, customer first.
            Assert.Equal({"Customer is required. Please select a customer.", "Vendor name is required. Please enter a name.", "Vendor code is required. Please enter a code.",
                "Password is required. Please enter a password.", "Username is required. Please enter a username."},
                _Messages(_processor.SaveEVendor(New EVendor(), True)))

            ' The username "er13taken" is reused deliberately: with IsG2GVendor True the
            ' duplicate-username rule does not stop the save, and a new id is assigned.
            Dim county As New EVendor With {.VendorName = "County 130", .VendorCode = "ER13CTY", .Username = "er13taken", .Password = "c", .RetypePassword = "c", .CustomerID = 130002, .IsG2GVendor = True}
            Assert.Empty(_processor.SaveEVendor(county, True))
            Assert.True(county.EVendorID > 0)
        End Sub

        <Fact>
        Public Sub RejectionsAreRecordedAndCountedAlongThePriorPackageChain()
            Dim clerk As New UserEntity With {.UserName = "er13clerk", .FullName = "Clerk 130"}
            ' The three packages form the chain C3 to C2 to C1 through PriorPackageNumber; C1's
            ' empty prior number ends it.
            Dim first As New EPackageEntity With {.PackageNumber = "ER13-C1", .PriorPackageNumber = ""}
            Dim second As New EPackageEntity With {.PackageNumber = "ER13-C2", .PriorPackageNumber = "ER13-C1"}
            Dim third As New EPackageEntity With {.PackageNumber = "ER13-C3", .PriorPackageNumber = "ER13-C2"}
            _db.Insert(clerk, first, second, third)

            ' Only C2 is rejected. GetRejectedByUser returns the user name of the rejecting user,
            ' and Nothing for a package with no rejection.
            _processor.AddEPackageRejection(New EPackageRejectionEntity With {.EPackageId = second.EPackageId, .ERejectionReasonId = 130001, .UserId = clerk.UserId, .RejectionDate = Now})
            Assert.Equal("er13clerk", _processor.GetRejectedByUser(second.EPackageId))
            Assert.Null(_processor.GetRejectedByUser(third.EPackageId))

            ' The count starts from C3's prior number, ER13-C2, whose chain is C2 then C1, and is
            ' expected to be 2; an empty number gives 0.
            Assert.Equal(2, _processor.GetRejectionCount(third.PriorPackageNumber))
            Assert.Equal(0, _processor.GetRejectionCount(""))
            ' The listing starts at the given package and follows prior numbers, newest first,
            ' until it reaches the empty one; an unknown number yields an empty list.
            Assert.Equal({"ER13-C3<ER13-C2", "ER13-C2<ER13-C1", "ER13-C1<"}, _processor.GetPriorPackageListing("ER13-C3").Select(Function(p) $"{p.PackageNumber}<{p.PriorPackageNumber}"))
            Assert.Empty(_processor.GetPriorPackageListing("ER13-NONE"))
        End Sub

        <Fact>
        Public Sub PackageLookupsDuringReviewAndImageRemovalSparingNewPackages()
            Dim vendor = _Vendor("ER13LK")
            ' The package starts in the new-package status, which RemovePackageImages leaves
            ' untouched below.
            Dim package As New EPackageEntity With {.PackageNumber = "ER13-L1", .EVendorId = vendor.EVendorID, .StatusId = ERecordingDal.NewPackageStatusId}
            _db.Insert(package)
            ' Original pages 3 and 2 are user-added and page 1 is not, and page 4 is the only
            ' Recorded image. The two pending workflow events share task 130201 on different
            ' documents.
            _db.Insert(New EPackageDocumentEntity With {.EPackageId = package.EPackageId, .Sequence = 2, .DocumentId = 130101},
                       New EPackageImageEntity With {.EPackageId = package.EPackageId, .DocumentSequence = 2, .ImageType = eRecordingImageTypes.Original, .PageNumber = 3, .IsUserAdded = True},
                       New EPackageImageEntity With {.EPackageId = package.EPackageId, .DocumentSequence = 2, .ImageType = eRecordingImageTypes.Original, .PageNumber = 1},
                       New EPackageImageEntity With {.EPackageId = package.EPackageId, .DocumentSequence = 2, .ImageType = eRecordingImageTypes.Original, .PageNumber = 2, .IsUserAdded = True},
                       New EPackageImageEntity With {.EPackageId = package.EPackageId, .DocumentSequence = 2, .ImageType = eRecordingImageTypes.Recorded, .PageNumber = 4, .IsUserAdded = True},
                       New PendingWorkflowEventEntity With {.DocumentId = 130101, .TaskId = 130201, .CreatedDate = Now},
                       New PendingWorkflowEventEntity With {.DocumentId = 130102, .TaskId = 130201, .CreatedDate = Now})

            Assert.True(_processor.IsPackageNumberUsed("ER13-L1"))
            Assert.False(_processor.IsPackageNumberUsed("ER13-L9"))
            ' GetPackageId must match both the package number and the vendor code; the right
            ' number under another code gives 0.
            Assert.Equal(package.EPackageId, _processor.GetPackageId("ER13-L1", "ER13LK"))
            Assert.Equal(0, _processor.GetPackageId("ER13-L1", "ER13TC"))
            Assert.Equal(130101, _processor.GetDocumentId(package.EPackageId, 2))
            Assert.Equal(2, _processor.GetPendingTaskCount(130201))
            ' Only user-added pages of the requested image type are returned, sorted and
            ' comma-joined: from pages 3, 1 and 2, page 1 is not user-added, giving "2,3".
            Assert.Equal("2,3", _processor.GetUserAddedPagesForDocument("ER13-L1", 2, eRecordingImageTypes.Original, vendor.EVendorID))

            ' While the package is still new this call keeps its images, so the recorded page 4 is
            ' still found.
            _processor.RemovePackageImages("ER13-L1", True)
            Assert.Equal("4", _processor.GetUserAddedPagesForDocument("ER13-L1", 2, eRecordingImageTypes.Recorded, vendor.EVendorID))
            ' Once the status changes to 2 the same call removes the images, and the lookup then
            ' returns an empty string rather than Nothing.
            _processor.UpdatePackageStatus(package.EPackageId, 2)
            _processor.RemovePackageImages("ER13-L1", True)
            Assert.Equal("", _processor.GetUserAddedPagesForDocument("ER13-L1", 2, eRecordingImageTypes.Recorded, vendor.EVendorID))
        End Sub

        <Fact>
        Public Sub TemporaryDocumentFieldValuesAreSavedAndReadBack()
            ' A field that was never saved reads back as Nothing.
            Assert.Null(_processor.GetTempERecordingDocumentField(130301, 1, ERecordingDocTempFieldTypes.Grantors))
            Dim field As New TemporaryERecordingDocumentFieldEntity With {.EPackageId = 130301, .Sequence = 1, .FieldType = ERecordingDocTempFieldTypes.Grantors, .FieldValue = "SMITH JOHN"}
            _processor.SaveTemporaryERecordingDocumentField(field)
            ' Saving the same entity again with a new value updates the row for its package,
            ' sequence and field type rather than failing or adding a second row.
            field.FieldValue = "SMITH JANE"
            _processor.SaveTemporaryERecordingDocumentField(field)
            ' Grantees under the same package and sequence is a separate key, so the Grantors
            ' value is left as it was.
            _processor.SaveTemporaryERecordingDocumentField(New TemporaryERecordingDocumentFieldEntity With {.EPackageId = 130301, .Sequence = 1, .FieldType = ERecordingDocTempFieldTypes.Grantees, .FieldValue = "DOE"})
            Assert.Equal("SMITH JANE", _processor.GetTempERecordingDocumentField(130301, 1, ERecordingDocTempFieldTypes.Grantors).FieldValue)
        End Sub
    End Class

    ''' <summary>
    ''' G2G submission to the stand-in plugin service, on folders and images made here.
    ''' </summary>
    <Collection("Database")>
    Public Class ERecordingG2GTests
        Implements IDisposable

        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As ERecordingProcessor
        Private ReadOnly _service As ERecordingPluginService
        ''' <summary>
        ''' A fresh GUID-named temp folder per instance keeps runs apart; Dispose deletes it along
        ''' with everything the processor wrote into it.
        ''' </summary>
        Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "g2g_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _args As SubmitG2GPriaPackageArgs

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New ERecordingProcessor(db.ConnectionString)
            _service = New ERecordingPluginService(db.ConnectionString)
            ' Submission, archive and response folders all sit under the temp folder, and requests
            ' go over a basic HTTP binding to the service created above, at that service's own
            ' address.
            _args = New SubmitG2GPriaPackageArgs With {.SubmissionFolder = Path.Combine(_folder, "in"), .ArchiveFolder = Path.Combine(_folder, "archive"),
                .ResponseFolder = Path.Combine(_folder, "out"), .Binding = New BasicHttpBinding(), .EndpointAddress = _service.Address}
            ' Sets the next G2G package number to 130501 whether or not the option row already
            ' exists, so the assigned package numbers and the value left afterwards can be
            ' asserted exactly.
            Dim options As New OptionsDal(db.ConnectionString), criteria As New OptionCriteria("next_G2G_package_number") With {.OptionValue = "130501"}
            If options.DoesOptionExist(criteria) Then options.SetOption(criteria) Else options.AddOption(criteria)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _service.Dispose()
            Directory.Delete(_folder, True)
        End Sub

        ''' <summary>
        ''' A G2G vendor and an eRecording instrument; the instrument gets an id of this file's range, so that the ids
        ''' generated for other tests' instruments do not move onto the small ones they hard-code.
        ''' </summary>
        Private Function _Setup(instrumentId As Integer, instrumentCode As String, instrumentName As String, vendorCode As String) As EVendor
            ' Every vendor made here has the username "g2g", which G2G vendors are allowed to
            ' share.
            Dim vendor As New EVendor With {.VendorCode = vendorCode, .VendorName = "County " & vendorCode, .Username = "g2g", .Password = "pw", .CustomerID = 130001, .IsG2GVendor = True}
            _db.Insert(vendor)
            Using context As New DocuProDataAccess.DocuProDB(_db.ConnectionString)
                ' Raw SQL lets the instrument id be set explicitly, and the row is marked both
                ' eRecording-enabled and active.
                context.Database.ExecuteSqlCommand("INSERT INTO `Instruments` (`InstrumentId`, `Code`, `Name`, `ERecord`, `Active`) VALUES (@p0, @p1, @p2, 1, 1)", instrumentId, instrumentCode, instrumentName)
            End Using
            Return vendor
        End Function

        ''' <summary>
        ''' Creates the submission subfolder on every call, so a test can name a file in a folder
        ''' that does not exist yet; with no file name it returns the folder itself.
        ''' </summary>
        Private Function _In(folder As String, Optional file As String = Nothing) As String
            Dim path = IO.Path.Combine(_args.SubmissionFolder, folder)
            Directory.CreateDirectory(path)
            Return If(file Is Nothing, path, IO.Path.Combine(path, file))
        End Function

        ''' <summary>
        ''' A one-page TIFF, 60 x 40 at the resolution: a colour (LZW) page with a red bar, or a Group 4 black and white one.
        ''' </summary>
        Private Shared Sub _Page(file As String, dpi As Integer, colour As Boolean)
            ' GDI+ draws a white 60 x 40 page with a 60 x 10 bar across the top and saves it as a
            ' TIFF.
            Using bitmap As New Bitmap(60, 40), graphics = Drawing.Graphics.FromImage(bitmap)
                graphics.Clear(Color.White)
                graphics.FillRectangle(If(colour, Brushes.Red, Brushes.Black), 0, 0, 60, 10)
                bitmap.Save(file, ImageFormat.Tiff)
            End Using
            ' Atalasoft then reopens the same file, sets the resolution, and overwrites the file
            ' with LZW for colour or Group 4 for black and white.
            Using image As New AtalaImage(file) With {.Resolution = New Dpi(dpi, dpi, ResolutionUnit.DotsPerInch)}
                image.Save(file, New TiffEncoder(If(colour, TiffCompression.Lzw, TiffCompression.Group4FaxEncoding)), Nothing)
            End Using
        End Sub

        ''' <summary>
        ''' Compression, size and resolution of each page.
        ''' </summary>
        Private Shared Function _Pages(file As String) As String()
            ' pages.Count doubles as the frame index for GetTiffTag, because it equals the index
            ' of the page just acquired. Tag values follow the TIFF standard, where 4 is CCITT
            ' Group 4 and 5 is LZW.
            Dim source As New FileSystemImageSource(file, True), pages As New List(Of String)
            While source.HasMoreImages()
                Using page = source.AcquireNext()
                    pages.Add($"{TiffDecoder.GetTiffTag(TiffTagID.Compression, file, pages.Count).Data} {page.Width}x{page.Height} {page.Resolution.X}")
                End Using
            End While
            Return pages.ToArray()
        End Function

        ''' <summary>
        ''' Builds a minimal PDF by hand: a catalog, a page tree and one empty 72 x 72 point page.
        ''' </summary>
        Private Shared Sub _WritePdf(pdfFile As String)
            Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>", "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 72 72] >>"}
            Dim pdf As New System.Text.StringBuilder("%PDF-1.4" & vbLf), offsets As New List(Of Integer)
            For i = 0 To objects.Length - 1
                ' Each offset is taken before its object is appended. The text is all ASCII, so
                ' character offsets equal the byte offsets in the written file.
                offsets.Add(pdf.Length)
                pdf.Append($"{i + 1} 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            ' The cross-reference table opens with the free entry for object 0, followed by one
            ' ten-digit in-use entry per object; Size is 4 because it counts object 0.
            pdf.Append("xref" & vbLf & $"0 {objects.Length + 1}" & vbLf & "0000000000 65535 f " & vbLf)
            offsets.ForEach(Sub(offset) pdf.Append($"{offset:D10} 00000 n " & vbLf))
            ' startxref gives the position where "xref" begins, captured before the table was
            ' appended.
            pdf.Append($"trailer << /Size {objects.Length + 1} /Root 1 0 R >>" & vbLf & "startxref" & vbLf & $"{xref}" & vbLf & "%%EOF")
            File.WriteAllText(pdfFile, pdf.ToString())
        End Sub

        Private Function _ErrorFile(folder As String) As String
            ' Error files are named after the day they are written and sit in the response
            ' subfolder named after the submission folder.
            Return Path.Combine(_args.ResponseFolder, folder, Now.ToString("yyyyMMdd") & "_Errors.txt")
        End Function

        <Fact>
        Public Sub TiffsAndPdfsAreConvertedSubmittedArchivedAndRecordedOnTheirPackages()
            ' A folder name joins the instrument code and the vendor code with an underscore, and
            ' the processor reads both from it.
            Dim vendor = _Setup(130601, "ER13DEED", "Deed", "ER13G2G")
            Dim pages = {_In("ER13DEED_ER13G2G", "p1.tif"), _In("ER13DEED_ER13G2G", "p2.tif")}
            _Page(pages(0), 200, True)
            _Page(pages(1), 300, False)
            ' Combines a 200 dpi colour page and a 300 dpi black-and-white page into one two-page
            ' TIFF, then deletes the single pages so only deed.tif and plat.pdf are submitted.
            TiffDocument.Combine(_In("ER13DEED_ER13G2G", "deed.tif"), pages)
            Array.ForEach(pages, AddressOf File.Delete)
            _WritePdf(_In("ER13DEED_ER13G2G", "plat.pdf"))

            ' The call returns an empty string here, and also in the next test, where some folders
            ' fail.
            Assert.Equal("", _processor.ProcessG2GERecordingPackages(_args))

            Assert.Empty(Directory.GetFiles(_In("ER13DEED_ER13G2G")))
            Dim archive = Path.Combine(_args.ArchiveFolder, "ER13DEED_ER13G2G")
            ' The archive holds the submitted files and what was made from them: deed.tif is the
            ' converted file, deed_color.tif is the untouched original, and plat.tif is rendered
            ' from plat.pdf.
            Assert.Equal({"deed.tif", "deed_color.tif", "plat.pdf", "plat.tif"}, Directory.GetFiles(archive).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
            ' The colour page is made Group 4 and brought to 300 dpi; the original is kept as it was.
            Assert.Equal({"4 90x60 300", "4 60x40 300"}, _Pages(Path.Combine(archive, "deed.tif")))
            ' In deed.tif above, 90x60 is the 60 x 40 colour page scaled by 300/200; the original
            ' keeps that page LZW-compressed at 200 dpi beside its unchanged Group 4 page.
            Assert.Equal({"5 60x40 200", "4 60x40 300"}, _Pages(Path.Combine(archive, "deed_color.tif")))
            ' A 72-point page is one inch square, so rendering it at 300 dpi gives 300 x 300
            ' pixels, stored as Group 4.
            Assert.Equal({"4 300x300 300"}, _Pages(Path.Combine(archive, "plat.tif")))
            Assert.False(File.Exists(_ErrorFile("ER13DEED_ER13G2G")))

            ' The folder produced two packages numbered from 130501, so the option now holds
            ' 130503 and both numbers start with G2G-1305.
            Assert.Equal("130503", New OptionsDal(_db.ConnectionString).GetOptionValue(New OptionCriteria("next_G2G_package_number")))
            Using context As New DocuProDataAccess.DocuProDB(_db.ConnectionString)
                Dim packages = context.Set(Of EPackageEntity)().Where(Function(p) p.PackageNumber.StartsWith("G2G-1305")).ToList()
                ' Each package belongs to the G2G vendor and starts in the new status, and each
                ' records the name of the TIFF sent for it.
                Assert.All(packages, Sub(p) Assert.Equal({vendor.EVendorID, ERecordingDal.NewPackageStatusId}, {p.EVendorId, p.StatusId}))
                Assert.Equal({"deed.tif", "plat.tif"}, packages.Select(Function(p) p.G2GImageFileName).OrderBy(Function(n) n))
            End Using
        End Sub

        <Fact>
        Public Sub BadFoldersAreSkippedOrReportedAndARejectedPackageIsWrittenToTheErrorFile()
            ' The plat instrument is created with an empty name. Each of the six folders gets one
            ' Group 4 page: three malformed names, an unknown instrument, an unknown vendor and
            ' one well-formed folder.
            _Setup(130602, "ER13PLAT", "", "ER13CO")
            For Each folder In {"ER13PLAT", "ER13PLAT_ER13CO_X", "_ER13CO", "ER13NONE_ER13CO", "ER13PLAT_ER13NONE", "ER13PLAT_ER13CO"}
                _Page(_In(folder, "page.tif"), 300, False)
            Next

            ' Failures do not show in the return value, only in the files checked next.
            Assert.Equal("", _processor.ProcessG2GERecordingPackages(_args))

            ' Names with no underscore, with a third part, or with an empty instrument code are
            ' skipped: the page stays in place and no response folder is created.
            For Each skipped In {"ER13PLAT", "ER13PLAT_ER13CO_X", "_ER13CO"}
                Assert.True(File.Exists(_In(skipped, "page.tif")))
                Assert.False(Directory.Exists(Path.Combine(_args.ResponseFolder, skipped)))
            Next
            ' An unknown instrument leaves its page in place and writes one error line. The
            ' comparison drops blank lines and the first 11 characters of each line.
            Assert.True(File.Exists(_In("ER13NONE_ER13CO", "page.tif")))
            Assert.Equal({"Instrument (ER13NONE) does not exist or is not setup for eRecording."}, File.ReadAllLines(_ErrorFile("ER13NONE_ER13CO")).Where(Function(l) l <> "").Select(Function(l) l.Substring(11)))
            ' An unknown vendor code is reported the same way, in its own folder's error file.
            Assert.Equal({"eVendor (ER13NONE) does not exist."}, File.ReadAllLines(_ErrorFile("ER13PLAT_ER13NONE")).Where(Function(l) l <> "").Select(Function(l) l.Substring(11)))
            ' The plat instrument has no name, so the request has no document type and the service rejects it.
            Assert.True(File.Exists(Path.Combine(_args.ArchiveFolder, "ER13PLAT_ER13CO", "page.tif")))
            ' A service rejection is written as the file name, a colon and the service's reason,
            ' and by then the page has already been archived.
            Assert.Equal({"page.tif: The eRecording service auto-rejected this file for the following reason: PRIA_DOCUMENT 1 has no RecordableDocumentType."},
                File.ReadAllLines(_ErrorFile("ER13PLAT_ER13CO")).Select(Function(l) l.Substring(11)))
        End Sub
    End Class

    ''' <summary>
    ''' These tests use only the file system, take no database fixture and carry no Collection
    ''' attribute.
    ''' </summary>
    Public Class ERecordingFileTests
        Implements IDisposable

        Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "erecording_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _processor As New ERecordingProcessor(String.Empty)

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_folder, True)
        End Sub

        ''' <summary>
        ''' Writes a file whose content is its own relative path, so a copy can be traced back to
        ''' its source, and moves its last write time back by the given number of days.
        ''' </summary>
        Private Function _File(relativePath As String, Optional daysOld As Integer = 0) As String
            Dim file = Path.Combine(_folder, relativePath)
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, relativePath)
            IO.File.SetLastWriteTime(file, Now.AddDays(-daysOld))
            Return file
        End Function

        <Fact>
        Public Sub RecordedImagesAreCopiedToThePartnersResponseFolderWhenTheyExist()
            ' Only 0001.tif exists under the resource tree's images folder; the second image is
            ' listed but has no file.
            _File("resource/images/R1/0001.tif")
            Dim images = {New ImageInfo With {.RelativePath = "R1", .Filename = "0001.tif"}, New ImageInfo With {.RelativePath = "R1", .Filename = "0002.tif"}}.ToList()
            ' The source path is built from the resource root, "images", the relative path and the
            ' file name. The target is a subfolder named instrument code, underscore, vendor code.
            _processor.WriteG2GImagesToResponseFolder(images, Path.Combine(_folder, "resource"), Path.Combine(_folder, "out"), "DEED", "CTY")
            ' The listed image with no file is passed over without an error, so only the existing
            ' one is copied.
            Assert.Equal({"0001.tif"}, Directory.GetFiles(Path.Combine(_folder, "out", "DEED_CTY")).Select(AddressOf Path.GetFileName))
            Assert.Equal("resource/images/R1/0001.tif", File.ReadAllText(Path.Combine(_folder, "out", "DEED_CTY", "0001.tif")))
        End Sub

        <Fact>
        Public Sub FilesOlderThanTheDaysToKeepArePurgedFromBothTreesAndFoldersStay()
            ' With 5 days to keep, the files backdated 6 and 9 days are removed, from the archive
            ' tree and the response tree alike.
            Dim old = {_File("archive/A_B/old.tif", 6), _File("out/A_B/old.txt", 9)}
            ' A file backdated exactly 5 days is kept, even inside a nested folder, and so is a
            ' file 1 day old at the archive root.
            Dim kept = {_File("archive/A_B/deep/exact.tif", 5), _File("archive/recent.tif", 1)}
            _processor.CleanupG2GERecordingArchiveFiles(5, Path.Combine(_folder, "archive"), Path.Combine(_folder, "out"))
            Assert.All(old, Sub(f) Assert.False(File.Exists(f)))
            Assert.All(kept, Sub(f) Assert.True(File.Exists(f)))
            ' Only files are purged; the response subfolder stays even after its one file is gone.
            Assert.True(Directory.Exists(Path.Combine(_folder, "out", "A_B")))
        End Sub
    End Class
End Namespace
