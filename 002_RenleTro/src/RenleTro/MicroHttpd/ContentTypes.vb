' Maps a file extension such as ".png" to a MIME content type, first from a built-in table and
' then from the "Content Type" value under the extension's key in the Windows registry's classes
' root. A type found in the registry is written back into the shared table under a lock, so later
' calls for that extension are answered from memory. An extension found in neither place yields
' Nothing.
Namespace RenleTro.MicroHttpd
Public Module ContentTypes
	''' <summary>
	''' Keys include the leading dot, so callers must pass ".jpg", not "jpg". Several extensions
	''' share one type; for example, ".jpg", ".jpeg" and ".jpe" all give image/jpeg.
	''' </summary>
	Private ReadOnly _Types As Hashtable = New Hashtable(New CaseInsensitiveEqualityComparer()) From {
		{".bin", "application/octet-stream"},
		{".dat", "application/octet-stream"},
		{".cab", "application/octet-stream"},
		{".jpg", "image/jpeg"},
		{".jpeg", "image/jpeg"},
		{".jpe", "image/jpeg"},
		{".gif", "image/gif"},
		{".png", "image/png"},
		{".ico", "image/x-icon"},
		{".svg", "image/svg+xml"},
		{".css", "text/css"},
		{".js", "application/javascript"},
		{".json", "application/json"},
		{".xml", "application/xml"},
		{".pdf", "application/pdf"},
		{".ai", "application/postscript"},
		{".eps", "application/postscript"},
		{".ps", "application/postscript"},
		{".tif", "image/tiff"},
		{".tiff", "image/tiff"},
		{".zip", "application/zip"},
		{".gz", "application/x-gzip"},
		{".doc", "application/msword"},
		{".dot", "application/msword"},
		{".wbk", "application/msword"},
		{".bmp", "image/bmp"},
		{".dib", "image/bmp"},
		{".docx", "application/vnd.openxmlformats-officedocument.wordprocessingml.document"},
		{".xls", "application/vnd.ms-excel"},
		{".xlsx", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"},
		{".ppt", "application/vnd.ms-powerpoint"},
		{".pptx", "application/vnd.openxmlformats-officedocument.presentationml.presentation"},
		{".rtf", "application/rtf"},
		{".csv", "text/csv"},
		{".tar", "application/x-tar"},
		{".7z", "application/x-7z-compressed"},
		{".rar", "application/x-rar-compressed"},
		{".htm", "text/html"},
		{".html", "text/html"},
		{".shtml", "text/html"},
		{".hxt", "text/html"},
		{".mov", "video/quicktime"},
		{".qt", "video/quicktime"},
		{".mqv", "video/quicktime"},
		{".txt", "text/plain"},
		{".c", "text/plain"},
		{".cpp", "text/plain"},
		{".h", "text/plain"},
		{".hpp", "text/plain"},
		{".cs", "text/plain"},
		{".vb", "text/plain"},
		{".asm", "text/plain"},
		{".bas", "text/plain"},
		{".inc", "text/plain"},
		{".mid", "audio/mid"},
		{".midi", "audio/mid"},
		{".rmi", "audio/mid"},
		{".wav", "audio/wav"},
		{".wave", "audio/wav"},
		{".mp4", "video/mp4"},
		{".mp4v", "video/mp4"},
		{".mp3", "audio/mpeg"},
		{".avi", "video/x-msvideo"},
		{".webm", "video/webm"},
		{".woff", "application/font-woff"}
		}
	
	Public Function GetExtensionType(Extension As String) As String
		'Get the type for the extension from the local hash-table. If it exists,
		'return it at once.
		Dim [Type] As String
		
		' A missing key makes the Hashtable indexer return Nothing rather than throw, so TryCast
		' gives Nothing and control falls through to the registry.
		[Type] = TryCast(_Types(Extension), String)
		If [Type] IsNot Nothing Then
			Return [Type]
		End If
		
		'If it doesn't exist locally, check the Windows Registry. If it exists,
		'store a local copy of it so that we never have to look it up again in this
		'execution, and return it.
		Try
			[Type] = GetExtensionTypeFromRegistry(Extension)

		Catch ex As MemberAccessException
		Catch ex As NotImplementedException
		Finally
			' Finally also runs after a caught exception, when [Type] is still the Nothing left by
			' the table lookup. Only non-Nothing results are cached, so an unknown extension goes
			' back to the registry on every call.
			If [Type] IsNot Nothing Then
				SyncLock _Types
					_Types(Extension) = [Type]
				End SyncLock
			End If
		End Try
		
		GetExtensionType = [Type]
		
	End Function
	
	Private Function GetExtensionTypeFromRegistry(Extension As String) As String
		Dim Subkey As Microsoft.Win32.RegistryKey
		
		' Opens the key read-only; a missing key gives Nothing, and the function then returns
		' Nothing.
		Subkey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Extension, False)
		If Subkey IsNot Nothing Then
			
			Dim Value = Subkey.GetValue("Content Type")
			Subkey.Close()
			' Only a string value is accepted; a missing value or a value of another type gives
			' Nothing.
			If TypeOf(Value) Is String Then
				Return CStr(Value)
			End If
			
		End If
		
		GetExtensionTypeFromRegistry = Nothing
		
	End Function
	
End Module
End Namespace
