' Manages custom field groups and their fields: it validates them, saves a group together with its
' instrument links and child fields, and supplies the data-type choices for a picker. Two
' data-access objects are built lazily from one connection string, which is fixed at construction.
' Validation methods return lists of ValidationItem instead of throwing, and an empty list means
' success. A save writes the group row first, then reconciles instrument links, then deletes, adds
' and updates fields in that order.
Imports DocuProDataAccess.DAL
Imports DocuProCommon.Core.Attributes
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports DocuProCommon.Core

Namespace Processors
    Public Class CustomFieldsProcessor

#Region "Variables, Properties, Constructor(s)"

        ''' <summary>
        ''' Created on the first access to .Value, so constructing the processor opens no data
        ''' access; the instrument DAL below works the same way.
        ''' </summary>
        Private _customFieldsDal As Lazy(Of CustomFieldsDal)
        ''' <summary>
        ''' Nothing when the parameterless constructor is used, which makes both loaders fall back
        ''' to the DALs' own parameterless constructors.
        ''' </summary>
        Private ReadOnly _connectionString As String

        Private _instrumentDal As Lazy(Of InstrumentDal)

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Public Sub New()
            Me._InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Public Sub New(connectionString As String)
            ' Assigned before the Lazy wrappers are built, so the loaders see this value when they
            ' first run.
            Me._connectionString = connectionString
            Me._InitializeDals()
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Private Sub _InitializeDals()
            ' The lambdas read _connectionString only when .Value is first requested, not when the
            ' wrappers are created here.
            Me._customFieldsDal = New Lazy(Of CustomFieldsDal)(Function() Me._LoadCustomFieldsDal())
            Me._instrumentDal = New Lazy(Of InstrumentDal)(Function() Me._LoadInstrumentDal())
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Private Function _LoadCustomFieldsDal() As CustomFieldsDal
            ' A blank or whitespace-only string counts the same as no string, so "  " also selects
            ' the parameterless DAL.
            If (String.IsNullOrWhiteSpace(Me._connectionString)) Then
                Return New CustomFieldsDal()
            End If

            Return New CustomFieldsDal(Me._connectionString)
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.Constructor)>
        Private Function _LoadInstrumentDal() As InstrumentDal
            If (String.IsNullOrWhiteSpace(Me._connectionString)) Then
                Return New InstrumentDal()
            End If

            Return New InstrumentDal(Me._connectionString)
        End Function

#End Region

        ''' <summary>
        ''' Returns an empty list when the field is not used on any document, which means it may be
        ''' deleted; otherwise it returns one error item.
        ''' </summary>
        Public Function CanDeleteCustomField(customFieldId As Integer) As List(Of ValidationItem)
            Dim errorList As New List(Of ValidationItem)

            Dim associatedToDocument = Me._customFieldsDal.Value.IsFieldUsedOnDocument(customFieldId)
            If associatedToDocument Then
                errorList.Add(New ValidationItem("This field cannot be deleted because it is used on a document.", ErrorSeverity.Error, 0))
            End If

            Return errorList
        End Function

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
        Public Sub DeleteCustomFieldGroup(ByVal fieldGroup As CustomFieldGroup)
            Me._customFieldsDal.Value.DeleteCustomFieldGroup(fieldGroup.FieldGroupId)
        End Sub

        <ExcludeFromCodeCoverage(ExcludeFromCodeCoverageReasons.DataAccess)>
        Public Function GetCustomFieldsGroupList() As List(Of CustomFieldGroup)
            Return Me._customFieldsDal.Value.GetCustomFieldsGroupList()
        End Function

        ''' <summary>
        ''' Each Value is the enum member's name and each DisplayText is its description, so a Value
        ''' of "Text" or "List" matches the literal checks in ValidateCustomField.
        ''' </summary>
        Public Function GetFieldDataTypes(includeBlankFirstItem As Boolean) As List(Of StringValueComboBoxItem)
            Dim resList As New List(Of StringValueComboBoxItem)

            If includeBlankFirstItem Then
                ' The optional blank entry gives a picker an unselected state; its Value is
                ' String.Empty, which ValidateCustomField rejects as a missing type.
                resList.Add(New StringValueComboBoxItem() With {.Value = String.Empty, .DisplayText = String.Empty})
            End If

            resList.Add(New StringValueComboBoxItem() With {.Value = DataTypes.Text.ToString(), .DisplayText = EnumHelpers.GetEnumDescription(DataTypes.Text)})
            resList.Add(New StringValueComboBoxItem() With {.Value = DataTypes.Number.ToString(), .DisplayText = EnumHelpers.GetEnumDescription(DataTypes.Number)})
            resList.Add(New StringValueComboBoxItem() With {.Value = DataTypes.Currency.ToString(), .DisplayText = EnumHelpers.GetEnumDescription(DataTypes.Currency)})
            resList.Add(New StringValueComboBoxItem() With {.Value = DataTypes.Date.ToString(), .DisplayText = EnumHelpers.GetEnumDescription(DataTypes.Date)})
            resList.Add(New StringValueComboBoxItem() With {.Value = DataTypes.BooleanCheckBox.ToString(), .DisplayText = EnumHelpers.GetEnumDescription(DataTypes.BooleanCheckBox)})
            resList.Add(New StringValueComboBoxItem() With {.Value = DataTypes.List.ToString(), .DisplayText = EnumHelpers.GetEnumDescription(DataTypes.List)})

            Return resList
        End Function

        ''' <summary>
        ''' Returns the validation errors; when the list is empty the group has been saved. With
        ''' doValidation False the list stays empty, so the save always runs.
        ''' </summary>
        Public Function SaveCustomFieldGroup(fieldGroup As CustomFieldGroup, doValidation As Boolean) As List(Of ValidationItem)
            Dim resList = New List(Of ValidationItem)
            If doValidation Then
                resList = Me._ValidateCustomFieldGroup(fieldGroup)
            End If

            If Not (resList.Any()) Then
                ' A FieldGroupId of 0 marks a group that does not yet exist in the database; any
                ' other value updates the existing row.
                If fieldGroup.FieldGroupId = 0 Then
                    Me._customFieldsDal.Value.AddCustomFieldGroup(fieldGroup)
                Else
                    Me._customFieldsDal.Value.UpdateCustomFieldGroup(fieldGroup)
                End If

                'Field Group–Instrument join table
                Dim formerlyAssociatedInstrumentIDs As New List(Of Integer)
                ' The instrument IDs currently on the group object are the wanted state; the IDs
                ' already stored are the former state.
                Dim newlyAssociatedInstrumentIDs = fieldGroup.AssociatedInstruments.Select(Function(item) item.InstrumentId).ToList()

                If fieldGroup.FieldGroupId = 0 Then
                    formerlyAssociatedInstrumentIDs = New List(Of Integer)
                Else
                    ' Only an existing group can have stored links, so a new group starts with an
                    ' empty former list and every wanted instrument is inserted.
                    formerlyAssociatedInstrumentIDs = Me._instrumentDal.Value.GetInstrumentIDsAssciatedToCustomFieldGroup(fieldGroup.FieldGroupId)
                End If

                ' Set differences between stored and wanted IDs. For example, stored {1,2,3} and
                ' wanted {2,4} give deletes {1,3} and inserts {4}; instrument 2 is not touched.
                Dim instrumentsToDelete As List(Of Integer) = formerlyAssociatedInstrumentIDs.Where(Function(id) Not newlyAssociatedInstrumentIDs.Contains(id)).ToList()
                Dim instrumentsToInsert As List(Of Integer) = newlyAssociatedInstrumentIDs.Where(Function(id) Not formerlyAssociatedInstrumentIDs.Contains(id)).ToList()

                For Each instrumentId As Integer In instrumentsToDelete
                    ' An unlinked instrument has its group reference cleared rather than being
                    ' deleted.
                    Me._instrumentDal.Value.ClearFieldGroupId(instrumentId)
                Next

                For Each instrumentId As Integer In instrumentsToInsert
                    ' Each newly linked instrument is pointed at this group's ID.
                    Me._instrumentDal.Value.UpdateFieldGroupId(instrumentId, fieldGroup.FieldGroupId)
                Next

                'Subsequent instrument–field associations are stored in the custom
                'field records proper via their foreign key to the instruments table

                Dim newlyAssociatedFieldIds = fieldGroup.Fields.Select(Function(item) item.CustomFieldId).ToList()
                ' The field IDs stored for the group are the baseline that the group's Fields
                ' collection is compared against.
                Dim existingFieldIds = Me._customFieldsDal.Value.GetCustomFieldIDsAssciatedToCustomFieldGroup(fieldGroup.FieldGroupId)
                ' For example, stored {10,11} and incoming fields with IDs {11,0} give a delete of
                ' 10, an insert of the ID 0 field and an update of 11.
                Dim fieldsToDelete = existingFieldIds.Where(Function(id) Not newlyAssociatedFieldIds.Contains(id)).ToList()
                ' Only incoming fields whose IDs are already stored for this group are updated; a
                ' nonzero ID not stored for the group is neither added nor updated.
                Dim fieldsToUpdate = fieldGroup.Fields.Where(Function(item) existingFieldIds.Contains(item.CustomFieldId)).ToList()

                For Each fieldId As Integer In fieldsToDelete
                    Me._customFieldsDal.Value.DeleteCustomField(fieldId)
                Next

                'Add the fields that are new.
                For Each newItem As CustomField In fieldGroup.Fields.Where(Function(item) item.CustomFieldId = 0).ToList()
                    ' Each new field is stamped with the group ID before insert so that its
                    ' foreign key points at this group.
                    newItem.FieldGroupId = fieldGroup.FieldGroupId
                    Me._customFieldsDal.Value.AddCustomField(newItem)
                Next

                'Update remaining item fields
                For Each item As CustomField In fieldsToUpdate
                    ' Updates run after deletes and inserts, so they touch only rows that are
                    ' still stored for the group.
                    Me._customFieldsDal.Value.UpdateCustomField(item)
                Next

            End If

            Return resList
        End Function

        Public Function ValidateCustomField(customField As CustomField, otherFieldsList As List(Of String), otherSortList As List(Of Integer)) As List(Of ValidationItem)
            Dim resList As New List(Of ValidationItem)

            'Field name cannot be blank
            If (String.IsNullOrWhiteSpace(customField.FieldName)) Then
                ' Every rule below still runs after a failure, so one call can return several
                ' messages at once.
                resList.Add(New ValidationItem("Please enter a name for the field.", ErrorSeverity.Error, 0))
            End If

            'Sort Order must be an Integer greater than zero.
            If Not (customField.SortOrder.HasValue) Then
                ' SortOrder is nullable; a missing value and a value of 0 or less give different
                ' messages.
                resList.Add(New ValidationItem("Please enter an integer value for sort order.", ErrorSeverity.Error, 0))
            ElseIf (customField.SortOrder.Value <= 0) Then
                resList.Add(New ValidationItem("Please enter a value for Sort Order greater than zero.", ErrorSeverity.Error, 0))
            End If

            'Field Name cannot be the same as another other field name
            For Each fieldItem As String In otherFieldsList
                ' The match ignores case, so "Amount" and "AMOUNT" clash; each matching entry in
                ' the list adds its own duplicate message.
                If (fieldItem.Equals(customField.FieldName, StringComparison.OrdinalIgnoreCase)) Then
                    resList.Add(New ValidationItem("Duplicate field name. Please rename this field.", ErrorSeverity.Error, 0))
                End If
            Next

            'Sort order cannot be the same as another other sort order in the group
            For Each sortValue As Integer In otherSortList
                ' With no sort order this loop adds nothing, because the missing value has already
                ' been reported above.
                If (customField.SortOrder.HasValue) Then
                    If (sortValue = customField.SortOrder.Value) Then
                        resList.Add(New ValidationItem("Duplicate sort order value. Please enter a new value.", ErrorSeverity.Error, 0))
                    End If
                End If
            Next

            'If data type is text, max length must be an Integer between 1 and 255
            'If data type is list, list values cannot be blank
            If (String.IsNullOrWhiteSpace(customField.FieldType)) Then
                ' An empty type, such as the blank item from GetFieldDataTypes, stops the
                ' type-specific checks below.
                resList.Add(New ValidationItem("Please choose a field type from the list.", ErrorSeverity.Error, 0))
            Else
                If (customField.FieldType.Equals("Text", StringComparison.OrdinalIgnoreCase)) Then
                    ' Text needs a MaxLength from 1 to 255 inclusive: 255 passes, while 0, 256 or
                    ' no value fail.
                    If Not (customField.MaxLength.HasValue AndAlso customField.MaxLength.Value >= 1 AndAlso customField.MaxLength.Value <= 255) Then
                        resList.Add(New ValidationItem("Please enter a value for MaxLength between 1 and 255.", ErrorSeverity.Error, 0))
                    End If
                ElseIf (customField.FieldType.Equals("List", StringComparison.OrdinalIgnoreCase)) Then
                    ' List fields need non-blank ListValues; the individual semicolon-separated
                    ' entries are not checked here. Other types have no extra rule.
                    If (String.IsNullOrWhiteSpace(customField.ListValues)) Then
                        resList.Add(New ValidationItem("Please enter your list values separated by semicolons.", ErrorSeverity.Error, 0))
                    End If
                End If
            End If

            Return resList
        End Function

#Region "Private Functions"

        ''' <summary>
        ''' Runs both name-uniqueness lookups before the blank checks, so the database is queried
        ''' even when a name is empty; the messages follow the order of the checks.
        ''' </summary>
        Private Function _ValidateCustomFieldGroup(fieldGroup As CustomFieldGroup) As List(Of ValidationItem)
            Dim resList As New List(Of ValidationItem)

            ' The group's own ID is passed so that the lookup can tell this group's current names
            ' apart from names used by other groups.
            Dim groupNameUsed = Me._customFieldsDal.Value.IsGroupNameUsed(fieldGroup.GroupName, fieldGroup.FieldGroupId)
            Dim tabNameUsed = Me._customFieldsDal.Value.IsTabNameUsed(fieldGroup.TabName, fieldGroup.FieldGroupId)

            If groupNameUsed Then
                resList.Add(New ValidationItem("Field Group name already exists. Please enter another name.", ErrorSeverity.Error, 0))
            End If

            If (String.IsNullOrWhiteSpace(fieldGroup.GroupName)) Then
                resList.Add(New ValidationItem("Please enter a field group name.", ErrorSeverity.Error, 0))
            End If

            If (String.IsNullOrWhiteSpace(fieldGroup.TabName)) Then
                resList.Add(New ValidationItem("Please enter a tab label caption.", ErrorSeverity.Error, 0))
            End If

            If tabNameUsed Then
                resList.Add(New ValidationItem("Tab name already exists. Please enter a different label caption.", ErrorSeverity.Error, 0))
            End If

            ' A group with FieldCount 0 is rejected, so a validated save always has at least one
            ' field.
            If (fieldGroup.FieldCount = 0) Then
                resList.Add(New ValidationItem("Field groups must contain at least one custom field.", ErrorSeverity.Error, 0))
            End If

            Return resList
        End Function

#End Region

    End Class
End Namespace
