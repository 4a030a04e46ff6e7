' Reply to a stop-inventory request for one named reader, holding the success flag and optional
' error text kept by ReaderResponse; it is turned into XML and rebuilt from XML through
' Utility.XmlHelper, and ToString returns that XML.
Imports RenleTro

<Serializable()> _
<System.Xml.Serialization.XmlInclude(GetType(StopInventoryResponse))> _
Public Class StopInventoryResponse
    Inherits ReaderResponse

    Sub New()
    End Sub

    Sub New(ByVal ReaderName As String, ByVal Success As Boolean, Optional ByVal ErrMsg As String = Nothing)
        MyBase.New(ReaderName, Success, ErrMsg)
    End Sub

    Overrides Function ToString() As String
        Return XmlSerialize()
    End Function

    Overrides Function XmlSerialize() As String
        Return Utility.XmlHelper.XmlSerialize(Me)
    End Function

    Shared Function Deserialize(ByVal XmlText As String) As StopInventoryResponse
        Return Utility.XmlHelper.XmlDeserialize(Of StopInventoryResponse)(XmlText)
    End Function

End Class
