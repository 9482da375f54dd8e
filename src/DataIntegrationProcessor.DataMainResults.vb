' Builds a plain-text summary report for one data integration run and writes it to the configured
' output folder. The wizard's step-2 choice picks both the file name and which block of count
' lines is written. Each count is taken from the documents in the results, grouped by flags such
' as WasFoundInSystemOrSource, DataTypeValidationError and the deletion markers. The run's
' StartTime and the validation flag also set the file name and the wording. The method reads
' _wizardData and StartTime from the processor, and it writes nothing when either the results or
' _wizardData is Nothing.
Imports System.Text.RegularExpressions
Imports Atalasoft.Imaging
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.Media
Imports DocuProCommon.POCO
Imports DocuProSecUtil

Namespace Processors
Partial Public Class DataIntegrationProcessor

#Region "Private Methods"

#Region "Helper Methods"

#Region "Writers"

#End Region

#End Region

#Region "Writers"
    ''' <summary>
    ''' Collects the whole report in a StringBuilder and writes it to disk in one call at the end.
    ''' If a count query throws partway through, no partial file is left behind.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Private Sub _WriteDataMainResults(args As DataIntegrationWizardDataArgs, results As DataIntegrationWorkerReadFileResults)
        ' Both objects are read on almost every following line. If either one is missing, the
        ' method returns without writing anything and without reporting an error.
        If results IsNot Nothing AndAlso _wizardData IsNot Nothing Then
            ' The name stays empty when Step2Choice is none of the four handled values. In that
            ' case outputFile is only the folder path, and the body holds nothing but the title.
            Dim filename = String.Empty
            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis Then
                ' The stamp is 14 digits, from year down to second. Two analysis runs that start
                ' in the same second get the same name, and the later one overwrites the earlier.
                filename = String.Format("data_analyze_{0}.txt", StartTime.ToString("yyyyMMddHHmmss"))
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                ' The validation flag puts "validate_" before "summary". A validating create run
                ' writes data_create_validate_summary_<stamp>.txt, and a real run writes
                ' data_create_summary_<stamp>.txt.
                filename = String.Format("data_create_{0}summary_{1}.txt", If(args.IsValidating, "validate_", String.Empty), StartTime.ToString("yyyyMMddHHmmss"))
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateWithDeletes Then
                ' Update and UpdateWithDeletes share one name pattern, so nothing in the file name
                ' tells the two apart.
                filename = String.Format("data_update_{0}summary_{1}.txt", If(args.IsValidating, "validate_", String.Empty), StartTime.ToString("yyyyMMddHHmmss"))
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                filename = String.Format("data_delete_{0}summary_{1}.txt", If(args.IsValidating, "validate_", String.Empty), StartTime.ToString("yyyyMMddHHmmss"))
            End If
            ' File.WriteAllText does not create missing directories, so OutputFileFolder must
            ' already exist when the file is written.
            Dim outputFile As String = IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, filename)
            Dim output As New Text.StringBuilder

            ' The lazy pattern removes each tag on its own. For example, "<b>Title</b>" becomes
            ' "Title", whereas a greedy match would remove everything from the first "<" to the
            ' last ">".
            Dim title As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle, args.ConnectionText, True), "<.*?>", String.Empty)
            output.AppendLine(title)

            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analysis Then
                ' "N0" adds culture-specific group separators and drops decimals. Under an en-US
                ' culture, 12345 prints as "12,345".
                output.AppendLine($"Number of records in source file: {results.RecordCount.ToString("N0")}")
                output.AppendLine($"Number of documents found in source files: {results.Documents.Count.ToString("N0")}")
                ' The found and not-found lines split Documents on the same flag, so the two
                ' values always add up to the "documents found in source files" count.
                output.AppendLine($"Number of documents found in Document Pro  (Doc # + Department): {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                output.AppendLine($"Number of documents not found in Document Pro (Doc # + Department): {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                ' The image lines appear only when step 1 brought images along with the source
                ' data. For other sources they are left out rather than printed as zero.
                If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.SourceWithImages Then
                    output.AppendLine($"Number of documents with images in source directory: {results.Documents.Where(Function(item) item.Images.Count > 0).Count.ToString("N0")}")
                    output.AppendLine($"Number of documents with no images in source directory: {results.Documents.Where(Function(item) item.Images.Count = 0).Count.ToString("N0")}")
                End If

                ' Only Subdivision and City produce legal lines. NonSpecific, or any other
                ' LegalIndexing value, skips this section.
                If _wizardData.SharedSettings.LegalIndexing <> LegalIndexingOptions.NonSpecific Then
                    If _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.Subdivision Then
                        output.AppendLine($"Number of documents missing the legals subdivision: {results.Documents.Where(Function(doc) doc.MissingLegalSubdivisions > 0).Count.ToString("N0")}")
                        ' The sums are interpolated without "N0", so large totals print without
                        ' group separators, unlike the counts around them.
                        output.AppendLine($"Number of legals missing subdivision: {results.Documents.Sum(Function(doc) doc.MissingLegalSubdivisions)}")
                    ElseIf _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.City Then
                        ' City indexing reports missing cities and also missing subdivisions.
                        ' Subdivision indexing reports only the subdivision gaps.
                        output.AppendLine($"Number of documents missing the legals city: {results.Documents.Where(Function(doc) doc.MissingLegalCities > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing city: {results.Documents.Sum(Function(doc) doc.MissingLegalCities)}")
                        output.AppendLine($"Number of documents missing the legals subdivision: {results.Documents.Where(Function(doc) doc.MissingLegalSubdivisions > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing subdivision: {results.Documents.Sum(Function(doc) doc.MissingLegalSubdivisions)}")
                    End If
                End If

                ' Duplicate lines and would-be additions are counted over the whole run, not per
                ' document.
                output.AppendLine($"Number of lines duplicated in the source file: {results.DuplicateLines.Count.ToString("N0")}")
                output.AppendLine($"Number of cities that would be added: {results.AddedCities.Count.ToString("N0")}")
                output.AppendLine($"Number of subdivisions that would be added: {results.AddedSubdivisions.Count.ToString("N0")}")
                output.AppendLine($"Number of instruments that would be added: {results.AddedInstruments.Count.ToString("N0")}")
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                output.AppendLine($"Number of records in source file: {results.RecordCount.ToString("N0")}")
                output.AppendLine($"Number of documents found in source files: {results.Documents.Count.ToString("N0")}")
                ' The two created lines are exact complements. "Created" means no data-type error
                ' and not already found, and "not created" means error or found. Their sum is
                ' therefore always the document count.
                output.AppendLine($"Number of documents {If(args.IsValidating, "that would be ", "")}created: {results.Documents.Where(Function(item) Not item.DataTypeValidationError AndAlso Not item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                output.AppendLine($"Number of documents {If(args.IsValidating, "that would not be ", "not ")}created: {results.Documents.Where(Function(item) item.DataTypeValidationError OrElse item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                ' The two indented lines do not overlap and together make up the "not created"
                ' total. Errors are counted only among documents that were not found, and every
                ' found document counts as "already in system", whether or not it has an error.
                output.AppendLine($"     Number of documents with data conversion errors: {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource AndAlso item.DataTypeValidationError).Count.ToString("N0")}")
                output.AppendLine($"     Number of documents already in system: {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource).Count.ToString("N0")}")

                If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.SourceWithImages Then
                    output.AppendLine($"Number of documents with images in source directory: {results.Documents.Where(Function(doc) doc.Images.Count > 0).Count.ToString("N0")}")
                    output.AppendLine($"Number of documents with no images in source directory: {results.Documents.Where(Function(doc) doc.Images.Count = 0).Count.ToString("N0")}")
                End If

                If _wizardData.SharedSettings.LegalIndexing <> LegalIndexingOptions.NonSpecific Then
                    If _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.Subdivision Then
                        ' In create mode, legal gaps are counted only for documents not already in
                        ' the system. Documents with data conversion errors are still included.
                        output.AppendLine($"Number of documents missing the legals subdivision: {results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource AndAlso doc.MissingLegalSubdivisions > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing subdivision: {results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource).Sum(Function(doc) doc.MissingLegalSubdivisions)}")
                    ElseIf _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.City Then
                        output.AppendLine($"Number of documents missing the legals city: {results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource AndAlso doc.MissingLegalCities > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing city: {results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource).Sum(Function(doc) doc.MissingLegalCities)}")
                        output.AppendLine($"Number of documents missing the legals subdivision: {results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource AndAlso doc.MissingLegalSubdivisions > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing subdivision: {results.Documents.Where(Function(doc) Not doc.WasFoundInSystemOrSource).Sum(Function(doc) doc.MissingLegalSubdivisions)}")
                    End If
                End If

                output.AppendLine($"Number of lines duplicated in the source file: {results.DuplicateLines.Count.ToString("N0")}")
                ' Here the validation flag only changes the wording. The counts come from the same
                ' AddedCities, AddedSubdivisions and AddedInstruments collections in both cases.
                output.AppendLine($"Number of cities {If(args.IsValidating, "that would be ", "")}created: {results.AddedCities.Count.ToString("N0")}")
                output.AppendLine($"Number of subdivisions {If(args.IsValidating, "that would be ", "")}created: {results.AddedSubdivisions.Count.ToString("N0")}")
                output.AppendLine($"Number of instruments {If(args.IsValidating, "that would be ", "")}created: {results.AddedInstruments.Count.ToString("N0")}")
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateWithDeletes Then
                output.AppendLine($"Number of records in source file: {results.RecordCount.ToString("N0")}")
                output.AppendLine($"Number of documents found in source files: {results.Documents.Count.ToString("N0")}")
                ' Update mode inverts the create test: only found documents without an error are
                ' updated. For example, with 10 documents, 7 found and 2 of those with errors, the
                ' report shows 5 not updated (2 errors plus 3 not found) and 5 updated.
                output.AppendLine($"Number of documents {If(args.IsValidating, "that would not be ", "not ")}updated: {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource OrElse item.DataTypeValidationError).Count.ToString("N0")}")
                ' Errors are counted here only among found documents. This keeps the two indented
                ' lines disjoint, so they add up to the "not updated" line.
                output.AppendLine($"     Number of documents with data conversion errors: {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource AndAlso item.DataTypeValidationError).Count.ToString("N0")}")
                output.AppendLine($"     Number of documents not found in system: {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                output.AppendLine($"Number of documents {If(args.IsValidating, "that would be ", String.Empty)}updated: {results.Documents.Where(Function(item) Not item.DataTypeValidationError AndAlso item.WasFoundInSystemOrSource).Count.ToString("N0")}")

                ' In update mode, legal gaps are counted only for documents that were found, since
                ' those are the only ones that can be updated.
                If _wizardData.SharedSettings.LegalIndexing <> LegalIndexingOptions.NonSpecific Then
                    If _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.Subdivision Then
                        output.AppendLine($"Number of documents missing the legals subdivision: {results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource AndAlso doc.MissingLegalSubdivisions > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing subdivision: {results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource).Sum(Function(doc) doc.MissingLegalSubdivisions)}")
                    ElseIf _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.City Then
                        output.AppendLine($"Number of documents missing the legals city: {results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource AndAlso doc.MissingLegalCities > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing city: {results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource).Sum(Function(doc) doc.MissingLegalCities)}")
                        output.AppendLine($"Number of documents missing the legals subdivision: {results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource AndAlso doc.MissingLegalSubdivisions > 0).Count.ToString("N0")}")
                        output.AppendLine($"Number of legals missing subdivision: {results.Documents.Where(Function(doc) doc.WasFoundInSystemOrSource).Sum(Function(doc) doc.MissingLegalSubdivisions)}")
                    End If
                End If

                ' The addition lines are worded as "created" in update mode too, and they are the
                ' same three counts written in create mode.
                output.AppendLine($"Number of lines duplicated in the source file: {results.DuplicateLines.Count.ToString("N0")}")
                output.AppendLine($"Number of cities {If(args.IsValidating, "that would be ", "")}created: {results.AddedCities.Count.ToString("N0")}")
                output.AppendLine($"Number of subdivisions {If(args.IsValidating, "that would be ", "")}created: {results.AddedSubdivisions.Count.ToString("N0")}")
                output.AppendLine($"Number of instruments {If(args.IsValidating, "that would be ", "")}created: {results.AddedInstruments.Count.ToString("N0")}")

            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                ' Delete mode has no legal or addition lines. It reports the duplicate count right
                ' after the record count, and then the image counts per disk and database.
                output.AppendLine($"Number of records in source file: {results.RecordCount.ToString("N0")}")
                output.AppendLine($"Number of lines duplicated in the source file: {results.DuplicateLines.Count.ToString("N0")}")
                output.AppendLine($"Number of documents found in source files: {results.Documents.Count.ToString("N0")}")
                ' The match key shown in the label is text only. The count itself reads the same
                ' WasFoundInSystemOrSource flag that the other modes use.
                output.AppendLine($"Number of documents found in Document Pro (Doc # + Department + Book + Page + VolCert): {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                output.AppendLine($"Number of documents not found in Document Pro (Doc # + Department + Book + Page + VolCert): {results.Documents.Where(Function(item) Not item.WasFoundInSystemOrSource).Count.ToString("N0")}")
                ' The print-queue and receipt counts are taken over all documents, independently
                ' of each other. A document tied to both a print queue and a receipt is counted in
                ' each line.
                output.AppendLine($"Number of documents in the public print queue ({If(args.IsValidating, "that would not be ", "not ")} deleted): {results.Documents.Where(Function(item) item.IsAssociatedWithPrintQueue).Count.ToString("N0")}")
                output.AppendLine($"Number of documents associated with receipts ({If(args.IsValidating, "that would not be ", "not ")} deleted): {results.Documents.Where(Function(item) item.IsAssociatedWithReceipt).Count.ToString("N0")}")
                ' A document counts as deleted only if it was found and is marked as deleted or to
                ' be deleted. Being marked without being found does not count.
                output.AppendLine($"Number of documents {If(args.IsValidating, "that would be ", String.Empty)}deleted: {results.Documents.Where(Function(item) item.WasFoundInSystemOrSource AndAlso item.WasOrWillBeDeleted).Count.ToString("N0")}")
                ' The database total is the sum, per document, of the images found on disk and
                ' those not found. The next two lines therefore always add up to this value.
                output.AppendLine($"Number of images found in database: {results.Documents.Sum(Function(doc) doc.ImagesFoundOnDisk.Count + doc.ImagesNotFoundOnDisk.Count).ToString("N0")}")
                output.AppendLine($"Number of images found on disk: {results.Documents.Sum(Function(doc) doc.ImagesFoundOnDisk.Count).ToString("N0")}")
                output.AppendLine($"Number of images not found on disk: {results.Documents.Sum(Function(doc) doc.ImagesNotFoundOnDisk.Count).ToString("N0")}")
                ' In a validating run these counts describe planned deletions, worded as "will
                ' be", while the document lines above use "would be".
                output.AppendLine($"Number of images {If(args.IsValidating, "that will be ", String.Empty)}deleted from database: {results.Documents.Sum(Function(doc) doc.ImagesDeletedFromDatabase.Count).ToString("N0")}")
                output.AppendLine($"Number of images {If(args.IsValidating, "that will be ", String.Empty)}deleted from disk: {results.Documents.Sum(Function(doc) doc.ImagesDeletedFromDisk.Count).ToString("N0")}")
                ' Deletion errors can only occur during a real delete, so this line is written
                ' only when not validating.
                If args.IsValidating = False Then
                    output.AppendLine($"Number of images that could not be deleted from disk due to errors: {results.Documents.Sum(Function(doc) doc.ImagesErrorWhileDeleting.Count).ToString("N0")}")
                End If
            End If

            ' WriteAllText creates the file, or replaces an existing file of the same name, and
            ' writes the text as UTF-8.
            IO.File.WriteAllText(outputFile, output.ToString())
        End If
    End Sub

#End Region

#End Region

End Class
End Namespace
