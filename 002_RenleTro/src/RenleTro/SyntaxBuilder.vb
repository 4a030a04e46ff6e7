Namespace RenleTro
''' <summary>
''' Builds pieces of markup. Text is HTML-encoded.
''' </summary>
Public Class SyntaxBuilder

    Public Shared Function HtmlTableData(Text As String) As String
        Return "<td>" & System.Net.WebUtility.HtmlEncode(Text) & "</td>"
    End Function

End Class
End Namespace
