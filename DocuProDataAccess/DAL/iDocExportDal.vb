Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProCommon.Enums
Imports DocuProCommon.iDocSync
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' What the iDoc export reads: the documents to export with their images, and the instruments, government lots
    ''' and removals reference lists; plus the customers' sync history and the sync notifications.
    ''' </summary>
    Public Class iDocExportDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Function DoesCustomerHaveiDocSyncHistory(customerId As Integer) As Boolean
            Return AnyRow(Of iDocSyncHistoryEntity)(Function(h) h.CustomerId = customerId)
        End Function

        ''' <summary>
        ''' The ids, in order, of the documents not removed from iDoc that the export takes: with Archive all of them,
        ''' otherwise those recorded or changed (an image included) since LastSyncDateTime (all when it is Nothing);
        ''' with Validated only validated ones.
        ''' </summary>
        Public Function GetNewAndChangedDocumentIdsForiDocExport(criteria As iDocExportCriteria) As List(Of Integer)
            Using context = CreateContext()
                Dim documents = context.Documents.AsNoTracking().Where(Function(d) Not d.DateRemoved.HasValue)
                If criteria.FilterOption = iDocExportFilterOptions.Validated Then documents = documents.Where(Function(d) d.Validated)
                If criteria.FilterOption <> iDocExportFilterOptions.Archive AndAlso criteria.LastSyncDateTime.HasValue Then
                    Dim since = criteria.LastSyncDateTime.Value
                    Dim images = context.Set(Of ImageEntity)()
                    documents = documents.Where(Function(d) (d.DateRecorded.HasValue AndAlso d.DateRecorded.Value >= since) OrElse
                        (d.LastModified.HasValue AndAlso d.LastModified.Value >= since) OrElse
                        images.Any(Function(i) i.DocumentId = d.DocumentId AndAlso i.LastModified.HasValue AndAlso i.LastModified.Value >= since))
                End If
                Return documents.OrderBy(Function(d) d.DocumentId).Select(Function(d) d.DocumentId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The documents with their department, primary instrument and images (in page order). The image files lie
        ''' under the resource path, which the query does not need.
        ''' </summary>
        Public Function GetDocumentsForiDocSync(documentIds As List(Of Integer), resourcePath As String) As List(Of Document)
            Using context = CreateContext()
                Dim rows = context.Documents.AsNoTracking().Where(Function(d) documentIds.Contains(d.DocumentId)).OrderBy(Function(d) d.DocumentId).ToList()
                Dim departments = context.Departments.AsNoTracking().ToDictionary(Function(d) d.DepartmentId, Function(d) d.Name)
                Dim instruments = (From di In context.Set(Of DocumentInstrumentEntity)().AsNoTracking()
                                   Join i In context.Instruments.AsNoTracking() On di.InstrumentId Equals i.InstrumentId
                                   Where documentIds.Contains(di.DocumentId)
                                   Order By di.IsPrimary Descending, di.DocumentInstrumentId
                                   Select di.DocumentId, i.Name).ToList()
                Dim images = context.Set(Of ImageEntity)().AsNoTracking().Where(Function(i) documentIds.Contains(i.DocumentId)).
                    OrderBy(Function(i) i.PageNumber).ThenBy(Function(i) i.ImageId).ToList()
                Return rows.Select(Function(d) New Document With {
                    .DocumentId = d.DocumentId,
                    .Number = d.DocumentNumber,
                    .Department = If(d.DepartmentId.HasValue AndAlso departments.ContainsKey(d.DepartmentId.Value), departments(d.DepartmentId.Value), Nothing),
                    .Instrument = instruments.FirstOrDefault(Function(i) i.DocumentId = d.DocumentId)?.Name,
                    .DateRecorded = d.DateRecorded,
                    .Images = images.Where(Function(i) i.DocumentId = d.DocumentId).Select(Function(i) New DocumentImage With {
                        .ImageId = i.ImageId, .Page = If(i.PageNumber, 0), .RelativePath = i.RelativePath, .Filename = i.Filename,
                        .LastModified = i.LastModified}).ToList()}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The ids, in order, of the historical-index listings not removed that are new or changed (an image included)
        ''' since LastSyncDateTime, all of them when it is Nothing.
        ''' </summary>
        Public Function GetNewAndChangeHistoricalIndexIdsForiDocExport(criteria As iDocExportCriteria) As List(Of Integer)
            Using context = CreateContext()
                Dim listings = context.Set(Of HistoricalIndexListingEntity)().Where(Function(l) Not l.Removed)
                If criteria.LastSyncDateTime.HasValue Then
                    Dim since = criteria.LastSyncDateTime.Value
                    Dim images = context.Set(Of HistoricalIndexImageEntity)()
                    listings = listings.Where(Function(l) Not l.LastModified.HasValue OrElse l.LastModified.Value >= since OrElse
                        images.Any(Function(i) i.HistoricalIndexListingId = l.HistoricalIndexListingId AndAlso (Not i.LastModified.HasValue OrElse i.LastModified.Value >= since)))
                End If
                Return listings.OrderBy(Function(l) l.HistoricalIndexListingId).Select(Function(l) l.HistoricalIndexListingId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The listings with their images in page order; the project key is not needed to find them.
        ''' </summary>
        Public Function GetHistoricalIndexListingsForIdocSync(listingIds As List(Of Integer), projectKey As String) As List(Of HistoricalIndex)
            Using context = CreateContext()
                Dim images = context.Set(Of HistoricalIndexImageEntity)().AsNoTracking().Where(Function(i) listingIds.Contains(i.HistoricalIndexListingId)).
                    OrderBy(Function(i) i.PageNumber).ToList()
                Return context.Set(Of HistoricalIndexListingEntity)().AsNoTracking().Where(Function(l) listingIds.Contains(l.HistoricalIndexListingId)).
                    OrderBy(Function(l) l.HistoricalIndexListingId).ToList().Select(Function(l) New HistoricalIndex With {
                        .DocumentProListingId = l.HistoricalIndexListingId, .Name = l.Name, .ParentId = l.ParentId,
                        .Images = images.Where(Function(i) i.HistoricalIndexListingId = l.HistoricalIndexListingId).Select(Function(i) New HistoricalIndexImage With {
                            .HistoricalIndexImageId = i.HistoricalIndexImageId, .Filename = i.FileName, .Page = i.PageNumber, .LastModified = i.LastModified}).ToList()}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Inserts the notification and returns its new id.
        ''' </summary>
        Public Function AddIDocSyncNotification(notification As IDocSyncNotificationEntity) As Long
            SaveEntity(notification, EntityState.Added)
            Return notification.Id
        End Function

        Public Sub UpdateIDocSyncNotification(notification As IDocSyncNotificationEntity)
            SaveEntity(notification, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Every government lot with its township, range and section. Township and range numbers are padded with
        ''' zeros to the digits given (0: as stored), with the prefix "T"/"R" and their direction as suffix when asked.
        ''' </summary>
        Public Function GetGovernmentLotsForExport(maxTwpDigits As Integer, useTrsPrefix As Boolean, useTrsSuffix As Boolean, maxRgeDigits As Integer) As GovernmentLots
            Using context = CreateContext()
                Dim rows = (From g In context.Set(Of GovernmentLotEntity)().AsNoTracking()
                            Join t In context.Set(Of TownshipRangeSectionEntity)().AsNoTracking() On g.TownshipRangeSectionID Equals t.TownshipRangeSectionID
                            Order By g.GovernmentLotId
                            Select g, t).ToList()
                Return New GovernmentLots With {.Lots = rows.Select(Function(r) New GovernmentLot With {
                    .Township = _FormatTrsPart("T", r.t.Township, r.t.TownshipDirection, maxTwpDigits, useTrsPrefix, useTrsSuffix),
                    .Range = _FormatTrsPart("R", r.t.Range, r.t.RangeDirection, maxRgeDigits, useTrsPrefix, useTrsSuffix),
                    .Section = r.t.Section, .Name = r.g.Name}).ToList()}
            End Using
        End Function

        ''' <summary>
        ''' The instruments marked for export to iDoc, by name.
        ''' </summary>
        Public Function GetInstrumentsForiDocExport() As iDocExportInstruments
            Using context = CreateContext()
                Return New iDocExportInstruments With {.Instruments = context.Instruments.AsNoTracking().
                    Where(Function(i) i.ExportToiDoc = True).OrderBy(Function(i) i.Name).ToList().
                    Select(Function(i) New iDocExportInstrument With {.InstrumentId = i.InstrumentId, .Code = i.Code, .Name = i.Name}).ToList()}
            End Using
        End Function

        ''' <summary>
        ''' The documents removed from iDoc since the date (all removed ones when it is Nothing).
        ''' </summary>
        Public Function GetRemovalsForiDocExport(lastSyncDateTime As Date?) As iDocExportRemovals
            Using context = CreateContext()
                Dim removed = context.Documents.AsNoTracking().Where(Function(d) d.DateRemoved.HasValue)
                If lastSyncDateTime.HasValue Then
                    Dim since = lastSyncDateTime.Value
                    removed = removed.Where(Function(d) d.DateRemoved.Value >= since)
                End If
                Return New iDocExportRemovals With {.Removals = removed.OrderBy(Function(d) d.DocumentId).ToList().
                    Select(Function(d) New iDocExportRemoval With {.DocumentId = d.DocumentId, .Number = d.DocumentNumber, .DateRemoved = d.DateRemoved}).ToList()}
            End Using
        End Function

        Private Shared Function _FormatTrsPart(prefix As String, number As String, direction As String, maxDigits As Integer, usePrefix As Boolean, useSuffix As Boolean) As String
            Dim text = If(number, String.Empty).Trim()
            If maxDigits > 0 AndAlso text.Length > 0 AndAlso text.All(AddressOf Char.IsDigit) Then text = text.PadLeft(maxDigits, "0"c)
            Return If(usePrefix, prefix, String.Empty) & text & If(useSuffix, If(direction, String.Empty).Trim(), String.Empty)
        End Function
    End Class

    ''' <summary>
    ''' The later name of iDocExportDal, used by iDocSyncProcessor: the same members.
    ''' </summary>
    Public Class iDocSyncDal
        Inherits iDocExportDal

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub
    End Class

    Public Class IDocSyncNotificationEntityConfiguration
        Inherits EntityTypeConfiguration(Of IDocSyncNotificationEntity)
        Public Sub New()
            ToTable("iDocSyncNotifications")
            HasKey(Function(e) e.Id)
        End Sub
    End Class
End Namespace
