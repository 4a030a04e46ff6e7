' Abstract base for all requests; it adds only a "Request (...)" wrapper around ToStr(Me).
Imports RenleTro
Imports System.Xml.Serialization

<Serializable()>
Public MustInherit Class XmlRequest
    Inherits XmlMessage

    Public Overrides Function ToString() As String
        Return String.Format("Request ({0})", ToStr(Me))
    End Function

End Class
