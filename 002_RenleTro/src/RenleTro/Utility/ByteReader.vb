Namespace RenleTro.Utility

	''' <summary>Reads values from a byte array, most significant byte first (the order ByteWriter writes).</summary>
	Public Class ByteReader

		Protected mBuffer As Byte()
		Protected mPosition As Integer

		Public Sub New(ByVal Buffer As Byte())
			mBuffer = Buffer
		End Sub

		Public Function ReadByte() As Byte
			Return CByte(ReadBigEndian(1))
		End Function

		Public Function ReadUInt16() As UInt16
			Return CUShort(ReadBigEndian(2))
		End Function

		Public Function ReadUInt32() As UInt32
			Return CUInt(ReadBigEndian(4))
		End Function

		Public Function ReadULong() As ULong
			Return ReadBigEndian(8)
		End Function

		''' <summary>Throws EndOfStreamException when fewer than Count bytes are left.</summary>
		Protected Function ReadBigEndian(ByVal Count As Integer) As ULong
			If mPosition + Count > mBuffer.Length Then Throw New System.IO.EndOfStreamException()
			Dim value As ULong = 0
			For i As Integer = 0 To Count - 1
				value = (value << 8) Or mBuffer(mPosition + i)
			Next
			mPosition += Count
			Return value
		End Function

	End Class

End Namespace
