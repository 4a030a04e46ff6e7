Imports System.Runtime.CompilerServices

Namespace RenleTro.Utility

	''' <summary>Array helpers used by the tag library and the reader code.</summary>
	Public Module ArrayEx

		''' <summary>Copies Count elements of Values, starting at Index.</summary>
		<Extension()>
		Public Function GetSubset(Of T)(ByVal Values As T(), ByVal Index As Integer, ByVal Count As Integer) As T()
			Dim result(Count - 1) As T
			Array.Copy(Values, Index, result, 0, Count)
			Return result
		End Function

		''' <summary>Formats each element with Format and joins them with Separator, e.g. words as "X4" hex.</summary>
		<Extension()>
		Public Function AsString(Of T)(ByVal Values As T(), ByVal Format As String, ByVal Separator As String) As String
			Return String.Join(Separator, Values.Select(Function(v) If(TypeOf v Is IFormattable, DirectCast(v, IFormattable).ToString(Format, Nothing), v.ToString())))
		End Function

		''' <summary>Reads Count bytes from Index as ASCII text.</summary>
		<Extension()>
		Public Function AsString(ByVal Values As Byte(), ByVal Index As Integer, ByVal Count As Integer) As String
			Return System.Text.Encoding.ASCII.GetString(Values, Index, Count)
		End Function

	End Module

End Namespace
