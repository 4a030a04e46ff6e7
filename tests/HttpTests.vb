' Exercises an HTTP server over real loopback sockets, plus a few helpers that need no server.
' EchoServer binds port 0, so the operating system picks a free port, and each test reads it back
' through Server.Port after Start. Tests write raw HTTP text through a TcpClient and read the
' answer with Ask, which stops at an expected ending, at connection close or at a read timeout.
' AskNew runs Ask on a fresh connection. The server tests dispose it with Using; the last four
' tests check content types, byte ranges, header lookup and disk logging.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports RenleTro
Imports RenleTro.MicroHttpd

Public Class HttpTests
	''' <summary> Answers GET with the 26 letters through the chunked stream, POST with its body; fails on GET /fail. </summary>
	Private Class EchoServer : Inherits HttpServer
		Public Sub New()
			' Binding port 0 is why every test reads Server.Port rather than a fixed number.
			MyBase.New(IPAddress.Loopback, 0)
		End Sub

		Protected Overrides Sub OnValidRequestReceived(Client As HttpClient, Request As HttpRequest)
			' The keep-alive test expects the echoed answer to carry the request's own
			' Content-Length.
			If Request.Method = METHOD_POST Then
				Request.Response.WriteHttpStream(Request.GetInputStream())
			ElseIf Request.HttpFile = "fail" Then
				' The exception leaves the handler; the failure test expects the connection closed
				' with no bytes and the server still answering new connections.
				Throw New InvalidOperationException("handler failed")
			Else
				' The GET test expects chunked framing: one chunk of size 1A (26 in hex) holding
				' the letters, then the terminating 0 chunk that ends the answer when the writer
				' is disposed.
				Request.Response.SendHeaders()
				Using Writer As New StreamWriter(Request.Response.OpenHttpStream())
					Writer.Write("abcdefghijklmnopqrstuvwxyz")
				End Using
			End If
		End Sub
	End Class

	''' <summary> Sends Request on s and reads until Ending has arrived or the server closes. </summary>
	Private Shared Function Ask(s As NetworkStream, Request As String, Optional Ending As String = Nothing) As String
		Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Request)
		s.Write(Bytes, 0, Bytes.Length)
		' With the timeout, a server that keeps the connection open without sending Ending raises
		' an IOException, caught below, so Ask returns what arrived instead of hanging.
		s.ReadTimeout = 5000
		Dim Answer As New StringBuilder(), Buffer(1023) As Byte, n As Integer
		Try
			Do
				' Read returns 0 only when the server closes. EndsWith is checked on the whole
				' answer, so an Ending split across two reads is still found.
				n = s.Read(Buffer, 0, Buffer.Length)
				Answer.Append(Encoding.ASCII.GetString(Buffer, 0, n))
			Loop Until n = 0 OrElse (Ending IsNot Nothing AndAlso Answer.ToString().EndsWith(Ending))
		Catch ex As IOException
		End Try
		' An empty string means nothing arrived before close or timeout.
		Return Answer.ToString()
	End Function

	''' <summary>
	''' Without an Ending, Ask reads until close or the 5 s timeout, so this suits answers that
	''' close the connection.
	''' </summary>
	Private Shared Function AskNew(Port As Integer, Request As String) As String
		Using Conn As New TcpClient("127.0.0.1", Port)
			Return Ask(Conn.GetStream(), Request)
		End Using
	End Function

	<Fact>
	Public Sub ServerAnswersGetChunkedThenPostOnKeptAliveConnection()
		Using Server As New EchoServer()
			Server.Start()
			Using Conn As New TcpClient("127.0.0.1", Server.Port)
				Dim s As NetworkStream = Conn.GetStream()
				' The chunked terminator is the Ending, so Ask returns right after the body and
				' the connection stays usable for the POST.
				Dim GetAnswer As String = Ask(s, "GET /x HTTP/1.1" & vbCrLf & "Host: a" & vbCrLf & "Connection: keep-alive" & vbCrLf & vbCrLf, "0" & vbCrLf & vbCrLf)
				Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, GetAnswer)
				Assert.Contains("Transfer-Encoding: chunked" & vbCrLf, GetAnswer)
				Assert.EndsWith(vbCrLf & vbCrLf & "1A" & vbCrLf & "abcdefghijklmnopqrstuvwxyz" & vbCrLf & "0" & vbCrLf & vbCrLf, GetAnswer)

				' The body's last byte comes in a read of its own.
				Dim Head() As Byte = Encoding.ASCII.GetBytes("POST / HTTP/1.1" & vbCrLf & "Host: a" & vbCrLf & "Content-Length: 5" & vbCrLf & vbCrLf & "hell")
				s.Write(Head, 0, Head.Length)
				' The pause lets the server take in the first four body bytes before "o" is sent,
				' so it must complete the body from a second read.
				System.Threading.Thread.Sleep(200)
				Dim PostAnswer As String = Ask(s, "o")
				Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, PostAnswer)
				Assert.Contains("Content-Length: 5" & vbCrLf, PostAnswer)
				Assert.EndsWith(vbCrLf & vbCrLf & "hello", PostAnswer)
			End Using
		End Using
	End Sub

	''' <summary>
	''' Each case breaks a different rule: a request line with no version, a non-numeric
	''' Content-Length, and a header line without a colon.
	''' </summary>
	<Theory>
	<InlineData("NONSENSE" & vbCrLf & vbCrLf)>
	<InlineData("POST / HTTP/1.1" & vbCrLf & "Content-Length: five" & vbCrLf & vbCrLf)>
	<InlineData("GET / HTTP/1.1" & vbCrLf & "NoColonHere" & vbCrLf & vbCrLf)>
	Public Sub BadRequestGets400AndServerKeepsServing(Request As String)
		Using Server As New EchoServer()
			Server.Start()
			Dim Answer As String = AskNew(Server.Port, Request)
			Assert.StartsWith("HTTP/1.1 400 Bad Request" & vbCrLf, Answer)
			Assert.Contains("Connection: close" & vbCrLf, Answer)
			Assert.StartsWith("HTTP/1.1 200 OK", AskNew(Server.Port, "GET / HTTP/1.1" & vbCrLf & vbCrLf))
		End Using
	End Sub

	<Fact>
	Public Sub HeaderLineOverMaxRequestLengthClosesWithoutAnswer()
		Using Server As New EchoServer()
			Server.Start()
			' The header line is never ended by CRLF and runs past MaxRequestLength; the test
			' expects no bytes back.
			Dim Answer As String = AskNew(Server.Port, "GET / HTTP/1.1" & vbCrLf & "X: " & New String("a"c, HttpRequest.MaxRequestLength + 1000))
			Assert.Equal("", Answer)
		End Using
	End Sub

	<Fact>
	Public Sub HandlerFailureClosesConnectionAndServerKeepsServing()
		Using Server As New EchoServer()
			Server.Start()
			Using Conn As New TcpClient("127.0.0.1", Server.Port)
				Dim s As NetworkStream = Conn.GetStream()
				Dim Bytes() As Byte = Encoding.ASCII.GetBytes("GET /fail HTTP/1.1" & vbCrLf & vbCrLf)
				s.Write(Bytes, 0, Bytes.Length)
				s.ReadTimeout = 2000
				' Read returning 0 means the server closed the connection; a timeout would throw
				' instead and fail the test.
				Assert.Equal(0, s.Read(New Byte(0) {}, 0, 1))
			End Using
			Assert.StartsWith("HTTP/1.1 200 OK", AskNew(Server.Port, "GET / HTTP/1.1" & vbCrLf & vbCrLf))
		End Using
	End Sub

	<Fact>
	Public Sub StopEndsKeptAliveConnectionAndStartServesAgain()
		Using Server As New EchoServer()
			Server.Start()
			Using Conn As New TcpClient("127.0.0.1", Server.Port)
				Dim s As NetworkStream = Conn.GetStream()
				Assert.StartsWith("HTTP/1.1 200 OK", Ask(s, "GET / HTTP/1.1" & vbCrLf & "Connection: keep-alive" & vbCrLf & vbCrLf, "0" & vbCrLf & vbCrLf))
				' Stop must also end connections kept alive, not only the listener, or this Read
				' would time out.
				Server.Stop()
				s.ReadTimeout = 2000
				Assert.Equal(0, s.Read(New Byte(0) {}, 0, 1))
			End Using
			' Port is read again after the restart.
			Server.Start()
			Assert.StartsWith("HTTP/1.1 200 OK", AskNew(Server.Port, "GET / HTTP/1.1" & vbCrLf & vbCrLf))
		End Using
	End Sub

	<Fact>
	Public Sub ContentTypeByExtension()
		Assert.Equal("text/css", ContentTypes.GetExtensionType(".css"))
		' The extension lookup ignores case; an unknown extension gives Nothing.
		Assert.Equal("image/png", ContentTypes.GetExtensionType(".PNG"))
		Assert.Null(ContentTypes.GetExtensionType(".nosuchextension"))
	End Sub

	<Fact>
	Public Sub ByteRangeParsesSpecsAndRefusesReversedSpan()
		Dim r As New ByteRange("bytes=0-499")
		Assert.Equal({0L, 499L}, {r.First, r.Last})
		' -1 marks a missing end: "-500" is a suffix span (First -1, Last 500), and "100-" runs to
		' the end (Last -1).
		r = New ByteRange("bytes=-500")
		Assert.Equal({-1L, 500L}, {r.First, r.Last})
		r = New ByteRange("bytes=100-")
		Assert.Equal({100L, -1L}, {r.First, r.Last})
		Assert.Throws(Of FormatException)(Function() New ByteRange("bytes=500-100"))
	End Sub

	<Fact>
	Public Sub RequestHeadersFindNameWhateverCase()
		Dim Headers As New HttpRequestHeaders()
		Headers("content-type") = "text/xml"
		Assert.Equal("text/xml", Headers("Content-Type"))
	End Sub

	<Fact>
	Public Sub DiskLogAtInfoKeepsInfoAndDropsDebug()
		EnableLogger()
		Dim Log As New DiskLog(Logger.LogLevel.Info)
		GlobalApplicationLog.AddLog(Log)
		' A fresh GUID makes the checked lines unique, so text from earlier runs in the same log
		' file cannot satisfy the assertions.
		Dim Tag As String = Guid.NewGuid().ToString()
		Logger.Log(Logger.LogLevel.Info, "info {0}", Tag)
		Logger.Log(Logger.LogLevel.Debug, "debug {0}", Tag)
		Dim Text As String = File.ReadAllText(Log.FileName)
		Assert.Contains("[Info] [", Text)
		Assert.Contains("info " & Tag, Text)
		Assert.DoesNotContain("debug " & Tag, Text)
	End Sub
End Class
