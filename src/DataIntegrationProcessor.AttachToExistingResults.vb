' Writes the report files for an images-only run that attaches images to existing documents, using
' the collected _imagesOnlyAttachToExistingResults and the wizard's step 2 choice. The summary
' file is always written first. Each detail file is written only when at least one matching page
' exists, and gets the validating flag, titles and connection text from args.
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.DataIntegrationWizard

Namespace Processors
Partial Public Class DataIntegrationProcessor

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.WritingFilesToFileSystemIsNotStartedInUnitTest)>
    Private Sub _WriteImagesOnlyAttachToExistingDocumentsResults(args As DataIntegrationWizardDataArgs, results As ImageResults)
        _WriteImagesOnlyAttachToExistingDocumentsSummaryFile(args)

        ' Existing-page reports apply only when step 2 chose FromImages and some document has
        ' existing pages.
        If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.FromImages AndAlso _imagesOnlyAttachToExistingResults.DocumentsFromImages.Any(Function(item) item.ExistingPages.Any) Then
            _WriteImagesOnlyAttachToExistingDocumentsImagesDeletedDetailFile(args.IsValidating, args.BaseTitle, args.SecondaryTitle, args.ConnectionText)
            Dim imageFilesDeleted = _imagesOnlyAttachToExistingResults.DocumentsFromImages.SelectMany(Function(doc) doc.ExistingPages.Where(Function(page) Not page.FoundOnDisk)).Count
            Dim imageFilesNotDeleted = _imagesOnlyAttachToExistingResults.DocumentsFromImages.SelectMany(Function(doc) doc.ExistingPages.Where(Function(page) page.ErrorRemoving)).Count
            ' Either count triggers the file, so 0 pages missing on disk and 2 with ErrorRemoving
            ' still writes it.
            If imageFilesDeleted > 0 OrElse imageFilesNotDeleted > 0 Then
                _WriteImagesOnlyAttachToExistingDocumentsImageFilesNotDeletedDetailFile(args.IsValidating, args.BaseTitle, args.SecondaryTitle, args.ConnectionText)
            End If
        End If
        If _imagesOnlyAttachToExistingResults.DocumentsFromImages.Any(Function(item) item.Pages.Any(Function(image) image.AddToDocumentPro)) Then
            _WriteImagesOnlyAttachToExistingDocumentsImagesAddedDetailFile(args.IsValidating, args.BaseTitle, args.SecondaryTitle, args.ConnectionText)
        End If

        ' Pages split by AddToDocumentPro, so the added file, the not-added file, or both may be
        ' written.
        If _imagesOnlyAttachToExistingResults.DocumentsFromImages.Any(Function(item) item.Pages.Any(Function(image) Not image.AddToDocumentPro)) Then
            _WriteImagesOnlyAttachToExistingDocumentsImagesNotAddedDetailFile(args.IsValidating, args.BaseTitle, args.SecondaryTitle, args.ConnectionText)
        End If
    End Sub

End Class
End Namespace
