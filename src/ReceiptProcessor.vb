' Business logic for receipts and their setup data (cash drawers, fee inputs, fee structures with
' their fee items, payment types and adjustment types), placed between callers and five
' data-access objects built in the constructor. Many methods hand their arguments straight to the
' receipt DAL; the others add rules around it. Delete methods run dependency checks first and call
' the DAL delete only when no validation item was produced. Save methods optionally validate
' through the private _Validate helpers, then insert when the object's id is 0 and update
' otherwise. SaveReceiptAdjustment coordinates the receipt number option, the receipt insert, an
' event-log entry and one transaction row, and VoidAdjustmentAndRelatedTransactions voids the
' receipt and the transactions it is given.
Imports DocuProCommon.Core
Imports DocuProCommon.Reports.POCO
Imports DocuProDataAccess
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.ExportClasses.FeeStructures
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Enums
Imports DocuProDataAccess.DAL

Namespace Processors
Public Class ReceiptProcessor

    ''' <summary>
    ''' Receipt DAL that nearly every public method delegates to; it is set once in a constructor
    ''' and never replaced, so the processor keeps no other state between calls.
    ''' </summary>
    Private ReadOnly _receiptDal As DocuProDataAccess.DAL.ReceiptDal
    ''' <summary>
    ''' Options store holding the "next_receipt_number" value that SaveReceiptAdjustment reads and
    ''' then advances.
    ''' </summary>
    Private ReadOnly _optionsDal As DocuProDataAccess.DAL.OptionsDal
    ''' <summary>
    ''' Used to write event-log entries when an adjustment is created or voided.
    ''' </summary>
    Private ReadOnly _utilitiesDal As DocuProDataAccess.DAL.UtilitiesDal
    Private ReadOnly _departmentDal As DocuProDataAccess.DAL.DepartmentDal
    ''' <summary>
    ''' Target of AddEventLogReceiptDetail, which inserts receipt event details through it.
    ''' </summary>
    Private ReadOnly _eventLogReceiptDetailsDal As DocuProDataAccess.DAL.EventLogReceiptDetailsDal

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Data)>
    Public Sub New()

        ' The parameterless DAL constructors are used here, so each DAL picks its own default
        ' connection.
        _receiptDal = New DocuProDataAccess.DAL.ReceiptDal
        _optionsDal = New DocuProDataAccess.DAL.OptionsDal
        _utilitiesDal = New DocuProDataAccess.DAL.UtilitiesDal
        _departmentDal = New DocuProDataAccess.DAL.DepartmentDal
        _eventLogReceiptDetailsDal = New DocuProDataAccess.DAL.EventLogReceiptDetailsDal

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Data)>
    Public Sub New(connectionString As String)

        ' Every DAL gets the same connection string, so all five work against one database.
        _receiptDal = New DocuProDataAccess.DAL.ReceiptDal(connectionString)
        _optionsDal = New DocuProDataAccess.DAL.OptionsDal(connectionString)
        _utilitiesDal = New DocuProDataAccess.DAL.UtilitiesDal(connectionString)
        _departmentDal = New DocuProDataAccess.DAL.DepartmentDal(connectionString)
        _eventLogReceiptDetailsDal = New DocuProDataAccess.DAL.EventLogReceiptDetailsDal(connectionString)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetReceiptById(receiptId As Integer) As ReceiptEntity
        ' The receipt is read as a ReceiptEntity by id with no extra rules applied here.
        Return _receiptDal.GetReceiptById(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Data)>
    Public Sub AddFeeStructureEntities(feeStructureEntities As List(Of FeeStructureEntity))

        ' Entities are inserted one at a time in list order with no duplicate check; an empty list
        ' writes nothing.
        For Each feeStructureEntity In feeStructureEntities
            _receiptDal.AddFeeStructureEntity(feeStructureEntity)
        Next

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub AddEventLogReceiptDetail(receiptEvent As EventLogReceiptDetailsEntity)

        ' The receipt event detail entity is inserted as given, with no defaults or validation
        ' added here.
        _eventLogReceiptDetailsDal.InsertLog(receiptEvent)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub UpdateReceipt(ByRef receipt As ReceiptEntity)

        ' The entity goes to the DAL unchanged; no validation runs before the update.
        _receiptDal.UpdateReceipt(receipt)

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Data)>
    Public Sub AddMissingFeeInputsFromFeeStructureImport(feeInputsToAdd As List(Of FeeInputExport))

        ' Each imported fee input is copied field by field into a new entity and inserted at once,
        ' so a failure part-way leaves the earlier ones already added; no check for existing codes
        ' happens here.
        For Each feeInputToAdd In feeInputsToAdd
            Dim feeInputEntity As New FeeInputEntity
            feeInputEntity.Code = feeInputToAdd.Code
            ' The export type names this value CustomField while the entity calls it
            ' CustomFieldID; the value is copied across unchanged.
            feeInputEntity.CustomFieldID = feeInputToAdd.CustomField
            feeInputEntity.InternalType = feeInputToAdd.InternalType
            feeInputEntity.LookupGroup = feeInputToAdd.LookupGroup
            feeInputEntity.MaxLength = feeInputToAdd.MaxLength
            feeInputEntity.Name = feeInputToAdd.Name
            feeInputEntity.SortOrder = feeInputToAdd.SortOrder
            feeInputEntity.Type = feeInputToAdd.Type
            _receiptDal.AddFeeInputEntity(feeInputEntity)
        Next

    End Sub

    Public Function ConvertFeeInputCodeToName(feeInputCode As String) As String

        ' The code is handed to the argument guard before matching, so only values that pass it
        ' reach the Select Case.
        Argument.IsNotNullOrWhiteSpace(feeInputCode, NameOf(feeInputCode))

        ' Maps a one- or two-letter type code to a display name; for example "tm" gives "Time" and
        ' "n" gives "Numeric", while any code not listed, such as "x", gives "Undefined" instead
        ' of failing.
        Select Case feeInputCode
            Case "b"
                Return "Boolean"
            Case "d"
                Return "Date"
            Case "i"
                Return "Integer"
            Case "n"
                Return "Numeric"
            Case "t"
                Return "Text"
            Case "tm"
                Return "Time"
            Case "p"
                Return "Party"
            Case Else
                Return "Undefined"
        End Select

    End Function

    Public Function GetAccountsWithAdjustmentsOnlySummary(criteria As TransactionCriteria) As List(Of RevenueAccountAdjustmentReportItem)

        ' An open-ended range is closed at the current time: with BeginDate set and EndDate empty,
        ' EndDate becomes Now before the query. When BeginDate is empty, EndDate is left exactly
        ' as the caller set it.
        If criteria.BeginDate.HasValue AndAlso Not criteria.EndDate.HasValue Then
            criteria.EndDate = Now()
        End If

        Return _receiptDal.GetAccountsWithAdjustmentsOnlySummary(criteria)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetActiveReportsCustomReceipts() As List(Of ReceiptReportComboBoxItem)
        ' Returns the combo box items for active custom receipt reports straight from the DAL.
        Return _receiptDal.GetActiveReportsCustomReceipts()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetAdjustmentReceipt(receiptId As Long) As AdjustmentReceipt
        ' The receipt id is a Long here, while several other receipt lookups in this class take an
        ' Integer.
        Return _receiptDal.GetAdjustmentReceipt(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetAdjustmentTotal(criteria As TransactionCriteria) As Decimal
        ' The criteria are passed through as given; unlike GetAccountsWithAdjustmentsOnlySummary,
        ' no end date is filled in here.
        Return _receiptDal.GetAdjustmentTotal(criteria)
    End Function

    Public Function DeleteCashDrawer(cashDrawerId As Integer) As DeleteModelThatCanBeMadeInactiveResult

        ' The result starts as "can be disabled" with no items; each failed check below may add an
        ' item and, for user links only, withdraw the disable option.
        Dim deleteCashDrawerResult As New DeleteModelThatCanBeMadeInactiveResult
        deleteCashDrawerResult.ValidationItems = New List(Of ValidationItem)
        deleteCashDrawerResult.CanDisable = True

        ' A drawer linked to users can neither be deleted nor made inactive, so this check also
        ' clears CanDisable.
        If _receiptDal.DoesCashDrawerHaveUsersAssociated(cashDrawerId) Then
            deleteCashDrawerResult.ValidationItems.Add(New ValidationItem("This cash drawer is associated with one or more users and cannot be deleted or made inactive.", ErrorSeverity.Error, 0))
            deleteCashDrawerResult.CanDisable = False
        End If

        ' A drawer linked to receipts still can't be deleted but CanDisable stays as set, so the
        ' caller may offer deactivation. For example, receipts but no users gives one item with
        ' CanDisable True and no delete.
        If _receiptDal.DoesCashDrawerHaveReceiptsAssociated(cashDrawerId) Then
            deleteCashDrawerResult.ValidationItems.Add(New ValidationItem("This cash drawer is associated with one or more receipts and cannot be deleted.", ErrorSeverity.Error, 0))
        End If

        ' Both checks always run before this point, so the caller gets every reason at once; the
        ' delete happens only when neither produced an item.
        If Not deleteCashDrawerResult.ValidationItems.Any Then
            _receiptDal.DeleteCashDrawer(cashDrawerId)
        End If

        Return deleteCashDrawerResult

    End Function

    Public Function DeleteFeeInput(feeInputId As Integer, feeinputCode As String) As List(Of ValidationItem)

        ' The usage check is by code while the delete below is by id, so both arguments must
        ' describe the same fee input.
        Dim isInUse As Boolean = _receiptDal.IsFeeInputUsedInAnyFeeStructures(feeinputCode)
        Dim deleteErrors As New List(Of ValidationItem)

        If isInUse Then
            deleteErrors.Add(New ValidationItem("This Fee Input is is used on one or more fee items and cannot be deleted.", ErrorSeverity.Error))
        End If

        ' Deletion happens only when the usage check found nothing; the returned list is empty on
        ' success.
        If Not deleteErrors.Any Then
            _receiptDal.DeleteFeeInput(feeInputId)
        End If

        Return deleteErrors

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub DeleteFeeItem(feeItemId As Integer)
        ' The fee item is deleted by id with no usage check first, unlike DeleteFeeInput and
        ' DeleteFeeStructure.
        _receiptDal.DeleteFeeItem(feeItemId)
    End Sub

    Public Function DeleteFeeStructure(feeStructureId As Integer) As DeleteModelThatCanBeMadeInactiveResult

        Dim deleteModel As New DeleteModelThatCanBeMadeInactiveResult
        deleteModel.ValidationItems = New List(Of ValidationItem)
        ' Same pattern as DeleteCashDrawer: department-instrument links block both delete and
        ' disable, while use in transactions blocks only the delete.
        deleteModel.CanDisable = True

        If _receiptDal.IsFeeStructureAssociatedWithDepartmentInstruments(feeStructureId) Then
            deleteModel.ValidationItems.Add(New ValidationItem("This Fee Structure is associated with one or more department instruments and cannot be deleted or disabled.", ErrorSeverity.Error))
            deleteModel.CanDisable = False
        End If

        If _receiptDal.IsFeeStructureUsedInTransactions(feeStructureId) Then
            deleteModel.ValidationItems.Add(New ValidationItem("This Fee Structure contains fee items that are used in transactions and cannot be deleted.", ErrorSeverity.Error))
        End If

        If Not deleteModel.ValidationItems.Any Then
            ' The structure row is deleted first and its fee items second, and both calls happen
            ' only after both checks passed.
            _receiptDal.DeleteFeeStructure(feeStructureId)
            _receiptDal.DeleteFeeItemsForFeeStructure(feeStructureId)
        End If

        Return deleteModel

    End Function

    Public Function DeletePaymentType(paymentTypeId As Integer) As List(Of ValidationItem)
        Dim deleteErrors As New List(Of ValidationItem)
        ' The only blocker checked is a link to an adjustment type; when none exists the payment
        ' type is deleted and an empty list is returned.
        Dim isPaymentTypeAssociatedWithAdjustmentType As Boolean = _receiptDal.IsPaymentTypeAssociatedWithAdjustmentType(paymentTypeId)
        If isPaymentTypeAssociatedWithAdjustmentType Then
            deleteErrors.Add(New ValidationItem("This payment type is associated with one or more Adjustment Types and cannot be deleted.", ErrorSeverity.Error))
        End If
        If Not deleteErrors.Any Then
            _receiptDal.DeletePaymentType(paymentTypeId)
        End If
        Return deleteErrors
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub DeleteReceiptAdjustmentType(receiptAdjustmentTypeID As Integer)
        ' The adjustment type is deleted by id with no dependency check here, unlike
        ' DeletePaymentType.
        _receiptDal.DeleteReceiptAdjustmentType(receiptAdjustmentTypeID)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub DeleteReceipt(receiptId As Integer, reverseAutoNumber As Boolean)
        ' reverseAutoNumber is passed through as given; any change to receipt numbering happens in
        ' the DAL, not here.
        _receiptDal.DeleteReceipt(receiptId, reverseAutoNumber)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub DeleteExistingPoaTransactions(poaId As Integer)
        ' All POA transactions for the given id are removed in one DAL call.
        _receiptDal.DeleteExistingPoaTransactions(poaId)
    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function DoPaymentTypesHaveDefaultRefundTypeSet(paymentTypeIdToExclude As Integer) As Boolean

        ' The id to exclude lets the validator ask whether any other payment type holds the flag,
        ' so a type that already has it does not conflict with itself.
        Return _receiptDal.DoPaymentTypesHaveDefaultRefundTypeSet(paymentTypeIdToExclude)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function DoPaymentTypesHaveNonChargeDefaultSet(paymentTypeIdToExclude As Integer) As Boolean

        ' Same exclusion idea as DoPaymentTypesHaveDefaultRefundTypeSet, for the non-charge
        ' default flag.
        Return _receiptDal.DoPaymentTypesHaveNonChargeDefaultSet(paymentTypeIdToExclude)

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function DoesFeeStructureRequirePagesInput(feeStructureId As Integer) As Boolean
        ' Reports whether the structure needs a pages input; the answer comes from the DAL with no
        ' logic added here.
        Return _receiptDal.DoesFeeStructureRequirePagesInput(feeStructureId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function DoesPoaHaveReceipt(poaId As Integer) As Boolean
        ' Reports whether a receipt exists for the given POA id, straight from the DAL.
        Return _receiptDal.DoesPoaHaveReceipt(poaId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetCashDrawers(cashDrawerCriteria As CashDrawerCriteria) As List(Of CashDrawer)
        ' Returns full cash drawer objects filtered by the criteria; GetCashDrawersForSelection
        ' below returns combo box items instead.
        Return _receiptDal.GetCashDrawers(cashDrawerCriteria)
    End Function

    Public Function GetCashDrawersForSelection(criteria As CashDrawerCriteria) As List(Of StandardComboBoxItem)

        ' The DAL list is changed in place below, so the placeholder becomes part of the list the
        ' caller receives.
        Dim comboBoxItems As List(Of StandardComboBoxItem) = _receiptDal.GetCashDrawersForSelection(criteria)

        If criteria.IncludeInitialEntry Then

            ' A blank or missing caption falls back to "Select Cash Drawer"; the default is
            ' written back onto the criteria object as well as used here.
            If String.IsNullOrWhiteSpace(criteria.InitialEntryText) Then
                criteria.InitialEntryText = "Select Cash Drawer"
            End If

            ' The placeholder goes at index 0 with value 0, so it shows first and is told apart
            ' from real drawers by that value.
            comboBoxItems.Insert(0, New StandardComboBoxItem(0, criteria.InitialEntryText))

        End If

        Return comboBoxItems

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetCashPaymentTypeID() As Integer
        ' Returns the id of the payment type the DAL treats as cash.
        Return _receiptDal.GetCashPaymentTypeID
    End Function

    Public Function GetCustomFieldsForSelection(includeBlankInitialEntry As Boolean) As List(Of StandardComboBoxItem)

        ' With includeBlankInitialEntry True, the list gains a leading item of value 0 and empty
        ' text, letting the user choose no custom field.
        Dim comboBoxItems As List(Of StandardComboBoxItem) = _receiptDal.GetCustomFieldsForSelection()

        If includeBlankInitialEntry Then
            Dim initialItem As New StandardComboBoxItem(0, String.Empty)
            comboBoxItems.Insert(0, initialItem)
        End If

        Return comboBoxItems

    End Function

    ''' <summary>
    ''' The caller supplies the placeholder text, which is used as given with value 0 at index 0.
    ''' </summary>
    Public Function GetCustomFieldGroupsForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)

        Dim comboBoxItems As List(Of StandardComboBoxItem) = _receiptDal.GetCustomFieldGroupsForSelection()

        If includeAdditionalItemFirst Then
            Dim initialItem As New StandardComboBoxItem(0, additionalItemText)
            comboBoxItems.Insert(0, initialItem)
        End If

        Return comboBoxItems

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeItemEntitiesForFeeStructure(feeStructureId As Integer) As List(Of FeeItemEntity)
        ' Returns the fee item entities that belong to one fee structure.
        Return _receiptDal.GetFeeItemEntitiesForFeeStructure(feeStructureId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeItemIDsUsedForReceiptItem(receiptItemID As Integer) As List(Of Integer)
        ' Returns the ids of the fee items that were used to calculate one receipt item.
        Return _receiptDal.GetFeeItemIDsUsedForReceiptItem(receiptItemID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeInputsForReceipt(receiptItemId As Long) As List(Of ReceiptInputEntity)
        ' The receipt item id is a Long here, while GetFeeInputValue below takes an Integer.
        Return _receiptDal.GetFeeInputsForReceipt(receiptItemId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeInputValue(receiptItemId As Integer, code As String) As String
        ' Returns the stored value of one fee input, found by its code, for one receipt item.
        Return _receiptDal.GetFeeInputValue(receiptItemId, code)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeItemsToBeViewedAsReceiptLineItems(receiptId) As List(Of FeeItemAsReceiptItem)
        ' receiptId has no declared type, so it is passed to the DAL as Object.
        Return _receiptDal.GetFeeItemsToBeViewedAsReceiptLineItems(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeStructures() As List(Of FeeStructure)
        ' Returns all fee structures with no filter applied here.
        Return _receiptDal.GetFeeStructures()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeInputEntity(feeInputId As Integer) As FeeInputEntity
        ' Returns one fee input as an entity by id, while GetFeeInputs below returns the full
        ' list.
        Return _receiptDal.GetFeeInputEntity(feeInputId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeInputs() As List(Of FeeInput)
        ' Returns all fee inputs with no filter applied here.
        Return _receiptDal.GetFeeInputs()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeInputsForExport(feeStructureIds As List(Of Integer)) As List(Of FeeInputExport)

        ' Export is done in two steps: first collect the input codes used by the chosen
        ' structures, then load those inputs, so only inputs referenced by the exported structures
        ' are included.
        Dim feeInputCodes As List(Of String) = _receiptDal.GetFeeInputCodesForFeeStructures(feeStructureIds)
        Return _receiptDal.GetFeeInputsForExport(feeInputCodes)

    End Function

    Public Function GetFeeStructuresForDropDown(includeAdditionalItemFirst As Boolean, additionalItemText As String) As List(Of StandardComboBoxItem)

        ' Same placeholder pattern as GetCustomFieldGroupsForDropDown: optional caller text at
        ' index 0 with value 0.
        Dim comboBoxItems As List(Of StandardComboBoxItem) = _receiptDal.GetFeeStructuresForDropDown()

        If includeAdditionalItemFirst Then
            comboBoxItems.Insert(0, New StandardComboBoxItem(0, additionalItemText))
        End If

        Return comboBoxItems

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetFeeStructuresForExport(feeStructureIds As List(Of Integer)) As List(Of FeeStructureExport)
        ' Returns the chosen fee structures in export form, by id.
        Return _receiptDal.GetFeeStructuresForExport(feeStructureIds)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetIdByNumber(receiptNumber As String) As Integer
        ' Looks up a receipt's id from its receipt number.
        Return _receiptDal.GetIdByNumber(receiptNumber)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetMatchingFeeStructures(feeStructureNamesToFind As List(Of String)) As List(Of String)
        ' Returns which of the given fee structure names already exist, as matched by the DAL.
        Return _receiptDal.GetMatchingFeeStructures(feeStructureNamesToFind)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetPaymentTypes(criteria As PaymentTypeCriteria) As List(Of PaymentType)
        ' Returns full payment type objects filtered by the criteria.
        Return _receiptDal.GetPaymentTypes(criteria)
    End Function

    Public Function GetPaymentTypesForSelection(criteria As PaymentTypeCriteria) As List(Of StandardComboBoxItem)

        ' The criteria both filter the DAL query and control the optional placeholder row.
        Dim paymentTypes As List(Of StandardComboBoxItem) = _receiptDal.GetPaymentTypesForSelection(criteria)

        If criteria.IncludeInitialEntry Then
            ' The caption is taken from InitialEntryText as given; unlike the cash drawer list, no
            ' default text is supplied when it is blank.
            paymentTypes.Insert(0, New StandardComboBoxItem() With {.DisplayText = criteria.InitialEntryText, .Value = 0})
        End If

        Return paymentTypes

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetReceiptAdjustmentTypes(criteria As ReceiptAdjustmentTypeCriteria) As List(Of ReceiptAdjustmentType)
        ' Returns full adjustment type objects filtered by the criteria.
        Return _receiptDal.GetReceiptAdjustmentTypes(criteria)
    End Function

    Public Function GetReceiptAdjustmentTypesForSelection(criteria As ReceiptAdjustmentTypeCriteria) As List(Of AdjustmentTypeComboBoxItem)

        ' The DAL call takes no criteria here, so the criteria only decide whether a placeholder
        ' row is added, not which adjustment types come back.
        Dim adjustmentTypes As List(Of AdjustmentTypeComboBoxItem) = _receiptDal.GetReceiptAdjustmentTypesForSelection()
        If criteria.IncludeInitialEntry Then
            ' The placeholder has id 0, the caller's text, a Nothing in the fourth position, empty
            ' strings and False flags in the others, so it carries no adjustment settings.
            adjustmentTypes.Insert(0, New AdjustmentTypeComboBoxItem(0, criteria.InitialEntryText, 0, Nothing, String.Empty, False, False, String.Empty, String.Empty))
        End If

        Return adjustmentTypes

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetReceiptReportFeeItems(receiptID As Integer) As List(Of ReceiptFeeItemBreakdown)
        ' Returns the fee item breakdown lines for one receipt's report.
        Return _receiptDal.GetReceiptReportFeeItems(receiptID)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetReceiptTransactionsInfo(receiptId As Integer) As List(Of VoidTransactionInfo)
        ' Returns transaction details for one receipt as VoidTransactionInfo items.
        Return _receiptDal.GetReceiptTransactionsInfo(receiptId)
    End Function

    Public Function GetReceiptTypes(includeBlankEntryFirst As Boolean) As List(Of String)

        ' With includeBlankEntryFirst True, an empty string is put at index 0 so the list can
        ' offer "no type".
        Dim receiptTypes As List(Of String) = _receiptDal.GetReceiptTypes()

        If includeBlankEntryFirst Then
            receiptTypes.Insert(0, String.Empty)
        End If

        Return receiptTypes

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetSupportReceiptDetails(receiptId As Long) As SupportReceiptDetailsGridItem
        ' Returns the details of one receipt for a support grid.
        Return _receiptDal.GetSupportReceiptDetails(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetSupportReceiptItemsForReceipt(receiptId As Long) As List(Of SupportReceiptItemGridItem)
        ' Returns the items of one receipt for a support grid.
        Return _receiptDal.GetSupportReceiptItemsForReceipt(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetSupportTransactionItemsForReciept(receiptId As Long) As List(Of SupportTransactionGridItem)
        ' Returns the transactions of one receipt for a support grid.
        Return _receiptDal.GetSupportTransactionItemsForReciept(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetUnmatchedFeeInputs(feeInputCodesToCheck As List(Of String)) As List(Of String)
        ' Returns those of the given fee input codes that the DAL could not match.
        Return _receiptDal.GetUnmatchedFeeInputs(feeInputCodesToCheck)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetVoidReceipt(receiptId As Integer) As VoidReceipt
        ' Returns one receipt as a VoidReceipt object.
        Return _receiptDal.GetVoidReceipt(receiptId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsCashDrawerNameUsed(cashDrawerNameToCheck As String, cashDrawerIdToExclude As Integer) As Boolean
        ' The id to exclude lets an existing drawer keep its own name; a new drawer passes 0.
        Return _receiptDal.IsCashDrawerNameUsed(cashDrawerNameToCheck, cashDrawerIdToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsFeeInputCodeUsed(codeToCheck As String, feeInputIdToExclude As Integer) As Boolean
        ' Same exclusion rule as the other name checks: the input's own id is left out of the
        ' comparison.
        Return _receiptDal.IsFeeInputCodeUsed(codeToCheck, feeInputIdToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsFeeInputNameUsed(feeInputNameToCheck As String, feeInputIdToExclude As Integer) As Boolean
        ' Checks fee input names, leaving out the input with the given id.
        Return _receiptDal.IsFeeInputNameUsed(feeInputNameToCheck, feeInputIdToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsFeeItemNameUsedWithinFeeStructure(feeItemNameToCheck As String, feeItemIdToExclude As Integer, feeStructureId As Integer) As Boolean
        ' The DAL takes the fee structure id before the id to exclude, the reverse of this
        ' method's parameters, and ValidateFeeItem passes them in that same DAL order.
        Return _receiptDal.IsFeeItemNameUsedWithinFeeStructure(feeItemNameToCheck, feeStructureId, feeItemIdToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsFeeStructureAssociatedWithDepartmentInstruments(feeStructureId As Integer) As Boolean
        ' Also used inside DeleteFeeStructure, where a True result blocks both deleting and
        ' disabling.
        Return _receiptDal.IsFeeStructureAssociatedWithDepartmentInstruments(feeStructureId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsFeeStructureNameUsed(feeStructureNameToCheck As String, feeStructureIdToExclude As Integer) As Boolean
        ' Checks fee structure names, leaving out the structure with the given id.
        Return _receiptDal.IsFeeStructureNameUsed(feeStructureNameToCheck, feeStructureIdToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsPaymentTypeNameUsed(paymentTypeNameToCheck As String, paymentTypeIDToExclude As Integer) As Boolean
        ' Checks payment type names, leaving out the payment type with the given id.
        Return _receiptDal.IsPaymentTypeNameUsed(paymentTypeNameToCheck, paymentTypeIDToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsReceiptAdjustmentTypeNameUsed(adjustmentTypeNameToCheck As String, adjustmentTypeIDToExclude As Integer) As Boolean
        ' Checks adjustment type names, leaving out the adjustment type with the given id.
        Return _receiptDal.IsReceiptAdjustmentTypeNameUsed(adjustmentTypeNameToCheck, adjustmentTypeIDToExclude)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsReferenceRequiredForPaymentType(paymentTypeId As Integer) As Boolean
        ' Reports whether the payment type needs a reference to be entered.
        Return _receiptDal.IsReferenceRequiredForPaymentType(paymentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId As Integer) As Boolean
        ' Reports whether a revenue account is set up for the adjustment type.
        Return _receiptDal.IsRevenueAccountSetupForAdjustmentType(adjustmentTypeId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub RemoveReceipt(receiptID As Integer)
        ' Removes the receipt by id in one DAL call, with no checks or event log here.
        _receiptDal.RemoveReceipt(receiptID)
    End Sub

    ''' <summary>
    ''' Shared save pattern: with doValidation False nothing is checked, and an empty list always
    ''' means the write went ahead.
    ''' </summary>
    Public Function SaveCashDrawer(cashDrawer As CashDrawer, doValidation As Boolean) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        If doValidation Then
            ' The helper's list replaces the empty one, so the save below happens only when it
            ' found nothing.
            validationItems = _ValidateCashDrawer(cashDrawer)
        End If

        If Not validationItems.Any Then

            ' An id of 0 marks a drawer not yet stored, so it is inserted; any other id updates
            ' that row.
            If cashDrawer.CashDrawerId = 0 Then

                '' CREATING NEW
                _receiptDal.AddCashDrawer(cashDrawer)

            Else

                '' UPDATING EXISTING
                _receiptDal.UpdateCashDrawer(cashDrawer)

            End If

        End If

        Return validationItems

    End Function

    ''' <summary>
    ''' Follows the same validate-then-insert-or-update pattern, with FeeInputId 0 meaning new.
    ''' </summary>
    Public Function SaveFeeInput(ByRef feeInput As FeeInput, doValidation As Boolean) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        If doValidation Then
            validationItems = _ValidateFeeInput(feeInput)
        End If

        If Not validationItems.Any Then

            If feeInput.FeeInputId = 0 Then

                '' CREATING NEW
                _receiptDal.AddFeeInput(feeInput)

            Else

                '' UPDATING EXISTING
                _receiptDal.UpdateFeeInput(feeInput)

            End If

        End If

        Return validationItems

    End Function

    ''' <summary>
    ''' Uses the public ValidateFeeItem, so callers can run the same checks without saving.
    ''' </summary>
    Public Function SaveFeeItem(feeItem As FeeItem, doValidation As Boolean) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        If doValidation Then
            validationItems = ValidateFeeItem(feeItem)
        End If

        If Not validationItems.Any Then

            ' FeeItemId 0 means insert, anything else means update.
            If feeItem.FeeItemId = 0 Then

                '' CREATING NEW
                _receiptDal.AddFeeItem(feeItem)

            Else

                '' UPDATING EXISTING
                _receiptDal.UpdateFeeItem(feeItem)

            End If

        End If

        Return validationItems

    End Function

    ''' <summary>
    ''' Saves the structure and then each of its fee items; items are saved without their own
    ''' validation, so only the structure-level checks guard them.
    ''' </summary>
    Public Function SaveFeeStructure(feeStructure As FeeStructure, doValidation As Boolean) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        If doValidation Then
            validationItems = _ValidateFeeStructure(feeStructure)
        End If

        If Not validationItems.Any Then

            If feeStructure.FeeStructureId = 0 Then

                '' CREATING NEW
                _receiptDal.AddFeeStructure(feeStructure)

                '' SET FEE ITEM FEE STRUCTURE AFTER ADD
                For Each feeItem In feeStructure.FeeItems
                    ' The structure id is read back after the insert, so AddFeeStructure must have
                    ' stored the new id on the object; each item then points at it before it is
                    ' saved.
                    feeItem.FeeStructureId = feeStructure.FeeStructureId
                Next

            Else

                '' UPDATING EXISTING
                _receiptDal.UpdateFeeStructure(feeStructure)

            End If

            '' SAVE EACH FEE ITEM IN THE FEE STRUCTURE
            For Each feeItem In feeStructure.FeeItems
                ' Each item is inserted or updated by its own id; an item that already has an id
                ' is updated, not added again.
                SaveFeeItem(feeItem, False)
            Next

        End If

        Return validationItems

    End Function

    ''' <summary>
    ''' PaymentTypeID 0 means insert; otherwise the payment type is updated.
    ''' </summary>
    Public Function SavePaymentType(paymentType As PaymentType, doValidation As Boolean) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        If doValidation Then
            validationItems = _ValidatePaymentType(paymentType)
        End If

        If Not validationItems.Any Then

            If paymentType.PaymentTypeID = 0 Then

                '' CREATING NEW
                _receiptDal.AddPaymentType(paymentType)

            Else

                '' UPDATING EXISTING
                _receiptDal.UpdatePaymentType(paymentType)

            End If

        End If

        Return validationItems

    End Function

    ''' <summary>
    ''' Unlike the other save methods this always runs and takes no validation flag; the only
    ''' validation item it can return is the used-receipt-number error.
    ''' </summary>
    Public Function SaveReceiptAdjustment(adjustment As AdjustmentReceipt, userId As Integer, workstation As String) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        ' Existing adjustments (ReceiptId above 0) are only updated, which removes their earlier
        ' transaction. New ones take the next receipt number from the "next_receipt_number" option,
        ' are inserted, advance the option by one and are logged. In both cases the code below then
        ' adds one new transaction, so an adjustment keeps exactly one transaction row.
        If adjustment.ReceiptId > 0 Then

            '' UPDATING EXISTING
            _receiptDal.UpdateReceiptAdjustment(adjustment)
        Else

            '' CREATING NEW
            Dim nextReceiptNumber As Integer = Me._optionsDal.GetOptionValue(New OptionCriteria() With {.OptionKey = "next_receipt_number"})

            '' CHECKING FOR CORRUPT NEXT RECEIPT NUMBER
            Dim corruptNumberExists As Boolean = _receiptDal.IsReceiptNumberUsed(nextReceiptNumber)

            ' If the stored next number is already on a receipt, adjustment or POA, the method
            ' returns at once, before anything is inserted, the option advanced, logged or a
            ' transaction added.
            If corruptNumberExists Then
                ' Severity Error with no extra number, as in the other messages here.
                validationItems.Add(New ValidationItem("The next available receipt number has already been used on a receipt, adjustment or POA", ErrorSeverity.Error))
                Return validationItems
            End If

            '' SETTING NEW RECEIPT NUMBER
            adjustment.ReceiptNumber = nextReceiptNumber

            '' INSERTING NEW RECEIPT INTO THE DATABASE
            _receiptDal.AddReceiptAdjustment(adjustment)

            '' GLOBAL UPDATE OF RECEIPT NUMBER
            _optionsDal.SetOption(New OptionCriteria() With {.OptionKey = "next_receipt_number", .OptionValue = (adjustment.ReceiptNumber + 1)})

            '' ADDING EVENT LOG
            Dim e As New EventLogArgs With
                {
                    .Details = $"Adjustment {adjustment.ReceiptNumber} was created.",
                    .EntryDateTime = Now,
                    .ItemId = adjustment.ReceiptId.Value,
                    .ItemType = EventItemTypes.Receipt,
                    .Title = "Created",
                    .UserId = userId,
                    .Workstation = workstation
                }
            ' ItemId is read with ReceiptId.Value, so AddReceiptAdjustment must have filled in the
            ' id; a Nothing here would throw InvalidOperationException. Worked example: option
            ' value 1500 gives the adjustment number 1500 and the option becomes 1501.
            _utilitiesDal.AddEventLog(e)

        End If

        '' PREPARING FOR ADDING AN ADDITIONAL TRANSACTION TO THE ACCOUNT IMPACTED BY THIS ADJUSTMENT
        If Not validationItems.Any Then

            '' BUILDING THE TRANSACTION
            Dim transactionEntity As New TransactionEntity
            ' Both lookups run for new and updated adjustments, so the transaction always reflects
            ' the current adjustment and payment type.
            Dim adjustmentType As ReceiptAdjustmentTypeEntity = _receiptDal.GetAdjustmentTypeEntity(adjustment.AdjustmentTypeId)
            Dim paymentType As String = _receiptDal.GetPaymentTypeDescription(adjustment.PaymentTypeId)
            ' The sign of the entered amount is dropped; only the adjustment type decides it.
            Dim absoluteAmount As Decimal = Math.Abs(adjustment.Amount)

            '' SET ADJUSTMENT TYPE RELATED VALUES
            If adjustmentType IsNot Nothing Then
                ' When no adjustment type is found, account, cash flag, type name and amount stay
                ' at their TransactionEntity defaults, but the transaction is still added.
                transactionEntity.AccountId = adjustmentType.RevenueAccountID
                transactionEntity.AffectsCash = adjustmentType.AffectsCash
                transactionEntity.TransactionType = adjustmentType.Name

                '' MAKE THE ADJUSTMENT NEGATIVE IF APPLICABLE
                transactionEntity.Amount = If(adjustmentType.IsNegative, -absoluteAmount, absoluteAmount)
            End If

            '' SET GENERAL VALUES
            transactionEntity.POAReceiptId = 0
            ' The adjustment's reference number and payment type description are copied onto the
            ' transaction so it can be shown without joining back to them.
            transactionEntity.PaymentReference = adjustment.ReferenceNumber
            transactionEntity.PaymentType = paymentType
            ' The transaction is linked to the adjustment's receipt id, which is set for both new
            ' and updated adjustments by this point.
            transactionEntity.ReceiptId = adjustment.ReceiptId

            '' SET STATUS FLAGS
            transactionEntity.ReceiptVoid = False
            ' A new transaction starts with both void flags False;
            ' VoidAdjustmentAndRelatedTransactions later marks it void by id.
            transactionEntity.Void = False

            ' Worked example: Amount -25 with an IsNegative type gives -25, and with a positive
            ' type gives 25, since Math.Abs first turns -25 into 25.
            _receiptDal.AddTransaction(transactionEntity)

        End If

        Return validationItems

    End Function

    ''' <summary>
    ''' Any item, including the Warning for a blank description, stops the save, because the write
    ''' runs only when the list is empty.
    ''' </summary>
    Public Function SaveReceiptAdjustmentType(adjustmentType As ReceiptAdjustmentType, doValidation As Boolean) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        If doValidation Then
            validationItems = _ValidateAdjustmentType(adjustmentType)
        End If

        If Not validationItems.Any Then

            ' A payment type id of 0 is turned into Nothing before saving, so "no payment type" is
            ' stored as null and not as 0.
            If adjustmentType.PaymentTypeID = 0 Then adjustmentType.PaymentTypeID = Nothing

            ' ReceiptAdjustmentTypeID 0 means insert, otherwise update; the payment type id is
            ' changed before either call.
            If adjustmentType.ReceiptAdjustmentTypeID = 0 Then

                '' CREATING NEW
                _receiptDal.AddReceiptAdjustmentType(adjustmentType)

            Else

                '' UPDATING EXISTING
                _receiptDal.UpdateReceiptAdjustmentType(adjustmentType)

            End If

        End If

        Return validationItems

    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Sub UpdateFeeItemActiveStatus(feeItemId As Integer, isActive As Boolean)
        ' Changes only the active flag of one fee item, with no validation.
        _receiptDal.UpdateFeeItemActiveStatus(feeItemId, isActive)
    End Sub

    Public Function ValidateFeeItem(feeItem As FeeItem) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        ' The name check runs before the blank check, so a blank name may return both a duplicate
        ' error and a required error.
        Dim isUsed As Boolean = _receiptDal.IsFeeItemNameUsedWithinFeeStructure(feeItem.Name, feeItem.FeeStructureId, feeItem.FeeItemId)
        If isUsed Then
            validationItems.Add(New ValidationItem("Fee Item name already exists. Please enter another name.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(feeItem.Name) Then
            validationItems.Add(New ValidationItem("Name is required. Please enter a name for this fee.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(feeItem.Formula) Then
            validationItems.Add(New ValidationItem("Formula is required. Please enter a formula for this fee.", ErrorSeverity.Error))
        End If

        ' The other checks test strings for blank; the account is checked only for Nothing, so any
        ' set value passes here.
        If feeItem.AccountId Is Nothing Then
            validationItems.Add(New ValidationItem("Account is required. Please select an account for this fee.", ErrorSeverity.Error))
        End If

        Return validationItems

    End Function

    Public Sub VoidAdjustmentAndRelatedTransactions(voidAdjustmentArgs As VoidAdjustmentArgs)

        ' Order matters: the receipt is voided, then the action is logged, then each listed
        ' transaction is voided; an empty TransactionIds list voids only the receipt.
        Dim e As New EventLogArgs

        '' VOIDING THE RECEIPT
        _receiptDal.VoidReceipt(voidAdjustmentArgs.ReceiptId, voidAdjustmentArgs.VoidReason)

        '' BUILD AND ADD EVENT LOG ENTRY
        e.Details = "Adjustment was voided by user."
        e.EntryDateTime = Now
        ' The event is logged against the receipt id from the arguments, with the user and
        ' workstation taken from them too.
        e.ItemId = voidAdjustmentArgs.ReceiptId
        e.ItemType = EventItemTypes.Receipt
        e.Title = "Adjustment Voided"
        e.UserId = voidAdjustmentArgs.UserId
        e.Workstation = voidAdjustmentArgs.Workstation

        ' The log entry is written before any transaction is voided, so a failure in the loop
        ' below leaves a logged, voided receipt with some transactions still active.
        _utilitiesDal.AddEventLog(e)

        '' VOIDING THE RELATED TRANSACTION(S)
        For Each transactionId In voidAdjustmentArgs.TransactionIds
            ' Only the ids the caller supplies are voided; the related transactions are not looked
            ' up here.
            _receiptDal.VoidTransaction(transactionId)
        Next

    End Sub

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetReturnMethods(sourceId As Integer) As List(Of ReturnMethodEntity)
        ' Returns the return methods available for one source.
        Return _receiptDal.GetReturnMethods(sourceId)
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetSources() As List(Of SourceEntity)
        ' Returns all sources with no filter applied here.
        Return _receiptDal.GetSources()
    End Function

    <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.NotImplemented)>
    Public Function GetReturnMethodPrintReturn(sourceName As String, returnMethodName As String) As Boolean
        ' Looks up the print-return setting by source and return method names, not by ids.
        Return _receiptDal.GetReturnMethodPrintReturn(sourceName, returnMethodName)
    End Function

#Region "Private Methods"

    Private Function _ValidateAdjustmentType(adjustmentType As ReceiptAdjustmentType) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        ' The adjustment type's own id is excluded, so an existing type keeps its name when saved
        ' again.
        Dim isUsed As Boolean = _receiptDal.IsReceiptAdjustmentTypeNameUsed(adjustmentType.Name, adjustmentType.ReceiptAdjustmentTypeID)
        If isUsed Then
            validationItems.Add(New ValidationItem("Adjustment Type name already exists. Please enter another name.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(adjustmentType.Name) Then
            validationItems.Add(New ValidationItem("Name is required. Please enter a name.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(adjustmentType.Description) Then
            ' This is the only Warning in the helpers, yet SaveReceiptAdjustmentType treats any
            ' item as blocking.
            validationItems.Add(New ValidationItem("Description is blank.", ErrorSeverity.Warning))
        End If

        ' A RevenueAccountID of 0 counts as "not selected", the same value the selection lists use
        ' for their placeholder rows.
        If adjustmentType.RevenueAccountID = 0 Then
            validationItems.Add(New ValidationItem("Revenue Account is required. Please select a revenue account.", ErrorSeverity.Error))
        End If

        ' AffectsCash and IsNegative are nullable, and only Nothing fails; False is a valid choice
        ' for both.
        If adjustmentType.AffectsCash Is Nothing Then
            validationItems.Add(New ValidationItem("Affects Cash is required. Please indicate if this adjustment affects cash.", ErrorSeverity.Error))
        End If

        If adjustmentType.IsNegative Is Nothing Then
            validationItems.Add(New ValidationItem("Positive or Negative is required. Please indicate if this adjustment is positive or negative.", ErrorSeverity.Error))
        End If

        Return validationItems

    End Function

    Private Function _ValidateCashDrawer(cashDrawer As CashDrawer) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        '' VALIDATE NAME IS PRESENT
        '' VALIDATE NAME IS NOT USED BY ANOTHER CASH DRAWER

        Dim isUsed As Boolean = _receiptDal.IsCashDrawerNameUsed(cashDrawer.Name, cashDrawer.CashDrawerId)
        ' The duplicate check uses the drawer's id, so a new drawer with id 0 is compared against
        ' all others.
        If isUsed Then
            validationItems.Add(New ValidationItem("Cash Drawer name already exists. Please enter another name.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(cashDrawer.Name) Then
            validationItems.Add(New ValidationItem("Name is required. Please enter a name.", ErrorSeverity.Error))
        End If

        '' VALIDATE THAT A USER IS NOT ASSOCIATED WITH THIS CASH DRAWER IF ITS STATUS GOING TO NOT ACTIVE

        Dim isAssociated As Boolean = _receiptDal.DoesCashDrawerHaveUsersAssociated(cashDrawer.CashDrawerId)
        If Not cashDrawer.IsActive AndAlso isAssociated Then
            validationItems.Add(New ValidationItem("This cash drawer is associated with one or more users and cannot be made inactive.", ErrorSeverity.Error))
        End If

        Return validationItems

    End Function

    Private Function _ValidateFeeInput(feeInput As FeeInput) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        ' Both name and code lookups run before any message is added, and each leaves out this
        ' input's own id.
        Dim isNameUsed As Boolean = _receiptDal.IsFeeInputNameUsed(feeInput.Name, feeInput.FeeInputId)
        Dim isCodeUsed As Boolean = _receiptDal.IsFeeInputCodeUsed(feeInput.Code, feeInput.FeeInputId)
        If isNameUsed Then
            validationItems.Add(New ValidationItem("Fee Input name already exists. Please enter another name.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(feeInput.Name) Then
            validationItems.Add(New ValidationItem("Name is required. Please enter a name.", ErrorSeverity.Error))
        End If

        If isCodeUsed Then
            validationItems.Add(New ValidationItem("Fee Input code already in use by another input. Please enter another code.", ErrorSeverity.Error))
        End If

        If String.IsNullOrWhiteSpace(feeInput.Code) Then
            validationItems.Add(New ValidationItem("Code is required. Please enter a code.", ErrorSeverity.Error))
        End If

        ' Type is checked only for blank; the value is not compared with the codes
        ' ConvertFeeInputCodeToName knows.
        If String.IsNullOrWhiteSpace(feeInput.Type) Then
            validationItems.Add(New ValidationItem("Type is required. Please select a type.", ErrorSeverity.Error))
        End If

        ' SortOrder is nullable, and only Nothing fails; a value of 0 passes.
        If feeInput.SortOrder Is Nothing Then
            validationItems.Add(New ValidationItem("Sort Order is required. Please enter a sort order.", ErrorSeverity.Error))
        End If

        Return validationItems

    End Function

    Private Function _ValidateFeeStructure(feeStructure As FeeStructure) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        '' VALIDATE NAME IS UNIQUE
        Dim isNameUsed As Boolean = _receiptDal.IsFeeStructureNameUsed(feeStructure.Name, feeStructure.FeeStructureId)
        If isNameUsed Then
            validationItems.Add(New ValidationItem("Fee Structure name already exists. Please enter another name.", ErrorSeverity.Error))
        End If

        '' VALIDATE NAME IS NOT BLANK
        If String.IsNullOrWhiteSpace(feeStructure.Name) Then
            validationItems.Add(New ValidationItem("Name is required. Please enter a name.", ErrorSeverity.Error))
        End If

        '' VALIDATE FEE STRUCTURE CONTAINS AT LEAST ONE FEE ITEM
        If feeStructure.FeeItems.Count = 0 Then
            validationItems.Add(New ValidationItem("Fee structures must contain at least one fee item. Please add at least one fee item.", ErrorSeverity.Error))
        End If

        '' VALIDATE FEE STRUCTURE IS ASSIGNED TO A DEPT. INSTRUMENT
        If feeStructure.DepartmentInstruments.Any() AndAlso feeStructure.IsActive = False Then
            validationItems.Add(New ValidationItem("This Fee Structure is associated with one or more department instruments and cannot be made inactive.", ErrorSeverity.Error))
        End If

        '' RETURN RESULTS
        Return validationItems

    End Function

    Private Function _ValidatePaymentType(paymentType As PaymentType) As List(Of ValidationItem)

        Dim validationItems As New List(Of ValidationItem)

        '' VALIDATE NAME IS UNIQUE
        Dim nameIsUsed As Boolean = _receiptDal.IsPaymentTypeNameUsed(paymentType.Name, paymentType.PaymentTypeID)
        If nameIsUsed Then
            validationItems.Add(New ValidationItem("Payment Type name already exists. Please enter another name.", ErrorSeverity.Error))
        End If

        '' VALIDATE NAME IS NOT BLANK
        If String.IsNullOrWhiteSpace(paymentType.Name) Then
            validationItems.Add(New ValidationItem("Name is required. Please enter a name.", ErrorSeverity.Error))
        End If

        '' VALIDATE ONLY ONE NON-CHARGE DEFAULT PAYMENT TYPE DEFINED
        If paymentType.NonChargeDefault Then

            ' Only one payment type may be the non-charge default; this runs only when the type
            ' being saved sets the flag.
            Dim nonChargeDefaultExists As Boolean = _receiptDal.DoPaymentTypesHaveNonChargeDefaultSet(paymentType.PaymentTypeID)
            If nonChargeDefaultExists Then
                validationItems.Add(New ValidationItem("Another payment type is set as the non charge default.", ErrorSeverity.Error))
            End If

        End If

        '' VALIDATE THAT ONLY ONE PAYMENT TYPE IS SETUP AS A DEFAULT REFUND
        If paymentType.DefaultRefund Then

            ' When another type already holds the default refund, that error is the only one
            ' added; the refund-box check runs only when no other type holds it. For example,
            ' DefaultRefund True and IsRefundType False with no other default gives the "Refund
            ' box" message.
            Dim defaultRefundAlreadySet As Boolean = _receiptDal.DoPaymentTypesHaveDefaultRefundTypeSet(paymentType.PaymentTypeID)
            If defaultRefundAlreadySet Then
                validationItems.Add(New ValidationItem("Another payment type is set as the default refund.", ErrorSeverity.Error))
            ElseIf paymentType.IsRefundType = False Then
                validationItems.Add(New ValidationItem("Payment type is set as default refund but the Refund box is not checked.", ErrorSeverity.Error))
            End If

        End If

        '' RETURN RESULTS
        Return validationItems

    End Function

#End Region

End Class
End Namespace
