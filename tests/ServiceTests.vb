' Exercises the service layer end to end. A Manager subclass fills the protected configuration,
' licence, history and reader-manager fields in memory, so requests can go straight to the XML
' request handler or over a real socket. A Web subclass runs the SSI expander over in-memory
' streams. Reader tests start the real reader manager against the sample reader file and poll
' until it connects. Tests that open a listener or reader stop it in a Finally block, and the
' network tests use fixed ports 14291 and 14292, which must be free.
Imports System.Net
Imports CabineTRACK_RFID_Service

Public Class ServiceTests

    ''' <summary>
    ''' Holds what InitManager sets up, built from the configuration and licence given here
    ''' rather than from the files under AppDataPath.
    ''' </summary>
    Private Class Manager
        Inherits ServiceManager

        ''' <summary>
        ''' Fills the fields a file-based start-up would fill, in dependency order: the reader
        ''' manager comes last because it needs both the reader list and the licence's reader
        ''' entries. Reader i gets the friendly name "R" &amp; i, so the first id is addressed as
        ''' R0. With no licence given, a new License is used, and the tests rely on it leaving R0
        ''' unlicensed.
        ''' </summary>
        Public Sub New(ReaderIds As String(), Optional Lic As License = Nothing)
            mConfiguration = New CabineTRACKRFIDServiceConfig
            For i As Integer = 0 To ReaderIds.Length - 1
                mConfiguration.ReaderConfigList.Add(New ReaderConfiguration With {.FriendlyName = "R" & i, .ReaderId = ReaderIds(i)})
            Next
            mReaderLicense = If(Lic, New License)
            mMsgHistory = New List(Of String)
            mReaderMgr = New ReaderManager(mConfiguration.ReaderConfigList, mReaderLicense.LicensedReaders)
        End Sub

        ''' <summary>
        ''' Calls the XML request handler directly with no sender, then deserialises whatever the
        ''' handler wrote into the ByRef response string; no socket or port is involved.
        ''' </summary>
        Public Function Send(ReqXml As String) As XmlResponse
            Dim RspXml As String = Nothing
            mXmlServer_XmlRequest(Nothing, "test", ReqXml, RspXml)
            Return CType(XmlMessage.XmlDeserialize(RspXml), XmlResponse)
        End Function

        ''' <summary>
        ''' Starts a real listener whose requests reach the same handler Send uses; the caller must
        ''' Stop the returned server.
        ''' </summary>
        Public Function ServeXml(Port As Integer) As XmlServer
            mXmlServer = New XmlServer(Port)
            AddHandler mXmlServer.XmlRequest, AddressOf mXmlServer_XmlRequest
            mXmlServer.Start()
            Return mXmlServer
        End Function

        Public Sub Shutdown()
            ShutdownManager()
        End Sub

        Public Function StatusRows() As String
            ' Joins the reader status rows and then the message history rows, so one string can be
            ' searched for either.
            Return SSIMethod_GetReaderStatusTableEntries() & SSIMethod_GetMessageHistoryTableEntries()
        End Function

        Public ReadOnly Property Readers As ReaderManager
            Get
                Return mReaderMgr
            End Get
        End Property

        Public Function ReadConfig(Path As String, ByRef Cfg As CabineTRACKRFIDServiceConfig) As Boolean
            Return ReadConfigurationFile(Path, Cfg)
        End Function
    End Class

    Private Class Web
        Inherits WebServer

        ''' <summary>
        ''' Known is registered on every call, before expansion. StreamSSI writes into w, and the
        ''' Flush is needed because StreamWriter buffers; without it ms could still be empty when
        ''' ToArray runs.
        ''' </summary>
        Public Function Expand(Page As String) As String
            AddSSIExecMethod("Known", Function() "<b>known</b>")
            Dim ms As New MemoryStream
            Dim w As New StreamWriter(ms)
            StreamSSI(New StreamReader(New MemoryStream(Text.Encoding.UTF8.GetBytes(Page))), w)
            w.Flush()
            Return Text.Encoding.UTF8.GetString(ms.ToArray())
        End Function
    End Class

    ''' <summary>The stand-in's reader file, from tests/bin/Debug/net48.</summary>
    Private Shared ReadOnly SampleReader As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "sample.reader"))

    <Fact>
    Public Sub EchoIsAnsweredOverTheXmlPort()
        Dim xs As XmlServer = New Manager(New String() {}).ServeXml(14291)
        Try
            Using wc As New WebClient
                ' UploadString sends a POST, which reaches the XML handler; the echo must return
                ' the same text.
                Dim rsp = TryCast(XmlMessage.XmlDeserialize(wc.UploadString("http://127.0.0.1:14291/", "<EchoRequest><Text>hello</Text></EchoRequest>")), EchoResponse)
                Assert.True(rsp.Success)
                Assert.Equal("hello", rsp.Text)
                ' A plain GET is not an XML request. WebClient throws on a non-success status, so
                ' the status code is read from the response attached to the exception.
                Dim ex = Assert.Throws(Of WebException)(Function() wc.DownloadString("http://127.0.0.1:14291/"))
                Assert.Equal(HttpStatusCode.NotImplemented, CType(ex.Response, HttpWebResponse).StatusCode)
            End Using
        Finally
            xs.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub MalformedOrResponseDocumentsAreInvalidRequests()
        Dim mgr As New Manager(New String() {})
        ' A truncated document and a well-formed document of response type must both give the same
        ' ErrorResponse text.
        For Each doc In {"<EchoRequest><Text>", "<EchoResponse><Success>true</Success></EchoResponse>"}
            Dim rsp = mgr.Send(doc)
            Assert.IsType(Of ErrorResponse)(rsp)
            Assert.False(rsp.Success)
            Assert.Equal("Invalid XmlRequest.", rsp.ErrMsg)
        Next
    End Sub

    <Fact>
    Public Sub ReaderRequestsNeedAConfiguredLicensedReader()
        Dim mgr As New Manager(New String() {SampleReader})
        ' Each request is built with a placeholder name that the loop overwrites, so the
        ' constructor argument never reaches the handler.
        Dim Requests = New XmlRequest() {New ReadTagRequest("{0}"), New WriteTagRequest("{0}", "00"), New StartInventoryRequest("{0}", 1),
                                         New PollInventoryRequest("{0}", 10), New ClearAntennaBufferRequest("{0}", 1), New StopInventoryRequest("{0}")}
        For Each Req As ReaderRequest In Requests
            For Each Name In {"R0", "Nope"}
                Req.ReaderName = Name
                Dim rsp = mgr.Send(Req.XmlSerialize())
                Assert.False(rsp.Success)
                ' R0 is configured but absent from the default licence, so it fails the licence
                ' check; Nope fails earlier, at the configuration lookup.
                Assert.Equal(If(Name = "R0", "Configured reader not found in license.", "Configured reader not found."), rsp.ErrMsg)
            Next
        Next
        ' The reader manager was never started here, so the reader row shows DISCONNECTED as well
        ' as UNLICENSED. The history rows show the requests with their angle brackets escaped.
        Dim rows = mgr.StatusRows()
        Assert.Contains("<td>DISCONNECTED</td>", rows)
        Assert.Contains("<td>UNLICENSED</td>", rows)
        Assert.Contains("[&lt;Req&gt;", rows)
    End Sub

    <Fact>
    Public Sub ALicenceEntryWithAnotherKeyDoesNotLicenseTheConnectedReader()
        Dim Lic As New License
        ' The entry matches the reader by id, but the test expects its key to leave the reader
        ' unlicensed even after the reader reports a serial number.
        Lic.LicensedReaders.Add(New ReaderLicense With {.SerialNumber = "001625123456", .ID = SampleReader, .LicenseKey = "0123456789ABCDEF"})
        Dim mgr As New Manager(New String() {SampleReader}, Lic)
        mgr.Readers.Start()
        Try
            Dim Rdr = mgr.Readers.FindReader("R0")
            ' Start returns before the connection is made, so this polls up to 100 × 100 ms, about
            ' ten seconds, for a connection and a serial number.
            For i As Integer = 1 To 100
                If Rdr.IsConnected AndAlso Rdr.SerialNumber IsNot Nothing Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.True(Rdr.IsConnected)
            Assert.Equal("Configured reader not found in license.", mgr.Send(New StopInventoryRequest("R0").XmlSerialize()).ErrMsg)
            Dim rows = mgr.StatusRows()
            Assert.Contains("<td>CONNECTED</td>", rows)
            Assert.Contains("<td>UNLICENSED</td>", rows)
        Finally
            ' Stops the reader with a 1000 timeout even when an assertion fails, so no reader
            ' keeps running into later tests.
            mgr.Readers.Stop(1000)
        End Try
    End Sub

    <Fact>
    Public Sub ShutdownAfterAStartThatFailedBeforeTheServersDoesNotThrow()
        ' Only the reader manager is started; the XML and web servers are never created, and that
        ' is the state Shutdown must tolerate.
        Dim mgr As New Manager(New String() {SampleReader})
        mgr.Readers.Start()
        mgr.Shutdown()
    End Sub

    <Fact>
    Public Sub SsiExecExpandsKnownNamesAndLeavesUnknownOnes()
        ' The unknown directive and the line break must pass through unchanged.
        Dim page = New Web().Expand("a <!--#exec cmd=Known --> b" & vbLf & "<!--#exec cmd=Unknown -->")
        Assert.Equal("a <b>known</b> b" & vbLf & "<!--#exec cmd=Unknown -->", page)
    End Sub

    ''' <summary>
    ''' Uses a raw socket rather than WebClient for two reasons: the status line and headers can be
    ''' checked as text, and a path such as /../secret.txt is sent verbatim, where System.Uri would
    ''' remove the dot segments. ReadToEnd returns only once the server closes the connection.
    ''' </summary>
    Private Shared Function RawGet(Port As Integer, Path As String) As String
        Using c As New Sockets.TcpClient("127.0.0.1", Port)
            Dim b = Text.Encoding.ASCII.GetBytes("GET " & Path & " HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf)
            c.GetStream().Write(b, 0, b.Length)
            Return New StreamReader(c.GetStream()).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub StatusPageExpandsItsDirectivesAndServesOnlyFilesUnderTheWebRoot()
        ' A fresh directory per run. secret.txt sits one level above the web root, to test that
        ' request paths cannot climb out of it.
        Dim root = Path.Combine(Path.GetTempPath(), "web-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "html"))
        IO.File.WriteAllText(Path.Combine(root, "html", "site.css"), "body{}")
        IO.File.WriteAllText(Path.Combine(root, "secret.txt"), "secret")
        Dim ws As New WebServer(14292) With {.WebRootPath = Path.Combine(root, "html")}
        ' Registers the three exec names the page expands, with fixed outputs that the assertions
        ' below look for.
        ws.AddSSIExecMethod("GetSiteLicenseId", Function() "N/A")
        ws.AddSSIExecMethod("GetReaderStatusTableEntries", Function() "<tr><td>R0</td></tr>")
        ws.AddSSIExecMethod("GetMessageHistoryTableEntries", Function() "<tr><td>history</td></tr>")
        ws.Start()
        Try
            Dim page = RawGet(14292, "/")
            ' The root path serves the expanded page, and no exec directive may remain in it.
            Assert.StartsWith("HTTP/1.1 200", page)
            Assert.Contains("N/A", page)
            Assert.Contains("<tr><td>R0</td></tr>", page)
            Assert.Contains("<tr><td>history</td></tr>", page)
            Assert.DoesNotContain("<!--#exec", page)
            Dim css = RawGet(14292, "/site.css")
            Assert.Contains("Content-Type: text/css", css)
            Assert.EndsWith("body{}", css)
            IO.File.WriteAllText(Path.Combine(root, "html", "site.css"), "body{}") ' the served file is closed
            ' The traversal request must get 404 instead of the file above the web root.
            Assert.StartsWith("HTTP/1.1 404", RawGet(14292, "/../secret.txt"))
        Finally
            ws.Stop()
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub AMissingConfigurationIsCreatedWithDefaultsAndAnUnreadableOneFails()
        ' The directory does not exist yet; the Finally block deletes it, so ReadConfig must
        ' create it along with a default file.
        Dim dir = Path.Combine(Path.GetTempPath(), "svc-" & Guid.NewGuid.ToString("N"))
        Dim file = Path.Combine(dir, "CabineTRACKRFIDServiceConfig.xml")
        Dim mgr As New Manager(New String() {})
        Dim cfg As CabineTRACKRFIDServiceConfig = Nothing
        Try
            Assert.True(mgr.ReadConfig(file, cfg))
            ' The default XML port of 14220 is read back, and web port 80 is written into the
            ' file.
            Assert.Equal(14220, cfg.XmlServicePort)
            Assert.Contains("<WebServicePort>80</WebServicePort>", IO.File.ReadAllText(file))
            ' Truncated XML makes the next read return False instead of throwing.
            IO.File.WriteAllText(file, "<CabineTRACKRFIDServiceConfig><XmlServicePort>x")
            Assert.False(mgr.ReadConfig(file, cfg))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
