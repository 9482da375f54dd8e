Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    Public Class WorkflowDal
        Inherits DalBase

        ''' <summary>
        ''' Callers can use the parameterless form, which relies on DalBase's own parameterless
        ''' constructor, or the other form, which passes the connection string on to DalBase.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The documents waiting at the task, by priority and then age.
        ''' </summary>
        Public Function GetAvailableDocumentIdsForQueue(criteria As PendingWorkflowTasksCriteria) As IEnumerable(Of Integer)
            ' The task id is copied to a local so the query captures only the integer, not the
            ' criteria object.
            Dim taskId = criteria.TaskId
            Using context = CreateContext()
                ' Lower Priority values come first. Among equal priorities the older event leads,
                ' so 08:00 comes before 09:00, and the event id settles exact ties so the queue
                ' order is stable. ToList runs the query before the context is disposed; a
                ' deferred sequence would fail once the Using block ends.
                Return context.Set(Of PendingWorkflowEventEntity)().Where(Function(e) e.TaskId = taskId).
                    OrderBy(Function(e) e.Priority).ThenBy(Function(e) e.CreatedDate).ThenBy(Function(e) e.PendingWorkflowEventId).
                    Select(Function(e) e.DocumentId).ToList()
            End Using
        End Function

        Public Function GetPendingTaskCount(criteria As PendingWorkflowTasksCriteria) As Integer
            Dim taskId = criteria.TaskId
            Using context = CreateContext()
                ' Counts pending-event rows at the task in the database, the same rows
                ' GetAvailableDocumentIdsForQueue lists; the result is 0 when the task has none.
                Return context.Set(Of PendingWorkflowEventEntity)().Count(Function(e) e.TaskId = taskId)
            End Using
        End Function

        ''' <summary>
        ''' Takes the document out of workflow: its pending events are deleted.
        ''' </summary>
        Public Sub DeletePendingEventLogs(documentId As Integer)
            Using context = CreateContext()
                Dim table = context.Set(Of PendingWorkflowEventEntity)()
                ' RemoveRange is given the matching rows as a query: they are loaded, marked
                ' deleted and removed together by SaveChanges. A document with no pending events
                ' leaves nothing to save.
                table.RemoveRange(table.Where(Function(e) e.DocumentId = documentId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' The task the document waits at (the newest pending event); TaskId 0 when it waits at none.
        ''' </summary>
        Public Function GetDocumentCurrentState(documentId As Integer) As DocumentWorkflowState
            Using context = CreateContext()
                ' These are inner joins, so an event whose task or schema row is missing is left
                ' out. The newest CreatedDate wins, and for equal dates the higher event id wins.
                Dim state = (From e In context.Set(Of PendingWorkflowEventEntity)()
                             Join t In context.Set(Of WorkflowTaskEntity)() On e.TaskId Equals t.TaskId
                             Join s In context.Set(Of WorkflowSchemaEntity)() On t.WorkflowSchemaId Equals s.WorkflowSchemaId
                             Where e.DocumentId = documentId
                             Order By e.CreatedDate Descending, e.PendingWorkflowEventId Descending
                             Select New DocumentWorkflowState With {.DocumentId = e.DocumentId, .TaskId = t.TaskId, .TaskName = t.Name, .WorkflowSchemaName = s.Name}).FirstOrDefault()
                ' When no row is found, the result is a state holding only the document id, so
                ' TaskId keeps its default 0 and the names stay Nothing.
                Return If(state, New DocumentWorkflowState With {.DocumentId = documentId})
            End Using
        End Function

        Public Function GetSchemasForDropDown(criteria As WorkflowSchemaCriteria) As IEnumerable(Of StandardComboBoxItem)
            Using context = CreateContext()
                ' The sort runs in the database. AsEnumerable moves the projection into memory
                ' because LINQ to Entities cannot call a constructor that takes arguments.
                Return context.Set(Of WorkflowSchemaEntity)().OrderBy(Function(s) s.Name).AsEnumerable().
                    Select(Function(s) New StandardComboBoxItem(s.WorkflowSchemaId, s.Name)).ToList()
            End Using
        End Function

        Public Function GetWorkflowTasks(criteria As WorkflowTaskCriteria) As List(Of WorkflowTask)
            ' A schema id of Nothing lifts the filter and returns the tasks of every schema,
            ' grouped by schema and then ordered by SortOrder.
            Dim schemaId = criteria.WorkflowSchemaId
            Using context = CreateContext()
                ' PendingCount is a subquery counted per task inside the same query; it gives the
                ' same number GetPendingTaskCount gives for one task.
                Return context.Set(Of WorkflowTaskEntity)().Where(Function(t) Not schemaId.HasValue OrElse t.WorkflowSchemaId = schemaId.Value).
                    OrderBy(Function(t) t.WorkflowSchemaId).ThenBy(Function(t) t.SortOrder).
                    Select(Function(t) New WorkflowTask With {.TaskId = t.TaskId, .WorkflowSchemaId = t.WorkflowSchemaId, .Name = t.Name, .SortOrder = t.SortOrder,
                        .PendingCount = context.Set(Of PendingWorkflowEventEntity)().Count(Function(e) e.TaskId = t.TaskId)}).ToList()
            End Using
        End Function

        Public Function UserHasAccess(taskId As Integer, userId As Integer) As Boolean
            ' Returns true when any task-user row links this user to this task; with no such row
            ' there is no access.
            Return AnyRow(Of WorkflowTaskUserEntity)(Function(u) u.TaskId = taskId AndAlso u.UserId = userId)
        End Function

        ''' <summary>
        ''' The task's option value, "" when it has none.
        ''' </summary>
        Public Function GetTaskOptionValue(optionKey As String, taskId As Integer) As String
            Using context = CreateContext()
                ' FirstOrDefault yields Nothing both when no option row exists and when the row's
                ' value is null, and both cases become an empty string.
                Return If(context.Set(Of WorkflowTaskOptionEntity)().Where(Function(o) o.TaskId = taskId AndAlso o.OptionKey = optionKey).
                    Select(Function(o) o.OptionValue).FirstOrDefault(), String.Empty)
            End Using
        End Function

        Public Sub SaveTaskOption(taskId As Integer, optionKey As String, optionValue As String)
            Using context = CreateContext()
                ' An existing row is tracked by this context, so setting OptionValue in the Else
                ' branch is enough for SaveChanges to update it. A missing row is added instead,
                ' making the call an insert-or-update keyed on task id and option key.
                Dim row = context.Set(Of WorkflowTaskOptionEntity)().FirstOrDefault(Function(o) o.TaskId = taskId AndAlso o.OptionKey = optionKey)
                If row Is Nothing Then
                    context.Set(Of WorkflowTaskOptionEntity)().Add(New WorkflowTaskOptionEntity With {.TaskId = taskId, .OptionKey = optionKey, .OptionValue = optionValue})
                Else
                    row.OptionValue = optionValue
                End If
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' The eRecording workflow schema the instrument is set to, Nothing when it has none.
        ''' </summary>
        Public Function GetERecordingWorkflowSchemaEntityByInstrument(instrumentId As Integer) As WorkflowSchemaEntity
            Using context = CreateContext()
                ' The instrument's nullable ERecordingSchemaId is joined to the schema id cast to
                ' Integer? so the key types match. An instrument without a schema, or an unknown
                ' instrument id, yields Nothing. AsNoTracking returns a detached entity, since the
                ' context is disposed on return.
                Return context.Instruments.Where(Function(i) i.InstrumentId = instrumentId).
                    Join(context.Set(Of WorkflowSchemaEntity)(), Function(i) i.ERecordingSchemaId, Function(s) CType(s.WorkflowSchemaId, Integer?), Function(i, s) s).
                    AsNoTracking().FirstOrDefault()
            End Using
        End Function

        Public Function GetAutoIndexConfidences() As List(Of AutoIndexConfidence)
            Using context = CreateContext()
                ' Rows are returned in ascending Threshold order, lowest first, and read without
                ' tracking.
                Return context.Set(Of AutoIndexConfidence)().AsNoTracking().OrderBy(Function(c) c.Threshold).ToList()
            End Using
        End Function
    End Class
End Namespace
