' Stand-in for the maker's HelpersObnorelPublic library: list joining, "name=value" parsing and XML
' serialization, only the members the back end calls.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace HelpersObnorelPublic

    Public Module Common

        Public Function ArrayToString(arr As ArrayList, separator As String) As String
            Return String.Join(separator, arr.ToArray())
        End Function

        ''' <summary>Sets each "name=value" entry of the text on the property of T with that name.</summary>
        Public Function QueryStringToObject(Of T As New)(text As String, separator As String) As T
            Dim result As New T
            For Each entry As String In Split(text, separator)
                Dim pos As Integer = entry.IndexOf("="c)
                Dim prop = If(pos > 0, GetType(T).GetProperty(entry.Substring(0, pos)), Nothing)
                If prop IsNot Nothing Then prop.SetValue(result, entry.Substring(pos + 1))
            Next
            Return result
        End Function

    End Module

    Public Module Data

        ''' <summary>Serializes obj under that root element into a UTF-8 XmlDocument.</summary>
        Public Function GenericToXML(Of T)(obj As T, rootName As String) As XmlDocument
            Using output As New MemoryStream
                Using writer = XmlWriter.Create(output, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                    Call New XmlSerializer(GetType(T), New XmlRootAttribute(rootName)).Serialize(writer, obj)
                End Using
                Dim doc As New XmlDocument
                doc.LoadXml(Encoding.UTF8.GetString(output.ToArray()))
                Return doc
            End Using
        End Function

    End Module

    Namespace XML
        Public Class Converts
            Public Shared Function XmlDocToBytes(doc As XmlDocument) As Byte()
                Return Encoding.UTF8.GetBytes(doc.OuterXml)
            End Function
        End Class
    End Namespace

End Namespace
