Imports System.IO
Imports System.Data.SqlTypes
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.Events
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.DataIntegrationWizard
Imports DocuProDataAccess.DAL

Namespace Processors
    Partial Public Class DataIntegrationProcessor

#Region " Constants "

#End Region

#Region " Private Members "

#End Region

#Region " Private Methods "

        <ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.ValuesDependingOnOtherMethodsOrClasses)>
        Private Function _ProcessDocumentAndDataFromDataFile(currentLine As String, results As DataIntegrationWorkerReadFileResults, documentAlreadyProcessed As Boolean, ByRef documentSorts As DocumentSortOrders) As Boolean
            ' "vbtab" in any case means a tab. Any other delimiter is converted to Char, which
            ' keeps only its first character.
            Dim documentData() As String = currentLine.Split(CType(If(_wizardData.SharedSettings.DataFileDelimiter.Equals("vbtab", StringComparison.OrdinalIgnoreCase), vbTab, _wizardData.SharedSettings.DataFileDelimiter), Char))
            ' SingleOrDefault throws if more than one field is mapped to DocumentNumber.
            Dim documentNumberField As DataIntegrationWizardMappedField = _wizardData.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedDocumentProField IsNot Nothing AndAlso item.MappedDocumentProField.Field = DataIntegrationWizardDocumentProFields.DocumentNumber)

            Dim result As Boolean
            If documentNumberField IsNot Nothing Then
                ' A row with fewer columns than FieldIndex throws here.
                Dim documentNumber As String = documentData(documentNumberField.FieldIndex).Trim()
                'get the doc id i.e. 0 if document does not exist in the db.
                Dim documentId As Integer = CInt(_documentDal.Value.GetDocumentIdByNumberAndDepartment(documentNumber, _wizardData.SharedSettings.DepartmentId))
                Dim imageFilePath As String = String.Empty
                Dim documentPoco As DataIntegrationWizardDocument = results.Documents.SingleOrDefault(Function(d) d.DocumentNumber = documentNumber)
                Dim document As New DocumentEntity()
                Dim instrument As New DocumentInstrumentEntity()
                Dim legal As New DataIntegrationWizard.Legal()
                Dim grantor As New PartyEntity() With {.PartyType = CInt(PartyTypes.Grantor)}
                Dim grantee As New PartyEntity() With {.PartyType = CInt(PartyTypes.Grantee)}
                Dim includeGranteeParty As Boolean, includeGrantorParty As Boolean, includeLegal As Boolean
                If Not documentAlreadyProcessed AndAlso _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                    ' for creating documents, we are using stuff from the SharedSettings tab
                    document.DocumentNumber = documentNumber
                    document.DateRecorded = _wizardData.SharedSettings.DefaultRecordDate
                    document.DepartmentId = _wizardData.SharedSettings.DepartmentId
                    document.DocumentDate = Now()
                    ' Pads on the left to 20 characters, e.g. "1234" becomes
                    ' "00000000000000001234". Numbers of 20 characters or more are left unchanged.
                    document.DocumentNumberPadded = document.DocumentNumber.PadLeft(20, "0"c)
                    document.ReturnToSelectionName = String.Empty
                    document.ReceivedFrom = String.Empty
                    document.ReturnTo = String.Empty
                    document.ReturnAddressLine1 = String.Empty
                    document.ReturnAddressLine2 = String.Empty
                    document.ReturnCity = String.Empty
                    document.ReturnState = String.Empty
                    document.ReturnZip = String.Empty
                    document.Notes = _wizardData.SharedSettings.Notes
                    document.UCCDescription = String.Empty
                    document.ReleasedBy = String.Empty
                    document.FileNumber = String.Empty
                    document.CreateDateTime = Now()
                    document.CreatorId = 1
                    document.LastModifiedDateTime = Now()
                    document.LastModificationId = 1
                    document.PrintReturnLabel = True
                    document.IsERecorded = False
                    document.EVendorId = 0
                    document.InternalNotes = String.Empty
                    document.Source = "PAPER"
                    document.ReturnMethod = String.Empty
                    ' This overwrites the value set above. When no default record date is
                    ' configured, it falls back to SqlDateTime.MinValue because SQL Server
                    ' datetime cannot hold dates earlier than that.
                    document.DateRecorded = If(_wizardData.SharedSettings.DefaultRecordDate, SqlDateTime.MinValue.Value)
                    document.ReceiptId = 0
                    document.Pages = 0
                    instrument.InstrumentId = _wizardData.SharedSettings.InstrumentId
                    instrument.Book = String.Empty
                    instrument.Page = String.Empty
                    instrument.VolCert = String.Empty
                    instrument.IsPrimary = True
                ElseIf (_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create AndAlso documentAlreadyProcessed) OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateMapped Then
                    ' we need to get the existing document for updaing
                    If documentId > 0 Then
                        document = _documentDal.Value.GetDocumentEntity(documentId, False)
                        instrument = _documentDal.Value.GetPrimaryDocumentInstrumentEntity(documentId, False)
                        ' This runs only for the first row of a document in Update. The notes are
                        ' appended once. The stored parties and legals are removed further down,
                        ' only when the row is saved, so the rows in the file replace them.
                        If Not documentAlreadyProcessed AndAlso (_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateMapped) Then
                            document.LastModificationId = 1
                            document.LastModifiedDateTime = Now()

                            If String.IsNullOrWhiteSpace(document.Notes) Then
                                document.Notes = _wizardData.SharedSettings.Notes
                            Else
                                ' E.g. stored "Old" plus shared "Batch" gives "Old", a newline,
                                ' then "Batch".
                                document.Notes = $"{document.Notes}{Environment.NewLine}{_wizardData.SharedSettings.Notes}"
                            End If
                        End If
                    End If
                ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                    ' Delete starts from an empty entity. The id is looked up below only if the
                    ' mapped fields filled DocumentNumber.
                    document = New DocumentEntity()
                End If

                ' A True result means at least one mapped value failed its data type check; False
                ' means the row was accepted. Everything below relies on this.
                If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete AndAlso documentAlreadyProcessed Then
                    'we know there was a data type validation error on the document, as the document was delete
                    'and we already processed it
                    result = documentPoco.DataTypeValidationError
                Else
                    'we are cycling through each mapped field and set the appropriate information on the meta entities used to 
                    'add to the database
                    result = _IterateMappedFields(documentData, document, instrument, legal, grantor, grantee, results, False, includeGrantorParty, includeGranteeParty, includeLegal)
                End If

                'after iterating through the fields, if the document is not already processed add it to the db
                If Not documentAlreadyProcessed Then
                    If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete AndAlso Not String.IsNullOrWhiteSpace(document.DocumentNumber) Then
                        Dim docCriteria As New DataIntegrationWizardDocumentCriteria()
                        docCriteria.ExcludeIfAttachedToReceiptItem = False
                        docCriteria.ExcludeIfPartOfPrintQueue = False
                        docCriteria.DepartmentId = _wizardData.SharedSettings.DepartmentId
                        docCriteria.DocumentNumber = document.DocumentNumber
                        docCriteria.Book = instrument.Book
                        docCriteria.VolCert = instrument.VolCert
                        docCriteria.Page = instrument.Page
                        ' The number alone can match several documents in Delete, so book, page
                        ' and volcert from the row narrow the match. A result of 0 or less skips
                        ' the delete.
                        document.DocumentId = _documentDal.Value.GetDocumentIdForDataIntegrationWizard(docCriteria)
                    End If
                    If Not document.DateRecorded.HasValue Then
                        document.DateRecorded = If(_wizardData.SharedSettings.DefaultRecordDate, SqlDateTime.MinValue.Value)
                    End If
                    If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                        If documentPoco IsNot Nothing AndAlso document.DocumentId > 0 Then
                            documentPoco.WasFoundInSystemOrSource = True
                            documentPoco.DocumentNumber = document.DocumentNumber
                            documentPoco.IsAssociatedWithPrintQueue = _documentDal.Value.IsDocumentInPublicPrintQueue(document.DocumentId)
                            documentPoco.IsAssociatedWithReceipt = _documentDal.Value.IsDocumentAssociatedWithReceipt(document.DocumentId)
                            ' Documents tied to a receipt or the public print queue are left in
                            ' place. Only the flags record why.
                            If Not documentPoco.IsAssociatedWithReceipt AndAlso Not documentPoco.IsAssociatedWithPrintQueue Then
                                'if the document has images, we will 
                                'try to delete the image files from the disk, and keep track of this
                                'via the documentPoco entity
                                Dim documentImages As List(Of ImageEntity) = _documentDal.Value.GetImagesForDocument(document.DocumentId)
                                For Each image As ImageEntity In documentImages
                                    ' PageNumber.Value throws when an image has no page number.
                                    documentPoco.ImagesDeletedFromDatabase.Add(image.PageNumber.Value.ToString())
                                    ' Images are expected at
                                    ' ResourcePath\Images\RelativePath\Filename.
                                    imageFilePath = Path.Combine(ResourcePath, "Images", image.RelativePath, image.Filename)
                                    If File.Exists(imageFilePath) Then
                                        documentPoco.ImagesFoundOnDisk.Add(image.PageNumber.Value.ToString())
                                        ' Each file has its own Try so that one failure does not
                                        ' stop the others. Files are removed from disk before the
                                        ' database delete below, so they are already gone if that
                                        ' delete returns False.
                                        Try
                                            File.Delete(imageFilePath)
                                            documentPoco.ImagesDeletedFromDisk.Add(image.PageNumber.Value.ToString())
                                        Catch ex As Exception
                                            documentPoco.ImagesErrorWhileDeleting.Add(image.PageNumber.Value.ToString())
                                        End Try
                                    Else
                                        documentPoco.ImagesNotFoundOnDisk.Add(image.PageNumber.Value.ToString())
                                    End If
                                Next

                                'now we will delete the document, including all of the related entities
                                Dim recordDeleted As Boolean = _documentDal.Value.DeleteDocumentEntityWithRelatedEntities(document)
                                If recordDeleted Then
                                    documentPoco.WasOrWillBeDeleted = True
                                    Dim primaryInstrument As DocumentInstrumentEntity = _documentDal.Value.GetPrimaryDocumentInstrumentEntity(document.DocumentId, True)
                                    Dim instrumentName As String = If(primaryInstrument IsNot Nothing, primaryInstrument.InstrumentEntity.Name, String.Empty)
                                    Dim docDeletedEventArgs As EventLogArgs = New EventLogArgs With {.Title = "Document Deleted", .UserId = 1, .Details = $"Document {document.DocumentNumber} [{instrumentName}] was deleted via Data Integration Wizard utility", .ItemType = DocuProCommon.Enums.EventItemTypes.Document, .ItemId = document.DocumentId, .Workstation = Environment.MachineName}
                                    _utilitiesDal.Value.AddEventLog(docDeletedEventArgs)
                                End If
                            End If
                        End If
                    Else
                        ' In Create or Update, a conversion error marks the document as not added
                        ' or not updated. The document is then not saved.
                        If documentPoco IsNot Nothing AndAlso _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create AndAlso result Then
                            documentPoco.WasOrWillBeAdded = False
                            documentPoco.DataTypeValidationError = True
                        End If
                        If documentPoco IsNot Nothing AndAlso (_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateMapped OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update) AndAlso result Then
                            documentPoco.WasOrWillBeUpdated = False
                            documentPoco.DataTypeValidationError = True
                        End If
                        ' The document, its instrument, parties and legals and the event log are
                        ' saved only when every mapped value converted. Only then are the stored
                        ' parties and legals of an updated document removed.
                        If Not result Then
                            If documentId > 0 AndAlso (_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateMapped) Then
                                _documentDal.Value.DeleteDocumentParties(documentId)
                                _documentDal.Value.DeleteDocumentLegals(documentId)
                            End If
                            Dim eventLog As DocuProCommon.Entities.EventLogEntity = New DocuProCommon.Entities.EventLogEntity()
                            eventLog.Title = If(_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create, "Document Created", "Document Updated")
                            eventLog.UserId = 1
                            eventLog.EventDateTime = Now()
                            eventLog.Details = If(_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create, $"Document {documentNumber} was created via DIW utility.", $"Document {documentNumber} was modified via DIW utility.")
                            eventLog.ItemType = EventItemTypes.Document
                            eventLog.Workstation = _GetMachineName()
                            Dim legalEntities As New List(Of LegalEntity)
                            If includeLegal Then
                                _LoadLegalCityAndSubdivision(results, legal, False)
                                legalEntities = _ConvertLegalToEntity(legal, documentSorts)
                                If _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.Delete Then
                                    If _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.Subdivision Then
                                        If String.IsNullOrWhiteSpace(legal.SubdivisionName) Then
                                            documentPoco.MissingLegalSubdivisions += 1
                                        End If
                                    ElseIf _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                                        If String.IsNullOrWhiteSpace(legal.CityName) Then
                                            documentPoco.MissingLegalCities += 1
                                        End If
                                        If String.IsNullOrWhiteSpace(legal.SubdivisionName) Then
                                            documentPoco.MissingLegalSubdivisions += 1
                                        End If
                                    End If
                                End If
                            End If

                            If includeGranteeParty Then
                                ' The party takes the current count, then the count moves on. E.g.
                                ' a count of 0 gives SortOrder 0 and leaves 1.
                                grantee.SortOrder = documentSorts.GranteesCount
                                documentSorts.GranteesCount += 1
                            End If

                            If includeGrantorParty Then
                                grantor.SortOrder = documentSorts.GrantorsCount
                                documentSorts.GrantorsCount += 1
                            End If

                            _documentDal.Value.AddOrUpdateDocumentEntityWithRelatedEntities(document, eventLog, instrument, legalEntities, grantor, grantee, includeGrantorParty, includeGranteeParty, includeLegal)

                        End If
                    End If
                Else    'the document has already been processed, we are appending parties and/or legals onto this existing document
                    ' Later rows for the same document only add parties and legals, each saved at
                    ' once without an event log entry. None are added when the first row had a
                    ' conversion error, because the document was then not saved.
                    If _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.Delete AndAlso Not result AndAlso Not documentPoco.DataTypeValidationError Then
                        If includeGrantorParty OrElse includeGranteeParty Then
                            'when updating documents, if we process a document, and it has either a grantee and\or grantor
                            'we know that the existing parties have been deleted, and we will be adding \ updating any
                            'parties just processed from the data file
                            Dim partyDal As PartyDal = New PartyDal(_connectionString)
                            If includeGrantorParty Then
                                grantor.DocumentId = documentId
                                ' As on the first row, the party takes the current count. E.g. a count
                                ' of 1 gives SortOrder 1 and leaves 2.
                                grantor.SortOrder = documentSorts.GrantorsCount
                                documentSorts.GrantorsCount += 1
                                partyDal.AddPartyEntity(grantor)
                            End If
                            If includeGranteeParty Then
                                grantee.DocumentId = documentId
                                grantee.SortOrder = documentSorts.GranteesCount
                                documentSorts.GranteesCount += 1
                                partyDal.AddPartyEntity(grantee)
                            End If
                        End If

                        If includeLegal Then
                            If _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.Delete Then
                                If _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.Subdivision Then
                                    If String.IsNullOrWhiteSpace(legal.SubdivisionName) Then
                                        documentPoco.MissingLegalSubdivisions += 1
                                    End If
                                ElseIf _wizardData.SharedSettings.LegalIndexing = LegalIndexingOptions.CityAndSubdivision Then
                                    If String.IsNullOrWhiteSpace(legal.CityName) Then
                                        documentPoco.MissingLegalCities += 1
                                    End If
                                    If String.IsNullOrWhiteSpace(legal.SubdivisionName) Then
                                        documentPoco.MissingLegalSubdivisions += 1
                                    End If
                                End If
                            End If
                            ' Legals from appended rows are linked by the id looked up for this
                            ' row.
                            legal.DocumentId = documentId
                            _LoadLegalCityAndSubdivision(results, legal, False)
                            Dim legalDal As LegalsDal = New LegalsDal(_connectionString)
                            Dim legalEntities As List(Of LegalEntity) = _ConvertLegalToEntity(legal, documentSorts)
                            legalDal.AddLegalEntities(legalEntities)
                        End If
                    End If

                End If
            End If
            ' Returns True only on a data type error. When no field is mapped to DocumentNumber,
            ' nothing is processed and False is returned.
            Return result
        End Function

        <ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.ReadsFromFileSystem)>
        Private Function _ReadDataFile(isValidating As Boolean) As DataIntegrationWorkerReadFileResults
            Dim results As New DataIntegrationWorkerReadFileResults()
            Dim rowCount As Integer
            For Each line In File.ReadLines(_wizardData.SharedSettings.DataFile)
                ' Cancelling stops between lines. Changes already saved for earlier lines remain.
                If IsCancelling Then
                    Exit For
                End If
                ' This runs on every line, including a header line.
                _CheckForDuplicateLine(results, line)
                Dim documentData As String() = line.Split(CType(If(_wizardData.SharedSettings.DataFileDelimiter.Equals("vbtab", StringComparison.OrdinalIgnoreCase), vbTab, _wizardData.SharedSettings.DataFileDelimiter), Char))
                ' Only the first physical line is treated as a header. rowCount counts every line,
                ' header included.
                If Not _wizardData.SharedSettings.DataFileHasHeaders OrElse (_wizardData.SharedSettings.DataFileHasHeaders AndAlso rowCount > 0) Then
                    Dim documentNumberField As DataIntegrationWizardMappedField = _wizardData.MappedFieldSettings.MappedFields.SingleOrDefault(Function(item) item.MappedDocumentProField IsNot Nothing AndAlso item.MappedDocumentProField.Field = DataIntegrationWizardDocumentProFields.DocumentNumber)
                    'We can't have a document without an information in the documentnumber field
                    ' A blank or short row that does not reach that column is skipped.
                    If documentNumberField IsNot Nothing AndAlso documentNumberField.FieldIndex < documentData.Length Then
                        Dim documentNumber As String = documentData(documentNumberField.FieldIndex).Trim()
                        'Since the line in the file only contains parts of a document, we need to check
                        'to see if we already processed a 'document' in the datafile.
                        Dim documentAlreadyProcessed As Boolean = results.Documents.Any(Function(d) d.DocumentNumber = documentNumber)
                        ' Sort orders are fetched again for every row. ByRef changes made during
                        ' processing do not carry over to the next row.
                        Dim documentSortOrders As DocumentSortOrders = _GetSortOrders(documentNumber)
                        'We also want to find out of the document itself already 
                        Dim documentId As Long
                        ' In Delete, documentId stays 0, so documentExistsInSystemOrSource is
                        ' always False for Delete.
                        If _wizardData.Step2Choice <> DataIntegrationWizardStep2Choice.Delete Then
                            'for data integration wizard delete, we will not look up the document just yet.
                            'we need to use a more robust method. Since docs can be created
                            'on the fly via data integration wizard create, there may be multiple docs
                            'with the same number in the database, so we much include more info
                            'such as instrument and book \ page \ volcert.  We will look up the docid
                            'during the processing of the document
                            documentId = _documentDal.Value.GetDocumentIdByNumberAndDepartment(documentNumber, _wizardData.SharedSettings.DepartmentId)
                        End If
                        Dim documentExistsInSystemOrSource As Boolean = documentId > 0

                        'We need to create an document object when it doesn't exist. 
                        If documentAlreadyProcessed = False Then
                            Dim documentPoco As New DataIntegrationWizardDocument(documentNumber, documentExistsInSystemOrSource)
                            'by default, the document will be created if it doesn't exist, so we set that here
                            'if it is an analysis it will get updated on the backend
                            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create AndAlso Not documentExistsInSystemOrSource Then
                                documentPoco.WasOrWillBeAdded = True
                            End If
                            results.Documents.Add(documentPoco)
                        End If

                        'When it comes to processing lines in the datafile, the actions differ slightly for each step2Choice
                        'For document analysis, we will want to find out if a document exists and list it in the analyze file
                        'for the other actions, we will only process a document and it's meta entities ONLY if it 
                        'exists in our database (source), and has not already been processed\attempted to be processed
                        'In Update, when a document is first encountered, we will attempt to 
                        'delete the document's meta enties (party, legal) - if the document has already been added to our database
                        'all subsequent lines in the datafile will be added as either a party or legal meta entity.  Basically, we remove
                        'all parties and legals from existing documents, before attempting to add the ones in the updatefile
                        'The same thing also applies to Delete, but we are completely deleting the parent documoent
                        If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze Then
                            _ValidateDataFieldValues(results, documentData, documentNumber)
                            Dim conversionError As Boolean = _AnalyzeOrValidateData(results, documentData, documentNumber, isValidating, documentAlreadyProcessed)
                            ' Each number is written once, on its first row, to the found or
                            ' not-found list.
                            If Not documentAlreadyProcessed Then
                                'Now we are going to append the onto the output file, we will take docnumber and put it into DOCS_FOUND file.
                                Dim outputFileName As String = _SetDataOutputFileName(documentExistsInSystemOrSource, isValidating, conversionError)
                                Dim outputFilePath As String = IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, outputFileName)
                                Dim outputDocEntries As New List(Of String)
                                outputDocEntries.Add(documentNumber)
                                IO.File.AppendAllLines(outputFilePath, outputDocEntries)
                            End If
                        ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create AndAlso Not isValidating Then
                            ' An existing document is processed only when this run created it from an
                            ' earlier row; a number already in the database is not created again.
                            If Not documentExistsInSystemOrSource OrElse (documentExistsInSystemOrSource AndAlso results.Documents.Any(Function(d) d.DocumentNumber = documentNumber AndAlso d.WasOrWillBeAdded)) Then
                                Dim conversionError As Boolean = _ProcessDocumentAndDataFromDataFile(line, results, documentAlreadyProcessed, documentSortOrders)
                                If Not documentAlreadyProcessed Then
                                    'Now we are going to append the onto the output file, we will take docnumber and put it into DOCS_FOUND file.
                                    Dim outputFileName As String = _SetDataOutputFileName(documentExistsInSystemOrSource, isValidating, conversionError)
                                    Dim outputFilePath As String = IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, outputFileName)
                                    Dim outputDocEntries As New List(Of String)
                                    outputDocEntries.Add(documentNumber)
                                    IO.File.AppendAllLines(outputFilePath, outputDocEntries)
                                End If
                            End If
                        ElseIf ((_wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateMapped) AndAlso documentExistsInSystemOrSource AndAlso Not isValidating) OrElse _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete AndAlso Not isValidating Then
                            Dim conversionError As Boolean = _ProcessDocumentAndDataFromDataFile(line, results, documentAlreadyProcessed, documentSortOrders)
                            ' Delete writes no outcome list. Its results are kept on the document
                            ' objects.
                            If Not documentAlreadyProcessed AndAlso Not _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                                'Now we are going to append the onto the output file, we will take docnumber and put it into DOCS_FOUND file.
                                Dim outputFileName As String = _SetDataOutputFileName(documentExistsInSystemOrSource, isValidating, conversionError)
                                Dim outputFilePath As String = IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, outputFileName)
                                Dim outputDocEntries As New List(Of String)
                                outputDocEntries.Add(documentNumber)
                                IO.File.AppendAllLines(outputFilePath, outputDocEntries)
                            End If
                        ElseIf isValidating Then
                            Dim conversionError As Boolean = _AnalyzeOrValidateData(results, documentData, documentNumber, isValidating, documentAlreadyProcessed)
                            If Not documentAlreadyProcessed AndAlso Not _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Delete Then
                                'Now we are going to append the onto the output file, we will take docnumber and put it into DOCS_FOUND file.
                                Dim outputFileName As String = _SetDataOutputFileName(documentExistsInSystemOrSource, isValidating, conversionError)
                                Dim outputFilePath As String = IO.Path.Combine(_wizardData.SharedSettings.OutputFileFolder, outputFileName)
                                Dim outputDocEntries As New List(Of String)
                                outputDocEntries.Add(documentNumber)
                                IO.File.AppendAllLines(outputFilePath, outputDocEntries)
                            End If
                        End If
                    End If
                    ' Counts data rows only, whether or not they were processed. The running total
                    ' drives the progress event.
                    results.RecordCount += 1
                    DocuProCommonModule.DocuProEventAggregator.GetEvent(Of DataIntegrationWorkerBackgroundWorkerReportedProgress).Publish(results.RecordCount)
                End If
                rowCount += 1
            Next
            Return results
        End Function

        <ExcludeFromCodeCoverageAttribute(ExcludeFromCodeCoverageReasons.ValuesDependingOnClassProperties)>
        Private Function _SetDataOutputFileName(existsInDocumentPro As Boolean, isValidating As Boolean, conversionError As Boolean) As String
            Dim outputFileName As String = String.Empty
            If _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Analyze Then
                ' Every file in one run shares StartTime, so AppendAllLines collects all numbers
                ' in one file per outcome. HH is the 24-hour clock, so 13:05:09 gives "130509"
                ' and 01:05:09 gives "010509".
                outputFileName = $"{If(existsInDocumentPro, data_analyze_docsfound_file_name, data_analyze_docsnotfound_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Update Or _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.UpdateMapped Then
                If isValidating Then
                    ' A document counts as updated only if it exists and had no conversion error.
                    outputFileName = $"{If(existsInDocumentPro AndAlso Not conversionError, data_validate_docs_updated_file_name, data_validate_docs_not_updated_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Else
                    outputFileName = $"{If(existsInDocumentPro AndAlso Not conversionError, data_docs_updated_file_name, data_docs_not_updated_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                End If
            ElseIf _wizardData.Step2Choice = DataIntegrationWizardStep2Choice.Create Then
                If isValidating Then
                    ' A document counts as created only if it did not exist and had no conversion
                    ' error.
                    outputFileName = $"{If(Not existsInDocumentPro AndAlso Not conversionError, data_validate_docs_created_file_name, data_validate_docs_not_created_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                Else
                    outputFileName = $"{If(Not existsInDocumentPro AndAlso Not conversionError, data_docs_created_file_name, data_docs_not_created_file_name)}_{StartTime.ToString("yyyyMMddHHmmss")}.txt"
                End If
            End If
            Return outputFileName
        End Function

#End Region

    End Class

End Namespace
