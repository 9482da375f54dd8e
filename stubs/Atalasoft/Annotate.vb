Imports Atalasoft.Annotate
Imports Atalasoft.Imaging
Imports Atalasoft.Imaging.Codec

' Annotation data in a TIFF tag (XMP or Wang alike) is, in this stand-in, UTF-8 text of its own, one annotation a line:
'     Kind|X|Y|Width|Height|Fill|CreationTime|Text
' Kind: Rectangle, Text or HotSpot. X, Y, Width, Height: pixels (invariant numbers). Fill: the brush colour as ARGB
' hex (FF000000 is black), empty for none. CreationTime: yyyy-MM-ddTHH:mm:ss. Text: the rest of the line (Text only).
Namespace Atalasoft.Annotate
    Public Enum AnnotationDataFormat
        Xmp
        Wang
    End Enum

    Public Class AnnotationBrush
        Public Property Color As Color

        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class
End Namespace

Namespace Atalasoft.Annotate.UI
    Public MustInherit Class AnnotationUI
        ''' <summary>Top left corner on the page, in pixels.</summary>
        Public Property Location As PointF
        Public Property Size As SizeF
        Public Property CreationTime As Date

        ''' <summary>
        ''' Draws the annotation onto its page.
        ''' </summary>
        Friend MustOverride Sub Burn(graphics As Graphics)

        Protected Sub FillBounds(graphics As Graphics, fill As AnnotationBrush)
            If fill Is Nothing Then Return
            Using brush As New SolidBrush(fill.Color)
                graphics.FillRectangle(brush, New RectangleF(Location, Size))
            End Using
        End Sub
    End Class

    Public Class RectangleAnnotation
        Inherits AnnotationUI

        Public Property Fill As AnnotationBrush

        Friend Overrides Sub Burn(graphics As Graphics)
            FillBounds(graphics, Fill)
        End Sub
    End Class

    Public Class TextAnnotation
        Inherits AnnotationUI

        Public Property Fill As AnnotationBrush
        Public Property Text As String

        ''' <summary>
        ''' The fill, then the text in black (sans serif, 12 pixels) inside the box.
        ''' </summary>
        Friend Overrides Sub Burn(graphics As Graphics)
            FillBounds(graphics, Fill)
            Using font As New Font(FontFamily.GenericSansSerif, 12, GraphicsUnit.Pixel)
                graphics.DrawString(Text, font, Brushes.Black, New RectangleF(Location, Size))
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A clickable area: nothing shows on the page.
    ''' </summary>
    Public Class HotSpotAnnotation
        Inherits AnnotationUI

        Friend Overrides Sub Burn(graphics As Graphics)
        End Sub
    End Class

    Public Class LayerAnnotation
        Public ReadOnly Property Items As New ObjectModel.Collection(Of AnnotationUI)
    End Class

    Public Class AnnotationController
        Public ReadOnly Property Layers As New ObjectModel.Collection(Of LayerAnnotation)
        Public Property CurrentLayer As LayerAnnotation

        ''' <summary>
        ''' Adds the annotations of a tag's data (bytes or text, in the encoding above; the same for both formats)
        ''' to the layer.
        ''' </summary>
        Public Sub Load(data As Object, layer As LayerAnnotation, format As AnnotationDataFormat)
            Dim content = If(TypeOf data Is String, CStr(data), System.Text.Encoding.UTF8.GetString(CType(data, Byte())))
            For Each line In content.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                layer.Items.Add(_Parse(line))
            Next
        End Sub

        Private Shared Function _Parse(line As String) As AnnotationUI
            Dim fields = line.Split({"|"c}, 8)
            If fields.Length < 7 Then Throw New FormatException($"Not an annotation: {line}")
            Dim fill = If(fields(5) = "", Nothing, New AnnotationBrush(Color.FromArgb(Convert.ToInt32(fields(5), 16))))
            Dim annotation As AnnotationUI
            Select Case fields(0)
                Case "Rectangle" : annotation = New RectangleAnnotation With {.Fill = fill}
                Case "Text" : annotation = New TextAnnotation With {.Fill = fill, .Text = If(fields.Length > 7, fields(7), "")}
                Case "HotSpot" : annotation = New HotSpotAnnotation()
                Case Else : Throw New FormatException($"Unknown annotation kind: {fields(0)}")
            End Select
            Dim number = Function(i As Integer) Single.Parse(fields(i), Globalization.CultureInfo.InvariantCulture)
            annotation.Location = New PointF(number(1), number(2))
            annotation.Size = New SizeF(number(3), number(4))
            annotation.CreationTime = Date.ParseExact(fields(6), "yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Return annotation
        End Function
    End Class

    Public Class ImageCollection
        Inherits ObjectModel.Collection(Of AtalaImage)
        Implements IDisposable

        ''' <summary>
        ''' Disposes of every image and empties the collection.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each image In Me
                image.Dispose()
            Next
            Clear()
        End Sub
    End Class

    ''' <summary>
    ''' The annotation viewer control: pages, their annotation layers, burning a layer into its page, saving.
    ''' </summary>
    Public Class AnnotateViewer
        Inherits Windows.Forms.Control

        Public ReadOnly Property Annotations As New AnnotationController()
        Public ReadOnly Property Images As New ImageCollection()
        ''' <summary>The current page.</summary>
        Public Property Image As AtalaImage
        ''' <summary>True: Save writes every page in Images; False: the current page only.</summary>
        Public Property MultipageAnnotateMode As Boolean

        ''' <summary>
        ''' Draws the current layer's annotations onto the current page.
        ''' </summary>
        Public Sub Burn()
            If Image Is Nothing OrElse Annotations.CurrentLayer Is Nothing Then Throw New InvalidOperationException("There is no current page or layer to burn.")
            Using graphics = System.Drawing.Graphics.FromImage(Image.Bitmap)
                For Each item In Annotations.CurrentLayer.Items
                    item.Burn(graphics)
                Next
            End Using
        End Sub

        Public Sub Save(fileName As String, encoder As ImageEncoder)
            Using stream As New FileStream(fileName, FileMode.Create)
                encoder.Write(stream, If(MultipageAnnotateMode, Images.ToList(), New List(Of AtalaImage) From {Image}))
            End Using
        End Sub
    End Class
End Namespace
