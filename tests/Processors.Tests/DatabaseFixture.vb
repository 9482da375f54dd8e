Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Migrations
Imports DocuProDataAccess.Migrations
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
            ConnectionString = $"{ServerConnectionString};Database={DatabaseName}"
            Execute($"CREATE DATABASE `{DatabaseName}`")
            Dim configuration As New Configuration()
            configuration.TargetDatabase = New DbConnectionInfo(ConnectionString, "System.Data.SqlClient")
            Call New DbMigrator(configuration).Update()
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
