Imports DocuProCommon.POCO

Namespace DocuProDataAccess.Migrations
    ''' <summary>
    ''' Release 2019.2.6.1: the record sync queue. Its tables are part of the model that Initial creates, so
    ''' this migration only marks that a database has them (UtilitiesProcessor.DoesDatabaseHaveRecordSyncQueueTables).
    ''' </summary>
    Public Class _2019_2_6_1
        Inherits ModelMigration

        Public Overrides ReadOnly Property Id As String
            Get
                Return "201903070004529_2019_2_6_1"
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateDescriptions As List(Of DBUpdate)
            Get
                Return New List(Of DBUpdate) From {New DBUpdate("Adds the record sync queue.")}
            End Get
        End Property

        Public Overrides Sub Up()
        End Sub
    End Class
End Namespace
