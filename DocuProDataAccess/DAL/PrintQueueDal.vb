Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    Public Class PrintQueueDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The newest print job of the user at the workstation that is not printed yet, Nothing when there is none.
        ''' </summary>
        Public Function GetOpenPrintQueueEntity(userId As Integer, workstation As String) As PrintQueueEntity
            Using context = CreateContext()
                ' "Newest" here means the highest PrintQueueID, not a date; the workstation must
                ' match exactly.
                Return context.Set(Of PrintQueueEntity)().AsNoTracking().Where(Function(q) q.UserId = userId AndAlso q.Workstation = workstation AndAlso Not q.IsPrinted).
                    OrderByDescending(Function(q) q.PrintQueueID).FirstOrDefault()
            End Using
        End Function

        Public Function GetPrintQueue(printQueueId As Long) As PrintQueueEntity
            Using context = CreateContext()
                Return context.Set(Of PrintQueueEntity)().AsNoTracking().FirstOrDefault(Function(q) q.PrintQueueID = printQueueId)
            End Using
        End Function

        ''' <summary>
        ''' The print jobs that match, newest first, with their item count and total.
        ''' </summary>
        Public Function GetPrintQueues(criteria As PrintQueueCriteria) As List(Of PrintQueue)
            Using context = CreateContext()
                ' A filter is added only for a criterion that is set; with none set, every job is
                ' returned.
                Dim queues = context.Set(Of PrintQueueEntity)().AsQueryable()
                If criteria.UserId.HasValue Then
                    Dim userId = criteria.UserId.Value
                    queues = queues.Where(Function(q) q.UserId = userId)
                End If
                ' Only a non-blank workstation filters; a blank one lists jobs from all
                ' workstations.
                If Not String.IsNullOrWhiteSpace(criteria.Workstation) Then queues = queues.Where(Function(q) q.Workstation = criteria.Workstation)
                If criteria.OpenOnly Then queues = queues.Where(Function(q) Not q.IsPrinted)
                Dim items = context.Set(Of PrintQueueItemEntity)()
                ' ToList ends the database query, so the Select below runs in memory, and each job
                ' sends its own query for its items.
                Return queues.OrderByDescending(Function(q) q.PrintQueueID).ToList().Select(
                    Function(q)
                        Dim queue = CopyProperties(q, New PrintQueue())
                        Dim queueItems = items.Where(Function(i) i.PrintQueueID = q.PrintQueueID).ToList()
                        queue.ItemCount = queueItems.Count
                        ' An in-memory Sum over an empty list gives 0, so a job without items
                        ' shows ItemCount 0 and Total 0.
                        queue.Total = queueItems.Sum(Function(i) i.Fee)
                        Return queue
                    End Function).ToList()
            End Using
        End Function

        Public Function GetPrintQueueItems(printQueueId As Long) As List(Of PrintQueueItemEntity)
            Using context = CreateContext()
                Return context.Set(Of PrintQueueItemEntity)().AsNoTracking().Where(Function(i) i.PrintQueueID = printQueueId).OrderBy(Function(i) i.PrintQueueItemID).ToList()
            End Using
        End Function

        Public Function GetPrintQueueItemsRelatedToDocument(documentId As Integer) As List(Of PrintQueueItemEntity)
            Using context = CreateContext()
                Return context.Set(Of PrintQueueItemEntity)().AsNoTracking().Where(Function(i) i.DocumentId = documentId).OrderBy(Function(i) i.PrintQueueItemID).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The sum of the job's item fees.
        ''' </summary>
        Public Function GetPrintQueueTotal(printQueueId As Long) As Decimal
            Using context = CreateContext()
                ' Fee is cast to Decimal? because a SQL SUM over no rows yields Nothing, which a
                ' non-nullable Sum cannot take; If then turns that Nothing into 0.
                Return If(context.Set(Of PrintQueueItemEntity)().Where(Function(i) i.PrintQueueID = printQueueId).Sum(Function(i) CType(i.Fee, Decimal?)), 0D)
            End Using
        End Function

        ''' <summary>
        ''' Inserts the job; its new id is written back.
        ''' </summary>
        Public Sub AddPrintQueueEntity(queue As PrintQueueEntity)
            SaveEntity(queue, EntityState.Added)
        End Sub

        Public Sub UpdatePrintQueueEntity(queue As PrintQueueEntity)
            SaveEntity(queue, EntityState.Modified)
        End Sub

        Public Sub UpdatePrintQueue(queue As PrintQueue)
            ' The PrintQueue is first copied into a new PrintQueueEntity, and that copy is what is
            ' saved as Modified.
            SaveEntity(CopyProperties(queue, New PrintQueueEntity()), EntityState.Modified)
        End Sub

        Public Sub UpdatePrintQueueItemEntity(item As PrintQueueItemEntity)
            ' An id of 0 means the item has never been saved, so it is inserted; any other id
            ' updates the row that has that id.
            SaveEntity(item, If(item.PrintQueueItemID = 0, EntityState.Added, EntityState.Modified))
        End Sub

        Public Sub UpdatePrintQueueItem(item As PrintQueueItem)
            ' Goes through UpdatePrintQueueItemEntity, so the same rule applies: id 0 inserts, any
            ' other id updates.
            UpdatePrintQueueItemEntity(CopyProperties(item, New PrintQueueItemEntity()))
        End Sub

        ''' <summary>
        ''' Deletes the job with its items.
        ''' </summary>
        Public Sub DeletePrintQueue(printQueueId As Long)
            Using context = CreateContext()
                ' Items and job are removed in the same SaveChanges, so either both go or neither
                ' does; an unknown id removes nothing.
                context.Set(Of PrintQueueItemEntity)().RemoveRange(context.Set(Of PrintQueueItemEntity)().Where(Function(i) i.PrintQueueID = printQueueId))
                context.Set(Of PrintQueueEntity)().RemoveRange(context.Set(Of PrintQueueEntity)().Where(Function(q) q.PrintQueueID = printQueueId))
                context.SaveChanges()
            End Using
        End Sub

        Public Sub DeletePrintQueueItem(item As PrintQueueItemEntity)
            ' Only the item's id is used; the rest of the entity is ignored.
            DeletePrintQueueItemById(item.PrintQueueItemID)
        End Sub

        Public Sub DeletePrintQueueItemById(printQueueItemId As Integer)
            DeleteRows(Of PrintQueueItemEntity)(Function(i) i.PrintQueueItemID = printQueueItemId)
        End Sub
    End Class
End Namespace
