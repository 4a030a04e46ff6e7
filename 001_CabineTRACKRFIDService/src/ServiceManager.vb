' Runs the RFID service as one background manager. On its thread it loads or creates an XML
' configuration and a reader license under the common application data folder, starts the reader
' manager, an XML request server and a web server, then idles until its terminate event is set,
' and stops them in reverse order. Each client XML message is deserialized, recorded in a bounded
' in-memory history, announced through ReceivedXmlRequest, dispatched by type to a handler,
' announced again through SendingXmlResponse and serialized back. All reader requests first
' resolve the reader by name and check its license key, and report reader or license failures as
' text inside the typed response. The web status page pulls reader, license and history rows
' through registered SSI methods, which read the configuration and the history under locks.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.CabineTRACK.CALVENEX
Imports System.Reflection
Imports System.Threading
Imports System.Xml.Serialization
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID

Public Class ServiceManager
    Inherits ThreadManager

    ''' <summary>
    ''' Signatures of the two public events. RaiseEvent runs their handlers synchronously on the
    ''' thread that is handling the XML request, before the response text is produced, so a slow or
    ''' throwing handler delays or cancels that reply.
    ''' </summary>
    Public Delegate Sub ReceivedXmlRequestDelegate(ClientId As String, Req As XmlRequest)
    Public Delegate Sub SendingXmlResponseDelegate(ClientId As String, Rsp As XmlResponse)

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CabineTRACK RFID Service"
        End Get
    End Property

    Protected Const ConfigFileName As String = "CabineTRACKRFIDServiceConfig.xml"
    Protected Const LicenseFileName As String = "ReaderLicense.xml"

    ''' <summary>
    ''' Only valid after InitManager has created the web server. Before that, or when initialization
    ''' failed at an earlier step, mWebServer is Nothing and reading this property throws.
    ''' </summary>
    Public ReadOnly Property WebServerLink As String
        Get
            Return mWebServer.ServerUri.ToString
        End Get
    End Property

    Public Shared ReadOnly Property AppDataPath As String
        Get
            Static DataPath As String = Nothing

            If (DataPath Is Nothing) Then
                DataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                DataPath = IO.Path.Combine(DataPath, System.Reflection.Assembly.GetExecutingAssembly.GetName.Name)
                DataPath = IO.Path.Combine(DataPath, System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
            End If

            Return DataPath
        End Get
    End Property

    ''' <summary>
    ''' Cached like AppDataPath. ReadConfigurationFile creates the folder it points into when the
    ''' file is missing.
    ''' </summary>
    Protected Shared ReadOnly Property ConfigFilePath As String
        Get
            Static FilePath As String = Nothing

            If (FilePath Is Nothing) Then
                FilePath = IO.Path.Combine(AppDataPath, ConfigFileName)
            End If

            Return FilePath
        End Get
    End Property

    ''' <summary>
    ''' Cached like AppDataPath. ReadLicenseFile creates the folder it points into when the file is
    ''' missing.
    ''' </summary>
    Protected Shared ReadOnly Property LicenseFilePath As String
        Get
            Static FilePath As String = Nothing

            If (FilePath Is Nothing) Then
                FilePath = IO.Path.Combine(AppDataPath, LicenseFileName)
            End If

            Return FilePath
        End Get
    End Property

    ''' <summary>
    ''' The single shared instance, created when the class is first used. GetInstance returns this
    ''' same object on every call.
    ''' </summary>
    Protected Shared ReadOnly mInstance As New ServiceManager

    Public Shared Function GetInstance() As ServiceManager
        Return mInstance
    End Function

    Public Event ReceivedXmlRequest As ReceivedXmlRequestDelegate

    Public Event SendingXmlResponse As SendingXmlResponseDelegate

    ''' <summary>
    ''' Owns the whole service lifetime on the manager thread. InitManager runs first, the loop does
    ''' nothing but watch TerminateEvent, and ShutdownManager runs once after the event is set. When
    ''' InitManager fails it sets TerminateEvent itself, so the first pass exits and shutdown stops
    ''' whatever had been started.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        Logger.InitThread(Me)
        InitManager()

        Dim WakeUpHandles As WaitHandle() = New WaitHandle() {TerminateEvent}

        Dim exitThread As Boolean = False

        Do
            Try
                ' A zero-timeout check comes before the wait so that a set event ends the loop at
                ' once. WaitAny wakes early only on this same event; otherwise it returns after
                ' WakeUpInterval_ms, which is 100 ms.
                If TerminateEvent.WaitOne(0, False) Then
                    exitThread = True
                    Continue Do
                End If

                WaitHandle.WaitAny(WakeUpHandles,
                                   WakeUpInterval_ms,
                                   False)

            Catch ex As Exception
                ' An exception in one pass is logged and the loop goes on. Only TerminateEvent
                ' ends it.
                Logger.Log(LogLevel.FATAL,
                           "Uncaught exception in thread main: {0}",
                           ex)
            End Try
        Loop Until (exitThread)

        ShutdownManager()
        Logger.ExitThread(Me)
    End Sub

    Protected Const WakeUpInterval_ms As Integer = 100
    ''' <summary>
    ''' Trim threshold for mMsgHistory. AppendToMessageHistory sets the exact bound, which is one
    ''' entry more than this value.
    ''' </summary>
    Protected Const MaxMsgHistoryCount As Integer = 100

    ''' <summary>
    ''' InitManager builds this state in a fixed order. Configuration and license come first,
    ''' because ReaderManager needs the reader list and the licensed readers, and the web server is
    ''' handed the XML server.
    ''' </summary>
    Protected mConfiguration As CabineTRACKRFIDServiceConfig
    Protected mReaderLicense As License
    Protected mReaderMgr As ReaderManager
    Protected mXmlServer As XmlServer
    Protected mWebServer As WebServer
    ''' <summary>
    ''' Written on the XML request path and read by the web status page. Every access after creation
    ''' goes through SyncLock on this list.
    ''' </summary>
    Protected mMsgHistory As List(Of String)

    Protected Sub InitManager()
        Try
            ' Registered before any reader starts reporting tags.
            CALVENEX96Factory.Register()
            CALVENEXBayTagFactory.Register()
            CALVENEXEmployeeFactory.Register()
            CALVENEXPlacardFactory.Register()

            'Load The Configuration File
            Logger.Log(LogLevel.INFO, "Reading Service Configuration File.")

            ' Neither call passes a failure upward. Each falls back to a new default object when
            ' its file cannot be read, and writes that default back to disk.
            ReadConfiguration()
            ReadLicense()

            'Create/Clear the Message History
            mMsgHistory = New List(Of String)

            'Create the Reader Manager
            Logger.Log(LogLevel.INFO, "Creating Reader Manager.")

            ' Started before the XML server, so the readers are already managed when the first
            ' request can arrive.
            mReaderMgr = New ReaderManager(mConfiguration.ReaderConfigList, mReaderLicense.LicensedReaders)
            mReaderMgr.Start()

            'Create the Xml Server
            Logger.Log(LogLevel.INFO, "Creating Xml Server.")

            mXmlServer = New XmlServer(mConfiguration.XmlServicePort)
            ' The handler is attached before Start, so no request is accepted while no handler is
            ' attached.
            AddHandler mXmlServer.XmlRequest, AddressOf mXmlServer_XmlRequest
            mXmlServer.Start()

            'Create the Web Server
            mWebServer = New WebServer(mConfiguration.WebServicePort)
            ' Pages are served from the html folder under AppDataPath, so they are also kept per
            ' assembly version.
            mWebServer.WebRootPath = IO.Path.Combine(ServiceManager.AppDataPath, "html")
            mWebServer.AddExtension("ssi")
            mWebServer.XmlServer = mXmlServer

            'Register the SSI functions used for the status page in the Web Server
            mWebServer.AddSSIExecMethod("GetSiteLicenseId", AddressOf SSIMethod_GetSiteLicenseId)
            mWebServer.AddSSIExecMethod("GetReaderStatusTableEntries", AddressOf SSIMethod_GetReaderStatusTableEntries)
            mWebServer.AddSSIExecMethod("GetMessageHistoryTableEntries", AddressOf SSIMethod_GetMessageHistoryTableEntries)

            'Start the Web Server
            mWebServer.Start()
        Catch ex As Exception
            ' A failure at any step skips all later steps, so the servers created after that
            ' point are never started. The manager then ends, and ShutdownManager stops what
            ' did start.
            Logger.Log(LogLevel.FATAL,
                       "Error while initializing: {0}",
                       ex)
            TerminateEvent.Set()
        End Try
    End Sub

    ''' <summary>
    ''' The web and XML front ends stop before the readers, so no new request reaches a reader
    ''' while it is being stopped. After a failed InitManager, only what was created is stopped.
    ''' </summary>
    Protected Sub ShutdownManager()
        mWebServer?.Stop()
        mXmlServer?.Stop()
        mReaderMgr?.Stop(1000)
    End Sub

    ''' <summary>
    ''' Called by the XML server for each client message, and the reply goes back through ByRef
    ''' RspXmlText. It is reset to Nothing first, so any exception caught below leaves the client
    ''' with no response text instead of the value that was passed in.
    ''' </summary>
    Protected Sub mXmlServer_XmlRequest(xs As XmlServer,
                                            ClientId As String,
                                            ReqXmlText As String,
                                            ByRef RspXmlText As String)
        Try
            RspXmlText = Nothing

            ' A message that does not yield an XmlRequest becomes Nothing through TryCast and
            ' takes the invalid-request path. Such messages are neither recorded in the history
            ' nor raised as events.
            Dim Req As XmlRequest = TryCast(XmlMessage.TryXmlDeserialize(ReqXmlText), XmlRequest)
            Dim Rsp As XmlResponse = Nothing

            If (Req IsNot Nothing) Then
                Logger.Log(LogLevel.DEBUG,
                           "Received a Request: {0}",
                           Req.ToString)
                ' The request is recorded and announced before processing and the response after
                ' it, so for one call the history holds the request entry before its response
                ' entry.
                AppendToMessageHistory(ClientId, Req)

                RaiseEvent ReceivedXmlRequest(ClientId, Req)

                ' The per-type reader handlers return Nothing when they catch an exception.
                ' Rsp.ToString below then throws, and the outer catch leaves RspXmlText as
                ' Nothing.
                Rsp = ProcessRequest(Req)

                Logger.Log(LogLevel.DEBUG,
                           "Sending a Response: {0}",
                           Rsp.ToString)
                AppendToMessageHistory(ClientId, Rsp)

                RaiseEvent SendingXmlResponse(ClientId, Rsp)
            Else
                ' Unparseable input gets an ErrorResponse through the same helper used for
                ' unsupported types.
                Rsp = ProcessInvalidRequest("Invalid XmlRequest.")

                Logger.Log(LogLevel.ERROR,
                           "Deserializing the Xml Request from the Client with ID {0}: {1}",
                           ClientId, Rsp.ErrMsg)
            End If

            RspXmlText = Rsp.XmlSerialize()
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error activating the Xml Server's XmlRequest event: {0}",
                       ex)
        End Try
    End Sub

    ''' <summary>
    ''' Dispatch uses TypeOf, which also matches derived types, so the first matching branch wins. A
    ''' new request type must be added here, or it falls to the Else branch and gets an
    ''' ErrorResponse. The catch mainly covers ProcessEchoRequest and the dispatch itself, since the
    ''' reader handlers catch their own exceptions.
    ''' </summary>
    Protected Function ProcessRequest(Req As XmlRequest) As XmlResponse
        Try
            If (TypeOf Req Is EchoRequest) Then
                Return ProcessEchoRequest(CType(Req, EchoRequest))
            ElseIf (TypeOf Req Is ReadTagRequest) Then
                Return ProcessReadTagRequest(CType(Req, ReadTagRequest))
            ElseIf (TypeOf Req Is WriteTagRequest) Then
                Return ProcessWriteTagRequest(CType(Req, WriteTagRequest))
            ElseIf (TypeOf Req Is StartInventoryRequest) Then
                Return ProcessStartInventoryRequest(CType(Req, StartInventoryRequest))
            ElseIf (TypeOf Req Is PollInventoryRequest) Then
                Return ProcessPollInventoryRequest(CType(Req, PollInventoryRequest))
            ElseIf (TypeOf Req Is ClearAntennaBufferRequest) Then
                Return ProcessClearAntennaBufferRequest(CType(Req, ClearAntennaBufferRequest))
            ElseIf (TypeOf Req Is StopInventoryRequest) Then
                Return ProcessStopInventoryRequest(CType(Req, StopInventoryRequest))
            Else
                Logger.Log(LogLevel.ERRCODE,
                           "Unsupported request type: {0}",
                           Req.ToString)

                Return ProcessInvalidRequest(String.Format("Unsupported request type: {0}",
                                                           Req.ToString))
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error processing request {0}.",
                       Req.ToString)

            Return ProcessInvalidRequest(String.Format("Exception encountered while processing the request: {0}",
                                                       Req.ToString))
        End Try
    End Function

    ''' <summary>
    ''' Every error reply, whether for invalid XML, an unsupported type or a processing exception,
    ''' shares this ErrorResponse form.
    ''' </summary>
    Protected Function ProcessInvalidRequest(ErrMsg As String) As XmlResponse
        Return New ErrorResponse(ErrMsg)
    End Function

    Protected Function FindReader(ReaderName As String) As Reader
        Return mReaderMgr.FindReader(ReaderName)
    End Function

    ''' <summary>
    ''' Builds a new ReaderLicense from the licensed serial number, the serial number the reader
    ''' reports and the license ID, then compares its LicenseKey with the stored key. It returns the
    ''' reader's serial number only when the two keys match. It returns Nothing when there is no
    ''' ReaderCfg, when the keys differ, or when an exception is logged.
    ''' </summary>
    Protected Function LookupReaderLicenseSerialNumber(ReaderVal As Reader) As String
        Try
            Dim ReaderCfg As ReaderLicense = ReaderVal.ReaderCfg

            If (ReaderCfg IsNot Nothing) Then
                Dim schkReaderCfg As ReaderLicense = New ReaderLicense(ReaderCfg.SerialNumber,
                                                                       ReaderVal.SerialNumber,
                                                                       ReaderCfg.ID)

                If (ReaderCfg.LicenseKey = schkReaderCfg.LicenseKey) Then
                    Return ReaderVal.SerialNumber()
                End If

                Return Nothing
            End If

            Return Nothing
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error verifying the reader license serial number: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns False when either argument is Nothing; otherwise the two serial numbers must be
    ''' equal as strings.
    ''' </summary>
    Protected Function VerifyReaderLicense(ReaderSerialNumber As String,
                                           LicenseSerialNumber As String) As Boolean
        If (ReaderSerialNumber Is Nothing) Then
            Return False
        End If

        If (LicenseSerialNumber Is Nothing) Then
            Return False
        End If

        Return (ReaderSerialNumber = LicenseSerialNumber)
    End Function

    ''' <summary>
    ''' LookupReaderLicenseSerialNumber returns the reader's own SerialNumber on a key match. This
    ''' check therefore passes on a key match with a non-Nothing serial number, and fails whenever
    ''' the lookup gives Nothing.
    ''' </summary>
    Protected Function VerifyReaderLicense(Reader As Reader,
                                           LicenseSerialNumber As String) As Boolean
        Return VerifyReaderLicense(Reader.SerialNumber, LicenseSerialNumber)
    End Function

    ''' <summary>
    ''' The shared gate for every reader request: the reader must exist in ReaderManager and must
    ''' pass the license key check. ErrMsg is set only on those two failures. If an exception is
    ''' logged here, ErrMsg keeps the value passed in, and the caller's failure response carries
    ''' that value, Nothing in each caller here.
    ''' </summary>
    Protected Function GetLicensedReader(ReaderName As String, ByRef ErrMsg As String) As Reader
        Dim ReaderVal As Reader = Nothing

        Try
            'Search for the requested reader in the ReaderManager's list of 
            'recognized ReaderConfigurations.
            ReaderVal = FindReader(ReaderName)

            If (ReaderVal Is Nothing) Then
                ErrMsg = "Configured reader not found."

                Return Nothing
            End If

            'Lookup this reader in the license
            If Not VerifyReaderLicense(ReaderVal, LookupReaderLicenseSerialNumber(ReaderVal)) Then
                ErrMsg = "Configured reader not found in license."

                Return Nothing
            End If

            Return ReaderVal
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error identifying Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Echo needs neither a reader nor a license, so it works even when no reader is configured.
    ''' </summary>
    Protected Function ProcessEchoRequest(Req As EchoRequest) As XmlResponse
        Return New EchoResponse(Req.Text)
    End Function

    ''' <summary>
    ''' A read has three outcomes. On success the response carries the EPC data and no error text.
    ''' On a read failure it carries the reader's ReadResult text and no data. When the reader is
    ''' missing or unlicensed it carries the message from GetLicensedReader.
    ''' </summary>
    Protected Function ProcessReadTagRequest(Req As ReadTagRequest) As XmlResponse
        Dim ErrMsg As String = Nothing

        Try
            Dim ReaderVal As Reader = GetLicensedReader(Req.ReaderName, ErrMsg)

            If (ReaderVal IsNot Nothing) Then
                Dim EPCData As String = Nothing
                Dim ReadResult As String = Nothing
                Dim Succeeded As Boolean = False

                Succeeded = ReaderVal.ReadTag(EPCData, ReadResult)

                If (Succeeded) Then
                    Return New ReadTagResponse(Req.ReaderName,
                                               Succeeded,
                                               EPCData,
                                               Nothing)
                Else
                    Return New ReadTagResponse(Req.ReaderName,
                                               Succeeded,
                                               Nothing,
                                               ReadResult)
                End If
            Else
                Return New ReadTagResponse(Req.ReaderName,
                                           False,
                                           Nothing,
                                           ErrMsg)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error identifying Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same three outcomes as ProcessReadTagRequest, but the response carries no tag data.
    ''' Req.EPCData is passed to the reader unchanged.
    ''' </summary>
    Protected Function ProcessWriteTagRequest(Req As WriteTagRequest) As XmlResponse
        Dim ErrMsg As String = Nothing

        Try
            Dim ReaderVal As Reader = GetLicensedReader(Req.ReaderName, ErrMsg)

            If (ReaderVal IsNot Nothing) Then
                Dim WriteResult As String = Nothing
                Dim Succeeded As Boolean = False

                Succeeded = ReaderVal.WriteTag(Req.EPCData,
                                               WriteResult)

                If (Succeeded) Then
                    Return New WriteTagResponse(Req.ReaderName,
                                                Succeeded,
                                                Nothing)
                Else
                    Return New WriteTagResponse(Req.ReaderName,
                                                Succeeded,
                                                WriteResult)
                End If
            Else
                Return New WriteTagResponse(Req.ReaderName,
                                            False,
                                            ErrMsg)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error while writing to a tag located by Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Req.ReaderMode is passed straight to the reader. On success ResultText is dropped from the
    ''' response.
    ''' </summary>
    Protected Function ProcessStartInventoryRequest(Req As StartInventoryRequest) As XmlResponse
        Dim ErrMsg As String = Nothing

        Try
            Dim ReaderVal As Reader = GetLicensedReader(Req.ReaderName, ErrMsg)

            If (ReaderVal IsNot Nothing) Then
                Dim ResultText As String = Nothing
                Dim Succeeded As Boolean = False

                Succeeded = ReaderVal.StartInventory(Req.ReaderMode,
                                                     ResultText)

                If (Succeeded) Then
                    Return New StartInventoryResponse(Req.ReaderName,
                                                      True,
                                                      Nothing)
                Else
                    Return New StartInventoryResponse(Req.ReaderName,
                                                      False,
                                                      ResultText)
                End If
            Else
                Return New StartInventoryResponse(Req.ReaderName,
                                                  False,
                                                  ErrMsg)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error while setting up to perform inventory with a Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Req.MaxTags is passed to the reader, which fills the tag list and the RemainingTags count
    ''' that are returned on success.
    ''' </summary>
    Protected Function ProcessPollInventoryRequest(Req As PollInventoryRequest) As XmlResponse
        Dim ErrMsg As String = Nothing

        Try
            Dim ReaderVal As Reader = GetLicensedReader(Req.ReaderName, ErrMsg)

            If (ReaderVal IsNot Nothing) Then
                Dim TagsInAntennaBuf As List(Of Reader.TagActivity) = Nothing
                Dim RemainingTags As Integer = 0
                Dim ResultText As String = Nothing
                Dim Succeeded As Boolean = False

                Succeeded = ReaderVal.PollInventory(Req.MaxTags,
                                                    TagsInAntennaBuf,
                                                    RemainingTags,
                                                    ResultText)

                If (Succeeded) Then
                    Return New PollInventoryResponse(Req.ReaderName,
                                                     True,
                                                     TagsInAntennaBuf,
                                                     RemainingTags,
                                                     Nothing)
                Else
                    ' On failure the tag list is Nothing and the remaining count 0, whatever
                    ' PollInventory left in them.
                    Return New PollInventoryResponse(Req.ReaderName,
                                                     False,
                                                     Nothing,
                                                     0,
                                                     ResultText)
                End If
            Else
                Return New PollInventoryResponse(Req.ReaderName,
                                                 False,
                                                 Nothing,
                                                 0,
                                                 ErrMsg)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error while performing inventory with a Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Req.AntennaId is passed to the reader unchanged. The reader decides what it does with an id
    ''' it does not know, and reports that through ResultText.
    ''' </summary>
    Protected Function ProcessClearAntennaBufferRequest(Req As ClearAntennaBufferRequest) As XmlResponse
        Dim ErrMsg As String = Nothing

        Try
            Dim ReaderVal As Reader = GetLicensedReader(Req.ReaderName, ErrMsg)

            If (ReaderVal IsNot Nothing) Then
                Dim ResultText As String = Nothing
                Dim Succeeded As Boolean = False

                Succeeded = ReaderVal.ClearAntennaBuffer(Req.AntennaId,
                                                         ResultText)

                If (Succeeded) Then
                    Return New ClearAntennaBufferResponse(Req.ReaderName,
                                                          True,
                                                          Nothing)
                Else
                    Return New ClearAntennaBufferResponse(Req.ReaderName,
                                                          False,
                                                          ResultText)
                End If
            Else
                Return New ClearAntennaBufferResponse(Req.ReaderName,
                                                      False,
                                                      ErrMsg)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error while clearing the tag buffer of an antenna of a Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Same pattern as the other reader requests: it needs no request data beyond the reader name.
    ''' </summary>
    Protected Function ProcessStopInventoryRequest(Req As StopInventoryRequest) As XmlResponse
        Dim ErrMsg As String = Nothing

        Try
            Dim ReaderVal As Reader = GetLicensedReader(Req.ReaderName, ErrMsg)

            If (ReaderVal IsNot Nothing) Then
                Dim ResultText As String = Nothing
                Dim Succeeded As Boolean = False

                Succeeded = ReaderVal.StopInventory(ResultText)

                If (Succeeded) Then
                    Return New StopInventoryResponse(Req.ReaderName,
                                                     True,
                                                     Nothing)
                Else
                    Return New StopInventoryResponse(Req.ReaderName,
                                                     False,
                                                     ResultText)
                End If
            Else
                Return New StopInventoryResponse(Req.ReaderName,
                                                 False,
                                                 ErrMsg)
            End If
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error while clearing the tag buffer of an antenna of a Reader: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Gives a fixed text for the status page; no license id is read from mReaderLicense.
    ''' </summary>
    Protected Function SSIMethod_GetSiteLicenseId() As String
        Return "N/A"
    End Function

    ''' <summary>
    ''' Builds one row per configured reader, including readers that ReaderManager does not manage;
    ''' those show UNMANAGED. Each row holds the friendly name, False, an AddReader link for that
    ''' name, the reader id, the connection status and the license status. An empty reader list
    ''' gives ReDim Rows(-1), an empty array, and so an empty string.
    ''' </summary>
    Protected Function SSIMethod_GetReaderStatusTableEntries() As String
        Try
            Dim Rows() As String
            Dim Status As String
            Dim i As Integer
            Dim cfg As ReaderConfiguration
            Dim Rdr As Reader
            Dim Lic As ReaderLicense

            ' Holding the lock keeps the count and the items consistent while the rows are built,
            ' with respect to any other code that also locks mConfiguration.
            SyncLock mConfiguration
                ReDim Rows(mConfiguration.ReaderConfigList.Count - 1)

                For i = 0 To mConfiguration.ReaderConfigList.Count - 1
                    cfg = mConfiguration.ReaderConfigList.Item(i)
                    Rdr = FindReader(cfg.FriendlyName)
                    Status = GetReaderStatus(Rdr)
                    ' When no reader is managed there is no license object, so GetLicenseStatus
                    ' returns UNLICENSED before it checks anything else.
                    Lic = If(Rdr Is Nothing, Nothing, Rdr.ReaderCfg)

                    Rows(i) = BuildHtmlTableRow(cfg.FriendlyName,
                                                False,
                                                String.Format("/xmlserver/xml/?AddReader&name={0}", cfg.FriendlyName),
                                                cfg.ReaderId,
                                                Status,
                                                GetLicenseStatus(Rdr, Lic))
                Next
            End SyncLock

            Return ConcatHtmlTableRows(Rows)
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error generating Reader Status Table Entries: {0}",
                       ex)
        End Try

        ' On an error the page gets an empty string.
        Return ""
    End Function

    ''' <summary>
    ''' Reads the history under the same lock as AppendToMessageHistory, so the rows come from one
    ''' consistent state of the list. An empty history yields a single placeholder row. On an error
    ''' this method returns Nothing, not an empty string.
    ''' </summary>
    Protected Function SSIMethod_GetMessageHistoryTableEntries() As String
        Try
            Dim Rows() As String

            SyncLock mMsgHistory
                If (mMsgHistory.Count > 0) Then
                    ReDim Rows(mMsgHistory.Count - 1)

                    For i As Integer = 0 To mMsgHistory.Count - 1
                        Rows(i) = BuildHtmlTableRow(mMsgHistory.Item(i))
                    Next
                Else
                    ReDim Rows(0)

                    Rows(0) = BuildHtmlTableRow("No messages in history.")
                End If
            End SyncLock

            Return ConcatHtmlTableRows(Rows)
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error generating Reader Status Table Entries: {0}",
                       ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing means that no managed reader has the configured name.
    ''' </summary>
    Protected Function GetReaderStatus(Reader As Reader) As String
        If (Reader Is Nothing) Then
            Return "UNMANAGED"
        End If

        If Not (Reader.IsConnected) Then
            Return "DISCONNECTED"
        End If

        Return "CONNECTED"
    End Function

    ''' <summary>
    ''' The checks run in order: no license object, no reader, reader not connected, then a failed
    ''' key check. A reader that has a license but is disconnected therefore shows UNMANAGED, and
    ''' any exception falls back to UNLICENSED.
    ''' </summary>
    Protected Function GetLicenseStatus(Reader As Reader, ReaderCfg As ReaderLicense) As String
        Try
            If (ReaderCfg Is Nothing) Then
                Return "UNLICENSED"
            End If

            If (Reader Is Nothing) Then
                Return "UNMANAGED"
            End If

            If Not (Reader.IsConnected) Then
                Return "UNMANAGED"
            End If

            If Not (VerifyReaderLicense(Reader, LookupReaderLicenseSerialNumber(Reader))) Then
                Return "UNLICENSED"
            End If

            Return "LICENSED"
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error verifying the License of a Reader: {0}",
                       ex)
        End Try

        Return "UNLICENSED"
    End Function

    ''' <summary>
    ''' Turns each argument into a cell through SyntaxBuilder.HtmlTableData, then joins the cells
    ''' and wraps them with fixed separator strings. Every argument is converted with ToString, so a
    ''' Nothing argument throws, and the catch in the calling SSI method handles it.
    ''' </summary>
    Protected Function BuildHtmlTableRow(ParamArray RowData() As Object) As String
        Dim Cols(RowData.Length - 1) As String

        For i As Integer = 0 To RowData.Length - 1
            Cols(i) = SyntaxBuilder.HtmlTableData(RowData(i).ToString)
        Next

        Return "unknown" & String.Join("unknown", Cols) & "unknown"
    End Function

    ''' <summary>
    ''' A Nothing array is treated as an empty one and yields an empty string.
    ''' </summary>
    Protected Function ConcatHtmlTableRows(RowData() As String) As String
        If (RowData Is Nothing) Then
            ReDim RowData(-1)
        End If

        Return String.Join("unknown", RowData)
    End Function

    ''' <summary>
    ''' The direction tag comes from the message type. Trimming runs before the add, and only while
    ''' Count exceeds MaxMsgHistoryCount. With 100 entries nothing is removed and the list grows to
    ''' 101. From then on each add first removes the oldest entry, so the list stays at 101.
    ''' </summary>
    Protected Sub AppendToMessageHistory(ClientId As String, Msg As XmlMessage)
        Dim MsgDir As String

        If (TypeOf Msg Is XmlRequest) Then
            MsgDir = "Req"
        ElseIf (TypeOf Msg Is XmlResponse) Then
            MsgDir = "Rsp"
        Else
            MsgDir = "???"
        End If

        SyncLock mMsgHistory
            Do While (mMsgHistory.Count > MaxMsgHistoryCount)
                mMsgHistory.RemoveAt(0)
            Loop

            ' Each entry records the direction, the local time formatted as HH:mm:ss MM/dd/yyyy,
            ' and the client id.
            mMsgHistory.Add(String.Format("[<{0}>,{1},{2}]",
                                          MsgDir,
                                          DateAndTime.Now.ToString("HH:mm:ss MM/dd/yyyy"),
                                          ClientId,
                                          Msg.XmlSerialize()))
        End SyncLock
    End Sub

    ''' <summary>
    ''' A read failure, such as malformed XML, replaces the configuration with defaults and writes
    ''' them out. That write overwrites the unreadable file.
    ''' </summary>
    Protected Sub ReadConfiguration()
        If Not (ReadConfigurationFile(ConfigFilePath, mConfiguration)) Then
            'We did not successfully read in the configuration.
            mConfiguration = New CabineTRACKRFIDServiceConfig
            WriteConfiguration()
        End If
    End Sub

    ''' <summary>
    ''' Public so that callers can persist changes to the configuration. It writes nothing when
    ''' mConfiguration is Nothing.
    ''' </summary>
    Public Sub WriteConfiguration()
        WriteConfigurationFile(ConfigFilePath, mConfiguration)
    End Sub

    ''' <summary>
    ''' When the file is missing, the folder chain is created and a default configuration is written
    ''' and returned, and this still counts as success. The result of that write is not checked. Any
    ''' exception returns False and leaves Configuration as it was passed in.
    ''' </summary>
    Protected Function ReadConfigurationFile(FilePath As String,
                                             ByRef Configuration As CabineTRACKRFIDServiceConfig) As Boolean
        Try
            Dim Ser As XmlSerializer = New XmlSerializer(GetType(CabineTRACKRFIDServiceConfig))

            If IO.File.Exists(FilePath) Then
                Using fs As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
                    Configuration = TryCast(Ser.Deserialize(fs), CabineTRACKRFIDServiceConfig)
                End Using
            Else
                ' CreateDirectory creates every missing level of the path, so a fresh machine gets
                ' the whole assembly-name and version folder chain.
                Dim DataPath As String = IO.Path.GetDirectoryName(FilePath)

                If Not (IO.Directory.Exists(DataPath)) Then
                    IO.Directory.CreateDirectory(DataPath)
                End If

                Configuration = New CabineTRACKRFIDServiceConfig
                WriteConfigurationFile(FilePath, Configuration)
            End If

            Return True
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error reading in the configuration file: {0}",
                       ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' FileMode.Create replaces any existing file content. A Nothing configuration returns False
    ''' and leaves the file untouched.
    ''' </summary>
    Protected Function WriteConfigurationFile(FilePath As String,
                                              Configuration As CabineTRACKRFIDServiceConfig) As Boolean
        If (Configuration Is Nothing) Then
            Return False
        End If

        Try
            Dim Ser As XmlSerializer = New XmlSerializer(GetType(CabineTRACKRFIDServiceConfig))
            Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces

            ' An empty prefix mapped to an empty namespace keeps XmlSerializer from adding the xsi
            ' and xsd namespace declarations to the root element.
            ns.Add("", "")

            Using fs As New IO.FileStream(FilePath, IO.FileMode.Create, IO.FileAccess.Write)
                Ser.Serialize(fs, Configuration, ns)
            End Using

            Return True
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error writing out the configuration file: {0}",
                       ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same fallback as ReadConfiguration: an unreadable license file is overwritten with a default
    ''' License.
    ''' </summary>
    Protected Sub ReadLicense()
        If Not (ReadLicenseFile(LicenseFilePath, mReaderLicense)) Then
            'We did not successfully read in the License.
            mReaderLicense = New License
            WriteLicense()
        End If
    End Sub

    Public Sub WriteLicense()
        WriteLicenseFile(LicenseFilePath, mReaderLicense)
    End Sub

    ''' <summary>
    ''' Mirrors ReadConfigurationFile for the License type, including creating the folder and
    ''' writing a default license when the file is missing.
    ''' </summary>
    Protected Function ReadLicenseFile(FilePath As String,
                                             ByRef LicenseVal As License) As Boolean
        Try
            Dim Ser As XmlSerializer = New XmlSerializer(GetType(License))

            If IO.File.Exists(FilePath) Then
                Using fs As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
                    LicenseVal = TryCast(Ser.Deserialize(fs), License)
                End Using
            Else
                Dim DataPath As String = IO.Path.GetDirectoryName(FilePath)

                If Not (IO.Directory.Exists(DataPath)) Then
                    IO.Directory.CreateDirectory(DataPath)
                End If

                LicenseVal = New License
                WriteLicenseFile(FilePath, LicenseVal)
            End If

            Return True
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error reading in the License file: {0}",
                       ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mirrors WriteConfigurationFile for the License type, including the namespace suppression and
    ''' the False result for Nothing.
    ''' </summary>
    Protected Function WriteLicenseFile(FilePath As String,
                                              LicenseVal As License) As Boolean
        If (LicenseVal Is Nothing) Then
            Return False
        End If

        Try
            Dim Ser As XmlSerializer = New XmlSerializer(GetType(License))
            Dim ns As XmlSerializerNamespaces = New XmlSerializerNamespaces

            ns.Add("", "")

            Using fs As New IO.FileStream(FilePath, IO.FileMode.Create, IO.FileAccess.Write)
                Ser.Serialize(fs, LicenseVal, ns)
            End Using

            Return True
        Catch ex As Exception
            Logger.Log(LogLevel.FATAL,
                       "Error writing out the License file: {0}",
                       ex)
            Return False
        End Try
    End Function

End Class
