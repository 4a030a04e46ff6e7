' Sends each Write call to the underlying stream as one HTTP/1.1 chunk: the byte count in hex,
' CRLF, the data, CRLF, then a flush. For example, 255 bytes get the header "FF".
Namespace RenleTro.MicroHttpd
Friend NotInheritable Class ChunkedEncodingStream
    Inherits ByteCountingStream
    Public Sub New(BaseStream As IO.Stream)
        MyBase.New(BaseStream)
    End Sub
    ''' <summary>
    ''' Only the payload goes through WriteCounted, while the header and trailing CRLF go straight
    ''' to the inner stream. A Count of zero writes "0" CRLF CRLF, which is the chunked end marker.
    ''' </summary>
    Public Overrides Sub Write(Buffer() As Byte, Offset As Integer, Count As Integer)
        Dim ChunkHeader As String = Count.ToString("X", System.Globalization.CultureInfo.InvariantCulture) & vbCrLf
        Dim vbCrLfBytes() As Byte
        Dim ChunkHeaderBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(ChunkHeader)
        _innerStream.Write(ChunkHeaderBytes, 0, ChunkHeaderBytes.Length)
        WriteCounted(Buffer, Offset, Count, True)
        vbCrLfBytes = System.Text.Encoding.ASCII.GetBytes(vbCrLf)
        _innerStream.Write(vbCrLfBytes, 0, vbCrLfBytes.Length)
        _innerStream.Flush()
    End Sub
End Class
End Namespace
