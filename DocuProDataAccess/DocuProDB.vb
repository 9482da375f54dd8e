Imports System.Data.Common
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Migrations.History
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities
Imports MySql.Data.Entity
Imports MySql.Data.MySqlClient

Namespace DocuProDataAccess
    ''' <summary>
    ''' The EF6 context of the county database. Its model is the schema: the migrations create what it maps.
    ''' </summary>
    <DbConfigurationType(GetType(DocuProDbConfiguration))>
    Public Class DocuProDB
        Inherits DbContext

        ''' <summary>
        ''' By EF's convention, the connection string named DocuProDB in the calling program's config file;
        ''' the migrations replace it with their TargetDatabase.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Sub New(connection As DbConnection, contextOwnsConnection As Boolean)
            MyBase.New(connection, contextOwnsConnection)
        End Sub

        Public Property BusinessRegistrations As DbSet(Of BusinessRegistrationEntity)
        Public Property ErrorLogs As DbSet(Of ErrorLogEntity)
        Public Property FieldOptions As DbSet(Of FieldOption)

        Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
            ' MySql.Data cannot read the utf8mb3 columns that nvarchar would give on MariaDB.
            modelBuilder.Properties(Of String)().Configure(Sub(c) c.IsUnicode(False))
            modelBuilder.Entity(Of BusinessRegistrationEntity)().ToTable("BusinessRegistrations").HasKey(Function(e) e.BusinessRegistrationId)
            modelBuilder.Entity(Of ErrorLogEntity)().ToTable("ErrorLog").HasKey(Function(e) e.ErrorLogId)
            modelBuilder.Entity(Of FieldOption)().ToTable("FieldOptions").HasKey(Function(e) e.FieldOptionId)
        End Sub
    End Class

    ''' <summary>
    ''' Points the provider name the processors pass, System.Data.SqlClient, at the MySQL/MariaDB provider.
    ''' </summary>
    Public Class DocuProDbConfiguration
        Inherits DbConfiguration

        Public Const ProviderName As String = "System.Data.SqlClient"

        ' The manifest token of the MySQL provider for MySQL 5.6 and later (MariaDB 10 included); fixed,
        ' so that the model is the same with or without an open connection.
        Public Const ProviderManifestToken As String = "5.6"

        Public Sub New()
            SetProviderServices(ProviderName, New MySqlProviderServices())
            SetProviderFactory(ProviderName, MySqlClientFactory.Instance)
            SetMigrationSqlGenerator(ProviderName, Function() New MySqlMigrationSqlGenerator())
            SetHistoryContext(ProviderName, Function(connection, schema) New DocuProHistoryContext(connection, schema))
            SetDefaultConnectionFactory(New MySqlConnectionFactory())
            SetManifestTokenResolver(New FixedManifestTokenResolver())
            SetDatabaseInitializer(Of DocuProDB)(Nothing)
        End Sub

        Private Class FixedManifestTokenResolver
            Implements IManifestTokenResolver

            Public Function ResolveManifestToken(connection As DbConnection) As String Implements IManifestTokenResolver.ResolveManifestToken
                Return ProviderManifestToken
            End Function
        End Class
    End Class

    ''' <summary>
    ''' The migrations history table with non-Unicode text columns, for the same reason as the model's.
    ''' </summary>
    Public Class DocuProHistoryContext
        Inherits HistoryContext

        Public Sub New(existingConnection As DbConnection, defaultSchema As String)
            MyBase.New(existingConnection, defaultSchema)
        End Sub

        Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
            MyBase.OnModelCreating(modelBuilder)
            modelBuilder.Properties(Of String)().Configure(Sub(c) c.IsUnicode(False))
        End Sub
    End Class
End Namespace
