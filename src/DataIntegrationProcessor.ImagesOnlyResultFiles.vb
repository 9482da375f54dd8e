' Writes plain-text result reports for the images-only paths into the configured output folder: a
' summary plus detail files for creating new documents from .tif files, and detail files for
' attaching images to existing documents. Each writer builds its text in a StringBuilder, starts
' with the review text stripped of markup, then counts and lists entries from the results objects
' held on the class and from _wizardData. Those results must be filled before any writer runs, and
' a writer that finds them Nothing writes nothing. File names carry "validate_" for
' validation-only runs and a StartTime stamp down to the second.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DocuProCommon
Imports DocuProCommon.Core.Attributes
Imports MoreLinq

Namespace Processors

    Partial Public Class DataIntegrationProcessor

#Region " Writing Outputs "

        ''' <summary>
        ''' Entry point for the create-new reports. The summary is always requested, but each detail
        ''' file is written only when the list it reports on has entries, so no empty detail files
        ''' appear.
        ''' </summary>
        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.IOEntry)>
        Private Sub _WriteImagesOnlyAddNewDocumentsResults(validationOnly As Boolean, baseTitle As String, secondaryTitle As String, connectionText As String)
            _WriteImagesOnlyAddNewDocumentsSummaryFile(validationOnly, baseTitle, secondaryTitle, connectionText)
            If _imagesOnlyCreateNewResults.DocumentsCreated.Any Then _WriteImagesOnlyAddNewDocumentsDocsAddedDetailFile(validationOnly, baseTitle, secondaryTitle, connectionText)
            ' Non-sequential entries whose document was created are left out here, because those
            ' documents were made; only entries without a created document count as not added.
            If _imagesOnlyCreateNewResults.ExistingDocuments.Any OrElse _imagesOnlyCreateNewResults.ImagesWithInvalidFileNameFormats.Any OrElse
                _imagesOnlyCreateNewResults.NonSequentialPages.Any(Function(item) Not item.DocumentCreated) Then _WriteImagesOnlyAddNewDocumentsDocsNotAddedDetailFile(validationOnly, baseTitle, secondaryTitle, connectionText)
            If _imagesOnlyCreateNewResults.NonSequentialPages.Any Then _WriteImagesOnlyAddNewDocumentsNonSequentialPagesFile(validationOnly, baseTitle, secondaryTitle, connectionText)
            ' Explorer opens the output folder after the files are written, in validation runs as
            ' well.
            Process.Start("explorer.exe", _wizardData.SharedSettings.OutputFileFolder)
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.IOEntry)>
        Private Sub _WriteImagesOnlyAddNewDocumentsSummaryFile(validationOnly As Boolean, baseTitle As String, secondaryTitle As String, connectionText As String)
            If _imagesOnlyCreateNewResults IsNot Nothing AndAlso _wizardData IsNot Nothing Then
                ' With validationOnly True the name is "images_create_validate_summary_" followed
                ' by a 14-digit timestamp and ".txt"; otherwise the "validate_" part is empty.
                Dim _fileName = $"images_create_{If(validationOnly, "validate_", String.Empty)}summary_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim _fullPath = System.IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, _fileName)
                Dim _outputText As New StringBuilder
                ' The lazy pattern removes each tag separately, so "<b>Title</b>" becomes "Title"
                ' rather than the whole span being removed.
                Dim _formatedReviewText = Regex.Replace(GetFormattedReviewText(baseTitle, secondaryTitle, connectionText, True), "<.*?>", String.Empty)
                Dim _imagesNotAdded As New List(Of String)
                _imagesNotAdded.AddRange(_imagesOnlyCreateNewResults.ExistingDocuments)
                ' NonSequentialPages can hold several entries for one document, and DistinctBy
                ' keeps one per DocumentNumber. For example, two entries for document "D7" add
                ' "D7" once.
                _imagesNotAdded.AddRange(_imagesOnlyCreateNewResults.NonSequentialPages.DistinctBy(Function(item) item.DocumentNumber).Select(Function(item) item.DocumentNumber).ToList)
                _imagesNotAdded.AddRange(_imagesOnlyCreateNewResults.ImagesWithInvalidFileNameFormats)
                _outputText.AppendLine(_formatedReviewText)
                _outputText.AppendLine($"Number of .tif files found in source directory: {_imagesOnlyCreateNewResults.TifFilesOnDiskCount.ToString("N0")}")
                _outputText.AppendLine($"Number of documents found in source files: {_imagesOnlyCreateNewResults.DocumentsInSource.Count.ToString("N0")}")
                _outputText.AppendLine($"Number of documents {If(validationOnly, "that would be created", "created")}: {_imagesOnlyCreateNewResults.DocumentsCreated.Count.ToString("N0")}")
                ' The list mixes existing-document entries, non-sequential document numbers and
                ' invalid file names, so Distinct counts a value found in more than one source
                ' once.
                _outputText.AppendLine($"Number of images {If(validationOnly, "that would not generate documents (or be added to documents)", "that did not generate documents and were not added to documents")}: " &
                                       $"{_imagesNotAdded.Distinct.Count.ToString("N0")}")
                _outputText.AppendLine($"  Number of documents that already exist: {_imagesOnlyCreateNewResults.ExistingDocuments.Distinct.Count.ToString("N0")}")
                ' These two lines split NonSequentialPages on DocumentCreated and count entries,
                ' not distinct documents, so a document with several entries adds to the count
                ' more than once.
                _outputText.AppendLine($"  Number of documents created where pages were not added due to missing previous pages: {_imagesOnlyCreateNewResults.NonSequentialPages.Where(Function(item) item.DocumentCreated).Count.ToString("N0")}")
                _outputText.AppendLine($"  Number of documents not created due to missing page 1: {_imagesOnlyCreateNewResults.NonSequentialPages.Where(Function(item) Not item.DocumentCreated).Count.ToString("N0")}")
                _outputText.AppendLine($"  Number of .tif files with invalid file formats: {_imagesOnlyCreateNewResults.ImagesWithInvalidFileNameFormats.Count.ToString("N0")}")
                ' WriteAllText creates the file, or replaces it if a file with that name exists.
                File.WriteAllText(_fullPath, _outputText.ToString)
            End If
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.IOEntry)>
        Private Sub _WriteImagesOnlyAttachToExistingDocumentsImagesAddedDetailFile(validationOnly As Boolean, baseTitle As String, secondaryTitle As String, connectionText As String)
            If _imagesOnlyAttachToExistingResults IsNot Nothing AndAlso _wizardData IsNot Nothing Then
                ' The prefix follows the wizard's step-2 choice: "remove_and_attach_" for the
                ' remove-and-attach option and "attach_" for anything else. The "validate_" marker
                ' comes after it.
                Dim _fileName = $"images_{If(_wizardData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.RemoveAndAttachTifFilesToExistingDocuments, "remove_and_attach_", "attach_")}{If(validationOnly, "validate_", String.Empty)}images_added_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim _fullPath = System.IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, _fileName)
                Dim _outputText As New StringBuilder
                Dim _formatedReviewText = Regex.Replace(GetFormattedReviewText(baseTitle, secondaryTitle, connectionText, True), "<.*?>", String.Empty)

                _outputText.AppendLine(_formatedReviewText)
                ' A document counts as added to only if at least one of its pages is flagged
                ' AddToDocumentPro.
                Dim _documentsAddedTo = _imagesOnlyAttachToExistingResults.DocumentsFromImages.Where(Function(item) item.Pages.Any(Function(image) image.AddToDocumentPro)).ToList
                ' Each projected entry keeps only the flagged pages. The total below and the
                ' listing loop both read this same projection, so the count and the listed lines
                ' agree.
                Dim _pagesAdded = _documentsAddedTo.Select(Function(doc)
                                                               Return New With {.DocumentNumber = doc.DocumentNumber,
                                                                                .PagesAdded = doc.Pages.Where(Function(page) page.AddToDocumentPro).ToList}
                                                           End Function)
                _outputText.AppendLine($"Number of documents found that images {If(validationOnly, "will be added to", "were added to")}: {_documentsAddedTo.Count.ToString("N0")}")
                ' Sums the flagged pages across documents. Two documents with 3 and 2 flagged
                ' pages report 5.
                _outputText.AppendLine($"Number of images {If(validationOnly, "that would be added", "added")}: {_pagesAdded.Sum(Function(item) item.PagesAdded.Count).ToString("N0")}")
                _outputText.AppendLine()
                For Each _doc In _pagesAdded
                    ' Pages are sorted by page number within each document, and documents keep
                    ' their order in the results. Each line reads like "D7 - Page 3".
                    For Each _page In _doc.PagesAdded.OrderBy(Function(item) item.PageNumber).ToList
                        _outputText.AppendLine($"{_doc.DocumentNumber} - Page {_page.PageNumber}")
                    Next
                Next
                System.IO.File.WriteAllText(_fullPath, _outputText.ToString)
            End If
        End Sub

        <ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.IOEntry)>
        Private Sub _WriteImagesOnlyAttachToExistingDocumentsImageFilesNotDeletedDetailFile(validationOnly As Boolean, baseTitle As String, secondaryTitle As String, connectionText As String)
            If _imagesOnlyAttachToExistingResults IsNot Nothing AndAlso _wizardData IsNot Nothing Then
                Dim _fileName = $"images_{If(_wizardData.Step2Choice = Enums.DataIntegrationWizardStep2Choice.RemoveAndAttachTifFilesToExistingDocuments, "remove_and_attach_", "attach_")}{If(validationOnly, "validate_", String.Empty)}images_not_removed_from_disk_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Dim _fullPath = System.IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, _fileName)
                Dim _outputText As New StringBuilder
                Dim _formatedReviewText = Regex.Replace(GetFormattedReviewText(baseTitle, secondaryTitle, connectionText, True), "<.*?>", String.Empty)

                _outputText.AppendLine(_formatedReviewText)

                ' Flattens ExistingPages across every document and keeps pages not found on disk.
                ' The list holds pages, so its count is a count of image files.
                Dim _docsMissingFiles = _imagesOnlyAttachToExistingResults.DocumentsFromImages.SelectMany(Function(doc) doc.ExistingPages.Where(Function(page) Not page.FoundOnDisk)).ToList
                ' The filter is applied independently of the one above, so a page with both flags
                ' set appears in both sections.
                Dim _docsWithErrors = _imagesOnlyAttachToExistingResults.DocumentsFromImages.SelectMany(Function(doc) doc.ExistingPages.Where(Function(page) page.ErrorRemoving)).ToList

                _outputText.AppendLine($"Number of images that have a database entry but the file does not exist on disk: {_docsMissingFiles.Count.ToString("N0")}")
                _outputText.AppendLine()
                ' Only file names are listed, one per line, under the count for missing files.
                For Each doc In _docsMissingFiles
                    _outputText.AppendLine(doc.FileName)
                Next

                _outputText.AppendLine()
                _outputText.AppendLine($"Number of images that have a database entry but the system was not able to remove the file from the disk: {_docsWithErrors.Count.ToString("N0")}")
                _outputText.AppendLine()
                ' Pages whose file could not be removed are listed the same way, after a blank
                ' line and their own count.
                For Each doc In _docsWithErrors
                    _outputText.AppendLine(doc.FileName)
                Next
                File.WriteAllText(_fullPath, _outputText.ToString)
            End If
        End Sub

#End Region

    End Class

End Namespace
