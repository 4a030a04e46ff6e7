Imports RenleTro.RFID.EPCglobal

Namespace MelleLio

    ''' <summary>melleLio tag is used to represent encoding for various CALVENEX specific tags such as SLAPs and Calibration placards.</summary>
    ''' <remarks> The encoding is specified in CabinetsWorkingGroup_TIDEPCEncodingRules_ver1.xlsx (A.3.8)</remarks>
    <DebuggerDisplay("{ToString(),nq}")> _
    <CLSCompliant(False)> _
    Public MustInherit Class MelleLioTag
        Inherits TDS.NonEPCTag

        'MelleLio EPC Namespace
        Public Const UrnMelleLioNamespaceId As String = "mellelio"
        ''' <summary>
        ''' Every MelleLio URI starts with this prefix; UriTagPrefix appends the derived type and a
        ''' colon to it.
        ''' </summary>
        Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"
        Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
        Public Const UriMelleLioTagBodyRegexPattern As String = ".+"
        ''' <summary>
        ''' The full-URI pattern is the prefix, the type pattern, a colon and the body pattern,
        ''' anchored at both ends; "urn:mellelio:tag:calvenex-1:X" matches, while an upper-case type
        ''' or an empty body does not.
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPattern As String = "^urn:mellelio:tag:[a-z]+-[0-9]+:.+$"
        ''' <summary>
        ''' Same shape without the "urn:mellelio:tag:" prefix, for the short form such as
        ''' "calvenex-1:X".
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^[a-z]+-[0-9]+:.+$"
        ''' <summary>
        ''' Derived classes supply the type part, such as "calvenex-1"; returning Nothing makes
        ''' UriTagPrefix return Nothing.
        ''' </summary>
        Protected MustOverride ReadOnly Property _UriTagType() As String

        ''' <summary>The EPC words of a 96-bit MelleLio tag, and the same with the PC word.</summary>
        Public Const EncodingLength As Integer = 6
        Public Const MaxEncodingLength As Integer = 7
        ''' <summary>The AFI of an employee badge's PC word (DefaultPC &amp;H3107).</summary>
        Public Const HEADER_CALVENEX_EMP_ID As Byte = &H7
        ''' <summary>The employee tag's reserved last word stays zero.</summary>
        Public Const Reserved_CALVENEX_FieldB_MinNumericValue As ULong = 0UL
        Public Const Reserved_CALVENEX_FieldB_MaxNumericValue As ULong = 0UL
        ''' <summary>A badge ID is 8 ASCII bytes in a 64-bit field, left-padded with ZERO_CHAR.</summary>
        Public Const EmployeeBadgeIdEncoderMask As ULong = &HFFFFFFFFFFFFFFFFUL
        Public Shared ReadOnly URI_GRAPHIC_CHARSET As System.Text.Encoding = System.Text.Encoding.ASCII
        Public Const ZERO_CHAR As Char = ChrW(0)


#Region "Constructor"
        Protected Sub New()
            'Nothing to do here
        End Sub

        ''' <summary>
        ''' Builds a blank tag: EPCLengthToNumWords turns the bit length into a size, which feeds
        ''' both the PC word (with the dual-access flag and AFI) and the zero-filled data array.
        ''' </summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
            InitMelleLioTag(NumBits, CreateGen2PC(EPCLengthToNumWords(NumBits), mEnableDualTagAccessFIDRanges, AFI), CreateEPCDataArray(EPCLengthToNumWords(NumBits)))
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
            ' As above, but the first data word already carries Header and SubHeader.
            InitMelleLioTag(NumBits, CreateGen2PC(EPCLengthToNumWords(NumBits), mEnableDualTagAccessFIDRanges, AFI), CreateEPCDataArray(EPCLengthToNumWords(NumBits), Header, SubHeader))
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData As UInt16())
            ' The caller supplies the data; only the PC word is derived from NumBits and AFI.
            InitMelleLioTag(NumBits, CreateGen2PC(EPCLengthToNumWords(NumBits), mEnableDualTagAccessFIDRanges, AFI), EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub
#End Region

#Region "Properties"

        Public ReadOnly Property Header() As UInt16
            Get

                If mEPCData.Length < 1 Then
                    Throw New ArgumentOutOfRangeException(ErrMsgTagDataIsTooShort)
                End If

                ' Header is the first data word without its low two bits; for a first word of
                ' &H0123, Header is &H48 and SubHeader is 3.
                Return mEPCData(0) >> 2

            End Get
        End Property

        Public ReadOnly Property SubHeader() As Byte
            Get

                If mEPCData.Length < 1 Then
                    Throw New ArgumentOutOfRangeException(ErrMsgTagDataIsTooShort)
                End If

                ' The low two bits of the first word, the counterpart of Header.
                Return mEPCData(0) And &H3

            End Get
        End Property

        ''' <summary>Implement this abstract property from EPCTagEncodingScheme to tag information to URI representation.</summary>
        ''' <remarks>Derived classes' implementations of this function will typically return something like "urn:mellelio:tag:calvenex-[0-9]+:".</remarks>
        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get

                'Look up the derived classes specific identifier string and build the prefix.
                Dim tagType As String = Me._UriTagType
                If tagType Is Nothing Then
                    Return Nothing
                End If

                ' With tagType "calvenex-1" this gives "urn:mellelio:tag:calvenex-1:".
                Return String.Concat(UriMelleLioTagTypePrefix, tagType, ":")

            End Get
        End Property

        ''' <summary>The first two parts of an employee URI body: Header and SubHeader.</summary>
        Protected ReadOnly Property Reserved_CALVENEX_ProjectId() As Byte
            Get
                Return Me.Header
            End Get
        End Property

        Protected Function GetIdTagSchemeAndType() As Byte
            Return Me.SubHeader
        End Function

#End Region

#Region "Decoding through the registered factories"

        Public Shared Function FromTagHex(ByVal HexString As String) As MelleLioTag
            Return TryCast(TryGetTagFromTagEncodingHex(HexString), MelleLioTag)
        End Function

        Public Shared Function FromRawUri(ByVal RawURI As String) As MelleLioTag
            Return TryCast(TryGetTagFromRawURI(RawURI), MelleLioTag)
        End Function

        Public Shared Function TryConvertTagDataToMelleLioTag(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As MelleLioTag
            Return TryCast(GenerateTagFromData(Gen2PC, EPCData), MelleLioTag)
        End Function

        Public Shared Function TryConvertRawURIToMelleLioTag(ByVal RawURI As String) As MelleLioTag
            Return FromRawUri(RawURI)
        End Function

        Public Shared Function TryConvertTagHexToMelleLioTag(ByVal HexString As String) As MelleLioTag
            Return FromTagHex(HexString)
        End Function

#End Region

#Region "Constructor Helper Methods"

        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            MyBase.InitNonEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        ''' <summary>
        ''' Validating variant: the base initialisation runs first, then the first word is checked;
        ''' a mismatch throws ArgumentOutOfRangeException naming EPCData and reporting the found and
        ''' expected values.
        ''' </summary>
        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16(), ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)

            InitMelleLioTag(NumBits, Gen2PC, EPCData)

            ' Reads the passed array rather than mEPCData, using the same split as the Header
            ' property; an empty array throws IndexOutOfRangeException here.
            Dim LHeaderByte As UInt16 = EPCData(0) >> 2 ' the header is 14 bits: a Byte would overflow
            If LHeaderByte <> ExpectedHeaderByte Then
                Throw New ArgumentOutOfRangeException(String.Format(ErrMsgEPCTagDataUnrecognized, LHeaderByte, ExpectedHeaderByte), "EPCData")
            End If

            ' The header is checked before the subheader, so a tag wrong in both reports only the
            ' header.
            Dim LSubHeaderByte As Byte = EPCData(0) And &H3
            If LSubHeaderByte <> ExpectedSubHeaderByte Then
                Throw New ArgumentOutOfRangeException(String.Format(ErrMsgEPCTagSubHeaderUnrecognized, LSubHeaderByte, ExpectedSubHeaderByte), "EPCData")
            End If

        End Sub

        ''' <summary>
        ''' Returns NumWords words, all zero except the first; NumWords must be at least 1 or the
        ''' assignment to element 0 throws. Header &amp;H48 with SubHeader 3 gives a first word of
        ''' &amp;H123.
        ''' </summary>
        Protected Overloads Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()

            'Create the data payload array (Basically just dropping out the EPC-length component)
            Dim PayloadArray(NumWords - 1) As UInt16

            'Set the first word to the Header and SubHeader
            PayloadArray(0) = (CUShort(Header) << 2) Or SubHeader

            Return PayloadArray

        End Function

#End Region

    End Class

End Namespace
