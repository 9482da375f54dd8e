Imports DocuProCommon.Criteria
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Options: one row per key and scope (global, one workstation, or one user).
    ''' </summary>
    Public Class OptionsDal
        Inherits DalBase

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Passes the connection string to DalBase; ReceiptDal.DeleteReceipt builds an OptionsDal
        ''' this way from its own ConnectionString, so both classes work on the same database.
        ''' </summary>
        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The option's value, "" when there is no such option.
        ''' </summary>
        Public Function GetOptionValue(criteria As OptionCriteria) As String
            Using context = CreateContext()
                ' A missing row and a row whose value is Nothing both come back as an empty
                ' string, so a caller cannot tell them apart here; DoesOptionExist makes that
                ' distinction.
                Return If(_FindOption(context, criteria)?.OptionValue, String.Empty)
            End Using
        End Function

        Public Function DoesOptionExist(criteria As OptionCriteria) As Boolean
            Using context = CreateContext()
                Return _FindOption(context, criteria) IsNot Nothing
            End Using
        End Function

        ''' <summary>
        ''' Writes the value into the existing option.
        ''' </summary>
        Public Sub SetOption(criteria As OptionCriteria)
            Using context = CreateContext()
                Dim row = _FindOption(context, criteria)
                ' SetOption never inserts: when no row matches the key and scope it returns
                ' without writing anything, so a new option has to go through AddOption first.
                If row Is Nothing Then Return
                row.OptionValue = criteria.OptionValue
                context.SaveChanges()
            End Using
        End Sub

        Public Sub AddOption(criteria As OptionCriteria)
            ' The insert does not look for an existing row with the same key and scope; after a
            ' duplicate, _FindOption would return just one of them.
            SaveEntity(New OptionEntity With {.OptionKey = criteria.OptionKey, .OptionValue = criteria.OptionValue,
                .WorkstationName = criteria.WorkstationName, .UserId = criteria.UserId}, EntityState.Added)
        End Sub

        ''' <summary>
        ''' Filters on DepartmentId, a column that _FindOption never looks at; every option row of
        ''' the department is removed in one call.
        ''' </summary>
        Public Sub DeleteOptionsForDepartment(departmentId As Integer)
            DeleteRows(Of OptionEntity)(Function(o) o.DepartmentId = departmentId)
        End Sub

        Private Shared Function _FindOption(context As DocuProDB, criteria As OptionCriteria) As OptionEntity
            Dim key = criteria.OptionKey
            ' Blank or whitespace names are turned into Nothing, so they match only rows whose
            ' WorkstationName is Nothing, not rows that hold an empty string.
            Dim workstation = If(String.IsNullOrWhiteSpace(criteria.WorkstationName), Nothing, criteria.WorkstationName)
            Dim userId = criteria.UserId
            ' Scope must match exactly, with no fallback: key "x" with user 5 and no workstation
            ' matches only a row with WorkstationName Nothing and UserId 5, never the global row
            ' for "x".
            Return context.Options.FirstOrDefault(Function(o) o.OptionKey = key AndAlso
                If(workstation Is Nothing, o.WorkstationName Is Nothing, o.WorkstationName = workstation) AndAlso
                If(userId.HasValue, o.UserId = userId.Value, Not o.UserId.HasValue))
        End Function
    End Class
End Namespace
