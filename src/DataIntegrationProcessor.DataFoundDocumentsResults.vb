' Writes a plain-text results report for a data integration run, but only when some document was
' found in the system or source, or when a create-at-end run had data type validation errors. The
' file name comes from the wizard's step 2 choice and from whether the run is only validating. The
' report opens with the review text stripped of markup, then adds per-choice counts. Delete and
' create-at-end runs then list the affected documents and write a new file. The two update choices
' instead put the summary in front of the text already in that file.
Imports System.Text.RegularExpressions
Imports System.IO
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO

Namespace Processors
	Partial Public Class DataIntegrationProcessor

		<ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DependantOnADatabase Or ExcludeFromCodeCoverageReasons.DependantOnTimeOrDateStamp)>
		Private Sub _WriteDataFoundDocumentsResults(args As DataIntegrationWizardDataArgs, results As DataIntegrationWorkerReadFileResults)
			Dim SavedFileName As String
			' If the wizard data or the results are Nothing, the method returns without touching
			' the disk.
			If Not _wizardData Is Nothing AndAlso Not results Is Nothing Then
				' Example: a create-at-end run with no found documents but one conversion error
				' still produces a report. An update run whose only documents have validation
				' errors produces none.
				If results.Documents.Any(Function(item) item.WasFoundInSystemOrSource AndAlso Not item.DataTypeValidationError) OrElse
				   (_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNewOrUpdateExistingDocumentsAtEnd AndAlso results.Documents.Any(Function(item) item.DataTypeValidationError)) Then
					SavedFileName = String.Empty
					If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.ValidateAllDocuments Then
						' Every name ends with StartTime as 14 digits, from year down to second,
						' so runs that start in different seconds get different files.
						SavedFileName = $"{data_analyze_docsfound_file_name}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNewOrUpdateExistingDocumentsAtEnd Then
						' A validating run uses the "validate" variant of each base name, keeping
						' dry-run reports apart from real ones.
						SavedFileName = $"{If(args.IsValidating, data_validate_docs_not_created_file_name, data_docs_not_created_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateImportFileValuesInDocuments OrElse
						   _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateSelectedDataValuesInSystemDocuments Then
						SavedFileName = $"{If(args.IsValidating, data_validate_docs_updated_file_name, data_docs_updated_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.DeleteAllDocumentsInImportFile Then
						SavedFileName = $"{If(args.IsValidating, data_validate_docs_deleted_file_name, data_docs_deleted_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
					End If
					Dim SavedFileFullPath As String = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, SavedFileName)
					Dim sb As New System.Text.StringBuilder()
					' The lazy pattern removes each tag up to its first closing bracket, so
					' "<b>Title</b>" becomes "Title" while the text between tags is kept.
					Dim reviewText As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True), "<.*?>", String.Empty)
					sb.AppendLine(reviewText)
					If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.ValidateAllDocuments Then
						sb.AppendLine($"Number of documents found in Document Pro (Doc # + Department): {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource).Count().ToString("N0")}")
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNewOrUpdateExistingDocumentsAtEnd Then
						' A document that was both found and failed validation is counted once
						' here, because the two conditions are joined by OrElse.
						sb.AppendLine($"Number of documents {If(args.IsValidating, "that would not be ", "not ")}created: {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource OrElse item.DataTypeValidationError).Count().ToString("N0")}")
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateImportFileValuesInDocuments OrElse
						_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateSelectedDataValuesInSystemDocuments Then
						sb.AppendLine($"Number of documents {If(args.IsValidating, "that would be ", String.Empty)}updated: {results.Documents.Where(Function(item) Not item.DataTypeValidationError AndAlso item.WasFoundInSystemOrSource).Count().ToString("N0")}")
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.DeleteAllDocumentsInImportFile Then
						sb.AppendLine($"Number of documents {If(args.IsValidating, "that would be ", String.Empty)}deleted: {results.Documents.Where(Function(item) item.WasOrWillBeDeleted).Count().ToString("N0")}")
						' The database total for each document is its on-disk images plus its
						' missing images, summed over all documents.
						sb.AppendLine($"Number of images found in database: {results.Documents.Sum(Function(doc) doc.ImagesFoundOnDisk.Count + doc.ImagesNotFoundOnDisk.Count).ToString("N0")}")
						sb.AppendLine($"Number of images found on disk: {results.Documents.Sum(Function(doc) doc.ImagesFoundOnDisk.Count).ToString("N0")}")
						sb.AppendLine($"Number of images not found on disk: {results.Documents.Sum(Function(doc) doc.ImagesNotFoundOnDisk.Count).ToString("N0")}")
						sb.AppendLine($"Number of images {If(args.IsValidating, "that will be ", String.Empty)}deleted from database: {results.Documents.Sum(Function(doc) doc.ImagesDeletedFromDatabase.Count).ToString("N0")}")
						sb.AppendLine($"Number of images {If(args.IsValidating, "that will be ", String.Empty)}deleted from disk: {results.Documents.Sum(Function(doc) doc.ImagesDeletedFromDisk.Count).ToString("N0")}")
						' This line is written only for a real run, since a validating run deletes
						' nothing and so has no delete errors.
						If Not args.IsValidating Then sb.AppendLine($"Number of images that could not be deleted from disk due to errors: {results.Documents.Sum(Function(doc) doc.ImagesErrorWhileDeleting.Count).ToString("N0")}")
					End If
					sb.AppendLine()
					If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.DeleteAllDocumentsInImportFile Then
						Dim pageNotFoundOnDisk, pageNotDeletedDueToError As String
						' Only documents flagged as deleted (or to be deleted) are listed. Each
						' page subsection appears only if its list is non-empty.
						For Each doc In results.Documents.Where(Function(d) d.WasOrWillBeDeleted).ToList()
							sb.AppendLine(doc.DocumentNumber)
							If doc.ImagesNotFoundOnDisk.Any Then
								sb.AppendLine("    Pages Not Found On Disk:")
								sb.AppendLine()
								For Each pageNotFoundOnDisk In doc.ImagesNotFoundOnDisk
									sb.AppendLine($"        {pageNotFoundOnDisk}")
								Next
							End If
							If doc.ImagesErrorWhileDeleting.Any Then
								sb.AppendLine("    Pages Not Deleted From Disk Due To Error Deleting:")
								sb.AppendLine()
								For Each pageNotDeletedDueToError In doc.ImagesErrorWhileDeleting
									sb.AppendLine($"        {pageNotDeletedDueToError}")
								Next
							End If
						Next
						File.WriteAllText(SavedFileFullPath, sb.ToString())
					ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNewOrUpdateExistingDocumentsAtEnd Then
						' Under this choice, a document that was found and also had a conversion
						' error is listed only here, because the second list excludes found
						' documents.
						sb.AppendLine($"   Documents already in system: {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource).Count()}:")
						For Each foundDoc In results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource).ToList()
							sb.AppendLine($"     {foundDoc.DocumentNumber}")
						Next
						sb.AppendLine()
						sb.AppendLine($"   Documents with data conversion erors {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource AndAlso item.DataTypeValidationError).Count()}:")
						For Each errorDoc In results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource AndAlso doc.DataTypeValidationError).ToList()
							sb.AppendLine($"     {errorDoc.DocumentNumber}")
						Next
						File.WriteAllText(SavedFileFullPath, sb.ToString())
					Else
						' For the update choices, the file must already exist at this path, or
						' ReadAllText throws. The new summary is placed before the existing
						' contents, not after them.
						Dim oldContents As String = File.ReadAllText(SavedFileFullPath)
						File.WriteAllText(SavedFileFullPath, sb.ToString() & oldContents)
					End If
				End If
			End If
		End Sub

	End Class
End Namespace
