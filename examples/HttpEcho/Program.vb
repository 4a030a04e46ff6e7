' Tests a small HTTP server from the same process with hand-written requests. EchoServer builds
' each answer inside OnValidRequestReceived after the base handling. Main sends a GET and a POST
' over one keep-alive connection, then a malformed request and a GET on fresh connections, and Ask
' parses each answer by hand.
Imports RenleTro
Imports RenleTro.MicroHttpd

''' <summary>
''' Answers GET with a chunked text page and POST with its own body. Main starts it on a
''' loopback port, sends it requests over raw sockets and prints the answers.
''' </summary>
Public Class EchoServer
	Inherits HttpServer

	Public Sub New()
		' Port 0 is passed to the base class; Main reads the port actually in use from Server.Port
		' after Start.
		MyBase.New(IPAddress.Loopback, 0)
	End Sub

	Protected Overrides Sub OnValidRequestReceived(Client As HttpClient, Request As HttpRequest)
		MyBase.OnValidRequestReceived(Client, Request)
		Request.Response.ContentType = "text/plain"
		If Request.Method = METHOD_POST Then
			Request.Response.WriteHttpStream(Request.GetInputStream())
		Else
			Using Writer As New StreamWriter(Request.Response.OpenHttpStream())
				Writer.Write("You asked for /" & Request.HttpFile)
			End Using
		End If
	End Sub
End Class

Module Program
	Sub Main()
		EnableLogger()
		GlobalApplicationLog.AddLog(New ConsoleLog(Logger.LogLevel.Info))
		Using Server As New EchoServer()
			Server.LogRequests = True
			Server.Start()
			Console.WriteLine("Listening on 127.0.0.1:" & Server.Port)

			Using Conn As New TcpClient("127.0.0.1", Server.Port)
				Dim s As NetworkStream = Conn.GetStream()
				' Both requests share one keep-alive connection, and 11 is the byte count of
				' "hello world".
				Ask(s, "GET /hello.txt HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & "Connection: keep-alive" & vbCrLf & vbCrLf)
				Ask(s, "POST /echo HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & "Connection: keep-alive" & vbCrLf &
				 "Content-Length: 11" & vbCrLf & vbCrLf & "hello world")
			End Using
			Using Conn As New TcpClient("127.0.0.1", Server.Port)
				Ask(Conn.GetStream(), "NONSENSE" & vbCrLf & vbCrLf)
			End Using
			Using Conn As New TcpClient("127.0.0.1", Server.Port)
				Ask(Conn.GetStream(), "GET /still-serving HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
			End Using
			Server.Stop()
		End Using
	End Sub

	''' <summary> Sends one request and prints the status line and body of its answer. </summary>
	Sub Ask(s As Stream, Request As String)
		Console.WriteLine(">>> " & Request.Split(ChrW(13))(0))
		Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Request)
		s.Write(Bytes, 0, Bytes.Length)

		Dim Status As String = ReadLine(s), Length As Integer = -1, Chunked As Boolean
		Console.WriteLine("<<< " & Status)
		Dim Line As String = ReadLine(s)
		Do While Line <> ""
			If Line.StartsWith("Content-Length:") Then Length = CInt(Line.Substring(15))
			If Line = "Transfer-Encoding: chunked" Then Chunked = True
			Console.WriteLine("    " & Line)
			Line = ReadLine(s)
		Loop

		Dim Body As New StringBuilder()
		If Chunked Then
			' Each chunk is a hex size line, the data, then a CRLF; a size line of "1A" means 26
			' bytes. A size of 0 ends the loop, and the ReadLine after it takes the closing blank
			' line.
			Length = Convert.ToInt32(ReadLine(s), 16)
			Do While Length > 0
				Body.Append(ReadBytes(s, Length)) : ReadLine(s)
				Length = Convert.ToInt32(ReadLine(s), 16)
			Loop
			ReadLine(s)
		Else
			Body.Append(ReadBytes(s, Length))
		End If
		Console.WriteLine("    body: " & Body.ToString().TrimEnd())
	End Sub

	Function ReadLine(s As Stream) As String
		Dim Line As New StringBuilder()
		Dim b As Integer = s.ReadByte()
		' Stops at LF or at the end of the stream and drops CR, so both CRLF and LF endings work;
		' each byte becomes one char.
		Do While b >= 0 AndAlso b <> 10
			If b <> 13 Then Line.Append(ChrW(b))
			b = s.ReadByte()
		Loop
		Return Line.ToString()
	End Function

	Function ReadBytes(s As Stream, Count As Integer) As String
		Dim Buffer(Count - 1) As Byte, Done As Integer
		Do While Done < Count
			' Read can return fewer bytes than asked, hence the loop.
			Done += s.Read(Buffer, Done, Count - Done)
		Loop
		Return Encoding.UTF8.GetString(Buffer)
	End Function
End Module
