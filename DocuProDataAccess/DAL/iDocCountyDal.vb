Imports DocuProCommon.Entities.iDocCounty
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' A county's iDoc database: its documents, images and historical-index listings, and its options.
    ''' </summary>
    Public Class iDocCountyDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Documents"
        Public Function GetDocumentByDocumentProID(documentProDocumentId As Integer) As DocumentEntity
            Using context = CreateContext()
                ' The row is read without tracking and copied into a DocumentEntity by _Copy, so
                ' callers get a detached object that reaches the database again only through
                ' UpdateDocument. The result is Nothing when no row has that DocumentPro id.
                Return _Copy(Of DocumentEntity)(context.Set(Of iDocCountyDocumentRow)().AsNoTracking().
                    FirstOrDefault(Function(d) d.DocumentProDocumentId = documentProDocumentId))
            End Using
        End Function

        Public Function GetDocument(documentNumber As String, departmentName As String) As DocumentEntity
            Using context = CreateContext()
                ' Both number and department must match; if several rows do, whichever the
                ' database returns first is used.
                Return _Copy(Of DocumentEntity)(context.Set(Of iDocCountyDocumentRow)().AsNoTracking().
                    FirstOrDefault(Function(d) d.DocumentNumber = documentNumber AndAlso d.DepartmentName = departmentName))
            End Using
        End Function

        ''' <summary>
        ''' The documents inserted or updated after the date.
        ''' </summary>
        Public Function GetDocumentsForDocumentAlerts(lastAlertDate As Date) As List(Of DocumentEntity)
            Using context = CreateContext()
                ' Rows with no LastUpdated are never returned, and the comparison is strict: with
                ' lastAlertDate at 10:00, a row updated at 10:00 is skipped and one at 10:01 is
                ' returned. AsEnumerable moves the copying into memory, since _Copy cannot be
                ' translated to SQL.
                Return context.Set(Of iDocCountyDocumentRow)().AsNoTracking().Where(Function(d) d.LastUpdated.HasValue AndAlso d.LastUpdated.Value > lastAlertDate).
                    OrderBy(Function(d) d.DocumentId).AsEnumerable().Select(Function(d) _Copy(Of DocumentEntity)(d)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The iDoc id of the document, 0 when there is none.
        ''' </summary>
        Public Function GetDocumentIdByDocumentProID(documentProDocumentId As Integer) As Integer
            Using context = CreateContext()
                ' Only the id column is selected, and FirstOrDefault on an Integer gives the 0
                ' when nothing matches.
                Return context.Set(Of iDocCountyDocumentRow)().Where(Function(d) d.DocumentProDocumentId = documentProDocumentId).
                    Select(Function(d) d.DocumentId).FirstOrDefault()
            End Using
        End Function

        Public Function GetDocumentId(documentNumber As String, departmentName As String) As Integer
            Using context = CreateContext()
                ' Same lookup by number and department as GetDocument, but it reads only the id;
                ' the result is 0 when nothing matches.
                Return context.Set(Of iDocCountyDocumentRow)().Where(Function(d) d.DocumentNumber = documentNumber AndAlso d.DepartmentName = departmentName).
                    Select(Function(d) d.DocumentId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the document; its new id is written back.
        ''' </summary>
        Public Sub InsertDocument(doc As DocumentEntity)
            ' The timestamp is set on the caller's object before copying, so it is stored with the
            ' row and also seen by the caller. GetDocumentsForDocumentAlerts selects documents by
            ' this value.
            doc.LastUpdated = Date.Now
            Dim row = CopyProperties(doc, New iDocCountyDocumentRow())
            SaveEntity(row, EntityState.Added)
            ' The id is copied from the saved row back to doc, because the row, not doc, is the
            ' object SaveEntity received.
            doc.DocumentId = row.DocumentId
        End Sub

        Public Sub UpdateDocument(doc As DocumentEntity)
            doc.LastUpdated = Date.Now
            ' A fresh row built from doc is passed as Modified, so it is matched by the DocumentId
            ' copied from doc. All copied columns are written, including ones the caller left at
            ' their defaults.
            SaveEntity(CopyProperties(doc, New iDocCountyDocumentRow()), EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Deletes the document and its images; returns "" or, when that fails, the error.
        ''' </summary>
        Public Function RemoveDocumentAndRelatedRecords(iDocDocumentId As Integer) As String
            Try
                Using context = CreateContext()
                    ' The images and the document are removed in one SaveChanges, so they are
                    ' saved together. An id with no rows deletes nothing and still returns an
                    ' empty string.
                    Dim images = context.Set(Of iDocCountyImageRow)()
                    images.RemoveRange(images.Where(Function(i) i.DocumentId = iDocDocumentId))
                    Dim documents = context.Set(Of iDocCountyDocumentRow)()
                    documents.RemoveRange(documents.Where(Function(d) d.DocumentId = iDocDocumentId))
                    context.SaveChanges()
                End Using
                Return String.Empty
            Catch ex As Exception
                ' Any failure, from the query or from the save, is caught and its message
                ' returned, so callers must treat a non-empty result as the error rather than
                ' expect an exception.
                Return ex.Message
            End Try
        End Function
#End Region

#Region "Images"
        Public Function GetDocumentImages(iDocDocumentId As Integer) As List(Of ImageEntity)
            Using context = CreateContext()
                ' Images are ordered by page first, then by ImageId, which fixes the order of
                ' images on the same page or with no page number.
                Return context.Set(Of iDocCountyImageRow)().AsNoTracking().Where(Function(i) i.DocumentId = iDocDocumentId).
                    OrderBy(Function(i) i.PageNumber).ThenBy(Function(i) i.ImageId).AsEnumerable().Select(Function(i) _Copy(Of ImageEntity)(i)).ToList()
            End Using
        End Function

        Public Function GetImage(iDocDocumentId As Integer, relativePath As String, filename As String, pageNumber As Integer) As ImageEntity
            Using context = CreateContext()
                ' An image with no page number never matches, since the page must have a value
                ' equal to pageNumber.
                Return _Copy(Of ImageEntity)(context.Set(Of iDocCountyImageRow)().AsNoTracking().FirstOrDefault(Function(i) i.DocumentId = iDocDocumentId AndAlso
                    i.RelativePath = relativePath AndAlso i.Filename = filename AndAlso i.PageNumber.HasValue AndAlso i.PageNumber.Value = pageNumber))
            End Using
        End Function

        Public Sub InsertImage(image As ImageEntity)
            ' Follows the same pattern as InsertDocument: copy in, save as Added, then copy the
            ' new ImageId back. No timestamp is set here.
            Dim row = CopyProperties(image, New iDocCountyImageRow())
            SaveEntity(row, EntityState.Added)
            image.ImageId = row.ImageId
        End Sub

        Public Sub UpdateImage(image As ImageEntity)
            ' Overwrites the image row whose ImageId is copied from the image.
            SaveEntity(CopyProperties(image, New iDocCountyImageRow()), EntityState.Modified)
        End Sub

        Public Sub RemoveImageRecord(imageId As Integer)
            Using context = CreateContext()
                Dim images = context.Set(Of iDocCountyImageRow)()
                ' An unknown id removes nothing, and SaveChanges then has no work.
                images.RemoveRange(images.Where(Function(i) i.ImageId = imageId))
                context.SaveChanges()
            End Using
        End Sub
#End Region

#Region "Historical index"
        Public Function GetHistoricalIndexListingByDocumentProListingId(documentProListingId As Integer) As HistoricalIndexEntity
            Using context = CreateContext()
                ' Returns a detached copy, as GetDocumentByDocumentProID does, or Nothing when no
                ' listing has that DocumentPro id.
                Return _Copy(Of HistoricalIndexEntity)(context.Set(Of iDocCountyHistoricalIndexRow)().AsNoTracking().
                    FirstOrDefault(Function(l) l.DocumentProListingId = documentProListingId))
            End Using
        End Function

        ''' <summary>
        ''' The listing of that name under the parent (a top listing when parentId is empty).
        ''' </summary>
        Public Function GetHistoricalIndexListing(parentId As Integer?, name As String) As HistoricalIndexEntity
            Using context = CreateContext()
                ' _Listings chooses top-level or child matching from parentId. If several listings
                ' share the name under one parent, the first one the database returns is used.
                Return _Copy(Of HistoricalIndexEntity)(_Listings(context, parentId, name).AsNoTracking().FirstOrDefault())
            End Using
        End Function

        Public Function GetHistoricalIndexListingIdByDocumentProID(documentProListingId As Integer) As Integer
            Using context = CreateContext()
                ' Returns 0 when no listing carries that DocumentPro id.
                Return context.Set(Of iDocCountyHistoricalIndexRow)().Where(Function(l) l.DocumentProListingId = documentProListingId).
                    Select(Function(l) l.HistoricalIndexId).FirstOrDefault()
            End Using
        End Function

        Public Function GetHistoricalIndexListingId(name As String, parentId As Integer?) As Integer
            Using context = CreateContext()
                ' The arguments come in the order name, then parentId, which is the reverse of
                ' GetHistoricalIndexListing. Returns 0 when nothing matches.
                Return _Listings(context, parentId, name).Select(Function(l) l.HistoricalIndexId).FirstOrDefault()
            End Using
        End Function

        Public Sub InsertHistoricalIndexListing(listing As HistoricalIndexEntity)
            Dim row = CopyProperties(listing, New iDocCountyHistoricalIndexRow())
            SaveEntity(row, EntityState.Added)
            ' The new HistoricalIndexId is copied back from the saved row, as with documents and
            ' images.
            listing.HistoricalIndexId = row.HistoricalIndexId
        End Sub

        Public Sub UpdateHistoricalListing(listing As HistoricalIndexEntity)
            ' The row is matched by the HistoricalIndexId copied from the listing.
            SaveEntity(CopyProperties(listing, New iDocCountyHistoricalIndexRow()), EntityState.Modified)
        End Sub

        Public Function GeHistoricalIndextImages(historicalIndexId As Integer) As List(Of HistoricalIndexImageEntity)
            Using context = CreateContext()
                ' Images are in page order, with HistoricalIndexImageId breaking ties between
                ' equal or missing page numbers.
                Return context.Set(Of iDocCountyHistoricalIndexImageRow)().AsNoTracking().Where(Function(i) i.HistoricalIndexId = historicalIndexId).
                    OrderBy(Function(i) i.PageNumber).ThenBy(Function(i) i.HistoricalIndexImageId).AsEnumerable().
                    Select(Function(i) _Copy(Of HistoricalIndexImageEntity)(i)).ToList()
            End Using
        End Function

        Public Function GetHistoricalIndexImage(historicalIndexId As Integer, relativePath As String, filename As String) As HistoricalIndexImageEntity
            Using context = CreateContext()
                ' The image is matched on listing, path and file name only; unlike GetImage, no
                ' page number is involved.
                Return _Copy(Of HistoricalIndexImageEntity)(context.Set(Of iDocCountyHistoricalIndexImageRow)().AsNoTracking().
                    FirstOrDefault(Function(i) i.HistoricalIndexId = historicalIndexId AndAlso i.RelativePath = relativePath AndAlso i.Filename = filename))
            End Using
        End Function

        Public Sub InsertHistoricalIndexImage(image As HistoricalIndexImageEntity)
            Dim row = CopyProperties(image, New iDocCountyHistoricalIndexImageRow())
            SaveEntity(row, EntityState.Added)
            image.HistoricalIndexImageId = row.HistoricalIndexImageId
        End Sub

        Public Sub UpdateHistoricalIndexImage(image As HistoricalIndexImageEntity)
            SaveEntity(CopyProperties(image, New iDocCountyHistoricalIndexImageRow()), EntityState.Modified)
        End Sub

        Public Sub RemoveHistoricalIndexImageRecord(historicalIndexImageId As Integer)
            Using context = CreateContext()
                Dim images = context.Set(Of iDocCountyHistoricalIndexImageRow)()
                ' An unknown id removes nothing.
                images.RemoveRange(images.Where(Function(i) i.HistoricalIndexImageId = historicalIndexImageId))
                context.SaveChanges()
            End Using
        End Sub
#End Region

#Region "Options"
        ''' <summary>
        ''' Sets the (global) option, adding it when missing.
        ''' </summary>
        Public Sub SetOption(optionKey As String, optionValue As String)
            Using context = CreateContext()
                ' The global row is the one with neither a workstation name nor a user id;
                ' workstation-specific or user-specific rows with the same key are left untouched.
                Dim row = context.Options.FirstOrDefault(Function(o) o.OptionKey = optionKey AndAlso o.WorkstationName Is Nothing AndAlso Not o.UserId.HasValue)
                If row Is Nothing Then
                    ' Add returns the entity it added, so the value assignment below serves both a
                    ' new row and an existing tracked one.
                    row = context.Options.Add(New OptionEntity With {.OptionKey = optionKey})
                End If
                row.OptionValue = optionValue
                context.SaveChanges()
            End Using
        End Sub
#End Region

        Private Shared Function _Listings(context As DocuProDB, parentId As Integer?, name As String) As IQueryable(Of iDocCountyHistoricalIndexRow)
            Dim listings = context.Set(Of iDocCountyHistoricalIndexRow)().Where(Function(l) l.Name = name)
            If parentId.HasValue Then
                Dim parent = parentId.Value
                ' The parent id is copied out of the nullable so the lambda compares against a
                ' plain integer. For example, parentId 5 and name "Deeds" match only listings
                ' named "Deeds" whose ParentId is 5.
                Return listings.Where(Function(l) l.ParentId.HasValue AndAlso l.ParentId.Value = parent)
            End If
            ' With no parentId, only top-level listings match, found by having no ParentId, so a
            ' child with the same name is never returned here.
            Return listings.Where(Function(l) Not l.ParentId.HasValue)
        End Function

        Private Shared Function _Copy(Of T As {Class, New})(row As Object) As T
            ' Nothing passes through as Nothing. Otherwise a new T is created, which the New
            ' constraint permits, and filled from the row by CopyProperties.
            Return If(row Is Nothing, Nothing, CopyProperties(row, New T()))
        End Function
    End Class
End Namespace
