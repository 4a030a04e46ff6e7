Imports System.IO
Imports System.Text

Namespace RenleTro.MicroHttpd
''' <summary>
''' The answer to one HttpRequest, written to its client's stream. A body of unknown length is
''' sent chunked to HTTP/1.1 clients, and ends by closing the connection for others.
''' </summary>
Public Class HttpResponse
	Protected ReadOnly mRequest As HttpRequest
	Protected mHeadersSent As Boolean
	Protected mChunked As Boolean
	Private mBody As ByteCountingStream

	Public Property StatusCode As String = STATUS_OK
	Public Property ContentType As String

	Friend Sub New(Request As HttpRequest)
		mRequest = Request
	End Sub

	Public ReadOnly Property HeadersSent As Boolean
		Get
			Return mHeadersSent
		End Get
	End Property

	Protected ReadOnly Property ClientStream As Stream
		Get
			Return mRequest.Client.ClientStream
		End Get
	End Property

	''' <summary> Sends the status line and headers for a body of unknown length, once. </summary>
	Public Function SendHeaders() As Boolean
		Return SendHeaders(-1)
	End Function

	''' <summary> ContentLength -1 means unknown. Returns False when the headers were already sent. </summary>
	Protected Function SendHeaders(ContentLength As Long) As Boolean
		If mHeadersSent Then Return False
		mHeadersSent = True

		Dim Headers As New StringBuilder()
		Headers.Append("HTTP/" & HttpServer.HttpVersion & " " & StatusCode & vbCrLf)
		Headers.Append("Server: " & mRequest.Client.Server.ServerName & vbCrLf)
		If ContentType IsNot Nothing Then Headers.Append("Content-Type: " & ContentType & vbCrLf)
		If ContentLength >= 0 Then
			Headers.Append("Content-Length: " & ContentLength & vbCrLf)
		ElseIf mRequest.Version = "HTTP/1.1" Then
			mChunked = True
			Headers.Append("Transfer-Encoding: chunked" & vbCrLf)
		Else
			mRequest.ConnectionMode = ConnectionMode.Close
		End If
		' HttpClient keeps the connection only for KeepAlive with a Connection header.
		Dim KeepAlive As Boolean = mRequest.ConnectionMode = ConnectionMode.KeepAlive AndAlso mRequest.ConnectionHeader <> ""
		Headers.Append("Connection: " & If(KeepAlive, "keep-alive", "close") & vbCrLf & vbCrLf)

		Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Headers.ToString())
		ClientStream.Write(Bytes, 0, Bytes.Length)
		Return True
	End Function

	''' <summary>
	''' The stream for the body after SendHeaders. Closing it leaves the connection open.
	''' </summary>
	Public Function OpenHttpStream() As Stream
		SendHeaders()
		If mBody Is Nothing Then
			mBody = If(mChunked, New ChunkedEncodingStream(ClientStream), New ByteCountingStream(ClientStream))
		End If
		Return mBody
	End Function

	''' <summary> Sends the headers and the rest of Body, from its position to its end. </summary>
	Public Sub WriteHttpStream(Body As Stream)
		SendHeaders(Body.Length - Body.Position)
		Body.CopyTo(ClientStream)
	End Sub

	''' <summary> Sends Text as the whole body, UTF-8. </summary>
	Friend Sub WriteText(Text As String)
		Dim Bytes() As Byte = Encoding.UTF8.GetBytes(Text)
		SendHeaders(Bytes.Length)
		ClientStream.Write(Bytes, 0, Bytes.Length)
	End Sub

	''' <summary> Answers with Status and a short text body, then closes the connection. </summary>
	Friend Sub SendStatus(Status As String)
		StatusCode = Status
		ContentType = "text/plain"
		mRequest.ConnectionMode = ConnectionMode.Close
		WriteText(Status & vbCrLf)
	End Sub

	''' <summary> Writes the last chunk of a chunked body, once. </summary>
	Friend Sub EndBody()
		If mChunked Then
			mChunked = False
			If mBody Is Nothing Then mBody = New ChunkedEncodingStream(ClientStream)
			mBody.Write(New Byte() {}, 0, 0)
		End If
		ClientStream.Flush()
	End Sub
End Class
End Namespace
