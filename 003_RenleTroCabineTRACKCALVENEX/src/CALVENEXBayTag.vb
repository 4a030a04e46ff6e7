Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro
Imports RenleTro.Extensions
Imports RenleTro.Utility
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding

''' <summary>
''' Models a 96-bit bay-location tag whose warehouse, aisle, bay, shelf, slot and
''' antenna-configuration values sit in fixed bit fields of the base MelleLioTag buffer. The
''' properties read and write those fields, and the warehouse and aisle pass through encoders
''' that turn one and two uppercase-pattern characters into ASCII byte values. A tag is built in
''' one of three ways: from field values through the public constructor, from a Gen2 PC word
''' plus six EPC words through the protected constructor, or from a tag URI that
''' ParseTagEncodingURI splits and hands to the public constructor. The shared Try… helpers wrap
''' these entry points. They also wrap the generic EPCEngine parsers, so a failed parse returns
''' Nothing.
''' </summary>
<CLSCompliant(False)> _
Public Class CALVENEXBayTag
    Inherits MelleLioTag
    Implements IComparable(Of CALVENEXBayTag)
    Implements IEquatable(Of CALVENEXBayTag)

#Region "Public Constants"

    Public Const DefaultPC As UInt16 = &H3107

    Public Const NumBits As Integer = 96

    Public Const EncodingScheme As String = "CALVENEX-BayTag"

    Public Const UriTagType As String = "calvenex-baytag"

    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-baytag:"

    Private Const UriRegexPatternHeader As String = "(1)"
    Private Const UriRegexPatternSubHeader As String = "(2)"
    Private Const UriRegexPatternWarehouseId As String = "[0-9A-Z]{1}"
    Private Const UriRegexPatternAisleId As String = "[0-9A-Z]{2}"
    Private Const UriRegexPatternBay As String = "[0-9]{2}"
    Private Const UriRegexPatternShelf As String = "[0-9]{2}"
    Private Const UriRegexPatternSlot As String = "[0-9]{3}"
    Private Const UriRegexPatternAntennaConfig As String = "[0-9]{3}"

    ''' <summary>
    ''' Dot-separated body shared by the full and short URI patterns, for example
    ''' 1.2.A.B7.05.12.034.001, where the header must be 1 and the subheader 2.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = "" _
    & UriRegexPatternHeader & "\." _
    & UriRegexPatternSubHeader & "\." _
    & UriRegexPatternWarehouseId & "\." _
    & UriRegexPatternAisleId & "\." _
    & UriRegexPatternBay & "\." _
    & UriRegexPatternShelf & "\." _
    & UriRegexPatternSlot & "\." _
    & UriRegexPatternAntennaConfig _
    & ""

    ''' <summary>
    ''' Only the prefix is matched case-insensitively because (?-i) switches case sensitivity
    ''' back on, so the warehouse and aisle letters in the body must be uppercase.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "" _
    & "^" _
    & "(?i)" _
    & UriRegexPatternPrefix _
    & "(?-i)" _
    & UriRegexPatternTagBody _
    & "$" _
    & ""

    ''' <summary>
    ''' Short form without the urn prefix, e.g. calvenex-baytag:1.2.A.B7.05.12.034.001;
    ''' ParseTagEncodingURI lengthens it before the full check.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "" _
    & "^" _
    & "(?i)" _
    & UriTagType & ":" _
    & "(?-i)" _
    & UriRegexPatternTagBody _
    & "$" _
    & ""

    ''' <summary>
    ''' The minimum and maximum are equal, so IsValid accepts only header 1 and subheader 2, the
    ''' values the public constructor writes.
    ''' </summary>
    Public Const MinHeaderValue As Byte = 1
    Public Const MaxHeaderValue As Byte = 1

    Public Const MinSubHeaderValue As Byte = 2
    Public Const MaxSubHeaderValue As Byte = 2

    ''' <summary>
    ''' The warehouse reference is exactly one character; its ASCII byte fills the 8-bit
    ''' warehouse field, hence the 0–255 numeric range.
    ''' </summary>
    Public Const MinWarehouseRefLength As Integer = 1
    Public Const MaxWarehouseRefLength As Integer = 1

    Public Const MinWarehouseNumericValue As Byte = 0
    Public Const MaxWarehouseNumericValue As Byte = 255

    ''' <summary>
    ''' The aisle reference is exactly two characters, two ASCII bytes that fill the 16-bit
    ''' aisle field.
    ''' </summary>
    Public Const MinAisleRefLength As Integer = 2
    Public Const MaxAisleRefLength As Integer = 2

    Public Const MinAisleNumericValue As UInt16 = 0
    Public Const MaxAisleNumericValue As UInt16 = 65535

    ''' <summary>
    ''' Each range is the full span of its field width: 7 bits give 0–127 for bay and shelf, 10
    ''' bits give 0–1023 for slot, and 16 bits give 0–65535 for antenna configuration.
    ''' </summary>
    Public Const MinBay As Byte = 0
    Public Const MaxBay As Byte = 127

    Public Const MinShelf As Byte = 0
    Public Const MaxShelf As Byte = 127

    Public Const MinSlot As UInt16 = 0
    Public Const MaxSlot As UInt16 = 1023

    Public Const MinAntennaConfig As UInt16 = 0
    Public Const MaxAntennaConfig As UInt16 = 65535

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Builds a new tag from field values; each assignment goes through its property setter, so
    ''' a bad warehouse or aisle raises CTCodingException from the encoder.
    ''' </summary>
    Public Sub New( _
                   ByVal Warehouse As String, _
                   ByVal Aisle As String, _
                   ByVal Bay As Byte, _
                   ByVal Shelf As Byte, _
                   ByVal Slot As UInt16, _
                   ByVal AntennaConfig As UInt16 _
                   )

        ' DSFID.AWCDOORBAY is the AFI that IsValidGen2PC requires, and the minimum header and
        ' subheader constants are the only values IsValid accepts.
        MyBase.New(CALVENEXBayTag.NumBits, _
                   DSFID.AWCDOORBAY, _
                   CALVENEXBayTag.MinHeaderValue, _
                   CALVENEXBayTag.MinSubHeaderValue)

        Me.Warehouse = Warehouse

        Me.Aisle = Aisle

        Me.Bay = Bay

        Me.Shelf = Shelf

        Me.Slot = Slot

        Me.AntennaConfig = AntennaConfig

    End Sub

    ''' <summary>
    ''' Rebuilds a tag read from a reader: the PC word's bit count must be 96, and the six EPC
    ''' words (6 × 16 = 96 bits) are decoded into the buffer.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())

        MyBase.New()

        Dim NumBits As Byte = Gen2PC.GetNumBits

        Select Case NumBits

            ' An empty case: 96 falls through to decoding, and any other count throws
            ' ArgumentException before any data is touched.
            Case CALVENEXBayTag.NumBits

            Case Else
                Throw New ArgumentException(String.Format("Unexpected NumBits ({0}/{1}) for {2} tag.", Gen2PC, NumBits, CALVENEXBayTag.EncodingScheme), "Gen2PC")

        End Select

        Me.DecodeTagData(Gen2PC, _
                         CALVENEXBayTag.NumBits, _
                         EPCData)

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Occupies the 8 bits starting at bit 28; the stored number is the character's ASCII code,
    ''' e.g. "A" is held as 65.
    ''' </summary>
    Public Property Warehouse As String
        Get
            Return MyBase.GetPropertyNumeric("Warehouse", 28, 8, AddressOf DecodeWarehouse)
        End Get
        Set(value As String)
            MyBase.SetPropertyNumericString("Warehouse", 28, 8, AddressOf EncodeWarehouse, value)
        End Set
    End Property

    ''' <summary>
    ''' Occupies the 16 bits starting at bit 36, right after the warehouse field, holding the
    ''' two ASCII bytes produced by EncodeAisle.
    ''' </summary>
    Public Property Aisle As String
        Get
            Return MyBase.GetPropertyNumeric("Aisle", 36, 16, AddressOf DecodeAisle)
        End Get
        Set(value As String)
            MyBase.SetPropertyNumericString("Aisle", 36, 16, AddressOf EncodeAisle, value)
        End Set
    End Property

    ''' <summary>
    ''' The fields tile without gaps: bay at 52 for 7 bits, shelf at 59 for 7, slot at 66 for
    ''' 10, and antenna configuration at 76 for 16, ending at bit 92.
    ''' </summary>
    Public Property Bay As Byte
        Get
            Return CByte(MyBase.GetPropertyNumeric("Bay", 52, 7, MinBay, MaxBay))
        End Get
        Set(value As Byte)
            MyBase.SetPropertyNumeric("Bay", 52, 7, MinBay, MaxBay, value)
        End Set
    End Property

    Public ReadOnly Property SectionId As String
        Get
            ' Example: warehouse "A", aisle "B7" and bay 5 give "AB705"; a bay above 99 adds a
            ' third digit, e.g. 127 gives "AB7127".
            Return String.Concat(Me.Warehouse, Me.Aisle, Me.Bay.ToString("00"))
        End Get
    End Property

    Public Property Shelf As Byte
        Get
            Return CByte(MyBase.GetPropertyNumeric("Shelf", 59, 7, MinShelf, MaxShelf))
        End Get
        Set(value As Byte)
            MyBase.SetPropertyNumeric("Shelf", 59, 7, MinShelf, MaxShelf, value)
        End Set
    End Property

    Public Property Slot As UInt16
        Get
            Return CUShort(MyBase.GetPropertyNumeric("Slot", 66, 10, MinSlot, MaxSlot))
        End Get
        Set(value As UInt16)
            MyBase.SetPropertyNumeric("Slot", 66, 10, MinSlot, MaxSlot, value)
        End Set
    End Property

    Public Property AntennaConfig As UInt16
        Get
            Return CUShort(MyBase.GetPropertyNumeric("AntennaConfig", 76, 16, MinAntennaConfig, MaxAntennaConfig))
        End Get
        Set(value As UInt16)
            MyBase.SetPropertyNumeric("AntennaConfig", 76, 16, MinAntennaConfig, MaxAntennaConfig, value)
        End Set
    End Property

#End Region

#Region "Functions"

    Public Overrides Function GetEncodingString() As String

        Const Encoding As String = "{0}.{1}.{2}.{3}.{4:00}.{5:00}.{6:000}.{7:000}"

        Return String.Format(Encoding, _
                             Me.Header, _
                             Me.SubHeader, _
                             Me.Warehouse, _
                             Me.Aisle, _
                             Me.Bay, _
                             Me.Shelf, _
                             Me.Slot, _
                             Me.AntennaConfig)

    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer

        ' TryCast turns any object that is not a MelleLioTag into Nothing before the shared
        ' comparison runs.
        Return CALVENEXBayTag.Compare(Me, TryCast(obj, MelleLioTag))

    End Function

    Public Function CompareTo(other As CALVENEXBayTag) As Integer Implements IComparable(Of CALVENEXBayTag).CompareTo

        Return CALVENEXBayTag.Compare(Me, other)

    End Function

    Public Overloads Function Equals(other As CALVENEXBayTag) As Boolean Implements IEquatable(Of CALVENEXBayTag).Equals

        ' Equality is defined by the base comparison returning zero, so Equals and CompareTo
        ' always agree.
        Return CALVENEXBayTag.Compare(Me, other) = 0

    End Function

    Public Overloads Shared Function Compare(v1 As MelleLioTag, v2 As MelleLioTag) As Integer

        Return MelleLioTag.Compare(v1, v2)

    End Function

    ''' <summary>
    ''' Checks the raw bits rather than the property getters, so a bad warehouse or aisle byte
    ''' yields False instead of a decoding exception. Each check runs only while all earlier
    ''' ones passed, so the first failure ends the chain.
    ''' </summary>
    Public Function IsValid() As Boolean

        Dim ChecksOut As Boolean = True

        'First perform checks that are applicable to underlying bits

        If ChecksOut Then ChecksOut = Me.CheckPropertyNumericRange("Header", 0, 14, CALVENEXBayTag.MinHeaderValue, CALVENEXBayTag.MaxHeaderValue)
        If ChecksOut Then ChecksOut = Me.CheckPropertyNumericRange("SubHeader", 14, 2, CALVENEXBayTag.MinSubHeaderValue, CALVENEXBayTag.MaxSubHeaderValue)

        'Also validate the raw numeric assigned to the string fields

        If ChecksOut Then ChecksOut = CALVENEXBayTag.IsWarehouseValid(Me.GetPropertyNumeric("Warehouse", 28, 8))
        ' The aisle is validated from its raw 16-bit value, like the warehouse before it,
        ' because its getter would throw on an invalid pattern.
        If ChecksOut Then ChecksOut = CALVENEXBayTag.IsAisleValid(Me.GetPropertyNumeric("Aisle", 36, 16))
        If ChecksOut Then ChecksOut = Me.CheckPropertyNumericRange("Bay", 52, 7, MinBay, MaxBay)
        If ChecksOut Then ChecksOut = Me.CheckPropertyNumericRange("Shelf", 59, 7, MinShelf, MaxShelf)
        If ChecksOut Then ChecksOut = Me.CheckPropertyNumericRange("Slot", 66, 10, MinSlot, MaxSlot)
        If ChecksOut Then ChecksOut = Me.CheckPropertyNumericRange("AntennaConfig", 76, 16, MinAntennaConfig, MaxAntennaConfig)

        Return ChecksOut

    End Function

    ''' <summary>
    ''' Expects the PC word followed by the EPC words: seven words in total, or Nothing.
    ''' </summary>
    Public Shared Function TryConvertTagDataToCALVENEXBayTag(ByVal Data As UInt16()) As CALVENEXBayTag

        If Data Is Nothing Then Return Nothing

        If Data.Length <> MelleLioTag.MaxEncodingLength Then Return Nothing

        Dim Gen2PC As UInt16 = Data(0)

        ' The six words after the PC give the 96 EPC bits.
        Dim EPCData As UInt16() = Data.GetSubset(1, MelleLioTag.MaxEncodingLength - 1)

        Return TryConvertTagDataToCALVENEXBayTag(Gen2PC, EPCData)

    End Function

    Public Shared Function TryConvertTagDataToCALVENEXBayTag(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As CALVENEXBayTag

        If EPCData Is Nothing Then Return Nothing

        If EPCData.Length <> MelleLioTag.EncodingLength Then Return Nothing

        ' A PC whose bit count is not 96 makes the constructor throw ArgumentException, and
        ' that exception is not caught here.
        Return New CALVENEXBayTag(Gen2PC, EPCData)

    End Function

    Public Shared Function TryConvertRawURItoCALVENEXBayTag(ByVal RawURI As String) As CALVENEXBayTag

        If String.IsNullOrEmpty(RawURI) Then Return Nothing

        ' Unlike the PC-based Try methods, this passes on the exceptions ParseTagEncodingURI
        ' throws; only a null or empty string returns Nothing.
        Return CALVENEXBayTag.ParseTagEncodingURI(RawURI)

    End Function

    Public Shared Function TryConvertTagHexToCALVENEXBayTag(ByVal HexString As String) As CALVENEXBayTag

        If String.IsNullOrEmpty(HexString) Then Return Nothing

        Return TryCast(CALVENEXBayTag.ParseTagEncodingHex(HexString), CALVENEXBayTag)

    End Function

    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As EPCEncoding

        Try

            ' Builds a hex string of the form PPPP:EEEE… from the PC as four hex digits, then
            ' a colon, then each EPC word as four hex digits with no separator.
            Dim tagHex As String = String.Concat(Gen2PC.ToString("X4"), ":", EPCData.AsString("X4", ""))

            Dim Encoding As EPCEncoding = Nothing

            EPCEngine.ParseTagDataHex(tagHex, Encoding)

            Return Encoding

        Catch ex As Exception

            ' Any failure, including a Nothing EPCData array or an unparsable hex string,
            ' becomes Nothing.
            Return Nothing

        End Try

    End Function

    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding

        Try

            Dim Encoding As EPCEncoding = Nothing

            EPCEngine.ParseTagDataHex(TagHex, Encoding)

            Return Encoding

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding

        Try

            Dim Encoding As EPCEncoding = Nothing

            EPCEngine.ParseTagEncodingURI(RawURI, Encoding)

            Return Encoding

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEXBayTag

        ' The short form is turned into the long form here, so that the single pattern check
        ' below covers both forms.
        If Regex.IsMatch(Uri, CALVENEXBayTag.UriRegexPatternTagShort) Then Uri = String.Concat(Parsing.TagEncodingPrefix, Uri)

        ' A URI that matches neither form skips this block and reaches the CTCodingException
        ' at the end.
        If Regex.IsMatch(Uri, Parsing.CALVENEXBayTagTagEncodingRegexPattern) Then

            Dim parts As String() = Nothing
            Dim fields As String() = Nothing

            Dim Warehouse As String

            Dim Aisle As String

            Dim Bay As Byte

            Dim Shelf As Byte

            Dim Slot As UInt16

            Dim AntennaConfig As UInt16

            ' Splits off the scheme-specific part, then breaks its filter-value section into
            ' the dot-separated elements; the Parsing constants give each field's position.
            parts = Uri.Split(Strings.SchemeSpecificPartsDelimiter)
            fields = parts(Parsing.SchemeSpecificPartFilterValueSection).Split(Strings.FilterValueSectionElementsDelimiter)

            Warehouse = fields(Parsing.BayTagWarehouseSectionIndex)
            Aisle = fields(Parsing.BayTagAisleSectionIndex)

            ' Numeric elements are parsed as decimal text, e.g. "05" gives 5 and "034" gives
            ' 34.
            Bay = CByte(fields(Parsing.BayTagBayIndex))
            Shelf = CByte(fields(Parsing.BayTagShelfIndex))
            Slot = CUShort(fields(Parsing.BayTagSlotIndex))
            AntennaConfig = CUShort(fields(Parsing.BayTagAntennaConfigIndex))

            Try

                ' Building the tag through the public constructor runs the field checks, and
                ' encoding, that the setters perform.
                Return New CALVENEXBayTag(Warehouse, Aisle, Bay, Shelf, Slot, AntennaConfig)

            Catch ex As Exception

                Throw ex

            End Try

        End If

        ' The message carries the URI as it was tested, so a short-form input appears with its
        ' added prefix.
        Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, Uri)

    End Function

    ''' <summary>
    ''' Any failure, whether a pattern mismatch, a conversion error or a rejected field, gives
    ''' False and sets Tag to Nothing.
    ''' </summary>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEXBayTag) As Boolean

        Try

            Tag = CALVENEXBayTag.ParseTagEncodingURI(Str)

            Return True

        Catch ex As Exception

            Tag = Nothing

            Return False

        End Try

    End Function

    ''' <summary>
    ''' A PC is accepted only if all three tests pass: a bit count of 96, the CheckUMI test, and
    ''' an AFI equal to &amp;H83, which matches what the public constructor writes.
    ''' </summary>
    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean

        Select Case Gen2PC.GetNumBits

            Case Is <> CALVENEXBayTag.NumBits

                Return False

            ' An empty case: a count of 96 goes on to the UMI and AFI checks.
            Case Is = CALVENEXBayTag.NumBits

            Case Else

        End Select

        If Not Gen2PC.CheckUMI Then Return False

        Select Case Gen2PC.GetAFI

            Case Is <> DSFID.AWCDOORBAY

                Return False

            Case Else

        End Select

        Return True

    End Function

    ''' <summary>
    ''' Lets the base class name this scheme in its messages and encodings without knowing the
    ''' concrete type.
    ''' </summary>
    Protected Overrides ReadOnly Property _EncodingScheme As String
        Get
            Return CALVENEXBayTag.EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType As String
        Get
            Return CALVENEXBayTag.UriTagType
        End Get
    End Property

#End Region

#Region "Support Functions"

    ''' <summary>
    ''' Rebuilds the stored byte as text in the same way DecodeWarehouse does, but returns False
    ''' instead of throwing. For example, 65 becomes "A", which then must match the warehouse
    ''' pattern.
    ''' </summary>
    Protected Shared Function IsWarehouseValid(ByVal EncodedWarehouse As UInt64) As Boolean

        Dim ChecksOut As Boolean = True

        Dim bw As ByteWriter = New ByteWriter

        bw.Write(CByte(CLng(EncodedWarehouse) And &HFF))

        ' NUL characters are removed before matching, so that a zero byte does not count as a
        ' character.
        Dim EncodedString As String = StringEx.TrimChars(bw.ReadBuffer.AsString(0, bw.ReadBuffer.Length), Chr(0), "")

        If Not Regex.IsMatch(EncodedString, Patterns.NumericWarehouseRefPattern) Then ChecksOut = False

        Return ChecksOut

    End Function

    ''' <summary>
    ''' Turns a one-character reference into its ASCII code, e.g. "A" gives 65. It checks the
    ''' length first, then the pattern, and then takes the single byte.
    ''' </summary>
    Protected Shared Function EncodeWarehouse(ByVal Warehouse As String) As Byte

        If Warehouse.Length < CALVENEXBayTag.MinWarehouseRefLength Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Warehouse", Warehouse, "warehouse reference must contain at least 1 character")
        End If

        If Warehouse.Length > CALVENEXBayTag.MaxWarehouseRefLength Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Warehouse", Warehouse, "warehouse reference cannot be greater than 1 character")
        End If

        If Not Regex.IsMatch(Warehouse, Patterns.NumericWarehouseRefPattern) Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Warehouse", Warehouse, "Value is outside of permitted range for this field")
        End If

        ' Characters outside ASCII would become '?' under Encoding.ASCII, so the pattern check
        ' above is what keeps the stored byte equal to the typed character.
        Dim UnparsedWarehouse As Byte() = Encoding.ASCII.GetBytes(Warehouse)

        'Write to BufferReader which will verify the length of data, and convergence of numeric and string encodings
        Dim br As ByteReader = New ByteReader(UnparsedWarehouse)

        Return br.ReadByte

    End Function

    ''' <summary>
    ''' Reverses EncodeWarehouse using the low 8 bits only. It throws CTCodingException when the
    ''' result fails the warehouse pattern, which makes the Warehouse getter throw on a corrupt
    ''' tag.
    ''' </summary>
    Protected Shared Function DecodeWarehouse(ByVal EncodedWarehouse As UInt64) As String

        Dim bw As ByteWriter = New ByteWriter

        bw.Write(CByte(CLng(EncodedWarehouse) And &HFF))

        ' Whitespace is trimmed and NULs are removed before matching, so padding bytes never
        ' reach the pattern check.
        Dim EncodedString As String = Encoding.UTF8.GetString(bw.ReadBuffer, 0, bw.ReadBuffer.Length).Trim().Replace(Chr(0), "")

        If Not Regex.IsMatch(EncodedString, Patterns.NumericWarehouseRefPattern) Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Warehouse", EncodedWarehouse, "Decoded warehouse reference is outside the permitted range for this field.")
        End If

        Return EncodedString

    End Function

    ''' <summary>
    ''' Applies the aisle pattern to the low 16 bits without throwing, for IsValid; NUL bytes
    ''' are stripped before matching, like in IsWarehouseValid.
    ''' </summary>
    Protected Shared Function IsAisleValid(ByVal EncodedAisle As UInt64) As Boolean

        Dim ChecksOut As Boolean = True

        Dim bw As ByteWriter = New ByteWriter

        bw.Write(CUShort(CLng(EncodedAisle) And &HFFFF))

        Dim EncodedString As String = StringEx.TrimChars(bw.ReadBuffer.AsString(0, bw.ReadBuffer.Length), Chr(0), "")

        If Not Regex.IsMatch(EncodedString, Patterns.AlphanumericAisleRefPattern) Then ChecksOut = False

        Return ChecksOut

    End Function

    ''' <summary>
    ''' Turns a two-character reference into a 16-bit value made from its two ASCII bytes. For
    ''' example, "B7" gives bytes 0x42 and 0x37, which ByteReader combines into one UInt16.
    ''' </summary>
    Protected Shared Function EncodeAisle(ByVal Aisle As String) As UInt16

        If Aisle.Length < CALVENEXBayTag.MinAisleRefLength Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Aisle", Aisle, "aisle reference must contain at least 2 hexadecimal characters")
        End If

        If Aisle.Length > CALVENEXBayTag.MaxAisleRefLength Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Aisle", Aisle, "aisle reference cannot be longer than 2 hexadecimal characters")
        End If

        If Not Regex.IsMatch(Aisle, Patterns.AlphanumericAisleRefPattern) Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Aisle", Aisle, "Value is outside of permitted range for this field")
        End If

        Dim UnparsedAisle As Byte() = Encoding.ASCII.GetBytes(Aisle)

        'Write to BufferReader which will verify the length of data, and convergence of numeric and string encodings
        Dim BufferReader As ByteReader = New ByteReader(UnparsedAisle)

        ' The byte order of this value is set by ByteReader, so DecodeAisle restores the same
        ' text only if ByteWriter uses the same order.
        Return BufferReader.ReadUInt16

    End Function

    ''' <summary>
    ''' Writes the low 16 bits back as two bytes and decodes them as UTF-8. It throws
    ''' CTCodingException when the text fails the aisle pattern, so the Aisle getter throws on a
    ''' corrupt tag.
    ''' </summary>
    Protected Shared Function DecodeAisle(ByVal EncodedAisle As UInt64) As String

        Dim bw As ByteWriter = New ByteWriter
        bw.Write(CUShort(CLng(EncodedAisle) And &HFFFF))

        Dim EncodedString As String = Encoding.UTF8.GetString(bw.ReadBuffer, 0, bw.ReadBuffer.Length).Trim().Replace(Chr(0), "")

        If Not Regex.IsMatch(EncodedString, Patterns.AlphanumericAisleRefPattern) Then
            Throw New CTCodingException(CALVENEXBayTag.EncodingScheme, "Aisle", EncodedAisle, "Decoded aisle reference is outside the permitted range for this field.")
        End If

        Return EncodedString

    End Function

#End Region

End Class
