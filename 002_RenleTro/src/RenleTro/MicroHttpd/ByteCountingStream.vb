' Wraps another stream so that writes pass straight through while a running byte count is kept and
' read back through Position. Reading, seeking and setting Length or Position all throw
' NotSupportedException. The flag on WriteCounted lets bytes go through without adding to the
' count.
Namespace RenleTro.MicroHttpd
''' <summary>
''' A write-only stream over another that counts the bytes written through it. Closing it leaves
''' the inner stream open.
''' </summary>
Friend Class ByteCountingStream
    Inherits IO.Stream
    Protected _innerStream As IO.Stream
    ''' <summary>
    ''' Starts at 0 and only grows. It is a Long, so it does not overflow past 2 GB.
    ''' </summary>
    Protected _byteCount As Long
    Public Sub New(BaseStream As IO.Stream)
        _innerStream = BaseStream
    End Sub
    Public Overrides Sub Write(Buffer() As Byte, Offset As Integer, Count As Integer)
        ' Every public write is counted. For example, Write(buf, 4, 10) adds 10 to Position.
        WriteCounted(Buffer, Offset, Count, True)
    End Sub
    ''' <summary> Writes to the inner stream; only counted bytes add to the count (Position). </summary>
    Protected Sub WriteCounted(Buffer() As Byte, Offset As Integer, Count As Integer, Counted As Boolean)
        _innerStream.Write(Buffer, Offset, Count)
        ' The count is added only after the inner write returns, so a write that throws leaves
        ' Position unchanged.
        If Counted Then _byteCount += Count
    End Sub
    Public Overrides Sub Flush()
        _innerStream.Flush()
    End Sub
    Public Overrides ReadOnly Property CanRead As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanSeek As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property Length As Long
        Get
            ' The total is never known here, so callers read Position for the bytes written so
            ' far.
            Throw New NotSupportedException()
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            ' Bytes written so far, not a seek offset.
            Return _byteCount
        End Get
        Set(value As Long)
            Throw New NotSupportedException()
        End Set
    End Property
    Public Overrides Function Read(Buffer() As Byte, Offset As Integer, Count As Integer) As Integer
        Throw New NotSupportedException()
    End Function
    Public Overrides Function Seek(Offset As Long, Origin As IO.SeekOrigin) As Long
        Throw New NotSupportedException()
    End Function
    Public Overrides Sub SetLength(Value As Long)
        Throw New NotSupportedException()
    End Sub
End Class
End Namespace
