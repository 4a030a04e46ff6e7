' Builds the messages of the exceptions a tag encoding scheme throws when it refuses a field value
' or a URI. The public base constructor puts the scheme, part and value in front of the reason.
' The field exceptions pass through it, while the URI constructors pass a whole message to the
' protected constructor.
Namespace RenleTro.RFID.EPCglobal.TDS

	''' <summary>A tag field value, or a tag text, that an encoding scheme refuses. Each tag family throws its own subclass.</summary>
	Public Class EncodingException
		Inherits Exception

		Public Sub New(ByVal Scheme As String, ByVal Part As Object, ByVal Value As Object, ByVal Message As String)
			' For example, Scheme "X", Part "Serial", Value 70000 and a range reason give "X
			' Serial '70000': Value must lie in 0 to 65535."
			MyBase.New(String.Format("{0} {1} '{2}': {3}", Scheme, Part, Value, Message))
		End Sub

		''' <summary>
		''' Lets subclasses give a full message that does not follow the scheme, part and value
		''' pattern.
		''' </summary>
		Protected Sub New(ByVal Message As String)
			MyBase.New(Message)
		End Sub

	End Class

	Public Class EPCFieldInvalidException
		Inherits EncodingException

		Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object)
			MyBase.New(Scheme, Field, Value, "Value is invalid.")
		End Sub

		Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, ByVal Message As String)
			MyBase.New(Scheme, Field, Value, Message)
		End Sub

		Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, ByVal Min As Object, ByVal Max As Object)
			MyBase.New(Scheme, Field, Value, String.Format("Value must lie in {0} to {1}.", Min, Max))
		End Sub

	End Class

	Public Class CTCodingException
		Inherits EncodingException

		Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, ByVal Message As String)
			MyBase.New(Scheme, Field, Value, Message)
		End Sub

		Public Sub New(ByVal Scheme As String, ByVal Uri As String)
			' The indices swap the arguments, so the URI comes first in the text.
			MyBase.New(String.Format("'{1}' is not a {0} URI.", Scheme, Uri))
		End Sub

	End Class

	Public Class TagFieldValueException
		Inherits EncodingException

		Public Sub New(ByVal Scheme As String, ByVal Field As String, ByVal Value As Object, ByVal Message As String)
			MyBase.New(Scheme, Field, Value, Message)
		End Sub

	End Class

	Public Class TagUriFormatException
		Inherits EncodingException

		Public Sub New(ByVal Scheme As String, ByVal Uri As String)
			MyBase.New(String.Format("'{1}' is not a {0} URI.", Scheme, Uri))
		End Sub

	End Class

End Namespace
