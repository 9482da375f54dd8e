' Gathers per-file statistics while image source files are scanned, then writes them as plain-text
' reports into the output folder named in the wizard's shared settings. While scanning,
' _SetSourceAndCheckForDuplicateSourceFile sorts each file into either the source listing or the
' duplicate listing, and _SetTifFileDetails counts TIFF files and their pages in the same
' ImageResults. Afterwards, _WriteAnalyzeImagesResultsToFiles calls each report writer in a fixed
' order. Every report name ends with StartTime in "yyyyMMddHHmmss" form, so all files from one run
' share one 14-digit suffix. Some writers overwrite their file, while others prepend a summary
' header to a file that must already exist at that path.
Imports System.Linq.Expressions
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ServiceModel
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec.Tiff
Imports DocuProCommon.Arguments
Imports DocuProCommon.Constants
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Core.Extensions.PrimitiveTypes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.DataIntegrationWizard
Imports DocuProCommon.POCO.DataIntegrationWizard.DocumentPages
Imports DocuProCommon.POCO.Internal
Imports DocuProCommon.POCO.Lookups
Imports DocuProDataAccess
Imports System.Data.Entity
Imports System.Data.Entity.Core
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Namespace Processors
Partial Public Class DataIntegrationProcessor

    ''' <summary>
    ''' Records one scanned file. foundSource is the listing entry already matched for this file, or
    ''' Nothing if none was matched. With Nothing, the file is added to SourceFilesListing, with its
    ''' short name as display text and its full path as value. Otherwise it is tracked as a
    ''' duplicate, keyed by file name without regard to case.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _SetSourceAndCheckForDuplicateSourceFile(ByRef results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults,
                                                    fileInfo As FileInfo,
                                                    ByRef foundSource As DocuProCommon.POCO.Lookups.StringValueComboBoxItem)
        If foundSource Is Nothing Then
            results.SourceFilesListing.Add(New StringValueComboBoxItem With {.DisplayText = fileInfo.Name, .Value = fileInfo.FullName})
        Else
            Dim sourceFileName = fileInfo.Name
            ' SingleOrDefault throws if two entries match one name. The code keeps at most one
            ' entry per name, because it adds an entry only when this lookup returns Nothing.
            Dim existingDuplicate = results.DuplicateSourceFiles.SingleOrDefault(Function(x) x.FileName.EqualsIgnoreCase(sourceFileName))
            If existingDuplicate Is Nothing Then
                ' On the first duplicate, the entry gets both the earlier location
                ' (foundSource.Value) and this path. For example, a.tif seen in dir1 and then in
                ' dir2 gives LocationsFound {dir1\a.tif, dir2\a.tif}, which is a count of 2.
                Dim duplicateFileListing = New DuplicateFileListing With {.FileName = sourceFileName}
                results.DuplicateSourceFiles.Add(duplicateFileListing)
                ' These lookups find the entry added just above, which is the same object as
                ' duplicateFileListing.
                results.DuplicateSourceFiles.SingleOrDefault(Function(x) x.FileName.EqualsIgnoreCase(sourceFileName)).LocationsFound.Add(
                    foundSource.Value)
                results.DuplicateSourceFiles.SingleOrDefault(Function(x) x.FileName.EqualsIgnoreCase(sourceFileName)).LocationsFound.Add(
                    fileInfo.FullName)
            Else
                ' Third and later sightings add only the new path, so LocationsFound.Count always
                ' equals the number of times the name was seen.
                existingDuplicate.LocationsFound.Add(fileInfo.FullName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Opens the file as a TIFF with Atalasoft's TiffDocument and classifies it by page count. More
    ''' than one page counts as multi-page, and anything else, including zero pages, counts as
    ''' single-page. TifFilesOnDiskCount rises on every call that gets past the constructor, so
    ''' single plus multi equals the total. If opening throws, none of the three counters change.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _SetTifFileDetails(ByRef results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults, fileInfo As FileInfo)
        Dim tifDocument = New TiffDocument(fileInfo.FullName)

        If tifDocument.Pages.Count > 1 Then
            results.MultiPageTiffCount += 1
        Else
            results.SinglePageTiffCount += 1
        End If

        results.TifFilesOnDiskCount += 1
    End Sub
    ''' <summary>
    ''' Prepends a "documents found" summary to the matching report file. The base name depends on
    ''' the source chosen in step 1, the action chosen in step 2, and whether the run is only
    ''' validating. The Document Pro block and the data-file block below are independent, so a
    ''' data-file run can update two different files.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteImagesFoundDocumentsResults(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        If _wizardData IsNot Nothing AndAlso results IsNot Nothing Then
            ' A data-file source also reaches this block, because the data-file run is compared
            ' against Document Pro as well.
            If (_wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DocumentPro OrElse
                _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataFile) AndAlso
                results.DocumentsFoundInDocumentPro.Any() Then

                Dim baseFileName = String.Empty
                If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze Then
                    baseFileName = images_analyze_docsfound_in_document_pro_file_name
                ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                    If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DocumentPro Then
                        If args.IsValidating Then
                            baseFileName = images_create_validate_docsfound_in_document_pro_file_name
                        Else
                            baseFileName = images_create_docsfound_in_document_pro_file_name
                        End If
                    Else
                        If args.IsValidating Then
                            baseFileName = images_attach_validate_docsfound_in_document_pro_file_name
                        Else
                            baseFileName = images_attach_docsfound_in_document_pro_file_name
                        End If
                    End If
                ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Attach Then
                    If args.IsValidating Then
                        baseFileName = images_attach_validate_docsfound_in_document_pro_file_name
                    Else
                        baseFileName = images_attach_docsfound_in_document_pro_file_name
                    End If
                End If

                ' If Step2Choice is none of the three handled values, baseFileName stays empty and
                ' the name becomes "_" followed by the timestamp.
                Dim fileName = $"{baseFileName}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

                Dim sb As New StringBuilder()
                ' The review text is asked for with True, and the non-greedy "<.*?>" then removes
                ' each tag on its own. For example, "<b>Title</b>" becomes "Title", and a greedy
                ' pattern would have removed the text between the tags too.
                Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                              args.ConnectionText, True), "<.*?>", String.Empty)
                sb.AppendLine(line)
                sb.AppendLine($"Number of documents found in Document Pro: {results.DocumentsFoundInDocumentPro.Count.ToString("N0")}")
                sb.AppendLine()
                ' The file's current text is read first and written back after the new header, so
                ' the header ends up on top. The file must already exist, because File.ReadAllText
                ' throws FileNotFoundException otherwise.
                Dim currentResults = File.ReadAllText(reportFilePath)
                File.WriteAllText(reportFilePath, sb.ToString + currentResults)
            End If

            If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataFile AndAlso
                results.DocumentsFoundInDataFile.Any() Then

                Dim baseFileName = String.Empty
                If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze Then
                    baseFileName = images_analyze_docsfound_in_data_file_file_name
                Else
                    If args.IsValidating Then
                        baseFileName = images_attach_validate_docsfound_in_data_file_file_name
                    Else
                        baseFileName = images_attach_docsfound_in_data_file_file_name
                    End If
                End If

                Dim fileName = $"{baseFileName}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

                Dim sb As New StringBuilder()
                Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                              args.ConnectionText, True), "<.*?>", String.Empty)
                sb.AppendLine(line)
                sb.AppendLine($"Number of documents found in data file: {results.DocumentsFoundInDataFile.Count.ToString("N0")}")
                sb.AppendLine()
                Dim currentResults = File.ReadAllText(reportFilePath)
                File.WriteAllText(reportFilePath, sb.ToString + currentResults)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Prepends the invalid-file-format count to an existing report file. It runs only when at
    ''' least one image was flagged, so an empty list leaves the file untouched. The same
    ''' existing-file rule applies here as in the other prepending writers.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteAnalyzeImagesInvalidFileFormatResults(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        If _wizardData IsNot Nothing AndAlso results IsNot Nothing AndAlso
            results.ImagesWithInvalidFileNameFormats.Any() Then
            Dim fileName = $"images_analyze_invalid_file_formats_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

            Dim sb As New StringBuilder()
            Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                      args.ConnectionText, True), "<.*?>", String.Empty)
            sb.AppendLine(line)
            sb.AppendLine($"Number of .tif files with invalid file formats: {results.ImagesWithInvalidFileNameFormats.Count.ToString("N0")}")
            sb.AppendLine()
            Dim currentResults = File.ReadAllText(reportFilePath)
            File.WriteAllText(reportFilePath, sb.ToString + currentResults)
        End If
    End Sub
    ''' <summary>
    ''' Writes the main summary with File.WriteAllText, which replaces any earlier content, so this
    ''' file needs no existing copy. Counts use "N0", which adds the culture's group separator, so
    ''' 1234 prints as "1,234" under an English culture.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteAnalyzeImagesMainResults(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        If results IsNot Nothing AndAlso _wizardData IsNot Nothing Then

            Dim fileName = $"images_analyze_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

            Dim sb As New StringBuilder()
            Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                      args.ConnectionText, True), "<.*?>", String.Empty)
            sb.AppendLine(line)
            sb.AppendLine($"Number of .tif files in source directory (including subdirectories): {results.TifFilesOnDiskCount.ToString("N0")}")
            sb.AppendLine($"Number of single page .tif files in source directory (including subdirectories): {results.SinglePageTiffCount.ToString("N0")}")
            sb.AppendLine($"Number of multi-page .tif files in source directory (including subdirectories): {results.MultiPageTiffCount.ToString("N0")}")
            sb.AppendLine($"Number of .tif files with invalid file formats: {results.ImagesWithInvalidFileNameFormats.Count.ToString("N0")}")
            sb.AppendLine($"Number of documents found in source files: {results.DocumentsFromImagesOLD.Count.ToString("N0")}")
            ' The found and not-found pair is written only for the matching step-1 source. Any
            ' other choice writes neither pair.
            If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DocumentPro Then
                sb.AppendLine($"Number of documents found in Document Pro: {results.DocumentsFoundInDocumentPro.Count.ToString("N0")}")
                sb.AppendLine($"Number of documents not found in Document Pro: {results.DocumentsNotFoundInDocumentPro.Count.ToString("N0")}")
            ElseIf _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataFile Then
                sb.AppendLine($"Number of documents found in data file: {results.DocumentsFoundInDataFile.Count.ToString("N0")}")
                sb.AppendLine($"Number of documents not found in data file: {results.DocumentsNotFoundInDataFile.Count.ToString("N0")}")
            End If
            ' Document count and image count differ. For example, two documents missing 2 and 3
            ' earlier pages give 2 documents but 5 images.
            sb.AppendLine($"Number of documents that have non-sequential pages: {results.NonSequentialPages.Count.ToString("N0")}")
            sb.AppendLine($"Number of images classified as non-sequential (missing at least one previous page): {results.NonSequentialPages.Sum(Function(item) item.NonSequentialPages.Count).ToString("N0")}")
            ' This counts distinct duplicated file names, not copies. One name found in three
            ' folders adds 1.
            sb.AppendLine($"Number of images duplicated in the source location: {results.DuplicateSourceFiles.Count.ToString("N0")}")
            sb.AppendLine()
            sb.AppendLine("File Extension Breakdown")
            ' Extensions are sorted by StringValue with the default comparer, and their counts are
            ' printed without "N0" formatting.
            For Each fileType In results.FileTypes.OrderBy(Function(type) type.StringValue).ToList
                sb.AppendLine($"{fileType.StringValue}: {fileType.IntegerValue}")
            Next
            File.WriteAllText(reportFilePath, sb.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the non-sequential report with both totals, then lists each document ordered by
    ''' DocumentNumber. Under each document, its flagged page numbers appear in ascending order,
    ''' with a blank line between documents.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteAnalyzeImagesNonSequentialPagesResults(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        If _wizardData IsNot Nothing AndAlso results IsNot Nothing AndAlso
            results.NonSequentialPages.Any() Then
            Dim fileName = $"images_analyze_non_sequential_pages_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

            Dim sb As New StringBuilder()
            Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                      args.ConnectionText, True), "<.*?>", String.Empty)
            sb.AppendLine(line)
            sb.AppendLine($"Total # of documents that have non-sequential pages: {results.NonSequentialPages.Count.ToString("N0")}")
            sb.AppendLine($"Total # of images classified as non-sequential (missing at least one previous page): {results.NonSequentialPages.Sum(Function(item) item.NonSequentialPages.Count).ToString("N0")}")
            sb.AppendLine()
            For Each document In results.NonSequentialPages.OrderBy(Function(item) item.DocumentNumber).ToList
                sb.AppendLine(document.DocumentNumber)
                For Each pageNumber In document.NonSequentialPages.OrderBy(Function(item) item).ToList
                    sb.AppendLine($"  Page {pageNumber}")
                Next
                sb.AppendLine()
            Next
            File.WriteAllText(reportFilePath, sb.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Prepends a "not found" summary. A Document Pro source always uses one fixed name. A
    ''' data-file source chooses the name by step-2 action and validation flag, and in that branch
    ''' any action other than Analyze ends in the attach names. Each target file must already exist,
    ''' as with the other prepending writers.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteImagesNotFoundDocumentsResults(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        If _wizardData IsNot Nothing AndAlso results IsNot Nothing Then
            If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DocumentPro AndAlso
            results.DocumentsNotFoundInDocumentPro.Any() Then
                ' Unlike the data-file branch, this name ignores Step2Choice and IsValidating.
                Dim fileName = $"images_analyze_docsnotfound_in_document_pro_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)


                Dim sb As New StringBuilder()
                Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                          args.ConnectionText, True), "<.*?>", String.Empty)
                sb.AppendLine(line)
                sb.AppendLine($"Number of documents not found in Document Pro: {results.DocumentsNotFoundInDocumentPro.Count.ToString("N0")}")
                sb.AppendLine()
                Dim currentResults = File.ReadAllText(reportFilePath)
                File.WriteAllText(reportFilePath, sb.ToString + currentResults)
            ElseIf _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataFile AndAlso
                        results.DocumentsNotFoundInDataFile.Any() Then
                Dim baseFileName = String.Empty
                If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze Then
                    baseFileName = images_analyze_docsnotfound_in_data_file_file_name
                ElseIf _wizardData.Step1Choice <> DataIntegrationWizardStep1Choice.DataFile AndAlso
                    _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                    If args.IsValidating Then
                        baseFileName = images_create_validate_docsnotfound_in_data_file_file_name
                    Else
                        baseFileName = images_create_docsnotfound_in_data_file_file_name
                    End If
                ElseIf _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataFile OrElse
                    _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Attach Then
                    If args.IsValidating Then
                        baseFileName = images_attach_validate_docsnotfound_in_data_file_file_name
                    Else
                        baseFileName = images_attach_docsnotfound_in_data_file_file_name
                    End If
                End If

                Dim fileName = $"{baseFileName}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

                Dim sb As New StringBuilder()
                Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                          args.ConnectionText, True), "<.*?>", String.Empty)
                sb.AppendLine(line)
                sb.AppendLine($"Number of documents not found in data file: {results.DocumentsNotFoundInDataFile.Count.ToString("N0")}")
                sb.AppendLine()
                Dim currentResults = File.ReadAllText(reportFilePath)
                File.WriteAllText(reportFilePath, sb.ToString + currentResults)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs every report writer for one result set. The main summary is written first and is
    ''' rebuilt whole on each call. Each later writer decides for itself whether its data is
    ''' present. results must not be Nothing, because the check before the non-sequential writer
    ''' reads its NonSequentialPages and would throw NullReferenceException after the earlier
    ''' writers had quietly skipped.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteAnalyzeImagesResultsToFiles(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        _WriteAnalyzeImagesMainResults(args, results)
        _WriteImagesFoundDocumentsResults(args, results)
        _WriteImagesNotFoundDocumentsResults(args, results)
        _WriteAnalyzeImagesSourceDuplicateResults(args, results)
        _WriteAnalyzeImagesInvalidFileFormatResults(args, results)
        ' That writer checks the same condition itself, so this guard only skips the call.
        If results.NonSequentialPages.Any Then
            _WriteAnalyzeImagesNonSequentialPagesResults(args, results)
        End If
    End Sub
    ''' <summary>
    ''' Overwrites the duplicate report. Names are listed alphabetically, each with its instance
    ''' count, for example "a.tif: 2 instances", followed by its sorted paths, each indented with a
    ''' tab.
    ''' </summary>
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.CASE_TOO_COMPLICATED_TO_TEST)>
    Private Sub _WriteAnalyzeImagesSourceDuplicateResults(args As DataIntegrationWizardDataArgs, results As DocuProCommon.POCO.DataIntegrationWizard.ImageResults)
        If _wizardData IsNot Nothing AndAlso results IsNot Nothing AndAlso
            results.DuplicateSourceFiles.Any() Then
            Dim fileName = $"images_analyze_duplicate_source_files_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            Dim reportFilePath = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)

            Dim sb As New StringBuilder()
            Dim line As String = Regex.Replace(GetFormattedReviewText(args.BaseTitle, args.SecondaryTitle,
                                                                      args.ConnectionText, True), "<.*?>", String.Empty)
            sb.AppendLine(line)
            sb.AppendLine($"Number of images duplicated in the source location: {results.DuplicateSourceFiles.Count.ToString("N0")}")
            sb.AppendLine()
            For Each duplicate In results.DuplicateSourceFiles.OrderBy(Function(item) item.FileName).ToList()
                sb.AppendLine($"{duplicate.FileName}: {duplicate.LocationsFound.Count.ToString("N0")} instances")
                ' Paths are sorted as plain strings with the default comparer, so the order does
                ' not depend on the order in which they were found during the scan.
                For Each location In duplicate.LocationsFound.OrderBy(Function(item) item).ToList
                    sb.AppendLine($"{vbTab}{location}")
                Next
                sb.AppendLine()
            Next
            File.WriteAllText(reportFilePath, sb.ToString)
        End If
    End Sub

End Class
End Namespace
