Imports DocuProCommon.POCO
Imports Processors

Namespace Examples
    ''' <summary>
    ''' Applies the migrations to the database of the connection string given (created when missing), saves the
    ''' options of a form's field through FieldOptionProcessor and prints the form's options back.
    ''' </summary>
    Module FieldOptionsExample
        Sub Main(args As String())
            Dim connectionString = If(args.Length > 0, args(0), "Server=127.0.0.1;Port=3306;Database=docupro_example;User ID=docupro;Password=docupro")

            Call New UtilitiesProcessor(connectionString).PerformDatabaseMigrations()

            Dim processor As New FieldOptionProcessor(connectionString)
            processor.SaveFieldOptions(New List(Of FieldOption) From {
                New FieldOption With {.FormId = 1, .FieldName = "Marital status", .OptionValue = "Married", .SortOrder = 1},
                New FieldOption With {.FormId = 1, .FieldName = "Marital status", .OptionValue = "Single", .SortOrder = 2}})

            For Each item In processor.GetFieldOptions(1)
                Console.WriteLine($"{item.FieldOptionId} {item.FieldName}: {item.OptionValue}")
            Next
        End Sub
    End Module
End Namespace
