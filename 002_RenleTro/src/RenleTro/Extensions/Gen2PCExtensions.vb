Imports System.Runtime.CompilerServices

Namespace RenleTro.Extensions

	''' <summary>
	''' Gen2 PC word fields: bits 15-11 EPC length in words, bit 10 UMI, bit 9 XI, bit 8 T
	''' (non-EPC), bits 7-0 AFI.
	''' </summary>
	Public Module Gen2PCExtensions

		''' <summary>The EPC length the PC declares, in bits.</summary>
		<Extension()>
		Public Function GetNumBits(ByVal Gen2PC As UInt16) As Integer
			Return (Gen2PC >> 11) * 16
		End Function

		''' <summary>True when the UMI bit is clear.</summary>
		<Extension()>
		Public Function CheckUMI(ByVal Gen2PC As UInt16) As Boolean
			Return (Gen2PC And &H400US) = 0
		End Function

		<Extension()>
		Public Function GetAFI(ByVal Gen2PC As UInt16) As Byte
			Return CByte(Gen2PC And &HFFUS)
		End Function

	End Module

End Namespace
