Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    Public Class ErrorLogDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Inserts the row; its new id is written back into the entity.
        ''' </summary>
        Public Sub AddErrorLog(entity As ErrorLogEntity)
            Using context = CreateContext()
                context.ErrorLogs.Add(entity)
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Marks the error as e-mailed, now.
        ''' </summary>
        Public Sub LogEmail(errorLogId As Integer)
            Using context = CreateContext()
                Dim entity = context.ErrorLogs.Find(errorLogId)
                If entity Is Nothing Then Return
                entity.Emailed = True
                entity.EmailedDate = Date.Now
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
