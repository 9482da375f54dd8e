' Two jobs read the data file, scan the images folder, copy each document's found page numbers
' onto its data record, then write the data and image results to files and open the output folder
' in Explorer. Both jobs set EndTime first and then check IsCancelling, so a cancelled run stops
' before any file is written. IsCancelling is set only by the background worker's cancelled event,
' and the jobs check it once, after all reading and matching are done.
Imports System.IO
Imports System.ServiceModel.Dispatcher
Imports Declarations
Imports DocuPro.Console.Common
Imports DocuProCommon
Imports DocuProCommon.Arguments
Imports DocuProCommon.Commands
Imports DocuProCommon.Commands.WorklistProcessorCommands
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.DataIntegrationWizard
Imports DocuProDataAccess
Imports Properties
Imports StreamParser

Namespace Processors
Partial Public Class DataIntegrationProcessor
#Region "Private Members"
    ''' <summary>
    ''' Set by both jobs once matching ends, even when the run is then abandoned for cancellation.
    ''' </summary>
    Private Property EndTime As DateTime

    Private Property IsCancelling As Boolean

#End Region


#Region "Private Job Functions"
    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Job)>
    Private Sub _CreateNewOrAttachToExistingFromDataAndAttachImages(args As DataIntegrationWizardDataArgs)
        Dim dataFileResults As POCO.DataIntegrationWorkerReadFileResults = Me._ReadDataFile(args.IsValidating)
        Me._imagesOnlyAttachToExistingResults = New ImageResults

        'Loop through image directory
        Me._RecurseImageDirectoryForImagesOnlyAttachToExisting(Me._wizardData.SharedSettings.ImagesFolder, args.IsValidating, dataFileResults)

        'Load found images into dataFileResults
        For Each doc In dataFileResults.Documents
            ' This searches the same collection being looped and compares case-insensitively, so
            ' it normally returns the current document itself; SingleOrDefault throws if two
            ' documents share a number differing only by case.
            Dim docFound =
                (From d In dataFileResults.Documents
                    Where d.DocumentNumber.Equals(doc.DocumentNumber, StringComparison.CurrentCultureIgnoreCase)
                    Select d).SingleOrDefault

            If docFound Is Nothing Then
                Continue For
            End If

            ' The recursion above fills this field, so it must run before this lookup.
            Dim docImages = (From d In Me._imagesOnlyAttachToExistingResults.DocumentsFromImages
                Where d.DocumentNumber.Equals(doc.DocumentNumber, StringComparison.CurrentCultureIgnoreCase)
                Select d).SingleOrDefault

            ' Every document's Images list is replaced. A match with pages 1, 2 and 3 gives {1, 2,
            ' 3}, and no match gives an empty list.
            docFound.Images = If(docImages Is Nothing, New List(Of Integer), docImages.Pages.Select(Function(x) x.PageNumber).ToList)
        Next

        Me.EndTime = Now
        If Me.IsCancelling Then
            Return
        End If

        'Write Results To File
        Me._WriteDataResultsToFiles(args, dataFileResults)
        Me._WriteImagesOnlyAttachToExistingDocumentsResults(args, Me._imagesOnlyAttachToExistingResults)
        Process.Start("explorer.exe", Me._wizardData.SharedSettings.OutputFileFolder)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Job)>
    Private Sub _AnalyzeImagesAndData(args As DataIntegrationWizardDataArgs)
        Dim dataFileResults As POCO.DataIntegrationWorkerReadFileResults = Me._ReadDataFile(args.IsValidating)
        Dim imageResults As New POCO.DataIntegrationWizard.ImageResults

        'Loop through image directory
        Me._RecurseImageDirectory(Me._wizardData.SharedSettings.ImagesFolder, args.IsValidating, imageResults, dataFileResults)

        'Load found images into dataFileResults
        For Each doc In imageResults.DocumentsFoundInDataFile
            ' Only images already matched to the data file are applied, so data records with no
            ' images keep their existing Images.
            Dim docFound =
                    (From d In dataFileResults.Documents
                        Where d.DocumentNumber.Equals(doc.DocumentNumber, StringComparison.CurrentCultureIgnoreCase)
                        Select d).SingleOrDefault

            If docFound Is Nothing Then
                Continue For
            End If

            ' The image entry's page list is assigned directly, not copied.
            docFound.Images = doc.PagesOLD
        Next

        Me.EndTime = Now
        If Me.IsCancelling Then
            Return
        End If

        'Write Results To File
        Me._WriteDataResultsToFiles(args, dataFileResults)
        Me._WriteAnalyzeImagesResultsToFiles(args, imageResults)
        Process.Start("explorer.exe", Me._wizardData.SharedSettings.OutputFileFolder)
    End Sub

#End Region


#Region "Background Worker Events"

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.BackgroundWorker)>
    Private Sub BackgroundWorker_Cancelled(obj As Boolean)
        ' The running jobs read this flag after matching.
        Me.IsCancelling = True
    End Sub

#End Region

End Class
End Namespace
