Namespace DocuProCommon.Entities
    Public Class CityEntity
        Public Property CityId As Integer
        Public Property Name As String
        ''' <summary>Not a column: filled only when the subdivisions are asked for.</summary>
        Public Property Subdivisions As New List(Of SubdivisionEntity)
    End Class

    ''' <summary>
    ''' A subdivision of a city (CityId empty: of none), with its own township/range/section.
    ''' </summary>
    Public Class SubdivisionEntity
        Public Property SubdivisionID As Integer
        Public Property CityId As Integer?
        Public Property Name As String
        Public Property Code As String
        Public Property Section As String
        Public Property Township As String
        Public Property Range As String
        Public Property Notes As String
        Public Property Condo As Boolean
        Public Property JurisdictionId As Integer?
    End Class

    ''' <summary>
    ''' A row of the township/range/section (TRS) lookup.
    ''' </summary>
    Public Class TownshipRangeSectionEntity
        Public Property TownshipRangeSectionID As Integer
        Public Property Township As String
        Public Property TownshipFraction As String
        Public Property TownshipDirection As String
        Public Property Range As String
        Public Property RangeFraction As String
        Public Property RangeDirection As String
        Public Property Section As String
        Public Property SectionTemplateId As Integer?
    End Class

    ''' <summary>
    ''' One legal description of a document, in the document's order (SortOrder 1, 2, ...).
    ''' Township, Range and Section are stored as formatted for display.
    ''' </summary>
    Public Class LegalEntity
        Public Property LegalId As Integer
        Public Property DocumentId As Integer
        Public Property SortOrder As Integer
        Public Property CityId As Integer?
        Public Property SubdivisionId As Integer?
        Public Property Section As String
        Public Property Township As String
        Public Property Range As String
        Public Property SurveyName As String
    End Class
End Namespace
