Imports System.Data.Entity.ModelConfiguration
Imports DocuProCommon.Entities
Imports DocuProCommon.iDocSync

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The queues of documents and historical-index listings waiting to be sent to iDoc.
    ''' </summary>
    Public Class RecordSyncQueueDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Queues the row, stamped now; its new id is written back.
        ''' </summary>
        Public Sub AddQueueItem(item As RecordSyncQueueEntity)
            ' Wrapping the single item in a list sends it through the same stamping and single
            ' SaveChanges as a batch.
            AddQueueItems(New List(Of RecordSyncQueueEntity) From {item})
        End Sub

        Public Sub AddQueueItems(items As List(Of RecordSyncQueueEntity))
            ' The stamp lambda runs once per item, so each row gets its own Date.Now (local time).
            ' Items in one batch may therefore differ by a few ticks.
            _Add(items, Sub(i) i.DateTimeStamp = Date.Now)
        End Sub

        Public Sub AddHistoricalIndexQueueItems(items As List(Of HistoricalIndexRecordSyncQueueEntity))
            _Add(items, Sub(i) i.DateTimeStamp = Date.Now)
        End Sub

        Public Sub DeleteQueueItem(item As RecordSyncQueueEntity)
            ' Only the RecordSyncID of the item is used; its other fields play no part in the
            ' delete.
            RemoveDocumentSyncQueueRecords(New List(Of Integer) From {item.RecordSyncID})
        End Sub

        Public Sub RemoveDocumentSyncQueueRecords(ids As List(Of Integer))
            ' Only rows whose RecordSyncID appears in ids match. An empty list matches none.
            DeleteRows(Of RecordSyncQueueEntity)(Function(r) ids.Contains(r.RecordSyncID))
        End Sub

        Public Sub RemoveHistoricalIndexSyncQueueRecords(ids As List(Of Integer))
            DeleteRows(Of HistoricalIndexRecordSyncQueueEntity)(Function(r) ids.Contains(r.RecordSyncID))
        End Sub

        ''' <summary>
        ''' Marks the rows as handled, with the message, so they are not sent again.
        ''' </summary>
        Public Sub MarkDocumentSyncQueueItemAsChecked(item As RecordSyncQueueEntity, ids As List(Of Integer), message As String)
            ' The matched rows stay in the table but drop out of GetListOfSyncDocumentQueueItems,
            ' which returns only unchecked rows. They remain there until removed by id.
            _Change(Of RecordSyncQueueEntity)(Function(r) ids.Contains(r.RecordSyncID), Sub(r)
                                                                                           r.Checked = True
                                                                                           r.Message = message
                                                                                       End Sub)
        End Sub

        Public Sub MarkHistoricalIndexSyncQueueItemAsChecked(item As HistoricalIndexRecordSyncQueueEntity, ids As List(Of Integer), message As String)
            ' Works like the document version, but on the separate historical-index queue table.
            _Change(Of HistoricalIndexRecordSyncQueueEntity)(Function(r) ids.Contains(r.RecordSyncID), Sub(r)
                                                                                                          r.Checked = True
                                                                                                          r.Message = message
                                                                                                      End Sub)
        End Sub

        ''' <summary>
        ''' The queued rows not yet handled, oldest first.
        ''' </summary>
        Public Function GetListOfSyncDocumentQueueItems() As List(Of RecordSyncQueueEntity)
            Using context = CreateContext()
                ' Rows come back untracked, so edits to the returned objects are never saved.
                ' Callers change state through the Mark and Remove methods. Ascending RecordSyncID
                ' gives the oldest-first order.
                Return context.Set(Of RecordSyncQueueEntity)().AsNoTracking().Where(Function(r) Not r.Checked).OrderBy(Function(r) r.RecordSyncID).ToList()
            End Using
        End Function

        Public Function GetListOfSyncHistoricalIndexQueueItems() As List(Of HistoricalIndexRecordSyncQueueEntity)
            Using context = CreateContext()
                Return context.Set(Of HistoricalIndexRecordSyncQueueEntity)().AsNoTracking().Where(Function(r) Not r.Checked).OrderBy(Function(r) r.RecordSyncID).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The documents removed from iDoc since the time.
        ''' </summary>
        Public Function GetRemovalsForiDocSync(since As Date) As List(Of Document)
            Using context = CreateContext()
                ' The bound is inclusive: a document removed exactly at since is included.
                ' Documents with no DateRemoved are skipped. Each result has only DocumentId and
                ' Number filled.
                Return context.Documents.Where(Function(d) d.DateRemoved.HasValue AndAlso d.DateRemoved.Value >= since).OrderBy(Function(d) d.DocumentId).
                    Select(Function(d) New Document With {.DocumentId = d.DocumentId, .Number = d.DocumentNumber}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Shared by both queue types. Every item is stamped before it is added, and one
        ''' SaveChanges commits the whole batch together. An empty list adds and saves nothing.
        ''' </summary>
        Private Sub _Add(Of T As Class)(items As List(Of T), stamp As Action(Of T))
            Using context = CreateContext()
                For Each item In items
                    stamp(item)
                    context.Set(Of T)().Add(item)
                Next
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Changes the matching rows.
        ''' </summary>
        Private Sub _Change(Of T As Class)(match As Expressions.Expression(Of Func(Of T, Boolean)), change As Action(Of T))
            Using context = CreateContext()
                ' The match expression filters in the database. ToList then loads the rows into
                ' this tracked context, so the edits made by change are what SaveChanges writes
                ' back.
                context.Set(Of T)().Where(match).ToList().ForEach(change)
                context.SaveChanges()
            End Using
        End Sub
    End Class

    Friend Class RecordSyncQueueMapping
        Inherits EntityTypeConfiguration(Of RecordSyncQueueEntity)
        Public Sub New()
            ' Ties the document queue entity to its table, keyed on RecordSyncID.
            ToTable("RecordSyncQueue").HasKey(Function(e) e.RecordSyncID)
        End Sub
    End Class

    Friend Class HistoricalIndexRecordSyncQueueMapping
        Inherits EntityTypeConfiguration(Of HistoricalIndexRecordSyncQueueEntity)
        Public Sub New()
            ' This is a separate table with its own key, so a RecordSyncID identifies a row only
            ' within its own queue. That is why each queue has its own Remove and Mark methods.
            ToTable("HistoricalIndexRecordSyncQueue").HasKey(Function(e) e.RecordSyncID)
        End Sub
    End Class
End Namespace
