Namespace RenleTro.MicroHttpd
''' <summary>
''' Thrown by a request handler to answer with StatusCode, e.g. "404 Not Found". An empty
''' StatusCode means an internal error.
''' </summary>
Public Class HttpRequestException : Inherits Exception
	Public ReadOnly Property StatusCode As String

	Public Sub New(StatusCode As String, Message As String)
		MyBase.New(Message)
		Me.StatusCode = StatusCode
	End Sub
End Class

Public Class HttpNotFoundException : Inherits HttpRequestException
	Public Sub New(Message As String)
		MyBase.New(STATUS_NOT_FOUND, Message)
	End Sub
End Class
End Namespace
