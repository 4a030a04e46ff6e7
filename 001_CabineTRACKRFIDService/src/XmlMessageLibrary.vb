' Declares the concrete request/response pairs: echo, read tag, write tag, start/poll/stop
' inventory and clear antenna buffer, plus their abstract reader bases. Requests that target a
' reader inherit ReaderRequest for the ReaderName field. Their responses inherit ReaderResponse,
' which adds ReaderName to XmlResponse's Success and ErrMsg. Public fields form the serialized
' payload. Each concrete class supplies a parameterless constructor for XML deserialization, an
' XmlSerialize override bound to its own type, and a shared Deserialize that parses text straight
' into that type.
Imports RenleTro
Imports RenleTro.Utility
Imports System.Xml.Serialization

''' <summary>
''' Carries only a free-text payload and no reader name, so it inherits XmlRequest directly rather
''' than ReaderRequest.
''' </summary>
<Serializable()>
<XmlInclude(GetType(EchoRequest))>
Public Class EchoRequest
    Inherits XmlRequest

    Public Text As String

    ''' <summary>
    ''' The empty constructor is needed by XML deserialization and by the New() constraint on
    ''' XmlMessage.XmlDeserialize(Of TObj). Text stays Nothing until the field is assigned.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal Text As String)
        Me.Text = Text
    End Sub


    Public Overrides Function ToString() As String
        Return String.Format("Request ({0}, Text = {1})", ToStr(Me), Text)
    End Function

    Public Overrides Function XmlSerialize() As String
        ' The explicit type argument makes the serializer work with EchoRequest rather than the
        ' declared base type.
        Return XmlHelper.XmlSerialize(Of EchoRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As EchoRequest
        ' Passes the XML text directly to XmlHelper, unlike XmlMessage.XmlDeserialize, which wraps
        ' it in a StringReader first.
        Return XmlHelper.XmlDeserialize(Of EchoRequest)(XmlText)
    End Function

End Class

<Serializable()>
<XmlInclude(GetType(EchoRequest))>
Public Class EchoResponse
    Inherits XmlResponse

    Public Text As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' An echo reply built with text is always marked successful and carries no error message.
    ''' </summary>
    Public Sub New(ByVal Text As String)
        MyBase.New(True, Nothing)
        Me.Text = Text
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Response ({0}, Text = {1})", ToStr(Me), Text)
    End Function

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of EchoResponse)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As EchoResponse
        Return XmlHelper.XmlDeserialize(Of EchoResponse)(XmlText)
    End Function

End Class

''' <summary>
''' Abstract base for reader-targeted requests. It leaves XmlSerialize unimplemented, so only its
''' concrete subclasses can be created and serialized.
''' </summary>
<Serializable()>
Public MustInherit Class ReaderRequest
    Inherits XmlRequest
    Public ReaderName As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String)
        Me.ReaderName = ReaderName
    End Sub

    Public Overrides Function ToString() As String
        ' Subclasses that do not override ToString report only the reader name, with no payload
        ' fields.
        Return String.Format("Request ({0}, ReaderName = {1})", ToStr(Me), ReaderName)
    End Function

End Class

<Serializable()>
Public MustInherit Class ReaderResponse
    Inherits XmlResponse
    Public ReaderName As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Forwards Success and ErrMsg to XmlResponse and keeps ReaderName here, so every reader reply
    ''' names the reader it came from.
    ''' </summary>
    Public Sub New(ByVal ReaderName As String, ByVal Success As Boolean, ByVal ErrMsg As String)
        MyBase.New(Success, ErrMsg)
        Me.ReaderName = ReaderName
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Response ({0}, ReaderName = {1}, Success = {2}, ErrMsg = {3})", ToStr(Me), ReaderName, Success, ErrMsg)
    End Function

End Class

<Serializable()>
<XmlInclude(GetType(ReadTagRequest))>
Public Class ReadTagRequest
    Inherits ReaderRequest

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String)
        MyBase.New(ReaderName)
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Request ({0}, ReaderName = {1})", ToStr(Me), ReaderName)
    End Function

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of ReadTagRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As ReadTagRequest
        Return XmlHelper.XmlDeserialize(Of ReadTagRequest)(XmlText)
    End Function

End Class

<Serializable()>
<XmlInclude(GetType(ReadTagResponse))>
Public Class ReadTagResponse
    Inherits ReaderResponse

    Public EPCData As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' EPCData comes before the optional ErrMsg, so a failed read is written as New
    ''' ReadTagResponse(name, False, Nothing, message).
    ''' </summary>
    Public Sub New(ByVal ReaderName As String, ByVal Success As Boolean, ByVal EPCData As String, Optional ByVal ErrMsg As String = Nothing)
        MyBase.New(ReaderName, Success, ErrMsg)
        Me.EPCData = EPCData
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Response ({0}, ReaderName = {1}, Success = {2}, EPCData = {3}, ErrMsg = {4})", ToStr(Me), ReaderName, Success, EPCData, ErrMsg)
    End Function

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of ReadTagResponse)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As ReadTagResponse
        Return XmlHelper.XmlDeserialize(Of ReadTagResponse)(XmlText)
    End Function

End Class

<Serializable()>
<XmlInclude(GetType(WriteTagRequest))>
Public Class WriteTagRequest
    Inherits ReaderRequest

    ''' <summary>
    ''' The tag data to write. It is stored exactly as given, with no checks on length or format.
    ''' </summary>
    Public EPCData As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal EPCData As String)
        MyBase.New(ReaderName)
        Me.EPCData = EPCData
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Request ({0}, ReaderName = {1}, EPCData = {2})", ToStr(Me), ReaderName, EPCData)
    End Function

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of WriteTagRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As WriteTagRequest
        Return XmlHelper.XmlDeserialize(Of WriteTagRequest)(XmlText)
    End Function
End Class

<Serializable()>
<XmlInclude(GetType(WriteTagResponse))>
Public Class WriteTagResponse
    Inherits ReaderResponse

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Adds no fields of its own, so its ToString output is ReaderResponse's reader, success and
    ''' error summary.
    ''' </summary>
    Public Sub New(ByVal ReaderName As String, ByVal Success As Boolean, Optional ByVal ErrMsg As String = Nothing)
        MyBase.New(ReaderName, Success, ErrMsg)
    End Sub


    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of WriteTagResponse)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As WriteTagResponse
        Return XmlHelper.XmlDeserialize(Of WriteTagResponse)(XmlText)
    End Function
End Class


<Serializable()>
<XmlInclude(GetType(StartInventoryRequest))>
Public Class StartInventoryRequest
    Inherits ReaderRequest

    Public ReaderMode As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This overload sets ReaderMode to 0, which is also the Integer default left by the
    ''' parameterless constructor.
    ''' </summary>
    Public Sub New(ByVal ReaderName As String)
        MyBase.New(ReaderName)
        ReaderMode = 0
    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal ReaderMode As Integer)
        MyBase.New(ReaderName)
        Me.ReaderMode = ReaderMode
    End Sub


    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of StartInventoryRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As StartInventoryRequest
        Return XmlHelper.XmlDeserialize(Of StartInventoryRequest)(XmlText)
    End Function
End Class

<Serializable()>
<XmlInclude(GetType(StartInventoryResponse))>
Public Class StartInventoryResponse
    Inherits ReaderResponse

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal Success As Boolean, Optional ByVal ErrMsg As String = Nothing)
        MyBase.New(ReaderName, Success, ErrMsg)
    End Sub

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of StartInventoryResponse)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As StartInventoryResponse
        Return XmlHelper.XmlDeserialize(Of StartInventoryResponse)(XmlText)
    End Function
End Class

<Serializable()>
<XmlInclude(GetType(PollInventoryRequest))>
Public Class PollInventoryRequest
    Inherits ReaderRequest

    ''' <summary>
    ''' Stored as passed. The constructor does not validate the range or reject zero or negative
    ''' values.
    ''' </summary>
    Public MaxTags As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal MaxTags As Integer)
        MyBase.New(ReaderName)
        Me.MaxTags = MaxTags
    End Sub

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of PollInventoryRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As PollInventoryRequest
        Return XmlHelper.XmlDeserialize(Of PollInventoryRequest)(XmlText)
    End Function
End Class

<Serializable()>
<XmlInclude(GetType(PollInventoryResponse))>
Public Class PollInventoryResponse
    Inherits ReaderResponse

    ''' <summary>
    ''' The initializer gives parameterless and deserialized instances a non-null list. The full
    ''' constructor, however, replaces it with the caller's list reference, which may be Nothing.
    ''' </summary>
    Public TagList As New List(Of Reader.TagActivity)
    ''' <summary>
    ''' Set by the producer of the response; this class does not compute or check it against
    ''' TagList.
    ''' </summary>
    Public RemainingCount As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal Success As Boolean, TagList As List(Of Reader.TagActivity), ByVal RemainingCount As Integer, Optional ByVal ErrMsg As String = Nothing)
        MyBase.New(ReaderName, Success, ErrMsg)
        Me.TagList = TagList
        Me.RemainingCount = RemainingCount
    End Sub


    ''' <summary>
    ''' A read-only property, so XmlSerializer does not write it out. It returns 0 when TagList is
    ''' Nothing instead of throwing.
    ''' </summary>
    Public ReadOnly Property ListCount As Integer
        Get
            Return If(Me.TagList IsNot Nothing, Me.TagList.Count, 0)
        End Get
    End Property

    ''' <summary>
    ''' Shows the tag count rather than the tags themselves; for example, three entries print as
    ''' "TagList = 3".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format(
            "Response ({0}, ReaderName = {1}, Success = {2}, TagList = {3}, RemainingCount = {4}, ErrMsg = {5})",
            ToStr(Me), ReaderName, Success, Me.ListCount, RemainingCount, ErrMsg
        )
    End Function

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of PollInventoryResponse)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As PollInventoryResponse
        Return XmlHelper.XmlDeserialize(Of PollInventoryResponse)(XmlText)
    End Function
End Class


<Serializable()>
<XmlInclude(GetType(ClearAntennaBufferRequest))>
Public Class ClearAntennaBufferRequest
    Inherits ReaderRequest

    ''' <summary>
    ''' An Integer that is sent as given; no range is enforced here.
    ''' </summary>
    Public AntennaId As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal AntennaId As Integer)
        MyBase.New(ReaderName)
        Me.AntennaId = AntennaId
    End Sub


    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of ClearAntennaBufferRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As ClearAntennaBufferRequest
        Return XmlHelper.XmlDeserialize(Of ClearAntennaBufferRequest)(XmlText)
    End Function
End Class

<Serializable()>
<XmlInclude(GetType(ClearAntennaBufferResponse))>
Public Class ClearAntennaBufferResponse
    Inherits ReaderResponse

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String, ByVal Success As Boolean, Optional ByVal ErrMsg As String = Nothing)
        MyBase.New(ReaderName, Success, ErrMsg)
    End Sub

    ''' <summary>
    ''' Overrides ReaderResponse's summary, so the output holds only ToStr(Me) without the "Response
    ''' (...)" label or the ReaderName, Success and ErrMsg values.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ToStr(Me)
    End Function

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of ClearAntennaBufferResponse)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As ClearAntennaBufferResponse
        Return XmlHelper.XmlDeserialize(Of ClearAntennaBufferResponse)(XmlText)
    End Function
End Class

''' <summary>
''' Has no payload beyond ReaderName, so the reader name alone identifies the target.
''' </summary>
<Serializable()>
<XmlInclude(GetType(StopInventoryRequest))>
Public Class StopInventoryRequest
    Inherits ReaderRequest

    Public Sub New()

    End Sub

    Public Sub New(ByVal ReaderName As String)
        MyBase.New(ReaderName)
    End Sub

    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of StopInventoryRequest)(Me)
    End Function

    Public Shared Function Deserialize(ByVal XmlText As String) As StopInventoryRequest
        Return XmlHelper.XmlDeserialize(Of StopInventoryRequest)(XmlText)
    End Function
End Class
