Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace RenleTro.Utility
''' <summary>
''' XmlSerializer round trips. The text written declares UTF-8, the encoding it is sent in.
''' Deserializing throws when the document's root does not fit the type.
''' </summary>
Public Class XmlHelper

    Public Shared Function XmlSerialize(Of T)(Obj As T) As String
        Dim Settings As New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True}
        Using ms As New MemoryStream
            Using xw As XmlWriter = XmlWriter.Create(ms, Settings)
                Dim Ser As New XmlSerializer(GetType(T))
                Ser.Serialize(xw, Obj)
            End Using
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    Public Shared Function XmlDeserialize(Of T)(XmlText As String) As T
        Return XmlDeserialize(Of T)(New StringReader(XmlText))
    End Function

    Public Shared Function XmlDeserialize(Of T)(Reader As TextReader) As T
        Return CType(New XmlSerializer(GetType(T)).Deserialize(Reader), T)
    End Function

    Public Shared Function XmlDeserialize(XmlText As String, ObjType As Type) As Object
        Return New XmlSerializer(ObjType).Deserialize(New StringReader(XmlText))
    End Function

End Class
End Namespace
