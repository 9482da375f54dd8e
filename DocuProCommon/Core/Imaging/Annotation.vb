Imports DocuProCommon.Enums

Namespace DocuProCommon.Core.Imaging
    ''' <summary>
    ''' One annotation of one page of an image file, as a line of the annotation and redaction extract.
    ''' </summary>
    Public Class Annotation
        Public Property File As IO.FileInfo
        Public Property Page As Integer
        Public Property IsTextAnnotation As Boolean
        ''' <summary>Position and size on the page, in pixels.</summary>
        Public Property AnnotationLocation As Drawing.PointF
        Public Property AnnotationSize As Drawing.SizeF
        Public Property CreationDate As String
        Public Property CreationTime As String

        ''' <summary>
        ''' The fields in the order of the extract's header
        ''' (FullImagePath|FileName|PageNum|AnnoX|AnnoY|AnnoW|AnnoH|Date|Timestamp|AnnotationType|AnnotationText|Font|Size|Style);
        ''' a redaction has no text, font, size or style.
        ''' </summary>
        Public Overloads Function ToString(format As AnnotationExtractOutputFormats) As String
            Dim number = Function(value As Single) value.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim fields = {File.FullName, File.Name, Page.ToString(Globalization.CultureInfo.InvariantCulture),
                number(AnnotationLocation.X), number(AnnotationLocation.Y), number(AnnotationSize.Width), number(AnnotationSize.Height),
                CreationDate, CreationTime, If(IsTextAnnotation, "Text", "Redaction"), "", "", "", ""}
            Return String.Join(If(format = AnnotationExtractOutputFormats.TabDelimited, vbTab, "|"), fields)
        End Function
    End Class
End Namespace
