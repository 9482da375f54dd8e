Imports System.Linq.Expressions
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities.DocuproAuditing
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports MySql.Data.MySqlClient

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Audit records. Each audited database keeps them in its own AuditRecords table (see
    ''' UtilitiesDal.SetAuditingTrigger); a database is reached by name on the server of the connection string,
    ''' a blank name meaning the connection string's own database, and only its records carrying that name count.
    ''' </summary>
    Public Class AuditingDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The records of the database up to stopDate, oldest first.
        ''' </summary>
        Public Function GetAuditingResponse(stopDate As Date, databaseName As String) As AuditingResponse
            ' A blank name resolves to the connection string's own database.
            Dim name = _DatabaseName(databaseName)
            ' The context points at that database, on the same server and with the same
            ' credentials.
            Using context = _CreateContext(name)
                ' stopDate is inclusive. The record id orders records that share a timestamp.
                Return New AuditingResponse With {.AuditRecords = _Records(context, name).Where(Function(a) a.UpdateDate <= stopDate).
                    OrderBy(Function(a) a.UpdateDate).ThenBy(Function(a) a.AuditRecordId).ToList()}
            End Using
        End Function

        ''' <summary>
        ''' Deletes the records that GetAuditingResponse returns for the same arguments.
        ''' </summary>
        Public Sub DeleteAuditRecords(stopDate As Date, databaseName As String)
            Dim name = _DatabaseName(databaseName)
            Using context = _CreateContext(name)
                ' A single parameterized statement deletes the records without loading them. Its
                ' filter matches _Records plus the date condition, so it removes what
                ' GetAuditingResponse returned for the same arguments, together with any matching
                ' record added since.
                context.Database.ExecuteSqlCommand("DELETE FROM AuditRecords WHERE DatabaseName = @name AND UpdateDate <= @stopDate",
                    New MySqlParameter("@name", name), New MySqlParameter("@stopDate", stopDate))
            End Using
        End Sub

        ''' <summary>
        ''' The dates of the first and last records of the connection string's database.
        ''' </summary>
        Public Function GetAuditRecordRangeFromDatabase() As AuditResultsRange
            Dim name = _DatabaseName(Nothing)
            Using context = _CreateContext(name)
                ' Casting to nullable makes Min and Max return Nothing for a database with no
                ' records, instead of throwing.
                Dim dates = _Records(context, name).Select(Function(a) CType(a.UpdateDate, Date?))
                Return New AuditResultsRange With {.EarliestDate = dates.Min(), .LatestDate = dates.Max()}
            End Using
        End Function

        ''' <summary>
        ''' The records of criteria.DatabaseName up to EndDate that match the criteria set (texts compared
        ''' ignoring case), oldest first.
        ''' </summary>
        Public Function GetAuditRecordsFromDatabase(criteria As AuditResultsCriteria) As List(Of AuditRecordEntity)
            Dim name = _DatabaseName(criteria.DatabaseName)
            Using context = _CreateContext(name)
                ' Each criteria value is copied into a local so the query takes it as a plain
                ' parameter.
                Dim endDate = criteria.EndDate
                Dim records = _Records(context, name).Where(Function(a) a.UpdateDate <= endDate)
                If Not String.IsNullOrWhiteSpace(criteria.TableName) Then
                    ' Both sides are upper-cased, so the comparison ignores case whatever the
                    ' column collation.
                    Dim table = criteria.TableName.ToUpper()
                    records = records.Where(Function(a) a.TableName.ToUpper() = table)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.UserName) Then
                    Dim user = criteria.UserName.ToUpper()
                    records = records.Where(Function(a) a.UserName.ToUpper() = user)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.FieldName) Then
                    Dim field = criteria.FieldName.ToUpper()
                    records = records.Where(Function(a) a.FieldName.ToUpper() = field)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.FieldValue) Then
                    Dim value = criteria.FieldValue.ToUpper()
                    records = records.Where(Function(a) a.NewValue.ToUpper() = value)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.IdentifyingFieldValue) Then
                    Dim identifying = criteria.IdentifyingFieldValue.ToUpper()
                    records = records.Where(Function(a) a.IdentifyingField.ToUpper() = identifying)
                End If
                ' TypeId 1 marks inserts, 2 updates and 3 deletes. Clearing a flag drops only that
                ' type, and records with any other TypeId always pass.
                If Not criteria.IncludeInserts Then records = records.Where(Function(a) a.TypeId <> 1)
                If Not criteria.IncludeUpdates Then records = records.Where(Function(a) a.TypeId <> 2)
                If Not criteria.IncludeDeletes Then records = records.Where(Function(a) a.TypeId <> 3)
                ' Records come back oldest first, with ties ordered by id.
                Return records.OrderBy(Function(a) a.UpdateDate).ThenBy(Function(a) a.AuditRecordId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The databases on the server that have an AuditRecords table, by name.
        ''' </summary>
        Public Function GetDatabasesForDropdown() As List(Of StringValueComboBoxItem)
            Dim result As New List(Of StringValueComboBoxItem)
            ' This uses plain ADO.NET rather than a context, because it reads the server's catalog
            ' and not one database's tables.
            Using connection As New MySqlConnection(ConnectionString)
                connection.Open()
                ' MySql.Data 6.9 cannot read information_schema's utf8mb3 text.
                Using command As New MySqlCommand("SET character_set_results = utf8mb4", connection)
                    command.ExecuteNonQuery()
                End Using
                ' Every schema on the server that holds a table named AuditRecords is listed,
                ' whether or not it has any records.
                Using command As New MySqlCommand("SELECT TABLE_SCHEMA FROM information_schema.TABLES WHERE TABLE_NAME = @table ORDER BY TABLE_SCHEMA", connection)
                    command.Parameters.AddWithValue("@table", "AuditRecords")
                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            ' The schema name serves as both the value and the text shown.
                            result.Add(New StringValueComboBoxItem(reader.GetString(0), reader.GetString(0)))
                        End While
                    End Using
                End Using
            End Using
            Return result
        End Function

        Public Function GetFieldsForDropdown(database As String) As List(Of StringValueComboBoxItem)
            ' Lists each field name that appears in the database's audit records, once, sorted.
            Return _DistinctValues(database, Function(a) a.FieldName)
        End Function

        Public Function GetTablesForDropdown(database As String) As List(Of StringValueComboBoxItem)
            Return _DistinctValues(database, Function(a) a.TableName)
        End Function

        Public Function GetUsersForDropdown(database As String) As List(Of StringValueComboBoxItem)
            Return _DistinctValues(database, Function(a) a.UserName)
        End Function

        ''' <summary>
        ''' Distinct and OrderBy run in SQL. ToList comes first because the item constructor takes
        ''' arguments, so the items are built in memory.
        ''' </summary>
        Private Function _DistinctValues(database As String, selector As Expression(Of Func(Of AuditRecordEntity, String))) As List(Of StringValueComboBoxItem)
            Dim name = _DatabaseName(database)
            Using context = _CreateContext(name)
                Return _Records(context, name).Select(selector).Distinct().OrderBy(Function(v) v).ToList().
                    Select(Function(v) New StringValueComboBoxItem(v, v)).ToList()
            End Using
        End Function

        Private Function _DatabaseName(databaseName As String) As String
            ' A blank or whitespace name falls back to the database in the connection string.
            Return If(String.IsNullOrWhiteSpace(databaseName), New MySqlConnectionStringBuilder(ConnectionString).Database, databaseName)
        End Function

        Private Function _CreateContext(databaseName As String) As DocuProDB
            ' Only the database changes; server, user and other settings are taken from the
            ' connection string.
            Return New DocuProDB(New MySqlConnectionStringBuilder(ConnectionString) With {.Database = databaseName}.ConnectionString)
        End Function

        Private Shared Function _Records(context As DocuProDB, databaseName As String) As IQueryable(Of AuditRecordEntity)
            ' The DatabaseName filter means rows in the same table tagged with another name never
            ' count. The rows are read without tracking.
            Return context.AuditRecords.AsNoTracking().Where(Function(a) a.DatabaseName = databaseName)
        End Function
    End Class
End Namespace
