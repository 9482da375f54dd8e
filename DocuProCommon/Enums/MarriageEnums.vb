Namespace DocuProCommon.Enums
    ''' <summary>
    ''' The offices whose marriage licence forms the program knows. Numbered from 1, so the zero value that
    ''' MarriageLicenseProcessor.GetMarriageStateFromString returns for unknown text is no office.
    ''' </summary>
    Public Enum MarriageStates
        IllinoisCook = 1
        IllinoisDeWitt
        IllinoisLivingston
        IllinoisMclean
        IllinoisMonroe
        IllinoisOgle
        Kentucky
    End Enum

    ''' <summary>
    ''' When a marriage licence field is checked: on the application or on the licence itself.
    ''' </summary>
    Public Enum FieldValidationContexts
        Application = 1
        License
    End Enum
End Namespace
