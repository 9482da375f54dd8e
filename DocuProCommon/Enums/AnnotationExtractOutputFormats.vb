Namespace DocuProCommon.Enums
    ''' <summary>
    ''' How a line of the annotation and redaction extract separates its fields.
    ''' </summary>
    Public Enum AnnotationExtractOutputFormats
        PipeDelimited
        TabDelimited
    End Enum
End Namespace
