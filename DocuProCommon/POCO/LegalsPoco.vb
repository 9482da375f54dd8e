Namespace DocuProCommon.POCO
    ''' <summary>
    ''' A township/range/section as the converted legal data has it (e.g. "T012N", "R05W", "07").
    ''' </summary>
    Public Class LegalToTRSConversion
        Public Property LegalTownship As String
        Public Property LegalRange As String
        Public Property LegalSection As String
    End Class

    ''' <summary>
    ''' A legal of a document, with the names of its city and subdivision.
    ''' </summary>
    Public Class Legal
        Public Property LegalId As Integer
        Public Property DocumentId As Integer
        Public Property SortOrder As Integer
        Public Property CityId As Integer?
        Public Property CityName As String
        Public Property SubdivisionId As Integer?
        Public Property SubdivisionName As String
        Public Property Section As String
        Public Property Township As String
        Public Property Range As String
        Public Property SurveyName As String
    End Class

    Public Class CityEditItem
        Public Property CityId As Integer
        Public Property Name As String
        ''' <summary>The name as stored, to tell a rename.</summary>
        Public Property OriginalName As String
        Public Property Subdivisions As New List(Of SubdivisionEditItem)
    End Class

    Public Class SubdivisionEditItem
        Public Property SubdivisionID As Integer
        Public Property CityId As Integer?
        Public Property Name As String
        ''' <summary>The name as stored, to tell a rename.</summary>
        Public Property OriginalName As String
        Public Property Code As String
        Public Property Section As String
        Public Property Township As String
        Public Property Range As String
        Public Property Notes As String
        Public Property NotesTruncated As String
        Public Property Condo As Boolean
        Public Property UnitsCount As Integer
        Public Property AliasCount As Integer
        Public Property JurisdictionId As Integer?
        Public Property JurisdictionCode As String
    End Class

    Public Class TRSGridItem
        Public Property TRSId As Integer
        Public Property Township As String
        Public Property TownshipFraction As String
        Public Property TownshipDirection As String
        Public Property Range As String
        Public Property RangeFraction As String
        Public Property RangeDirection As String
        Public Property Section As String
        ''' <summary>The section template id as text; empty (or Nothing from the data layer) for none.</summary>
        Public Property SectionTemplateId As String
        Public Property GovernmentLotCount As Integer
        Public Property TownshipSort As String
        Public Property RangeSort As String
        Public Property SectionSort As String
    End Class
End Namespace
