Imports System.Globalization
Imports System.IO
Imports System.Text
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess.Entities
Imports MySql.Data.MySqlClient

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Most methods go through the Entity Framework context. The database-administration methods
    ''' instead open a MySqlConnection of their own through _OpenConnection and send SQL text built
    ''' with _QuoteName and _SqlLiteral.
    ''' </summary>
    Public Class UtilitiesDal
        Inherits DalBase

        ''' <summary>
        ''' The user name of the built-in account that automatic work is logged under.
        ''' </summary>
        Public Const SystemUserName As String = "system"

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

#Region "Event log"
        Public Sub AddEventLog(eventLogArgs As EventLogArgs)
            ' EntryDateTime comes from the caller, while EventDateTime is stamped here with the
            ' local clock, so the two can differ.
            SaveEntity(New EventLogEntity With {.Title = eventLogArgs.Title, .Details = eventLogArgs.Details,
                .ItemType = eventLogArgs.ItemType, .ItemId = eventLogArgs.ItemId, .UserId = eventLogArgs.UserId,
                .Workstation = eventLogArgs.Workstation, .EntryDateTime = eventLogArgs.EntryDateTime, .EventDateTime = Date.Now}, EntityState.Added)
        End Sub
#End Region

#Region "Zip codes"
        Public Sub AddZipCode(zipCode As ZipCodeEntity)
            SaveEntity(zipCode, EntityState.Added)
        End Sub

        Public Sub UpdateZipCode(zipCode As ZipCodeEntity)
            SaveEntity(zipCode, EntityState.Modified)
        End Sub

        Public Sub DeleteZipCode(zipCode As ZipCodeEntity)
            SaveEntity(zipCode, EntityState.Deleted)
        End Sub

        ''' <summary>
        ''' True when a row other than zipCodeIdToExclude has the same code (-1 excludes none).
        ''' </summary>
        Public Function IsZipCodeInUse(zipCode As ZipCodeEntity, zipCodeIdToExclude As Integer) As Boolean
            ' Example: editing the row with ZipCodeId 7 passes 7, so that row's own code does not
            ' count and any other row with the code gives True. A new row passes -1, so every row
            ' with the code counts.
            Dim code = zipCode.Code
            Return AnyRow(Of ZipCodeEntity)(Function(z) z.Code = code AndAlso z.ZipCodeId <> zipCodeIdToExclude)
        End Function

        Public Function GetZipCodeEntity(zipCode As String) As ZipCodeEntity
            Using context = CreateContext()
                ' This is an untracked read, and it returns Nothing when the code is unknown.
                Return context.ZipCodes.AsNoTracking().FirstOrDefault(Function(z) z.Code = zipCode)
            End Using
        End Function

        Public Function GetZipCodes() As List(Of ZipCodeEntity)
            Using context = CreateContext()
                Return context.ZipCodes.AsNoTracking().OrderBy(Function(z) z.Code).ToList()
            End Using
        End Function
#End Region

#Region "Export profiles"
        Public Function GetEpxortProfile(profileId As Integer) As ExportProfileEntity
            Using context = CreateContext()
                ' The result is Nothing when no profile has that id.
                Return context.ExportProfiles.AsNoTracking().FirstOrDefault(Function(p) p.ProfileID = profileId)
            End Using
        End Function

        ''' <summary>
        ''' Inserts the profile; its new ProfileID is written back.
        ''' </summary>
        Public Sub AddExportProfile(profile As ExportProfileEntity)
            SaveEntity(profile, EntityState.Added)
        End Sub

        Public Sub DeleteExportProfile(profileId As Integer)
            ' Deletion is by id, and an unknown id deletes nothing.
            DeleteRows(Of ExportProfileEntity)(Function(p) p.ProfileID = profileId)
        End Sub

        Public Function DoesExportProfileExistForWorkstation(profileName As String, workstationName As String) As Boolean
            ' Names are checked only within one workstation, so the same name may exist on
            ' different workstations.
            Return AnyRow(Of ExportProfileEntity)(Function(p) p.Name = profileName AndAlso p.Workstation = workstationName)
        End Function

        Public Function GetExportProfileComboBoxItems(criteria As ExportProfileCriteria) As List(Of StandardComboBoxItem)
            ' With criteria Nothing or a blank WorkstationName, the list holds every workstation's
            ' profiles.
            Dim workstation = criteria?.WorkstationName
            Using context = CreateContext()
                Dim profiles = context.ExportProfiles.AsQueryable()
                If Not String.IsNullOrWhiteSpace(workstation) Then profiles = profiles.Where(Function(p) p.Workstation = workstation)
                Return profiles.OrderBy(Function(p) p.Name).AsEnumerable().Select(Function(p) New StandardComboBoxItem(p.ProfileID, p.Name)).ToList()
            End Using
        End Function

        Public Sub UpdateExportProfileLastExportDateTime(profileId As Integer, dateTime As Date)
            Using context = CreateContext()
                Dim profile = context.ExportProfiles.Find(profileId)
                ' An unknown id is ignored without an error.
                If profile Is Nothing Then Return
                profile.LastExport = dateTime
                context.SaveChanges()
            End Using
        End Sub
#End Region

#Region "Lookup lists"
        Public Function GetClassComboBoxItems() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Return context.DocumentClasses.OrderBy(Function(c) c.Name).AsEnumerable().Select(Function(c) New StandardComboBoxItem(c.ClassId, c.Name)).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The code and maximum length of every fee input that has one.
        ''' </summary>
        Public Function GetFeeInputLengths() As List(Of StringIntegerContainer)
            Using context = CreateContext()
                ' The Where keeps only rows with a MaxLength, so MaxLength.Value cannot throw in
                ' the projection.
                Return context.FeeInputs.Where(Function(f) f.MaxLength.HasValue).OrderBy(Function(f) f.Code).AsEnumerable().
                    Select(Function(f) New StringIntegerContainer With {.StringValue = f.Code, .IntegerValue = f.MaxLength.Value}).ToList()
            End Using
        End Function

        Public Function GetStateEntity(criteria As StateCriteria) As StateEntity
            Using context = CreateContext()
                ' criteria must not be Nothing. Each filter that is set adds an AND condition, so
                ' all given values must match one state. With none set, the first state the
                ' database returns comes back.
                Dim states = context.States.AsNoTracking()
                If criteria.StateId.HasValue Then
                    ' The id is copied to a local, so the query compares against a plain Integer
                    ' instead of the Nullable's Value.
                    Dim id = criteria.StateId.Value
                    states = states.Where(Function(s) s.StateId = id)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.Abbreviation) Then states = states.Where(Function(s) s.Abbreviation = criteria.Abbreviation)
                If Not String.IsNullOrWhiteSpace(criteria.Name) Then states = states.Where(Function(s) s.Name = criteria.Name)
                Return states.FirstOrDefault()
            End Using
        End Function

        Public Function GetStatesForSelection() As List(Of StandardComboBoxItem)
            Using context = CreateContext()
                Return context.States.OrderBy(Function(s) s.Name).AsEnumerable().Select(Function(s) New StandardComboBoxItem(s.StateId, s.Name)).ToList()
            End Using
        End Function

        Public Function GetStatesForSelection_AbbreviationAndName() As List(Of StateDropDownItem)
            Using context = CreateContext()
                Return context.States.OrderBy(Function(s) s.Name).AsEnumerable().
                    Select(Function(s) New StateDropDownItem With {.StateId = s.StateId, .Abbreviation = s.Abbreviation, .Name = s.Name}).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The id of the built-in system user, 0 when there is none.
        ''' </summary>
        Public Function GetSystemUserId() As Integer
            Using context = CreateContext()
                ' The user is looked up by the SystemUserName constant, and only the id is read.
                Return context.Users.Where(Function(u) u.UserName = SystemUserName).Select(Function(u) u.UserId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The registrar in office on the date (today when Nothing), "" when none was.
        ''' </summary>
        Public Function GetRegistrarOnDate(targetDate As Date?) As String
            ' The time of day is dropped, so a term that starts on the date counts.
            Dim onDate = If(targetDate, Date.Today).Date
            Using context = CreateContext()
                ' A registrar with no EndDate is still in office. When terms overlap on the date,
                ' the one with the latest StartDate wins.
                Return If(context.Registrars.Where(Function(r) r.StartDate <= onDate AndAlso (Not r.EndDate.HasValue OrElse r.EndDate.Value >= onDate)).
                    OrderByDescending(Function(r) r.StartDate).Select(Function(r) r.Name).FirstOrDefault(), String.Empty)
            End Using
        End Function
#End Region

#Region "Menus and licences"
        Public Function GetMenuItemEntities() As List(Of MenuItemEntity)
            Using context = CreateContext()
                ' The items are ordered by id and read untracked.
                Return context.MenuItems.AsNoTracking().OrderBy(Function(m) m.MenuItemID).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The type of the menu item with that display text, None when there is no such item.
        ''' </summary>
        Public Function GetMenuItemTypeFromDescription(shortcutText As String) As MenuItemTypes
            Using context = CreateContext()
                Return CType(context.MenuItems.Where(Function(m) m.DisplayText = shortcutText).Select(Function(m) m.MenuItemTypeID).FirstOrDefault(), MenuItemTypes)
            End Using
        End Function

        ''' <summary>
        ''' Days left on the module's licence for that server and database, or the override days where they are more.
        ''' </summary>
        Public Function GetLicenseDaysRemaining(moduleKey As String, overrideDays As Integer, server As String, database As String) As Integer
            Using context = CreateContext()
                ' Max runs over a nullable projection, so no matching licence gives Nothing
                ' instead of an exception. With several licences, the latest expiration counts.
                Dim expiration = context.Licenses.Where(Function(l) l.ModuleKey = moduleKey AndAlso l.ServerName = server AndAlso l.DatabaseName = database).
                    Select(Function(l) CType(l.ExpirationDate, Date?)).Max()
                ' Days are counted from today's local date. Example: a licence expiring in 10 days
                ' gives 30 with overrideDays 30 and 10 with overrideDays 0. A licence expired 5
                ' days ago gives -5, which an overrideDays of 0 raises to 0, the same as having no
                ' licence.
                Dim licensedDays = If(expiration.HasValue, CInt((expiration.Value.Date - Date.Today).TotalDays), 0)
                Return Math.Max(licensedDays, overrideDays)
            End Using
        End Function
#End Region

#Region "Server and workstations"
        Public Function GetNumberOfMigrationsRan() As Integer
            Using context = CreateContext()
                ' __MigrationHistory is Entity Framework's table of applied migrations, with one
                ' row each. MySQL's COUNT(*) is a BIGINT, hence the Long read and the CInt.
                Return CInt(context.Database.SqlQuery(Of Long)("SELECT COUNT(*) FROM `__MigrationHistory`").Single())
            End Using
        End Function

        Public Function GetServerDateAndTime() As Date
            Using context = CreateContext()
                ' This is the database server's clock, not this machine's.
                Return context.Database.SqlQuery(Of Date)("SELECT NOW()").Single()
            End Using
        End Function

        Public Function GetSqlServerVersionInfo() As String
            Using context = CreateContext()
                ' VERSION() returns the MySQL server's version string.
                Return context.Database.SqlQuery(Of String)("SELECT VERSION()").Single()
            End Using
        End Function

        Public Function DoesServerInfoRecordExists() As Boolean
            Using context = CreateContext()
                Return context.ServerInfo.Any()
            End Using
        End Function

        Public Sub UpdateDocuProServerInfo(args As DPServerInfoArgs)
            Using context = CreateContext()
                ' This updates the row with the lowest ServerInfoId. First throws when the table
                ' is empty, so DoesServerInfoRecordExists decides between this method and
                ' AddDocuProServerInfo.
                _CopyServerInfo(args, context.ServerInfo.OrderBy(Function(s) s.ServerInfoId).First())
                context.SaveChanges()
            End Using
        End Sub

        Public Sub AddDocuProServerInfo(args As DPServerInfoArgs)
            Using context = CreateContext()
                ' _CopyServerInfo returns the row it fills, so the new entity can be added inline.
                context.ServerInfo.Add(_CopyServerInfo(args, New ServerInfoEntity()))
                context.SaveChanges()
            End Using
        End Sub

        Public Function DoesWorkstationInformationRecordExist(windowsUser As String, workstationName As String) As Boolean
            ' A record is keyed by the Windows user and the workstation together.
            Return AnyRow(Of WorkstationDetailEntity)(Function(w) w.WindowsUser = windowsUser AndAlso w.WorkstationName = workstationName)
        End Function

        Public Sub UpdateWorkstationDetails(args As UpdateWorkstationDetailsArgs)
            Using context = CreateContext()
                ' First throws when no record has that pair, so
                ' DoesWorkstationInformationRecordExist decides between this method and
                ' AddWorkstationDetails.
                _CopyWorkstationDetails(args, context.WorkstationDetails.First(Function(w) w.WindowsUser = args.WindowsUser AndAlso w.WorkstationName = args.WorkstationName))
                context.SaveChanges()
            End Using
        End Sub

        Public Sub AddWorkstationDetails(args As UpdateWorkstationDetailsArgs)
            Using context = CreateContext()
                context.WorkstationDetails.Add(_CopyWorkstationDetails(args, New WorkstationDetailEntity()))
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetWorkstationNames() As List(Of String)
            Using context = CreateContext()
                ' Distinct is needed because the same workstation can have a record for each
                ' Windows user.
                Return context.WorkstationDetails.Select(Function(w) w.WorkstationName).Distinct().OrderBy(Function(n) n).ToList()
            End Using
        End Function
#End Region

#Region "Database administration"
        ''' <summary>
        ''' Writes a SQL dump of the database (every table's definition and rows) into the folder, as
        ''' "{databaseName}_{docuproVersion}_{yyyyMMdd_HHmmss}.sql".
        ''' </summary>
        Public Sub BackupDatabase(uncInstallPath As String, databaseName As String, docuproVersion As String)
            ' The time stamp makes file names unique to the second. An existing file of the same
            ' name is overwritten, and the text is UTF-8 with no byte-order mark.
            Dim fileName = Path.Combine(uncInstallPath, $"{databaseName}_{docuproVersion}_{Date.Now:yyyyMMdd_HHmmss}.sql")
            Using connection = _OpenConnection(), writer As New StreamWriter(fileName, False, New UTF8Encoding(False))
                ' The quoted database name is used only to read the tables. The written statements
                ' use bare table names, so a restore goes into whatever database the session is
                ' using.
                Dim database = _QuoteName(databaseName)
                writer.WriteLine($"-- Backup of {databaseName}, version {docuproVersion}, {Date.Now:yyyy-MM-dd HH:mm:ss}")
                Using command As New MySqlCommand("SELECT @@SESSION.sql_mode", connection)
                    ' SHOW CREATE TABLE quotes names as the session's mode says; the restore needs the same mode.
                    writer.WriteLine($"SET SESSION sql_mode = {_SqlLiteral(command.ExecuteScalar())};")
                End Using
                ' Foreign key checks are off during the restore, so tables can be dropped, created
                ' and filled in alphabetical order whatever their references.
                writer.WriteLine("SET FOREIGN_KEY_CHECKS = 0;")
                ' _BaseTables reads the whole list before the loop. One MySqlConnection can have
                ' only one open reader, and each table needs its own commands.
                For Each table In _BaseTables(connection, databaseName)
                    Dim name = $"{database}.{_QuoteName(table)}"
                    Using command As New MySqlCommand($"SHOW CREATE TABLE {name}", connection), reader = command.ExecuteReader()
                        ' Column 1 of SHOW CREATE TABLE holds the CREATE TABLE statement, and
                        ' column 0 holds the table name.
                        reader.Read()
                        writer.WriteLine($"DROP TABLE IF EXISTS {_QuoteName(table)};")
                        writer.WriteLine(reader.GetString(1) & ";")
                    End Using
                    Using command As New MySqlCommand($"SELECT * FROM {name}", connection), reader = command.ExecuteReader()
                        While reader.Read()
                            ' Values are written in column order with no column list, which
                            ' matches the CREATE TABLE written just above.
                            Dim values = Enumerable.Range(0, reader.FieldCount).Select(Function(i) _SqlLiteral(reader.GetValue(i)))
                            writer.WriteLine($"INSERT INTO {_QuoteName(table)} VALUES ({String.Join(", ", values)});")
                        End While
                    End Using
                Next
                writer.WriteLine("SET FOREIGN_KEY_CHECKS = 1;")
            End Using
        End Sub

        ''' <summary>
        ''' Rebuilds every table of the database with its indexes (OPTIMIZE TABLE).
        ''' </summary>
        Public Sub RebuildDatabaseIndexes()
            Using connection = _OpenConnection()
                ' connection.Database is the database named in the connection string, and
                ' _BaseTables skips views.
                For Each table In _BaseTables(connection, connection.Database)
                    Using command As New MySqlCommand($"OPTIMIZE TABLE {_QuoteName(table)}", connection)
                        ' OPTIMIZE TABLE returns a result set of status rows, which
                        ' ExecuteNonQuery discards.
                        command.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Creates (enabled) or drops the trigger "{tableName}_audit", which writes an AuditRecords row for each
        ''' field that an update of the table changes.
        ''' </summary>
        Public Sub SetAuditingTrigger(tableName As String, enabled As Boolean)
            Using connection = _OpenConnection()
                ' Dropping first lets the method run again, and a re-enable builds the trigger
                ' from the table's current columns.
                _Execute(connection, $"DROP TRIGGER IF EXISTS {_QuoteName(tableName & "_audit")}")
                If Not enabled Then Return

                Dim columns As New List(Of String)
                Dim keyColumn As String = Nothing
                ' The table is looked up in the connection's current database, and the columns
                ' come in table order.
                Using command As New MySqlCommand("SELECT COLUMN_NAME, COLUMN_KEY FROM information_schema.COLUMNS " &
                        "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @table ORDER BY ORDINAL_POSITION", connection)
                    command.Parameters.AddWithValue("@table", tableName)
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            columns.Add(reader.GetString(0))
                            ' Only the first primary-key column is kept, so for a composite key
                            ' the audit rows identify the row by that column alone.
                            If keyColumn Is Nothing AndAlso reader.GetString(1) = "PRI" Then keyColumn = reader.GetString(0)
                        End While
                    End Using
                End Using
                ' No columns means there is no such table here. By this point the old trigger has
                ' already been dropped.
                If columns.Count = 0 Then Throw New ArgumentException($"There is no table {tableName}.", NameOf(tableName))

                Dim body As New StringBuilder()
                For Each column In columns
                    ' <=> is MySQL's NULL-safe comparison, so a change from or to NULL is logged
                    ' and an unchanged NULL is not. Each changed column writes its own
                    ' AuditRecords row. The row holds the new value, the key value (or NULL when
                    ' the table has no primary key) and the MySQL account from CURRENT_USER().
                    body.AppendLine($"IF NOT (OLD.{_QuoteName(column)} <=> NEW.{_QuoteName(column)}) THEN " &
                        "INSERT INTO AuditRecords (DatabaseName, TableName, FieldName, NewValue, IdentifyingField, UserName, UpdateDate, TypeId) " &
                        $"VALUES (DATABASE(), {_SqlLiteral(tableName)}, {_SqlLiteral(column)}, NEW.{_QuoteName(column)}, " &
                        $"{If(keyColumn Is Nothing, "NULL", "NEW." & _QuoteName(keyColumn))}, CURRENT_USER(), NOW(), 2); END IF;")
                Next
                ' The BEGIN ... END block goes to the server as one statement, so no DELIMITER
                ' change is needed, unlike in the mysql command-line client.
                _Execute(connection, $"CREATE TRIGGER {_QuoteName(tableName & "_audit")} AFTER UPDATE ON {_QuoteName(tableName)} " &
                    $"FOR EACH ROW BEGIN{vbLf}{body}END")
            End Using
        End Sub
#End Region

#Region "Helpers"

        Private Shared Function _CopyServerInfo(args As DPServerInfoArgs, row As ServerInfoEntity) As ServerInfoEntity
            ' UpdatedDate is this machine's local time.
            row.CountyID = args.CountyID
            row.ServerName = args.ServerName
            row.SQLServerVersion = args.SQLServerVersion
            row.UpdatedDate = Date.Now
            Return row
        End Function

        Private Shared Function _CopyWorkstationDetails(args As UpdateWorkstationDetailsArgs, row As WorkstationDetailEntity) As WorkstationDetailEntity
            ' UpdatedDate is set after the copy, so it wins over any value copied under that name.
            CopyProperties(args, row)
            row.UpdatedDate = Date.Now
            Return row
        End Function

        ''' <summary>
        ''' An open connection whose results come as utf8mb4: MySql.Data 6.9 cannot read the utf8mb3 text of
        ''' the server's own tables (information_schema, SHOW CREATE TABLE) otherwise.
        ''' </summary>
        Private Function _OpenConnection() As MySqlConnection
            ' The connection is opened here and returned open. The caller owns it and disposes it
            ' with Using.
            Dim connection As New MySqlConnection(ConnectionString)
            connection.Open()
            _Execute(connection, "SET character_set_results = utf8mb4")
            Return connection
        End Function

        Private Shared Function _BaseTables(connection As MySqlConnection, databaseName As String) As List(Of String)
            Dim tables As New List(Of String)
            ' TABLE_TYPE 'BASE TABLE' leaves out views, and the names come back sorted. The list
            ' is filled completely, so the reader is closed before callers issue further commands.
            Using command As New MySqlCommand("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = @database " &
                    "AND TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_NAME", connection)
                command.Parameters.AddWithValue("@database", databaseName)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        tables.Add(reader.GetString(0))
                    End While
                End Using
            End Using
            Return tables
        End Function

        Private Shared Sub _Execute(connection As MySqlConnection, sql As String)
            Using command As New MySqlCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function _QuoteName(name As String) As String
            ' A backtick inside the name is doubled, so a`b becomes `a``b` and cannot end the
            ' quoted name early.
            Return "`" & name.Replace("`", "``") & "`"
        End Function

        ''' <summary>
        ''' A value as a MySQL literal, for the dump file and the trigger's text.
        ''' </summary>
        Private Shared Function _SqlLiteral(value As Object) As String
            ' Select Case True takes the first case that holds, so the order matters: Date is
            ' IFormattable and must be caught before the numeric case.
            Select Case True
                Case value Is Nothing OrElse TypeOf value Is DBNull
                    Return "NULL"
                Case TypeOf value Is Boolean
                    Return If(CBool(value), "1", "0")
                Case TypeOf value Is Date
                    ' Microseconds are kept, and the invariant culture keeps the digits and
                    ' separators the same on every machine.
                    Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture) & "'"
                Case TypeOf value Is Byte()
                    Dim bytes = CType(value, Byte())
                    ' Example: the bytes 0A FF give 0x0AFF. An empty array becomes '' because 0x
                    ' alone is not a literal.
                    Return If(bytes.Length = 0, "''", "0x" & BitConverter.ToString(bytes).Replace("-", String.Empty))
                Case TypeOf value Is IFormattable AndAlso Not TypeOf value Is Guid
                    ' Numbers use the invariant culture, so 1234.5 is written with a point even
                    ' where the local decimal separator is a comma. Guid is excluded, so it falls
                    ' through to the quoted case.
                    Return CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
                Case Else
                    ' Everything else, strings and Guids included, is quoted after
                    ' MySqlHelper.EscapeString escapes its quotes and backslashes.
                    Return "'" & MySqlHelper.EscapeString(value.ToString()) & "'"
            End Select
        End Function
#End Region
    End Class
End Namespace
