Namespace RenleTro.MicroHttpd
''' <summary>
''' Methods and status lines. Module members are reached as MicroHttpd.X from code that imports
''' RenleTro.
''' </summary>
Public Module HttpConstants
	Public Const METHOD_POST As String = "POST"
	Public Const STATUS_OK As String = "200 OK"
	Public Const STATUS_BAD_REQUEST As String = "400 Bad Request"
	Public Const STATUS_NOT_FOUND As String = "404 Not Found"
	Public Const STATUS_REQUEST_ENTITY_TOO_LARGE As String = "413 Request Entity Too Large"
	Public Const STATUS_INTERNAL_SERVER_ERROR As String = "500 Internal Server Error"
	Public Const STATUS_NOT_IMPLEMENTED As String = "501 Not Implemented"
End Module
End Namespace
