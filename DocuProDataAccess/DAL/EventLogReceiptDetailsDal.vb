Imports DocuProCommon.Entities

Namespace DocuProDataAccess.DAL
    Public Class EventLogReceiptDetailsDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Inserts the note; its new id is written back.
        ''' </summary>
        Public Sub InsertLog(entry As EventLogReceiptDetailsEntity)
            SaveEntity(entry, EntityState.Added)
        End Sub
    End Class
End Namespace
