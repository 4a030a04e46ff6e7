Imports System.IO

Namespace RenleTro.MicroHttpd
''' <summary>
''' One request as HttpClient feeds it: the request line and header lines through
''' ParseRequestHeader (an empty line ends them), then the body through AppendContent.
''' Bad input makes the request invalid with a status for the answer; it never throws.
''' </summary>
Public Class HttpRequest : Implements IDisposable
	''' <summary> The longest header line HttpClient waits for. </summary>
	Public Const MaxRequestLength As Integer = 8192

	Protected ReadOnly mClient As HttpClient
	Protected ReadOnly mResponse As HttpResponse
	Protected ReadOnly mRequestHeaders As New HttpRequestHeaders()
	Protected ReadOnly mContent As New MemoryStream()
	Protected mMethod As String
	Protected mTarget As String
	Protected mVersion As String
	Protected mUri As Uri
	Protected mHttpFile As String
	Protected mIsValid As Boolean = True
	Protected mHeadersDone As Boolean
	Protected mContentLength As Long
	Protected mConnectionMode As ConnectionMode

	Public Sub New(Client As HttpClient)
		mClient = Client
		mResponse = New HttpResponse(Me)
	End Sub

#Region " Properties "
	Public ReadOnly Property Client As HttpClient
		Get
			Return mClient
		End Get
	End Property

	Public ReadOnly Property Method As String
		Get
			Return mMethod
		End Get
	End Property

	''' <summary> "HTTP/1.1" or "HTTP/1.0". </summary>
	Public ReadOnly Property Version As String
		Get
			Return mVersion
		End Get
	End Property

	Public ReadOnly Property Uri As Uri
		Get
			Return mUri
		End Get
	End Property

	''' <summary> The path without its first "/" and without the query, still %-encoded. </summary>
	Public ReadOnly Property HttpFile As String
		Get
			Return mHttpFile
		End Get
	End Property

	Public ReadOnly Property RequestHeaders As HttpRequestHeaders
		Get
			Return mRequestHeaders
		End Get
	End Property

	Public ReadOnly Property IsValid As Boolean
		Get
			Return mIsValid
		End Get
	End Property

	''' <summary> Stays 0 until the header block has ended. </summary>
	Public ReadOnly Property ContentLength As Long
		Get
			Return If(mHeadersDone, mContentLength, 0)
		End Get
	End Property

	Public ReadOnly Property Complete As Boolean
		Get
			Return mHeadersDone AndAlso mContent.Length >= mContentLength
		End Get
	End Property

	''' <summary> The raw Connection header. </summary>
	Public ReadOnly Property ConnectionHeader As String
		Get
			Return TryCast(mRequestHeaders("Connection"), String)
		End Get
	End Property

	Public Property ConnectionMode As ConnectionMode
		Get
			Return mConnectionMode
		End Get
		Friend Set(value As ConnectionMode)
			mConnectionMode = value
		End Set
	End Property

	Public ReadOnly Property Response As HttpResponse
		Get
			Return mResponse
		End Get
	End Property
#End Region

#Region " Methods "
	Public Sub ParseRequestHeader(Line As String)
		If mMethod Is Nothing Then
			If Line = "" Then Exit Sub
			Dim Parts() As String = Line.Split(" "c)
			If Parts.Length = 3 AndAlso Parts(0) <> "" AndAlso Parts(1) <> "" AndAlso Parts(2).StartsWith("HTTP/", StringComparison.Ordinal) Then
				mMethod = Parts(0) : mTarget = Parts(1) : mVersion = Parts(2)
			Else
				mMethod = "" : SetInvalid(STATUS_BAD_REQUEST)
			End If
		ElseIf Line <> "" Then
			Dim iColon As Integer = Line.IndexOf(":"c)
			If iColon < 1 Then SetInvalid(STATUS_BAD_REQUEST) : Exit Sub
			mRequestHeaders(Line.Substring(0, iColon).Trim()) = Line.Substring(iColon + 1).Trim()
		Else
			EndHeaders()
		End If
	End Sub

	Protected Sub EndHeaders()
		mHeadersDone = True
		If Not mIsValid Then Exit Sub

		Dim Length As String = TryCast(mRequestHeaders("Content-Length"), String)
		If Length IsNot Nothing AndAlso Not Long.TryParse(Length, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, mContentLength) Then
			SetInvalid(STATUS_BAD_REQUEST) : Exit Sub
		ElseIf mContentLength > mClient.Server.MaxPostLength Then
			mContentLength = 0 : SetInvalid(STATUS_REQUEST_ENTITY_TOO_LARGE) : Exit Sub
		End If

		Dim Connection As String = ConnectionHeader
		If String.Equals(Connection, "close", StringComparison.OrdinalIgnoreCase) OrElse
		 (mVersion = "HTTP/1.0" AndAlso Not String.Equals(Connection, "keep-alive", StringComparison.OrdinalIgnoreCase)) Then
			mConnectionMode = ConnectionMode.Close
		End If

		Try
			Dim Host As String = TryCast(mRequestHeaders("Host"), String)
			If Not mTarget.StartsWith("/", StringComparison.Ordinal) Then
				mUri = mClient.Server.ResolveUri(mTarget)
				mHttpFile = Mid(mUri.AbsolutePath, 2)
			Else
				mUri = If(String.IsNullOrEmpty(Host), mClient.Server.ResolveServerUri(mTarget), mClient.Server.ResolveHostUri(Host, mTarget))
				Dim iQuery As Integer = mTarget.IndexOfAny(New Char() {"?"c, "#"c})
				mHttpFile = Mid(If(iQuery < 0, mTarget, mTarget.Substring(0, iQuery)), 2)
			End If
		Catch ex As UriFormatException
			SetInvalid(STATUS_BAD_REQUEST)
		End Try
	End Sub

	Protected Sub SetInvalid(Status As String)
		mIsValid = False
		mResponse.StatusCode = Status
		mConnectionMode = ConnectionMode.Close
	End Sub

	''' <summary> Keeps the body up to Content-Length; later bytes are dropped. </summary>
	Public Sub AppendContent(Buffer() As Byte, Offset As Integer, Count As Integer)
		mContent.Write(Buffer, Offset, CInt(Math.Min(Count, mContentLength - mContent.Length)))
	End Sub

	''' <summary> The body, read from its start. </summary>
	Public Function GetInputStream() As Stream
		Return New MemoryStream(mContent.GetBuffer(), 0, CInt(mContent.Length), False)
	End Function

	''' <summary> Answers with the status alone when the handler sent nothing, and ends a chunked body. </summary>
	Public Sub Finished()
		If Not mResponse.HeadersSent Then
			mResponse.SendStatus(If(mResponse.StatusCode = "", STATUS_INTERNAL_SERVER_ERROR, mResponse.StatusCode))
		End If
		mResponse.EndBody()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		mContent.Dispose()
	End Sub
#End Region
End Class
End Namespace
