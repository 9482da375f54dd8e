Imports DocuProCommon.POCO
Imports DocuProDataAccess.Entities

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Custom field groups and their fields. A group's link to instruments is stored on the
    ''' instrument row, not on the group.
    ''' </summary>
    Public Class CustomFieldsDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' The groups by name, each with its fields (by sort order) and the instruments associated with it.
        ''' </summary>
        Public Function GetCustomFieldsGroupList() As List(Of CustomFieldGroup)
            Using context = CreateContext()
                ' Groups, fields and instruments are loaded in three queries and matched in
                ' memory. The cost therefore stays at three round trips however many groups exist.
                Dim groups = context.Set(Of CustomFieldGroup)().AsNoTracking().OrderBy(Function(g) g.GroupName).ToList()
                Dim fields = context.Set(Of CustomField)().AsNoTracking().OrderBy(Function(f) f.SortOrder).ToList()
                Dim instruments = context.Instruments.Where(Function(i) i.FieldGroupId.HasValue).
                    Select(Function(i) New AssociatedInstrument With {.InstrumentId = i.InstrumentId, .InstrumentName = i.Name, .BookTypeId = i.BookTypeId, .FieldGroupId = i.FieldGroupId}).ToList()
                For Each group In groups
                    ' Where keeps the list's SortOrder. A field whose group id matches no group is
                    ' left out of the result.
                    group.Fields = fields.Where(Function(f) f.FieldGroupId = group.FieldGroupId).ToList()
                    ' Only instruments with a group were loaded, so a group with no instruments
                    ' gets an empty list.
                    group.AssociatedInstruments = instruments.Where(Function(i) i.FieldGroupId = group.FieldGroupId).ToList()
                Next
                Return groups
            End Using
        End Function

        ''' <summary>
        ''' Inserts the group (not its fields); its new id is written back.
        ''' </summary>
        Public Sub AddCustomFieldGroup(fieldGroup As CustomFieldGroup)
            SaveEntity(fieldGroup, EntityState.Added)
        End Sub

        Public Sub UpdateCustomFieldGroup(fieldGroup As CustomFieldGroup)
            ' Modified state overwrites every column of the group row with the object's values.
            SaveEntity(fieldGroup, EntityState.Modified)
        End Sub

        ''' <summary>
        ''' Deletes the group and its fields, and takes it off its instruments.
        ''' </summary>
        Public Sub DeleteCustomFieldGroup(fieldGroupId As Integer)
            Using context = CreateContext()
                ' Enumerating the query loads tracked instruments, and clearing their group id
                ' unlinks them. The one SaveChanges below then commits the unlinking and both
                ' deletions together.
                For Each instrument In context.Instruments.Where(Function(i) i.FieldGroupId = fieldGroupId)
                    instrument.FieldGroupId = Nothing
                Next
                context.Set(Of CustomField)().RemoveRange(context.Set(Of CustomField)().Where(Function(f) f.FieldGroupId = fieldGroupId))
                context.Set(Of CustomFieldGroup)().RemoveRange(context.Set(Of CustomFieldGroup)().Where(Function(g) g.FieldGroupId = fieldGroupId))
                context.SaveChanges()
            End Using
        End Sub

        Public Function GetCustomFieldIDsAssciatedToCustomFieldGroup(fieldGroupId As Integer) As List(Of Integer)
            Using context = CreateContext()
                Return context.Set(Of CustomField)().Where(Function(f) f.FieldGroupId = fieldGroupId).Select(Function(f) f.CustomFieldId).ToList()
            End Using
        End Function

        Public Sub AddCustomField(field As CustomField)
            ' SaveEntity writes the generated key into the field.
            SaveEntity(field, EntityState.Added)
        End Sub

        Public Sub UpdateCustomField(field As CustomField)
            SaveEntity(field, EntityState.Modified)
        End Sub

        Public Sub DeleteCustomField(customFieldId As Integer)
            ' Nothing here checks IsFieldUsedOnDocument, so the caller must run that check before
            ' deleting.
            DeleteRows(Of CustomField)(Function(f) f.CustomFieldId = customFieldId)
        End Sub

        Public Function IsFieldUsedOnDocument(customFieldId As Integer) As Boolean
            ' True when any document value references the field.
            Return AnyRow(Of DocumentCustomFieldValueEntity)(Function(v) v.CustomFieldId = customFieldId)
        End Function

        Public Function IsGroupNameUsed(groupName As String, fieldGroupIdToExclude As Integer) As Boolean
            ' Passing the group's own id lets a rename keep its current name. A new group can pass
            ' any id that no row has.
            Return AnyRow(Of CustomFieldGroup)(Function(g) g.GroupName = groupName AndAlso g.FieldGroupId <> fieldGroupIdToExclude)
        End Function

        Public Function IsTabNameUsed(tabName As String, fieldGroupIdToExclude As Integer) As Boolean
            Return AnyRow(Of CustomFieldGroup)(Function(g) g.TabName = tabName AndAlso g.FieldGroupId <> fieldGroupIdToExclude)
        End Function

        ''' <summary>
        ''' The custom field values of the documents with the fields' names, by document and the fields' order.
        ''' </summary>
        Public Function GetCustomFieldInformationByDocumentId(documentIds As List(Of Integer)) As List(Of CustomFieldResult)
            Using context = CreateContext()
                ' The inner join drops values whose field row no longer exists. SortOrder is
                ' followed by the field id to break ties, and an empty id list returns no rows.
                Return (From v In context.Set(Of DocumentCustomFieldValueEntity)()
                        Join f In context.Set(Of CustomField)() On v.CustomFieldId Equals f.CustomFieldId
                        Where documentIds.Contains(v.DocumentId)
                        Order By v.DocumentId, f.SortOrder, f.CustomFieldId
                        Select New CustomFieldResult With {.DocumentId = v.DocumentId, .FieldName = f.FieldName, .FieldValue = v.FieldValue}).ToList()
            End Using
        End Function
    End Class
End Namespace
