Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.MicroHttpd

Public Class WebServer
	Inherits HttpServer

	Protected mXmlServer As XmlServer = Nothing
	Protected mReqHistory(2) As String

	Protected mWebRootPath As String
	Public Property WebRootPath() As String
		Get
			Return mWebRootPath
		End Get
		Set(value As String)
			mWebRootPath = value
		End Set
	End Property

	Protected mDefaultPage As String = "index.html"
	Public Property DefaultPage() As String
		Get
			Return mDefaultPage
		End Get
		Set(value As String)
			mDefaultPage = value
		End Set
	End Property

	Public Property XmlServer() As XmlServer
		Get
			Return mXmlServer
		End Get
		Set(value As XmlServer)
			mXmlServer = value
		End Set
	End Property

	Protected mSSIExecMethods As New Dictionary(Of String, SSIExecMethodDelegate)
	Public Delegate Function SSIExecMethodDelegate() As String
	''' <summary>
	''' Dictionary.Add throws if the name is already registered.
	''' </summary>
	Public Sub AddSSIExecMethod(ExecMethodName As String, ExecMethod As SSIExecMethodDelegate)
		mSSIExecMethods.Add(ExecMethodName, ExecMethod)
	End Sub

	Protected mSSIExtensions As New List(Of String) From {".shtml", ".html"}
	''' <summary>
	''' Pages with this extension (given without its dot) also get directive expansion.
	''' </summary>
	Public Sub AddExtension(Extension As String)
		mSSIExtensions.Add("." & LCase(Extension))
	End Sub

	Public Sub New()
		Me.New(DEFAULT_HTTP_PORT_NUMBER)
	End Sub

	Public Sub New(Port As Integer)
		Me.New(Net.IPAddress.Any, Port)
	End Sub

	Public Sub New(LocalAddress As System.Net.IPAddress, Port As Integer)
		MyBase.New(LocalAddress, Port, "")
		' Nothing to do
	End Sub

	Protected Overrides Sub OnValidRequestReceived(
	 ByVal Client As Microhttpd.HttpClient,
	 ByVal Request As Microhttpd.HttpRequest
	 )
		MyBase.OnValidRequestReceived(Client, Request)
		' Now handle the request...
		Dim Method As String = Request.Method
		If Method = "GET" Then
			ProcessGetRequest(Client, Request)
		ElseIf Method = "POST" Then
			ProcessPostRequest(Client, Request)
		Else
			' Other verbs are only logged; no response is written here.
			Logger.Log(LogLevel.Warning, "Invalid request received: {0}", Request.Method)
		End If
	End Sub

	Protected Sub ProcessGetRequest(
	 client as HttpClient,
	 Request as HttpRequest
	)
		Dim webFilePath As String =
		 System.Net.WebUtility.UrlDecode(
		  Request.HttpFile
		 )

		' Leading slashes are stripped so Path.Combine does not treat the path as rooted and
		' discard the web root. An empty path or "/" serves the default page.
		Dim relPath As String = webFilePath.TrimStart(New Char() {"/"c})
		If relPath = "" Then relPath = mDefaultPage

		' Embedded resources are tried first, so an embedded page wins over a file of the same
		' name on disk.
		Dim webRootStream As System.IO.Stream = GetEmbeddedHtml(relPath)

		If webRootStream IsNot Nothing Then
			' We grabbed a stream from the embedded resources.
			ProcessRequest(Request, relPath, webRootStream)
		Else
			' There were no stream available from embedded
			' resources. Attempt to open a file stream for
			' the file specified.
			Dim fileName As String = IO.Path.Combine(mWebRootPath, relPath)
			Dim webFileStream As System.IO.FileStream = Nothing
			Try
				If IsInsideWebRoot(fileName) Then
					webFileStream = IO.File.Open(
						fileName,
						IO.FileMode.Open,
						IO.FileAccess.Read
						)
				Else
					webFileStream = Nothing
				End If
			Catch ex As Exception
				webFileStream = Nothing
			End Try

			If webFileStream IsNot Nothing Then
				' We grabbed a stream from the file system.
				ProcessRequest(Request, relPath, webFileStream)
			Else
				' There was no file stream. We failed to return
				' the requested file.
				Throw New HttpNotFoundException(String.Format(
						"/{0} not found.", relPath)
					)
			End If
		End If
	End Sub


	Private Function IsInsideWebRoot(fileName As String) As Boolean
		' An empty web root falls back to the process's current directory.
		Dim root As String = IO.Path.GetFullPath(
		 If(String.IsNullOrEmpty(mWebRootPath), ".", mWebRootPath))
		' The trailing separator keeps a sibling folder such as "C:\site2" from passing as
		' inside root "C:\site". A path like "C:\site\..\x.txt" resolves to "C:\x.txt" and is
		' refused. Case is ignored, as in Windows paths.
		root = root.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) &
		 IO.Path.DirectorySeparatorChar
		Dim fullName As String = IO.Path.GetFullPath(fileName)
		Return fullName.StartsWith(root, StringComparison.OrdinalIgnoreCase)
	End Function

	Protected Sub ProcessPostRequest(
	  client as HttpClient,
	  Request as HttpRequest
	)
		Try
			' Only a POST to the root path reaches the XML server. Any other path, or a
			' missing server, is logged and reported as not found.
			If System.Net.WebUtility.UrlDecode(
				Request.HttpFile) = "" Then
				If (mXmlServer IsNot Nothing) Then
					mXmlServer.ProcessPostRequest(client, Request)
				Else
					Throw New Exception(
					 "XML Server not defined"
					 )
				End If
			Else
				Throw New Exception(
				 "No known POST target"
				 )
			End If
		Catch ex As Exception
			Logger.Log(
			 LogLevel.Warning,
			 "Invalid POST received: {0}",
			 ex
			 )
			Throw New HttpNotFoundException(String.Format(
			 "/{0} not found.", Request.HttpFile)
			 )
		End Try
	End Sub


	Protected Sub ProcessRequest(
		ByVal Request As Microhttpd.HttpRequest,
		ByVal RelPath As String,
		ByVal s As System.IO.Stream
		)
		Dim Extension As String = IO.Path.GetExtension(RelPath)

		Request.Response.ContentType = ContentTypes.GetExtensionType(Extension)

		' Only pages with an SSI extension (.html, .shtml and those added by AddExtension) get
		' directive expansion. Everything else is streamed unchanged. The file or resource
		' stream is closed when the page is sent, or when sending it fails.
		Using s
			Select Case True
				Case mSSIExtensions.Contains(LCase(Extension))
					Request.Response.SendHeaders()
					Dim writer As New IO.StreamWriter(
			Request.Response.OpenHttpStream()
			)
					Dim reader As New IO.StreamReader(s)

					StreamSSI(reader, writer)

					writer.Flush()
					writer.Close()
				Case Else
					Request.Response.WriteHttpStream(
									s
									)
			End Select
		End Using
	End Sub

	Protected Sub StreamSSI(sr As IO.StreamReader, sw As IO.StreamWriter)
		' The whole page is read into memory before directives are replaced.
		Dim Page = sr.ReadToEnd
		Dim r As New Text.RegularExpressions.Regex(
		 "<!--#(?<cmd>[a-z_][a-z0-9_]*)\s*(?<args>.*)\s*-->",
		 Text.RegularExpressions.RegexOptions.IgnoreCase
		)

		Page = r.Replace(Page, AddressOf ReplaceSSI)
		sw.Write(Page)
	End Sub

	Private Function ReplaceSSI(m As Text.RegularExpressions.Match) As String
		Dim cmd As String = m.Groups("cmd").Value
		' args holds "cmd=<name>": Key is its key with the "=", args the name.
		Dim kv() As String = m.Groups("args").Value.Split(New Char() {"="c}, 2)
		Dim Key As String = kv(0).Trim & If(kv.Length > 1, "=", "")
		Dim args As String = If(kv.Length > 1, kv(1).Trim, "")
		Select Case LCase(cmd)
			Case "exec"
				' cmd=<foo>
				Select Case LCase(Key)
					Case "cmd="
						Dim execMethod As SSIExecMethodDelegate = Nothing
						If mSSIExecMethods.TryGetValue(args, execMethod) Then
							Return execMethod()
						Else
							Return m.Value & ""
						End If
					Case Else
						Return m.Value & ""
				End Select
			' Directives other than exec are left in the output as written.
			Case Else
				Return m.Value & ""
		End Select
	End Function

	Protected Function GetEmbeddedHtml(PageName As String) As System.IO.Stream
		' The resource prefix is computed once and then reused. For example, assembly "Cab
		' Svc" and page "index.html" give "Cab_Svc.index.html".
		Static resourceRoot As String = Nothing
		Try
			If resourceRoot Is Nothing Then
				resourceRoot = Reflection.Assembly.GetExecutingAssembly().GetName().Name.Replace(" "c, "_"c)
			End If

			Dim resourceName As String = resourceRoot & "." & PageName
			' This returns Nothing when no resource has that name, which sends the caller to
			' the disk.
			Return Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
		Catch ex As Exception
			' Something about this didn't work
			' right. Return Nothing so the caller
			' can handle it, maybe return a 404?
			Return Nothing
		End Try
	End Function

End Class
