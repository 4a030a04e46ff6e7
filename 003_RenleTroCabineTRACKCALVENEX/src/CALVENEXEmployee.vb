Option Explicit On
Option Infer On
Option Strict On
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
Imports RenleTro.Utility

''' <summary>
''' Represents a tag that contains an encoded CALVENEX Badge Identifier for an employee.
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)> _
Public Class CALVENEXEmployee
    Inherits MelleLioTag
    Implements IComparable(Of CALVENEXEmployee)
    Implements IEquatable(Of CALVENEXEmployee)

#Region "Constants"
    '
    ' Constants for this encoding scheme.
    '

    Public Const DefaultPC As UShort = &H3107

    ''' <summary>
    ''' Bit length of this tag's data. The protected constructor passes it to
    ''' InitializeFromTagData, and IsValidGen2PC turns it into a word count to compare against
    ''' the length the PC reports.
    ''' </summary>
    Public Const NumBits As Integer = 96

    ''' <summary>
    ''' Scheme name returned by _EncodingScheme and put into every TagFieldValueException and
    ''' TagUriFormatException this class raises.
    ''' </summary>
    Public Const EncodingScheme As String = "CALVENEX-Employee"

    ''' <summary>
    ''' Lower-case type token that appears in both URI forms. Because the regexes wrap it in
    ''' (?i), a URI may spell it in any case, for example "CALVENEX-EMPLOYEE".
    ''' </summary>
    Public Const UriTagType As String = "calvenex-employee"

    ''' <summary>
    ''' Formal prefix, "urn:mellelio:tag:calvenex-employee:". It holds no regex metacharacters, so
    ''' it matches literally when inserted into the patterns below.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"

    ''' <summary>
    ''' Regex group that matches only the literal digit 1 as the first dotted field of the tag
    ''' body.
    ''' </summary>
    Private Const ImpliedTagType15dot1 As String = "(1)"
    ''' <summary>
    ''' Regex group that matches only the literal digit 1 as the second dotted field. The body
    ''' therefore always begins "1.1.".
    ''' </summary>
    Private Const ImpliedCategoryIdentifierForNotEmbeddedType As String = "(1)"
    ''' <summary>
    ''' Badge ID of one to eight characters, each a digit or an upper-case letter. It is the
    ''' same rule as the anchored pattern "^[0-9A-Z]{1,8}$" that the validation and
    ''' encode/decode methods use.
    ''' </summary>
    Private Const BadgeIdRegexPattern As String = "[0-9A-Z]{1,8}"

    ''' <summary>
    ''' Case-sensitive body, for example "1.1.AB12". "1.1.ab12" is rejected because the (?-i)
    ''' switch before the body turns case-insensitivity back off.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = ImpliedTagType15dot1 & "\." & _
                                                    ImpliedCategoryIdentifierForNotEmbeddedType & "\." & _
                                                    BadgeIdRegexPattern

    '
    ' We support both the fully-defined formal URI and the short abbreviated URI,
    ' as the standard would seem to allow either form to be accepted. 
    '

    ' Allows only the 'FORMAL' form.
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & _
                                                 "(?-i)" & UriRegexPatternTagBody & "$"

    ' Allows only the 'ABBREVIATION' form.
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":" & _
                                                     "(?-i)" & UriRegexPatternTagBody & "$"


#End Region


#Region "Class-Specific Constants"
    '
    ' Constants specific to this encoding scheme.
    '

    Public Const MinHeaderValue As Byte = 1
    ''' <summary>
    ''' Minimum and maximum are equal, so IsValid accepts a Header field value of exactly 1 and
    ''' nothing else.
    ''' </summary>
    Public Const MaxHeaderValue As Byte = 1

    ''' <summary>
    ''' FieldA is range-checked against these bounds in IsValid, so it likewise must equal 1.
    ''' </summary>
    Public Const MinSubHeaderValue As Byte = 1
    ''' <summary>
    ''' Equal to the minimum, leaving 1 as the only FieldA value that passes.
    ''' </summary>
    Public Const MaxSubHeaderValue As Byte = 1

    ''' <summary>
    ''' Lower length bound checked by EncodeBadgeId. An empty string fails here before the regex
    ''' check runs.
    ''' </summary>
    Public Const MinBadgeIdRefLength As Integer = 1
    ''' <summary>
    ''' Upper length bound. It is used by both validators and as the pad width in EncodeBadgeId,
    ''' so every encoded badge string is exactly this many characters long.
    ''' </summary>
    Public Const MaxBadgeIdRefLength As Integer = 8

    ''' <summary>
    ''' Together with the maximum below, this spans every ULong value, so the numeric range
    ''' itself never excludes a stored badge value.
    ''' </summary>
    Public Const MinBadgeIdNumericValue As ULong = 0
    ''' <summary>
    ''' All 64 bits set, the largest ULong.
    ''' </summary>
    Public Const MaxBadgeIdNumericValue As ULong = &HFFFFFFFFFFFFFFFFUL

#End Region


#Region "Constructors"
    ''' <summary>
    ''' Creates a new CALVENEX-Employee tag with the given CALVENEX Badge Identifier.
    ''' Asks for an ASCII string (that will be converted to a numeric value when used 
    ''' to construct the tag), because we ALWAYS receive them that way.
    ''' </summary>
    ''' <param name="EmployeeBadgeId">
    ''' Employee CALVENEX Badge ID (1 to 8 characters of 0-9 or A-Z) 
    ''' in ASCII (the way it will likely be given to the application).
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal EmployeeBadgeId As String)

        '
        ' This does NOT need a CompanyPrefix or an ObjectReference.
        '
        MyBase.New(NumBits, MelleLioTag.HEADER_CALVENEX_EMP_ID, MinHeaderValue, MinSubHeaderValue)
        ' Assigning through the property runs EncodeBadgeId, so an invalid ID makes this
        ' constructor throw TagFieldValueException after the base fields are already set.
        Me.BadgeId = EmployeeBadgeId

    End Sub

    ''' <summary>
    ''' Creates Class instance from Gen2 PC Word and EPC data.
    ''' 
    ''' Accesses the decoded EPC numeric values and 
    ''' interprets them according to the applicable 
    ''' design of how the EPC is structured.
    ''' </summary>
    ''' <param name="Gen2PC">
    ''' Gen2 PC portion of the EPC tag data.
    ''' </param>
    ''' <param name="EPCData">
    ''' EPC data portion of the EPC tag data. This array is exactly
    ''' the size needed to decode the given tag.
    ''' </param>
    ''' <remarks></remarks>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())

        '
        ' Here, we first attempt to MANUALLY decode the tag header.
        '
        Dim thisHeaderValue As Byte = TDSUtils.GetTagHeaderFromPC(Gen2PC)
        ' Holds the formatted error text only for the rejection branch.
        Dim problem As String
        ' The header is read from the PC before any EPC words are used, so a tag of another
        ' type is rejected before it is decoded at all.
        Select Case thisHeaderValue
            ' The matching case is left empty on purpose: it falls through to
            ' InitializeFromTagData below.
            Case MelleLioTag.HEADER_CALVENEX_EMP_ID

                '
                ' If this PC indicates an encoding of this type, then we attempt
                ' to finish instantiating an instance of this class as a representation
                ' of the tag data that the PC precedes.
                '

            Case Else

                '
                ' No other tag encodings use this header value.
                '
                problem = _
                    String.Format(My.Resources.ErrorMsg1_TagWithPCinvalid, _
                                  Gen2PC, thisHeaderValue)
                ' The exception's parameter name is "Gen2PC", which tells callers that the PC
                ' word is at fault rather than the EPC array.
                Throw New System.ArgumentException(problem, "Gen2PC")

        End Select

        ' Decodes EPCData into the base fields using the 96-bit layout. The BadgeId getter
        ' reads what this step stores.
        Me.InitializeFromTagData(NumBits, Gen2PC, EPCData)

    End Sub

#End Region


#Region "Properties & Methods"

    ''' <summary>
    ''' Provides access to the BadgeId field of this tag.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property BadgeId() As String
        Get
            ' Passes DecodeBadgeId as the converter for the stored number. A stored value that
            ' does not decode to one to eight of 0-9/A-Z makes this getter throw, and so does
            ' anything that reads BadgeId, such as GetEncodingString.
            Return Me.GetFieldValueAsString("BadgeId", 16, 64, AddressOf CALVENEXEmployee.DecodeBadgeId)
        End Get
        Set(ByVal value As String)
            ' Passes EncodeBadgeId as the converter. All string checks happen in that method,
            ' so a bad ID throws TagFieldValueException and does not store a value.
            Me.SetFieldValueAsString("BadgeId", 16, 64, AddressOf CALVENEXEmployee.EncodeBadgeId, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the fields of this tag in EPC Encoding
    ''' syntax format.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetEncodingString() As String
        ' Joins three parts with dots, and the last part is the decoded BadgeId. With a badge
        ' "AB12", the string ends in ".AB12".
        Return String.Format("{0}.{1}.{2}", Me.Reserved_CALVENEX_ProjectId, Me.GetIdTagSchemeAndType(), Me.BadgeId)
    End Function


    ''' <summary>
    ''' Compares this object to the given 'Other' object.
    ''' </summary>
    ''' <param name="obj">Object to compare.</param>
    ''' <returns>-1 if this object is 'less than' Other, 
    ''' 0 if this object is 'equal to' Other, or
    ''' 1 if this object is 'greater than' Other.</returns>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' TryCast turns an argument that is not a MelleLioTag into Nothing, and that Nothing
        ' is handed to Compare.
        Return CALVENEXEmployee.Compare(Me, TryCast(obj, MelleLioTag))
    End Function


    ''' <summary>
    ''' Compares this object to the given 'Other' object.
    ''' </summary>
    ''' <param name="other">Other object to compare.</param>
    ''' <returns>-1 if this object is 'less than' Other, 
    ''' 0 if this object is 'equal to' Other, or
    ''' 1 if this object is 'greater than' Other.</returns>
    Public Overloads Function CompareTo(ByVal other As CALVENEXEmployee) As Integer _
    Implements System.IComparable(Of CALVENEXEmployee).CompareTo
        ' Typed overload with no cast. Both CompareTo forms end in the same shared Compare.
        Return CALVENEXEmployee.Compare(Me, other)
    End Function

    ''' <summary>
    ''' Returns whether or not the given Other CALVENEXEmployee object 
    ''' is considered to be 'equal-to' this object.
    ''' </summary>
    ''' <param name="other">Other CALVENEXEmployee object to check.</param>
    ''' <returns>TRUE, if they are equal, 
    ''' FALSE otherwise.</returns>
    Public Overloads Function Equals(ByVal other As CALVENEXEmployee) As Boolean _
    Implements System.IEquatable(Of CALVENEXEmployee).Equals
        ' Equality is defined as an ordering result of zero, which keeps Equals consistent
        ' with CompareTo.
        Return (CALVENEXEmployee.Compare(Me, other) = 0)
    End Function

    ''' <summary>
    ''' Compares the 'V1' object to the given 'V2' object.
    ''' </summary>
    ''' <returns>-1 if V1 is 'less than' V2, 
    ''' 0 if V1 is 'equal to' V2, or
    ''' 1 if V1 is 'greater than' V2.</returns>
    Overloads Public Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        ' Delegates to the base's generic Compare, specialised to CALVENEXEmployee.
        Return Compare(Of CALVENEXEmployee)(v1, v2)
    End Function

    ''' <summary>
    ''' Determines whether or not the current contents of this Employee tag
    ''' are in a valid state.
    ''' </summary>
    ''' <returns>TRUE, if in a valid state, 
    ''' FALSE, if any aspect is found to be invalid.</returns>
    ''' <remarks></remarks>
    Public Function IsValid() As Boolean

        ' This initial value is replaced by the first check, so it never decides the result on
        ' its own.
        Dim outcome As Boolean = True

        '
        ' Validate the EPC properties ...
        '
        outcome = Me.CheckFieldAndSetFlag("Header", 0, 14, _
                                          MinHeaderValue, MaxHeaderValue)

        ' Each step runs only if all earlier ones passed. After a failure, the fields that
        ' follow are not checked.
        If (outcome) Then
            ' FieldA must fall in MinSubHeaderValue..MaxSubHeaderValue, which means it must
            ' equal 1.
            outcome = Me.CheckFieldAndSetFlag("FieldA", 14, 2, _
                                              MinSubHeaderValue, MaxSubHeaderValue)
        End If

        ' The badge is checked third, after Header and FieldA have both passed.
        If (outcome) Then
            ' Checks the raw stored number rather than the BadgeId property, so a bad value
            ' gives False here instead of the exception the getter would throw.
            outcome = CALVENEXEmployee.IsBadgeIdValid(Me.GetFieldValue("BadgeId", 16, 64))
        End If

        ' FieldB is checked last.
        If (outcome) Then
            ' FieldB is bounded by the Reserved_CALVENEX_FieldB limits.
            outcome = Me.CheckFieldAndSetFlag("FieldB", 80, 16, _
                                              Reserved_CALVENEX_FieldB_MinNumericValue, Reserved_CALVENEX_FieldB_MaxNumericValue)
        End If

        ' True only when all four checks passed in turn.
        Return outcome

    End Function


#End Region


#Region "Parsing Constructors"

    ''' <summary>
    ''' Attempts to convert the given numeric data in an array of binary values,
    ''' representing the numeric data derived from the structure of a valid 
    ''' 96-bit Gen2 tag into an CALVENEXEmployee object, to the extent that the data
    ''' can represent a valid version of this tag type. If successful, an
    ''' actual instance of this class is returned. If not, NOTHING is returned.
    ''' Note that, with the size being 'fixed', if the length of the array
    ''' is not EXACTLY the number of elements of an EPC tag of this type, 
    ''' then NOTHING is returned immediately.
    ''' </summary>
    ''' <param name="Data">Array of UInt16 values that should represent 
    ''' the numeric data structure of a valid tag of this type.</param>
    ''' <returns>CALVENEXEmployee tag, if successful, NOTHING otherwise.</returns>
    ''' <remarks>This returns an actual class instance of 
    ''' the current class, if successful. If the given array does not contain
    ''' values that are in the proper range, then NOTHING is returned.</remarks>
    Public Overloads Shared Function TryConvertTagDataToCALVENEXEmployee(ByVal Data() As UInt16) As CALVENEXEmployee
        '
        ' Try to ensure we have an array to work with.
        '
        If (Data Is Nothing) Then Return Nothing

        '
        ' Check the size of the array. If it is wrong, then most likely 
        ' not a valid tag of this type ... 
        ' Note: Since this tag type is known to be 96 bits in length, there 
        ' will not be a 'length' field at the head of the array when it is 
        ' sent in from a Gen2 tag ...
        '
        If (Data.Length <> MelleLioTag.MaxEncodingLength) Then Return Nothing

        ' Receives the EPC words once the leading PC element has been split off.
        Dim thisTagData As UInt16()

        '
        ' The first element is the PC, the rest is the tag data.
        '
        Dim gen2PC As UInt16 = Data(0)
        ' Copies elements 1 onward, that is, MaxEncodingLength - 1 words. Element 0 has
        ' already been taken as the PC.
        thisTagData = ArrayEx.GetSubset(Data, 1, MelleLioTag.MaxEncodingLength - 1)

        Return TryConvertTagDataToCALVENEXEmployee(gen2PC, thisTagData)

    End Function


    ''' <summary>
    ''' Attempts to convert the given Gen2 EPC &amp; PC data from a real tag
    ''' into an CALVENEXEmployee object, to the extent that the data
    ''' can represent a valid version of this tag type. If successful, an
    ''' actual instance of this class is returned. If not, NOTHING is returned.
    ''' </summary>
    ''' <param name="Gen2PC">Tag's Gen2 PC.</param>
    ''' <param name="EPCData">Array of UInt16 values that should represent 
    ''' the numeric data structure of a valid tag of this type.</param>
    ''' <returns>CALVENEXEmployee tag, if successful, 
    ''' NOTHING otherwise.</returns>
    ''' <remarks>This returns an actual class instance of 
    ''' the current class, if successful. If the given array does not contain
    ''' values that are in the proper range, then NOTHING is returned.</remarks>
    Public Overloads Shared Function TryConvertTagDataToCALVENEXEmployee(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As CALVENEXEmployee
        '
        ' Try to ensure we have an array to work with.
        '
        If (EPCData Is Nothing) Then Return Nothing

        '
        ' Check the size of the array.
        ' 
        If (EPCData.Length <> MelleLioTag.EncodingLength) Then Return Nothing

        '
        ' This is a fixed-length header, so once the PC indicates
        ' that it is for an CALVENEXEmployee tag, then we can simply
        ' cast the result of the parsing to this class and return it.
        '
        Return TryCast(MelleLioTag.TryConvertTagDataToMelleLioTag(Gen2PC, EPCData), CALVENEXEmployee)

    End Function


    ''' <summary>
    ''' Attempts to convert the given RawURI data from a string into an 
    ''' CALVENEXEmployee object, to the extent that the data can represent a valid 
    ''' version of this tag type. If successful, an actual instance of this 
    ''' class is returned. If not, NOTHING is returned.
    ''' </summary>
    ''' <param name="RawURI">String that should represent 
    ''' the numeric data structure of a valid tag of this type.</param>
    ''' <returns>CALVENEXEmployee tag, if successful, 
    ''' NOTHING otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function TryConvertRawURItoCALVENEXEmployee(ByVal RawURI As String) As CALVENEXEmployee
        '
        ' Try to ensure that we have a valid string to convert ...
        '
        If (String.IsNullOrEmpty(RawURI)) Then Return Nothing

        '
        ' Then try to cast the parsing result to this class and return it.
        '
        Return TryCast(MelleLioTag.TryConvertRawURIToMelleLioTag(RawURI), CALVENEXEmployee)

    End Function


    ''' <summary>
    ''' Attempts to convert the given Tag Data Hex-Encoding string into an 
    ''' CALVENEXEmployee object, to the extent that the data can represent a valid 
    ''' version of this tag type. If successful, an actual instance of this 
    ''' class is returned. If not, NOTHING is returned.
    ''' </summary>
    ''' <param name="HexString">String that should represent 
    ''' the numeric data structure of a valid tag of this type.</param>
    ''' <returns>CALVENEXEmployee tag, if successful, 
    ''' NOTHING otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function TryConvertTagHexToCALVENEXEmployee(ByVal HexString As String) As CALVENEXEmployee
        '
        ' Try to ensure that we have a valid string to convert ...
        '
        If (String.IsNullOrEmpty(HexString)) Then Return Nothing

        '
        ' Then try to cast the parsing result to this class and return it.
        '
        Return TryCast(MelleLioTag.TryConvertTagHexToMelleLioTag(HexString), CALVENEXEmployee)

    End Function


    ''' <summary>
    ''' Attempts to convert the given Gen2 PC and EPC data into an 
    ''' EPCEncoding object. If successful, the instance is returned. 
    ''' If not, NOTHING is returned.
    ''' </summary>
    ''' <param name="Gen2PC">Tag's PC value.</param>
    ''' <param name="EPCData">Array of UInt16 values that should represent 
    ''' the numeric data structure of a valid tag.</param>
    ''' <returns>EPCEncoding tag, if successful, 
    ''' NOTHING otherwise.</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        ' Every failure, including exceptions from building the string, ends as a Nothing
        ' return.
        Try

            ' Builds one tag hex line for EPCEncoding.TryParse: the PC as four hex digits, then
            ' TDSUtils.PcBitIdentifier, then each EPC word as four hex digits.
            Dim srcLine As String = String.Concat(Gen2PC.ToString("X4"), _
                                                  TDSUtils.PcBitIdentifier, _
                                                  ArrayEx.AsString(Of UInt16)(EPCData, "X4", ""))

            ' Starts as Nothing, so if TryParse assigns nothing the method returns Nothing.
            Dim tEnc As EPCEncoding = Nothing
            ' The Boolean result is not consulted. The returned value comes from the ByRef
            ' output alone.
            EPCEncoding.TryParse(srcLine, tEnc)
            ' Whatever TryParse left in tEnc is returned.
            Return tEnc

        Catch
            ' Turns any thrown exception into a Nothing result.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Attempts to convert the given Tag Data as Hex-encoded string into an 
    ''' EPCEncoding object. If successful, the instance is returned. 
    ''' If not, NOTHING is returned.
    ''' </summary>
    ''' <param name="TagHex">String in Hex that should represent 
    ''' the numeric data structure of a valid tag.</param>
    ''' <returns>EPCEncoding tag, if successful, 
    ''' NOTHING otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        ' Same pattern as TryConvertTagDataToEPCEncoding, but the hex text goes to TryParse
        ' unchanged.
        Try
            ' Initialised so that a parse leaving the ByRef untouched yields Nothing.
            Dim tEnc As EPCEncoding = Nothing
            ' The Boolean return is discarded, and success is judged by tEnc alone.
            EPCEncoding.TryParse(TagHex, tEnc)
            ' Returns the parsed encoding, or Nothing if TryParse left it that way.
            Return tEnc
        Catch ex As Exception
            ' Any exception from parsing becomes Nothing.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Attempts to convert the given RawURI into an EPCEncoding object. 
    ''' If successful, the instance is returned. If not, NOTHING is returned.
    ''' </summary>
    ''' <param name="RawURI">String that should represent 
    ''' the numeric data structure of a valid tag.</param>
    ''' <returns>EPCEncoding tag, if successful, 
    ''' NOTHING otherwise.</returns>
    ''' <remarks></remarks>
    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        ' Uses TryParseRawURI rather than TryParse, so RawURI is read as URI text, not hex.
        Try
            ' Starts as Nothing so a failed parse returns Nothing.
            Dim tEnc As EPCEncoding = Nothing
            ' The Boolean return is discarded. The result depends only on tEnc.
            EPCEncoding.TryParseRawURI(RawURI, tEnc)
            ' Returns the parsed encoding, or Nothing if TryParseRawURI left it that way.
            Return tEnc
        Catch ex As Exception
            ' Any exception from parsing becomes Nothing.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads the various fields of a URI formatted String (of CALVENEXEmployee tags)
    ''' &amp; creates an CALVENEXEmployee tag from such data.
    ''' </summary>
    ''' <param name="Uri">Formatted URI String to analyze.</param>
    ''' <returns>Tag, if successful.</returns>
    ''' <remarks>Will throw an Exception if the conversion fails.</remarks>
    Public Overloads Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEXEmployee
        '
        ' An abbreviated URI is turned into the formal form first.
        ' 
        If (Uri.IsMatchToRegexPattern(UriRegexPatternTagShort)) Then
            ' Example: "calvenex-employee:1.1.AB12" becomes
            ' "urn:mellelio:tag:calvenex-employee:1.1.AB12". After this line only the formal
            ' pattern below has to be checked.
            Uri = String.Concat("urn:mellelio:tag:", Uri)
        End If

        ' Assigned only on the success path. Every other path throws.
        Dim outcome As CALVENEXEmployee

        '
        ' Try to match the given URI to the pattern. If there is no match,
        ' we throw an exception stating exactly what the problem is,
        ' because the primary calling method would need to know the exact 
        ' nature of the problem with the parse, not just that it failed. 
        '
        If (Regex.Match(Uri, UriRegexPatternTag).Success) Then

            '
            ' Remove the prefix and the EncodingScheme, then split the
            ' remaining dotted fields.
            ' 
            Dim badge As String
            ' Receives the three dotted fields of the tag body.
            Dim bodyFields As String()
            ' Parsed from the first two dotted fields.
            Dim header, subHeader As Byte
            ' Receives the colon-separated segments of the URI.
            Dim allSeparate As String()
            ' The formal URI splits on ':' into "urn", "mellelio", "tag", the type, and the
            ' body, five segments in all.
            allSeparate = Uri.Split(New Char() {":"c})
            ' Index 4 is the body, for example "1.1.AB12". The regex match above guarantees
            ' that this segment exists.
            ' "1.1.AB12" splits into "1", "1" and "AB12". The body pattern allows no extra
            ' dots, so there are always exactly three elements.
            bodyFields = allSeparate(Parsing.SchemeSpecificPartFilterValueSection).Split(New Char() {"."c})

            '
            ' Get the two implied numbers as unsigned 8-bit values, 
            ' and the Badge ID as a string.
            ' 
            header = Convert.ToByte(bodyFields(0))
            ' The regex allows only "1" in this position, so this conversion always yields 1
            ' and cannot throw here.
            subHeader = Convert.ToByte(bodyFields(1))
            ' Already limited by the regex to one to eight of 0-9/A-Z, so the constructor's
            ' checks should accept it.
            badge = bodyFields(2)

            ' The Catch only rethrows, so a failure from the constructor reaches the caller
            ' unchanged in type.
            Try

                ' The constructor runs the BadgeId setter, which encodes the string into the
                ' tag fields.
                outcome = New CALVENEXEmployee(badge)

            Catch ex As Exception

                '
                ' For some reason, we could not convert the Badge ID into 
                ' a valid value for this tag type. 
                '
                Throw ex

            End Try

        Else

            '
            ' Not gonna parse it.
            '
            Throw New TagUriFormatException(EncodingScheme, Uri)

        End If

        ' Returned only after the pattern matched and construction succeeded.
        Return outcome

    End Function

    ''' <summary>
    ''' Attempts to convert the given text into an CALVENEXEmployee object, which is an 
    ''' EPC N-APEX tag in the 'URI' format. If successful, an actual instance of 
    ''' this class is given as the RefVal, and the return value will be TRUE. If
    ''' not, NOTHING is given, and the return value is FALSE.
    ''' </summary>
    ''' <param name="Str">String that should represent 
    ''' Uri format of a valid tag of this type.</param>
    ''' <param name="Tag">Actual Reference to the created tag, if successful</param>
    ''' <returns>TRUE, if successful, FALSE otherwise.</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEXEmployee) As Boolean
        ' Wraps ParseTagEncodingURI so that every exception becomes a False result.
        Try

            ' Tag receives the parsed instance only when no exception was thrown.
            Tag = CALVENEXEmployee.ParseTagEncodingURI(Str)
            ' Reached only when parsing completed.
            Return True

        Catch ex As Exception

            ' Tag is cleared on failure, so callers never see a partial value.
            Tag = Nothing
            ' The reason for the failure is dropped. Call ParseTagEncodingURI directly to get
            ' the exception.
            Return False

        End Try
    End Function


    ''' <summary>
    ''' Determine if the Gen2 PC given matches the header value for an CALVENEXEmployee tag.
    ''' </summary>
    ''' <param name="Gen2PC">Gen2 PC Word to check.</param>
    ''' <returns>TRUE, if OK &amp; this is the proper type, 
    ''' FALSE, otherwise.</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean

        ' Filled only after the length and non-EPC checks have passed.
        Dim thisHeaderValue As Byte
        ' The EPC length that the PC word declares.
        Dim thisLength As Integer = TDSUtils.GetEPCLengthFromPC(Gen2PC)

        ' The declared length must equal the word count of a 96-bit encoding, so PCs declaring
        ' any other size are rejected first.
        If (thisLength <> TDSUtils.GetWordCountFromBitCount(NumBits)) Then
            ' Wrong length means this is not an CALVENEXEmployee PC.
            Return False
        End If

        ' Only PCs that TDSUtils reports as non-EPC are accepted. A standard EPC PC returns
        ' False even when its length is right.
        If (Not TDSUtils.IsNonEPCTagFromPC(Gen2PC)) Then
            ' Rejects PCs that TDSUtils reports as EPC.
            Return False
        End If

        ' The header is read only after both earlier checks have passed.
        thisHeaderValue = TDSUtils.GetTagHeaderFromPC(Gen2PC)
        ' The final test matches the header checked by the protected constructor.
        Return (thisHeaderValue = MelleLioTag.HEADER_CALVENEX_EMP_ID)

    End Function

    ''' <summary>
    ''' Determine if the given EmployeeBadgeId string is valid for this tag type.
    ''' </summary>
    ''' <param name="BadgeId">Employee Badge Id value in question.</param>
    ''' <param name="Reason">Reason why the value is not valid, if it is not.</param>
    ''' <returns>TRUE, if OK &amp; this value is proper for this type, 
    ''' FALSE, otherwise.</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function IsValidEmployeeBadgeId(ByVal BadgeId As String, _
                                                            Optional ByRef Reason As String = Nothing) As Boolean

        '
        ' A BadgeID value cannot be Nothing, have a trimmed length of zero, or 
        ' be longer than 8 characters. It must consist of the characters 0-9 and A-Z.
        '
        If (BadgeId Is Nothing) Then
            ' Sets Reason to the null-value message and stops, because Trim below would fail
            ' on Nothing.
            Reason = My.Resources.ExceptionMsg_EmployeeBadgeIdValueNull
            ' Nothing is never a valid badge.
            Return False

        Else
            '
            ' Trim the BadgeId to remove any whitespace off the ends, etc.
            '
            BadgeId = BadgeId.Trim()

            ' Trimming happens first, so "   " is caught here as zero-length rather than by
            ' the regex.
            If (BadgeId.Length = 0) Then
                ' The reason given for an all-whitespace or empty ID.
                Reason = My.Resources.ExceptionMsg_EmployeeBadgeIdValueZeroLength
                Return False

            ElseIf (BadgeId.Length > CALVENEXEmployee.MaxBadgeIdRefLength) Then
                ' Checked before the regex, so "ABCDEFGHI" reports TooLong rather than
                ' Unsupported.
                Reason = My.Resources.ExceptionMsg_EmployeeBadgeIdValueTooLong
                ' The reason given for more than eight characters.
                Return False

            ElseIf (Not BadgeId.IsMatchToRegexPattern("^[0-9A-Z]{1,8}$")) Then
                ' Catches lower case or symbols, for example "ab12" or "A-12". EncodeBadgeId
                ' applies the same regex without trimming first, so " AB12" passes here but
                ' throws there.
                Reason = My.Resources.ExceptionMsg_EmployeeBadgeIdValueUnsupported
                ' The reason given for disallowed characters.
                Return False

            Else

                ' Reason is cleared on success, so a value left from an earlier call does not
                ' linger.
                Reason = Nothing
                ' Reached only when the trimmed ID is one to eight of 0-9/A-Z.
                Return True

            End If

        End If

    End Function

#End Region


#Region "Protected Overrides Methods"
    ''' <summary>
    ''' The string value of the EncodingScheme for this type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' For AWCEMPLOYEE tags, this is: CALVENEX-Employee
    ''' </remarks>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            ' Supplies the scheme name to base-class code through this override.
            Return EncodingScheme
        End Get
    End Property

    ''' <summary>
    ''' The string value of the UriTagType indicator for this type.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' For AWCEMPLOYEE tags, this is: calvenex-employee
    ''' </remarks>
    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            ' Supplies the URI type token to base-class code through this override.
            Return UriTagType
        End Get
    End Property
#End Region


#Region "Encoding & Decoding Methods"
    ''' <summary>
    ''' Computes whether or not the given numeric value
    ''' for an CALVENEXEmployee tag represents a Badge ID that is valid. 
    ''' </summary>
    ''' <param name="EncodedBadgeId">Numeric BadgeId value to check.</param>
    ''' <returns>TRUE, if OK &amp; this value is proper 
    ''' for this type of tag, FALSE if this value is NOT able to be 
    ''' used for this type of tag.</returns>
    ''' <remarks></remarks>
    Protected Overloads Shared Function IsBadgeIdValid(ByVal EncodedBadgeId As ULong) As Boolean

        ' Receives the decoded text for the regex test.
        Dim badgeText As String
        ' Used to turn the number back into bytes for the character-set decode.
        Dim theBadge As New Utility.ByteWriter
        ' Only the bits kept by EmployeeBadgeIdEncoderMask take part in the decode.
        theBadge.Write(EncodedBadgeId And EmployeeBadgeIdEncoderMask)
        ' Mirrors EncodeBadgeId: the bytes are decoded with URI_GRAPHIC_CHARSET, trimmed, and
        ' every ZERO_CHAR is removed, which takes out the padding that encoding added.
        badgeText = URI_GRAPHIC_CHARSET.GetString(theBadge.GetBytes(), 0, theBadge.GetBytes().Length).Trim().Replace(ZERO_CHAR, "")

        ' Returns False instead of throwing, which lets IsValid report a bad badge without an
        ' exception. DecodeBadgeId applies the same test but throws.
        Return badgeText.IsMatchToRegexPattern("^[0-9A-Z]{1,8}$")
    End Function

    ''' <summary>
    ''' Converts a badge string to the stored number. The string is validated, left-padded to
    ''' eight characters with ZERO_CHAR, turned into bytes with URI_GRAPHIC_CHARSET, and those
    ''' bytes are read back as a single ULong. The BadgeId setter is the caller. BadgeId is not
    ''' trimmed here, and a Nothing BadgeId fails on the Length access.
    ''' </summary>
    Protected Overloads Shared Function EncodeBadgeId(ByVal BadgeId As String) As ULong
        '
        ' Do basic input validity check.
        '
        If (BadgeId.Length < MinBadgeIdRefLength) Then
            ' Raised for the empty string.
            Throw New TagFieldValueException(CALVENEXEmployee.EncodingScheme, "BadgeId", BadgeId, My.Resources.ErrorMsg3_interpretationLESSTHANmin)

        ElseIf (BadgeId.Length > MaxBadgeIdRefLength) Then
            ' Raised for nine or more characters.
            Throw New TagFieldValueException(CALVENEXEmployee.EncodingScheme, "BadgeId", BadgeId, My.Resources.ErrorMsg3_interpretationGREATERTHANmax)

        ElseIf (Not BadgeId.IsMatchToRegexPattern("^[0-9A-Z]{1,8}$")) Then
            ' Raised for any character outside 0-9/A-Z, including spaces and lower case.
            Throw New TagFieldValueException(CALVENEXEmployee.EncodingScheme, "BadgeId", BadgeId, My.Resources.ErrorMsg6_DefnFieldValueInvalid)

        End If

        '
        ' Then try the encoding.
        '
        Dim encodedBadge As Utility.ByteReader
        ' "AB12" is padded to four ZERO_CHARs followed by "AB12", so the bytes always come
        ' from eight characters.
        Dim badgeBytes As Byte() = URI_GRAPHIC_CHARSET.GetBytes(BadgeId.PadLeft(CALVENEXEmployee.MaxBadgeIdRefLength, ZERO_CHAR))
        ' Wraps the padded bytes so they can be read as one number.
        encodedBadge = New Utility.ByteReader(badgeBytes)
        ' One 64-bit read turns the padded bytes into the field value.
        ' This value is what the setter stores and what DecodeBadgeId later reverses.
        Return encodedBadge.ReadULong()

    End Function

    ''' <summary>
    ''' Reverses EncodeBadgeId for the BadgeId getter. It masks the number, writes it back to
    ''' bytes, decodes them with URI_GRAPHIC_CHARSET, trims, and removes every ZERO_CHAR. The
    ''' result must be a valid badge or the method throws.
    ''' </summary>
    Protected Overloads Shared Function DecodeBadgeId(ByVal EncodedBadgeId As ULong) As String

        ' Receives the decoded and stripped badge text.
        Dim thisString As String
        ' Used to turn the stored number back into bytes.
        Dim thisBadge As New Utility.ByteWriter
        ' Only the bits kept by EmployeeBadgeIdEncoderMask are written.
        thisBadge.Write(EncodedBadgeId And EmployeeBadgeIdEncoderMask)
        ' Removing ZERO_CHAR strips the left padding, so a stored "AB12" comes back as "AB12".
        thisString = URI_GRAPHIC_CHARSET.GetString(thisBadge.GetBytes(), 0, thisBadge.GetBytes().Length).Trim().Replace(ZERO_CHAR, "")

        '
        ' Return the string, but only if it is a valid Badge ID:
        ' NO MORE THAN EIGHT characters nor less than one.
        '
        If (Not thisString.IsMatchToRegexPattern("^[0-9A-Z]{1,8}$")) Then
            ' Raised when the stored number does not decode to one to eight of 0-9/A-Z, for
            ' example when everything decodes to padding and an empty string is left.
            Throw New TagFieldValueException(CALVENEXEmployee.EncodingScheme, My.Resources.ErrorMsg7_PrimaryFieldValueCannotBeStored, _
                                             EncodedBadgeId, My.Resources.ErrorMsg7_BadgeId_OutOfRange)

        End If

        ' Reached only when the decoded text passed the badge regex.
        Return thisString

    End Function
#End Region


End Class
