' Wraps a lazily created iDocMasterDal and exposes per-county lookups keyed by countyKey: customer
' id, image path, last document alert date and connection details. GetCountyConnectionString turns
' the stored server and database name into a SQL Server connection string with a fixed SQL login.
' The remaining methods forward alert settings, alert history, counties and users straight to the
' data layer.
Imports DocuProCommon.Entities.iDocMaster
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL
Imports System.Data.SqlClient

Namespace Processors
Public Class iDocMasterProcessor
#Region "Class Variables"
    Private _iDocMasterDal As Lazy(Of iDocMasterDal)
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' SQL login applied by GetCountyConnectionString to every county connection string, so all
    ''' counties share the same credentials.
    ''' </summary>
    Private Const county_db_user_id As String = "DocuProServer"
    Private Const county_db_password As String = "PASSWORD_PLACEHOLDER"
#End Region


#Region "Constructors"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Public Sub New()
        _InitializeDals()
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Public Sub New(connectionString As String)
        _connectionString = connectionString
        _InitializeDals()
    End Sub
#End Region
#Region "Private Methods"
    '  ---------------------- Supporting Methods --------------------------
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Private Sub _InitializeDals()
        ' The loader runs on the first Value access, by which time the constructor has already set
        ' any connection string.
        _iDocMasterDal = New Lazy(Of iDocMasterDal)(Function() _LoadiDocMasterDal())
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ProcessorDalAssignmentNotNecessary)>
    Private Function _LoadiDocMasterDal() As iDocMasterDal
        If String.IsNullOrWhiteSpace(_connectionString) Then
            Return New iDocMasterDal()
        Else
            Return New iDocMasterDal(_connectionString)
        End If
    End Function
#End Region

#Region "Public Methods"
    Public Sub AddDocumentAlertHistory(documentAlert As DocumentAlertHistoryEntity)
        _iDocMasterDal.Value.AddDocumentAlertHistory(documentAlert)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
    Public Function GetCustomerId(countyKey As String) As Integer
        Return _iDocMasterDal.Value.GetCustomerId(countyKey)
    End Function

    ''' <summary>
    ''' Returns an empty string, not Nothing, when the data layer finds no connection info for the
    ''' county, so callers need to test for an empty value. Otherwise the server and database come
    ''' from the stored info, integrated security is turned off and the fixed login is applied.
    ''' SqlConnectionStringBuilder then produces the final text and handles quoting of each value.
    ''' </summary>
    Public Function GetCountyConnectionString(countyKey As String) As String
        Dim connectionString = String.Empty
        Dim connInfo = _iDocMasterDal.Value.GetCountyConnectionInfo(countyKey)
        If Not connInfo Is Nothing Then
            Dim csb As New SqlConnectionStringBuilder With {
                .DataSource = connInfo.DatabaseServer,
                .IntegratedSecurity = False,
                .InitialCatalog = connInfo.DatabaseName,
                .UserID = iDocMasterProcessor.county_db_user_id,
                .Password = iDocMasterProcessor.county_db_password
            }
            connectionString = csb.ConnectionString
        End If
        Return connectionString
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SimpleGetOrDelete)>
    Public Function GetCountyImagePath(countyKey As String) As String
        Return _iDocMasterDal.Value.GetCountyImagePath(countyKey)
    End Function

    Public Function GetAllDocAlertCounties() As List(Of CountyEntity)
        Return _iDocMasterDal.Value.GetAllDocAlertCounties()
    End Function

    Public Function GetDocumentAlertSettings() As List(Of DocuProCommon.POCO.iDocMaster.DocumentAlert)
        Return _iDocMasterDal.Value.GetDocumentAlertSettings()
    End Function

    Public Function GetUserById(userId As Integer) As UserEntity
        Return _iDocMasterDal.Value.GetUserById(userId)
    End Function

    ''' <summary>
    ''' The nullable Date lets the data layer report a county with no stored date as Nothing.
    ''' </summary>
    Public Function GetLastDocAlertDate(countyKey As String) As Date?
        Return _iDocMasterDal.Value.GetLastDocAlertDate(countyKey)
    End Function

    Public Sub SetLastDocAlertDate(countyKey As String, lastDate As Date)
        _iDocMasterDal.Value.SetLastDocAlertDate(countyKey, lastDate)
    End Sub

#End Region
End Class
End Namespace
