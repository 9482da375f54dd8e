Imports System.Data.Entity.Migrations

Namespace DocuProDataAccess.Migrations
    ''' <summary>
    ''' The migrations of DocuProDB; the processors set TargetDatabase and hand it to a DbMigrator.
    ''' </summary>
    Public NotInheritable Class Configuration
        Inherits DbMigrationsConfiguration(Of DocuProDB)

        Public Sub New()
            AutomaticMigrationsEnabled = False
        End Sub
    End Class
End Namespace
