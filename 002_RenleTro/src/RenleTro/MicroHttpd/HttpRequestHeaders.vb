Namespace RenleTro.MicroHttpd
''' <summary> Request headers by name, whatever their case. </summary>
Public Class HttpRequestHeaders : Inherits Hashtable
	Public Sub New()
		MyBase.New(New CaseInsensitiveEqualityComparer())
	End Sub

	Public ReadOnly Property UserAgent As String
		Get
			Return TryCast(Me("User-Agent"), String)
		End Get
	End Property
End Class
End Namespace
