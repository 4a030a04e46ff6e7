' Exercises ReaderRevolution step by step against a reader file named on the command line. After
' registering the four tag factories and configuring two antennas, Main waits for the connection
' event. It runs an inventory with two polls around ClearAntennaBuffer, stops it twice, and tries
' ReadTag with Nothing and WriteTag with an empty string. Tags from the first poll are then
' printed as PollInventoryResponse XML, and a second reader whose file does not exist shows the
' failure path.
Imports CabineTRACK_RFID_Service
Imports RenleTro.CabineTRACK.CALVENEX

''' <summary>
''' Drives ReaderRevolution against the reader stand-in (stubs/): the reader file given on the
''' command line is the reader. Prints what each step returns.
''' </summary>
Module Program
    Sub Main(Args As String())
        CALVENEX96Factory.Register()
        CALVENEXBayTagFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXPlacardFactory.Register()

        ' GetFullPath turns Args(0) into an absolute path; with no argument, Args(0) throws
        ' IndexOutOfRangeException.
        Dim Cfg As New ReaderConfiguration With {.FriendlyName = "Dock", .ReaderId = IO.Path.GetFullPath(Args(0))}
        Cfg.AntennaConfigList.Add(New AntennaConfig With {.AntennaId = 1})
        Cfg.AntennaConfigList.Add(New AntennaConfig With {.AntennaId = 2})
        Dim Rdr As New ReaderRevolution(Cfg, Nothing)
        Dim Connected As New ManualResetEvent(False)
        AddHandler Rdr.ConnectionStatusChanged, Sub(s, IsUp) If IsUp Then Connected.Set()
        Rdr.Enable()
        Rdr.Start()
        ' Waits at most ten seconds; the result is ignored, so the next line reports the state
        ' either way.
        Connected.WaitOne(10000)
        Console.WriteLine("Connected: {0}, SerialNumber: {1}", Rdr.IsConnected, Rdr.SerialNumber)

        Dim ErrMsg As String = Nothing
        Console.WriteLine("StartInventory(0): {0}", Rdr.StartInventory(0, ErrMsg))
        Thread.Sleep(600)
        Dim Tags As List(Of Reader.TagActivity) = Poll(Rdr)
        Console.WriteLine("ClearAntennaBuffer(1): {0}", Rdr.ClearAntennaBuffer(1, ErrMsg))
        Thread.Sleep(600)
        Poll(Rdr)
        Console.WriteLine("StopInventory: {0}", Rdr.StopInventory(ErrMsg))
        ' The second StopInventory runs on an inventory that is already stopped; ErrMsg is shared
        ' by the calls that follow.
        Console.WriteLine("StopInventory: {0} ""{1}""", Rdr.StopInventory(ErrMsg), ErrMsg)
        Console.WriteLine("ReadTag: {0} ""{1}""", Rdr.ReadTag(Nothing, ErrMsg), ErrMsg)
        Console.WriteLine("WriteTag: {0} ""{1}""", Rdr.WriteTag("", ErrMsg), ErrMsg)
        ' GetRange(2, 2) takes the third and fourth tags of the first poll and throws
        ' ArgumentException if it returned fewer than four.
        Console.WriteLine(New PollInventoryResponse(Cfg.FriendlyName, True, Tags.GetRange(2, 2), 0).XmlSerialize())
        Rdr.Stop(5000)

        Dim Missing As New ReaderRevolution(New ReaderConfiguration With {.ReaderId = Cfg.ReaderId & ".missing"}, Nothing)
        Missing.Enable()
        Missing.Start()
        Thread.Sleep(500)
        Console.WriteLine("Missing reader file: Connected: {0}, StartInventory(0): {1} ""{2}""", Missing.IsConnected, Missing.StartInventory(0, ErrMsg), ErrMsg)
        Missing.Stop(0)
    End Sub

    Function Poll(Rdr As Reader) As List(Of Reader.TagActivity)
        Dim Tags As List(Of Reader.TagActivity) = Nothing
        Dim Remaining As Integer, ErrMsg As String = Nothing
        Console.WriteLine("PollInventory(100): {0}", Rdr.PollInventory(100, Tags, Remaining, ErrMsg))
        For Each Tag As Reader.TagActivity In Tags
            Console.WriteLine("  antenna {0}  {1,-16}  {2}", Tag.Antenna, Tag.EPCTag.GetType().Name, Tag.EPC)
        Next
        Console.WriteLine("  RemainingCount: {0}", Remaining)
        Return Tags
    End Function
End Module
