' Runs a small HTTP server: Start opens a TcpListener and a dedicated thread that accepts sockets,
' wraps each one in an HttpClient bound to this server, and raises ClientConnected for it.
' Requests come back in through DispatchRequest, which fans them out to the request events. Stop
' sets _ShutdownPending, stops the listener and joins that thread, whose Finally block resets the
' running state. Three lock-guarded caches turn strings into Uri objects, bounded by UriCacheMax.
' A timer started in the constructor raises OneSecondInterval every second until Dispose.
#Region " Imports "

Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports RenleTro.Logger

#End Region
Namespace RenleTro.MicroHttpd
Public Class HttpServer
    Inherits MarshalByRefObject
    Implements IDisposable

#Region " Constants & Fields "

    Public Const HTTP_VERSION As String = "1.1"
    Public Const DEFAULT_HTTP_PORT_NUMBER As Integer = 80

    ''' <summary>
    ''' Cache for ResolveUri, keyed by the absolute resource string and guarded by locking the table
    ''' itself.
    ''' </summary>
    Private ReadOnly CachedLocalRelativeUris As New Hashtable()
    ''' <summary>
    ''' Cache for ResolveServerUri; its entries depend on ServerUri, so the ServerUri setter clears
    ''' it.
    ''' </summary>
    Private ReadOnly CachedExternalRelativeUris As New Hashtable()
    ''' <summary>
    ''' Two-level cache for ResolveHostUri: component maps to an inner Hashtable of resource to Uri.
    ''' </summary>
    Private ReadOnly _CachedRelativeUris As New Hashtable()
    Private ReadOnly _CleanupTimer As Timer
    Private _InternalName As String = "HttpServer"
    Private _Disposed As Boolean
    Private _IsRunning As Boolean
    Private _Listen As TcpListener
    Private _Thread As Thread
    Private _LocalAddress As IPAddress
    Private _Port As Integer
    Private _ServerUri As Uri
    Private _ShutdownPending As Boolean
    Private _UriCacheMax As Integer = 500
    ''' <summary>
    ''' Counts the Uris stored across all inner tables of _CachedRelativeUris, not the number of
    ''' components.
    ''' </summary>
    Private _CachedRelativeUriCount As Integer

#End Region

#Region " Constructors & Destructor "

    Public Sub New()
        Me.New(IPAddress.Any, DEFAULT_HTTP_PORT_NUMBER)

    End Sub

    Public Sub New(Port As Integer)
        Me.New(IPAddress.Any, Port)

    End Sub

    Public Sub New(LocalAddress As IPAddress)
        Me.New(LocalAddress, DEFAULT_HTTP_PORT_NUMBER)

    End Sub

    ''' <summary> Creates a new http server instance. </summary>
    Public Sub New(LocalAddress As IPAddress, Port As Integer)
        Me._LocalAddress = LocalAddress
        Me._Port = Port
        Me.ServerUri = New Uri("http://" & Dns.GetHostName() & If(Port = DEFAULT_HTTP_PORT_NUMBER, "", ":" & Port.ToString(CultureInfo.InvariantCulture)))
        Dim Assembly As AssemblyName = Reflection.Assembly.GetExecutingAssembly().GetName()
        ' Writes the backing field of the ServerName auto-property as the assembly name, a slash
        ' and the assembly version.
        Me._ServerName = Assembly.Name & "/" & Assembly.Version.ToString()
        ' The first tick comes after 1000 ms and the timer then fires every 1000 ms on a pool
        ' thread, whether or not Start was called.
        Me._CleanupTimer = New Timer(AddressOf CleanupCallback, Nothing, 1000, 1000)

    End Sub

    ''' <summary> Creates a new http server instance. </summary>
    Protected Sub New(LocalAddress As IPAddress, Port As Integer, InternalName As [String])
        Me.New(LocalAddress, Port)
        ' Start uses this value as the server thread's name.
        Me._InternalName = InternalName

    End Sub

#End Region

#Region " Properties "

    ''' <summary> Gets the version </summary>
    Public Shared ReadOnly Property HttpVersion() As String
        Get
            Return HTTP_VERSION
        End Get
    End Property

    Public Property ServerName As String

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return Me._IsRunning
        End Get
    End Property

    Public Property HostName As String
        Get
            Return Me._ServerUri.Host
        End Get
        Set(value As String)
            ' Rebuilding through UriBuilder keeps the scheme, port and path, and assigning
            ' ServerUri clears the external Uri cache.
            Dim Uri As UriBuilder = New UriBuilder(Me._ServerUri)
            Uri.Host = value
            Me.ServerUri = Uri.Uri
        End Set
    End Property

    Public Property LocalAddress() As IPAddress
        Get
            Return Me._LocalAddress
        End Get
        Set(value As IPAddress)
            ' Unlike Port, a change while running is ignored silently; the stored address is used
            ' by the next Start.
            If Me._IsRunning Then
                Return
            End If

            Me._LocalAddress = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return Me._Port
        End Get
        Set(value As Integer)
            If Me._IsRunning Then
                Throw New InvalidOperationException("Port cannot be changed while the server is running")
            End If

            Me._Port = value
            ' ServerUri follows the new port, so Uris from ResolveServerUri use it from now on.
            Dim Uri As UriBuilder = New UriBuilder(Me._ServerUri)
            Uri.Port = _Port
            Me.ServerUri = Uri.Uri
        End Set
    End Property

    Public Property LogConnections As Boolean

    Public Property LogRequests As Boolean

    Public Property MaxPostLength As Long = &H1400000

    Public Property ServerUri() As Uri
        Get
            Return Me._ServerUri
        End Get
        Set(value As Uri)
            Me._ServerUri = value
            ' Locks the same table that ResolveServerUri locks, so a lookup can't see the cache
            ' half cleared.
            SyncLock Me.CachedExternalRelativeUris
                Me.CachedExternalRelativeUris.Clear()
            End SyncLock
            Me.OnServerUriChanged()
        End Set
    End Property

    Public Property Timeout As Long = &H18CD

    Public Property UriCacheMax As Integer
        Get
            Return Me._UriCacheMax
        End Get
        Set(value As Integer)
            ' A smaller limit trims nothing piecemeal: a table over the new limit is emptied
            ' whole, e.g. lowering to 100 while 150 entries are cached clears all 150.
            Me._UriCacheMax = value

            SyncLock Me.CachedLocalRelativeUris
                If Me.CachedLocalRelativeUris.Count > value Then
                    Me.CachedLocalRelativeUris.Clear()
                End If
            End SyncLock

            SyncLock Me.CachedExternalRelativeUris
                If Me.CachedExternalRelativeUris.Count > value Then
                    Me.CachedExternalRelativeUris.Clear()
                End If
            End SyncLock

            SyncLock Me._CachedRelativeUris
                ' This check uses the leaf count, because the outer table only holds one entry per
                ' component.
                If Me._CachedRelativeUriCount > value Then
                    Me._CachedRelativeUriCount = 0
                    Me._CachedRelativeUris.Clear()
                End If
            End SyncLock
        End Set
    End Property


#End Region

#Region " Events "

    Public Event Started As ServerNotificationDelegate

    Public Event [Stopped] As ServerNotificationDelegate

    Public Event [Stopping] As ServerNotificationDelegate

    Friend Event OneSecondInterval As ServerNotificationDelegate

    Public Event ServerUriChanged As ServerNotificationDelegate

    Public Event Disposed As ServerNotificationDelegate

    Public Event ClientConnected As ClientStatusChangeDelegate

    Public Event ClientDisconnected As ClientStatusChangeDelegate

    Public Event RequestReceived As RequestReceivedDelegate

    Public Event ValidRequestReceived As RequestReceivedDelegate

    Public Event InvalidRequestReceived As RequestReceivedDelegate

#End Region

#Region " Public Methods "

    Public Sub Start()
        Try
            If Not Me._IsRunning Then
                Me._Thread = New Thread(AddressOf Me.ServerThread)
                Me._Thread.Name = Me._InternalName
                Me._Listen = New TcpListener(Me._LocalAddress, Me._Port)
                Me._Listen.Start()
                ' Read back from the listener, so a port of 0 leaves the system-chosen port in
                ' Port afterwards.
                Me._Port = DirectCast(Me._Listen.LocalEndpoint, IPEndPoint).Port
                ' Set before OnStart and before the thread starts, so Started handlers already see
                ' IsRunning as true. Any failure in this block, such as the address being in use,
                ' stops the listener, leaves IsRunning false and is passed on to the caller.
                Me._IsRunning = True
                Me.OnStart()
                ' Reset after an earlier Stop left it true, or the new thread's loop would end at
                ' once.
                Me._ShutdownPending = False
                Me._Thread.Start()
            End If

        Catch ex As Exception
            ' Also reached when a Started handler throws, so the server is not left marked as
            ' running.
            Me._IsRunning = False

            If Me._Listen IsNot Nothing Then
                Me._Listen.[Stop]()
            End If

            Throw
        End Try
    End Sub

    ''' <summary> Signals the server to stop. </summary>
    Public Sub [Stop]()
        ' Stop does nothing when the server is not running, including a second call.
        If Not Me._IsRunning Then
            Return
        End If

        Me.OnStopping()
        ' Set the flag first, then stop the listener. Stopping it makes the blocked
        ' AcceptSocket throw, and the loop then exits on the flag.
        Me._ShutdownPending = True

        If Me._Listen IsNot Nothing Then
            Me._Listen.[Stop]()
        End If

        Try
            ' Blocks until ServerThread has run its Finally block, so Stopped is raised only after
            ' the listener is cleared and IsRunning is false. Called on the server thread itself
            ' (from a ClientConnected handler), it does not wait: the loop ends when that returns.
            If Thread.CurrentThread IsNot Me._Thread Then
                Me._Thread.Join()
            End If

        Catch ex As MemberAccessException
            Trace.WriteLine(ex.Message)

        Catch ex As NotImplementedException
            Trace.WriteLine(ex.Message)

        End Try

        ' Stopped is raised even when Join threw one of the two caught exceptions.
        Me.OnStopped()

    End Sub

#End Region

#Region " Protected Methods "

    Protected Overridable Sub OnStart()
        LogInfo("HTTP Server at {0} has started successfully.", Me._ServerUri)
        RaiseEvent Started(Me)
    End Sub
    Protected Overridable Sub OnStopping()
        LogInfo("HTTP Server at {0} has entered the [STOP PENDING] state...", Me._ServerUri)
        RaiseEvent [Stopping](Me)
    End Sub
    Protected Overridable Sub OnStopped()
        LogInfo("HTTP Server at {0} has STOPPED...", Me._ServerUri)
        RaiseEvent [Stopped](Me)
    End Sub
    Protected Overridable Sub OnServerUriChanged()
        RaiseEvent ServerUriChanged(Me)
    End Sub
    Protected Overridable Sub OnClientConnected(Client As HttpClient)
        ' Routes the client's Disconnected event to OnClientDisconnected through
        ' OnClientStatusChanged.
        AddHandler Client.Disconnected, AddressOf Me.OnClientStatusChanged

        If Me.LogConnections Then
            LogInfo("Client count: {0}", Client.Id)
        End If

        RaiseEvent ClientConnected(Me, Client)

    End Sub
    Protected Overridable Sub OnClientDisconnected(Client As HttpClient)
        ' The Nothing check guards only the log line, so ClientDisconnected is still raised with a
        ' Nothing client.
        If (Client Is Nothing) = False And Me.LogConnections Then
            LogInfo("Client count: {0}", Client.Id)
        End If

        RaiseEvent ClientDisconnected(Me, Client)

    End Sub

    Protected Overridable Sub OnOneSecondInterval()
        RaiseEvent OneSecondInterval(Me)

    End Sub

    Protected Overridable Sub OnRequestReceived(Client As HttpClient, Request As HttpRequest)
        RaiseEvent RequestReceived(Me, Client, Request)

    End Sub

    Protected Overridable Sub OnValidRequestReceived(Client As HttpClient, Request As HttpRequest)
        If Me.LogRequests Then
            LogInfo("Request received from {0}: {1} {2}", Client.RemoteIPEndPoint, Request.Method, Request.Uri.ToString())
        End If

        RaiseEvent ValidRequestReceived(Me, Client, Request)

    End Sub

    Protected Overridable Sub OnInvalidRequestReceived(Client As HttpClient, Request As HttpRequest)
        RaiseEvent InvalidRequestReceived(Me, Client, Request)
    End Sub

#End Region

#Region " Private Methods "

    Private Sub ServerThread()
        Try
            ' AcceptSocket blocks, so the flag is only checked again after a connection arrives or
            ' the accept throws.
            While Not Me._ShutdownPending
                Dim Client As HttpClient

                Try
                    Client = New HttpClient(Me, Me._Listen.AcceptSocket())

                Catch ioe As IOException
                    Trace.WriteLine(ioe.Message)
                    Continue While

                Catch se As SocketException
                    ' Errors with code &H2726 are skipped without tracing; like every IOException
                    ' or SocketException, the loop just continues. Any other exception type leaves
                    ' the loop through Finally.
                    If se.ErrorCode <> &H2726 Then
                        Trace.WriteLine(se.Message)
                    End If
                    Continue While
                End Try

                ' Runs on the server thread, so no other connection is accepted until the
                ' ClientConnected handlers return.
                Me.OnClientConnected(Client)
            End While
        Finally
            ' Whatever ended the loop, these steps clear the listener and IsRunning, which lets
            ' Start run again.
            Me._ShutdownPending = True

            If Me._Listen IsNot Nothing Then
                Me._Listen.[Stop]()
            End If

            Me._Listen = Nothing
            Me._IsRunning = False
        End Try
    End Sub

    Private Sub OnClientStatusChanged(client As HttpClient)
        Me.OnClientDisconnected(client)
    End Sub


    ''' <summary> Looks up an existing relative Uri </summary>
    Friend Function ResolveHostUri(component As String, resource As String) As Uri
        Dim uri As Uri

        ' One lock covers both levels, so creating an inner table and adding to it can't race.
        SyncLock Me._CachedRelativeUris

            ' optimized cache lookup of the form RelativeUris[component, resource]
            Dim d = TryCast(Me._CachedRelativeUris(component), Hashtable)

            If d Is Nothing Then
                d = New Hashtable()
                Me._CachedRelativeUris.Add(component, d)
            End If

            uri = TryCast(d(resource), Uri)

            If uri IsNot Nothing Then
                Return uri
            End If

            ' The count is checked before adding, so with a limit of 500 the cache holds 501 Uris
            ' before the next miss clears it and restarts at 0.
            If Me._CachedRelativeUriCount > Me.UriCacheMax Then
                Me._CachedRelativeUris.Clear()
                Me._CachedRelativeUriCount = 0
            End If

            uri = New Uri(New Uri("http://" & component), resource)
            d(resource) = uri
            Me._CachedRelativeUriCount += 1

        End SyncLock

        Return uri
    End Function

    Friend Function ResolveUri(resource As String) As Uri
        Dim uri As Uri

        SyncLock Me.CachedLocalRelativeUris

            uri = TryCast(Me.CachedLocalRelativeUris(resource), Uri)

            If (uri IsNot Nothing) Then
                Return uri
            End If

            ' With Count > UriCacheMax, the table can hold one more entry than the limit before a
            ' miss empties it.
            If (Me.CachedLocalRelativeUris.Count > Me.UriCacheMax) Then
                Me.CachedLocalRelativeUris.Clear()
            End If

            ' Resource must be absolute; a relative string makes the Uri constructor throw
            ' UriFormatException and nothing is cached.
            uri = New Uri(resource)
            Me.CachedLocalRelativeUris(resource) = uri

        End SyncLock

        Return uri
    End Function

    Friend Function ResolveServerUri(resource As String) As Uri
        Dim uri As Uri

        SyncLock Me.CachedExternalRelativeUris

            uri = TryCast(Me.CachedExternalRelativeUris(resource), Uri)

            If (uri IsNot Nothing) Then
                Return uri
            End If

            If Me.CachedExternalRelativeUris.Count > Me.UriCacheMax Then
                Me.CachedExternalRelativeUris.Clear()

            End If

            uri = New Uri(Me._ServerUri, resource)
            Me.CachedExternalRelativeUris(resource) = uri

        End SyncLock

        Return uri

    End Function

    Friend Sub DispatchRequest(Client As HttpClient, Request As HttpRequest)
        ' RequestReceived is raised for every request first; exactly one of the valid and invalid
        ' events follows, chosen by Request.IsValid.
        Me.OnRequestReceived(Client, Request)

        If Request.IsValid Then
            Me.OnValidRequestReceived(Client, Request)
        Else
            Me.OnInvalidRequestReceived(Client, Request)
        End If
    End Sub
    ''' <summary> Logs an HttpRequestException that carried no status. </summary>
    Friend Sub RaiseError(Message As String)
        ' Logged at the Error level and tagged with the current ServerUri.
        Logger.Log(LogLevel.Error, "HTTP Server at {0}: {1}", Me._ServerUri, Message)
    End Sub

    ''' <summary> Answers Request with Status (e.g. STATUS_NOT_IMPLEMENTED) and closes the connection. </summary>
    Protected Sub SendErrorResponse(Client As HttpClient, Request As HttpRequest, Status As String)
        ' The status line and connection handling are left to the request's Response object.
        Request.Response.SendStatus(Status)
    End Sub
#End Region

    Protected Friend Sub LogInfo(Format As String, ParamArray Args() As Object)
        ' Logs at the INFO level; Format and Args are passed through unchanged.
        Logger.Log(LogLevel.INFO, Format, Args)
    End Sub

#Region " Timer Handler "

    Private Sub CleanupCallback(state As Object)
        ' Runs on the timer's pool thread, so OneSecondInterval handlers may run alongside the
        ' server thread.
        Me.OnOneSecondInterval()
    End Sub

#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Guards Dispose(Boolean), so a second call does not run Stop again or raise Disposed again.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)

        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Stops the server first, waiting for the accept thread, before the timer is released.
            Me.Stop()

            If Not Me._Disposed Then
                Me._Disposed = True

                ' Ends the OneSecondInterval ticks that began in the constructor.
                Me._CleanupTimer.Dispose()

                RaiseEvent Disposed(Me)

            End If
        End If

        disposedValue = True
    End Sub

#End Region

    ''' <summary>
    ''' Signature of ClientConnected and ClientDisconnected.
    ''' </summary>
    Public Delegate Sub ClientStatusChangeDelegate(Server As HttpServer, Client As HttpClient)

    ''' <summary>
    ''' Signature shared by the three request events raised from DispatchRequest.
    ''' </summary>
    Public Delegate Sub RequestReceivedDelegate(Server As HttpServer, Client As HttpClient, Request As HttpRequest)

    ''' <summary>
    ''' Signature of lifecycle events that carry only the server.
    ''' </summary>
    Public Delegate Sub ServerNotificationDelegate(Server As HttpServer)

End Class

End Namespace
