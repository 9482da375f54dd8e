Imports System.Configuration

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' What every DAL class shares: the connection string, given or read from the calling program's config file.
    ''' </summary>
    Public MustInherit Class DalBase
        ''' <summary>
        ''' The name under connectionStrings in the calling program's config file that the parameterless constructors read.
        ''' </summary>
        Public Const ConnectionStringName As String = "DocuProDB"

        Protected ReadOnly ConnectionString As String

        Protected Sub New()
            Dim setting = ConfigurationManager.ConnectionStrings(ConnectionStringName)
            If setting Is Nothing Then
                Throw New ConfigurationErrorsException($"The config file has no connection string named {ConnectionStringName}.")
            End If
            ConnectionString = _Usable(setting.ConnectionString)
        End Sub

        ''' <summary>
        ''' A blank connection string means the config file's, as New() reads it, where the file has one.
        ''' </summary>
        Protected Sub New(connectionString As String)
            If String.IsNullOrWhiteSpace(connectionString) Then connectionString = ConfigurationManager.ConnectionStrings(ConnectionStringName)?.ConnectionString
            Me.ConnectionString = _Usable(connectionString)
        End Sub

        ''' <summary>
        ''' The connection string without a false Integrated Security: MySql.Data refuses the key off Windows, whatever its value.
        ''' </summary>
        Private Shared Function _Usable(connectionString As String) As String
            If String.IsNullOrWhiteSpace(connectionString) Then Return connectionString
            Dim builder As New Data.Common.DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            If Not builder.ContainsKey("Integrated Security") OrElse Not "False".Equals(CStr(builder("Integrated Security")), StringComparison.OrdinalIgnoreCase) Then Return connectionString
            builder.Remove("Integrated Security")
            Return builder.ConnectionString
        End Function

        Protected Function CreateContext() As DocuProDB
            Return New DocuProDB(ConnectionString)
        End Function

        ''' <summary>
        ''' Adds, updates or deletes the row; an added row's new id is written back into the entity.
        ''' </summary>
        Protected Sub SaveEntity(Of T As Class)(entity As T, state As EntityState)
            Using context = CreateContext()
                context.Entry(entity).State = state
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' True when a row of the table matches.
        ''' </summary>
        Protected Function AnyRow(Of T As Class)(predicate As Expressions.Expression(Of Func(Of T, Boolean))) As Boolean
            Using context = CreateContext()
                Return context.Set(Of T)().Any(predicate)
            End Using
        End Function

        ''' <summary>
        ''' Deletes the rows of the table that match.
        ''' </summary>
        Protected Sub DeleteRows(Of T As Class)(predicate As Expressions.Expression(Of Func(Of T, Boolean)))
            Using context = CreateContext()
                context.Set(Of T)().RemoveRange(context.Set(Of T)().Where(predicate))
                context.SaveChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Copies each property of the source into the target's property of the same name, where it has one;
        ''' an empty value goes into a non-nullable property as its default.
        ''' </summary>
        Protected Shared Function CopyProperties(Of T)(source As Object, target As T) As T
            For Each sourceProperty In source.GetType().GetProperties()
                Dim targetProperty = GetType(T).GetProperty(sourceProperty.Name)
                If targetProperty Is Nothing OrElse Not targetProperty.CanWrite Then Continue For
                Dim value = sourceProperty.GetValue(source)
                If value Is Nothing AndAlso targetProperty.PropertyType.IsValueType Then value = Activator.CreateInstance(targetProperty.PropertyType)
                targetProperty.SetValue(target, value)
            Next
            Return target
        End Function
    End Class
End Namespace
