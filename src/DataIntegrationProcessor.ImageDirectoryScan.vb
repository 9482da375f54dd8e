' Scans an image folder tree for the data integration wizard, grouping TIFF pages into document
' listings and flagging pages that arrive out of order. _RecurseImageDirectory drives the scan. It
' descends into subfolders first. For each visible file it records the source and type. For each
' TIFF whose name parses into a document and page, it picks one of four handlers by wizard mode
' and by whether the document exists in the database or in the data file that was read. On a
' document's first page, a handler creates a listing and writes the document number to a
' timestamped text file in the output folder; later pages are added to that listing. The page list
' the handler leaves is then passed to the out-of-order check, which walks back through lower page
' numbers against that list and, when a document id is known, against the database.
Imports System.IO
Imports DocuProCommon
Imports DocuProCommon.Configuration
Imports DocuProCommon.Core.Extensions
Imports DocuProCommon.DataIntegration
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProDataAccess.DAL
Imports DocuProSecUtil
Namespace Processors
Partial Public Class DataIntegrationProcessor




#Region "Images"

    'Document is in Document Pro and Document is in Data File	Do Not Create a Document and add pages to existing Document
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NoBusinessPurpose)>
    Private Sub _HandleDocumentFromImageFoundInDocumentPro(ByRef results As DataIntegrationWizard.ImageResults,
                                                           ByVal pageNumber As String,
                                                           ByVal documentNumber As String,
                                                           ByVal isValidating As Boolean,
                                                           ByRef foundExisting As DataIntegrationWizard.DocumentWithPagesListing)

        ' On the first page seen for a document, a new listing is built and handed back through
        ' the ByRef parameter; the caller reads PagesOLD from it right after this call, so it must
        ' not be left as Nothing.
        If (foundExisting Is Nothing) Then
            foundExisting = New DataIntegrationWizard.DocumentWithPagesListing()
            ' The id comes from the database lookup by number and department; the caller passes it
            ' on to the out-of-order check, where a positive id lets missing lower pages be looked
            ' up in the database.
            foundExisting.DocumentId = CInt(_documentDal.Value.GetDocumentIdByNumberAndDepartment(documentNumber, _wizardData.SharedSettings.DepartmentId))
            foundExisting.DocumentNumber = documentNumber
            foundExisting.PagesOLD.Add(CInt(pageNumber))
            results.DocumentsFoundInDocumentPro.Add(foundExisting)

            ' The document number is written out only in Images with Analyze mode; because this
            ' test already requires Analyze, the first branch below is the one taken here.
            If (Me._wizardData.Step1Choice = DataIntegrationWizardStep1Choice.Images AndAlso Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze) Then
                Dim fileName As String = String.Empty

                If (Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze) Then
                    fileName = images_analyze_docsfound_in_document_pro_file_name
                ElseIf (Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create) Then
                    If (isValidating) Then
                        fileName = images_create_validate_docsfound_in_document_pro_file_name
                    Else
                        fileName = images_create_docsfound_in_document_pro_file_name
                    End If
                ElseIf (Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Attach) Then
                    If (isValidating) Then
                        fileName = images_attach_validate_docsfound_in_document_pro_file_name
                    Else
                        fileName = images_attach_docsfound_in_document_pro_file_name
                    End If
                End If

                ' The run's StartTime, formatted as yyyyMMddHHmmss, is appended to the name, so
                ' every document logged in one run lands in the same file and separate runs write
                ' separate files.
                Dim _logDocsOutputFile As String = String.Format("{0}_{1}.txt", fileName, Me.StartTime.ToString("yyyyMMddHHmmss"))
                Dim _logDocsOutputPath As String = Path.Combine(Me._wizardData.SharedSettings.OutputFileFolder, _logDocsOutputFile)

                Dim _logDocFound As List(Of String) = New List(Of String)()
                _logDocFound.Add(documentNumber)
                ' AppendAllLines creates the file if it is missing and adds one line; since this
                ' runs only when a listing is first created, each document number is written once
                ' per run.
                File.AppendAllLines(_logDocsOutputPath, _logDocFound)
            End If

            ' Returning here keeps the first page from being added a second time by the code
            ' below.
            Return
        End If


        ' SingleOrDefault on a list of Integer yields 0 when the page is absent, and the widened
        ' Integer? then always has a value, so the page is added only when it is not yet listed;
        ' keeping each page once also keeps SingleOrDefault from finding two matches.
        Dim foundPageNumber As Integer? = foundExisting.PagesOLD.SingleOrDefault(Function(item) item = CInt(pageNumber))
        If (Not foundPageNumber.HasValue OrElse foundPageNumber.Value = 0) Then
            foundExisting.PagesOLD.Add(CInt(pageNumber))
        End If
    End Sub

    'Document is in Data File and	Document is in Document Pro	Update Document in Database and add pages to existing Document
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NoBusinessPurpose)>
    Private Sub _HandleDocumentFromImageFoundInDataFile(ByRef results As DataIntegrationWizard.ImageResults,
                                                        ByVal pageNumber As String,
                                                        ByVal documentNumber As String,
                                                        ByVal isValidating As Boolean,
                                                        ByRef foundExisting As DataIntegrationWizard.DocumentWithPagesListing)

        ' Reached only in Images and Box mode when the data file contains the document; the new
        ' listing goes back through ByRef so the caller can read its pages.
        If (foundExisting Is Nothing) Then
            foundExisting = New DataIntegrationWizard.DocumentWithPagesListing()
            foundExisting.DocumentId = CInt(_documentDal.Value.GetDocumentIdByNumberAndDepartment(documentNumber, _wizardData.SharedSettings.DepartmentId))
            foundExisting.DocumentNumber = documentNumber
            foundExisting.PagesOLD.Add(CInt(pageNumber))
            results.DocumentsFoundInDataFile.Add(foundExisting)

            Dim fileName As String = String.Empty

            ' Example: in Images and Box with Create while validating, the Create branch is
            ' skipped because Step1 is ImagesAndBox, and the third branch picks the attach
            ' validate name; Analyze is checked first and wins in any mode.
            If (Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze) Then
                fileName = images_analyze_docsfound_in_data_file_file_name
            ElseIf (Me._wizardData.Step1Choice <> DataIntegrationWizardStep1Choice.ImagesAndBox AndAlso Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create) Then
                If (isValidating) Then
                    fileName = images_create_validate_docsfound_in_data_file_file_name
                Else
                    fileName = images_create_docsfound_in_data_file_file_name
                End If
            ElseIf (Me._wizardData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndBox OrElse Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Attach) Then
                If (isValidating) Then
                    fileName = images_attach_validate_docsfound_in_data_file_file_name
                Else
                    fileName = images_attach_docsfound_in_data_file_file_name
                End If
            End If

            Dim _logDocsOutputFile As String = String.Format("{0}_{1}.txt", fileName, Me.StartTime.ToString("yyyyMMddHHmmss"))
            Dim _logDocsOutputPath As String = Path.Combine(Me._wizardData.SharedSettings.OutputFileFolder, _logDocsOutputFile)

            Dim _logDocFound As List(Of String) = New List(Of String)()
            _logDocFound.Add(documentNumber)
            ' Unlike the Document Pro handlers, this one writes the log in every mode, once per
            ' document per run.
            File.AppendAllLines(_logDocsOutputPath, _logDocFound)

            Return
        End If


        ' Later pages of the same document are appended only when not already listed; 0 from
        ' SingleOrDefault means absent.
        Dim foundPageNumber As Integer? = foundExisting.PagesOLD.SingleOrDefault(Function(item) item = CInt(pageNumber))
        If (Not foundPageNumber.HasValue OrElse foundPageNumber.Value = 0) Then
            foundExisting.PagesOLD.Add(CInt(pageNumber))
        End If
    End Sub


    'Document is not in Document Pro and Document is in Data File	Create Document and Add Pages to that Document
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NoBusinessPurpose)>
    Private Sub _HandleDocumentFromImageNotFoundInDocumentPro(ByRef results As DataIntegrationWizard.ImageResults,
                                                              ByVal pageNumber As String,
                                                              ByVal documentNumber As String,
                                                              ByRef foundDocNotFound As DataIntegrationWizard.DocumentWithPagesListing)

        ' No DocumentId is set because the document is not in the database; the caller passes 0 as
        ' the id, so the out-of-order check never queries the database for this document.
        If (foundDocNotFound Is Nothing) Then
            foundDocNotFound = New DataIntegrationWizard.DocumentWithPagesListing()
            foundDocNotFound.DocumentNumber = documentNumber
            foundDocNotFound.PagesOLD.Add(CInt(pageNumber))
            results.DocumentsNotFoundInDocumentPro.Add(foundDocNotFound)

            ' Only Images with Analyze writes this log, under a fixed name plus the run timestamp.
            If (Me._wizardData.Step1Choice = DataIntegrationWizardStep1Choice.Images AndAlso Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze) Then
                Dim _logDocsOutputFile As String = String.Format("images_analyze_docsnotfound_in_document_pro_{0}.txt", Me.StartTime.ToString("yyyyMMddHHmmss"))
                Dim _logDocsOutputPath As String = Path.Combine(Me._wizardData.SharedSettings.OutputFileFolder, _logDocsOutputFile)

                Dim _logDocNotFound As List(Of String) = New List(Of String)()
                _logDocNotFound.Add(documentNumber)
                File.AppendAllLines(_logDocsOutputPath, _logDocNotFound)
            End If

            Return
        End If


        ' Repeated pages are listed once, using the same absent-means-0 test as the other
        ' handlers.
        Dim foundPageNumber As Integer? = foundDocNotFound.PagesOLD.SingleOrDefault(Function(item) item = CInt(pageNumber))
        If (Not foundPageNumber.HasValue OrElse foundPageNumber.Value = 0) Then
            foundDocNotFound.PagesOLD.Add(CInt(pageNumber))
        End If
    End Sub


    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NoBusinessPurpose)>
    Private Sub _HandleDocumentFromImageNotFoundInDataFile(ByRef results As DataIntegrationWizard.ImageResults,
                                                           ByVal pageNumber As String,
                                                           ByVal documentNumber As String,
                                                           ByVal isValidating As Boolean,
                                                           ByRef foundDocNotFound As DataIntegrationWizard.DocumentWithPagesListing)
        ' Reached in Images and Box mode when the data file lacks the document; the number is
        ' logged using the same file name choice as the found-in-data-file handler.
        If (foundDocNotFound Is Nothing) Then
            foundDocNotFound = New DataIntegrationWizard.DocumentWithPagesListing()
            foundDocNotFound.DocumentNumber = documentNumber
            foundDocNotFound.PagesOLD.Add(CInt(pageNumber))
            results.DocumentsNotFoundInDataFile.Add(foundDocNotFound)

            Dim fileName As String = String.Empty

            If (Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze) Then
                fileName = images_analyze_docsnotfound_in_data_file_file_name
            ElseIf (Me._wizardData.Step1Choice <> DataIntegrationWizardStep1Choice.ImagesAndBox AndAlso Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create) Then
                If (isValidating) Then
                    fileName = images_create_validate_docsnotfound_in_data_file_file_name
                Else
                    fileName = images_create_docsnotfound_in_data_file_file_name
                End If
            ElseIf (Me._wizardData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndBox OrElse Me._wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Attach) Then
                If (isValidating) Then
                    fileName = images_attach_validate_docsnotfound_in_data_file_file_name
                Else
                    fileName = images_attach_docsnotfound_in_data_file_file_name
                End If
            End If

            Dim _logDocsOutputFile As String = String.Format("{0}_{1}.txt", fileName, Me.StartTime.ToString("yyyyMMddHHmmss"))
            Dim _logDocsOutputPath As String = Path.Combine(Me._wizardData.SharedSettings.OutputFileFolder, _logDocsOutputFile)

            Dim _logDocNotFound As List(Of String) = New List(Of String)()
            _logDocNotFound.Add(documentNumber)
            File.AppendAllLines(_logDocsOutputPath, _logDocNotFound)
            Return
        End If


        ' Pages after the first are added only when not already in the listing.
        Dim foundPageNumber As Integer? = foundDocNotFound.PagesOLD.SingleOrDefault(Function(item) item = CInt(pageNumber))
        If (Not foundPageNumber.HasValue OrElse foundPageNumber.Value = 0) Then
            foundDocNotFound.PagesOLD.Add(CInt(pageNumber))
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the page is above 1 and some lower page is missing, and records that page
    ''' under its document number in nonSequentialPages. existingPages already holds the current
    ''' page, because the handlers add it before this is called.
    ''' </summary>
    Private Function _HandleNonSequentialCheckOLD(ByVal pageNumber As String,
                                              ByVal documentNumber As String,
                                              ByVal documentId As Integer?,
                                              ByVal existingPages As List(Of Integer),
                                              ByRef nonSequentialPages As List(Of DataIntegrationWizard.NonSequentialPagesListing)) As Boolean
        Dim isNonSequentialPage As Boolean

        ' Page 1 can never be out of order, so it skips the walk-back and any database calls.
        If (CInt(pageNumber) > 1 AndAlso _IsPageNumberOutOfSync(documentId, existingPages, CInt(pageNumber))) Then
            isNonSequentialPage = True

            Dim foundNonSequentialDoc As DataIntegrationWizard.NonSequentialPagesListing = nonSequentialPages.SingleOrDefault(Function(item) item.DocumentNumber = documentNumber)
            If (foundNonSequentialDoc Is Nothing) Then
                foundNonSequentialDoc = New DataIntegrationWizard.NonSequentialPagesListing()
                foundNonSequentialDoc.DocumentNumber = documentNumber
                foundNonSequentialDoc.NonSequentialPages.Add(CInt(pageNumber))
                ' DocumentCreated is True when page 1 of the document has been seen in this scan.
                foundNonSequentialDoc.DocumentCreated = existingPages.Contains(1)
                nonSequentialPages.Add(foundNonSequentialDoc)
            Else
                ' A page already recorded for this document is not added again; 0 from
                ' SingleOrDefault means absent.
                Dim foundPageNumber As Integer = foundNonSequentialDoc.NonSequentialPages.SingleOrDefault(Function(item) item = CInt(pageNumber))
                If (foundPageNumber = 0) Then
                    foundNonSequentialDoc.NonSequentialPages.Add(CInt(pageNumber))
                End If
            End If
        End If

        Return isNonSequentialPage
    End Function

    ''' <summary>
    ''' Runs the same walk-back against the page numbers already on the document and sets
    ''' IsNonSequential when a gap is found; a page in order leaves the flag unchanged.
    ''' </summary>
    Private Sub _HandleNonSequentialCheck(ByRef document As DataIntegrationWizard.DocumentWithPagesListing, ByRef page As DataIntegrationWizard.Page)

        Dim newPages As List(Of Integer) = document.Pages.Select(Function(item) item.PageNumber).ToList()
        Dim nextPageNumber As Integer = page.PageNumber

        If (nextPageNumber > 1 AndAlso _IsPageNumberOutOfSync(document.DocumentId, newPages, nextPageNumber)) Then
            page.IsNonSequential = True
        End If
    End Sub

    ''' <summary>
    ''' Walks down from pageNumber, checking each lower number in turn. A number present in newPages
    ''' passes; an absent one passes only if documentId is positive and the database reports that
    ''' page exists. The first failure ends the walk with True; reaching 1 returns False. Example:
    ''' newPages [1, 3], pageNumber 3, no id: 2 is absent, so the result is True. With id 15 and
    ''' page 2 in the database, the walk passes 2, finds 1 in the list and returns False.
    ''' </summary>
    Private Function _IsPageNumberOutOfSync(ByVal documentId As Integer?, ByVal newPages As List(Of Integer), ByVal pageNumber As Integer) As Boolean
        Dim isOutofSync As Boolean


        Dim previousPage As Integer = pageNumber
        Do Until previousPage = 1
            ' newIndex serves only as a found flag: 0 means previousPage - 1 is not in newPages;
            ' otherwise it holds the first listed number above that value.
            Dim newIndex As Integer = If(newPages.Any(Function(item) item = previousPage - 1), newPages.Where(Function(item) item > previousPage - 1).ToList()(0), 0)


            ' Each missing lower page costs one database call when the document has an id.
            If (documentId.HasValue AndAlso documentId.Value > 0 AndAlso newIndex = 0) Then
                Debug.WriteLine("First Check FAIL")
                isOutofSync = Not _documentDal.Value.DoesPageExist(documentId.Value, previousPage - 1)
            ElseIf (newIndex = 0) Then
                Debug.WriteLine("Second Check FAIL")
                'These pages are not in the database and are not in the data file....
                isOutofSync = True
            End If

            If (isOutofSync) Then
                Exit Do
            End If

            ' Each pass moves down one page, so the loop runs at most pageNumber - 1 times.
            previousPage -= 1
        Loop

        Return isOutofSync
    End Function

    ''' <summary>
    ''' Works depth-first: subfolders are processed before the current folder's own files. results
    ''' is shared by every level, so listings from all folders merge by document number. A cancel
    ''' request is checked before descending and before each file, and returning early leaves
    ''' results partly filled.
    ''' </summary>
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.NoBusinessPurpose)>
    Private Sub _RecurseImageDirectory(ByVal directoryToProcess As String, ByVal isValidating As Boolean, ByVal results As DataIntegrationWizard.ImageResults, Optional ByVal dataResults As DataIntegrationWorkerReadFileResults = Nothing)
        Dim directory = New DirectoryInfo(directoryToProcess)
        Dim documentNumber As String = String.Empty

        'Recursive call of this function
        If IsCancelling Then
            Return
        End If
        For Each d In directory.GetDirectories()
            _RecurseImageDirectory(d.FullName, isValidating, results, dataResults)
        Next


        Dim documentExists As Boolean
        Dim isFileNameValid As Boolean

        Dim pageNumber As String = String.Empty
        ' Hidden files are skipped entirely: they get no source entry and no progress report.
        Dim visibleFiles As List(Of FileInfo) = directory.GetFiles().Where(Function(file) Not file.Attributes.HasFlag(FileAttributes.Hidden)).ToList()
        ' Files are ordered by name length, then by name as text, so unpadded page numbers reach
        ' the out-of-order check in numeric order. For example, a name ending in 2 sorts before one
        ' ending in 10.
        Dim ordered = visibleFiles.OrderBy(Function(file) file.Name.Length).ThenBy(Function(file) file.Name).ToList()
        For Each tiffFile As FileInfo In ordered
            If IsCancelling Then
                Return
            End If

            ' The existing source entry for this exact full path, if any, is handed to the
            ' duplicate check.
            Dim sourceFile As Lookups.StringValueComboBoxItem = results.SourceFilesListing.SingleOrDefault(Function(item) item.StringValue = tiffFile.FullName)

            ' Source and file type are recorded for every visible file, TIFF or not.
            _SetSourceAndCheckForDuplicateSourceFile(results, tiffFile, sourceFile)
            _SetFileType(results, tiffFile)

            ' The test is a case-insensitive substring match, so both .tif and .tiff pass.
            If (tiffFile.Extension.ToLower().Contains("tif")) Then
                ' pageNumber and documentNumber are declared outside the loop; the handlers below
                ' treat them as this file's numbers, and only when the name check passes.
                isFileNameValid = _CheckInvalidFileNameFormatAndSetDocument(results, tiffFile, pageNumber, documentNumber)

                If (isFileNameValid) Then
                    Dim foundDocInDocumentPro As DataIntegrationWizard.DocumentWithPagesListing
                    Dim foundDocInDocumentProDocumentId As Integer?
                    Dim foundDocNotInDocumentPro As DataIntegrationWizard.DocumentWithPagesListing
                    Dim existingPages As List(Of Integer)

                    ' Images mode compares against the database; the existence query runs for
                    ' every valid file, even when a listing for the document already exists.
                    If (_wizardData.Step1Choice = DataIntegrationWizardStep1Choice.Images) Then
                        foundDocInDocumentPro = results.DocumentsFoundInDocumentPro.SingleOrDefault(Function(item) item.DocumentNumber = documentNumber)
                        foundDocNotInDocumentPro = results.DocumentsNotFoundInDocumentPro.SingleOrDefault(Function(item) item.DocumentNumber = documentNumber)
                        documentExists = _documentDal.Value.DoesDocumentExist(documentNumber, _wizardData.SharedSettings.DepartmentId)

                        If (documentExists) Then
                            _HandleDocumentFromImageFoundInDocumentPro(results, pageNumber, documentNumber, isValidating, foundDocInDocumentPro)
                            ' PagesOLD comes from the listing returned through ByRef, which by now
                            ' includes this page.
                            existingPages = foundDocInDocumentPro.PagesOLD
                            foundDocInDocumentProDocumentId = foundDocInDocumentPro.DocumentId
                        Else
                            _HandleDocumentFromImageNotFoundInDocumentPro(results, pageNumber, documentNumber, foundDocNotInDocumentPro)
                            existingPages = foundDocNotInDocumentPro.PagesOLD
                            ' 0 means no database id, so the out-of-order check treats any gap as
                            ' out of order.
                            foundDocInDocumentProDocumentId = 0
                        End If
                    ElseIf (_wizardData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesAndBox) Then
                        ' Images and Box mode compares against the documents read from the data
                        ' file, matched by document number.
                        If (dataResults IsNot Nothing) Then
                            Dim document = dataResults.Documents.SingleOrDefault(Function(item) item.DocumentNumber = documentNumber)
                            If (document Is Nothing) Then
                                foundDocNotInDocumentPro = results.DocumentsNotFoundInDataFile.SingleOrDefault(Function(item) item.DocumentNumber = documentNumber)

                                _HandleDocumentFromImageNotFoundInDataFile(results, pageNumber, documentNumber, isValidating, foundDocNotInDocumentPro)
                                existingPages = foundDocNotInDocumentPro.PagesOLD

                            Else
                                foundDocInDocumentPro = results.DocumentsFoundInDataFile.SingleOrDefault(Function(item) item.DocumentNumber = documentNumber)

                                _HandleDocumentFromImageFoundInDataFile(results, pageNumber, documentNumber, isValidating, foundDocInDocumentPro)
                                existingPages = foundDocInDocumentPro.PagesOLD
                            End If
                        End If
                    End If

                    ' In Images and Box mode the id variable is never assigned, so it stays
                    ' Nothing and the walk-back never consults the database.
                    _HandleNonSequentialCheckOLD(pageNumber, documentNumber, foundDocInDocumentProDocumentId, existingPages, results.NonSequentialPages)
                End If

                ' Details are recorded for every TIFF, including files whose names fail the check.
                _SetTifFileDetails(results, tiffFile)
            End If

            ' A progress event carrying 0 is published once per visible file, whatever its type.
            Core.DocuProCommonModule.DocuProEventAggregator.GetEvent(Of Events.DataIntegrationWorkerBackgroundWorkerReportedProgress)().Publish(0)
        Next
    End Sub

#End Region
End Class
End Namespace
