Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Migrations.History
Imports DocuProCommon.Entities
Imports DocuProCommon.Entities.DocuproAuditing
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

        ''' <summary>
        ''' DbContext treats a string containing "=" as a connection string; having no provider
        ''' name, it gets its connection from the default connection factory set in
        ''' DocuProDbConfiguration, so it still reaches MySQL.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' With contextOwnsConnection True, disposing the context also disposes the connection;
        ''' with False the caller keeps it open and must dispose it, which lets one connection or
        ''' transaction serve several contexts.
        ''' </summary>
        Public Sub New(connection As DbConnection, contextOwnsConnection As Boolean)
            MyBase.New(connection, contextOwnsConnection)
        End Sub

        ''' <summary>
        ''' Each DbSet puts its entity type into the model, but the table comes from ToTable in
        ''' OnModelCreating, not from the property name: ErrorLogs maps to table ErrorLog and
        ''' DashboardWidgets holds UserDashboardWidgetEntity rows in table DashboardWidgets.
        ''' </summary>
        Public Property AuditRecords As DbSet(Of AuditRecordEntity)
        Public Property BusinessRegistrations As DbSet(Of BusinessRegistrationEntity)
        Public Property Checkouts As DbSet(Of CheckoutEntity)
        Public Property CustomerGroupMembers As DbSet(Of CustomerGroupMemberEntity)
        Public Property CustomerGroups As DbSet(Of CustomerGroupEntity)
        Public Property CustomerLedger As DbSet(Of CustomerLedgerEntity)
        Public Property Customers As DbSet(Of CustomerEntity)
        Public Property Dashboards As DbSet(Of DashboardEntity)
        Public Property DashboardWidgets As DbSet(Of UserDashboardWidgetEntity)
        Public Property DepartmentInstruments As DbSet(Of DepartmentInstrument)
        Public Property Departments As DbSet(Of Department)
        Public Property Documents As DbSet(Of DocumentEntity)
        Public Property DocumentClasses As DbSet(Of DocumentClassEntity)
        Public Property ErrorLogs As DbSet(Of ErrorLogEntity)
        Public Property EventLogs As DbSet(Of EventLogEntity)
        Public Property ExportProfiles As DbSet(Of ExportProfileEntity)
        Public Property FeeInputs As DbSet(Of FeeInputEntity)
        Public Property FeeItems As DbSet(Of FeeItem)
        Public Property FeeStructures As DbSet(Of FeeStructure)
        Public Property FieldOptions As DbSet(Of FieldOption)
        Public Property Instruments As DbSet(Of InstrumentEntity)
        Public Property Licenses As DbSet(Of LicenseEntity)
        Public Property MenuItems As DbSet(Of MenuItemEntity)
        Public Property Options As DbSet(Of OptionEntity)
        Public Property Receipts As DbSet(Of ReceiptEntity)
        Public Property Registrars As DbSet(Of RegistrarEntity)
        Public Property RolePermissions As DbSet(Of RolePermissionEntity)
        Public Property ServerInfo As DbSet(Of ServerInfoEntity)
        Public Property States As DbSet(Of StateEntity)
        Public Property UserDepartments As DbSet(Of UserDepartmentEntity)
        Public Property UserEmailAddresses As DbSet(Of UserEmailAddressEntity)
        Public Property UserEmailSignatures As DbSet(Of UserEmailSignatureEntity)
        Public Property UserRoles As DbSet(Of UserRoleEntity)
        Public Property Users As DbSet(Of UserEntity)
        Public Property WidgetCategories As DbSet(Of WidgetCategory)
        Public Property Widgets As DbSet(Of WidgetEntity)
        Public Property WorkstationDetails As DbSet(Of WorkstationDetailEntity)
        Public Property ZipCodes As DbSet(Of ZipCodeEntity)

        ''' <summary>
        ''' EF builds and caches the model once per context type, so this runs on first use rather
        ''' than per instance; any mapping change here alters the schema the migrations compare
        ''' against and needs a new migration.
        ''' </summary>
        Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
            ' MySql.Data cannot read the utf8mb3 columns that nvarchar would give on MariaDB.
            modelBuilder.Properties(Of String)().Configure(Sub(c) c.IsUnicode(False))
            ' Tables can also be mapped by an EntityTypeConfiguration(Of T) class anywhere in this assembly.
            modelBuilder.Configurations.AddFromAssembly(GetType(DocuProDB).Assembly)
            ' HasKey is needed wherever the key name does not follow EF's Id or TypeNameId
            ' convention, as with GroupId, ClassId and ProfileID below.
            modelBuilder.Entity(Of AuditRecordEntity)().ToTable("AuditRecords").HasKey(Function(e) e.AuditRecordId)
            modelBuilder.Entity(Of BusinessRegistrationEntity)().ToTable("BusinessRegistrations").HasKey(Function(e) e.BusinessRegistrationId)
            modelBuilder.Entity(Of CheckoutEntity)().ToTable("Checkouts").HasKey(Function(e) e.CheckoutId)
            modelBuilder.Entity(Of CustomerEntity)().ToTable("Customers").HasKey(Function(e) e.CustomerId)
            modelBuilder.Entity(Of CustomerGroupEntity)().ToTable("CustomerGroups").HasKey(Function(e) e.GroupId)
            modelBuilder.Entity(Of CustomerGroupMemberEntity)().ToTable("CustomerGroupMembers").HasKey(Function(e) e.CustomerGroupMemberId)
            modelBuilder.Entity(Of CustomerLedgerEntity)().ToTable("CustomerLedger").HasKey(Function(e) e.CustomerLedgerId)
            modelBuilder.Entity(Of DashboardEntity)().ToTable("Dashboards").HasKey(Function(e) e.Id)
            ' Ignoring Instruments leaves the navigation unmapped: EF neither loads nor saves it
            ' and creates no relationship for it, so department-instrument pairs exist only as
            ' DepartmentInstrument rows.
            modelBuilder.Entity(Of Department)().ToTable("Departments").HasKey(Function(e) e.DepartmentId).Ignore(Function(e) e.Instruments)
            modelBuilder.Entity(Of DepartmentInstrument)().ToTable("DepartmentInstruments").HasKey(Function(e) e.DepartmentInstrumentId)
            modelBuilder.Entity(Of DocumentEntity)().ToTable("Documents").HasKey(Function(e) e.DocumentId)
            modelBuilder.Entity(Of DocumentClassEntity)().ToTable("DocumentClasses").HasKey(Function(e) e.ClassId)
            ' These two tables have singular names, unlike their DbSet properties ErrorLogs and
            ' EventLogs.
            modelBuilder.Entity(Of ErrorLogEntity)().ToTable("ErrorLog").HasKey(Function(e) e.ErrorLogId)
            modelBuilder.Entity(Of EventLogEntity)().ToTable("EventLog").HasKey(Function(e) e.EventLogId)
            modelBuilder.Entity(Of ExportProfileEntity)().ToTable("ExportProfiles").HasKey(Function(e) e.ProfileID)
            modelBuilder.Entity(Of FeeInputEntity)().ToTable("FeeInputs").HasKey(Function(e) e.FeeInputId)
            modelBuilder.Entity(Of FeeItem)().ToTable("FeeItems").HasKey(Function(e) e.FeeItemId)
            ' One-to-many with no navigation back from FeeItem: FeeItem.FeeStructureId is the
            ' required foreign key, and EF6's cascade-delete convention for required relationships
            ' means deleting a fee structure also deletes its fee items.
            modelBuilder.Entity(Of FeeStructure)().ToTable("FeeStructures").HasKey(Function(e) e.FeeStructureId).
                HasMany(Function(e) e.FeeItems).WithRequired().HasForeignKey(Function(e) e.FeeStructureId)
            modelBuilder.Entity(Of FieldOption)().ToTable("FieldOptions").HasKey(Function(e) e.FieldOptionId)
            ' Both collections are left out of the model, so filling them has no effect on
            ' SaveChanges.
            modelBuilder.Entity(Of InstrumentEntity)().ToTable("Instruments").HasKey(Function(e) e.InstrumentId).
                Ignore(Function(e) e.DepartmentInstruments).Ignore(Function(e) e.InstrumentGroups)
            modelBuilder.Entity(Of LicenseEntity)().ToTable("Licenses").HasKey(Function(e) e.LicenseId)
            ' The key is not database-generated, so callers must set MenuItemID before inserting;
            ' a repeated id fails at SaveChanges with a key violation.
            modelBuilder.Entity(Of MenuItemEntity)().ToTable("MenuItems").HasKey(Function(e) e.MenuItemID).
                Property(Function(e) e.MenuItemID).HasDatabaseGeneratedOption(Schema.DatabaseGeneratedOption.None)
            modelBuilder.Entity(Of OptionEntity)().ToTable("Options").HasKey(Function(e) e.OptionId)
            modelBuilder.Entity(Of ReceiptEntity)().ToTable("Receipts").HasKey(Function(e) e.ReceiptId)
            modelBuilder.Entity(Of RegistrarEntity)().ToTable("Registrars").HasKey(Function(e) e.RegistrarId)
            modelBuilder.Entity(Of RolePermissionEntity)().ToTable("RolePermissions").HasKey(Function(e) e.RolePermissionId)
            modelBuilder.Entity(Of ServerInfoEntity)().ToTable("ServerInfo").HasKey(Function(e) e.ServerInfoId)
            modelBuilder.Entity(Of StateEntity)().ToTable("States").HasKey(Function(e) e.StateId)
            modelBuilder.Entity(Of UserDashboardWidgetEntity)().ToTable("DashboardWidgets").HasKey(Function(e) e.Id)
            modelBuilder.Entity(Of UserDepartmentEntity)().ToTable("UserDepartments").HasKey(Function(e) e.UserDepartmentId)
            modelBuilder.Entity(Of UserEmailAddressEntity)().ToTable("UserEmailAddresses").HasKey(Function(e) e.UserEmailAddressId)
            ' Keyed by the user's own id with no generation, so each user has at most one
            ' signature row and inserts must set UserId.
            modelBuilder.Entity(Of UserEmailSignatureEntity)().ToTable("UserEmailSignatures").HasKey(Function(e) e.UserId).
                Property(Function(e) e.UserId).HasDatabaseGeneratedOption(Schema.DatabaseGeneratedOption.None)
            modelBuilder.Entity(Of UserRoleEntity)().ToTable("UserRoles").HasKey(Function(e) e.UserRoleId)
            modelBuilder.Entity(Of UserEntity)().ToTable("Users").HasKey(Function(e) e.UserId)
            modelBuilder.Entity(Of WidgetEntity)().ToTable("Widgets").HasKey(Function(e) e.Id)
            ' Many-to-many with no collection on WidgetEntity: the join table
            ' WidgetCategoryWidgets has columns WidgetCategoryId and WidgetId, and adding a widget
            ' to or removing it from a category's Widgets inserts or deletes a join row on
            ' SaveChanges.
            modelBuilder.Entity(Of WidgetCategory)().ToTable("WidgetCategories").HasKey(Function(e) e.Id).
                HasMany(Function(e) e.Widgets).WithMany().Map(Sub(m) m.ToTable("WidgetCategoryWidgets").MapLeftKey("WidgetCategoryId").MapRightKey("WidgetId"))
            modelBuilder.Entity(Of WorkstationDetailEntity)().ToTable("WorkstationDetails").HasKey(Function(e) e.WorkstationDetailId)
            modelBuilder.Entity(Of ZipCodeEntity)().ToTable("ZipCodes").HasKey(Function(e) e.ZipCodeId)
        End Sub
    End Class

    ''' <summary>
    ''' Points the provider name the processors pass, System.Data.SqlClient, at the MySQL/MariaDB provider.
    ''' </summary>
    Public Class DocuProDbConfiguration
        Inherits DbConfiguration

        ''' <summary>
        ''' Every registration below is keyed on this invariant name, so a connection declared with
        ''' SQL Server's provider name gets the MySQL provider services, factory and migration SQL
        ''' instead.
        ''' </summary>
        Public Const ProviderName As String = "System.Data.SqlClient"

        ' The manifest token of the MySQL provider for MySQL 5.6 and later (MariaDB 10 included); fixed,
        ' so that the model is the same with or without an open connection.
        Public Const ProviderManifestToken As String = "5.6"

        ''' <summary>
        ''' EF creates this through the DbConfigurationType attribute on DocuProDB before that
        ''' context is first used; the Set calls are allowed only in the constructor.
        ''' </summary>
        Public Sub New()
            SetProviderServices(ProviderName, New MySqlProviderServices())
            SetProviderFactory(ProviderName, MySqlClientFactory.Instance)
            ' Migrations emit MySQL DDL through this generator.
            SetMigrationSqlGenerator(ProviderName, Function() New MySqlMigrationSqlGenerator())
            ' The migrations history table is modelled by DocuProHistoryContext, so its text
            ' columns get the same non-Unicode mapping as the model's.
            SetHistoryContext(ProviderName, Function(connection, schema) New DocuProHistoryContext(connection, schema))
            ' Used when EF must build a connection from a string or name that carries no provider,
            ' such as the connection-string constructor above.
            SetDefaultConnectionFactory(New MySqlConnectionFactory())
            ' Without this resolver, EF would open a connection to ask the server for its version
            ' before building the model.
            SetManifestTokenResolver(New FixedManifestTokenResolver())
            ' A null initializer makes EF neither create nor check the database on first use; the
            ' schema comes only from migrations, and a mismatch surfaces as SQL errors on the
            ' first query.
            SetDatabaseInitializer(Of DocuProDB)(Nothing)
        End Sub

        Private Class FixedManifestTokenResolver
            Implements IManifestTokenResolver

            ''' <summary>
            ''' The connection is ignored, so the result is always ProviderManifestToken.
            ''' </summary>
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

        ''' <summary>
        ''' Same signature as the factory lambda registered in DocuProDbConfiguration, which passes
        ''' the migration's connection and default schema.
        ''' </summary>
        Public Sub New(existingConnection As DbConnection, defaultSchema As String)
            MyBase.New(existingConnection, defaultSchema)
        End Sub

        Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
            ' Calling the base first keeps its mapping of the history table; the convention added
            ' after it only makes that table's string columns non-Unicode.
            MyBase.OnModelCreating(modelBuilder)
            modelBuilder.Properties(Of String)().Configure(Sub(c) c.IsUnicode(False))
        End Sub
    End Class
End Namespace
