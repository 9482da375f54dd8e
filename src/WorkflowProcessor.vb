' Wraps three data-access objects behind one class for workflow operations: the workflow, document
' and utilities DALs. Each DAL is built lazily, on first use, from the connection string given to
' the constructor, or with its default constructor when none was given. Most public methods pass
' straight through to the workflow DAL. The removal and queue methods first ask the document DAL
' whether a document is checked out, and act only on documents that are not.
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums

Namespace Processors
    Public Class WorkflowProcessor

        ''' <summary>
        ''' Each Lazy builds its DAL on the first .Value access, so constructing the processor
        ''' creates no DAL and opens no connection.
        ''' </summary>
        Private _workflowDal As Lazy(Of DocuProDataAccess.DAL.WorkflowDal)
        Private _documentDal As Lazy(Of DocuProDataAccess.DAL.DocumentDal)
        Private _utilitiesDal As Lazy(Of DocuProDataAccess.DAL.UtilitiesDal)
        ''' <summary>
        ''' Set only by the string constructor; with the parameterless constructor it stays Nothing,
        ''' and every loader falls back to the DAL's default constructor.
        ''' </summary>
        Private ReadOnly _connectionString As String

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotFunctionalCode)>
        Public Sub New()
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotFunctionalCode)>
        Public Sub New(connectionString As String)
            _connectionString = connectionString
            _InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotFunctionalCode)>
        Private Sub _InitializeDals()
            ' The lambdas read _connectionString when .Value is first called, not when the Lazy is
            ' created.
            _workflowDal = New Lazy(Of DocuProDataAccess.DAL.WorkflowDal)(Function() _LoadWorkflowDal())
            _documentDal = New Lazy(Of DocuProDataAccess.DAL.DocumentDal)(Function() _LoadDocumentDal())
            _utilitiesDal = New Lazy(Of DocuProDataAccess.DAL.UtilitiesDal)(Function() _LoadUtilitiesDal())
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotFunctionalCode)>
        Private Function _LoadDocumentDal() As DocuProDataAccess.DAL.DocumentDal
            ' A null, empty or whitespace-only string all count as no connection string, e.g. "  "
            ' gives New DocumentDal().
            Return If(String.IsNullOrWhiteSpace(_connectionString), New DocuProDataAccess.DAL.DocumentDal(), New DocuProDataAccess.DAL.DocumentDal(_connectionString))
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotFunctionalCode)>
        Private Function _LoadUtilitiesDal() As DocuProDataAccess.DAL.UtilitiesDal
            Return If(String.IsNullOrWhiteSpace(_connectionString), New DocuProDataAccess.DAL.UtilitiesDal(), New DocuProDataAccess.DAL.UtilitiesDal(_connectionString))
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotFunctionalCode)>
        Private Function _LoadWorkflowDal() As DocuProDataAccess.DAL.WorkflowDal
            Return If(String.IsNullOrWhiteSpace(_connectionString), New DocuProDataAccess.DAL.WorkflowDal(), New DocuProDataAccess.DAL.WorkflowDal(_connectionString))
        End Function

#Region "Wrapper to Data Layer"

        <ExcludeFromCodeCoverage>
        Public Sub RemoveFromWorkFlow(documentId As Integer)
            ' A checked-out document is left in workflow without any error.
            ' GetWorkFlowRemovalValidationItems reports the same condition as a warning so callers
            ' can show it before calling this.
            Dim canRemove = Not _documentDal.Value.IsDocumentCheckedOut(New DocuProCommon.Criteria.DocumentCheckoutCriteria With {.DocumentId = documentId})
            If canRemove Then _workflowDal.Value.DeletePendingEventLogs(documentId)
        End Sub


        <ExcludeFromCodeCoverage>
        Public Function GetDocumentCurrentState(documentId As Integer) As DocuProCommon.POCO.DocumentWorkflowState
            Return _workflowDal.Value.GetDocumentCurrentState(documentId)
        End Function

        ''' <summary>
        ''' Gets the first available document in this queue for this user
        ''' </summary>
        ''' <returns>Integer the document id or zero when no document is available</returns>
        <ExcludeFromCodeCoverage>
        Public Function GetFirstAvailableDocumentIdForQueue(workflowTasksCriteria As DocuProCommon.Criteria.PendingWorkflowTasksCriteria, checkoutCriteria As DocuProCommon.Criteria.DocumentCheckoutCriteria) As Integer
            ' Candidates are tried in the order the DAL returns them, with one checkout query per
            ' id until a free one is found.
            Dim docIds = _workflowDal.Value.GetAvailableDocumentIdsForQueue(workflowTasksCriteria)

            'find the first document that is not checked out
            For Each documentId In docIds
                ' This overwrites the caller's criteria object, so afterwards its DocumentId holds
                ' the last id checked. For ids {5, 8} where 5 is checked out and 8 is free, the
                ' method returns 8 and leaves DocumentId = 8. For an empty list the criteria is
                ' not touched.
                checkoutCriteria.DocumentId = documentId
                Dim isCheckedOut = _documentDal.Value.IsDocumentCheckedOut(checkoutCriteria)
                If Not isCheckedOut Then Return documentId

            Next
            'when we get here there is no document available
            Return 0

        End Function


        <ExcludeFromCodeCoverage>
        Public Function GetPendingTaskCount(criteria As DocuProCommon.Criteria.PendingWorkflowTasksCriteria) As Integer
            Return _workflowDal.Value.GetPendingTaskCount(criteria)
        End Function

        <ExcludeFromCodeCoverage>
        Public Function GetSchemasForDropDown(criteria As DocuProCommon.Criteria.WorkflowSchemaCriteria) As List(Of DocuProCommon.POCO.Lookups.StandardComboBoxItem)
            Dim allItems As New List(Of DocuProCommon.POCO.Lookups.StandardComboBoxItem)
            ' add default value
            If criteria.AddBlankItem Then
                ' The blank entry has value 0 and is added before the DAL items, so it always
                ' appears first in the drop-down.
                allItems.Add(New DocuProCommon.POCO.Lookups.StandardComboBoxItem With {.DisplayText = "", .Value = 0})
            End If
            allItems.AddRange(_workflowDal.Value.GetSchemasForDropDown(criteria))

            Return allItems


        End Function

        <ExcludeFromCodeCoverage>
        Public Function GetTaskOptionValue(optionKey As String, taskId As Integer) As String
            Return _workflowDal.Value.GetTaskOptionValue(optionKey, taskId)
        End Function


        ''' <summary>
        ''' if a document is checked out then you cannot remove it from workflow
        ''' </summary>
        <ExcludeFromCodeCoverage>
        Public Function GetWorkFlowRemovalValidationItems(document As Tuple(Of Integer, String)) As List(Of DocuProCommon.Core.ValidationItem)
            Dim returnList As New List(Of DocuProCommon.Core.ValidationItem)

            ' Item1 is the document id used for the checkout query; Item2 is used only as the name
            ' in the message.
            Dim isCheckedOut = _documentDal.Value.IsDocumentCheckedOut(New DocuProCommon.Criteria.DocumentCheckoutCriteria With {.DocumentId = document.Item1})
            If isCheckedOut Then
                ' Adds at most one Warning-severity item with code 0; the list is empty when the
                ' document is not checked out.
                returnList.Add(New DocuProCommon.Core.ValidationItem($"Document {document.Item2} is checked out and will not be removed from workflow, Check in the document if you would like remove it.", DocuProCommon.Enums.ErrorSeverity.Warning, 0))
            End If
            Return returnList
        End Function

        <ExcludeFromCodeCoverage>
        Public Function GetWorkflowSchemaEntityByInstrument(instrumentID As Integer) As DocuProCommon.Entities.WorkflowSchemaEntity
            ' Calls the DAL's ERecording-specific lookup, so the schema returned is whatever that
            ' lookup selects for the instrument.
            Return _workflowDal.Value.GetERecordingWorkflowSchemaEntityByInstrument(instrumentID)
        End Function

        <ExcludeFromCodeCoverage>
        Public Function GetWorkflowTasks(criteria As DocuProCommon.Criteria.WorkflowTaskCriteria) As List(Of DocuProCommon.POCO.WorkflowTask)
            Return _workflowDal.Value.GetWorkflowTasks(criteria)
        End Function

        ''' <summary>
        ''' Gets list of confidence used in reporting notifications and reporting thresholds
        ''' </summary>
        <ExcludeFromCodeCoverage>
        Public Function GetAutoIndexConfidences() As List(Of DocuProCommon.Reports.POCO.AutoIndexConfidence)
            Return _workflowDal.Value.GetAutoIndexConfidences()
        End Function

        <ExcludeFromCodeCoverage>
        Public Sub SaveTaskOption(taskID As Integer, optionKey As String, optionValue As String)
            _workflowDal.Value.SaveTaskOption(taskID, optionKey, optionValue)
        End Sub

        <ExcludeFromCodeCoverage>
        Public Function UserHasAccess(taskId As Integer, userId As Integer) As Boolean
            Return _workflowDal.Value.UserHasAccess(taskId, userId)
        End Function
#End Region

    End Class


End Namespace
