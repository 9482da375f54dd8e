Imports System.IO
Imports System.Xml.Serialization
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Events
Imports DocuProCommon.iDocSync
Imports DocuProDataAccess.DAL
Imports Ionic.Zip

Namespace Processors.Tests
    ''' <summary>
    ''' Uses the shared database collection. xUnit makes a new instance per test, so the temp
    ''' folders below differ for every test.
    ''' </summary>
    <Collection("Database")>
    Public Class HistoricalIndexProcessorTests
        Implements IDisposable

        Private Const RelativePath As String = "HI\1890\Deeds"
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As HistoricalIndexProcessor
        Private ReadOnly _dal As HistoricalIndexDal
        ''' <summary>
        ''' Random folder names keep repeated runs from sharing image files; Dispose deletes both
        ''' folders recursively.
        ''' </summary>
        Private ReadOnly _resources As String = Path.Combine(Path.GetTempPath(), "hi_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _export As String = Path.Combine(Path.GetTempPath(), "hi_out_" & Guid.NewGuid().ToString("N"))

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New HistoricalIndexProcessor(db.ConnectionString)
            _dal = New HistoricalIndexDal(db.ConnectionString)
            Dim options As New OptionsDal(db.ConnectionString)
            ' The export finds image files through the "resource_path" option, since it takes no
            ' resource folder argument. Each instance points the option at its own folder,
            ' updating the row if it exists and adding it otherwise.
            Dim resourcePath As New OptionCriteria("resource_path") With {.OptionValue = _resources}
            If options.DoesOptionExist(resourcePath) Then options.SetOption(resourcePath) Else options.AddOption(resourcePath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each folder In {_resources, _export}
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Next
        End Sub

        ''' <summary>
        ''' Returns the listing with the key SaveListing assigned. A ParentId of Nothing makes it
        ''' top-level, and a Restricted of Nothing leaves the flag unset.
        ''' </summary>
        Private Function _Listing(name As String, Optional parentId As Integer? = Nothing, Optional restricted As Boolean? = Nothing) As HistoricalIndexListingEntity
            Dim listing As New HistoricalIndexListingEntity With {.Name = name, .ParentId = parentId, .Restricted = restricted}
            _processor.SaveListing(listing)
            Return listing
        End Function

        ''' <summary>An image row of the listing and, unless missing, its file holding the given bytes.</summary>
        Private Function _Image(listing As HistoricalIndexListingEntity, page As Integer, fileName As String, Optional content As Byte() = Nothing) As HistoricalIndexImageEntity
            ' Image files live at resources\Images\<RelativePath>\<FileName>, the same path
            ' _ImageFile builds for later reads.
            Dim image As New HistoricalIndexImageEntity With {.HistoricalIndexListingId = listing.HistoricalIndexListingId, .PageNumber = page, .RelativePath = RelativePath, .FileName = fileName}
            _processor.SaveImage(image)
            ' With no content, only the row exists, which gives an image whose file is missing.
            If content IsNot Nothing Then
                Directory.CreateDirectory(Path.Combine(_resources, "Images", RelativePath))
                File.WriteAllBytes(_ImageFile(fileName), content)
            End If
            Return image
        End Function

        Private Function _ImageFile(fileName As String) As String
            Return Path.Combine(_resources, "Images", RelativePath, fileName)
        End Function

        <Fact>
        Public Sub IndexMetadataIsExportedAsXml()
            Dim top = _Listing("Xml top")
            Dim child = _Listing("Xml child", top.HistoricalIndexListingId, False)
            _Image(child, 3, "xml-3.tif")
            Directory.CreateDirectory(_export)

            ' ExportHistoricalIndexInformation writes historic.xml for listings and
            ' historic_images.xml for images into the folder. It returns their counts and any
            ' errors.
            Dim results = _processor.ExportHistoricalIndexInformation(_export)

            Assert.Empty(results.Errors)
            Using reader = File.OpenRead(Path.Combine(_export, "historic.xml"))
                ' The XML carries values as text. The top listing's unset Restricted is written
                ' "false", and a top-level ParentId reads back as 0.
                Dim listings = CType(New XmlSerializer(GetType(HistoricalIndexListings)).Deserialize(reader), HistoricalIndexListings).Listings
                Assert.Equal(results.ExportedDocumentCount, listings.Count)
                Assert.Contains(listings, Function(l) l.Name = "Xml top" AndAlso l.IsRestricted = "false" AndAlso l.ParentId = 0 AndAlso l.HistoricalIndexListingId = CStr(top.HistoricalIndexListingId))
                Assert.Contains(listings, Function(l) l.Name = "Xml child" AndAlso l.ParentId = top.HistoricalIndexListingId)
            End Using
            Using reader = File.OpenRead(Path.Combine(_export, "historic_images.xml"))
                Dim images = CType(New XmlSerializer(GetType(HistoricalIndexImages)).Deserialize(reader), HistoricalIndexImages).Images
                Assert.Equal(results.ExportedImageCount, images.Count)
                Assert.Contains(images, Function(i) i.HistoricalIndexListingId = CStr(child.HistoricalIndexListingId) AndAlso i.FileName = "xml-3.tif" AndAlso i.RelativePath = RelativePath AndAlso i.PageNumber = "3")
            End Using
        End Sub

        <Fact>
        Public Sub XmlExportHasRestrictedListingsAndNoImagesOfRemovedOnes()
            Dim secret = _Listing("Xml secret", restricted:=True)
            Dim removed = _Listing("Xml removed")
            _Image(secret, 1, "secret-1.tif")
            _Image(removed, 1, "removed-1.tif")
            ' UpdateRemovedFlag hides the listing: the XML export drops it and its images. A
            ' restricted listing and its images are still exported, marked "true".
            _processor.UpdateRemovedFlag(removed.HistoricalIndexListingId, True)
            Directory.CreateDirectory(_export)

            Assert.Empty(_processor.ExportHistoricalIndexInformation(_export).Errors)
            Using reader = File.OpenRead(Path.Combine(_export, "historic.xml"))
                Dim listings = CType(New XmlSerializer(GetType(HistoricalIndexListings)).Deserialize(reader), HistoricalIndexListings).Listings
                Assert.Contains(listings, Function(l) l.HistoricalIndexListingId = CStr(secret.HistoricalIndexListingId) AndAlso l.IsRestricted = "true")
                Assert.DoesNotContain(listings, Function(l) l.HistoricalIndexListingId = CStr(removed.HistoricalIndexListingId))
            End Using
            Using reader = File.OpenRead(Path.Combine(_export, "historic_images.xml"))
                Dim images = CType(New XmlSerializer(GetType(HistoricalIndexImages)).Deserialize(reader), HistoricalIndexImages).Images
                Assert.Contains(images, Function(i) i.FileName = "secret-1.tif")
                Assert.DoesNotContain(images, Function(i) i.FileName = "removed-1.tif")
            End Using
        End Sub

        <Fact>
        Public Sub TopLevelListingsAreExportedIntoAZipAndTheTablesCountedAndEmptied()
            ' Both tables are emptied first, so the counts below cover only the rows made in this
            ' test.
            _processor.TruncateTables()
            Dim deeds = _Listing("Deeds")
            Dim book = _Listing("Book 1", deeds.HistoricalIndexListingId)
            Dim plats = _Listing("Plats")
            Dim secret = _Listing("Secret", restricted:=True)
            ' Book 1 has one page with a file and one without, Plats has page 7, and the
            ' restricted Secret listing has one page.
            _Image(book, 1, "b1.tif", {1, 2})
            _Image(book, 2, "gone.tif")
            _Image(plats, 7, "p7.tif", {3})
            _Image(secret, 1, "s1.tif", {4})
            Dim args As New ExportHistoricalIndexArgs With {.ExportPath = _export, .CreateZip = True}

            ' GetExportMax gives the progress maximum for these arguments, 3 here.
            Assert.Equal(3, _processor.GetExportMax(args))
            ' ExportHistoricalIndex rewrites args.ExportPath to its Historical_Index subfolder.
            ' With CreateZip, only the zip named with today's yyyyMMdd date remains there.
            _processor.ExportHistoricalIndex(args)

            Dim root = Path.Combine(_export, "Historical_Index")
            Assert.Equal(root, args.ExportPath)
            Dim zipPath = Path.Combine(root, $"HistoricalIndexExport_{Now:yyyyMMdd}.zip")
            Assert.Equal({zipPath}, Directory.GetFileSystemEntries(root))
            Using zip = ZipFile.Read(zipPath)
                Dim files = zip.Entries.Where(Function(e) Not e.IsDirectory).ToDictionary(Function(e) e.FileName, Function(e) e)
                ' Entries mirror the listing tree, and each file is named 1890-<listing>-<page in
                ' four digits>.tif, so Plats page 7 becomes 0007. The page without a file and the
                ' restricted listing have no entry.
                Assert.Equal({"Historical_Index/Deeds/Book 1/1890-Book 1-0001.tif", "Historical_Index/Plats/1890-Plats-0007.tif"}, files.Keys.OrderBy(Function(k) k))
                Using content As New MemoryStream()
                    files("Historical_Index/Deeds/Book 1/1890-Book 1-0001.tif").Extract(content)
                    Assert.Equal({CByte(1), CByte(2)}, content.ToArray())
                End Using
            End Using

            ' Exporting leaves all four rows of each table in place; TruncateTables then empties
            ' both.
            Assert.Equal(4, _processor.GetListingsCount())
            Assert.Equal(4, _processor.GetImagesCount())
            _processor.TruncateTables()
            Assert.Equal(0, _processor.GetListingsCount())
            Assert.Equal(0, _processor.GetImagesCount())
        End Sub

        <Fact>
        Public Sub OneListingIsNestedUnderItsAncestorsAndAnExportReplacesTheLastOne()
            ' This builds a three-level chain holding one file. It also adds a listing whose
            ' ParentId 110001 names no saved row.
            Dim county = _Listing("County 110")
            Dim town = _Listing("Town", county.HistoricalIndexListingId)
            Dim book = _Listing("Book 9", town.HistoricalIndexListingId)
            _Image(book, 1, "n1.tif", {5})
            Dim orphan = _Listing("Orphan: 1/2", 110001)
            ' Counts progress events. The aggregator is shared, so the handler is removed in
            ' Finally to keep it out of later tests.
            Dim ticks = 0
            Dim tick As Action(Of Integer) = Sub(value) ticks += 1
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of HistoricalIndexExportProgressChanged)().Subscribe(tick)
            Try
                ' HistoricalIndexId limits the export to one listing, whose folder is nested under
                ' its ancestors' names. Without CreateZip the file stays loose.
                Dim args As New ExportHistoricalIndexArgs With {.ExportPath = _export, .HistoricalIndexId = book.HistoricalIndexListingId}
                Assert.Equal(1, _processor.GetExportMax(args))
                _processor.ExportHistoricalIndex(args)
                Assert.Equal({CByte(5)}, File.ReadAllBytes(Path.Combine(_export, "Historical_Index", "County 110", "Town", "Book 9", "1890-Book 9-0001.tif")))
                ' The first export finds nothing earlier to delete, so no progress event fires.
                Assert.Equal(0, ticks)

                ' The next export first deletes the earlier one, one progress step per file; a listing whose parent
                ' row is missing is exported at the top, its name with invalid characters replaced.
                _processor.ExportHistoricalIndex(New ExportHistoricalIndexArgs With {.ExportPath = _export, .HistoricalIndexId = orphan.HistoricalIndexListingId})
                ' Deleting the one earlier file gives one tick. The Historical_Index folder then
                ' holds only the orphan's folder.
                Assert.Equal(1, ticks)
                Assert.Equal({Path.Combine(_export, "Historical_Index", "Orphan_ 1_2")}, Directory.GetFileSystemEntries(Path.Combine(_export, "Historical_Index")))
            Finally
                DocuProCommonModule.DocuProEventAggregator.GetEvent(Of HistoricalIndexExportProgressChanged)().Unsubscribe(tick)
            End Try
        End Sub

        <Fact>
        Public Sub ListingTreeIsMaintained()
            Dim parent = _Listing("Tree 110")
            Dim listing = _Listing("Leaf", parent.HistoricalIndexListingId)
            Assert.True(listing.HistoricalIndexListingId > 0)
            ' GetParentId returns the parent's key, and Nothing for a top-level listing.
            Assert.Equal(parent.HistoricalIndexListingId, _processor.GetParentId(listing.HistoricalIndexListingId))
            Assert.Null(_processor.GetParentId(parent.HistoricalIndexListingId))

            listing.Name = "Leaf A"
            _processor.SaveListing(listing)
            ' IsNameUsed(parent, excludedId, name) checks the names under that parent. With 0 no
            ' row is excluded; the listing's own key excludes itself, so keeping its current name
            ' is allowed. With Nothing it checks top-level names.
            Assert.True(_processor.IsNameUsed(parent.HistoricalIndexListingId, 0, "Leaf A"))
            Assert.False(_processor.IsNameUsed(parent.HistoricalIndexListingId, listing.HistoricalIndexListingId, "Leaf A"))
            Assert.False(_processor.IsNameUsed(Nothing, 0, "Leaf A"))
            Assert.True(_processor.IsNameUsed(Nothing, 0, "Tree 110"))

            ' These three updates write the name, the restricted flag and LastModified straight to
            ' the row, which is read back through the DAL.
            _processor.UpdateHistoricalIndexItemName(listing.HistoricalIndexListingId, "Leaf B")
            _processor.UpdateRestrictedFlag(listing.HistoricalIndexListingId, True)
            _processor.UpdateHistoricalIndexLastModified(listing.HistoricalIndexListingId)
            Dim saved = _dal.GetListingEntity(listing.HistoricalIndexListingId)
            Assert.Equal("Leaf B", saved.Name)
            Assert.True(saved.Restricted)
            Assert.True(Math.Abs((saved.LastModified.Value - Now).TotalMinutes) < 1)
            ' IncludeRestricted is needed, because the listing was just flagged restricted.
            Dim children = New HistoricalIndexCriteria With {.ParentIdFilter = parent.HistoricalIndexListingId, .IncludeRestricted = True}
            Assert.Single(_dal.GetHistoricalIndexEntities(children))

            ' A removed listing drops out of the child query and frees its name for siblings.
            _processor.UpdateRemovedFlag(listing.HistoricalIndexListingId, True)
            Assert.Empty(_dal.GetHistoricalIndexEntities(children))
            Assert.False(_processor.IsNameUsed(parent.HistoricalIndexListingId, 0, "Leaf B"))
        End Sub

        <Fact>
        Public Sub ListingImagesAreSavedDeletedWithTheirFilesAndRenamedInTwoPasses()
            Dim listing = _Listing("Images 110")
            Dim id = listing.HistoricalIndexListingId
            ' Pages 1 and 2 hold each other's final names, so a direct rename would collide.
            Dim page1 = _Image(listing, 1, $"{id}-0002.tif", {1})
            Dim page2 = _Image(listing, 2, $"{id}-0001.tif", {2})
            Assert.True(page1.HistoricalIndexImageId > 0)

            ' FixFileNames renames each file and row to <listing id>-<page in four digits>.tif.
            ' The bytes show each file kept its own page's content through the swap.
            _processor.FixFileNames(id, _resources)
            Assert.Equal({$"{id}-0001.tif", $"{id}-0002.tif"}, _dal.GetImagesByParent(id).Select(Function(i) i.FileName))
            Assert.Equal({CByte(1)}, File.ReadAllBytes(_ImageFile($"{id}-0001.tif")))
            Assert.Equal({CByte(2)}, File.ReadAllBytes(_ImageFile($"{id}-0002.tif")))

            ' GetImagesByParent orders by page number, so index 1 is page 2.
            page2 = _dal.GetImagesByParent(id)(1)
            page2.PageNumber = 5
            ' SaveImage on a row with a key updates it, moving page 2 to page 5.
            _processor.SaveImage(page2)
            Assert.Equal({1, 5}, _dal.GetImagesByParent(id).Select(Function(i) i.PageNumber))
            ' DeleteImage removes the row and its file under the given resource folder.
            _processor.DeleteImage(page2, _resources)
            Assert.Equal({page1.HistoricalIndexImageId}, _dal.GetImagesByParent(id).Select(Function(i) i.HistoricalIndexImageId))
            Assert.False(File.Exists(_ImageFile($"{id}-0002.tif")))

            ' DeleteListingImages removes every image row and file of the listing, and the listing
            ' carries a LastModified stamp afterwards.
            _processor.DeleteListingImages(id, _resources)
            Assert.Empty(_dal.GetImagesByParent(id))
            Assert.False(File.Exists(_ImageFile($"{id}-0001.tif")))
            Assert.NotNull(_dal.GetListingEntity(id).LastModified)
        End Sub
    End Class
End Namespace
