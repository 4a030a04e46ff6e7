' Defines the abstract base of all XML messages: each concrete subclass serializes itself through
' XmlSerialize, and the shared helpers turn XML text back into messages. When the caller knows the
' expected type, the generic XmlDeserialize is used. Otherwise the untyped XmlDeserialize tries
' every type in ConcreteMessageTypes in array order and returns the first result that does not
' throw. MessageName and MessageType are derived from the runtime class name, not from any
' serialized field.
Imports RenleTro
Imports RenleTro.Utility

Imports System.Xml

Imports System.Xml.Serialization
Imports System.IO


<Serializable()>
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
Public MustInherit Class XmlMessage

    ''' <summary>
    ''' Concrete classes implement this by calling XmlHelper.XmlSerialize with their own type, so
    ''' the serializer works with the subclass and not with this abstract base.
    ''' </summary>
    Public MustOverride Function XmlSerialize() As String

    ' all message types implementing this abstract class
    Protected Shared ReadOnly ConcreteMessageTypes As Type() = New Type() {
        GetType(EchoRequest), GetType(EchoResponse),
        GetType(ReadTagRequest), GetType(ReadTagResponse),
        GetType(WriteTagRequest), GetType(WriteTagResponse),
        GetType(StartInventoryRequest), GetType(StartInventoryResponse),
        GetType(PollInventoryRequest), GetType(PollInventoryResponse),
        GetType(ClearAntennaBufferRequest), GetType(ClearAntennaBufferResponse),
        GetType(StopInventoryRequest), GetType(StopInventoryResponse),
        GetType(ErrorResponse)
    }


    Public ReadOnly Property MessageName As String
        Get
            ' A Static local in an instance property is kept per instance, so the type name is
            ' read once per object and reused afterwards.
            Static ret As String = Nothing
            If ret Is Nothing Then ret = Me.GetType.Name
            Return ret
        End Get
    End Property

    Public ReadOnly Property MessageType As String
        Get
            Static ret As String = Nothing
            If ret Is Nothing Then
                ret = Me.GetType.Name
                ' The suffix test ignores case and uses the current culture. For example,
                ' "ReadTagResponse" becomes "ReadTag" and "EchoRequest" becomes "Echo", so a
                ' request and its response share one MessageType. A name with neither suffix is
                ' returned unchanged.
                If ret.EndsWith("Request", True, Nothing) Then
                    ret = ret.Remove(ret.Length - "Request".Length)
                ElseIf ret.EndsWith("Response", True, Nothing) Then
                    ret = ret.Remove(ret.Length - "Response".Length)
                End If
            End If
            Return ret
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return ToStr(Me)
    End Function

    ''' <summary>
    ''' The New() constraint restricts TObj to concrete subclasses with a public parameterless
    ''' constructor. Each class in the library declares one for this reason.
    ''' </summary>
    Public Shared Function XmlDeserialize(Of TObj As {XmlMessage, New})(XmlString As String) As TObj
        Return XmlHelper.XmlDeserialize(Of TObj)(New StringReader(XmlString))
    End Function

    ''' <summary>
    ''' Any failure during deserialization, including malformed XML, yields Nothing instead of an
    ''' exception.
    ''' </summary>
    Public Shared Function TryXmlDeserialize(Of TObj As {XmlMessage, New})(XmlString As String) As TObj
        Try
            Return XmlDeserialize(Of TObj)(XmlString)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Shared Function XmlDeserialize(XmlText As String) As XmlMessage
        ' Each failed attempt's exception is swallowed and the next type is tried, so the first
        ' type in ConcreteMessageTypes whose deserialization does not throw decides the result.
        For Each cmt As Type In ConcreteMessageTypes
            Try
                Return CType(XmlHelper.XmlDeserialize(XmlText, cmt), XmlMessage)
            Catch ex As Exception
                Continue For
            End Try
        Next
        ' Reached only when every listed type threw.
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps the loop above so that callers always get Nothing rather than an exception.
    ''' </summary>
    Public Shared Function TryXmlDeserialize(XmlText As String) As XmlMessage
        Try
            Return XmlDeserialize(XmlText)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


End Class
