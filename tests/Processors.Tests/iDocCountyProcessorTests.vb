Imports System.IO
Imports DocuProCommon.Entities.iDocCounty
Imports DocuProCommon.iDocSync
Imports DocuProDataAccess

Namespace Processors.Tests
    ''' <summary>
    ''' The class shares the "Database" fixture. Local ids from 150001 up and numbers and names
    ''' beginning IDC keep its rows apart from other tests.
    ''' </summary>
    <Collection("Database")>
    Public Class iDocCountyProcessorTests
        Private ReadOnly _db As DatabaseFixture
        Private ReadOnly _processor As iDocCountyProcessor

        Public Sub New(db As DatabaseFixture)
            _db = db
            _processor = New iDocCountyProcessor(db.ConnectionString)
        End Sub

        <Fact>
        Public Sub CountyRecordsAreFoundByLocalIdFirstThenByTheirNames()
            Dim doc As New DocumentEntity With {.DocumentProDocumentId = 150001, .DocumentNumber = "IDC-1", .DepartmentName = "Recorder"}
            _processor.InsertDocument(doc)
            ' GetDocument matches the local DocumentPro id first, so a wrong number and department
            ' still find the row.
            Assert.Equal(doc.DocumentId, _processor.GetDocument(150001, "other", "other").DocumentId)
            ' With an unknown id, the lookup falls back to document number plus department, and a
            ' different department finds nothing.
            Assert.Equal(doc.DocumentId, _processor.GetDocument(150999, "IDC-1", "Recorder").DocumentId)
            Assert.Null(_processor.GetDocument(150999, "IDC-1", "Vitals"))
            ' GetDocumentId takes the same keys in the order number, department, id, and returns 0
            ' rather than Nothing when no row matches.
            Assert.Equal(doc.DocumentId, _processor.GetDocumentId("other", "other", 150001))
            Assert.Equal(doc.DocumentId, _processor.GetDocumentId("IDC-1", "Recorder", 150999))
            Assert.Equal(0, _processor.GetDocumentId("IDC-2", "Recorder", 150999))

            Dim image As New ImageEntity With {.DocumentId = doc.DocumentId, .RelativePath = "b1", .Filename = "p1.tif", .PageNumber = 1}
            _processor.InsertImage(image)
            ' Images are found by document, relative path, file name and page together, so the
            ' same file at page 2 is not found.
            Assert.Equal(image.ImageId, _processor.GetImage(doc.DocumentId, "b1", "p1.tif", 1).ImageId)
            Assert.Null(_processor.GetImage(doc.DocumentId, "b1", "p1.tif", 2))
            image.PageNumber = 2
            ' The update alters the stored row instead of adding one, as Single below shows.
            _processor.UpdateImage(image)
            Assert.Equal(2, _processor.GetDocumentImages(doc.DocumentId).Single().PageNumber.Value)

            ' Listings: a top listing (no parent) and one of the same name under it.
            Dim top As New HistoricalIndexEntity With {.DocumentProListingId = 150002, .Name = "IDC Plats"}
            ' The insert sets HistoricalIndexId on the entity, and the child then uses it as its
            ' parent.
            _processor.InsertHistoricalIndexListing(top)
            Dim child As New HistoricalIndexEntity With {.DocumentProListingId = 150003, .Name = "IDC Plats", .ParentId = top.HistoricalIndexId}
            _processor.InsertHistoricalIndexListing(child)
            ' Listing lookup also tries the local id first, ignoring parent and name.
            Assert.Equal(child.HistoricalIndexId, _processor.GetHistoricalIndexListing(150003, Nothing, "x").HistoricalIndexId)
            ' Worked: with an unknown id, the name "IDC Plats" with parent Nothing matches the top
            ' listing, and the same name with the top as parent matches the child.
            Assert.Equal(top.HistoricalIndexId, _processor.GetHistoricalIndexListing(150998, Nothing, "IDC Plats").HistoricalIndexId)
            Assert.Equal(child.HistoricalIndexId, _processor.GetHistoricalIndexListing(150998, top.HistoricalIndexId, "IDC Plats").HistoricalIndexId)
            Assert.Equal(top.HistoricalIndexId, _processor.GetHistoricalIndexListingId(150002, 7, "x"))
            Assert.Equal(child.HistoricalIndexId, _processor.GetHistoricalIndexListingId(150998, top.HistoricalIndexId, "IDC Plats"))
            ' No listing named "IDC Plats" sits under the child, so the id lookup gives 0.
            Assert.Equal(0, _processor.GetHistoricalIndexListingId(150998, child.HistoricalIndexId, "IDC Plats"))

            Dim hiImage As New HistoricalIndexImageEntity With {.HistoricalIndexId = child.HistoricalIndexId, .RelativePath = "hi", .Filename = "h1.tif", .PageNumber = 1}
            _processor.InsertHistoricalIndexImage(hiImage)
            hiImage.RelativePath = "hi2"
            ' Updating the relative path changes the lookup key, so the new path finds the image
            ' and the old one no longer does.
            _processor.UpdateHistoricalIndexImage(hiImage)
            Assert.Equal(hiImage.HistoricalIndexImageId, _processor.GetHistoricalIndexImage(child.HistoricalIndexId, "hi2", "h1.tif").HistoricalIndexImageId)
            Assert.Null(_processor.GetHistoricalIndexImage(child.HistoricalIndexId, "hi", "h1.tif"))
        End Sub

        <Fact>
        Public Sub UpdatesRemoveStoredImagesWithoutAnIncomingMatchAndTheirFiles()
            Dim folder = Path.Combine(Path.GetTempPath(), "idoc_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(folder, "b12"))
            Try
                Dim doc As New DocumentEntity With {.DocumentProDocumentId = 150010, .DocumentNumber = "IDC-10", .DepartmentName = "Recorder"}
                _processor.InsertDocument(doc)
                ' Each page number is the digit at name(1). P4 is stored with a capital P, and p5
                ' is stored with no page number.
                For Each name In {"p1.tif", "p2.tif", "p3.tif", "P4.tif"}
                    File.WriteAllText(Path.Combine(folder, "b12", name), name)
                    _processor.InsertImage(New ImageEntity With {.DocumentId = doc.DocumentId, .RelativePath = "b12", .Filename = name, .PageNumber = CInt(name(1).ToString())})
                Next
                File.WriteAllText(Path.Combine(folder, "b12", "p5.tif"), "p5.tif")
                _processor.InsertImage(New ImageEntity With {.DocumentId = doc.DocumentId, .RelativePath = "b12", .Filename = "p5.tif"})
                ' p2 comes with another page, p3 does not come, P4 comes as p4 (names match case-sensitively), p5 has
                ' no stored page.
                doc.DocumentNumber = "IDC-10A"
                ' Worked: p1 matches by name and page and stays. p2 arrives with page 5 instead of
                ' 2, and p3 is absent. P4 arrives as p4, which fails because names compare
                ' case-sensitively. p5 has no stored page to match page 5. So four rows are
                ' removed, along with their files under the folder.
                Dim response = _processor.UpdateDocument(doc, New List(Of DocumentImage) From {
                    New DocumentImage With {.Filename = "p1.tif", .Page = 1}, New DocumentImage With {.Filename = "p2.tif", .Page = 5},
                    New DocumentImage With {.Filename = "p4.tif", .Page = 4}, New DocumentImage With {.Filename = "p5.tif", .Page = 5}}, folder)

                Assert.Equal(4, response.ImagesRemoved)
                Assert.Null(response.ErrorMessage)
                Assert.Equal({"p1.tif"}, _processor.GetDocumentImages(doc.DocumentId).Select(Function(i) i.Filename))
                Assert.Equal({"p1.tif"}, Directory.GetFiles(Path.Combine(folder, "b12")).Select(Function(f) Path.GetFileName(f)))
                ' The new document number is saved too, and id 0 forces the lookup by number and
                ' department.
                Assert.Equal(doc.DocumentId, _processor.GetDocumentId("IDC-10A", "Recorder", 0))

                Dim listing As New HistoricalIndexEntity With {.DocumentProListingId = 150011, .Name = "IDC Maps"}
                _processor.InsertHistoricalIndexListing(listing)
                For Each name In {"h1.tif", "h2.tif"}
                    File.WriteAllText(Path.Combine(folder, "b12", name), name)
                    _processor.InsertHistoricalIndexImage(New HistoricalIndexImageEntity With {.HistoricalIndexId = listing.HistoricalIndexId, .RelativePath = "b12", .Filename = name, .PageNumber = 1})
                Next
                listing.Name = "IDC Maps 2"
                ' h1 has no incoming match, so its row and file go while h2 stays. The new listing
                ' name is saved and found below by name, with id 0 and no parent.
                response = _processor.UpdateHistoricalListing(listing, New List(Of HistoricalIndexImage) From {New HistoricalIndexImage With {.Filename = "h2.tif", .Page = 1}}, folder)
                Assert.Equal(1, response.ImagesRemoved)
                Assert.False(File.Exists(Path.Combine(folder, "b12", "h1.tif")))
                Assert.True(File.Exists(Path.Combine(folder, "b12", "h2.tif")))
                Assert.Equal(listing.HistoricalIndexId, _processor.GetHistoricalIndexListingId(0, Nothing, "IDC Maps 2"))
                Assert.Null(_processor.GetHistoricalIndexImage(listing.HistoricalIndexId, "b12", "h1.tif"))
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        <Fact>
        Public Sub RemovalsAlertsAndOptions()
            Dim doc As New DocumentEntity With {.DocumentProDocumentId = 150020, .DocumentNumber = "IDC-20", .DepartmentName = "Recorder"}
            _processor.InsertDocument(doc)
            Dim images = {New ImageEntity With {.DocumentId = doc.DocumentId, .Filename = "a.tif", .PageNumber = 1},
                New ImageEntity With {.DocumentId = doc.DocumentId, .Filename = "b.tif", .PageNumber = 2}}
            For Each image In images
                _processor.InsertImage(image)
            Next

            ' With Nothing as the cutoff, no documents come back. A cutoff an hour ago includes
            ' the new document, and one an hour ahead excludes it.
            Assert.Empty(_processor.GetDocumentsForDocumentAlerts(Nothing))
            Assert.Contains(_processor.GetDocumentsForDocumentAlerts(Date.Now.AddHours(-1)), Function(d) d.DocumentId = doc.DocumentId)
            Assert.DoesNotContain(_processor.GetDocumentsForDocumentAlerts(Date.Now.AddHours(1)), Function(d) d.DocumentId = doc.DocumentId)

            ' Removing one image record leaves the document's other image in place.
            _processor.RemoveImageRecord(images(0).ImageId)
            Assert.Equal({"b.tif"}, _processor.GetDocumentImages(doc.DocumentId).Select(Function(i) i.Filename))
            ' An empty string means the removal worked, and the document and its remaining image
            ' are gone afterwards.
            Assert.Equal("", _processor.RemoveDocumentAndRelatedRecords(doc.DocumentId))
            Assert.Null(_processor.GetDocument(150020, "IDC-20", "Recorder"))
            Assert.Empty(_processor.GetDocumentImages(doc.DocumentId))

            ' Setting the same key twice leaves one row with the last value, since Single below
            ' would throw on a duplicate.
            _processor.SetOption("idoc_test_option", "1")
            _processor.SetOption("idoc_test_option", "2")
            Using context As New DocuProDB(_db.ConnectionString)
                Assert.Equal("2", context.Options.Single(Function(o) o.OptionKey = "idoc_test_option").OptionValue)
            End Using
        End Sub
    End Class
End Namespace
