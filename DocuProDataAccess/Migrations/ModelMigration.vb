Imports System.Data.Entity.Core.Metadata.Edm
Imports System.Data.Entity.Infrastructure
Imports System.Data.Entity.Migrations
Imports System.Data.Entity.Migrations.Infrastructure
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports DocuProCommon.POCO
Imports MySql.Data.MySqlClient

Namespace DocuProDataAccess.Migrations
    ''' <summary>
    ''' A migration whose target model is the context's current model, made at run time, so that the schema
    ''' follows the model as tables are added to it.
    ''' </summary>
    Public MustInherit Class ModelMigration
        Inherits DbMigration
        Implements IMigrationMetadata

        Private Shared ReadOnly _target As New Lazy(Of String)(AddressOf _CompressCurrentModel)

        Public MustOverride ReadOnly Property Id As String Implements IMigrationMetadata.Id

        ''' <summary>
        ''' What the migration changes, as the user is told before it runs.
        ''' </summary>
        Public MustOverride ReadOnly Property UpdateDescriptions As List(Of DBUpdate)

        Public ReadOnly Property Source As String Implements IMigrationMetadata.Source
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Target As String Implements IMigrationMetadata.Target
            Get
                Return _target.Value
            End Get
        End Property

        ''' <summary>
        ''' A context over a connection that is never opened: the fixed manifest token lets the model be built offline.
        ''' </summary>
        Protected Shared Function CreateOfflineContext() As DocuProDB
            Return New DocuProDB(New MySqlConnection(), True)
        End Function

        ''' <summary>
        ''' The DDL that creates every table of the current model.
        ''' </summary>
        Protected Shared Function CreateSchemaScript() As String
            Using context = CreateOfflineContext()
                Return CType(context, IObjectContextAdapter).ObjectContext.CreateDatabaseScript()
            End Using
        End Function

        ''' <summary>
        ''' The schema's other objects (stored procedures): the SQL files under Schema/, embedded, one statement
        ''' each, by file name.
        ''' </summary>
        Protected Shared Function GetSchemaObjectScripts() As List(Of String)
            Dim assembly = GetType(ModelMigration).Assembly
            Return assembly.GetManifestResourceNames().Where(Function(n) n.EndsWith(".sql", StringComparison.OrdinalIgnoreCase)).
                OrderBy(Function(n) n, StringComparer.Ordinal).Select(Function(n)
                                                                          Using reader As New StreamReader(assembly.GetManifestResourceStream(n))
                                                                              Return reader.ReadToEnd()
                                                                          End Using
                                                                      End Function).ToList()
        End Function

        ''' <summary>
        ''' The tables of the current model.
        ''' </summary>
        Protected Shared Function GetModelTables() As List(Of String)
            Using context = CreateOfflineContext()
                Dim workspace = CType(context, IObjectContextAdapter).ObjectContext.MetadataWorkspace
                Return workspace.GetItems(Of EntityContainer)(DataSpace.SSpace).
                    SelectMany(Function(c) c.BaseEntitySets.OfType(Of EntitySet)()).Select(Function(s) s.Table).ToList()
            End Using
        End Function

        Private Shared Function _CompressCurrentModel() As String
            Using context = CreateOfflineContext(), stream As New MemoryStream()
                Using gzip As New GZipStream(stream, CompressionMode.Compress), writer = XmlWriter.Create(gzip)
                    EdmxWriter.WriteEdmx(context, writer)
                End Using
                Return Convert.ToBase64String(stream.ToArray())
            End Using
        End Function
    End Class
End Namespace
