Namespace RenleTro.RFID.EPCglobal.TDS

	''' <summary>Checks on a Gen2 PC word.</summary>
	Public NotInheritable Class Gen2Tag

		''' <summary>True when the PC declares EPC data and marks a non-EPC (AFI) tag.</summary>
		<CLSCompliant(False)>
		Public Shared Function Gen2PCValidForType(ByVal Gen2PC As UInt16) As Boolean
			Return NonEPCTag.HasDataLengthFieldInEPCData(Gen2PC) AndAlso NonEPCTag.IsNonEPCTag(Gen2PC)
		End Function

	End Class

	Public NotInheritable Class BitOperations

		''' <summary>A Gen2 PC carries no checksum: this is the structural check of Gen2Tag.Gen2PCValidForType.</summary>
		<CLSCompliant(False)>
		Public Shared Function IsValidGen2PCChecksum(ByVal Gen2PC As UInt16) As Boolean
			Return Gen2Tag.Gen2PCValidForType(Gen2PC)
		End Function

	End Class

	<CLSCompliant(False)>
	Public NotInheritable Class TDSUtils

		''' <summary>Separates the PC word from the EPC words in tag hex.</summary>
		Public Const PcBitIdentifier As String = ":"

		''' <summary>The AFI byte of a non-EPC tag's PC word.</summary>
		Public Shared Function GetTagHeaderFromPC(ByVal Gen2PC As UInt16) As Byte
			Return NonEPCTag.PCToAFI(Gen2PC)
		End Function

		''' <summary>The EPC length in words.</summary>
		Public Shared Function GetEPCLengthFromPC(ByVal Gen2PC As UInt16) As Integer
			Return Gen2PC >> 11
		End Function

		Public Shared Function GetWordCountFromBitCount(ByVal NumBits As Integer) As Integer
			Return (NumBits + 15) \ 16
		End Function

		Public Shared Function IsNonEPCTagFromPC(ByVal Gen2PC As UInt16) As Boolean
			Return NonEPCTag.IsNonEPCTag(Gen2PC)
		End Function

	End Class

	Public NotInheritable Class AFI

		''' <summary>AFIs that readers answer to.</summary>
		Public Enum ResponseAFI As Byte
			HandheldScanner_1Bit = &H10
			Rail_1Bit = &H10
			HandheldScanner_2Bits = &H11
			Rail_2Bit = &H11
			HandheldScanner_3Bits = &H12
		End Enum

	End Class

	''' <summary>Whether an AFI is for private or public use.</summary>
	Public Enum RFID4TS
		[Public] = 0
		[Private] = 1
	End Enum

	''' <summary>Data storage format identifiers (used as the AFI of the tags that carry them).</summary>
	Public Enum DSFID As Byte
		AWCDOORBAY = &H83
	End Enum

	Public NotInheritable Class Constants
		Public Const UriPreamble_CALVENEX_DoorBay As String = "urn:mellelio:tag:calvenex-baytag:"
	End Class

	Public Enum EPCBitLength
		_096_Bits = 96
	End Enum

End Namespace
