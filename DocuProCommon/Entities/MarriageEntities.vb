Imports DocuProCommon.Enums

Namespace DocuProCommon.Entities
    ''' <summary>
    ''' A marriage licence; DocumentID is the licence's own document, RecordedDocID the recorded one.
    ''' </summary>
    Public Class MarriageLicenseEntity
        Public Property LicenseId As Integer
        Public Property LicenseNumber As String
        Public Property MasterControlNumber As String
        Public Property DocumentID As Integer?
        Public Property RecordedDocID As Integer?
    End Class

    Public Class MarriageGenderEntity
        Public Property GenderId As Integer
        Public Property Description As String
    End Class

    ''' <summary>
    ''' How an earlier marriage ended (death, divorce, ...).
    ''' </summary>
    Public Class MarriageEndReasonEntity
        Public Property EndReasonId As Integer
        Public Property Description As String
    End Class

    ''' <summary>
    ''' A race; ExportValue is the code written into the state's export, empty when it has none.
    ''' </summary>
    Public Class MarriageRaceEntity
        Public Property RaceId As Integer
        Public Property Description As String
        Public Property ExportValue As Integer?
        Public Property IsActive As Boolean
    End Class

    Public Class MarriageStateEntity
        Public Property StateId As Integer
        Public Property Abbreviation As String
        Public Property Name As String
    End Class

    Public Class MarriageFieldTypeEntity
        Public Property FieldTypeId As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' The setting of one licence field for one office and validation context.
    ''' </summary>
    Public Class MarriageStateFieldEntity
        Public Property MarriageStateFieldId As Integer
        Public Property MarriageState As MarriageStates
        Public Property ValidationContext As FieldValidationContexts
        Public Property FieldTypeId As Integer
        Public Property FieldName As String
        Public Property IsRequired As Boolean
    End Class
End Namespace
