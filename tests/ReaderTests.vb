' Tests ReaderRevolution in two ways. StartReader points a configuration's ReaderId at a reader
' file and enables and starts the reader. It then blocks until ConnectionStatusChanged reports the
' link up or the wait ends. Those tests run inventories against the simulated reader, whose field
' is read every 250 ms, and drain results through Poll. FedReader never connects: Feed pushes tag
' activity straight into HandleInventory, so queueing rules are tested without timing. The shared
' constructor registers the four CALVENEX factories once, before any test in the class runs.
Imports System.Threading
Imports CabineTRACK_RFID_Service
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX

''' <summary>
''' ReaderRevolution driven directly (no licence key anywhere) against the reader stand-in, whose
''' reader file tests/data/reader/two-antennas.reader holds a CALVENEX96 and a plain EPC on each of
''' antennas 1 and 2 and a CALVENEXEmployee on antenna 1.
''' </summary>
Public Class ReaderTests

    ''' <summary>A reader never started, whose tag handling is fed by the test.</summary>
    Private Class FedReader
        Inherits ReaderRevolution

        Public Sub New()
            ' An empty configuration; this reader is never enabled or started.
            MyBase.New(New ReaderConfiguration, Nothing)
        End Sub

        Public Sub Feed(Antenna As Integer, Tag As EPCEncoding)
            ' Each Feed is one inventory report holding one TagActivity, with RSSI -50, seen count
            ' 1 and both timestamps set to now.
            HandleInventory(New List(Of TagActivity) From {New TagActivity(Tag, Antenna, -50, Date.UtcNow, Date.UtcNow, 1)})
        End Sub

        Public Shared Function Plain(LastWord As UInt16) As EPCEncoding
            ' Plain(7) gives PC 3000 and six 16-bit words ending in 7, which the tests expect
            ' rendered as "3000:" followed by 24 hex digits ending in 7.
            Return New RawEPCTag(&H3000US, New UInt16() {0, 0, 0, 0, 0, LastWord})
        End Function
    End Class

    ''' <summary>
    ''' Resolved from the test binaries' folder, three levels up, into data/reader.
    ''' </summary>
    Private Shared ReadOnly ReaderFile As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "data", "reader", "two-antennas.reader"))

    Shared Sub New()
        CALVENEX96Factory.Register()
        CALVENEXBayTagFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXPlacardFactory.Register()
    End Sub

    ''' <summary>Enabled and started on File, antennas 1 and 2 configured; waits for the connection.</summary>
    Private Shared Function StartReader(File As String, Optional WaitMs As Integer = 10000, Optional RxSensitivity2 As Integer = -80) As ReaderRevolution
        ' ReaderId is a file path because the simulated reader's connection reads its settings
        ' from that file.
        Dim Cfg As New ReaderConfiguration With {.FriendlyName = "Dock", .ReaderId = File}
        Cfg.AntennaConfigList.Add(New AntennaConfig With {.AntennaId = 1})
        ' Antenna 2 takes the caller's receive sensitivity: -80 dBm by default, and -90 in the
        ' test that expects the inventory spec to fail.
        Cfg.AntennaConfigList.Add(New AntennaConfig With {.AntennaId = 2, .RxSensitivity_dBm = RxSensitivity2})
        Dim Rdr As New ReaderRevolution(Cfg, Nothing)
        Dim Connected As New ManualResetEvent(False)
        AddHandler Rdr.ConnectionStatusChanged, Sub(s, IsUp) If IsUp Then Connected.Set()
        Rdr.Enable()
        Rdr.Start()
        ' The wait's result is ignored, so a reader that never connects is still returned after
        ' WaitMs. The missing-file test uses 500 ms for this.
        Connected.WaitOne(WaitMs)
        Return Rdr
    End Function

    Private Shared Function Poll(Rdr As Reader, Optional MaxTags As Integer = 100) As List(Of Reader.TagActivity)
        Dim Tags As List(Of Reader.TagActivity) = Nothing
        Dim Remaining As Integer, ErrMsg As String = Nothing
        ' Returns at most MaxTags tags; Remaining and ErrMsg are dropped.
        Assert.True(Rdr.PollInventory(MaxTags, Tags, Remaining, ErrMsg))
        Return Tags
    End Function

    ''' <summary>"antenna class" for each polled tag that is not an employee badge.</summary>
    Private Shared Function NonEmployees(Tags As List(Of Reader.TagActivity)) As String()
        ' Badges are left out because one is queued on every read, so their count depends on
        ' timing. Sorting makes the result comparable with a fixed array.
        Return Tags.Where(Function(t) Not TypeOf t.EPCTag Is CALVENEXEmployee).Select(Function(t) t.Antenna & " " & t.EPCTag.GetType().Name).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ConnectsAndReportsTheSerialNumberFromTheMac()
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile)
        Try
            Assert.True(Rdr.IsConnected)
            ' The expected serial is the reader file's MAC bytes as uppercase hex with no
            ' separators.
            Assert.Equal("001625ABCDEF", Rdr.SerialNumber)
        Finally
            Rdr.Stop(5000)
        End Try
    End Sub

    <Fact>
    Public Sub MissingReaderFileStaysDisconnected()
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile & ".missing", 500)
        Try
            Dim ErrMsg As String = Nothing
            Assert.False(Rdr.IsConnected)
            Assert.False(Rdr.StartInventory(0, ErrMsg))
            Assert.Equal("The reader is not connected.", ErrMsg)
            ErrMsg = Nothing
            ' Run on a task with a 5 s limit, so a hang fails the test instead of blocking it.
            Dim Clear = Tasks.Task.Run(Function() Rdr.ClearAntennaBuffer(1, ErrMsg))
            Assert.True(Clear.Wait(5000))
            Assert.False(Clear.Result)
            Assert.Equal("The reader is not connected.", ErrMsg)
        Finally
            Rdr.Stop(0)
        End Try
    End Sub

    <Fact>
    Public Sub StartInventoryFailsWhenTheSpecCannotBeBuilt()
        ' The inventory runs on a task so that a hang fails the test after 5 s.
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile, RxSensitivity2:=-90)
        Try
            Dim ErrMsg As String = Nothing
            Dim Start = Tasks.Task.Run(Function() Rdr.StartInventory(0, ErrMsg))
            Assert.True(Start.Wait(5000))
            Assert.False(Start.Result)
            Assert.StartsWith("Unknown exception occurred", ErrMsg)
        Finally
            Rdr.Stop(5000)
        End Try
    End Sub

    <Fact>
    Public Sub PollReturnsDecodedTagsOncePerAntennaAndTheBadgeOnEveryRead()
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile)
        Try
            Dim ErrMsg As String = Nothing
            Assert.True(Rdr.StartInventory(0, ErrMsg))
            ' 700 ms covers about three 250 ms read cycles, so each tag has been read several
            ' times.
            Thread.Sleep(700)
            Dim Tags As New List(Of Reader.TagActivity)
            Dim Remaining As Integer
            ' At least six entries are queued (four tags plus at least two badges). Taking 2
            ' leaves Remaining at 4 or more.
            Assert.True(Rdr.PollInventory(2, Tags, Remaining, ErrMsg))
            Assert.Equal(2, Tags.Count)
            Assert.True(Remaining >= 4)
            Tags.AddRange(Poll(Rdr))

            ' Every non-badge tag appears exactly once per antenna, though it was read on each
            ' cycle.
            Assert.Equal({"1 CALVENEX96", "1 RawEPCTag", "2 CALVENEX96", "2 RawEPCTag"}, NonEmployees(Tags))
            Assert.Contains(Tags, Function(t) t.EPC = "urn:mellelio:tag:calvenex-96:2.3.X123456789012.7.255.31.1.2031-12-31.3.16383" AndAlso t.Antenna = 2)
            Assert.Contains(Tags, Function(t) t.EPC = "3000:000000000000000000000001" AndAlso t.Antenna = 1)
            Dim Badges = Tags.Where(Function(t) TypeOf t.EPCTag Is CALVENEXEmployee).ToList()
            ' The badge is queued once per read, so several cycles give at least two.
            Assert.True(Badges.Count >= 2)
            Assert.All(Badges, Sub(t) Assert.Equal(1, t.Antenna))
        Finally
            Rdr.Stop(5000)
        End Try
    End Sub

    <Fact>
    Public Sub InventoryKeepsReadingUntilStopped()
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile)
        Try
            Dim ErrMsg As String = Nothing
            Assert.True(Rdr.StartInventory(0, ErrMsg))
            ' The first poll drains the queue. The second can only be non-empty if reads went on
            ' after 2.5 s.
            Thread.Sleep(2500)
            Poll(Rdr)
            Thread.Sleep(600)
            Assert.NotEmpty(Poll(Rdr)) ' the badge comes on every read
        Finally
            Rdr.Stop(5000)
        End Try
    End Sub

    <Fact>
    Public Sub ClearAntennaBufferLetsOnlyThatAntennasTagsComeAgain()
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile)
        Try
            Dim ErrMsg As String = Nothing
            Assert.True(Rdr.StartInventory(0, ErrMsg))
            Thread.Sleep(500)
            Assert.Equal(4, NonEmployees(Poll(Rdr)).Length)
            ' Clearing antenna 1 lets its tags be queued again, while antenna 2's stay suppressed.
            Assert.True(Rdr.ClearAntennaBuffer(1, ErrMsg))
            Thread.Sleep(500)
            Assert.Equal({"1 CALVENEX96", "1 RawEPCTag"}, NonEmployees(Poll(Rdr)))
        Finally
            Rdr.Stop(5000)
        End Try
    End Sub

    <Fact>
    Public Sub SecondStopReportsInventoryWasNotRunning()
        Dim Rdr As ReaderRevolution = StartReader(ReaderFile)
        Try
            Dim ErrMsg As String = Nothing
            Assert.True(Rdr.StartInventory(0, ErrMsg))
            Assert.True(Rdr.StopInventory(ErrMsg))
            Assert.Equal("", ErrMsg)
            ' A second stop still returns True; only the message shows nothing was running.
            Assert.True(Rdr.StopInventory(ErrMsg))
            Assert.Equal("Inventory was not running.", ErrMsg)
        Finally
            Rdr.Stop(5000)
        End Try
    End Sub

    <Fact>
    Public Sub ReadTagAndWriteTagAreNotImplemented()
        Dim Rdr As New FedReader
        Dim ErrMsg As String = Nothing
        Assert.False(Rdr.ReadTag(Nothing, ErrMsg))
        Assert.Equal("Not implemented.", ErrMsg)
        ErrMsg = Nothing
        Assert.False(Rdr.WriteTag("3000:000000000000000000000001", ErrMsg))
        Assert.Equal("Not implemented.", ErrMsg)
    End Sub

    <Fact>
    Public Sub PollInventoryResponseSerialisesEachTagsEpcAndAntenna()
        Dim Rdr As New FedReader
        Rdr.Feed(2, New CALVENEXEmployee("AB12"))
        Rdr.Feed(1, FedReader.Plain(7))
        Dim Xml As String = New PollInventoryResponse("Dock", True, Poll(Rdr), 0).XmlSerialize()
        Assert.Matches("<EPC>urn:mellelio:tag:calvenex-employee:1\.1\.AB12</EPC>\s*<Antenna>2</Antenna>", Xml)
        Assert.Matches("<EPC>3000:000000000000000000000007</EPC>\s*<Antenna>1</Antenna>", Xml)
    End Sub

    <Fact>
    Public Sub SameEpcIsQueuedOncePerAntenna()
        Dim Rdr As New FedReader
        Rdr.Feed(1, FedReader.Plain(1))
        Rdr.Feed(1, FedReader.Plain(1))
        Rdr.Feed(2, FedReader.Plain(1))
        Rdr.Feed(1, FedReader.Plain(2))
        ' A repeat on the same antenna is dropped, and the same EPC on another antenna is kept.
        ' Tags come out in arrival order.
        Assert.Equal({"1 3000:000000000000000000000001", "2 3000:000000000000000000000001", "1 3000:000000000000000000000002"},
                     Poll(Rdr).Select(Function(t) t.Antenna & " " & t.EPC).ToArray())
        Rdr.Feed(2, FedReader.Plain(1))
        ' Suppression outlasts polling: antenna 2's EPC is still not queued again.
        Assert.Empty(Poll(Rdr))
    End Sub

    <Fact>
    Public Sub EmployeeBadgeIsQueuedOnEveryReport()
        Dim Rdr As New FedReader
        For i As Integer = 1 To 3
            Rdr.Feed(1, New CALVENEXEmployee("AB12"))
        Next
        ' Each of the three identical badge reports is queued.
        Assert.Equal(3, Poll(Rdr).Count)
    End Sub

    <Fact>
    Public Sub PollingWhileTagsAreQueuedLosesNone()
        Dim Rdr As New FedReader
        ' Feeds on another thread while the test thread polls, so queueing and polling run
        ' concurrently.
        Dim Feeder As New Thread(Sub()
                                     For i As Integer = 1 To 200000
                                         Rdr.Feed(1, New CALVENEXEmployee("AB12"))
                                     Next
                                 End Sub)
        Feeder.Start()
        Dim Count As Integer = 0
        While Feeder.IsAlive
            Count += Poll(Rdr).Count
        End While
        ' The final poll, allowed 200000 tags, collects whatever remained after the feeder ended.
        ' The exact sum shows no tag was lost or counted twice.
        Assert.Equal(200000, Count + Poll(Rdr, 200000).Count)
    End Sub

End Class
