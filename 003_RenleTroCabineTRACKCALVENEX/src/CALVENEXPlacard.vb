Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Provides constants, properties, and methods for manipulating Placard tags.
''' </summary>
''' <remarks>
''' A Placard tag is a passive EPC Gen2-compatible tag.<br/><br/>
''' 
''' The URI-based encoding of a Placard tag is as follows:<br/><br/>
'''
''' <blockquote>urn:mellelio:tag:calvenex-placard:1.0.colorCodeRef</blockquote><br/><br/>
''' 
''' where:<br/><br/>
''' 
''' <list type="bullet">
''' <item>
''' colorCodeRef is the reference part of the Placard&#8217;s assigned color code. 
''' This is a short alphanumeric string of 1 to 4 characters.
''' </item>
''' </list><br/>
''' 
''' The most general numeric value of the Placard&#8217;s color code fits
''' into 32 bits, and is a value between 0x00000000 and 
''' 0xFFFFFFFF inclusive.<br/>
''' </remarks>
<CLSCompliant(False)> _
Partial Public Class CALVENEXPlacard
    Inherits MelleLioTag
    Implements IComparable(Of CALVENEXPlacard), IEquatable(Of CALVENEXPlacard)

#Region " Constants & Read-Only Values "

    ''' <summary>
    ''' Default Gen2 Protocol Control (PC) bits for Placard tags, 
    ''' when encoded using a 96-bit EPC value.
    ''' </summary>
    ''' <remarks>Per the TDS specification.</remarks>
    Public Const DefaultPC As UShort = &H3107

    ''' <summary>
    ''' Length, in bits, of the numeric path of a Placard tag,
    ''' when encoded as a TDS 96-bit EPC value.
    ''' </summary>
    ''' <remarks>Per the TDS specification.</remarks>
    Public Const NumBits As Int32 = 96

    ''' <summary>
    ''' The string value to be used as a scheme in the Tag Encoding URI; always
    ''' returns &quot;CALVENEX-Placard&quot;.
    ''' </summary>
    Public Const EncodingScheme As String = "CALVENEX-Placard"

    ''' <summary>
    ''' The string value to be used as the tag type in the Data Formatting URI; always
    ''' returns &quot;calvenex-placard&quot;.
    ''' </summary>
    Public Const UriTagType As String = "calvenex-placard"

    ''' <summary>
    ''' The URN prefix which precedes the body of a Placard&#8217;s URI-based representation.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-placard:"

    ''' <summary>
    ''' Common header for Placard tags.
    ''' </summary>
    Private Const RegexPatternHeader As String = "(1)"
    ''' <summary>
    ''' Common sub-header for Placard tags.
    ''' </summary>
    Private Const RegexPatternSubHeader As String = "(0)"
    ''' <summary>
    ''' The string pattern used to identify the tag&#8217;s color code.
    ''' </summary>
    Private Const RegexPatternColorCode As String = "[0-9A-Z]{1,4}"

    ''' <summary>
    ''' The string pattern used to validate the Placard&#8217;s URI-based representation.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = RegexPatternHeader & "\." & RegexPatternSubHeader & "\." & RegexPatternColorCode
    ''' <summary>
    ''' The regular expression used to validate the Placard&#8217;s URI-based representation.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
    ''' <summary>
    ''' An alternative regular expression used to validate the Placard&#8217;s short 
    ''' URI-based representation.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' The smallest value that may be stored in a byte to represent a Placard&#8217;s
    ''' header.
    ''' </summary>
    Public Const MinHeaderValue As Byte = 1
    ''' <summary>
    ''' The largest value that may be stored in a byte to represent a Placard&#8217;s
    ''' header.
    ''' </summary>
    Public Const MaxHeaderValue As Byte = 1
    ''' <summary>
    ''' The smallest value that may be stored in a byte to represent a Placard&#8217;s
    ''' sub header.
    ''' </summary>
    Public Const MinSubHeaderValue As Byte = 0
    ''' <summary>
    ''' The largest value that may be stored in a byte to represent a Placard&#8217;s
    ''' sub header.
    ''' </summary>
    Public Const MaxSubHeaderValue As Byte = 0

    ''' <summary>
    ''' The smallest number of characters allowed in a valid Placard color code
    ''' reference (that part of the code which is most often displayed and
    ''' remembered by humans).
    ''' </summary>
    Public Const MinColorCodeRefLength As Int32 = 1

    ''' <summary>
    ''' The largest number of characters allowed in a valid Placard color code
    ''' reference.
    ''' </summary>
    Public Const MaxColorCodeRefLength As Int32 = 4

    ''' <summary>
    ''' The smallest number that fits into the bits assigned to a Placard
    ''' color code.
    ''' </summary>
    ''' <remarks>A color code is just a number!</remarks>
    Public Const MinColorCodeNumericValue As UInt32 = UInt32.MinValue

    ''' <summary>
    ''' The largest number that fits into the bits assigned to a Placard
    ''' color code.
    ''' </summary>
    ''' <remarks>A color code is just a number!</remarks>
    Public Const MaxColorCodeNumericValue As UInt32 = UInt32.MaxValue

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Initializes a new instance with the specified ColorCode. 
    ''' For more information, see remarks.
    ''' </summary>
    ''' <param name="ColorCode">The value of the tag&#8217;s color code.</param>
    ''' <remarks>
    ''' <paramref name="ColorCode"/> must be a reference of 
    ''' <see cref="MinColorCodeRefLength"/> to <see cref="MaxColorCodeRefLength"/>
    ''' upper-case letters or digits.
    ''' </remarks>
    Public Sub New(ColorCode As String)
        ' Builds the base tag for a 96-bit EPC with the default AFI, header 1 and sub-header
        ' 0. These are the only values that MinHeaderValue to MaxHeaderValue and
        ' MinSubHeaderValue to MaxSubHeaderValue allow. The base must be set up before the
        ' next line, because the ColorCode setter writes into the bits the base holds.
        MyBase.New(NumBits, DefaultGen2AFIValue, MinHeaderValue, MinSubHeaderValue)
        ' This goes through the property setter, so EncodeColorCode checks and packs the
        ' reference. An empty, over-long or non-matching value raises EncodingException and no
        ' instance is produced. For example, "Y" is padded to "Y,,," before being read as a
        ' 32-bit number.
        Me.ColorCode = ColorCode
    End Sub

    ''' <summary>
    ''' INTERNAL USE ONLY.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 Protocol Control (PC) bits which 
    ''' accompanied the Data.</param>
    ''' <param name="EPCData">The actual Data which represents the tag.</param>
    ''' <remarks>
    ''' Do NOT use this constructor to create a new object instance.
    ''' </remarks>
    Protected Friend Sub New(Gen2PC As UShort, EPCData() As UShort)
        ' The parameterless base constructor is used because the bits come from the raw
        ' protocol words passed to InitializeCommon below, not from a color code, so no
        ' encoding happens here.
        MyBase.New()

        ' The AFI is taken from the PC word. Only the default AFI identifies a Placard, which
        ' is the same rule IsValidGen2PC applies.
        Dim afi As Byte = ExtractAFIFromGen2PC(Gen2PC)
        Dim afiCaveat As String

        Select Case afi
            ' Any AFI other than DefaultGen2AFIValue rejects the data before anything is
            ' stored. The message carries both the full PC word and the extracted AFI.
            Case Is <> DefaultGen2AFIValue
                afiCaveat =
                    String.Format(Resources.GetExString(NameOf(Resources.Ex_Value_SupportsLengthInGen2PCOnly)),
                                  Gen2PC, afi)

                Throw New ArgumentException(afiCaveat,
                                            NameOf(Gen2PC))
        End Select

        ' The 96-bit length, the PC word and the EPC words go to the base initializer. The
        ' word count is not checked here; the shared TryConvert methods check it before they
        ' reach this constructor.
        InitializeCommon(NumBits, Gen2PC, EPCData)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns or sets the Placard&#8217;s color code.
    ''' </summary>
    ''' <remarks>
    ''' The Placard&#8217;s color code is 32 bits that enables recording systems to convert
    ''' the numeric value back to a string of 1 to 4 upper-case, alphanumeric 
    ''' characters called the color code's &quot;reference&quot;. Only the color code
    ''' reference is displayed in end-user applications.
    ''' </remarks>
    Public Property ColorCode() As String
        Get
            ' The base helper reads the color code's bit range, given by WorkingBits.Start,
            ' ColorCodeWordsNeeded and ColorCodeEndBitIndex, and hands the number to
            ' DecodeColorCode to rebuild the string. Bits that do not decode to an allowed
            ' reference make this getter throw EncodingException.
            Return DecodeEncodingPart(Of String)(WorkingBits.Start, WorkingBits.ColorCodeWordsNeeded,
                                                 WorkingBits.ColorCodeEndBitIndex,
                                                 AddressOf DecodeColorCode)
        End Get
        Set(value As String)
            ' This mirrors the getter over the same bit range. EncodeColorCode turns the
            ' string into the 32-bit number that is stored, and its EncodingException for an
            ' invalid reference reaches the caller.
            EncodePartIntoNumber(Of String)(WorkingBits.Start, WorkingBits.ColorCodeWordsNeeded,
                                            WorkingBits.ColorCodeEndBitIndex, _
                                            AddressOf EncodeColorCode,
                                            value)
        End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The resource format string receives three values in this order: Header, SuperHeader and
    ''' ColorCodeRef. Changing the order here requires the resource placeholders to change with
    ''' it.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        Return String.Format(Resources.GetExString(NameOf(Resources.Ex_Format_TEConstruction)),
                             Me.Header,
                             Me.SuperHeader,
                             Me.ColorCodeRef)
    End Function

#Region " Comparison "

    ''' <summary>
    ''' An argument that is not a MelleLioTag becomes Nothing through TryCast, so the base
    ''' comparison decides how such a value ranks and no InvalidCastException is raised.
    ''' </summary>
    Public Overloads Function CompareTo(obj As Object) As Integer
        Return MyBase.CompareTo(TryCast(obj, MelleLioTag))
    End Function

    ''' <summary>
    ''' Ordering is exactly the base class ordering; nothing specific to Placards is compared
    ''' here.
    ''' </summary>
    Public Overloads Function CompareTo(other As CALVENEXPlacard) As Integer Implements IComparable(Of CALVENEXPlacard).CompareTo
        Return MyBase.CompareTo(other)
    End Function

    Public Overloads Function Equals(other As CALVENEXPlacard) As Boolean Implements IEquatable(Of CALVENEXPlacard).Equals
        ' Equality is defined as the base comparison returning zero, so Equals always agrees
        ' with CompareTo.
        Return (MyBase.CompareTo(other) = 0)
    End Function

    Public Shared Function Compare(v1 As MelleLioTag, v2 As MelleLioTag) As Int32
        ' This shared entry point defers to the base comparison of two tags, which may be of
        ' any MelleLioTag type.
        Return MelleLioTag.Compare(v1, v2)
    End Function

#End Region

#Region " Static Methods "

    ''' <summary>
    ''' Tries to convert the specified tag data to an CALVENEXPlacard instance.
    ''' </summary>
    ''' <param name="Data">Array of 16-bit Integers which represents a Placard 
    ''' tag&#8217;s content.</param>
    ''' <returns>
    ''' If <paramref name="Data"/> is successfully converted to a
    ''' <see cref="CALVENEXPlacard"/> object instance, the object instance; 
    ''' otherwise, <c>Nothing</c>.
    ''' </returns>
    ''' <remarks>
    ''' If <paramref name="Data"/> contains data for a Placard EPC tag, then this
    ''' method returns the data as an CALVENEXPlacard instance. The array 
    ''' <paramref name="Data"/> is expected to include the PC bits in its
    ''' first element, and the EPC&#8217;s Numeric only in the following elements.
    ''' </remarks>
    Public Shared Function TryConvertTagDataToCALVENEXPlacard(Data() As UShort) As CALVENEXPlacard
        ' A Nothing array returns Nothing instead of throwing.
        If (Data Is Nothing) Then Return Nothing
        ' Exactly seven words are required: one PC word plus NumBits \ 16 = 96 \ 16 = 6 EPC
        ' words. Any other length returns Nothing.
        If (Data.Length <> NumBits \ 16 + 1) Then Return Nothing

        Dim epcData() As UShort
        ' By the documented layout, the first element is the PC word.
        Dim PC As UShort = Data(0)
        ' Start 1 and a count of NumBits \ 16 (6) select the EPC words that follow the PC
        ' word.
        epcData = ArrayEx.GetSubset(Of UShort)(Data, 1, NumBits \ 16)

        ' The internal constructor raises ArgumentException for a PC word whose AFI is not the
        ' default, so such a PC word returns Nothing here.
        If (ExtractAFIFromGen2PC(PC) <> DefaultGen2AFIValue) Then Return Nothing
        Return (New CALVENEXPlacard(PC, epcData))
    End Function

    ''' <summary>
    ''' Converts the specified tag&#8217;s Gen2PC and EPCData to
    ''' an CALVENEXPlacard instance.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 Protocol Control (PC) bits which 
    ''' accompanied the Data.</param>
    ''' <param name="EPCData">The actual Data which represents the tag.</param>
    ''' <returns>
    ''' If <paramref name="Gen2PC"/> and <paramref name="EPCData"/> represent
    ''' a valid Placard tag encoding scheme, then an CALVENEXPlacard instance which
    ''' represents the tag; otherwise, <c>Nothing</c>.
    ''' </returns>
    ''' <remarks>
    ''' <para>
    ''' No specific checks are made as to the desirability of this particular tag,
    ''' nor as to the general usefulness of the returned tag.
    ''' </para>
    ''' <para>
    ''' The array <paramref name="EPCData"/> holds the EPC&#8217;s numeric value as
    ''' UInt16 (Unsigned Short Integer) words, and should contain exactly 6 elements.
    ''' </para>
    ''' </remarks>
    Public Shared Function TryConvertTagDataToCALVENEXPlacard(Gen2PC As UShort, EPCData() As UShort) As CALVENEXPlacard
        ' A Nothing array returns Nothing before the base factory is reached.
        If (EPCData Is Nothing) Then Return Nothing
        ' Here the array holds only the EPC words, so exactly 6 (96 \ 16) are required, unlike
        ' the single-array overload, which expects 7 including the PC word.
        If (EPCData.Length <> NumBits \ 16) Then Return Nothing

        ' The base factory builds a tag from the data. TryCast yields Nothing when no tag or a
        ' tag of another type comes back, so only Placards are returned.
        Return (TryCast(GenerateTagFromData(Gen2PC, EPCData), CALVENEXPlacard))
    End Function

    ''' <summary>
    '''  Try to convert the specified raw URI to an CALVENEXPlacard instance.
    ''' </summary>
    ''' <param name="RawURI">Raw URI which represents a Placard tag&#8217;s
    ''' content as either a Tag Encoding Scheme URI or Data Formatting URI.</param>
    ''' <returns>
    ''' If <paramref name="RawURI"/> is successfully converted to a
    ''' <see cref="CALVENEXPlacard"/> object instance, the object instance; 
    ''' otherwise, <c>Nothing</c>.
    ''' </returns>
    Public Shared Function TryConvertRawURItoCALVENEXPlacard(RawURI As String) As CALVENEXPlacard
        ' Null or empty input returns Nothing without calling the base parser.
        If (String.IsNullOrEmpty(RawURI)) Then Return Nothing

        ' The base parser may recognize other kinds of tag; TryCast turns every result that is
        ' not an CALVENEXPlacard into Nothing.
        Return TryCast(TryGetTagFromRawURI(RawURI), CALVENEXPlacard)
    End Function

    ''' <summary>
    '''  Try to convert the specified hexadecimal string which specifies a
    '''  Placard tag&#8217;s content as a Tag Encoding Scheme
    '''  URI to an CALVENEXPlacard instance.
    ''' </summary>
    ''' <param name="HexString">Hexadecimal string which represents 
    ''' a Placard tag&#8217;s content as a Tag Encoding Scheme URI.</param>
    ''' <returns>
    ''' If <paramref name="HexString"/> is successfully converted to a
    ''' <see cref="CALVENEXPlacard"/> object instance, the object instance; 
    ''' otherwise, <c>Nothing</c>.
    ''' </returns>
    Public Shared Function TryConvertTagHexToCALVENEXPlacard(HexString As String) As CALVENEXPlacard
        ' Null or empty input returns Nothing without calling the base hex parser.
        If (String.IsNullOrEmpty(HexString)) Then Return Nothing

        ' As with the URI variant, the base parser may return another tag type, which TryCast
        ' reduces to Nothing.
        Return TryCast(TryGetTagFromTagEncodingHex(HexString), CALVENEXPlacard)
    End Function

    ''' <summary>
    '''  Try to convert the tag&#8217;s Gen2PC and EPCData to an
    '''  EPCEncoding.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 Protocol Control (PC) bits which 
    ''' accompanied the Data.</param>
    ''' <param name="EPCData">The actual Data which represents the tag.</param>
    ''' <returns>
    ''' If <paramref name="Gen2PC"/> and <paramref name="EPCData"/> successfully convert to
    ''' an EPCEncoding, the EPCEncoding; 
    ''' otherwise, <c>Nothing</c>.
    ''' </returns>
    Public Shared Function TryConvertTagDataToEPCEncoding(Gen2PC As UShort, EPCData() As UShort) As EPCEncoding
        Try
            Dim ret As EPCEncoding
            ' The tag hex is built as the PC word in four upper-case hex digits, a colon, then
            ' every EPC word as four digits with no separator. For example, PC &H3107 with six
            ' words gives "3107:" followed by 24 hex digits.
            Dim tagHex As String = Gen2PC.ToString("X4") & ":" &
                                   ArrayEx.AsString(EPCData, "X4", "")
            ' ret is cleared so that Nothing comes back unless the ByRef overload assigns an
            ' encoding; ret carries the outcome either way.
            ret = Nothing

            TryConvertTagHexToEPCEncoding(tagHex, ret)

            Return ret
        Catch exc As Exception
            ' Any exception raised while formatting or converting is turned into Nothing, so
            ' this method never throws.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Try to convert the specified hexadecimal string which specifies 
    ''' a Placard tag&#8217;s content as a Tag Encoding Scheme URI 
    ''' to an EPCEncoding.
    ''' </summary>
    ''' <param name="TagHex">Hexadecimal string which represents 
    ''' a Placard tag&#8217;s content as a Tag Encoding Scheme URI.</param>
    ''' <returns>
    ''' If <paramref name="TagHex"/> is successfully converted to an EPCEncoding, 
    ''' the EPCEncoding object instance; 
    ''' otherwise, <c>Nothing</c>.
    ''' </returns>
    Public Overloads Shared Function TryConvertTagHexToEPCEncoding(TagHex As String) As EPCEncoding
        Try
            Dim instance As EPCEncoding = Nothing
            ' This calls the ByRef overload of the same name, chosen by its two-argument
            ' signature. Whatever instance it assigns, or Nothing, is returned.
            TryConvertTagHexToEPCEncoding(TagHex, instance)

            Return instance
        Catch exc As Exception
            ' Exceptions from the ByRef overload are turned into Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  Try to convert the specified raw URI to an
    '''  EPCEncoding.
    ''' </summary>
    ''' <param name="RawURI">The URI provided by the end user
    ''' and to be convered to an instance.</param>
    ''' <returns>
    ''' If <paramref name="RawURI"/> successfully converts to
    ''' an EPCEncoding, the EPCEncoding; 
    ''' otherwise, <c>Nothing</c>.
    ''' </returns>
    Public Overloads Shared Function TryConvertRawURIToEPCEncoding(RawURI As String) As EPCEncoding
        Try
            Dim instance As EPCEncoding = Nothing
            ' This calls the ByRef overload of the same name. The instance it sets, or
            ' Nothing, is returned, and any exception becomes Nothing.
            TryConvertRawURIToEPCEncoding(RawURI, instance)

            Return instance
        Catch exc As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses the specified Placard tag&#8217;s encoding Universal Resource Identifier 
    ''' (URI).
    ''' </summary>
    ''' <param name="Uri">Placard tag&#8217;s encoding URI. 
    ''' This may use the 
    ''' &quot;<see cref="UriTagType">calvenex-placard</see>:&quot; 
    ''' scheme, or the more general &quot;urn:mellelio:tag:&quot; scheme.</param>
    ''' <returns>
    ''' The representation of the Placard tag&#8217;s encoding URI as an 
    ''' <see cref="CALVENEXPlacard"/> object instance.
    ''' </returns>
    ''' <remarks>
    ''' <para>
    ''' No specific checks are made as to the desirability of this particular tag,
    ''' nor as to the general usefulness of the returned tag.
    ''' </para>
    ''' <para>
    ''' An exception is thrown if <paramref name="Uri"/> is not in the proper format,
    ''' or if some other error occurs during parsing.
    ''' </para>
    ''' </remarks>
    Public Shared Function ParseTagEncodingURI(Uri As String) As CALVENEXPlacard
        ' The short form is tried first. "calvenex-placard:1.0.Y" matches
        ' UriRegexPatternTagShort, where the tag type ignores case but the body does not, so
        ' "1.0.y" fails. A match is rewritten with the URI_URNFormat resource before the full
        ' pattern is tested. A Nothing Uri makes Regex.IsMatch throw ArgumentNullException,
        ' which TryParseTagEncodingURI catches.
        If (Regex.IsMatch(Uri, UriRegexPatternTagShort)) Then
            '----------------------------------------------------------------------------
            ' Try the regular URN, because that's what the Regex pattern was derived from
            '
            Uri = String.Format(Resources.GetExString(NameOf(Resources.URI_URNFormat)), Uri)
        End If

        ' The "urn:mellelio:tag:calvenex-placard:" prefix matches in any case. After it, the
        ' body must be "1", ".", "0", "." and then 1 to 4 upper-case letters or digits, with ^
        ' and $ anchoring both ends.
        If (Regex.Match(Uri, UriRegexPatternTag).Success) Then
            '-------------------------------------------------------------------------|
            'Format urn:mellelio:tag:calvenex-placard:header.subhdr.colorCodeRef
            'Value  urn:mellelio:tag:calvenex-placard:1.0.Y
            '-------------------------------------------------------------------------|
            '
            Dim colorCode As String
            Dim bodyParts() As String
            Dim headerVal, subheaderVal As Byte
            Dim components() As String
            Dim exc As Exception

            ' For a matching URI, splitting on colons gives five parts, for example "urn",
            ' "mellelio", "tag", "calvenex-placard" and "1.0.Y", so index 4 is the dotted body.
            ' The color code cannot contain a colon, so the index is fixed.
            components = Uri.Split({":"c})
            ' "1.0.Y" splits into "1", "0" and "Y"; the pattern allows no further dots.
            bodyParts = components(Parsing.SchemeSpecificPartFilterValueSection).Split({"."c})

            '-------------------------------------
            ' Extract the parts in local variables
            '
            headerVal = Byte.Parse(bodyParts(0))
            subheaderVal = Byte.Parse(bodyParts(1))
            ' colorCode receives the third dotted part, the color code reference (for example
            ' "Y"), which the constructor below encodes.
            colorCode = bodyParts(2)

            '---------------------------------------------------------------
            ' Create the tag. No error-checking, though, because the Regex
            ' pattern makes sure that everything fits.
            '
            Try
                ' The public constructor checks the reference again through EncodeColorCode.
                ' The full pattern has already limited it to 1 to 4 upper-case letters or
                ' digits, so that check passes for any URI that reaches this point.
                ParseTagEncodingURI = New CALVENEXPlacard(colorCode)
            Catch exc
                Throw exc
            End Try
        Else
            ' Neither form matched. The message carries the encoding scheme and the URI as it
            ' stands after any short-form rewrite.
            Throw New FormatException(String.Format(Resources.GetExString("Ex_TagParsing_NotInCorrectFormat"),
                                                    EncodingScheme, Uri))
        End If
    End Function

    ''' <summary>
    ''' Tries to parse the specified Placard tag&#8217;s encoding Universal
    ''' Resource Identifier (URI) to an equivalent software object instance.
    ''' </summary>
    ''' <param name="Str">Placard tag&#8217;s encoding URI.</param>
    ''' <param name="Tag">Parsed object instance, or <c>Nothing</c> if unsuccessful.</param>
    ''' <returns>
    ''' <c>True</c> if <paramref name="Str"/> was suuccessfully parsed to a tag; 
    ''' <c>False</c> otherwise.
    ''' </returns>
    ''' <seealso cref="ParseTagEncodingURI">ParseTagEncodingURI</seealso>
    Public Shared Function TryParseTagEncodingURI(Str As String, ByRef Tag As CALVENEXPlacard) As Boolean
        Try
            ' True is returned only when ParseTagEncodingURI produced an instance without
            ' throwing.
            Tag = ParseTagEncodingURI(Str)

            Return True
        Catch exc As Exception
            ' Every failure, whether bad format, null input or encoding, is written to the
            ' trace as an error and converted to False with Tag set to Nothing, so callers
            ' never see the exception.
            Trace.TraceError(exc.Message)

            Tag = Nothing

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Determines if the given Gen2 PC bits represent a Placard tag.
    ''' </summary>
    ''' <param name="Gen2PC">Gen2 Protocol Control (PC) bits which
    ''' identify the EPC length.</param>
    ''' <returns>
    ''' <c>True</c> if the <paramref name="Gen2PC"/> specify a 96-bit EPC,
    ''' and the AFI for the Placard (if appropriate) is present; 
    ''' otherwise, <c>False</c>.
    ''' </returns>
    Public Overloads Shared Function IsValidGen2PC(Gen2PC As UShort) As Boolean
        ' Only a 96-bit EPC length can be a Placard; any other length falls through to False.
        Select Case ExtractEPCLengthOnlyFromGen2PC(Gen2PC)
            Case EPCBitLength._096_Bits
                ' With the right length, the AFI must also equal DefaultGen2AFIValue, the same
                ' rule the internal constructor enforces by throwing.
                Return (ExtractAFIFromGen2PC(Gen2PC) = DefaultGen2AFIValue)
        End Select

        Return False
    End Function

#Region " IsColorCodeValid(String, [ByRef Reason]) "

    ''' <summary>
    ''' Determines if the given color code is a valid color code
    ''' to assign to a tag.
    ''' </summary>
    ''' <param name="ColorCode">Color code to check to determine its validity.</param>
    ''' <param name="Reason">Reason, if not <c>Nothing</c>, why the
    ''' color code is invalid.</param>
    ''' <returns>
    ''' <c>True</c> if the color code is a valid color
    ''' code to assign to a Placard tag; 
    ''' otherwise, <c>False</c>.
    ''' </returns>
    Public Shared Function IsValidColorCode(ColorCode As String,
                                            Optional ByRef Reason As String = Nothing) As Boolean
        ' Invalid input is reported through Reason rather than by throwing. Reason is assigned
        ' on every path and is set to Nothing on success.
        If (ColorCode Is Nothing) Then
            Reason = Resources.GetExString("Ex_NumericString_Cannot_Be_Null")

            Return False
        End If

        ' Trimming happens before the length checks, so " AB " counts as two characters and
        ' whitespace-only input is reported as empty.
        ColorCode = ColorCode.Trim
        If (ColorCode.Length = 0) Then
            Reason = Resources.GetExString("Ex_NumericString_Cannot_Be_Empty")

            Return False
        End If
        ' For example, "ABCDE" has five characters and fails here; the message carries the
        ' parameter name and the limit of 4.
        If (ColorCode.Length > MaxColorCodeRefLength) Then
            Reason = String.Format(Resources.GetExString(NameOf(Resources.Ex_ValueCannotBeLongerThanLetter)),
                                   NameOf(ColorCode),
                                   MaxColorCodeRefLength)

            Return False
        End If

        '--------------------------------------------------------------------
        ' MinColorCodeRefLength is implicitly tested in the pattern using the Regex
        '
        If (Not Regex.IsMatch(ColorCode, UriRegexPatternColorCode)) Then
            ' This is reached when the trimmed value is not only upper-case letters or digits,
            ' for example "ab" or "Ab".
            Reason = Resources.GetExString(NameOf(Resources.Ex_NumericString_Must_Be_12))

            Return False
        End If

        ' Any value the caller passed in is cleared, so a success always leaves Reason as
        ' Nothing.
        Reason = Nothing

        Return True
    End Function

#End Region

#End Region

#End Region

#Region " IsValid() "

    ''' <summary>
    ''' The checks run as a chain: header, then sub-header, then the color code bits, then the
    ''' numeric range. Each runs only if the previous one passed, so the first failure decides
    ''' the result.
    ''' </summary>
    Public Function IsValid() As Boolean
        Dim valid As Boolean = True

        ' The header must lie in MinHeaderValue to MaxHeaderValue, that is, exactly 1.
        valid =
            TestValueForValidity(GetType(Byte),
                                 NameOf(WorkingBits.Header),
                                 Me.Header,
                                 CALVENEXPlacard.MinHeaderValue,
                                 CALVENEXPlacard.MaxHeaderValue)
        If (valid) Then
            ' The sub-header value is read from SuperHeader and must be exactly 0, the range
            ' MinSubHeaderValue to MaxSubHeaderValue.
            valid =
                TestValueForValidity(GetType(Byte),
                                     NameOf(WorkingBits.SubHeader),
                                     Me.SuperHeader,
                                     CALVENEXPlacard.MinSubHeaderValue,
                                     CALVENEXPlacard.MaxSubHeaderValue)
        End If

        If (valid) Then
            ' ColorCodeRef is packed by EncodeColorCode and unpacked again by
            ' IsColorCodeValid, so the reference must survive the round trip. EncodeColorCode
            ' throws EncodingException for a reference of the wrong length or with a character
            ' not allowed, so this step can raise instead of returning False.
            valid = IsColorCodeValid(EncodeColorCode(Me.ColorCodeRef))
        End If

        If (valid) Then
            ' The final range check uses MinColorCodeNumericValue to MaxColorCodeNumericValue,
            ' the full UInt32 range of 0 to 0xFFFFFFFF.
            valid =
                TestValueForValidity(GetType(UInteger),
                                     NameOf(WorkingBits.ColorCode),
                                     EncodeColorCode(Me.ColorCode),
                                     CALVENEXPlacard.MinColorCodeNumericValue,
                                     CALVENEXPlacard.MaxColorCodeNumericValue)
        End If

        Return valid
    End Function

#End Region

#Region " Overrides "

    Protected Overrides ReadOnly Property _EncodingScheme As String
        Get
            ' Supplies the shared constant, so base class code that builds or matches
            ' encodings uses "CALVENEX-Placard" for this type.
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType As String
        Get
            ' Likewise supplies "calvenex-placard" as the tag type for base class URI handling.
            Return UriTagType
        End Get
    End Property

#End Region

#Region " Utility Methods "

    ''' <summary>
    ''' This unpacks the number the same way DecodeColorCode does, but it reports a bad value as
    ''' False instead of throwing.
    ''' </summary>
    Protected Overloads Shared Function IsColorCodeValid(EncodedColorCode As ULong) As Boolean
        Dim bw As ByteWriter = New ByteWriter()

        ' The And with 0xFFFFFFFF keeps only the low 32 bits of the ULong, so CUInt cannot
        ' overflow and any higher bits are ignored.
        bw.Write(CUInt(EncodedColorCode And CALVENEXPlacard.MaxColorCodeNumericValue))

        ' The four written bytes are read as ASCII, then Trim and removal of the "," padding
        ' recover the reference; for example, the bytes of "Y,,," become "Y".
        Dim s As String =
            Encoding.ASCII.GetString(bw.CopyAllWrittenBytes, 0, bw.CopyAllWrittenBytes.Length).Trim().Replace(",", "")

        ' True when the remaining text is 1 to 4 upper-case letters or digits, the whole color
        ' code pattern.
        Return (Regex.IsMatch(s, UriRegexPatternColorCode))
    End Function

    ''' <summary>
    ''' Encodes the specified ColorCode into an unsigned 32-bit integer value.
    ''' </summary>
    ''' <param name="ColorCode">Tag&#8217;s 
    ''' ColorCode to be encoded.</param>
    ''' <returns>The Unsigned Integer (32 bits) which represents the tag&#8217;s Color Code.</returns>
    ''' <exception cref="EncodingException">An error occurred in the encoding.</exception>
    Protected Overloads Shared Function EncodeColorCode(ColorCode As String) As UInt32
        ' Length is checked before the pattern. Each failure raises EncodingException carrying
        ' the scheme, the ColorCode part and the offending value, and an empty string fails
        ' here.
        If (ColorCode.Length < MinColorCodeRefLength) Then
            Throw New EncodingException(EncodingScheme,
                                        TagPart.ColorCode,
                                        ColorCode,
                                        Resources.GetExString(NameOf(Resources.Ex_ValueCannotBeShorterThanLetter)))
        End If
        ' More than four characters cannot fit into 32 bits at one ASCII byte per character.
        If (ColorCode.Length > MaxColorCodeRefLength) Then
            Throw New EncodingException(EncodingScheme,
                                        TagPart.ColorCode,
                                        ColorCode,
                                        Resources.GetExString(NameOf(Resources.Ex_ValueCannotBeLongerThanLetter)))
        End If

        '--------------------------------------------------------------------
        ' MinColorCodeRefLength is implicitly tested in the pattern using the Regex
        '
        If (Not Regex.IsMatch(ColorCode, UriRegexPatternColorCode)) Then
            ' Reached when the value is not only upper-case letters or digits, for example
            ' "a-b" or "A,B".
            Throw New EncodingException(EncodingScheme,
                                        TagPart.ColorCode,
                                        ColorCode,
                                        Resources.GetExString(NameOf(Resources.Ex_PartValue_NotValidFormat)))
        End If

        Dim br As ByteReader
        ' Shorter references are padded with commas to exactly four characters, giving four
        ' ASCII bytes: "Y" becomes "Y,,," with bytes 0x59, 0x2C, 0x2C, 0x2C. The comma is
        ' outside the allowed characters, so decoding can strip it without touching the
        ' reference.
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(ColorCode.PadRight(MaxColorCodeRefLength, ","c))
        br = New ByteReader(bytes)
        ' The four bytes are read as one UInt32 in ByteReader's byte order. DecodeColorCode
        ' reverses this with ByteWriter, so "Y" comes back as "Y" only while both use the same
        ' byte order.
        Return br.ReadUInt32()
    End Function

    ''' <summary>
    ''' Decodes the specified encoded color code.
    ''' </summary>
    ''' <param name="EncodedColorCode">Tag&#8217;s encoded color code.</param>
    ''' <returns>A string which holds the color code reference of 1 to 4 characters.</returns>
    ''' <exception cref="EncodingException">An error occurred in the encoding.</exception>
    Protected Overloads Shared Function DecodeColorCode(EncodedColorCode As ULong) As String
        ' This is the inverse of EncodeColorCode: it writes the number back as four bytes and
        ' reads them as ASCII text.
        Dim bw As ByteWriter = New ByteWriter()

        ' Only the low 32 bits are kept, so CUInt of the masked value cannot overflow.
        bw.Write(CUInt(EncodedColorCode And CALVENEXPlacard.MaxColorCodeNumericValue))

        ' Trim and removal of the comma padding turn "Y,,," back into "Y".
        Dim s As String =
            Encoding.ASCII.GetString(bw.CopyAllWrittenBytes, 0, bw.CopyAllWrittenBytes.Length).Trim().Replace(",", "")

        ' Text that is not 1 to 4 upper-case letters or digits raises EncodingException
        ' carrying the numeric value, which makes the ColorCode getter throw for such bits.
        If (Not Regex.IsMatch(s, UriRegexPatternColorCode)) Then
            Throw New EncodingException(EncodingScheme,
                                        TagPart.ColorCode,
                                        EncodedColorCode,
                                        Resources.GetExString(NameOf(Resources.Ex_PartValue_NotValidFormat)))
        End If

        Return s
    End Function

#End Region

End Class
