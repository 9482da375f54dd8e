Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Each method opens its own context through CreateContext and disposes of it before returning.
    ''' Every query is therefore run to a list or a single value inside the Using block, and the
    ''' returned entities are no longer tracked.
    ''' </summary>
    Public Class DashboardDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Dashboards"
        Public Function GetDashboardById(dashboardId As Long) As DashboardEntity
            Using context = CreateContext()
                ' AsNoTracking returns a detached entity, so changes made to it are saved only
                ' through UpdateDashboard. The result is Nothing when no dashboard has the id.
                Return context.Dashboards.AsNoTracking().FirstOrDefault(Function(d) d.Id = dashboardId)
            End Using
        End Function

        Public Function DoesDashboardNameExist(name As String, dashboardIdToIgnore As Integer) As Boolean
            ' For a dashboard not yet saved, pass an id that no row has, so every dashboard is
            ' checked.
            Return AnyRow(Of DashboardEntity)(Function(d) d.Name = name AndAlso d.Id <> dashboardIdToIgnore)
        End Function

        ''' <summary>
        ''' Inserts the dashboard; its new id is written back.
        ''' </summary>
        Public Sub AddDashboard(dashboard As DashboardEntity)
            SaveEntity(dashboard, EntityState.Added)
        End Sub

        Public Sub UpdateDashboard(dashboard As DashboardEntity)
            SaveEntity(dashboard, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Deletes the dashboard with its widgets.
        ''' </summary>
        Public Sub DeleteDashboard(dashboardId As Long)
            ' Both removals are committed by the one SaveChanges call, so the layout rows and the
            ' dashboard go together or not at all.
            Using context = CreateContext()
                context.DashboardWidgets.RemoveRange(context.DashboardWidgets.Where(Function(w) w.DashboardId = dashboardId))
                context.Dashboards.RemoveRange(context.Dashboards.Where(Function(d) d.Id = dashboardId))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' The county's dashboards, the user's own, and (with includeShared) those others share.
        ''' </summary>
        Public Function GetUserDashboardList(userId As Integer, includeShared As Boolean) As List(Of UserDashboard)
            Using context = CreateContext()
                ' Rows with no owner are visible to every user. For example, with user 5 and
                ' includeShared False, an unowned dashboard and one owned by 5 are listed, while a
                ' shared one owned by 7 appears only when includeShared is True.
                Return context.Dashboards.Where(Function(d) Not d.OwnerUserId.HasValue OrElse d.OwnerUserId = userId OrElse (includeShared AndAlso d.IsShared)).
                    Select(Function(d) New UserDashboard With {.Id = d.Id, .Name = d.Name}).ToList()
            End Using
        End Function
#End Region

#Region "Widgets"
        ''' <summary>
        ''' The widget categories by name, each with its widgets.
        ''' </summary>
        Public Function GetWidgetCategories(criteria As DashboardCriteria) As List(Of WidgetCategory)
            Using context = CreateContext()
                Return context.WidgetCategories.AsNoTracking().Include(Function(c) c.Widgets).OrderBy(Function(c) c.Name).ToList()
            End Using
        End Function

        Public Function GetWidgetIdFromName(widgetName As String) As Integer
            Using context = CreateContext()
                ' FirstOrDefault on an Integer projection gives 0 when no widget has the name.
                ' With duplicate names, whichever row the database returns first wins.
                Return context.Widgets.Where(Function(w) w.Name = widgetName).Select(Function(w) w.Id).FirstOrDefault()
            End Using
        End Function

        Public Function GetWidgetIdFromInternalKey(internalId As Integer) As Integer
            Using context = CreateContext()
                ' Gives 0 when no widget has the internal key.
                Return context.Widgets.Where(Function(w) w.InternalKey = internalId).Select(Function(w) w.Id).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' True when the dashboard already shows a widget of that name.
        ''' </summary>
        Public Function IsWidgetNameUsed(widgetName As String, dashboardId As Long) As Boolean
            Using context = CreateContext()
                ' Layout rows of every user count, as well as the default ones, because no user
                ' filter is applied. The join maps each layout row to its widget definition so the
                ' name can be compared.
                Return context.DashboardWidgets.Where(Function(d) d.DashboardId = dashboardId).
                    Join(context.Widgets, Function(d) d.WidgetId, Function(w) w.Id, Function(d, w) w).Any(Function(w) w.Name = widgetName)
            End Using
        End Function

        Public Sub RemoveDashboardWidgets(dashboardId As Long)
            ' Deletes every layout row of the dashboard, both the default rows and each user's
            ' own.
            DeleteRows(Of UserDashboardWidgetEntity)(Function(w) w.DashboardId = dashboardId)
        End Sub

        ''' <summary>
        ''' Replaces the layouts (dashboard and user, or default) that the widgets belong to with these widgets.
        ''' </summary>
        Public Sub SaveUserDashboardWidgets(widgets As List(Of UserDashboardWidgetEntity))
            Using context = CreateContext()
                ' The anonymous type uses Key fields, so Distinct compares the dashboard and user
                ' values rather than object references, and each layout is cleared once.
                For Each layout In widgets.Select(Function(w) New With {Key w.DashboardId, Key w.UserId}).Distinct()
                    ' The pair is copied into locals so the query lambda captures plain values.
                    Dim dashboardId = layout.DashboardId
                    Dim userId = layout.UserId
                    ' Null is matched explicitly with Not HasValue, because an equality test
                    ' against a missing UserId would not select the default rows in SQL. For
                    ' example, widgets for (3, user 5) and (3, none) clear user 5's rows and the
                    ' default rows of dashboard 3, while user 7's rows stay.
                    context.DashboardWidgets.RemoveRange(context.DashboardWidgets.Where(Function(w) w.DashboardId = dashboardId AndAlso
                        If(userId.HasValue, w.UserId = userId.Value, Not w.UserId.HasValue)))
                Next
                ' The new rows are added after the removals and saved in the same SaveChanges
                ' call. An empty list removes and adds nothing.
                context.DashboardWidgets.AddRange(widgets)
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetDashboardWidgets(dashboardId As Long) As List(Of UserDashboardLoader)
            Using context = CreateContext()
                ' Returns the rows of every user together with the default rows.
                Return _Loaders(context, context.DashboardWidgets.Where(Function(w) w.DashboardId = dashboardId))
            End Using
        End Function

        ''' <summary>
        ''' The dashboard's default widgets (no UserId) and the user's own.
        ''' </summary>
        Public Function GetUserDashboardWidgets(userId As Integer, dashboardId As Integer) As List(Of UserDashboardLoader)
            Using context = CreateContext()
                ' Default rows and the user's own rows come back in one list, ordered only by
                ' Position. Callers tell them apart by UserId.
                Return _Loaders(context, context.DashboardWidgets.Where(Function(w) w.DashboardId = dashboardId AndAlso (Not w.UserId.HasValue OrElse w.UserId = userId)))
            End Using
        End Function
#End Region

        Private Shared Function _Loaders(context As DocuProDB, rows As IQueryable(Of UserDashboardWidgetEntity)) As List(Of UserDashboardLoader)
            ' The inner join drops layout rows whose WidgetId matches no widget. ToList must run
            ' here, because the query was built on the caller's context, which is disposed as soon
            ' as the caller's Using block ends. Rows with equal Position have no defined order.
            Return rows.Join(context.Widgets, Function(d) d.WidgetId, Function(w) w.Id, Function(d, w) New UserDashboardLoader With {
                .DashboardId = d.DashboardId, .WidgetId = d.WidgetId, .WidgetName = w.Name, .InternalKey = w.InternalKey,
                .UserId = d.UserId, .Position = d.Position}).OrderBy(Function(l) l.Position).ToList()
        End Function
    End Class
End Namespace
