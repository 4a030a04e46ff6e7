' Abstract base for replies, holding the Success flag and error text that every response
' serializes. ErrorResponse is the generic failure reply and is always unsuccessful.
Imports RenleTro
Imports RenleTro.Utility
Imports System.Xml.Serialization

<Serializable()>
Public MustInherit Class XmlResponse
    Inherits XmlMessage

    ''' <summary>
    ''' Both are public fields, so they are serialized with every response. The parameterless
    ''' constructor leaves them False and Nothing.
    ''' </summary>
    Public Success As Boolean
    Public ErrMsg As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal Success As Boolean, ByVal ErrMsg As String)
        Me.Success = Success
        Me.ErrMsg = ErrMsg
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Response ({0}, Success = {1}, ErrMsg = {2})", ToStr(Me), Success, ErrMsg)
    End Function

End Class

<Serializable()>
<XmlInclude(GetType(EchoRequest))>
Public Class ErrorResponse
    Inherits XmlResponse

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Always sets Success to False, so an ErrorResponse never reports success.
    ''' </summary>
    Public Sub New(ByVal ErrMsg As String)
        MyBase.New(False, ErrMsg)
    End Sub

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of ErrorResponse)(Me)
    End Function

End Class
