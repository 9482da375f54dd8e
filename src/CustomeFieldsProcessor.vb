' Wraps the custom-field data access layer with a validation layer for custom fields and field
' groups. Each processor holds two lazily created DAL objects, and both are built from the same
' optional connection string. Read and delete calls pass straight through to the custom-fields
' DAL. Validation methods do not stop at the first error; they collect every failed rule as a
' ValidationItem and return the list, which is empty when the input passes.
Imports DocuProDataAccess.DAL
Imports DocuProCommon.POCO
Imports DocuProCommon.Core
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO.Lookups

Namespace Processors
    Public Class CustomeFieldsProcessor
        ''' <summary>
        ''' Created on first use of Value; Lazy's default mode also makes sure only one instance is
        ''' built if threads race.
        ''' </summary>
        Private _customFieldsDal As Lazy(Of CustomFieldsDal)
        Private _instrumentDal As Lazy(Of InstrumentDal)

        ''' <summary>
        ''' Stays Nothing when the parameterless constructor is used, so both DALs are then built
        ''' with their own parameterless constructors.
        ''' </summary>
        Private ReadOnly _connectionString As String

        Public Sub New()
            _InitializeDals()
        End Sub

        Public Sub New(connectionString As String)
            _connectionString = connectionString

            _InitializeDals()

        End Sub

        ''' <summary>
        ''' Both constructors must call this; without it, any use of the DAL fields would throw a
        ''' NullReferenceException.
        ''' </summary>
        Private Sub _InitializeDals()
            _customFieldsDal = New Lazy(Of CustomFieldsDal)(Function() _LoadCustomFieldsDal())
            _instrumentDal = New Lazy(Of InstrumentDal)(Function() _LoadInstrumentDal())
        End Sub

        Private Function _LoadCustomFieldsDal() As CustomFieldsDal

            ' A null, empty or whitespace-only connection string selects the DAL's default
            ' constructor rather than passing the string on.
            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New CustomFieldsDal()

            Else
                Return New CustomFieldsDal(_connectionString)

            End If
        End Function

        Private Function _LoadInstrumentDal() As InstrumentDal

            If String.IsNullOrWhiteSpace(_connectionString) Then
                Return New InstrumentDal()

            Else
                Return New InstrumentDal(_connectionString)

            End If
        End Function


        ''' <summary>
        ''' Only FieldGroupId is read from the group, and a Nothing argument throws before the DAL
        ''' is reached.
        ''' </summary>
        Public Sub DeleteCustomFieldGroup(fieldGroup As CustomFieldGroup)
            _customFieldsDal.Value.DeleteCustomFieldGroup(fieldGroup.FieldGroupId)
        End Sub

        Public Function GetCustomFieldsGroupList() As List(Of CustomFieldGroup)

            Return _customFieldsDal.Value.GetCustomFieldsGroupList


        End Function

        ''' <summary>
        ''' Value holds the enum member name, for example "Text", which ValidateCustomField later
        ''' compares against. DisplayText comes from GetEnumDescription. The result has six items,
        ''' or seven with the blank first item.
        ''' </summary>
        Public Function GetFieldDataTypes(includeBlankFirstItem As Boolean) As List(Of StringValueComboBoxItem)

            Dim returnVal As New List(Of StringValueComboBoxItem)

            If includeBlankFirstItem Then

                returnVal.Add(New StringValueComboBoxItem With {.Value = String.Empty, .DisplayText = String.Empty})

            End If

            returnVal.Add(New StringValueComboBoxItem With {.Value = DataTypes.Text.ToString(), .DisplayText = DataTypes.Text.GetEnumDescription()})
            returnVal.Add(New StringValueComboBoxItem With {.Value = DataTypes.DocumentList.ToString(), .DisplayText = DataTypes.DocumentList.GetEnumDescription()})
            returnVal.Add(New StringValueComboBoxItem With {.Value = DataTypes.List.ToString(), .DisplayText = DataTypes.List.GetEnumDescription()})
            returnVal.Add(New StringValueComboBoxItem With {.Value = DataTypes.MultiList.ToString(), .DisplayText = DataTypes.MultiList.GetEnumDescription()})
            returnVal.Add(New StringValueComboBoxItem With {.Value = DataTypes.DateTime.ToString(), .DisplayText = DataTypes.DateTime.GetEnumDescription()})
            returnVal.Add(New StringValueComboBoxItem With {.Value = DataTypes.DateRange.ToString(), .DisplayText = DataTypes.DateRange.GetEnumDescription()})

            Return returnVal
        End Function

        ''' <summary>
        ''' Neither list may be Nothing, because For Each over them would throw.
        ''' </summary>
        Public Function ValidateCustomField(customField As CustomField, otherFieldsList As List(Of String), otherSortList As List(Of Integer)) As List(Of ValidationItem)

            Dim returnVal As New List(Of ValidationItem)

            If String.IsNullOrWhiteSpace(customField.FieldName) Then
                returnVal.Add(New ValidationItem("Please enter a name for the field.", ErrorSeverity.Error, 0))
            End If

            If Not customField.SortOrder.HasValue Then
                returnVal.Add(New ValidationItem("Please enter an integer value for sort order.", ErrorSeverity.Error, 0))

            ElseIf customField.SortOrder.Value <= 0 Then
                returnVal.Add(New ValidationItem("Please enter a value for Sort Order greater than zero.", ErrorSeverity.Error, 0))
            End If

            ' Each matching name adds its own item, so two matching entries give two
            ' duplicate-name errors. A Nothing FieldName never matches, because String.Equals
            ' returns False for a null argument.
            For Each name In otherFieldsList
                If name.Equals(customField.FieldName, StringComparison.OrdinalIgnoreCase) Then
                    returnVal.Add(New ValidationItem("Duplicate field name. Please rename this field.", ErrorSeverity.Error, 0))
                End If
            Next

            ' The check is skipped when SortOrder has no value. For example, SortOrder 3 against
            ' the list {1, 3} adds one error.
            For Each sort In otherSortList

                If customField.SortOrder.HasValue AndAlso (sort = customField.SortOrder.Value) Then
                    returnVal.Add(New ValidationItem("Duplicate sort order value. Please enter a new value.", ErrorSeverity.Error, 0))
                End If

            Next


            If String.IsNullOrWhiteSpace(customField.FieldType) Then
                returnVal.Add(New ValidationItem("Please choose a field type from the list.", ErrorSeverity.Error, 0))
            End If

            ' FieldType is compared to the enum names that GetFieldDataTypes puts in Value. A Text
            ' field with no MaxLength, or one outside 1 to 255, fails here.
            If String.Equals(customField.FieldType, "Text", StringComparison.OrdinalIgnoreCase) AndAlso (Not customField.MaxLength.HasValue OrElse customField.MaxLength.Value < 1 OrElse customField.MaxLength.Value > 255) Then
                returnVal.Add(New ValidationItem("Please enter a value for MaxLength between 1 and 255.", ErrorSeverity.Error, 0))
            End If

            ' The list check applies only to "List"; other types, including MultiList, are not
            ' checked for ListValues here.
            If String.Equals(customField.FieldType, "List", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(customField.ListValues) Then
                returnVal.Add(New ValidationItem("Please enter your list values separated by semicolons.", ErrorSeverity.Error, 0))
            End If

            Return returnVal
        End Function

        ''' <summary>
        ''' Both DAL lookups run before the blank-name checks, so the database is queried even when
        ''' the names are empty. Errors come out in a fixed order: duplicate group, blank group,
        ''' blank tab, duplicate tab, then field count.
        ''' </summary>
        Private Function _ValidateCustomFieldGroup(fieldGroup As CustomFieldGroup) As List(Of ValidationItem)

            Dim returnVal As New List(Of ValidationItem)
            Dim isDuplicateGroup = _customFieldsDal.Value.IsGroupNameUsed(fieldGroup.GroupName, fieldGroup.FieldGroupId)
            Dim isDuplicateTab = _customFieldsDal.Value.IsTabNameUsed(fieldGroup.TabName, fieldGroup.FieldGroupId)

            If isDuplicateGroup Then
                returnVal.Add(New ValidationItem("Field Group name already exists. Please enter another name.", ErrorSeverity.Error, 0))
            End If

            If String.IsNullOrWhiteSpace(fieldGroup.GroupName) Then
                returnVal.Add(New ValidationItem("Please enter a field group name.", ErrorSeverity.Error, 0))
            End If

            If String.IsNullOrWhiteSpace(fieldGroup.TabName) Then
                returnVal.Add(New ValidationItem("Please enter a tab label caption.", ErrorSeverity.Error, 0))
            End If

            If isDuplicateTab Then
                returnVal.Add(New ValidationItem("Tab name already exists. Please enter a different label caption.", ErrorSeverity.Error, 0))
            End If

            ' Only exactly zero is rejected; a negative FieldCount passes this check.
            If fieldGroup.FieldCount = 0 Then
                returnVal.Add(New ValidationItem("Field groups must contain at least one custom field.", ErrorSeverity.Error, 0))

            End If

            Return returnVal
        End Function

    End Class

End Namespace
