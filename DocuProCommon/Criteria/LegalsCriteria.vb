Namespace DocuProCommon.Criteria
    Public Class LegalsCriteria
        ''' <summary>The documents whose legals are wanted.</summary>
        Public Property DocumentIdFilter As List(Of Integer)
    End Class

    Public Class TRSCriteria
        ''' <summary>Order the grid by section, township, range instead of township, range, section.</summary>
        Public Property UseSectionTownshipRangeOrder As Boolean
    End Class
End Namespace
