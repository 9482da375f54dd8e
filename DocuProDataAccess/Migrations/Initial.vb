Imports DocuProCommon.POCO

Namespace DocuProDataAccess.Migrations
    ''' <summary>
    ''' Creates the whole schema of the current model on an empty database, then the stored procedures.
    ''' </summary>
    Public Class Initial
        Inherits ModelMigration

        Public Overrides ReadOnly Property Id As String
            Get
                ' Migrations are ordered by Id, so this timestamp sorts before later Ids such as
                ' 201903070004529_2019_2_6_1.
                Return "201701010000000_Initial"
            End Get
        End Property

        Public Overrides ReadOnly Property UpdateDescriptions As List(Of DBUpdate)
            Get
                Return New List(Of DBUpdate) From {New DBUpdate("Creates the DocuPro database tables.")}
            End Get
        End Property

        Public Overrides Sub Up()
            ' The tables are created before the embedded procedure scripts run, so those scripts
            ' can refer to them.
            Sql(CreateSchemaScript())
            For Each script In GetSchemaObjectScripts()
                Sql(script)
            Next
        End Sub

        Public Overrides Sub Down()
            ' Foreign key checks are turned off so tables can be dropped in metadata order
            ' whatever references link them, and they are turned back on afterwards.
            Sql("SET FOREIGN_KEY_CHECKS = 0")
            For Each table In GetModelTables()
                DropTable(table)
            Next
            Sql("SET FOREIGN_KEY_CHECKS = 1")
        End Sub
    End Class
End Namespace
