' Writes a plain-text report of the existing document pages that an images-only attach run
' removed, or would remove when only validating. It reads the shared results and wizard data, and
' exits without writing anything if either is missing. The header is the formatted review text
' with its tags stripped. Two totals follow, then one line for each removed page.
Imports DocuProCommon
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProDataAccess.DataAccessObjects
Imports System.Text
Imports DocuProCommon.Enums
Imports System.IO
Imports LORDELOR.ImportExport
Imports DocuProSecUtil
Imports System.Text.RegularExpressions
Imports MoreLinq

Namespace Processors
Partial Public Class DataIntegrationProcessor


#Region "Private Methods - Step 2 Utilities"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.SupportingCodeForOtherMethods)>
    Private Sub _WriteImagesOnlyAttachToExistingDocumentsImagesDeletedDetailFile(
        validationOnly As Boolean, baseTitle As String, secondaryTitle As String, connectionText As String)

        If _imagesOnlyAttachToExistingResults Is Nothing OrElse _wizardData Is Nothing Then Exit Sub

        ' For example, validating a remove-and-attach run gives
        ' "images_remove_and_attach_validate_images_removed_" followed by the 14-digit start time
        ' and ".txt".
        Dim fileName = String.Format("images_{0}{1}images_removed_{2}.txt",
                                 If(_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.RemoveAndAttachTifFilesToExistingDocuments,
                                 "remove_and_attach_", "attach_"), If(validationOnly, "validate_", String.Empty),
                                 StartTime.ToString("yyyyMMddHHmmss"))
        Dim detailsFile = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, fileName)
        Dim sb = New StringBuilder()
        ' The non-greedy pattern removes each tag on its own, so text between tags stays:
        ' "<b>Title</b>" becomes "Title".
        Dim reviewText = System.Text.RegularExpressions.Regex.Replace(
            GetFormattedReviewText(baseTitle, secondaryTitle, connectionText, True), "<.*?>", String.Empty)
        sb.AppendLine(reviewText)

        ' Documents with no existing pages are left out of both totals and the page listing.
        Dim docsWithPagesRemoved = _imagesOnlyAttachToExistingResults.DocumentsFromImages.
            Where(Function(item) item.ExistingPages.Any()).ToList()

        Dim docsWithPagesRemovedList = docsWithPagesRemoved.
            Select(Function(doc) New With {doc.DocumentNumber, .PagesRemoved = doc.ExistingPages}).
            ToList()

        sb.AppendLine(String.Format("Number of documents found that images {0}: {1}",
                                    If(validationOnly, "will be removed from", "were removed from"),
                                    docsWithPagesRemoved.Count.ToString("N0")))

        sb.AppendLine(String.Format("Number of images {0}: {1}", If(validationOnly, "that would be removed", "removed"),
            docsWithPagesRemovedList.Sum(Function(item) item.PagesRemoved.Count).ToString("N0")))

        sb.AppendLine()

        For Each item In docsWithPagesRemovedList
            ' Pages are sorted by number within each document, while documents keep their order
            ' from the results.
            For Each page In item.PagesRemoved.OrderBy(Function(oItem) oItem.PageNumber).ToList()
                sb.AppendLine(String.Format("{0} - Page {1}", item.DocumentNumber, page.PageNumber))
            Next
        Next

        ' An existing file with the same name is overwritten.
        File.WriteAllText(detailsFile, sb.ToString())
    End Sub

#End Region

End Class

End Namespace
