Namespace RenleTro.RFID.EPCglobal.TDS

	''' <summary>Builds one kind of non-EPC tag; registered with NonEPCTagFactory.</summary>
	<CLSCompliant(False)>
	Public MustInherit Class NonEPCTagSubFactory

		Protected mEnableDualTagAccessFIDRanges As Boolean

		Protected Sub New()
		End Sub

		''' <summary>True when tags of this kind may carry the AFI.</summary>
		Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean

		''' <summary>True when the URI names this kind of tag.</summary>
		Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean

		''' <summary>The tag for the PC word and EPC words, or Nothing when they are not a valid tag of this kind.</summary>
		Public MustOverride Function Create(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag

		Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag

		Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag

	End Class

End Namespace
