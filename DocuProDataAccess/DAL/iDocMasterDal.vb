Imports DocuProCommon.Entities.iDocMaster
Imports DocuProCommon.POCO.iDocMaster
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' The iDoc registry: the counties (where their iDoc databases and images are), users and document alerts.
    ''' </summary>
    Public Class iDocMasterDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Sub AddDocumentAlertHistory(alert As DocumentAlertHistoryEntity)
            SaveEntity(alert, EntityState.Added)
        End Sub

        ''' <summary>
        ''' The customer id of the county, 0 when the key is unknown.
        ''' </summary>
        Public Function GetCustomerId(countyKey As String) As Integer
            Using context = CreateContext()
                Return context.Set(Of CountyEntity)().Where(Function(c) c.CountyKey = countyKey).Select(Function(c) c.CustomerId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The county's registry row (DatabaseServer and DatabaseName locate its iDoc database), Nothing when the key is unknown.
        ''' </summary>
        Public Function GetCountyConnectionInfo(countyKey As String) As CountyEntity
            Using context = CreateContext()
                Return context.Set(Of CountyEntity)().AsNoTracking().FirstOrDefault(Function(c) c.CountyKey = countyKey)
            End Using
        End Function

        Public Function GetCountyImagePath(countyKey As String) As String
            Using context = CreateContext()
                Return context.Set(Of CountyEntity)().Where(Function(c) c.CountyKey = countyKey).Select(Function(c) c.ImagePath).FirstOrDefault()
            End Using
        End Function

        Public Function GetAllDocAlertCounties() As List(Of CountyEntity)
            Using context = CreateContext()
                Return context.Set(Of CountyEntity)().AsNoTracking().Where(Function(c) c.DocumentAlertsEnabled).OrderBy(Function(c) c.Name).ToList()
            End Using
        End Function

        Public Function GetDocumentAlertSettings() As List(Of DocumentAlert)
            Using context = CreateContext()
                Return context.Set(Of DocumentAlert)().AsNoTracking().OrderBy(Function(a) a.DocumentAlertId).ToList()
            End Using
        End Function

        Public Function GetUserById(userId As Integer) As UserEntity
            Using context = CreateContext()
                Dim row = context.Set(Of iDocMasterUserRow)().AsNoTracking().FirstOrDefault(Function(u) u.UserId = userId)
                Return If(row Is Nothing, Nothing, CopyProperties(row, New UserEntity()))
            End Using
        End Function

        ''' <summary>
        ''' When the county's document alerts last ran; Nothing when never or the key is unknown.
        ''' </summary>
        Public Function GetLastDocAlertDate(countyKey As String) As Date?
            Using context = CreateContext()
                Return context.Set(Of CountyEntity)().Where(Function(c) c.CountyKey = countyKey).Select(Function(c) c.LastDocAlertDate).FirstOrDefault()
            End Using
        End Function

        Public Sub SetLastDocAlertDate(countyKey As String, lastDate As Date)
            Using context = CreateContext()
                For Each county In context.Set(Of CountyEntity)().Where(Function(c) c.CountyKey = countyKey)
                    county.LastDocAlertDate = lastDate
                Next
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
