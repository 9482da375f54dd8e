' Writes a plain-text results report for a data integration run into the wizard's output folder.
' The method picks a file name from the Step 2 choice, the validating flag and the run start time.
' It builds a header from the formatted review text with its markup removed and adds a count line.
' It then either writes per-category lists of document numbers (Delete and overwrite choices) or
' prepends the header to the file already at that path. Nothing is written unless some document
' was not found, or an overwrite choice hit a data type validation error.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProDataAccess
Imports DocuProDataAccess.DocuProDB
Imports DocuProSecUtil

Namespace Processors
Partial Public Class DataIntegrationProcessor

#Region "File Names"

#End Region

#Region "Write Documents Not Updated Results"

    ''' <summary>
    ''' Reads the Step 2 choice and output folder from _wizardData and the name stamp from
    ''' StartTime, while args supplies the titles, the connection text and the validating flag.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.UTIL_CLASS)>
    Private Sub _WriteDataNotFoundDocumentsResults(args As DocuProCommon.Arguments.DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWorkerReadFileResults)

        ' Returns without touching the file system when wizard data or results are missing.
        If _wizardData Is Nothing OrElse results Is Nothing Then
            Return
        End If

        ' For Create, AnalyzeDocsNotFound and Delete, only a document that was not found triggers
        ' a report; the two overwrite choices also report when any document failed data type
        ' validation.
        If results.Documents.Any(Function(item) Not item.WasFoundInSystemOrSource) OrElse
           ((_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdate OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdateIgnoreParcelIds) AndAlso results.Documents.Any(Function(item) item.DataTypeValidationError)) Then

            Dim fileName As String = String.Empty
            ' The stamp is StartTime as 14 digits from year to second, so runs started in
            ' different seconds get different names that sort in time order.
            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.AnalyzeDocsNotFound Then
                fileName = $"{data_analyze_docsnotfound_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                ' In validating mode the validate-prefixed base name is used, keeping a dry run's
                ' report apart from a real run's report.
                fileName = String.Format("{0}_{1}.txt", If(args.IsValidating, data_validate_docs_created_file_name, data_docs_created_file_name), StartTime.ToString("yyyyMMddHHmmss"))
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdate OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdateIgnoreParcelIds Then
                fileName = String.Format("{0}_{1}.txt", If(args.IsValidating, data_validate_docs_not_updated_file_name, data_docs_not_updated_file_name), StartTime.ToString("yyyyMMddHHmmss"))
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                fileName = String.Format("{0}_{1}.txt", If(args.IsValidating, data_validate_docs_not_deleted_file_name, data_docs_not_deleted_file_name), StartTime.ToString("yyyyMMddHHmmss"))
            End If

            Dim filePath = System.IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

            Dim builder As New StringBuilder()

            ' The non-greedy pattern removes each tag on its own, so "<b>Title</b>" becomes
            ' "Title"; a greedy match would also drop the text between tags.
            Dim reviewText As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True), "<.*?>", String.Empty)
            builder.AppendLine(reviewText)

            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.AnalyzeDocsNotFound Then
                ' N0 formats with group separators and no decimals, e.g. 1234 becomes "1,234"
                ' under an English culture.
                builder.AppendLine($"Number of documents not found in Document Pro (Doc # + Department): {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource).Count.ToString("N0")}")
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                builder.AppendLine($"Number of documents {If(args.IsValidating, "that would be ", String.Empty)}created: {results.Documents.Where(Function(item) Not item.DataTypeValidationError AndAlso Not item.WasFoundInSystemOrSource).Count.ToString("N0")}")
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdate OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdateIgnoreParcelIds Then
                ' The predicates are joined with OrElse, so a document that is both missing and
                ' invalid is counted once.
                builder.AppendLine($"Number of documents {If(args.IsValidating, "that would not be ", "not ")}updated: {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource OrElse item.DataTypeValidationError).Count.ToString("N0")}")
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                builder.AppendLine($"Number of documents that will not be deleted: {results.Documents.Where(Function(item) Not item.WasOrWillBeDeleted).Count.ToString("N0")}")
            End If

            builder.AppendLine()
            ' The Delete report covers only documents that were not deleted, in three sections:
            ' receipts, public print queue and not found. A document that meets more than one test
            ' is listed in each matching section.
            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                builder.AppendLine($"Documents Associated With Receipts: {results.Documents.Where(Function(doc) Not doc.WasOrWillBeDeleted AndAlso doc.IsAssociatedWithReceipt).Count.ToString("N0")}")
                For Each doc In results.Documents.Where(Function(item) Not item.WasOrWillBeDeleted AndAlso item.IsAssociatedWithReceipt).ToList()
                    builder.AppendLine(doc.DocumentNumber)
                Next
                builder.AppendLine()
                builder.AppendLine($"Documents Associated With Public Print Queue: {results.Documents.Where(Function(doc) Not doc.WasOrWillBeDeleted AndAlso doc.IsAssociatedWithPrintQueue).Count.ToString("N0")}")
                For Each doc In results.Documents.Where(Function(item) Not item.WasOrWillBeDeleted AndAlso item.IsAssociatedWithPrintQueue).ToList()
                    builder.AppendLine(doc.DocumentNumber)
                Next
                builder.AppendLine()
                If _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.Delete Then
                    builder.AppendLine($"Documents Not Found In Document Pro (Doc # + Department): {results.Documents.Where(Function(doc) Not doc.WasOrWillBeDeleted AndAlso Not doc.WasFoundInSystemOrSource).Count.ToString("N0")}")
                Else
                    builder.AppendLine($"Documents Not Found In Document Pro (Doc # + Department + Book + Page + VolCert): {results.Documents.Where(Function(doc) Not doc.WasOrWillBeDeleted AndAlso Not doc.WasFoundInSystemOrSource).Count.ToString("N0")}")
                End If
                For Each doc In results.Documents.Where(Function(item) Not item.WasOrWillBeDeleted AndAlso Not item.WasFoundInSystemOrSource).ToList()
                    builder.AppendLine(doc.DocumentNumber)
                Next
                ' WriteAllText replaces any file already at the path with this report.
                File.WriteAllText(filePath, builder.ToString())
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdateIgnoreParcelIds OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.OverwriteUpdate Then
                ' The two overwrite sections do not overlap: the second requires the document to
                ' have been found, so a missing document with a validation error is listed only
                ' here. These counts are plain integers without N0.
                builder.AppendLine($"   Documents not found in system: {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource).Count}:")
                For Each doc In results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource).ToList()
                    builder.AppendLine($"     {doc.DocumentNumber}")
                Next

                builder.AppendLine()
                builder.AppendLine($"   Documents with data conversion erors: {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource AndAlso item.DataTypeValidationError).Count}:")
                For Each doc In results.Documents.Where(Function(item) item.WasFoundInSystemOrSource AndAlso item.DataTypeValidationError).ToList()
                    builder.AppendLine($"     {doc.DocumentNumber}")
                Next

                File.WriteAllText(filePath, builder.ToString())
            Else
                ' Choices without lists put the header and count line in front of the existing
                ' contents. ReadAllText throws if no file exists at the path, so this branch
                ' relies on the file having been written before this call.
                Dim data = File.ReadAllText(filePath)
                File.WriteAllText(filePath, builder.ToString() & data)
            End If
        End If

    End Sub

#End Region

End Class
End Namespace
