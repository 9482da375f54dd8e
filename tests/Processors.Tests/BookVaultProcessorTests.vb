Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Events
Imports DocuProDataAccess.DAL
Imports Ionic.Zip

Namespace Processors.Tests
    ''' <summary>
    ''' xUnit runs the classes of the "Database" collection one at a time on one shared
    ''' DatabaseFixture, so rows from other tests are present here. Each test gets a new instance of
    ''' this class, and so a fresh pair of temp folders.
    ''' </summary>
    <Collection("Database")>
    Public Class BookVaultProcessorTests
        Implements IDisposable

        Private ReadOnly _processor As BookVaultProcessor
        Private ReadOnly _dal As BookVaultDal
        ''' <summary>
        ''' The constructor stores this folder as the resource_path option. Images go under
        ''' Images\BV beneath it, and the export and delete calls below find them there.
        ''' </summary>
        Private ReadOnly _resources As String = Path.Combine(Path.GetTempPath(), "bv_" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _export As String = Path.Combine(Path.GetTempPath(), "bv_out_" & Guid.NewGuid().ToString("N"))

        ''' <summary>
        ''' The option may already exist from an earlier test on the shared database, so it is
        ''' updated if present and added otherwise.
        ''' </summary>
        Public Sub New(db As DatabaseFixture)
            _processor = New BookVaultProcessor(db.ConnectionString)
            _dal = New BookVaultDal(db.ConnectionString)
            Dim options As New OptionsDal(db.ConnectionString)
            Dim resourcePath As New OptionCriteria("resource_path") With {.OptionValue = _resources}
            If options.DoesOptionExist(resourcePath) Then options.SetOption(resourcePath) Else options.AddOption(resourcePath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each folder In {_resources, _export}
                If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Next
        End Sub

        Private Function _Entry(name As String, Optional parent As BookVaultEntity = Nothing, Optional removed As Boolean = False, Optional restricted As Boolean = False) As BookVaultEntity
            ' SaveVault writes the new BookVaultID back onto the entity, and children and images
            ' then reference it. A root entry gets a null ParentID through the ?. operator.
            Dim entry As New BookVaultEntity With {.Name = name, .ParentID = parent?.BookVaultID, .Removed = removed, .Restricted = restricted}
            _processor.SaveVault(entry)
            Return entry
        End Function

        ''' <summary>An image row of the entry and, unless missing, its file under Images\BV.</summary>
        Private Function _Image(entry As BookVaultEntity, fileName As String, Optional content As Byte() = Nothing) As BookVaultImageEntity
            Dim image As New BookVaultImageEntity With {.BookVaultID = entry.BookVaultID, .RelativePath = "BV", .FileName = fileName}
            _processor.SaveImage(image)
            ' Without content the row has no file, which lets the export test show that a missing
            ' file is skipped.
            If content IsNot Nothing Then
                Directory.CreateDirectory(Path.Combine(_resources, "Images", "BV"))
                File.WriteAllBytes(_ImageFile(fileName), content)
            End If
            Return image
        End Function

        Private Function _ImageFile(fileName As String) As String
            Return Path.Combine(_resources, "Images", "BV", fileName)
        End Function

        <Fact>
        Public Sub WholeVaultIsExportedIntoAZipAndTheTablesCountedAndEmptied()
            ' Truncating first makes the closing counts of 7 entries and 5 images independent of
            ' rows that other tests left behind.
            _processor.TruncateTables()
            Dim vault = _Entry("Vault 1")
            Dim volume = _Entry("Vol A", vault)
            _Image(_Entry("Page 1", volume), "p1.tif", {1})
            _Image(_Entry("Page 2", volume), "gone.tif")
            _Image(_Entry("Loose", vault), "l.tif", {2})
            _Image(_Entry("Old", vault, removed:=True), "o.tif", {3})
            _Image(_Entry("Secret", vault, restricted:=True), "s.tif", {4})
            Dim args As New ExportBookVaultArgs With {.ExportPath = _export, .CreateZip = True}
            ' The event aggregator is shared by the whole process, so the counting handler is
            ' removed in Finally even if the export throws.
            Dim ticks = 0
            Dim tick As Action(Of Integer) = Sub(value) ticks += 1
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of BookVaultExportProgressChanged)().Subscribe(tick)
            Try
                ' Page 1, Page 2 and Loose are counted, while the removed and restricted entries
                ' are not. Page 2 is counted although its file is absent, so three progress events
                ' arrive but only two files reach the zip.
                Assert.Equal(3, _processor.GetExportMax(args))
                _processor.ExportBookVault(args)
            Finally
                DocuProCommonModule.DocuProEventAggregator.GetEvent(Of BookVaultExportProgressChanged)().Unsubscribe(tick)
            End Try

            Assert.Equal(3, ticks)
            Dim zipPath = Path.Combine(_export, "book_vault", $"BookVaultExport_{Now:yyyyMMdd}.zip")
            ' The export leaves args.ExportPath pointing at its book_vault subfolder, which holds
            ' nothing but the zip.
            Assert.Equal({zipPath}, Directory.GetFileSystemEntries(args.ExportPath))
            Using zip = ZipFile.Read(zipPath)
                Dim files = zip.Entries.Where(Function(e) Not e.IsDirectory).ToDictionary(Function(e) e.FileName, Function(e) e)
                ' Zip paths mirror the entry tree by name, and each file is named after its entry
                ' with the image's extension. The keys are sorted because the order of entries
                ' inside the zip is not checked.
                Assert.Equal({"book_vault/Vault 1/Loose.tif", "book_vault/Vault 1/Vol A/Page 1.tif"}, files.Keys.OrderBy(Function(k) k))
                Using content As New MemoryStream()
                    files("book_vault/Vault 1/Loose.tif").Extract(content)
                    Assert.Equal({CByte(2)}, content.ToArray())
                End Using
            End Using

            ' Exporting deletes no rows: every entry and image remains until TruncateTables runs.
            Assert.Equal(7, _processor.GetVaultCount())
            Assert.Equal(5, _processor.GetImagesCount())
            _processor.TruncateTables()
            Assert.Equal(0, _processor.GetVaultCount())
            Assert.Equal(0, _processor.GetImagesCount())
        End Sub

        <Fact>
        Public Sub OneEntryIsNestedUnderItsAncestorsWithItsOwnImage()
            Dim shelf = _Entry("Shelf 110")
            Dim book = _Entry("Book: 7", _Entry("Row", shelf))
            _Image(book, "book.pdf", {7})
            Dim args As New ExportBookVaultArgs With {.ExportPath = _export, .BookVaultId = book.BookVaultID}

            ' Only the chosen entry's own image is counted, not those of its ancestors.
            Assert.Equal(1, _processor.GetExportMax(args))
            _processor.ExportBookVault(args)
            ' The colon in "Book: 7" becomes an underscore, each ancestor becomes a folder, and
            ' the entry gets a folder of its own. Without CreateZip the files stay loose.
            Assert.Equal({CByte(7)}, File.ReadAllBytes(Path.Combine(_export, "book_vault", "Shelf 110", "Row", "Book_ 7", "Book_ 7.pdf")))
        End Sub

        <Fact>
        Public Sub VaultTreeIsMaintained()
            Dim parent = _Entry("Tree 110")
            Dim entry = _Entry("Leaf", parent)
            Assert.True(entry.BookVaultID > 0)
            Assert.Equal(parent.BookVaultID, _processor.GetParentId(entry.BookVaultID))
            Assert.True(_processor.HasActiveChildren(parent.BookVaultID))

            entry.Name = "Leaf A"
            _processor.SaveVault(entry)
            ' The middle argument is an id to ignore. 0 ignores none, so the renamed leaf is
            ' found; passing its own id excludes it; and Nothing searches the root level, which
            ' has no such name.
            Assert.True(_processor.IsNameUsed(parent.BookVaultID, 0, "Leaf A"))
            Assert.False(_processor.IsNameUsed(parent.BookVaultID, entry.BookVaultID, "Leaf A"))
            Assert.False(_processor.IsNameUsed(Nothing, 0, "Leaf A"))

            _processor.UpdateBookVaultItemName(entry.BookVaultID, "Leaf B")
            _processor.UpdateRestrictedFlag(entry.BookVaultID, True)
            _processor.UpdateRemovedFlag(entry.BookVaultID, True)
            Dim saved = _dal.GetBookVaultEntity(entry.BookVaultID)
            Assert.Equal({"Leaf B", "True", "True"}, {saved.Name, saved.Restricted.ToString(), saved.Removed.ToString()})
            Assert.False(_processor.HasActiveChildren(parent.BookVaultID))
        End Sub

        <Fact>
        Public Sub VaultImagesAreSavedAndDeletedWithTheirFiles()
            Dim parent = _Entry("Images 110")
            Dim first = _Image(_Entry("First", parent), "f.tif", {1})
            Dim second = _Image(_Entry("Second", parent), "s.tif", {2})
            Dim other = _Image(_Entry("Other"), "o.tif", {3})
            Assert.True(first.BookVaultImagesID > 0)

            ' The rename updates the existing row rather than adding one, as Single shows.
            ' Restoring f.tif lets DeleteImage remove the file that _Image wrote.
            first.FileName = "s.tif"
            _processor.SaveImage(first)
            Assert.Equal("s.tif", _dal.GetImagesByBookVault(first.BookVaultID).Single().FileName)
            first.FileName = "f.tif"
            _processor.SaveImage(first)

            _processor.DeleteImage(first, _resources)
            Assert.Empty(_dal.GetImagesByBookVault(first.BookVaultID))
            Assert.False(File.Exists(_ImageFile("f.tif")))

            ' The images of all the parent's children are removed, rows and files both, while the
            ' root-level entry outside that parent keeps its row and file.
            _processor.DeleteListingImages(New BookVaultCriteria With {.ParentIdFilter = parent.BookVaultID}, _resources)
            Assert.Empty(_dal.GetImagesByBookVault(second.BookVaultID))
            Assert.False(File.Exists(_ImageFile("s.tif")))
            Assert.Single(_dal.GetImagesByBookVault(other.BookVaultID))
            Assert.True(File.Exists(_ImageFile("o.tif")))
        End Sub
    End Class
End Namespace
