Imports DocuProCommon.Core
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL

Namespace Processors
    ''' <summary>
    ''' Stores error log entries and records when an error was e-mailed, through an ErrorLogDal
    ''' created on first use.
    ''' </summary>
    Public Class ErrorLogProcessor
#Region "Private Variables"

        ''' <summary>
        ''' Filled by _InitializeDals from both constructors, so it cannot be ReadOnly.
        ''' </summary>
        Private _errorLogDal As Lazy(Of ErrorLogDal)

        ''' <summary>
        ''' Stays Nothing after the parameterless constructor, which sends the DAL factory down its
        ''' parameterless branch.
        ''' </summary>
        Private ReadOnly _connectionString As String
#End Region

#Region "Ctor"
        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Public Sub New(connectionString As String)
            _connectionString = connectionString
            ' The factory reads _connectionString only when the DAL is first needed, not here.
            _InitializeDals()
        End Sub
#End Region

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Private Sub _InitializeDals()
            ' Lazy's default mode is thread-safe: the first Value access from AddErrorLog or
            ' LogEmail builds one DAL, which every later call reuses. An exception from the
            ' factory is cached and rethrown on each later access.
            _errorLogDal = New Lazy(Of ErrorLogDal)(Function() _LoadErrorLogDal())
        End Sub


        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.PoorlyMaintainable)>
        Private Function _LoadErrorLogDal() As ErrorLogDal
            ' A null or blank connection string uses the parameterless ErrorLogDal constructor.
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New ErrorLogDal()
            Else
                Return New ErrorLogDal(_connectionString)
            End If
        End Function

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.Vendor)>
        Public Sub AddErrorLog(ByRef newError As ErrorLogEntity)
            ' Because newError is ByRef, the caller's variable changes if the DAL replaces it
            ' through a ByRef parameter.
            _errorLogDal.Value.AddErrorLog(newError)
        End Sub

        <Attributes.ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.ExternalDependency)>
        Public Sub LogEmail(errorLogId As Integer)
            _errorLogDal.Value.LogEmail(errorLogId)
        End Sub
    End Class
End Namespace
