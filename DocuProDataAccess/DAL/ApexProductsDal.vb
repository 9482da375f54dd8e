Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria.ApexProducts
Imports DocuProCommon.Entities.ApexProducts
Imports DocuProCommon.POCO.ApexProducts
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The vendor's database: its customers (counties), their sync histories, alert notifications, servers and workstations.
    ''' </summary>
    Public Class ApexProductsDal
        Inherits DalBase

        ''' <summary>
        ''' Takes no connection string, so it relies on whatever connection DalBase's own
        ''' parameterless constructor sets up.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Every context this instance creates reads and writes the database named by this
        ''' connection string.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Notifications and sync histories"
        ''' <summary>
        ''' Inserts the notification (or updates it when it has an id); returns its id.
        ''' </summary>
        Public Function SaveDocumentAlertNotification(entity As DocumentAlertNotificationEntity) As Integer
            ' An id of 0 marks a notification that was never saved, so it is inserted; any other
            ' id updates that row. The id is read only after the save, so an insert returns
            ' whatever key the save left on the entity.
            SaveEntity(entity, If(entity.DocumentAlertNotificationId = 0, EntityState.Added, EntityState.Modified))
            Return entity.DocumentAlertNotificationId
        End Function

        ''' <summary>
        ''' Inserts the run when it starts (no id yet) and updates it when it ends; returns its id.
        ''' </summary>
        Public Function SaveiDocSyncHistory(item As iDocSyncHistoryEntity) As Integer
            ' A run is saved twice: at its start, with id 0, it is inserted; at its end, with the
            ' id returned then, the same row is updated.
            SaveEntity(item, If(item.iDocSyncHistoryId = 0, EntityState.Added, EntityState.Modified))
            Return item.iDocSyncHistoryId
        End Function

        ''' <summary>
        ''' Uses the same id-0 rule as SaveiDocSyncHistory: an id of 0 inserts the historical-index
        ''' run and any other id updates it.
        ''' </summary>
        Public Function SaveHistoricalIndexSyncHistory(item As HistoricalIndexSyncHistoryEntity) As Integer
            SaveEntity(item, If(item.HistoricalIndexSyncHistoryId = 0, EntityState.Added, EntityState.Modified))
            Return item.HistoricalIndexSyncHistoryId
        End Function

        ''' <summary>
        ''' With no CustomerId, the logs of all customers are returned. The rows are read without
        ''' tracking because they are only copied out.
        ''' </summary>
        Public Function GetiDocDocumentSyncLogs(criteria As iDocSyncLogCriteria) As IEnumerable(Of iDocSyncLogEntry)
            Using context = CreateContext()
                Dim rows As IQueryable(Of iDocSyncHistoryEntity) = context.Set(Of iDocSyncHistoryEntity)().AsNoTracking()
                If criteria.CustomerId.HasValue Then
                    ' Copying the value into a local makes the query compare against a plain value
                    ' rather than against the criteria object.
                    Dim customerId = criteria.CustomerId.Value
                    rows = rows.Where(Function(h) h.CustomerId = customerId)
                End If
                ' The ordering by id runs in SQL. AsEnumerable moves CopyProperties into memory,
                ' and ToList materializes the rows while the context is still open. Each entry is
                ' tagged "Document" so it can be told apart from historical-index entries when
                ' both lists are shown together.
                Return rows.OrderBy(Function(h) h.iDocSyncHistoryId).AsEnumerable().Select(Function(h) CopyProperties(h, New iDocSyncLogEntry With {.LogType = "Document"})).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Works like GetiDocDocumentSyncLogs, over the historical-index runs.
        ''' </summary>
        Public Function GetiDocHistoricalIndexSyncLogs(criteria As iDocSyncLogCriteria) As IEnumerable(Of iDocSyncLogEntry)
            Using context = CreateContext()
                Dim rows As IQueryable(Of HistoricalIndexSyncHistoryEntity) = context.Set(Of HistoricalIndexSyncHistoryEntity)().AsNoTracking()
                If criteria.CustomerId.HasValue Then
                    Dim customerId = criteria.CustomerId.Value
                    rows = rows.Where(Function(h) h.CustomerId = customerId)
                End If
                ' The entries are ordered by run id and tagged "Historical Index". They are
                ' materialized before the context is disposed.
                Return rows.OrderBy(Function(h) h.HistoricalIndexSyncHistoryId).AsEnumerable().
                    Select(Function(h) CopyProperties(h, New iDocSyncLogEntry With {.LogType = "Historical Index"})).ToList()
            End Using
        End Function
#End Region

#Region "Customers"
        ''' <summary>
        ''' The DocuPro version assigned to the customer, Nothing when the key is unknown.
        ''' </summary>
        Public Function GetAssignedDocumentProVersion(customerKey As String) As String
            Using context = CreateContext()
                ' The query has no ordering, so if the key occurs more than once, which customer's
                ' version comes back is not fixed.
                Return context.Set(Of ApexCustomerRow)().Where(Function(c) c.CustomerKey = customerKey).Select(Function(c) c.AssignedDocuProVersion).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The customer's id, 0 when the key is unknown.
        ''' </summary>
        Public Function GetCustomerIdFromCustomerKey(customerKey As String) As Long
            Using context = CreateContext()
                ' FirstOrDefault over a Long gives 0 when nothing matches, so callers must treat 0
                ' as "not found".
                Return context.Set(Of ApexCustomerRow)().Where(Function(c) c.CustomerKey = customerKey).Select(Function(c) c.CustomerId).FirstOrDefault()
            End Using
        End Function
#End Region

#Region "Servers and workstations"
        Public Function GetServerInfo(countyId As Integer) As List(Of CountyServerInfoEntity)
            ' CountyID is compared as text, so the integer is converted once, outside the query.
            Dim county = countyId.ToString()
            Using context = CreateContext()
                ' Returns the county's servers, sorted by server name.
                Return context.Set(Of CountyServerInfoEntity)().AsNoTracking().Where(Function(s) s.CountyID = county).OrderBy(Function(s) s.ServerName).ToList()
            End Using
        End Function

        Public Function GetWorkstationDetails(countyId As Integer) As List(Of CountyWorkstationDetailEntity)
            ' The county id is matched against the workstation rows' CustomerId text column.
            Dim customer = countyId.ToString()
            Using context = CreateContext()
                ' Rows are sorted by workstation, then by Windows user, so each machine's users
                ' sit together.
                Return context.Set(Of CountyWorkstationDetailEntity)().AsNoTracking().Where(Function(w) w.CustomerId = customer).
                    OrderBy(Function(w) w.WorkstationName).ThenBy(Function(w) w.WindowsUser).ToList()
            End Using
        End Function

        Public Function DoesServerInformationRecordExist(countyId As String, serverName As String) As Boolean
            ' A server is identified by the county and the server name together. Callers use this
            ' check to choose between UpdateDocuProServerInfo and AddDocuProServerInfo.
            Return AnyRow(Of CountyServerInfoEntity)(Function(s) s.CountyID = countyId AndAlso s.ServerName = serverName)
        End Function

        Public Sub UpdateDocuProServerInfo(args As DPServerInfoArgs)
            Using context = CreateContext()
                ' Every matching row is updated, duplicates included. When no row matches, nothing
                ' is saved and no row is inserted.
                For Each row In context.Set(Of CountyServerInfoEntity)().Where(Function(s) s.CountyID = args.CountyID AndAlso s.ServerName = args.ServerName)
                    _CopyArgs(args, row)
                Next
                ' The rows are tracked, because the query has no AsNoTracking, so one SaveChanges
                ' writes all the copied values.
                context.SaveChanges()
            End Using
        End Sub

        Public Sub AddDocuProServerInfo(args As DPServerInfoArgs)
            ' Always inserts, without checking whether the server already exists.
            SaveEntity(_CopyArgs(args, New CountyServerInfoEntity()), EntityState.Added)
        End Sub

        Public Function DoesWorkstationDetailRecordExist(customerId As String, windowsUser As String, workstationName As String) As Boolean
            ' A workstation row is identified by customer, Windows user and workstation name
            ' together.
            Return AnyRow(Of CountyWorkstationDetailEntity)(Function(w) w.CustomerId = customerId AndAlso w.WindowsUser = windowsUser AndAlso w.WorkstationName = workstationName)
        End Function

        Public Sub UpdateWorkstationDetails(args As UpdateWorkstationDetailsArgs)
            Using context = CreateContext()
                ' Every row matching all three keys is updated. When none matches, nothing
                ' changes.
                For Each row In context.Set(Of CountyWorkstationDetailEntity)().Where(Function(w) w.CustomerId = args.CustomerId AndAlso
                        w.WindowsUser = args.WindowsUser AndAlso w.WorkstationName = args.WorkstationName)
                    _CopyArgs(args, row)
                Next
                context.SaveChanges()
            End Using
        End Sub

        Public Sub AddWorkstationDetails(args As UpdateWorkstationDetailsArgs)
            ' Always inserts a new row, whether or not a matching one already exists.
            SaveEntity(_CopyArgs(args, New CountyWorkstationDetailEntity()), EntityState.Added)
        End Sub

        ''' <summary>
        ''' UpdatedDate is set after the copy, so the local time now overrides any same-named value
        ''' copied from the args.
        ''' </summary>
        Private Shared Function _CopyArgs(args As DPServerInfoArgs, row As CountyServerInfoEntity) As CountyServerInfoEntity
            CopyProperties(args, row).UpdatedDate = Date.Now
            Return row
        End Function

        ''' <summary>
        ''' As with the server overload, the stamp set after the copy wins over a copied
        ''' UpdatedDate.
        ''' </summary>
        Private Shared Function _CopyArgs(args As UpdateWorkstationDetailsArgs, row As CountyWorkstationDetailEntity) As CountyWorkstationDetailEntity
            CopyProperties(args, row).UpdatedDate = Date.Now
            Return row
        End Function
#End Region
    End Class
End Namespace
