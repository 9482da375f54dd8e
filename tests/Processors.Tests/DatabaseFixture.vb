Imports DocuProDataAccess
Imports MySql.Data.MySqlClient

Namespace Processors.Tests
    ''' <summary>
    ''' A new, empty MariaDB database with the migrations applied, dropped when the tests end.
    ''' The server comes from DOCUPRO_TEST_SERVER (a connection string without a database), else the local one.
    ''' </summary>
    Public Class DatabaseFixture
        Implements IDisposable

        Public ReadOnly ServerConnectionString As String = If(Environment.GetEnvironmentVariable("DOCUPRO_TEST_SERVER"),
            "Server=127.0.0.1;Port=3306;User ID=docupro;Password=docupro")
        Public ReadOnly DatabaseName As String = "docupro_test_" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Public ReadOnly ConnectionString As String

        Public Sub New()
            ConnectionString = CreateEmptyDatabase(DatabaseName)
            Call New UtilitiesProcessor(ConnectionString).PerformDatabaseMigrations()
        End Sub

        ''' <summary>
        ''' Creates the database and returns its connection string.
        ''' </summary>
        Public Function CreateEmptyDatabase(name As String) As String
            Execute($"CREATE DATABASE `{name}`")
            Return $"{ServerConnectionString};Database={name}"
        End Function

        ''' <summary>
        ''' Runs the test on a migrated database of its own (for tests that set office options or take every row of a
        ''' table), dropped afterwards.
        ''' </summary>
        Public Sub WithOwnDatabase(test As Action(Of String))
            Dim name = DatabaseName & "_" & Guid.NewGuid().ToString("N").Substring(0, 6)
            Dim connectionString = CreateEmptyDatabase(name)
            Try
                Call New UtilitiesProcessor(connectionString).PerformDatabaseMigrations()
                test(connectionString)
            Finally
                Execute($"DROP DATABASE `{name}`")
            End Try
        End Sub

        ''' <summary>
        ''' Inserts the rows, each into the table of its type; their new ids are written back.
        ''' </summary>
        Public Sub Insert(ParamArray rows As Object())
            InsertInto(ConnectionString, rows)
        End Sub

        Public Sub InsertInto(connectionString As String, ParamArray rows As Object())
            Using context As New DocuProDB(connectionString)
                For Each row In rows
                    context.Set(row.GetType()).Add(row)
                Next
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Makes this database the config file's DocuProDB, which the processors made with New() read. Mono reads the
        ''' file once and ignores RefreshSection, but keeps its connection strings in a writable collection.
        ''' </summary>
        Public Sub PutInConfigFile()
            Dim settings = System.Configuration.ConfigurationManager.ConnectionStrings
            settings.Remove(DAL.DalBase.ConnectionStringName)
            settings.Add(New System.Configuration.ConnectionStringSettings(DAL.DalBase.ConnectionStringName, ConnectionString, "System.Data.SqlClient"))
        End Sub

        Public Sub Execute(sql As String)
            Using connection As New MySqlConnection(ServerConnectionString), command As New MySqlCommand(sql, connection)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Execute($"DROP DATABASE IF EXISTS `{DatabaseName}`")
        End Sub
    End Class

    <CollectionDefinition("Database")>
    Public Class DatabaseCollection
        Implements ICollectionFixture(Of DatabaseFixture)
    End Class
End Namespace
