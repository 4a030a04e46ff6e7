' Two string helpers: replacing every occurrence of one character, and testing a string against a
' regular expression.
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace RenleTro.Utility

	Public Module StringEx

		''' <summary>Replaces every TrimChar in Value with Replacement (e.g. drops NUL padding).</summary>
		Public Function TrimChars(ByVal Value As String, ByVal TrimChar As Char, ByVal Replacement As String) As String
			Return Value.Replace(TrimChar.ToString(), Replacement)
		End Function

		<Extension()>
		Public Function IsMatchToRegexPattern(ByVal Value As String, ByVal Pattern As String) As Boolean
			' Matches anywhere in Value unless Pattern is anchored; a Nothing Value or Pattern
			' throws ArgumentNullException.
			Return Regex.IsMatch(Value, Pattern)
		End Function

	End Module

End Namespace
