Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Xml.Serialization

Namespace DocuProCommon.Core.Extensions
    Public Module XmlExtensions
        ''' <summary>
        ''' The object serialised by XmlSerializer, with a UTF-8 declaration, so that the text written to a
        ''' file by File.WriteAllText reads back.
        ''' </summary>
        <Extension>
        Public Function ToXml(Of T)(obj As T) As String
            Using writer As New Utf8StringWriter()
                Call New XmlSerializer(obj.GetType()).Serialize(writer, obj)
                Return writer.ToString()
            End Using
        End Function

        ''' <summary>
        ''' The object of type T that the XML text holds (XmlSerializer).
        ''' </summary>
        <Extension>
        Public Function FromXml(Of T)(xml As String) As T
            Using reader As New StringReader(xml)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(reader), T)
            End Using
        End Function

        Private Class Utf8StringWriter
            Inherits StringWriter

            Public Overrides ReadOnly Property Encoding As Encoding
                Get
                    Return New UTF8Encoding(False)
                End Get
            End Property
        End Class
    End Module
End Namespace
