' Runs the data integration wizard's jobs: reading a data file, walking an image folder, or both,
' to analyze, validate, create or attach documents and images. Each public entry point resets the
' result holders it uses, records StartTime and EndTime around the work, and writes result files
' and opens the output folder in Explorer unless IsCancelling is set. The constructors subscribe
' to the background-worker cancelled event and set up lazily created DALs that the private helpers
' share. The helpers create document records with fixed defaults, add image records and copy their
' files into dated folders under ResourcePath, and split image file names into document and page
' numbers, logging the names that fail.
Imports DocuProCommon.POCO.DataIntegrationWizard
Imports System.IO
Imports System.Text
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.POCO
Imports DocuProCommon.Enums
Imports DocuProCommon.Arguments
Imports DocuProCommon.Events
Imports DocuProCommon.Core
Imports DocuProCommon.Utilities
Imports DocuProCommon.Entities
Imports DocuProDataAccess.DAL
Imports System.Windows.Forms
Imports Microsoft.Practices.Prism.Events

Namespace Processors
    Partial Public Class DataIntegrationProcessor

#Region "Constants"

        ''' <summary>
        ''' Source name that WriteEventLog registers under the Application log and writes entries
        ''' with.
        ''' </summary>
        Private Const event_source As String = "Data Integration Wizard"
        ''' <summary>
        ''' Bounds of SQL Server's 32-bit signed int, held as Long so a larger value can be compared
        ''' against them without overflowing first.
        ''' </summary>
        Private Const sql_server_min_int_value As Long = -2147483648L
        Private Const sql_server_max_int_value As Long = 2147483647L
        ''' <summary>
        ''' Base names for the report files, grouped by phase (analyze, validate, create, update,
        ''' delete, attach) and by outcome such as found, not found, duplicated lines or missing
        ''' legal indexing.
        ''' </summary>
        Private Const data_analyze_docsfound_file_name As String = "data_analyze_docsfound"
        Private Const data_analyze_docsnotfound_file_name As String = "data_analyze_docsnotfound"
        Private Const data_validate_docs_updated_file_name As String = "data_update_validate_docsupdated"
        Private Const data_validate_docs_not_updated_file_name As String = "data_update_validate_docsnotupdated"
        Private Const data_validate_docs_deleted_file_name As String = "data_delete_validate_docs_deleted"
        Private Const data_validate_docs_not_deleted_file_name As String = "data_delete_validate_docs_not_deleted"
        Private Const data_docs_deleted_file_name As String = "data_delete_docs_deleted"
        Private Const data_docs_not_deleted_file_name As String = "data_delete_docs_not_deleted"
        Private Const data_delete_validate_duplicated_lines_file_name As String = "data_delete_validate_duplicated_lines"
        Private Const data_delete_duplicated_lines_file_name As String = "data_delete_duplicated_lines"
        Private Const data_docs_updated_file_name As String = "data_update_docsupdated"
        Private Const data_docs_not_updated_file_name As String = "data_update_docsnotupdated"
        Private Const data_validate_docs_created_file_name As String = "data_create_validate_docscreated"
        Private Const data_validate_docs_not_created_file_name As String = "data_create_validate_docsnotcreated"
        Private Const data_docs_created_file_name As String = "data_create_docscreated"
        Private Const data_docs_not_created_file_name As String = "data_create_docsnotcreated"
        Private Const data_analyze_docs_with_no_images_in_source_file_name As String = "data_analyze_docs_with_no_images_in_source"
        Private Const data_create_docs_with_no_images_in_source_file_name As String = "data_create_docs_with_no_images_in_source"
        Private Const data_create_validate_docs_with_no_images_in_source_file_name As String = "data_create_validate_docs_with_no_images_in_source"
        Private Const data_update_docs_with_no_images_in_source_file_name As String = "data_update_docs_with_no_images_in_source"
        Private Const data_update_validate_docs_with_no_images_in_source_file_name As String = "data_update_validate_docs_with_no_images_in_source"
        Private Const data_analyze_docs_with_images_in_source_file_name As String = "data_analyze_docs_with_images_in_source"
        Private Const data_create_docs_with_images_in_source_file_name As String = "data_create_docs_with_images_in_source"
        Private Const data_create_validate_docs_with_images_in_source_file_name As String = "data_create_validate_docs_with_images_in_source"
        Private Const data_update_docs_with_images_in_source_file_name As String = "data_update_docs_with_images_in_source"
        Private Const data_update_validate_docs_with_images_in_source_file_name As String = "data_update_validate_docs_with_images_in_source"
        Private Const images_analyze_docsfound_in_data_file_file_name As String = "images_analyze_docsfound_in_data_file"
        Private Const images_attach_validate_docsfound_in_data_file_file_name As String = "images_attach_validate_docsfound_in_data_file"
        Private Const images_attach_docsfound_in_data_file_file_name As String = "images_attach_docsfound_in_data_file"
        Private Const images_create_validate_docsfound_in_data_file_file_name As String = "images_create_validate_docsfound_in_data_file"
        Private Const images_create_docsfound_in_data_file_file_name As String = "images_create_docsfound_in_data_file"
        Private Const images_analyze_docsnotfound_in_data_file_file_name As String = "images_analyze_docsnotfound_in_data_File"
        Private Const images_attach_validate_docsnotfound_in_data_file_file_name As String = "images_attach_validate_docsnotfound_in_data_file"
        Private Const images_attach_docsnotfound_in_data_file_file_name As String = "images_attach_docsnotfound_in_data_file"
        Private Const images_create_validate_docsnotfound_in_data_file_file_name As String = "images_create_validate_docsnotfound_in_data_file"
        Private Const images_create_docsnotfound_in_data_file_file_name As String = "images_create_docsnotfound_in_data_file"
        Private Const images_analyze_docsfound_in_document_pro_file_name As String = "images_analyze_docsfound_in_document_pro"
        Private Const images_create_validate_docsfound_in_document_pro_file_name As String = "images_create_validate_docsfound_in_document_pro"
        Private Const images_create_docsfound_in_document_pro_file_name As String = "images_create_docsfound_in_document_pro"
        Private Const images_attach_validate_docsfound_in_document_pro_file_name As String = "images_attach_validate_docsfound_in_document_pro"
        Private Const images_attach_docsfound_in_document_pro_file_name As String = "images_attach_docsfound_in_document_pro"
        Private Const data_analyze_duplicated_lines_file_name As String = "data_analyze_duplicated_lines"
        Private Const data_analyze_missing_legal_indexing As String = "data_analyze_missing_legal_indexing"
        Private Const data_create_missing_legal_indexing As String = "data_create_missing_legal_indexing"
        Private Const data_update_missing_legal_indexing As String = "data_update_missing_legal_indexing"
        Private Const data_create_validate_missing_legal_indexing As String = "data_create_validate_missing_legal_indexing"
        Private Const data_update_validate_missing_legal_indexing As String = "data_update_validate_missing_legal_indexing"
        Private Const data_update_validate_duplicated_lines_file_name As String = "data_update_validate_duplicated_lines"
        Private Const data_update_duplicated_lines_file_name As String = "data_update_duplicated_lines"
        Private Const data_create_validate_duplicated_lines_file_name As String = "data_create_validate_duplicated_lines"
        Private Const data_create_duplicated_lines_file_name As String = "data_create_duplicated_lines"

#End Region

#Region "Member Properties"

        ''' <summary>
        ''' Each DAL is wrapped in Lazy, so it is built on the first .Value access and then reused
        ''' for the life of this processor.
        ''' </summary>
        Private _documentDal As Lazy(Of DocumentDal)
        Private _imageDal As Lazy(Of ImageDal)
        Private _utilitiesDal As Lazy(Of UtilitiesDal)
        Private _legalsDal As Lazy(Of LegalsDal)
        Private _instrumentDal As Lazy(Of InstrumentDal)
        ''' <summary>
        ''' Filled while the image-only create-new recursion runs and read afterwards by the writer,
        ''' so it is replaced with a new instance at the start of each run.
        ''' </summary>
        Private _imagesOnlyCreateNewResults As ImagesOnlyCreateNewResults
        ''' <summary>
        ''' Shared between the attach-to-existing recursion and its result writer; both the validate
        ''' and the process entry points reset it before walking the folder.
        ''' </summary>
        Private _imagesOnlyAttachToExistingResults As ImageResults
        ''' <summary>
        ''' Reset at the start of ProcessData and ProcessDataAndImages, so sort entries never carry
        ''' over between runs.
        ''' </summary>
        Private _documentSorts As List(Of DocumentSortOrders)
        ''' <summary>
        ''' The user's wizard choices and shared settings (folders, department, instrument, notes),
        ''' which select the path taken and are read throughout.
        ''' </summary>
        Private ReadOnly _wizardData As DataIntegrationWizardData
        ''' <summary>
        ''' Set only by the two-argument constructor; the one-argument constructor leaves it
        ''' Nothing.
        ''' </summary>
        Private ReadOnly _connectionString As String
        Private Property EndTime As DateTime
        ''' <summary>
        ''' Checked after each run to skip writing results and opening Explorer when the job was
        ''' cancelled.
        ''' </summary>
        Private Property IsCancelling As Boolean

        Public Property MinimumTownshipDigits As Integer
        Public Property MinimumRangeDigits As Integer

        ''' <summary>
        ''' Besides the review text, StartTime is formatted as yyyyMMddHHmmss in output file names,
        ''' so every entry from one run goes to the same file.
        ''' </summary>
        Private Property StartTime As DateTime
        ''' <summary>
        ''' Root folder under which image files are copied, into images\ plus each image's
        ''' RelativePath.
        ''' </summary>
        Private Property ResourcePath As String

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Wires up the cancellation subscription and the DALs but skips _GetOptions and leaves the
        ''' connection string unset.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub New(wizardData As DataIntegrationWizardData)
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)().Subscribe(AddressOf BackgroundWorker_Cancelled)
            _wizardData = wizardData
            _InitializeDals()
        End Sub

        ''' <summary>
        ''' Stores the connection string before _GetOptions and _InitializeDals run, so both can see
        ''' it.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub New(connectionString As String, wizardData As DataIntegrationWizardData)
            DocuProCommonModule.DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerCancelled)().Subscribe(AddressOf BackgroundWorker_Cancelled)
            _wizardData = wizardData
            _connectionString = connectionString
            _GetOptions()
            _InitializeDals()
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Reads the whole data file, in validate or live mode depending on args, and times that
        ''' read. Results are written only when the run was not cancelled.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystemAccess)>
        Public Sub ProcessData(ByVal args As DataIntegrationWizardDataArgs)
            _documentSorts = New List(Of DocumentSortOrders)
            StartTime = Now
            Dim readDataFileResults As DataIntegrationWorkerReadFileResults = _ReadDataFile(args.IsValidating)
            EndTime = Now
            If Not IsCancelling Then
                _WriteDataResultsToFiles(args, readDataFileResults)
                ' Opens the output folder in Explorer so the user sees the generated report files.
                System.Diagnostics.Process.Start("explorer.exe", _wizardData.SharedSettings.OutputFileFolder)
            End If
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystemAccess)>
        Public Sub ProcessDataAndImages(ByVal args As DataIntegrationWizardDataArgs)
            _documentSorts = New List(Of DocumentSortOrders)
            StartTime = Now
            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.CreateNewDocumentsWithImages OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.AttachImagesToExistingDocuments Then
                _CreateNewOrAttachToExistingFromDataAndAttachImages(args)
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.AnalyzeImagesOnlyWithData Then
                _AnalyzeImagesAndData(args)
            End If
        End Sub

        ''' <summary>
        ''' Walks the given directory with a fresh ImageResults that the recursion fills, then
        ''' writes the analysis files from it.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub AnalyzeImages(ByVal directoryToProcess As String, ByVal args As DataIntegrationWizardDataArgs)
            StartTime = Now
            Dim imageResults As New ImageResults
            _RecurseImageDirectory(directoryToProcess, args.IsValidating, imageResults, Nothing)

            EndTime = Now
            If Not IsCancelling Then
                _WriteAnalyzeImagesResultsToFiles(args, imageResults)
                Process.Start("explorer.exe", _wizardData.SharedSettings.OutputFileFolder)
            End If

        End Sub

        ''' <summary>
        ''' Runs the attach recursion with the validating flag False, so images are actually
        ''' attached. The validate variant below is identical except it passes True.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub ProcessImagesOnlyAttachToExistingDocuments(args As DataIntegrationWizardDataArgs)
            StartTime = Now
            _imagesOnlyAttachToExistingResults = New ImageResults
            _RecurseImageDirectoryForImagesOnlyAttachToExisting(_wizardData.SharedSettings.ImagesFolder, False, Nothing)
            EndTime = Now
            If Not IsCancelling Then
                _WriteImagesOnlyAttachToExistingDocumentsResults(args, _imagesOnlyAttachToExistingResults)
                Process.Start("explorer.exe", _wizardData.SharedSettings.OutputFileFolder)
            End If
        End Sub

        ''' <summary>
        ''' The titles and connection text are passed straight to the result writer. Unlike the
        ''' attach paths, no Explorer window is opened here.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub ProcessImagesOnlyCreateNew(ByVal baseTitle As String, ByVal secondaryTitle As String, ByVal connectionText As String)
            StartTime = Now
            _imagesOnlyCreateNewResults = New ImagesOnlyCreateNewResults
            _RecurseImageDirectoryForImagesOnlyCreateNew(_wizardData.SharedSettings.ImagesFolder, False)
            EndTime = Now
            If Not IsCancelling Then
                _WriteImagesOnlyAddNewDocumentsResults(False, baseTitle, secondaryTitle, connectionText)
            End If
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub ValidateImagesOnlyAttachToExisting(args As DataIntegrationWizardDataArgs)
            StartTime = Now
            _imagesOnlyAttachToExistingResults = New ImageResults
            _RecurseImageDirectoryForImagesOnlyAttachToExisting(_wizardData.SharedSettings.ImagesFolder, True, Nothing)
            EndTime = Now
            If Not IsCancelling Then
                _WriteImagesOnlyAttachToExistingDocumentsResults(args, _imagesOnlyAttachToExistingResults)
                Process.Start("explorer.exe", _wizardData.SharedSettings.OutputFileFolder)
            End If
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Sub ValidateImagesOnlyCreateNew(ByVal baseTitle As String, ByVal secondaryTitle As String, ByVal connectionText As String)
            StartTime = Now
            _imagesOnlyCreateNewResults = New ImagesOnlyCreateNewResults
            _RecurseImageDirectoryForImagesOnlyCreateNew(_wizardData.SharedSettings.ImagesFolder, True)
            EndTime = Now
            If Not IsCancelling Then
                _WriteImagesOnlyAddNewDocumentsResults(True, baseTitle, secondaryTitle, connectionText)
            End If
        End Sub

        ''' <summary>
        ''' Builds a field descriptor from three name lookups. When the field maps to a table, the
        ''' DAL's loaded version replaces the descriptor. With no table, ReturnToName and
        ''' ERecordingVendor get a fixed varchar type and "n/a" length. Any other table-less field
        ''' comes back without type details.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.ExternalDependencies)>
        Public Function GetDocumentProField(ByVal field As DataIntegrationWizardDocumentProFields) As DocumentProField
            Dim docProField As New DocumentProField()
            docProField.TableName = _GetDocumentProTableNameForField(field)
            docProField.DocumentProFieldName = _GetDocumentProFieldName(field)
            docProField.PropertyFieldName = _GetPropertyFieldName(field)
            docProField.Field = field
            If Not String.IsNullOrWhiteSpace(docProField.TableName) Then
                docProField = _utilitiesDal.Value.LoadDocumentProField(docProField)
            ElseIf docProField.Field = DataIntegrationWizardDocumentProFields.ReturnToName OrElse docProField.Field = DataIntegrationWizardDocumentProFields.ERecordingVendor Then
                docProField.DataType = "varchar"
                docProField.MaxLength = "n/a"
            End If
            Return docProField
        End Function

        ''' <summary>
        ''' Builds an HTML fragment, one bold label and value per line ending in &lt;br&gt;,
        ''' summarising the run. It returns an empty string when no wizard data is present.
        ''' </summary>
        Public Function GetFormattedReviewText(ByVal baseTitle As String, ByVal secondaryTitle As String, ByVal connectionText As String, ByVal isForTextOutput As Boolean) As String
            Dim text As New System.Text.StringBuilder
            If _wizardData IsNot Nothing Then
                ' Timing lines are included only when the text is for output, since StartTime and
                ' EndTime are only meaningful once a run has finished.
                If isForTextOutput Then
                    text.AppendLine(String.Format("<b>Processing Start Time:</b> {0}<br>", StartTime.ToString()))
                    text.AppendLine(String.Format("<b>Processing End Time:</b> {0}<br>", EndTime.ToString()))
                End If
                text.AppendLine(String.Format("<b>Information Type:</b> {0}<br>", baseTitle))
                text.AppendLine(String.Format("<b>Action Selection:</b> {0}<br>", secondaryTitle))
                ' Which source lines appear depends on Step1Choice. DataAndImages shows the data
                ' file and both image lines, DataOnly shows only the data file, and ImagesOnly
                ' shows only the image lines.
                If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataAndImages OrElse
                    _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataOnly Then
                    text.AppendLine(String.Format("<b>Data File:</b> {0}<br>", _wizardData.SharedSettings.DataFile))
                End If

                If _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataAndImages OrElse
                    _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly Then
                    text.AppendLine(String.Format("<b>Images Folder:</b> {0}<br>", _wizardData.SharedSettings.ImagesFolder))
                    text.AppendLine(String.Format("<b>Images Filename Format:</b> {0}<br>", _wizardData.SharedSettings.ImageNameFormat))
                End If

                text.AppendLine(String.Format("<b>Database:</b> {0}<br>", connectionText))
                text.AppendLine(String.Format("<b>Department:</b> {0}<br>", _wizardData.SharedSettings.DepartmentName))
                ' The instrument, default record date and notes section is left out for
                ' connection-only, legals-only and image-analysis runs.
                If _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.RunConnection AndAlso
                        _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.RunLegalsOnly AndAlso
                        _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.AnalyzeImagesOnlyWithData Then
                    text.AppendLine(String.Format("<b>Instrument:</b> {0}<br>", _wizardData.SharedSettings.InstrumentName))
                    If _wizardData.SharedSettings.DefaultRecordDate IsNot Nothing Then
                        text.AppendLine(String.Format("<b>Default Record Date:</b> {0}<br>", _wizardData.SharedSettings.DefaultRecordDate.Value.ToShortDateString()))
                    End If
                    text.AppendLine(String.Format("<b>Notes:</b> {0}<br>", _wizardData.SharedSettings.Notes))
                End If
                text.AppendLine(String.Format("<b>Output/Log File Folder:</b> {0}<br>", _wizardData.SharedSettings.OutputFileFolder))
            End If
            Return text.ToString
        End Function

        ''' <summary>
        ''' Writes to the Windows Application event log, registering the source on first use.
        ''' Registering a source usually needs administrative rights, and every exception here is
        ''' swallowed, so a logging failure never interrupts processing.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystemAccess)>
        Public Sub WriteEventLog(ByVal message As String, entryType As EventLogEntryType)

            Try
                If Not EventLog.SourceExists(event_source) Then

                    ' Create the source, if it does not already exist.
                    EventLog.CreateEventSource(event_source, "Application")

                End If

                EventLog.WriteEntry(event_source, message, entryType)

            Catch ex As Exception
            End Try

        End Sub
#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Creates a document with fixed defaults and returns the id it got once saved.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DatabaseAccess)>
        Private Function _AddNewDocument(ByVal documentNumber As String) As Integer
            Dim newDocument As New DocuProCommon.Entities.DocumentEntity
            newDocument.DocumentNumber = documentNumber
            newDocument.DepartmentId = _wizardData.SharedSettings.DepartmentId
            newDocument.DocumentDate = Now()
            ' Zero-pads the number to 20 characters so padded numbers sort in numeric order. For
            ' example, "1234" becomes sixteen zeros followed by 1234, and a number already 20 or
            ' more characters long is left as is.
            newDocument.DocumentNumberPadded = documentNumber.PadLeft(20, "0"c)
            newDocument.ReturnToSelectionName = String.Empty
            newDocument.ReceivedFrom = String.Empty
            newDocument.ReturnTo = String.Empty
            newDocument.ReturnAddressLine1 = String.Empty
            newDocument.ReturnAddressLine2 = String.Empty
            newDocument.ReturnCity = String.Empty
            newDocument.ReturnState = String.Empty
            newDocument.ReturnZip = String.Empty
            newDocument.Notes = _wizardData.SharedSettings.Notes
            newDocument.UCCDescription = String.Empty
            newDocument.ReleasedBy = String.Empty
            newDocument.FileNumber = String.Empty
            newDocument.CreateDateTime = Now()
            ' Creator and modifier are both the fixed user id 1, matching the event log entry
            ' below.
            newDocument.CreatorId = 1
            newDocument.LastModifiedDateTime = Now()
            newDocument.LastModificationId = 1
            newDocument.PrintReturnLabel = True
            newDocument.IsERecorded = False
            newDocument.EVendorId = 0
            newDocument.InternalNotes = String.Empty
            newDocument.Source = "PAPER"
            newDocument.ReturnMethod = String.Empty
            ' Uses the configured default record date when there is one. Otherwise it uses the
            ' smallest value a SQL Server datetime column accepts, since a .NET minimum date would
            ' not fit.
            newDocument.DateRecorded = If(_wizardData.SharedSettings.DefaultRecordDate Is Nothing, System.Data.SqlTypes.SqlDateTime.MinValue.Value(), CType(_wizardData.SharedSettings.DefaultRecordDate, Date))
            newDocument.ReceiptId = 0
            newDocument.Pages = 0

            Dim entryLog As New DocuProCommon.Entities.EventLogEntity
            entryLog.Title = "Document Created"
            entryLog.UserId = 1
            entryLog.EventDateTime = Now()
            entryLog.Details = "Document was converted into Document Pro."
            entryLog.ItemType = EventItemTypes.Document
            entryLog.Workstation = _GetMachineName()

            ' The single instrument attached to each new document comes from the wizard settings
            ' and is marked primary, with no book or page.
            Dim documentInstrument As New DocuProCommon.Entities.DocumentInstrumentEntity
            documentInstrument.InstrumentId = _wizardData.SharedSettings.InstrumentId
            documentInstrument.Book = String.Empty
            documentInstrument.Page = String.Empty
            documentInstrument.IsPrimary = True
            ' The document, its creation log entry and its instrument are saved in one DAL call.
            ' The id is read from newDocument afterwards, so it reflects what the DAL assigned
            ' during the save.
            _documentDal.Value.AddOrUpdateDocumentEntityWithRelatedEntities(newDocument, entryLog, documentInstrument, Nothing, Nothing, Nothing, False, False, False)

            Return newDocument.DocumentId
        End Function

        ''' <summary>
        ''' Adds an image record to a document, which also raises the document's page count, then
        ''' copies the file into the dated storage folder.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DatabaseAccess)>
        Private Sub _AddNewImage(ByVal imageFile As FileInfo, ByVal documentId As Integer, ByVal pageNumber As Integer, ByVal recordDate As DateTime)
            Dim newImage As New DocuProCommon.Entities.ImageEntity
            newImage.DocumentId = documentId
            newImage.Filename = imageFile.Name
            newImage.ImageTypeId = 1
            newImage.PageNumber = pageNumber
            newImage.LastModified = Now
            ' The relative path is department\year\abbreviated month name\day of the record date.
            ' MonthName with True gives the short name in the current culture, so March is stored
            ' under a folder like Mar.
            newImage.RelativePath = IO.Path.Combine(_wizardData.SharedSettings.DepartmentName,
                                                    recordDate.Year.ToString,
                                                    MonthName(recordDate.Month, True),
                                                    recordDate.Day.ToString)
            Dim imageAdded As Boolean = _imageDal.Value.AddImageEntityAndIncrementDocumentPages(newImage)

            ' The file is copied only when the record received a positive id, so a failed insert
            ' leaves no orphan file on disk.
            If newImage.ImageId > 0 Then
                Dim imageDestDirectory As String = IO.Path.Combine(ResourcePath, "images", newImage.RelativePath)

                'Copy the file to the Images sub folder in DocumentPro database folder
                If Not System.IO.Directory.Exists(imageDestDirectory) Then
                    System.IO.Directory.CreateDirectory(imageDestDirectory)
                End If

                ' Overwrite is True, so re-running over the same image replaces the earlier copy
                ' rather than throwing.
                System.IO.File.Copy(imageFile.FullName, IO.Path.Combine(imageDestDirectory, imageFile.Name), True)
            End If
        End Sub

        ''' <summary>
        ''' Splits an image file name into document and page numbers through the ByRef parameters.
        ''' It returns True on success and also records the document number once in
        ''' DocumentsFromImagesOLD. On failure it returns False and records the file name as
        ''' invalid.
        ''' </summary>
        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.FileSystemAccess)>
        Private Function _CheckInvalidFileNameFormatAndSetDocument(ByRef results As ImageResults, ByVal fileInfo As IO.FileInfo, ByRef pageNumber As String, ByRef documentNumber As String) As Boolean

            Try
                _SetDocumentNumberAndPageNumberOld(fileInfo, pageNumber, documentNumber)

                ' A missing document number or a non-numeric page (for example "3" passes, "a"
                ' fails) is thrown as an exception, so it follows the same catch path as a parse
                ' error in the helper.
                If String.IsNullOrWhiteSpace(documentNumber) OrElse Not IsNumeric(pageNumber) Then
                    Throw New Exception("Invalid page number")
                End If

                If Not results.DocumentsFromImagesOLD.Contains(documentNumber) Then
                    results.DocumentsFromImagesOLD.Add(documentNumber)
                End If
                Return True

            Catch ex As Exception
                ' Invalid names are kept once by file name alone, so the same name in two folders
                ' is reported only once.
                If Not results.ImagesWithInvalidFileNameFormats.Contains(fileInfo.Name) Then
                    results.ImagesWithInvalidFileNameFormats.Add(fileInfo.Name)

                    ' The invalid path is also appended to a log file only when analyzing images
                    ' with data. Other modes record the name just in the results.
                    If (_wizardData.Step1Choice = DataIntegrationWizardStep1Choice.ImagesOnly _
                        OrElse _wizardData.Step1Choice = DataIntegrationWizardStep1Choice.DataAndImages) _
                        AndAlso _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.AnalyzeImagesOnlyWithData Then

                        ' The name is timestamped with StartTime, so all invalid files from one
                        ' run are appended to one file, which AppendAllLines creates if it is
                        ' absent.
                        Dim messagesFile As String = String.Format("images_analyze_invalid_file_formats_{0}.txt",
                                                                       StartTime.ToString("yyyyMMddHHmmss"))
                        Dim messagesFilePath As String = Path.Combine(_wizardData.SharedSettings.OutputFileFolder, messagesFile)

                        Dim contents As New List(Of String) From {
                            fileInfo.FullName
                        }
                        File.AppendAllLines(messagesFilePath, contents)
                    End If
                End If
                Return False
            End Try

        End Function

#End Region

    End Class
End Namespace
