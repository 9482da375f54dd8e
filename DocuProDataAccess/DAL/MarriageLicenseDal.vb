Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums

Namespace DocuProDataAccess.DAL
    ''' <summary>
    ''' Marriage licences and their reference data: genders, end reasons, races, offices, field types and
    ''' the per-office field settings.
    ''' </summary>
    Public Class MarriageLicenseDal
        Inherits DalBase

        Public Sub New()
        End Sub

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

        Public Function GetGenderEntities() As List(Of MarriageGenderEntity)
            Using context = CreateContext()
                Return context.Set(Of MarriageGenderEntity)().AsNoTracking().OrderBy(Function(g) g.GenderId).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The first end reason that matches every criterion set, Nothing when none does.
        ''' </summary>
        Public Function GetMarriageEndReasonEntity(criteria As MarriageEndReasonCriteria) As MarriageEndReasonEntity
            Using context = CreateContext()
                Dim reasons = context.Set(Of MarriageEndReasonEntity)().AsNoTracking()
                If criteria.EndReasonId.HasValue Then
                    Dim id = criteria.EndReasonId.Value
                    reasons = reasons.Where(Function(r) r.EndReasonId = id)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.Description) Then reasons = reasons.Where(Function(r) r.Description = criteria.Description)
                Return reasons.OrderBy(Function(r) r.EndReasonId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The field settings of the office for the validation context, by field name.
        ''' </summary>
        Public Function GetMarriageFieldsForState(state As MarriageStates, context As FieldValidationContexts) As List(Of MarriageStateFieldEntity)
            Using db = CreateContext()
                Return db.Set(Of MarriageStateFieldEntity)().AsNoTracking().
                    Where(Function(f) f.MarriageState = state AndAlso f.ValidationContext = context).
                    OrderBy(Function(f) f.FieldName).ToList()
            End Using
        End Function

        Public Function GetMarriageFieldTypes() As List(Of MarriageFieldTypeEntity)
            Using context = CreateContext()
                Return context.Set(Of MarriageFieldTypeEntity)().AsNoTracking().OrderBy(Function(t) t.Name).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The first race that matches every criterion set, Nothing when none does.
        ''' </summary>
        Public Function GetMarriageRaceEntity(criteria As MarriageRaceCriteria) As MarriageRaceEntity
            Using context = CreateContext()
                Dim races = context.Set(Of MarriageRaceEntity)().AsNoTracking()
                If criteria.RaceId.HasValue Then
                    Dim id = criteria.RaceId.Value
                    races = races.Where(Function(r) r.RaceId = id)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.Description) Then races = races.Where(Function(r) r.Description = criteria.Description)
                Return races.OrderBy(Function(r) r.RaceId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The first office that matches every criterion set, Nothing when none does.
        ''' </summary>
        Public Function GetMarriageStateEntity(criteria As StateCriteria) As MarriageStateEntity
            Using context = CreateContext()
                Dim states = context.Set(Of MarriageStateEntity)().AsNoTracking()
                If criteria.StateId.HasValue Then
                    Dim id = criteria.StateId.Value
                    states = states.Where(Function(s) s.StateId = id)
                End If
                If Not String.IsNullOrWhiteSpace(criteria.Abbreviation) Then states = states.Where(Function(s) s.Abbreviation = criteria.Abbreviation)
                If Not String.IsNullOrWhiteSpace(criteria.Name) Then states = states.Where(Function(s) s.Name = criteria.Name)
                Return states.OrderBy(Function(s) s.StateId).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' The active races (all with includeInactive), only those with an export value when asked, by description.
        ''' </summary>
        Public Function GetRaces(onlyRacesWithExportValue As Boolean, includeInactive As Boolean) As List(Of MarriageRaceEntity)
            Using context = CreateContext()
                Return context.Set(Of MarriageRaceEntity)().AsNoTracking().
                    Where(Function(r) (includeInactive OrElse r.IsActive) AndAlso (Not onlyRacesWithExportValue OrElse r.ExportValue.HasValue)).
                    OrderBy(Function(r) r.Description).ToList()
            End Using
        End Function

        ''' <summary>
        ''' The race's export value; empty when the race has none or does not exist.
        ''' </summary>
        Public Function GetRaceExportValue(raceId As Integer) As Integer?
            Using context = CreateContext()
                Return context.Set(Of MarriageRaceEntity)().Where(Function(r) r.RaceId = raceId).Select(Function(r) r.ExportValue).FirstOrDefault()
            End Using
        End Function

        Public Function GetLicenseEntity(licenseId As Integer) As MarriageLicenseEntity
            Using context = CreateContext()
                Return context.Set(Of MarriageLicenseEntity)().AsNoTracking().FirstOrDefault(Function(l) l.LicenseId = licenseId)
            End Using
        End Function

        ''' <summary>
        ''' True when a licence other than licenseIdToIgnore has the number.
        ''' </summary>
        Public Function IsLicenseNumberUsed(licenseNumber As String, licenseIdToIgnore As Integer) As Boolean
            Return AnyRow(Of MarriageLicenseEntity)(Function(l) l.LicenseNumber = licenseNumber AndAlso l.LicenseId <> licenseIdToIgnore)
        End Function

        Public Function IsMasterControlNumberUsed(masterControlNumber As String) As Boolean
            Return AnyRow(Of MarriageLicenseEntity)(Function(l) l.MasterControlNumber = masterControlNumber)
        End Function

        ''' <summary>
        ''' Saves the field settings: those with an id are updated, the others added.
        ''' </summary>
        Public Sub UpdateMarriageLicenseSettings(fields As List(Of MarriageStateFieldEntity))
            Using context = CreateContext()
                For Each field In fields
                    context.Entry(field).State = If(field.MarriageStateFieldId = 0, EntityState.Added, EntityState.Modified)
                Next
                context.SaveChanges()
            End Using
        End Sub
    End Class
End Namespace
