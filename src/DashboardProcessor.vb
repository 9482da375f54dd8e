' Sits between callers and the dashboard and user data layers. Plain reads and deletes pass
' straight through to DashboardDal, while the other methods shape or check the data first. Saving
' runs ValidateDashboard and writes only when no items come back. Dashboard lists are filtered by
' the user's permissions from UserDal. Widget lists can gain a synthetic All category. Both data
' layers are built lazily on first use from the connection string fixed at construction.
Imports DocuProCommon.POCO
Imports DocuProCommon.Entities
Imports DocuProCommon.Criteria
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL

Namespace Processors
    Public Class DashboardProcessor
#Region "Class Variables"
        ''' <summary>
        ''' Both data layers are wrapped in Lazy, so no data-access object is built until a method
        ''' first reads Value. Each constructor sets the wrappers through _InitializeDals.
        ''' </summary>
        Private _userDal As Lazy(Of UserDal)
        Private _dashboardDal As Lazy(Of DashboardDal)
        ''' <summary>
        ''' Set only by the one-argument constructor. Nothing or a whitespace-only value makes the
        ''' loaders fall back to the parameterless data-layer constructors.
        ''' </summary>
        Private ReadOnly _connectionString As String

#End Region


#Region "Constructors"

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
        Public Sub New(connectionString As String)
            ' Assigned before _InitializeDals so that the lazy loaders, which read it on first
            ' use, see this value.
            _connectionString = connectionString
            _InitializeDals()
        End Sub
#End Region
#Region "Public Methods"
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Sub DeleteDashboard(dashboardId As Long)
            _dashboardDal.Value.DeleteDashboard(dashboardId)
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Function DoesDashboardNameExist(dashboardName As String, dashboardIdToIgnore As Integer) As Boolean
            Return _dashboardDal.Value.DoesDashboardNameExist(dashboardName, dashboardIdToIgnore)
        End Function

        ''' <summary>
        ''' Returns the categories from the data layer. When criteria.IncludeAllCategory is set, an
        ''' All category with Id 0 is inserted at index 0. It holds each distinct widget across all
        ''' categories, deduplicated by Id with the first occurrence kept, and sorted by Name. For
        ''' example, category A with widgets 1 and 2 and category B with widgets 2 and 3 yield All
        ''' with widgets 1, 2 and 3, followed by A and B.
        ''' </summary>
        Public Function GetWidgetCategories(criteria As DashboardCriteria) As List(Of WidgetCategory)
            Dim categoryList = _dashboardDal.Value.GetWidgetCategories(criteria)
            If criteria.IncludeAllCategory Then
                Dim allWidgets As New List(Of WidgetEntity)
                For Each category In categoryList
                    For Each widget In category.Widgets
                        Dim currentWidget = allWidgets.SingleOrDefault(Function(item) item.Id = widget.Id)
                        If currentWidget Is Nothing Then
                            allWidgets.Add(widget)
                        End If
                    Next
                Next
                categoryList.Insert(0, New WidgetCategory With {.Name = "All", .Id = 0, .Widgets = allWidgets.OrderBy(Function(item) item.Name).ToList})
            End If
            Return categoryList
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Function GetWidgetIdFromName(widgetName As String) As Integer
            Return _dashboardDal.Value.GetWidgetIdFromName(widgetName)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Function IsWidgetNameUsed(widgetName As String, dashboardId As Long) As Boolean
            Return _dashboardDal.Value.IsWidgetNameUsed(widgetName, dashboardId)
        End Function

        ''' <summary>
        ''' Returns the validation items, and an empty list means the dashboard was written. Id 0
        ''' marks a new dashboard and goes to AddDashboard, while any other Id goes to
        ''' UpdateDashboard. Nothing is written when validation reports a problem.
        ''' </summary>
        Public Function SaveDashboard(ByRef currentDashboard As DashboardEntity) As List(Of ValidationItem)
            Dim validationItems = ValidateDashboard(currentDashboard)
            If Not validationItems.Any Then
                If currentDashboard.Id = 0 Then
                    _dashboardDal.Value.AddDashboard(currentDashboard)
                Else
                    _dashboardDal.Value.UpdateDashboard(currentDashboard)
                End If
            End If
            Return validationItems
        End Function

        ''' <summary>
        ''' An empty or Nothing list calls RemoveDashboardWidgets for the dashboard instead of
        ''' saving, so passing no widgets clears the layout.
        ''' </summary>
        Public Sub SaveUserDashboardWidgets(currentUserDashboardWidgets As List(Of UserDashboardWidgetEntity), dashboardId As Long, userId As Integer?)
            If currentUserDashboardWidgets Is Nothing OrElse currentUserDashboardWidgets.Count = 0 Then
                _dashboardDal.Value.RemoveDashboardWidgets(dashboardId)
            Else
                _dashboardDal.Value.SaveUserDashboardWidgets(currentUserDashboardWidgets)
            End If
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Function GetDashboardWidgets(dashboardId As Long) As List(Of UserDashboardLoader)
            Return _dashboardDal.Value.GetDashboardWidgets(dashboardId)
        End Function

        ''' <summary>
        ''' Builds the user's list from three permission checks. dash_view_shared decides whether
        ''' the data layer includes shared dashboards. dash_view_default_dashboard decides whether
        ''' the entry named County Dashboard is kept. dash_add_dashboard decides whether an Add
        ''' New... entry is appended.
        ''' </summary>
        Public Function GetUserDashboardList(userId As Integer) As List(Of UserDashboard)
            Dim isUserAuthorizedToSeeDefaultDashboard = _userDal.Value.IsUserAuthorized(userId, "dash_view_default_dashboard")
            Dim isUserAuthorizedToSeeSharedDashboards = _userDal.Value.IsUserAuthorized(userId, "dash_view_shared")
            Dim result = _dashboardDal.Value.GetUserDashboardList(userId, isUserAuthorizedToSeeSharedDashboards)
            If Not isUserAuthorizedToSeeDefaultDashboard Then
                result.RemoveAll(Function(x) x.Name = "County Dashboard")
            End If
            ' Sorting happens before the Add New... entry is appended, so that entry stays last
            ' whatever its name, and it carries Id -1.
            result = result.OrderBy(Function(x) x.Name).ToList
            If _userDal.Value.IsUserAuthorized(userId, "dash_add_dashboard") Then
                Dim newDashboard As New UserDashboard With {.Id = -1, .Name = "Add New..."}
                result.Add(newDashboard)
            End If
            Return result
        End Function
        ''' <summary>
        ''' Rows that carry a UserId take precedence. If any exist, rows without a UserId are
        ''' dropped; otherwise all rows are returned. For example, rows with UserId Nothing, Nothing
        ''' and 5 reduce to the single row for 5, while three rows with no UserId are all kept.
        ''' </summary>
        Public Function GetUserDashboardWidgets(userId As Integer, dashboardId As Integer) As List(Of UserDashboardLoader)
            Dim allUserDashboardWidgets = _dashboardDal.Value.GetUserDashboardWidgets(userId, dashboardId)
            If allUserDashboardWidgets.Where(Function(x) x.UserId.HasValue).Any Then
                allUserDashboardWidgets.RemoveAll(Function(x) Not x.UserId.HasValue)
            End If
            Return allUserDashboardWidgets
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Function GetDashboardById(dashboardId As Long) As DashboardEntity
            Return _dashboardDal.Value.GetDashboardById(dashboardId)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
        Public Function GetWidgetIdFromInternalKey(internalId As Integer) As Integer
            Return _dashboardDal.Value.GetWidgetIdFromInternalKey(internalId)
        End Function
#End Region

#Region "Validations"
        ''' <summary>
        ''' Collects error items rather than throwing. A blank name and a name already used by
        ''' another dashboard each add one error, so both can appear together. The existence check
        ''' passes the dashboard's own Id so it does not count itself. CInt throws OverflowException
        ''' if the Long Id exceeds the Integer range.
        ''' </summary>
        Public Function ValidateDashboard(currentDashboard As DashboardEntity) As List(Of ValidationItem)
            Dim validationItems As New List(Of ValidationItem)
            Dim isExistingDashboardNameUsed = _dashboardDal.Value.DoesDashboardNameExist(currentDashboard.Name, CInt(currentDashboard.Id))
            If String.IsNullOrWhiteSpace(currentDashboard.Name) Then
                validationItems.Add(New ValidationItem("Please enter a valid name for the new dashboard.", ErrorSeverity.Error, 0))
            End If
            If isExistingDashboardNameUsed Then
                validationItems.Add(New ValidationItem("A dashboard with that name already exists.  Please enter a different name.", ErrorSeverity.Error, 0))
            End If
            Return validationItems
        End Function
#End Region

#Region "Supporting Methods"
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
        Private Sub _InitializeDals()
            ' The lambdas defer construction until the first Value access, and Lazy's default
            ' thread-safety mode runs each creation once even under concurrent access.
            _dashboardDal = New Lazy(Of DashboardDal)(Function() _LoadDashboardDal)
            _userDal = New Lazy(Of UserDal)(Function() _LoadUserDal)
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
        Private Function _LoadDashboardDal() As DashboardDal
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New DashboardDal()
            Else
                Return New DashboardDal(_connectionString)
            End If
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
        Private Function _LoadUserDal() As UserDal
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New UserDal()
            Else
                Return New UserDal(_connectionString)
            End If
        End Function
#End Region
    End Class
End Namespace
