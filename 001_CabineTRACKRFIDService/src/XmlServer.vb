' Serves XML requests over HTTP. The whole body of each valid POST is passed, with a client id
' taken from the URL-decoded User-Agent header, to subscribers of XmlRequest, and they supply the
' reply text that goes back to the client. Any other method gets a Not Implemented status. The
' default is every local address on port 14220.
Imports System.Net
Imports System.IO
Imports RenleTro.MicroHttpd
Imports RenleTro.Logger
Imports RenleTro.Utility.UrlUtil

Public Class XmlServer
    Inherits HttpServer

    Public Const DEFAULT_XML_PORT_NUMBER As Integer = 14220

    Public Delegate Sub XmlRequestDelegate(ByVal xs As XmlServer, ByVal ClientId As String, ByVal ReqXmlText As String, ByRef RspXmlText As String)
    Public Event XmlRequest As XmlRequestDelegate
    Public Delegate Function RequestHandlerDelegate(ByVal XmlDoc As Xml.XmlDocument) As String
    Protected mRequestHandlers As New Dictionary(Of String, RequestHandlerDelegate)

    Sub New()
        Me.New(DEFAULT_XML_PORT_NUMBER)
    End Sub

    Sub New(ByVal Port As Integer)
        Me.New(Net.IPAddress.Any, Port)
    End Sub

    Sub New(ByVal LocalAddress As IPAddress, ByVal Port As Integer)
        MyBase.New(LocalAddress, Port, "XmlSrv")
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws if ReqName is already registered, so each request name holds one
    ''' handler.
    ''' </summary>
    Sub AddRequestHandler(ByVal ReqName As String, ByVal RequestHandler As RequestHandlerDelegate)
        mRequestHandlers.Add(ReqName, RequestHandler)
    End Sub

    Protected Overrides Sub OnClientConnected(ByVal Client As HttpClient)
        MyBase.OnClientConnected(Client)
    End Sub

    Protected Overrides Sub OnValidRequestReceived(ByVal Client As HttpClient, ByVal Request As HttpRequest)
        MyBase.OnValidRequestReceived(Client, Request)
        Select Case Request.Method
            Case MicroHttpd.METHOD_POST
                ProcessPostRequest(Client, Request)
            Case Else
                SendErrorResponse(Client, Request, MicroHttpd.STATUS_NOT_IMPLEMENTED)
                Log(LogLevel.Info, "Received a non-POST Request: {0}", Request.Method)
        End Select
    End Sub

    Protected Friend Sub ProcessPostRequest(ByVal Client As HttpClient, ByVal Request As HttpRequest)
        Try
            Dim Reader As New StreamReader(Request.GetInputStream)
            Dim ReqXmlText As String = Reader.ReadToEnd
            Dim RspXmlText As String = Nothing

            ' Handlers write the reply through the ByRef RspXmlText. With several subscribers,
            ' each one sees the value left by the one before it, and with none the value is still
            ' Nothing when it is sent.
            RaiseEvent XmlRequest(Me, UrlDecode(Request.RequestHeaders.UserAgent), ReqXmlText, RspXmlText)

            Request.Client.SendResponse(RspXmlText)
        Catch ex As Exception
            Log(LogLevel.Error, "Exception encountered while reading request payload: {0}", ex)
            ' After logging, the error is wrapped and thrown again, so the caller still sees the
            ' failure, with the original exception as InnerException.
            Throw New Exception("Error Reading Request Payload - See inner exception for details", ex)
        End Try

    End Sub

End Class
