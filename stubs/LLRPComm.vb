' STAND-IN for the Impinj Speedway Revolution reader device and its LLRP library (not the real library):
' LLRPComm "connects" to a reader simulated in-process. The reader id is the path of a plain reader file
' (see stubs/sample.reader); the simulated reader keeps a reader's state and answers from it and the file.

Imports RenleTro.RFID.Impinj.LLRP

Namespace RenleTro.RFID.EPCglobal.LLRP

    ''' <summary>The link to one reader.</summary>
    Public Class LLRPComm
        Private mReader As SimulatedReader
        Protected mLastStatus As New LLRPStatus(StatusCode.M_Success, "")

        ''' <summary>One RO_ACCESS_REPORT from the reader, raised on the reader's own thread.</summary>
        Public Event OnRoAccessReportReceived(ByVal sender As LLRPComm, ByVal report As RO_ACCESS_REPORT)
        Public Event OnReaderEventNotification(ByVal sender As LLRPComm, ByVal data As ReaderEventNotificationData)
        ''' <summary>Never raised: nothing asks the reader for keep-alives.</summary>
        Public Event OnKeepAliveMessage(ByVal sender As LLRPComm)

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mReader IsNot Nothing
            End Get
        End Property

        ''' <summary>The status of the last call; never Nothing.</summary>
        Public ReadOnly Property LastStatus As LLRPStatus
            Get
                Return mLastStatus
            End Get
        End Property

        ''' <summary>Connects to the reader whose reader file is at the path readerId.</summary>
        Public Function Connect(ByVal readerId As String) As Boolean
            Close()
            Try
                mReader = New SimulatedReader(Me, File.ReadAllLines(readerId))
                mLastStatus = New LLRPStatus(StatusCode.M_Success, "")
            Catch ex As Exception
                mLastStatus = New LLRPStatus(StatusCode.R_DeviceError, "Cannot connect to reader " & readerId & ": " & ex.Message)
            End Try
            Return IsConnected
        End Function

        ''' <summary>Ends the connection (the reader stops reading); Connect may follow.</summary>
        Public Sub Close()
            Dim reader As SimulatedReader = mReader
            mReader = Nothing
            If reader IsNot Nothing Then reader.StopRun()
        End Sub

        ''' <summary>
        ''' Sends request and returns True when the reader answered. The reply goes to response when it
        ''' is a T; an ERROR_MESSAGE reply goes to errorMessage instead.
        ''' </summary>
        Public Function SendMessage(Of T As Message)(ByVal request As Message, ByRef response As T, ByRef errorMessage As ERROR_MESSAGE) As Boolean
            Dim reply As Message = Nothing
            Ask(Function(r) r.Handle(request, reply))
            errorMessage = TryCast(reply, ERROR_MESSAGE)
            response = If(errorMessage Is Nothing, TryCast(reply, T), Nothing)
            Return reply IsNot Nothing
        End Function

        ''' <summary>Runs one reader operation, keeps its status in LastStatus and tells whether it succeeded.</summary>
        Friend Function Ask(ByVal operation As Func(Of SimulatedReader, LLRPStatus)) As Boolean
            Dim reader As SimulatedReader = mReader
            If reader Is Nothing Then
                mLastStatus = New LLRPStatus(StatusCode.R_DeviceError, "Not connected to a reader.")
            Else
                mLastStatus = operation(reader)
            End If
            Return mLastStatus.StatusCode = StatusCode.M_Success
        End Function

        Friend Sub Report(ByVal report As RO_ACCESS_REPORT)
            RaiseEvent OnRoAccessReportReceived(Me, report)
        End Sub

        Friend Sub Notify(ByVal data As ReaderEventNotificationData)
            RaiseEvent OnReaderEventNotification(Me, data)
        End Sub
    End Class

    ''' <summary>
    ''' The simulated reader behind one connection. Its reader file has one line each (# starts a comment):
    ''' mac 00:16:25:12:34:56 | antennas 4 | port 3 disconnected | txpower dBm... | rxsens dBm... (or a
    ''' range "from..to [step s]") | tag antenna PC-hex EPC-words-hex.
    ''' </summary>
    Friend Class SimulatedReader
        ''' <summary>How often the reader reads its field while an ROSpec is active.</summary>
        Private Const READ_INTERVAL_MS As Int32 = 250
        ''' <summary>The peak RSSI the simulated field gives every read.</summary>
        Private Const PEAK_RSSI_DBM As SByte = -50
        Private Shared ReadOnly UNIX_EPOCH As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        Private Class Tag
            Public Antenna As UInt16
            Public PC As UInt16
            Public EPC As UInt16()
        End Class

        Protected mComm As LLRPComm
        ' from the reader file
        Protected mMac As New List(Of Byte)
        Protected mAntennas As UInt16 = 4
        Protected mDisconnectedPorts As New HashSet(Of UInt16)
        Protected mTxPower As New List(Of UInt16)   ' dBm × 100; table index = position + 1
        Protected mRxSens As New List(Of UInt16)    ' dBm + 80; table index = position + 1
        Private mTags As New List(Of Tag)
        ' reader state
        Protected mExtensionsEnabled As Boolean = False
        Protected mEnabledEvents As New HashSet(Of NotificationEventType)
        Protected mROSpecs As New Dictionary(Of UInt32, ROSpec)
        Protected mRunSpec As ROSpec
        Protected mRunStop As ManualResetEvent
        Protected mRunThread As Thread

        ''' <summary>Reads the reader file's lines; a malformed line throws, naming the line.</summary>
        Public Sub New(ByVal comm As LLRPComm, ByVal lines As String())
            mComm = comm
            For n As Integer = 0 To lines.Length - 1
                Dim w As String() = lines(n).Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If w.Length = 0 Then Continue For
                Try
                    Select Case w(0)
                        Case "mac"
                            mMac.AddRange(w(1).Split(":"c, "-"c).Select(Function(b) Convert.ToByte(b, 16)))
                        Case "antennas"
                            mAntennas = UShort.Parse(w(1))
                        Case "port"
                            If w(2) = "disconnected" Then
                                mDisconnectedPorts.Add(UShort.Parse(w(1)))
                            ElseIf w(2) = "connected" Then
                                mDisconnectedPorts.Remove(UShort.Parse(w(1)))
                            Else
                                Throw New FormatException("'connected' or 'disconnected' expected")
                            End If
                        Case "txpower"
                            mTxPower.AddRange(Table(w).Select(Function(dBm) CUShort(Math.Round(dBm * 100))))
                        Case "rxsens"
                            mRxSens.AddRange(Table(w).Select(Function(dBm) CUShort(dBm + 80)))
                        Case "tag"
                            Dim hex As String = String.Concat(w.Skip(3))
                            If hex.Length = 0 OrElse hex.Length Mod 4 <> 0 Then Throw New FormatException("EPC must be whole 16-bit words")
                            mTags.Add(New Tag With {.Antenna = UShort.Parse(w(1)), .PC = Convert.ToUInt16(w(2), 16),
                                                   .EPC = Enumerable.Range(0, hex.Length \ 4).Select(Function(i) Convert.ToUInt16(hex.Substring(i * 4, 4), 16)).ToArray()})
                        Case Else
                            Throw New FormatException("unknown line")
                    End Select
                Catch ex As Exception
                    Throw New FormatException(String.Format("line {0}: {1}", n + 1, ex.Message))
                End Try
            Next
        End Sub

        ''' <summary>The dBm values of a txpower or rxsens line: a list, or "from..to [step s]" (step 1 by default).</summary>
        Private Shared Function Table(ByVal w As String()) As List(Of Double)
            Dim inv As IFormatProvider = Globalization.CultureInfo.InvariantCulture
            If Not w(1).Contains("..") Then Return w.Skip(1).Select(Function(s) Double.Parse(s, inv)).ToList()
            Dim ends As String() = w(1).Split(New String() {".."}, StringSplitOptions.None)
            Dim first As Double = Double.Parse(ends(0), inv)
            Dim stepSize As Double = If(w.Length > 3 AndAlso w(2) = "step", Double.Parse(w(3), inv), 1.0)
            Dim count As Integer = CInt(Math.Floor((Double.Parse(ends(1), inv) - first) / stepSize + 0.000001)) + 1
            Return Enumerable.Range(0, count).Select(Function(i) first + i * stepSize).ToList()
        End Function

        Private Shared Function Success() As LLRPStatus
            Return New LLRPStatus(StatusCode.M_Success, "")
        End Function

        Private Shared Function Fail(ByVal code As StatusCode, ByVal description As String) As LLRPStatus
            Return New LLRPStatus(code, description)
        End Function

        ''' <summary>Every parameter in params and, depth first, every one nested in them.</summary>
        Private Shared Iterator Function Descendants(ByVal params As IEnumerable(Of Parameter)) As IEnumerable(Of Parameter)
            For Each p As Parameter In params
                Yield p
                For Each d As Parameter In Descendants(p.Children)
                    Yield d
                Next
            Next
        End Function

        ''' <summary>Refuses antennas, power and sensitivity indices the reader lacks, and Impinj parameters before the extensions are enabled.</summary>
        Private Function CheckSettings(ByVal params As IEnumerable(Of Parameter)) As LLRPStatus
            For Each p As Parameter In Descendants(params)
                If Not mExtensionsEnabled AndAlso p.GetType().Namespace = GetType(ImpinjInventorySearchMode).Namespace Then
                    Return Fail(StatusCode.M_UnsupportedParameter, p.GetType().Name & " needs the Impinj extensions enabled.")
                End If
                If TypeOf p Is AntennaConfiguration AndAlso DirectCast(p, AntennaConfiguration).AntennaID > mAntennas Then
                    Return Fail(StatusCode.M_FieldError, "No antenna " & DirectCast(p, AntennaConfiguration).AntennaID & ".")
                End If
                If TypeOf p Is RFReceiver AndAlso Not InTable(DirectCast(p, RFReceiver).ReceiverSensitivity, mRxSens) Then
                    Return Fail(StatusCode.M_FieldError, "No receive sensitivity index " & DirectCast(p, RFReceiver).ReceiverSensitivity & ".")
                End If
                If TypeOf p Is RFTransmitter AndAlso Not InTable(DirectCast(p, RFTransmitter).TransmitPower, mTxPower) Then
                    Return Fail(StatusCode.M_FieldError, "No transmit power index " & DirectCast(p, RFTransmitter).TransmitPower & ".")
                End If
            Next
            Return Success()
        End Function

        Private Shared Function InTable(ByVal index As UInt16, ByVal table As List(Of UInt16)) As Boolean
            Return index >= 1 AndAlso index <= table.Count
        End Function

        ''' <summary>Factory reset: stops and deletes every ROSpec and clears the event notifications.</summary>
        Public Function Reset() As LLRPStatus
            StopRun()
            mROSpecs.Clear()
            mEnabledEvents.Clear()
            Return Success()
        End Function

        ''' <summary>The reader holds no AccessSpec (none can be added), so only id 0 (all) succeeds.</summary>
        Public Function DeleteAccessSpec(ByVal id As UInt32) As LLRPStatus
            If id <> 0 Then Return Fail(StatusCode.A_Invalid, "No AccessSpec " & id & ".")
            Return Success()
        End Function

        Public Function DeleteROSpec(ByVal id As UInt32) As LLRPStatus
            If id <> 0 AndAlso Not mROSpecs.ContainsKey(id) Then Return Fail(StatusCode.A_Invalid, "No ROSpec " & id & ".")
            If mRunSpec IsNot Nothing AndAlso (id = 0 OrElse mRunSpec.ROSpecID = id) Then StopRun()
            If id = 0 Then mROSpecs.Clear() Else mROSpecs.Remove(id)
            Return Success()
        End Function

        Public Function AddROSpec(ByVal spec As ROSpec) As LLRPStatus
            If spec Is Nothing OrElse spec.ROSpecID = 0 Then Return Fail(StatusCode.M_FieldError, "An ROSpec needs an id other than 0.")
            If mROSpecs.ContainsKey(spec.ROSpecID) Then Return Fail(StatusCode.A_Invalid, "ROSpec " & spec.ROSpecID & " exists already.")
            Dim boundary As ROBoundarySpec = spec.SubParameters.OfType(Of ROBoundarySpec)().FirstOrDefault()
            If boundary Is Nothing OrElse boundary.ROSpecStopTrigger Is Nothing Then Return Fail(StatusCode.M_FieldError, "The ROSpec has no stop trigger.")
            Dim ai As AISpec = spec.SubParameters.OfType(Of AISpec)().FirstOrDefault()
            If ai Is Nothing OrElse ai.AntennaIDs.Count = 0 OrElse ai.AntennaIDs.Any(Function(a) a > mAntennas) Then
                Return Fail(StatusCode.M_FieldError, "The AISpec must list antennas from 1 to " & mAntennas & " (or 0 for all).")
            End If
            Dim status As LLRPStatus = CheckSettings(spec.SubParameters)
            If status.StatusCode = StatusCode.M_Success Then mROSpecs.Add(spec.ROSpecID, spec)
            Return status
        End Function

        ''' <summary>Its start trigger being Immediate, the ROSpec runs at once, on the reader's own thread.</summary>
        Public Function EnableROSpec(ByVal id As UInt32) As LLRPStatus
            Dim spec As ROSpec = Nothing
            If Not mROSpecs.TryGetValue(id, spec) Then Return Fail(StatusCode.A_Invalid, "No ROSpec " & id & ".")
            If spec.CurrentState = ROSpecState.Active Then Return Success()
            StopRun()
            spec.CurrentState = ROSpecState.Active
            mRunSpec = spec
            mRunStop = New ManualResetEvent(False)
            Dim runStop As ManualResetEvent = mRunStop
            Dim notify As Boolean = mEnabledEvents.Contains(NotificationEventType.ROSpecEvent)
            mRunThread = New Thread(Sub() Run(spec, runStop, notify)) With {.IsBackground = True, .Name = "LLRP stand-in reader"}
            mRunThread.Start()
            Return Success()
        End Function

        ''' <summary>Stops the ROSpec that runs, if any, and waits for the reader thread to finish.</summary>
        Public Sub StopRun()
            If mRunThread Is Nothing Then Return
            mRunStop.Set()
            If mRunThread IsNot Thread.CurrentThread Then mRunThread.Join(2000)
            mRunThread = Nothing
            mRunSpec = Nothing
        End Sub

        ''' <summary>
        ''' Reads the field every READ_INTERVAL_MS until the ROSpec's stop-trigger duration ends (a Null
        ''' trigger: until stopped). Each read of a tag on a connected antenna that the ROSpec lists is one report.
        ''' </summary>
        Private Sub Run(ByVal spec As ROSpec, ByVal runStop As ManualResetEvent, ByVal notify As Boolean)
            Dim trigger As ROSpecStopTrigger = spec.SubParameters.OfType(Of ROBoundarySpec)().First().ROSpecStopTrigger
            Dim ends As DateTime = If(trigger.ROSpecStopTriggerType = ROSpecStopTriggerType.Null, DateTime.MaxValue, DateTime.UtcNow.AddMilliseconds(trigger.DurationTriggerValue))
            Dim antennas As List(Of UInt16) = spec.SubParameters.OfType(Of AISpec)().First().AntennaIDs
            Dim selector As TagReportContentSelector = Descendants(spec.SubParameters).OfType(Of TagReportContentSelector)().FirstOrDefault()
            Dim pcBits As Boolean = Descendants(spec.SubParameters).OfType(Of C1G2EPCMemorySelector)().Any(Function(m) m.EnablePCBits)
            If notify Then NotifyROSpecEvent(spec, ROSpecEventType.Start_Of_ROSpec)
            Do
                For Each t As Tag In mTags
                    If (antennas.Contains(0) OrElse antennas.Contains(t.Antenna)) AndAlso t.Antenna >= 1 AndAlso t.Antenna <= mAntennas _
                       AndAlso Not mDisconnectedPorts.Contains(t.Antenna) Then
                        If runStop.WaitOne(0) Then Exit Do
                        mComm.Report(New RO_ACCESS_REPORT With {.TagReportData = New List(Of TagReportData) From {Read(t, selector, pcBits)}})
                    End If
                Next
            Loop Until runStop.WaitOne(READ_INTERVAL_MS) OrElse DateTime.UtcNow >= ends
            spec.CurrentState = ROSpecState.Inactive
            If notify Then NotifyROSpecEvent(spec, ROSpecEventType.End_Of_ROSpec)
        End Sub

        ''' <summary>One read of tag t, with the fields the ROSpec's selectors ask for.</summary>
        Private Function Read(ByVal t As Tag, ByVal selector As TagReportContentSelector, ByVal pcBits As Boolean) As TagReportData
            Dim now As UInt64 = CULng((DateTime.UtcNow - UNIX_EPOCH).Ticks \ 10)
            Dim data As New TagReportData With {.EPC = t.EPC.ToArray()}
            If pcBits Then data.PC = t.PC
            If selector IsNot Nothing Then
                If selector.EnableAntennaID Then data.AntennaID = t.Antenna
                If selector.EnablePeakRSSI Then data.PeakRSSI = PEAK_RSSI_DBM
                If selector.EnableFirstSeenTimestamp Then data.FirstSeenTimestampUTC = now
                If selector.EnableLastSeenTimestamp Then data.LastSeenTimestampUTC = now
                If selector.EnableTagSeenCount Then data.TagSeenCount = 1US
            End If
            Return data
        End Function

        Private Sub NotifyROSpecEvent(ByVal spec As ROSpec, ByVal type As ROSpecEventType)
            Dim data As New ReaderEventNotificationData
            data.SubParameters.Add(New ROSpecEvent With {.EventType = type, .ROSpecID = spec.ROSpecID})
            mComm.Notify(data)
        End Sub

        ''' <summary>GET_READER_CONFIG: the identification (the file's MAC address) or the antenna ports (antennaId 0: all).</summary>
        Public Function GetReaderConfig(ByVal requested As GetReaderConfigRequestedData, ByVal antennaId As UInt16, ByVal reply As List(Of Parameter)) As LLRPStatus
            Select Case requested
                Case GetReaderConfigRequestedData.Identification
                    reply.Add(New Identification With {.IDType = IdentificationType.MACAddress, .ReaderID = New List(Of Byte)(mMac)})
                Case GetReaderConfigRequestedData.AntennaProperties
                    For id As UInt16 = 1US To mAntennas
                        If antennaId = 0 OrElse antennaId = id Then
                            reply.Add(New AntennaProperties With {.AntennaID = id, .AntennaConnected = Not mDisconnectedPorts.Contains(id)})
                        End If
                    Next
            End Select
            Return Success()
        End Function

        ''' <summary>GET_READER_CAPABILITIES: the antenna count and the file's sensitivity and power tables.</summary>
        Public Function GetCapabilities(ByVal reply As List(Of Parameter)) As LLRPStatus
            Dim general As New GeneralDeviceCapabilities With {.ReaderFirmwareVersion = "stand-in", .MaxNumberOfAntennaSupported = mAntennas}
            For i As Integer = 0 To mRxSens.Count - 1
                general.SubParameters.Add(New ReceiveSensitivityTableEntry With {.Index = CUShort(i + 1), .ReceiveSensitivityValue = mRxSens(i)})
            Next
            Dim band As New UHFBandCapabilities
            For i As Integer = 0 To mTxPower.Count - 1
                band.SubParameters.Add(New TransmitPowerLevelTableEntry With {.Index = CUShort(i + 1), .TransmitPowerValue = mTxPower(i)})
            Next
            Dim regulatory As New RegulatoryCapabilities
            regulatory.SubParameters.Add(band)
            reply.Add(general)
            reply.Add(regulatory)
            Return Success()
        End Function

        ''' <summary>Answers IMPINJ_ENABLE_EXTENSIONS and SET_READER_CONFIG; any other message gets an ERROR_MESSAGE.</summary>
        Public Function Handle(ByVal request As Message, ByRef reply As Message) As LLRPStatus
            Dim status As LLRPStatus
            If TypeOf request Is IMPINJ_ENABLE_EXTENSIONS Then
                mExtensionsEnabled = True
                status = Success()
                reply = New IMPINJ_ENABLE_EXTENSIONS_RESPONSE With {.LLRPStatus = status}
            ElseIf TypeOf request Is SET_READER_CONFIG Then
                status = SetReaderConfig(DirectCast(request, SET_READER_CONFIG))
                reply = New SET_READER_CONFIG_RESPONSE With {.LLRPStatus = status}
            Else
                status = Fail(StatusCode.M_UnsupportedMessage, "Unsupported message " & TypeName(request) & ".")
                reply = New ERROR_MESSAGE With {.LLRPStatus = status}
            End If
            Return status
        End Function

        ''' <summary>Resets first when asked; keeps the event notifications the message turns on or off.</summary>
        Private Function SetReaderConfig(ByVal msg As SET_READER_CONFIG) As LLRPStatus
            If msg.ResetToFactoryDefault Then Reset()
            Dim status As LLRPStatus = CheckSettings(msg.SubParameters)
            If status.StatusCode <> StatusCode.M_Success Then Return status
            For Each spec As ReaderEventNotificationSpec In msg.SubParameters.OfType(Of ReaderEventNotificationSpec)()
                For Each state As EventNotificationState In spec.EventNotificationState
                    If state.NotificationState Then mEnabledEvents.Add(state.EventType) Else mEnabledEvents.Remove(state.EventType)
                Next
            Next
            Return status
        End Function
    End Class

End Namespace
