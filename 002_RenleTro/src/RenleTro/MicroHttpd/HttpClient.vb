' Serves one HTTP connection. The constructor queues an asynchronous socket read, and each
' completed read resumes in mStream_BeginReadCallback. Until a request reports a nonzero
' ContentLength, incoming bytes are cut at each newline and parsed as ASCII header lines; after
' that they are passed on as body. A complete request is dispatched to the server and then
' disposed, after which the connection either queues the next read or closes. Shared state is
' guarded by SyncLock on mSocket, and the server's Stopping and OneSecondInterval events drive
' shutdown and the idle timeout.
Option Compare Text

Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Runtime.CompilerServices

Namespace RenleTro.MicroHttpd
Public Class HttpClient : Inherits MarshalByRefObject : Implements IDisposable
	Public Delegate Sub ClientNotificationDelegate(ByVal Client As HttpClient)
	Public Event Disconnected As ClientNotificationDelegate

	Protected ReadOnly mServer As HttpServer
	Protected ReadOnly mSocket As Socket
	Protected ReadOnly mRemoteIPEndPoint As IPEndPoint
	Protected ReadOnly mStream As NetworkStream
	''' <summary>
	''' Upper bound 288 makes a 289-byte read buffer, reused by every read.
	''' </summary>
	Protected ReadOnly mBuffer(288) As Byte
	Protected mRequest As HttpRequest
	Protected mIsConnected As Boolean

  Protected mProcessingThread As Thread
	Protected mTextBuf As StringBuilder
  Protected mIdleTime As Long
  Protected mPreventTimeout As Boolean

	#Region " Properties "
	Public ReadOnly Property IsConnected As Boolean
		Get
			Return mIsConnected
		End Get
	End Property

	Public ReadOnly Property RemoteIPEndPoint As IPEndPoint
		Get
			Return mRemoteIPEndPoint
		End Get
	End Property

	Public ReadOnly Property RemoteAddress As String
		Get
			Return mRemoteIPEndPoint.Address.ToString()
		End Get
	End Property

	Public ReadOnly Property RemotePort As Integer
		Get
			Return mRemoteIPEndPoint.Port
		End Get
	End Property

	Public Overrides Function GetHashCode() As Int32
		' Hashing by object identity gives each connection a distinct key regardless of its state.
		Return RuntimeHelpers.GetHashCode(Me)
	End Function

	Public ReadOnly Property Server As HttpServer
		Get
			Return mServer
		End Get
	End Property

	Private Shared mLastId As Integer
	''' <summary>
	''' Interlocked.Increment keeps ids unique across threads, so the first connection gets 1.
	''' </summary>
	Protected ReadOnly mId As Integer = Interlocked.Increment(mLastId)
	''' <summary> The connection's number, counted from 1 in the process. </summary>
	Public ReadOnly Property Id As Integer
		Get
			Return mId
		End Get
	End Property

	Friend ReadOnly Property ClientStream As Stream
		Get
			Return mStream
		End Get
	End Property
	#End Region

	#Region " Methods "
	Public Sub New(ByVal Server As HttpServer, ByVal Socket As Socket)
		mServer = Server
		mSocket = Socket
		mRemoteIPEndPoint = CType(Socket.RemoteEndPoint(), IPEndPoint)
		mIsConnected = True
		' With ownsSocket True, closing the stream also closes the socket.
		mStream = New NetworkStream(Socket, True)
		AddHandler Server.Stopping, AddressOf mServer_Stopping

		Try
			' If the first read fails, the connection is torn down and the exception is rethrown;
			' the idle handler is attached only after this succeeds.
			mStream.BeginRead(mBuffer, 0, mBuffer.Length, New AsyncCallback(AddressOf mStream_BeginReadCallback), Me)
		Catch ex As IOException
      Disconnect()
			Throw
    End Try

    AddHandler Server.OneSecondInterval, AddressOf OnServerIdle
	End Sub

	Friend Sub Disconnect()
		' The unlocked check is a fast exit, and the recheck under the lock ensures that only one
		' caller closes the connection and raises Disconnected. Monitor locks are reentrant, so
		' the read callback can call this while it holds mSocket.
		If mIsConnected = False Then Exit Sub

		SyncLock mSocket
			If mIsConnected = False Then Exit Sub
			Try
				If mRequest IsNot Nothing Then
					mRequest.Dispose()
				End If
        RemoveHandler mServer.Stopping, AddressOf mServer_Stopping
        RemoveHandler mServer.OneSecondInterval, AddressOf OnServerIdle
        mStream.Close()
				mSocket.Close()
			Finally
				' Finally marks the connection closed and notifies listeners even when closing
				' throws.
				mIsConnected = False
				RaiseEvent Disconnected(Me)
			End Try
		End SyncLock
  End Sub

  Protected Sub mStream_BeginReadCallback(ByVal ar As IAsyncResult)
    If mProcessingThread Is Nothing Then
      mProcessingThread = Thread.CurrentThread
    End If

    ' Any completed read counts as activity for OnServerIdle.
    mIdleTime = 0
    SyncLock mSocket
      Try
        If mIsConnected = False Then Exit Sub

        Dim length As Int32 = mStream.EndRead(ar)
        ' A zero-length read means the peer closed. Header text carried over from earlier reads
        ' beyond MaxRequestLength also ends the connection.
        If length < 1 Then
          Disconnect() : Exit Sub
        ElseIf mTextBuf IsNot Nothing AndAlso mTextBuf.Length > HttpRequest.MaxRequestLength Then
          Disconnect() : Exit Sub
        End If

        ' The body reassigns offset. Setting it to iNL resumes after the newline, and setting it
        ' to length ends the loop. For example, with 20 bytes read and a newline at 7, bytes 0 to
        ' 7 are parsed as one line and scanning resumes at 8.
        For offset As Int32 = 0 To length - 1
          If mRequest Is Nothing Then
            mRequest = New HttpRequest(Me) : mTextBuf = New StringBuilder(mBuffer.Length)
          End If

          If mRequest.ContentLength = 0 Then
            Dim CR As Byte = 13
            Dim NL As Byte = 10
            Dim iNL As Int32 = FindByte(mBuffer, offset, length - offset, NL)
            If iNL <> -1 Then
              mTextBuf.Append(Encoding.ASCII.GetString(mBuffer, offset, iNL + 1 - offset))
              mRequest.ParseRequestHeader(mTextBuf.ToString().Trim(New Char() {ChrW(NL), ChrW(CR)}))
              mTextBuf.Length = 0 : offset = iNL
            Else
              mTextBuf.Append(Encoding.ASCII.GetString(mBuffer, offset, length - offset)) : offset = length
            End If
          Else
            mRequest.AppendContent(mBuffer, offset, length - offset) : offset = length
          End If

          If mRequest.Complete Then
            ' This blocks idle disconnects while the handler runs, however long it takes.
            mPreventTimeout = True
            Dim WasInError As Boolean = False
            Try
              mServer.DispatchRequest(Me, mRequest)
            Catch hre As HttpRequestException
              mRequest.Response.StatusCode = hre.StatusCode
              ' An exception with an empty status code is also reported through the server's error
              ' event.
              If hre.StatusCode = "" Then
                mServer.RaiseError(hre.Message)
              End If
              WasInError = True
            End Try

            mRequest.Finished()
            ' These are read before Dispose because the request object is discarded.
            Dim ConnectionMode As ConnectionMode = mRequest.ConnectionMode
            Dim ConnectionHeader As String = mRequest.ConnectionHeader

            mRequest.Dispose()
            mRequest = Nothing
            mIdleTime = 0
            mPreventTimeout = False

            ' The connection is kept alive only for a non-Close mode, no dispatch error and a
            ' nonempty Connection header. Otherwise the remaining bytes in this read are parsed as
            ' the next request.
            If ConnectionMode = MicroHttpd.ConnectionMode.Close OrElse WasInError OrElse ConnectionHeader = "" Then
              Disconnect() : Exit Sub
            End If
          End If
        Next

        If mIsConnected Then mStream.BeginRead(mBuffer, 0, mBuffer.Length, New AsyncCallback(AddressOf mStream_BeginReadCallback), Me)
      Catch ex As SocketException
        Disconnect()
      Catch ex As IOException
        Disconnect()
        ' Socket-level IO failures are routine disconnects; only other IO errors are traced.
        If TypeOf ex.InnerException Is SocketException = False Then Trace.WriteLine(ex.Message)
      Catch ex As ThreadAbortException
        Disconnect()
      Catch ex As Exception
        Disconnect()
        Trace.WriteLine(ex.Message)
			Finally
			End Try
		End SyncLock
  End Sub

  ''' <summary> Answers the current request with Text as an XML body; with no text, a 500. </summary>
  Public Sub SendResponse(ByVal Text As String)
    ' A missing text answers 500 instead of writing an empty body.
    If Text Is Nothing Then mRequest.Response.SendStatus(STATUS_INTERNAL_SERVER_ERROR) : Exit Sub
    mRequest.Response.ContentType = "text/xml; charset=utf-8"
    mRequest.Response.WriteText(Text)
  End Sub

  Protected Sub mServer_Stopping(ByVal Server As HttpServer)
    Me.Disconnect()
  End Sub

  Private Sub OnServerIdle(ByVal Server As HttpServer)
    Me.mIdleTime = Me.mIdleTime + 1
    ' One tick arrives per server interval. With Timeout 30, the 31st tick without a read
    ' disconnects.
    If Me.mIdleTime > mServer.Timeout And mPreventTimeout = False Then
      Me.Disconnect()
    End If
  End Sub

  Protected Overloads Shared Function FindByte(ByVal Buffer() As Byte, ByVal StartIndex As Int32, ByVal Count As Int32, ByVal b As Byte) As Int32
    If Buffer Is Nothing Then Return -1

    ' The end is clamped to the buffer, and the result is an absolute index, not one relative to
    ' StartIndex.
    For i As Int32 = StartIndex To (Math.Min(StartIndex + Count, Buffer.Length) - 1)
      If Buffer(i) = b Then Return i
    Next

    Return -1
  End Function

	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

  Private disposedValue As Boolean = False
  Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
    ' Disconnect runs whether or not disposing is True, and only on the first call.
    If Me.disposedValue = False Then
      Me.Disconnect()
    End If
    Me.disposedValue = True
  End Sub
  #End Region
End Class
End Namespace
