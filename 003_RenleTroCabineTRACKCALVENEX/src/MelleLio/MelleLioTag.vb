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


#Region "Constructor"
        Protected Sub New()
            'Nothing to do here
        End Sub

        ''' <summary>
        ''' Builds a blank tag: EPCLengthToNumBytes turns the bit length into a size, which feeds
        ''' both the PC word (with the dual-access flag and AFI) and the zero-filled data array.
        ''' </summary>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
            InitMelleLioTag(NumBits, CreateGen2PC(EPCLengthToNumBytes(NumBits), mEnableDualTagAccessFIDRanges, AFI), CreateEPCDataArray(EPCLengthToNumBytes(NumBits)))
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
            ' As above, but the first data word already carries Header and SubHeader.
            InitMelleLioTag(NumBits, CreateGen2PC(EPCLengthToNumBytes(NumBits), mEnableDualTagAccessFIDRanges, AFI), CreateEPCDataArray(EPCLengthToNumBytes(NumBits), Header, SubHeader))
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData As UInt16())
            ' The caller supplies the data; only the PC word is derived from NumBits and AFI.
            InitMelleLioTag(NumBits, CreateGen2PC(EPCLengthToNumBytes(NumBits), mEnableDualTagAccessFIDRanges, AFI), EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub
#End Region

#Region "Properties"

        Public ReadOnly Property Header() As Byte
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
                Dim _UriTagType As String = Me._UriTagType
                If _UriTagType Is Nothing Then
                    Return Nothing
                End If

                ' With _UriTagType "calvenex-1" this gives "urn:mellelio:tag:calvenex-1:".
                Return String.Concat(UriMelleLioTagTypePrefix, _UriTagType, ":")

            End Get
        End Property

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
            Dim LHeaderByte As Byte = EPCData(0) >> 2 'ignore debug warning re() possible loss of precision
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
        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()

            'Create the data payload array (Basically just dropping out the EPC-length component)
            Dim PayloadArray(NumWords - 1) As UInt16

            'Set the first word to the Header and SubHeader
            PayloadArray(0) = (CUShort(Header) << 2) Or SubHeader

            Return PayloadArray

        End Function

#End Region

    End Class

End Namespace
