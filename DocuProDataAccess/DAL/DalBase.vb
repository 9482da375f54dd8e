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
            ConnectionString = setting.ConnectionString
        End Sub

        Protected Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Protected Function CreateContext() As DocuProDB
            Return New DocuProDB(ConnectionString)
        End Function
    End Class
End Namespace
