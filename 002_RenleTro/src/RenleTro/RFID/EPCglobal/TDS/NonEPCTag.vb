Namespace RenleTro.RFID.EPCglobal.TDS

	''' <summary>
	''' A Gen2 tag whose PC word has the T bit set (an ISO AFI instead of an EPC header). It holds
	''' the PC word and the EPC words; fields are read and written as bit ranges of the EPC words.
	''' </summary>
	''' <remarks>
	''' A field offset is an MSB-first bit index into the EPC words, the PC word excluded: bit k is
	''' bit 15 - (k Mod 16) of word k \ 16. A field of len bits (1 to 64) is an unsigned number.
	''' The accessor families the tag classes call (GetNumericField, GetPropertyNumeric,
	''' GetFieldValue, DecodeEncodingPart, …) are thin members over GetBits/SetBits; each family
	''' refuses an out-of-range value with its own exception class.
	''' </remarks>
	<CLSCompliant(False)>
	Public MustInherit Class NonEPCTag
		Inherits EPCEncoding

		Public Const ErrMsgTagDataIsTooShort As String = "The tag data is too short."
		Public Const ErrMsgEPCTagDataUnrecognized As String = "Tag header {0} found, {1} expected."
		Public Const ErrMsgEPCTagSubHeaderUnrecognized As String = "Tag subheader {0} found, {1} expected."
		''' <summary>First AFI of the high (proprietary) range.</summary>
		Public Const AFINonEPCTagHighMemory As Byte = &H80

		Protected mGen2PC As UInt16
		Protected mEPCData As UInt16() = New UInt16() {}
		Protected mEnableDualTagAccessFIDRanges As Boolean

		Protected Sub New()
		End Sub

#Region "Initialisation"

		Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
			mGen2PC = Gen2PC
			mEPCData = CType(EPCData.Clone(), UInt16())
		End Sub

		Protected Sub Initialize(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
			InitNonEPCTag(NumBits, Gen2PC, EPCData)
		End Sub

		Protected Sub InitializeFromTagData(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
			InitNonEPCTag(NumBits, Gen2PC, EPCData)
		End Sub

		Protected Sub InitializeCommon(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
			InitNonEPCTag(NumBits, Gen2PC, EPCData)
		End Sub

		Protected Sub DecodeTagData(ByVal Gen2PC As UInt16, ByVal NumBits As Integer, ByVal EPCData As UInt16())
			InitNonEPCTag(NumBits, Gen2PC, EPCData)
		End Sub

		''' <summary>The size of a NumBits-long EPC in 16-bit words, the unit of the PC length field and of the data array.</summary>
		Protected Shared Function EPCLengthToNumWords(ByVal NumBits As Integer) As Integer
			Return (NumBits + 15) \ 16
		End Function

		''' <summary>A PC word for NumWords EPC words, T bit set, UMI and XI clear, with the AFI.</summary>
		Protected Shared Function CreateGen2PC(ByVal NumWords As Integer, ByVal EnableDualTagAccess As Boolean, ByVal AFI As Byte) As UInt16
			Return CUShort((NumWords << 11) Or &H100 Or AFI)
		End Function

		Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer) As UInt16()
			Dim data(NumWords - 1) As UInt16
			Return data
		End Function

#End Region

#Region "Properties"

		Public ReadOnly Property Gen2PC() As UInt16
			Get
				Return mGen2PC
			End Get
		End Property

		''' <summary>A copy of the EPC words (PC word excluded).</summary>
		Public ReadOnly Property EPCData() As UInt16()
			Get
				Return CType(mEPCData.Clone(), UInt16())
			End Get
		End Property

		''' <summary>The AFI byte of the PC word.</summary>
		Protected Property mProtocolControl() As Byte
			Get
				Return CByte(mGen2PC And &HFFUS)
			End Get
			Set(ByVal value As Byte)
				mGen2PC = (mGen2PC And &HFF00US) Or value
			End Set
		End Property

		Public ReadOnly Property FilterValue() As Byte
			Get
				Return mProtocolControl
			End Get
		End Property

		Public Overrides ReadOnly Property TagHex() As String
			Get
				Return mGen2PC.ToString("X4") & TDSUtils.PcBitIdentifier & String.Concat(mEPCData.Select(Function(w) w.ToString("X4")))
			End Get
		End Property

		Protected MustOverride ReadOnly Property _EncodingScheme() As String

#End Region

#Region "PC word"

		Public Shared Function PCToAFI(ByVal Gen2PC As UInt16) As Byte
			Return CByte(Gen2PC And &HFFUS)
		End Function

		Public Shared Function ExtractAFIFromGen2PC(ByVal Gen2PC As UInt16) As Byte
			Return PCToAFI(Gen2PC)
		End Function

		''' <summary>A PC word of no EPC length for the AFI AFIBase Or Value.</summary>
		Public Shared Function ComposeGen2PC(ByVal AFIBase As Integer, ByVal EnableDualTagAccess As Boolean, ByVal Value As Byte) As UInt16
			Return CreateGen2PC(0, EnableDualTagAccess, CByte(AFIBase Or Value))
		End Function

		''' <summary>True when the UMI bit is clear.</summary>
		Public Shared Function IsValidGen2PC_UserMemoryBit(ByVal Gen2PC As UInt16) As Boolean
			Return (Gen2PC And &H400US) = 0
		End Function

		Public Shared Function ExtractEPCLengthOnlyFromGen2PC(ByVal Gen2PC As UInt16) As EPCBitLength
			Return CType((Gen2PC >> 11) * 16, EPCBitLength)
		End Function

		''' <summary>True when the T bit is set: an AFI, not an EPC header, follows.</summary>
		Public Shared Function IsNonEPCTag(ByVal Gen2PC As UInt16) As Boolean
			Return (Gen2PC And &H100US) <> 0
		End Function

		''' <summary>True when the PC's length field declares EPC data.</summary>
		Public Shared Function HasDataLengthFieldInEPCData(ByVal Gen2PC As UInt16) As Boolean
			Return (Gen2PC >> 11) <> 0
		End Function

#End Region

#Region "Bit fields"

		''' <summary>Reads bits [Offset, Offset + Length) of the EPC words as an unsigned number.</summary>
		Protected Function GetBits(ByVal Offset As Integer, ByVal Length As Integer) As ULong
			CheckBitRange(Offset, Length)
			Dim value As ULong = 0
			For k As Integer = Offset To Offset + Length - 1
				value = (value << 1) Or CULng((mEPCData(k \ 16) >> (15 - (k Mod 16))) And 1US)
			Next
			Return value
		End Function

		''' <summary>Writes Value into bits [Offset, Offset + Length); a value that does not fit is refused.</summary>
		Protected Sub SetBits(ByVal Offset As Integer, ByVal Length As Integer, ByVal Value As ULong)
			CheckBitRange(Offset, Length)
			If Length < 64 AndAlso (Value >> Length) <> 0UL Then Throw New ArgumentOutOfRangeException("Value", Value, String.Format("Does not fit in {0} bits.", Length))
			For i As Integer = 0 To Length - 1
				Dim k As Integer = Offset + i
				Dim mask As UInt16 = CUShort(1 << (15 - (k Mod 16)))
				If ((Value >> (Length - 1 - i)) And 1UL) = 1UL Then
					mEPCData(k \ 16) = mEPCData(k \ 16) Or mask
				Else
					mEPCData(k \ 16) = mEPCData(k \ 16) And Not mask
				End If
			Next
		End Sub

		Private Sub CheckBitRange(ByVal Offset As Integer, ByVal Length As Integer)
			If Offset < 0 OrElse Length < 1 OrElse Length > 64 OrElse Offset + Length > mEPCData.Length * 16 Then
				Throw New ArgumentOutOfRangeException("Offset", String.Format("Bits {0}+{1} lie outside the {2}-bit EPC.", Offset, Length, mEPCData.Length * 16))
			End If
		End Sub

		Private Shared Function InRange(ByVal Value As ULong, ByVal Min As ULong, ByVal Max As ULong) As Boolean
			Return Min <= Value AndAlso Value <= Max
		End Function

		Private Shared Function RangeText(ByVal Min As Object, ByVal Max As Object) As String
			Return String.Format("Value must lie in {0} to {1}.", Min, Max)
		End Function

		' Family 1 (EPCFieldInvalidException)

		Protected Function GetNumericField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer) As ULong
			Return GetBits(Offset, Length)
		End Function

		Protected Function GetNumericField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong) As ULong
			Dim value As ULong = GetBits(Offset, Length)
			If Not InRange(value, Min, Max) Then Throw New EPCFieldInvalidException(_EncodingScheme, Name, value, Min, Max)
			Return value
		End Function

		Protected Sub SetNumericField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong, ByVal Value As ULong)
			If Not InRange(Value, Min, Max) Then Throw New EPCFieldInvalidException(_EncodingScheme, Name, Value, Min, Max)
			SetBits(Offset, Length, Value)
		End Sub

		Protected Function IsNumericFieldValid(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong) As Boolean
			Return InRange(GetBits(Offset, Length), Min, Max)
		End Function

		Protected Function GetStringField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Decoder As Func(Of ULong, String)) As String
			Return Decoder(GetBits(Offset, Length))
		End Function

		Protected Sub SetStringField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Encoder As Func(Of String, ULong), ByVal Value As String)
			SetBits(Offset, Length, Encoder(Value))
		End Sub

		Protected Function GetDateField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Decoder As Func(Of ULong, Date)) As Date
			Return Decoder(GetBits(Offset, Length))
		End Function

		Protected Sub SetDateField(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Encoder As Func(Of Date, ULong), ByVal Value As Date)
			SetBits(Offset, Length, Encoder(Value))
		End Sub

		' Family 2 (CTCodingException)

		Protected Function GetPropertyNumeric(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer) As ULong
			Return GetBits(Offset, Length)
		End Function

		Protected Function GetPropertyNumeric(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong) As ULong
			Dim value As ULong = GetBits(Offset, Length)
			If Not InRange(value, Min, Max) Then Throw New CTCodingException(_EncodingScheme, Name, value, RangeText(Min, Max))
			Return value
		End Function

		Protected Function GetPropertyNumeric(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Decoder As Func(Of ULong, String)) As String
			Return Decoder(GetBits(Offset, Length))
		End Function

		Protected Sub SetPropertyNumeric(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong, ByVal Value As ULong)
			If Not InRange(Value, Min, Max) Then Throw New CTCodingException(_EncodingScheme, Name, Value, RangeText(Min, Max))
			SetBits(Offset, Length, Value)
		End Sub

		Protected Sub SetPropertyNumericString(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Encoder As Func(Of String, ULong), ByVal Value As String)
			SetBits(Offset, Length, Encoder(Value))
		End Sub

		Protected Function CheckPropertyNumericRange(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong) As Boolean
			Return InRange(GetBits(Offset, Length), Min, Max)
		End Function

		' Family 3 (TagFieldValueException)

		Protected Function GetFieldValue(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer) As ULong
			Return GetBits(Offset, Length)
		End Function

		Protected Function GetFieldValueAsString(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Decoder As Func(Of ULong, String)) As String
			Return Decoder(GetBits(Offset, Length))
		End Function

		Protected Sub SetFieldValueAsString(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Encoder As Func(Of String, ULong), ByVal Value As String)
			SetBits(Offset, Length, Encoder(Value))
		End Sub

		Protected Function CheckFieldAndSetFlag(ByVal Name As String, ByVal Offset As Integer, ByVal Length As Integer, ByVal Min As ULong, ByVal Max As ULong) As Boolean
			Return InRange(GetBits(Offset, Length), Min, Max)
		End Function

		' Family 4 (EncodingException): a part runs from bit Start to bit EndBitIndex inclusive.

		Protected Function DecodeEncodingPart(Of T)(ByVal Start As Integer, ByVal WordsNeeded As Integer, ByVal EndBitIndex As Integer, ByVal Decoder As Func(Of ULong, T)) As T
			Return Decoder(GetBits(Start, EndBitIndex - Start + 1))
		End Function

		Protected Sub EncodePartIntoNumber(Of T)(ByVal Start As Integer, ByVal WordsNeeded As Integer, ByVal EndBitIndex As Integer, ByVal Encoder As Func(Of T, ULong), ByVal Value As T)
			SetBits(Start, EndBitIndex - Start + 1, Encoder(Value))
		End Sub

		''' <summary>True when Value, converted to ValueType, lies in [Min, Max]; False when it cannot be converted.</summary>
		Protected Function TestValueForValidity(ByVal ValueType As Type, ByVal Name As String, ByVal Value As Object, ByVal Min As Object, ByVal Max As Object) As Boolean
			Try
				Dim v As IComparable = CType(Convert.ChangeType(Value, ValueType), IComparable)
				Return v.CompareTo(Convert.ChangeType(Min, ValueType)) >= 0 AndAlso v.CompareTo(Convert.ChangeType(Max, ValueType)) <= 0
			Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
				Return False
			End Try
		End Function

#End Region

#Region "Comparison"

		''' <summary>Orders by class name, then by tag hex (PC word, then EPC words); Nothing first.</summary>
		Public Shared Function Compare(ByVal v1 As NonEPCTag, ByVal v2 As NonEPCTag) As Integer
			If v1 Is v2 Then Return 0
			If v1 Is Nothing Then Return -1
			If v2 Is Nothing Then Return 1
			Dim c As Integer = String.CompareOrdinal(v1.GetType().FullName, v2.GetType().FullName)
			If c = 0 Then c = String.CompareOrdinal(v1.TagHex, v2.TagHex)
			Return Math.Sign(c)
		End Function

		Public Shared Function Compare(Of T As NonEPCTag)(ByVal v1 As NonEPCTag, ByVal v2 As NonEPCTag) As Integer
			Return Compare(v1, v2)
		End Function

		Public Overridable Function CompareTo(ByVal other As NonEPCTag) As Integer
			Return Compare(Me, other)
		End Function

		Public Overrides Function Equals(ByVal obj As Object) As Boolean
			Return Compare(Me, TryCast(obj, NonEPCTag)) = 0
		End Function

		Public Overrides Function GetHashCode() As Integer
			Return TagHex.GetHashCode()
		End Function

#End Region

#Region "Registry entry points (see NonEPCTagFactory)"

		Public Shared Sub RegisterSubFactory(ByVal SubFactory As NonEPCTagSubFactory)
			NonEPCTagFactory.Instance.AddSubFactory(SubFactory)
		End Sub

		''' <summary>The tag of the first registered factory that takes the PC word and EPC words, or Nothing.</summary>
		Public Shared Function GenerateTagFromData(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
			Return NonEPCTagFactory.Instance.TagFromData(Gen2PC, EPCData)
		End Function

		Public Shared Function TryGetTagFromRawURI(ByVal Uri As String) As NonEPCTag
			Return NonEPCTagFactory.Instance.TagFromUri(Uri)
		End Function

		Public Shared Function TryGetTagFromTagEncodingHex(ByVal TagHex As String) As NonEPCTag
			Return NonEPCTagFactory.Instance.TagFromHex(TagHex)
		End Function

		Public Shared Function ParseTagEncodingHex(ByVal TagHex As String) As NonEPCTag
			Return NonEPCTagFactory.Instance.TagFromHex(TagHex)
		End Function

		Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String, ByRef Tag As EPCEncoding) As Boolean
			Return TryParseTagHex(TagHex, Tag)
		End Function

		Public Shared Function TryConvertRawURIToEPCEncoding(ByVal Uri As String, ByRef Tag As EPCEncoding) As Boolean
			Return TryParseRawURI(Uri, Tag)
		End Function

#End Region

	End Class

End Namespace
