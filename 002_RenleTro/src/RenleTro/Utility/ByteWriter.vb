Namespace RenleTro.Utility

	''' <summary>
	''' Collects values as bytes, most significant byte first (the order ByteReader reads), so
	''' text packed into a number reads in order in the tag hex.
	''' </summary>
	Public Class ByteWriter

		Protected mBuffer As New List(Of Byte)

		Public Sub Write(ByVal Value As Byte)
			mBuffer.Add(Value)
		End Sub

		Public Sub Write(ByVal Value As UInt16)
			WriteBigEndian(Value, 2)
		End Sub

		Public Sub Write(ByVal Value As UInt32)
			WriteBigEndian(Value, 4)
		End Sub

		Public Sub Write(ByVal Value As ULong)
			WriteBigEndian(Value, 8)
		End Sub

		Protected Sub WriteBigEndian(ByVal Value As ULong, ByVal Count As Integer)
			For i As Integer = Count - 1 To 0 Step -1
				mBuffer.Add(CByte((Value >> (8 * i)) And &HFFUL))
			Next
		End Sub

		''' <summary>The bytes written so far.</summary>
		Public ReadOnly Property ReadBuffer() As Byte()
			Get
				Return mBuffer.ToArray()
			End Get
		End Property

		Public Function GetBytes() As Byte()
			Return ReadBuffer
		End Function

		Public ReadOnly Property CopyAllWrittenBytes() As Byte()
			Get
				Return ReadBuffer
			End Get
		End Property

	End Class

End Namespace
