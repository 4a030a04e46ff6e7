' Checks the four CALVENEX tag codecs against the shared NonEPCTag registry. Each type is built
' from its fields and encoded to a URI, to PC plus EPC words, and to hex. Each form is decoded
' back through the registry, then corrupted words from WithBits show that bad data gives Nothing
' or an invalid tag. The shared constructor registers the factories before any test, because every
' registry lookup depends on them. WithBits and ReadBits count bit offsets MSB-first from the top
' of the first EPC word.
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX

Public Class TagTests

	''' <summary>
	''' Runs once before the first test in the class; without these calls the registry has no
	''' factory, and generic decodes give Nothing.
	''' </summary>
	Shared Sub New()
		CALVENEX96Factory.Register()
		CALVENEXBayTagFactory.Register()
		CALVENEXEmployeeFactory.Register()
		CALVENEXPlacardFactory.Register()
	End Sub

	''' <summary> The tag's URI, its PC + EPC words and its hex each decode through the registry to an equal tag of the same class. </summary>
	Private Shared Function AssertDecodes(Of T As NonEPCTag)(Tag As T) As T
		' The URI is the type's prefix plus its encoding string, and the String conversion must
		' produce the same text.
		Dim Uri As String = Tag.UriTagPrefix & Tag.GetEncodingString()
		Assert.Equal(Uri, CType(Tag, String))
		' Three separate routes: the URI text, the PC word with the EPC words, and the hex form.
		' Each must build the same class and an equal tag, and the hex is shown on failure.
		For Each Decoded As NonEPCTag In {NonEPCTag.TryGetTagFromRawURI(Uri), NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Tag.EPCData), NonEPCTag.TryGetTagFromTagEncodingHex(Tag.TagHex)}
			Assert.IsType(Of T)(Decoded)
			Assert.True(Tag.Equals(Decoded), Decoded.TagHex)
		Next
		' Returns a fresh decode, so callers check every field on an object built only from the
		' words.
		Return DirectCast(NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Tag.EPCData), T)
	End Function

	''' <summary> Writes Value MSB-first into bits [Offset, Offset + Length) of a copy of the EPC words. </summary>
	Private Shared Function WithBits(Words As UShort(), Offset As Integer, Length As Integer, Value As ULong) As UShort()
		' Works on a clone so the tag's own words stay unchanged. Bit k lies in word k \ 16 at
		' mask 1 << (15 - k Mod 16), so k = 28 is word 1 with mask 1 << 3. Field bit i takes value
		' bit Length-1-i, so the top bit of Value lands at Offset.
		Dim w As UShort() = CType(Words.Clone(), UShort())
		For i As Integer = 0 To Length - 1
			Dim k As Integer = Offset + i, Mask As Integer = 1 << (15 - k Mod 16)
			w(k \ 16) = CUShort(If(((Value >> (Length - 1 - i)) And 1UL) = 1UL, w(k \ 16) Or Mask, w(k \ 16) And Not Mask))
		Next
		Return w
	End Function

	Private Shared Function NewCalvenex96() As CALVENEX96
		Return New CALVENEX96(CALVENEX96.FilterValues.Pallet, CALVENEX96.ProcessCodes.Glazed, "X123456789012", CALVENEX96.ProcessCodes.InsertPanel,
							  255, 31, 1, #12/31/2031#, 3, 16383)
	End Function

	<Fact>
	Public Sub Calvenex96EncodesDecodesAndValidates()
		Dim Tag As CALVENEX96 = NewCalvenex96()
		Dim Back As CALVENEX96 = AssertDecodes(Tag)
		For Each t As CALVENEX96 In {Tag, Back}
			Assert.Equal(CALVENEX96.FilterValues.Pallet, t.FilterValue)
			Assert.Equal(CALVENEX96.ProcessCodes.Glazed, t.ProcCode)
			Assert.Equal("X123456789012", t.ItemNumber)
			Assert.Equal(CALVENEX96.ProcessCodes.InsertPanel, t.ProcCodeCheck)
			Assert.Equal(Of Byte)(255, t.MfrCode)
			Assert.Equal(Of Byte)(31, t.PlantCode)
			Assert.Equal(Of Byte)(1, t.StationId)
			Assert.Equal(#12/31/2031#, t.ShiftDate)
			Assert.Equal(Of Byte)(3, t.Shift)
			Assert.Equal(Of UShort)(16383, t.SerialNumber)
		Next
		' The URI lists the fields in constructor order, with the check process code shown as its
		' number 7.
		Assert.Equal("urn:mellelio:tag:calvenex-96:2.3.X123456789012.7.255.31.1.2031-12-31.3.16383", CType(Tag, String))
		' The setter refuses a manufacturer code of 0.
		Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.MfrCode = 0)
		Dim Zeros(5) As UShort ' MfrCode 0 and no shift date
		' The six words pass the PC check, so TryConvert returns an object; it fails validation,
		' and the registry returns Nothing.
		Assert.False(CALVENEX96.TryConvertTagDataToCALVENEX96(Tag.Gen2PC, Zeros).IsValid())
		Assert.Null(NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Zeros))
	End Sub

	<Fact>
	Public Sub BayTagEncodesDecodesAndValidates()
		Dim Tag As New CALVENEXBayTag("A", "B7", 5, 12, 34, 1)
		Dim Back As CALVENEXBayTag = AssertDecodes(Tag)
		For Each t As CALVENEXBayTag In {Tag, Back}
			Assert.Equal({"A", "B7", "5", "12", "34", "1"}, {t.Warehouse, t.Aisle, t.Bay.ToString(), t.Shelf.ToString(), t.Slot.ToString(), t.AntennaConfig.ToString()})
		Next
		' In the URI, bay is padded to two digits and slot and antenna setting to three;
		' RegistryDispatchesByUri shows the unpadded form is refused.
		Assert.Equal("urn:mellelio:tag:calvenex-baytag:1.2.A.B7.05.12.034.001", CType(Tag, String))
		Assert.True(Tag.IsValid())
		' Bay 128 and a lower-case aisle are both refused by the setters.
		Assert.Throws(Of CTCodingException)(Sub() Tag.Bay = 128)
		Assert.Throws(Of CTCodingException)(Sub() Tag.Aisle = "b7")
		Dim Corrupt As UShort() = WithBits(Tag.EPCData, 28, 8, AscW("a"c)) ' lower-case warehouse
		' A bad word decodes to an invalid tag instead of throwing, and the registry drops it.
		Assert.False(CALVENEXBayTag.TryConvertTagDataToCALVENEXBayTag(Tag.Gen2PC, Corrupt).IsValid())
		Assert.Null(NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Corrupt))
	End Sub

	<Fact>
	Public Sub EmployeeEncodesDecodesAndValidates()
		Dim Tag As New CALVENEXEmployee("AB12")
		Assert.Equal("AB12", Tag.BadgeId)
		Assert.Equal("AB12", AssertDecodes(Tag).BadgeId)
		' Header 1 and subheader 1 in word 0, the badge as eight ASCII bytes left-padded with NULs.
		Assert.Equal("3107:000500000000414231320000", Tag.TagHex)
		' More than eight characters, or lower case, are refused.
		Assert.Throws(Of TagFieldValueException)(Sub() Tag.BadgeId = "ABCDEFGHI")
		Assert.Throws(Of TagFieldValueException)(Sub() Tag.BadgeId = "ab")
		Dim Corrupt As UShort() = WithBits(Tag.EPCData, 80, 16, 1) ' reserved word set
		' For this type a set reserved word makes TryConvert return Nothing outright, not an
		' invalid tag.
		Assert.Null(CALVENEXEmployee.TryConvertTagDataToCALVENEXEmployee(Tag.Gen2PC, Corrupt))
	End Sub

	<Fact>
	Public Sub PlacardEncodesDecodesAndValidates()
		Dim Tag As New CALVENEXPlacard("Y7")
		Assert.Equal("Y7", Tag.ColorCode)
		Assert.Equal("Y7", AssertDecodes(Tag).ColorCode)
		Assert.Equal("urn:mellelio:tag:calvenex-placard:1.0.Y7", CType(Tag, String))
		' Five characters are too long, and punctuation is refused.
		Assert.Throws(Of EncodingException)(Sub() Tag.ColorCode = "ABCDE")
		Assert.Throws(Of EncodingException)(Sub() Tag.ColorCode = "a-b")
		Dim Corrupt As UShort() = WithBits(Tag.EPCData, 16, 32, 0) ' no colour code
		' This TryConvert takes the PC word as the first element of a single array; zeroing bits
		' 16 to 47 leaves a check digit that no longer holds.
		Assert.False(CALVENEXTool.IsValidCALVENEXCheckDigit(CALVENEXPlacard.TryConvertTagDataToCALVENEXPlacard({Tag.Gen2PC}.Concat(Corrupt).ToArray())))
		Assert.Null(NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Corrupt))
	End Sub

	<Fact>
	Public Sub PlacardColorCodeIsWhollyUpperCaseLettersOrDigits()
		' Every character is checked: one lower-case letter fails the whole code, and a comma
		' makes the constructor throw.
		Assert.False(CALVENEXPlacard.IsValidColorCode("Ab"))
		Assert.Throws(Of EncodingException)(Function() New CALVENEXPlacard("A,B"))
		Dim Placard As New CALVENEXPlacard("Y7")
		Dim MixedCase As UShort() = WithBits(Placard.EPCData, 16, 32, &H41622C2CUL) ' "Ab,,"
		' The registry also drops words that carry such a code.
		Assert.Null(NonEPCTag.GenerateTagFromData(Placard.Gen2PC, MixedCase))
	End Sub

	<Fact>
	Public Sub PCChecksAndTryConversionsFollowTheAFI()
		Dim Pallet As CALVENEX96 = NewCalvenex96()
		Dim Placard As New CALVENEXPlacard("Y7")
		Assert.True(CALVENEX96.IsValidGen2PC(Pallet.Gen2PC))
		' Another tag type's PC word gives Nothing, not an exception.
		Assert.Null(CALVENEX96.TryConvertTagDataToCALVENEX96(Placard.Gen2PC, Pallet.EPCData))
		' The placard conversion behaves the same way when given the pallet's PC word.
		Assert.Null(CALVENEXPlacard.TryConvertTagDataToCALVENEXPlacard({Pallet.Gen2PC}.Concat(Placard.EPCData).ToArray()))
	End Sub

	<Fact>
	Public Sub Calvenex96FieldsFillTheirWidthsWithoutTouchingNeighbours()
		' Every numeric field starts at 1, so any spill from a neighbouring field would show.
		Dim Tag As New CALVENEX96(CALVENEX96.FilterValues.SingleItem, CALVENEX96.ProcessCodes.Whitewood, "W0000001", 1, 1, 1, #1/1/2008#, 1, 1)
		' 16383 is 2^14 - 1, which sets every serial bit.
		Tag.SerialNumber = 16383
		Tag.ProcCodes = CALVENEX96.ProcessCodes.InsertPanel
		Assert.Equal(Of Byte)(1, Tag.Shift)
		Assert.Equal(Of Byte)(1, Tag.MfrCode)
		Assert.Equal("W0000001", Tag.ItemNumber)
		Assert.Equal(CALVENEX96.ProcessCodes.InsertPanel, Tag.ProcCodeCheck)
		' UniqueId holds a field of value 1 directly above the 14 serial bits: 16384 + 16383 =
		' 32767.
		Assert.Equal(CType((1 << 14) Or 16383, ULong), Tag.UniqueId)
		' Shift 0, station 32 and filter 8 are out of range, as is slot 1024 on a bay tag.
		Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.Shift = 0)
		Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.StationId = 32)
		Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.FilterValue = CType(8, CALVENEX96.FilterValues))
		Assert.Throws(Of CTCodingException)(Function() New CALVENEXBayTag("A", "B7", 5, 12, 1024, 1))
	End Sub

	<Fact>
	Public Sub ItemNumberCodecPutsTheAlphaCodeAtBit40()
		Dim Tag As CALVENEX96 = NewCalvenex96()
		' The X form gives alpha code 1 and a twelve-digit numeric part.
		Assert.Equal(1, Tag.ItemAlphaCodeValue)
		Assert.Equal(123456789012UL, Tag.ItemNumericValue)
		' A W number shorter than seven digits is left-padded with zeros and carries alpha code 0.
		Tag.ItemNumber = "W123456"
		Assert.Equal("W0123456", Tag.ItemNumber)
		Assert.Equal(0, Tag.ItemAlphaCodeValue)
		' Rejected: an unknown letter, thirteen digits after X, five digits after W, and a letter
		' among the digits.
		For Each Bad As String In {"Y1234567", "X1000000000000", "W12345", "W12A4567"}
			Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.ItemNumber = Bad)
		Next
		' A numeric part above twelve nines (all 40 bits set) is not taken.
		Dim Corrupt As UShort() = WithBits(Tag.EPCData, 4, 40, (1UL << 40) - 1UL)
		' 2^40 - 1 = 1099511627775 exceeds 999999999999, so the decoded tag is invalid.
		Assert.False(CALVENEX96.TryConvertTagDataToCALVENEX96(Tag.Gen2PC, Corrupt).IsValid())
		Assert.Null(NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Corrupt))
	End Sub

	<Fact>
	Public Sub ShiftDateCodecIsYearAbove9BitsDayOfYear()
		Dim Tag As CALVENEX96 = NewCalvenex96()
		Tag.ShiftDate = #2/1/2010#
		' The 14 bits from offset 65 hold the year value above nine bits of day-of-year: 10 * 512
		' + 32 = 5152.
		Assert.Equal(CType((10 << 9) Or 32, ULong), ReadBits(Tag.EPCData, 65, 14))
		Tag.ShiftDate = #1/1/2008#
		' The lower bound is accepted and reads back unchanged; one day before it, and the first
		' day past the upper limit, both throw.
		Assert.Equal(#1/1/2008#, Tag.ShiftDate)
		Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.ShiftDate = #12/31/2007#)
		Assert.Throws(Of EPCFieldInvalidException)(Sub() Tag.ShiftDate = #1/1/2032#)
		' Day 366 fits the nine-bit day field but not that year, so only the validity check
		' catches it.
		Dim Day366In2010 As UShort() = WithBits(Tag.EPCData, 65, 14, (10 << 9) Or 366)
		Assert.False(CALVENEX96.TryConvertTagDataToCALVENEX96(Tag.Gen2PC, Day366In2010).IsValid())
		Assert.Null(NonEPCTag.GenerateTagFromData(Tag.Gen2PC, Day366In2010))
	End Sub

	''' <summary>
	''' Reads bits MSB-first, the inverse of WithBits, so a value written at an offset comes back
	''' intact.
	''' </summary>
	Private Shared Function ReadBits(Words As UShort(), Offset As Integer, Length As Integer) As ULong
		Dim v As ULong = 0
		For k As Integer = Offset To Offset + Length - 1
			v = (v << 1) Or CULng((Words(k \ 16) >> (15 - k Mod 16)) And 1)
		Next
		Return v
	End Function

	<Fact>
	Public Sub RegistryDispatchesByAFIAndSubheader()
		Dim Placard As New CALVENEXPlacard("Y7")
		Dim Employee As New CALVENEXEmployee("Y7")
		' Both carry AFI 07; the subheader tells them apart.
		Assert.Equal(Placard.Gen2PC, Employee.Gen2PC)
		Assert.IsType(Of CALVENEXPlacard)(NonEPCTag.GenerateTagFromData(&H3107US, Placard.EPCData))
		Assert.IsType(Of CALVENEXEmployee)(NonEPCTag.GenerateTagFromData(&H3107US, Employee.EPCData))
		' Setting bits 14 and 15 of the first EPC word to 01 gives a subheader that neither
		' factory claims, so nothing is built.
		Assert.Null(NonEPCTag.GenerateTagFromData(&H3107US, WithBits(Placard.EPCData, 14, 2, 1)))
		Dim Words As UShort() = NewCalvenex96().EPCData
		Assert.IsType(Of CALVENEX96)(NonEPCTag.GenerateTagFromData(&H3110US, Words))
		Assert.Null(NonEPCTag.GenerateTagFromData(&H3113US, Words))            ' reserved filter value
		Assert.Null(NonEPCTag.GenerateTagFromData(&H3155US, Words))            ' no factory for the AFI
		Assert.Null(NonEPCTag.GenerateTagFromData(&H3010US, Words))            ' T bit clear: an EPC
		Assert.Null(NonEPCTag.GenerateTagFromData(&H2910US, Words.Take(5).ToArray())) ' T set, 5 words
		Assert.Null(NonEPCTag.GenerateTagFromData(&H3110US, Words.Take(5).ToArray())) ' length disagrees
		' Non-hex characters after the colon give Nothing.
		Assert.Null(NonEPCTag.TryGetTagFromTagEncodingHex("3110:XYZ1"))
	End Sub

	<Fact>
	Public Sub RegistryDispatchesByUri()
		Dim Tag As EPCEncoding = Nothing
		' TryParse accepts both the URI form and the PC:hex form.
		Assert.True(EPCEncoding.TryParse("urn:mellelio:tag:calvenex-employee:1.1.AB12", Tag))
		Assert.IsType(Of CALVENEXEmployee)(Tag)
		Assert.True(EPCEncoding.TryParse("3183:00060004142370A302200010", Tag))
		Assert.IsType(Of CALVENEXBayTag)(Tag)
		' Prefix matching ignores case.
		Assert.IsType(Of CALVENEX96)(NonEPCTag.TryGetTagFromRawURI("URN:MELLELIO:TAG:CALVENEX-96:0.1.W1234567.1.12.3.7.2010-02-01.2.42"))
		' An unpadded bay is refused, and the failed parse leaves Tag as Nothing instead of the
		' previous result.
		Assert.False(EPCEncoding.TryParse("urn:mellelio:tag:calvenex-baytag:1.2.A.B7.5.12.034.001", Tag))
		Assert.Null(Tag)
		' A lower-case colour code and an unregistered type name both decode to Nothing.
		Assert.Null(NonEPCTag.TryGetTagFromRawURI("urn:mellelio:tag:calvenex-placard:1.0.y7"))
		Assert.Null(NonEPCTag.TryGetTagFromRawURI("urn:mellelio:tag:calvenex-other:1.0.Y7"))
	End Sub

End Class
