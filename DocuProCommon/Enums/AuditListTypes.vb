Namespace DocuProCommon.Enums
    ''' <summary>
    ''' The drop-down lists of the audit record search.
    ''' </summary>
    Public Enum AuditListTypes
        DATABASE
        FIELD
        TABLE
        USER
    End Enum
End Namespace
