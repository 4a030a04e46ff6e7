Namespace RenleTro.Utility
Public Class UrlUtil
	''' <summary> Decodes %XX escapes and "+"; Nothing stays Nothing. </summary>
	Public Shared Function UrlDecode(Text As String) As String
		Return Net.WebUtility.UrlDecode(Text)
	End Function
End Class
End Namespace
