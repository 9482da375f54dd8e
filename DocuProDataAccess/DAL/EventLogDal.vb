Imports DocuProCommon.Entities
Imports DocuProCommon.Enums

Namespace DocuProDataAccess.DAL
    Public Class EventLogDal
        Inherits DalBase

        ''' <summary>
        ''' The title of the event written when a marriage licence is exported.
        ''' </summary>
        Public Const MarriageLicenseExportTitle As String = "Exported"

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Sub AddEventLogEntity(entry As EventLogEntity)
            SaveEntity(entry, EntityState.Added)
        End Sub

        Public Sub AddEventLogEntities(eventLogs As List(Of EventLogEntity))
            Using context = CreateContext()
                context.EventLogs.AddRange(eventLogs)
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' When the marriage licence was last exported, Nothing when it never was.
        ''' </summary>
        Public Function GetLastExportDateForMarriageLicense(itemId As Integer) As Date?
            Dim marriageLicense As Integer = EventItemTypes.MarriageLicense
            Using context = CreateContext()
                Return context.EventLogs.Where(Function(e) e.ItemType = marriageLicense AndAlso e.ItemId = itemId AndAlso
                    e.Title = MarriageLicenseExportTitle).Max(Function(e) CType(e.EventDateTime, Date?))
            End Using
        End Function
    End Class
End Namespace
