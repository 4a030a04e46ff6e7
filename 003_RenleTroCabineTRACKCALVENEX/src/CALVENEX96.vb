Imports System.Globalization
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
Imports RenleTro.Utility.ArrayEx

''' <summary>
''' CALVENEX-96 Tag
''' </summary>
<CLSCompliant(False)> Public Class CALVENEX96

  Inherits MelleLioTag
  Implements IComparable(Of CALVENEX96)
  Implements IEquatable(Of CALVENEX96)

#Region "Constants"

  ''' <summary>
  ''' The number bits that make up data in an CALVENEX-96 EPC.
  ''' </summary>
  Public Const NumBits As Integer = 96

  ''' <summary>
  ''' String identifing the encoding scheme of CALVENEX-96.
  ''' </summary>
  Public Const EncodingScheme As String = "CALVENEX-96"

  ''' <summary>
  ''' URI tag type string identifing an CALVENEX-96 encoded RFID tag.
  ''' </summary>
  Public Const UriTagType As String = "calvenex-96"

  ''' <summary>
  ''' Full prefix of a tag URI. The dot-separated body after it must match UriRegexPatternTagBody.
  ''' </summary>
  Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"

  Private Const _UriRegexPatternFilterValue As String = "[0-3]" ' 02 bits
  Private Const _UriRegexPatternProcCode As String = "[0-7]" ' 03 bits
  ''' <summary>
  ''' A W or X prefix followed by 7 to 12 digits, so 8 to 13 characters in all. Only uppercase W
  ''' and X match.
  ''' </summary>
  Private Const _UriRegexPatternItemNumber As String = "[WX][0-9]{7,12}" ' Item number
  ''' <summary>
  ''' The numeric patterns spell out their ranges digit by digit, so leading zeros and zero itself
  ''' never match.
  ''' </summary>
  Private Const _UriRegexPatternMfrCode As String = "([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])" ' 08 bits -- 1-255 Manufacturer ID
  Private Const _UriRegexPatternPlantCode As String = "([1-9]|[1-2][0-9]|3[0-1])" ' 05 bits -- 1-31 Plant ID
  Private Const _UriRegexPatternStationId As String = "([1-9]|[1-2][0-9]|3[0-1])" ' 05 bits -- 1-31 Station ID
  ''' <summary>
  ''' Years 2008 through 2031 match MinShiftDate and MaxShiftDate. The pattern does not check
  ''' day-of-month against the month, so 2009-02-31 passes here; the exact date parse in the
  ''' string constructor rejects it.
  ''' </summary>
  Private Const _UriRegexPatternShiftDate As String = "(200[8-9]|20[1-2][0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])" ' Shift date
  Private Const _UriRegexPatternShift As String = "[1-3]" ' 02 bits -- 1-3 Shift number
  ''' <summary>
  ''' 14 bits hold 0 to 2^14 - 1 = 16383; zero is excluded, giving 1 to 16383.
  ''' </summary>
  Private Const _UriRegexPatternSerialNumber As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])" ' 14 bits - 1-16383 Serial number

  ''' <summary>
  ''' A regex pattern identifing the CALVENEX-96 URI tag body.
  ''' (NOTE: This does NOT contain the URI prefix of 'urn:mellelio:tag:calvenex-96:'.)
  ''' </summary>
  Public Const UriRegexPatternTagBody As String = _UriRegexPatternFilterValue & _
                                                  "\." & _UriRegexPatternProcCode & _
                                                  "\." & _UriRegexPatternItemNumber & _
                                                  "\." & _UriRegexPatternProcCode & _
                                                  "\." & _UriRegexPatternMfrCode & _
                                                  "\." & _UriRegexPatternPlantCode & _
                                                  "\." & _UriRegexPatternStationId & _
                                                  "\." & _UriRegexPatternShiftDate & _
                                                  "\." & _UriRegexPatternShift & _
                                                  "\." & _UriRegexPatternSerialNumber
  ''' <summary>
  ''' A regex pattern identifing the full Uri string for an CALVENEX-96 tag.
  ''' </summary>
  Public Const UriRegexPatternTag As String = "^(?i)urn:mellelio:tag:" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

  ''' <summary>
  ''' Same as UriRegexPatternTag but without the "urn:mellelio:tag:" prefix. (?i) makes the tag
  ''' type case-insensitive and (?-i) makes the body case-sensitive.
  ''' </summary>
  Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

  Public Const MinFilterValue As Byte = 0
  Public Const MaxFilterValue As Byte = 7
  Public Const MinProcCode As Byte = 0
  Public Const MaxProcCode As Byte = 7
  ''' <summary>
  ''' These lengths count the W or X prefix; EncodeItemNumber checks the item number's length
  ''' against them.
  ''' </summary>
  Public Const MinItemRefLength As Integer = 7
  Public Const MaxItemRefLength As Integer = 13
  Public Const MinItemAlphaCodeValue As Byte = 0
  Public Const MaxItemAlphaCodeValue As Byte = 1
  Public Const MinItemNumericValue As ULong = 0UL
  ''' <summary>
  ''' Twelve nines. This fits in the low 40 bits of the encoded item number, whose mask
  ''' &amp;HFFFFFFFFFF is 1099511627775.
  ''' </summary>
  Public Const MaxItemNumericValue As ULong = 999999999999UL
  Public Const MinMfrCode As Byte = 1
  Public Const MaxMfrCode As Byte = 255
  Public Const MinPlantCode As Byte = 1
  Public Const MaxPlantCode As Byte = 31
  Public Const MinStationId As Byte = 1
  Public Const MaxStationId As Byte = 31
  Public Const MinShift As Byte = 1
  Public Const MaxShift As Byte = 3
  Public Const MinSerialNumber As UShort = 1US
  Public Const MaxSerialNumber As UShort = 16383US
  Public Const ShiftDateFormat As String = "yyyy-MM-dd"
  ''' <summary>
  ''' Both bounds are midnight, so a time later on 31 December 2031 compares greater than
  ''' MaxShiftDate and is rejected by EncodeShiftDate.
  ''' </summary>
  Public Const MinShiftDate As DateTime = #1/1/2008#
  Public Const MaxShiftDate As DateTime = #12/31/2031#

#End Region

#Region "Enums"

  ''' <summary>
  ''' Values 0 to 7 fill three bits and are ORed into &amp;H10 to form the AFI, so Pallet becomes
  ''' &amp;H12.
  ''' </summary>
  Public Enum FilterValues As Byte
    ''' <summary>
    ''' A value identifying the CALVENEX encoded tag as a Single Item.
    ''' </summary>
    SingleItem = &H0

    ''' <summary>
    ''' A value identifying the CALVENEX encoded tag as a Grouping.
    ''' </summary>
    Grouping = &H1

    ''' <summary>
    ''' A value identifying the CALVENEX encoded tag as a Pallet.
    ''' </summary>
    Pallet = &H2

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_3 = &H3

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_4 = &H4

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_5 = &H5

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_6 = &H6

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_7 = &H7
  End Enum

  ''' <summary>
  ''' Every value fits the three-bit [0-7] URI field. InsertPanel is 7, and 4 to 6 are reserved.
  ''' </summary>
  Public Enum ProcessCodes As Byte
    Whitewood = &H0

    Stained = &H1

    Finished = &H2

    Glazed = &H3

    InsertPanel = &H7

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_4 = &H4

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_5 = &H5

    ''' <summary>
    ''' A reserved value.
    ''' </summary>
    _Reserved_6 = &H6
  End Enum

#End Region

#Region "Constructors"

  ' Constructor using the process code for both the process code and its check value
  Public Sub New(ByVal FilterValue As FilterValues, _
                 ByVal ProcCode As ProcessCodes, _
                 ByVal ItemNumber As String, _
                 ByVal MfrCode As Byte, ByVal PlantCode As Byte, ByVal StationId As Byte, _
                 ByVal ShiftDate As DateTime, ByVal Shift As Byte, ByVal SerialNumber As UInt16)
    ' Passes the same code for both the process code and its check value.
    Me.New(FilterValue, _
           ProcCode, _
           ItemNumber, _
           ProcCode, _
           MfrCode, PlantCode, StationId, _
           ShiftDate, Shift, SerialNumber)
  End Sub

  ''' <summary>
  ''' Only AFI values &amp;H10, &amp;H11 and &amp;H12 are accepted (SingleItem, Grouping, Pallet).
  ''' The check runs before Initialize, so raw data with a reserved filter value is never decoded.
  ''' </summary>
  Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)

    ' Perform any frequent Gen2PC field testing here, based on application desires.
    Dim afi As Byte = PCToAFI(Gen2PC)
    Select Case afi
      ' An empty case is the accept path; control falls through to Initialize.
      Case &H10, &H11, &H12
      Case Else
        Dim msg As String = String.Format("Gen2PC appears to encode a Filter Value [{0}] that isn't supported in an CALVENEX-96 tag.", _
                                          Gen2PC, _
                                          afi)
        Throw New ArgumentException(msg, "Gen2PC")
    End Select

    ' Initialize the object from the PC and EPC data
    Initialize(NumBits, Gen2PC, EPCData)
  End Sub

  ' Copy constructor declaration
  Public Sub New(ByVal CALVENEXTag As CALVENEX96)
    ' The copy is rebuilt through the raw-data constructor, so it goes through the same AFI
    ' check as a tag read from data.
    Me.New(CALVENEXTag.Gen2PC, CALVENEXTag.EPCData)
  End Sub

  ' Main implementation constructor
  Public Sub New(ByVal FilterValue As FilterValues, _
                 ByVal ProcCode As ProcessCodes, _
                 ByVal ItemNumber As String, _
                 ByVal ProcCodeCheck As ProcessCodes, _
                 ByVal MfrCode As Byte, ByVal PlantCode As Byte, ByVal StationId As Byte, _
                 ByVal ShiftDate As DateTime, ByVal Shift As Byte, ByVal SerialNumber As UInt16)
    ' The base is created with the PC for the filter value before any field is written. Each
    ' setter below is given the range constants for its own field.
    MyBase.New(NumBits, FilterValueToAFI(FilterValue))
    ' Store the filter value for this tag
    Me.FilterValue = FilterValue
    ' Store the process code for this tag
    Me.ProcCode = ProcCode
    ' Store the item number for this tag
    Me.ItemNumber = ItemNumber
    ' Store the process code check for this tag
    Me.ProcCodeCheck = ProcCodeCheck
    ' Store the manufacturer code for this tag
    Me.MfrCode = MfrCode
    ' Store the plant code for this tag
    Me.PlantCode = PlantCode
    ' Store the station ID for this tag
    Me.StationId = StationId
    ' Store the shift date for this tag
    Me.ShiftDate = ShiftDate
    ' Store the shift for this tag
    Me.Shift = Shift
    ' Store the serial number for this tag
    Me.SerialNumber = SerialNumber
  End Sub

  ' Ease-of-use constructor
  Public Sub New(ByVal FilterValue As FilterValues, _
                 ByVal ProcCode As ProcessCodes, _
                 ByVal ItemNumber As String, _
                 ByVal ProcCodeCheck As ProcessCodes, _
                 ByVal MfrCode As Byte, ByVal PlantCode As Byte, ByVal StationId As Byte, _
                 ByVal ShiftDateString As String, ByVal Shift As Byte, ByVal SerialNumber As UInt16)
    MyBase.New(NumBits, FilterValueToAFI(FilterValue))
    Try

      ' Store the filter value for this tag
      Me.FilterValue = FilterValue
      ' Store the process code for this tag
      Me.ProcCode = ProcCode
      ' Store the item number for this tag
      Me.ItemNumber = ItemNumber
      ' Store the process code check for this tag
      Me.ProcCodeCheck = ProcCodeCheck
      ' Store the manufacturer code for this tag
      Me.MfrCode = MfrCode
      ' Store the plant code for this tag
      Me.PlantCode = PlantCode
      ' Store the station ID for this tag
      Me.StationId = StationId

      ' Store the shift date for this tag
      Dim sd As DateTime = Nothing
      ' A Nothing provider means the current culture is used. Text that is not a real calendar
      ' date in yyyy-MM-dd form fails here and is reported with the original string.
      If Not DateTime.TryParseExact(ShiftDateString, _
                                    ShiftDateFormat, _
                                    Nothing, _
                                    DateTimeStyles.None, _
                                    sd) Then
        Throw New EPCFieldInvalidException(EncodingScheme, "ShiftDate", ShiftDateString)
      End If
      ' The 2008 to 2031 range is checked by EncodeShiftDate, which the ShiftDate setter hands
      ' to SetDateField.
      Me.ShiftDate = sd

      ' Store the shift for this tag
      Me.Shift = Shift

      ' Store the serial number for this tag
      Me.SerialNumber = SerialNumber

    Catch ex As Exception
      Throw ex
    End Try
  End Sub

#End Region

#Region "Properties"

  ' The filter value for this tag instance.
  Public Shadows Property FilterValue() As FilterValues
    Get
      ' The stored AFI is reduced to its low three bits, so &H12 reads back as Pallet.
      Dim ffv As FilterValues = AFIToFilterValue(MyBase.FilterValue)
      ValidateFilterValue(ffv)
      Return ffv
    End Get
    Set(ByVal value As FilterValues)
      ValidateFilterValue(value)
      ' Stores the AFI, not the bare filter value: Grouping is stored as &H11.
      mProtocolControl = FilterValueToAFI(value)
    End Set
  End Property

  ''' <summary>
  ''' Sets the process code and process code check values for this tag to the same value.
  ''' </summary>
  Public WriteOnly Property ProcCodes() As ProcessCodes
    Set(ByVal value As ProcessCodes)
      ' This is the only public way to change either code, because both individual setters are
      ' Protected.
      ProcCode = value
      ProcCodeCheck = value
    End Set
  End Property

  ' The Process Code
  Public Property ProcCode() As ProcessCodes
    Get
      Return CType(GetNumericField("ProcCode", 0, 3, MinProcCode, MaxProcCode), ProcessCodes)
    End Get
    Protected Set(ByVal value As ProcessCodes)
      SetNumericField("ProcCode", 0, 3, MinProcCode, MaxProcCode, CByte(value))
    End Set
  End Property

  ''' <summary>
  ''' The item number assigned to this tag instance.
  ''' </summary>
  ''' <value>The item number assigned to this tag instance.</value>
  ''' <returns>The item number of this tag instance.</returns>
  Public Property ItemNumber() As String
    Get
      ' Decoding goes through DecodeItemNumber and encoding through EncodeItemNumber, so an
      ' invalid item number is rejected when it is set.
      Return GetStringField("ItemNumber", 3, 41, AddressOf DecodeItemNumber)
    End Get
    Set(ByVal value As String)
      SetStringField("ItemNumber", 3, 41, AddressOf EncodeItemNumber, value)
    End Set
  End Property

  ''' <summary>
  ''' The item alpha code component of the item number.
  ''' </summary>
  ''' <returns>The item alpha code component of the item number.</returns>
  Public ReadOnly Property ItemAlphaCode() As Char
    Get
      ' The first character of the item number.
      Return Me.ItemNumber.ElementAt(0)
    End Get
  End Property

  ''' <summary>
  ''' The numeric equivalent of the alpha code component of the item number.
  ''' </summary>
  ''' <returns>The numeric equivalent of the alpha code component of the item number.</returns>
  Public ReadOnly Property ItemAlphaCodeValue() As Integer
    Get
      ' Extract the encoded value
      Return CInt(GetNumericField("ItemAlphaCode", 3, 1, MinItemAlphaCodeValue, MaxItemAlphaCodeValue))
    End Get
  End Property

  ''' <summary>
  ''' The numeric component of the item number less the item alpha code prefix.
  ''' </summary>
  ''' <returns>The numeric component of the item number less the item alpha code prefix.</returns>
  Public ReadOnly Property ItemNumericValue() As UInt64
    Get
      ' Extract the encoded value
      Return GetNumericField("ItemNumber", 4, 40, MinItemNumericValue, MaxItemNumericValue)
    End Get
  End Property

  ' The Process Code Check
  Public Property ProcCodeCheck() As ProcessCodes
    Get
      Return CType(GetNumericField("ProcCodeCheck", 44, 3, MinProcCode, MaxProcCode), ProcessCodes)
    End Get
    Protected Set(ByVal value As ProcessCodes)
      SetNumericField("ProcCodeCheck", 44, 3, MinProcCode, MaxProcCode, CByte(value))
    End Set
  End Property

  ' The Manufacturer Code
  Public Property MfrCode() As Byte
    Get
      Return CType(GetNumericField("MfrCode", 47, 8, MinMfrCode, MaxMfrCode), Byte)
    End Get
    Set(ByVal value As Byte)
      SetNumericField("MfrCode", 47, 8, MinMfrCode, MaxMfrCode, value)
    End Set
  End Property

  ' The Plant Code
  Public Property PlantCode() As Byte
    Get
      Return CType(GetNumericField("PlantCode", 55, 5, MinPlantCode, MaxPlantCode), Byte)
    End Get
    Set(ByVal value As Byte)
      SetNumericField("PlantCode", 55, 5, MinPlantCode, MaxPlantCode, value)
    End Set
  End Property

  ' The Station ID
  Public Property StationId() As Byte
    Get
      Return CType(GetNumericField("StationId", 60, 5, MinStationId, MaxStationId), Byte)
    End Get
    Set(ByVal value As Byte)
      SetNumericField("StationId", 60, 5, MinStationId, MaxStationId, value)
    End Set
  End Property

  ' The Shift Date
  Public Property ShiftDate() As DateTime
    Get
      Return GetDateField("ShiftDate", 65, 14, AddressOf DecodeShiftDate)
    End Get
    Set(ByVal value As DateTime)
      SetDateField("ShiftDate", 65, 14, AddressOf EncodeShiftDate, value)
    End Set
  End Property

  ''' <summary>
  ''' The year value of the shift date field.
  ''' </summary>
  ''' <returns>The year value of the shift date.</returns>
  Public ReadOnly Property YearValue() As Byte
    Get
      ' With the shift date held to 2008 through 2031, this is 8 to 31 and always fits in a
      ' Byte.
      Return CByte(Me.ShiftDate.Year - 2000)
    End Get
  End Property

  ''' <summary>
  ''' The day of the year value.
  ''' </summary>
  Public ReadOnly Property DayOfYear() As UInt16
    Get
      ' Ranges from 1 to 366.
      Return CUShort(Me.ShiftDate.DayOfYear)
    End Get
  End Property

  ' The Shift
  Public Property Shift() As Byte
    Get
      Return CByte(GetNumericField("Shift", 79, 2, MinShift, MaxShift))
    End Get
    Set(ByVal value As Byte)
      SetNumericField("Shift", 79, 2, MinShift, MaxShift, value)
    End Set
  End Property

  ' The Serial Number
  Public Property SerialNumber() As UInt16
    Get
      Return CType(GetNumericField("SerialNumber", 81, 14, MinSerialNumber, MaxSerialNumber), UInt16)
    End Get
    Set(ByVal value As UInt16)
      SetNumericField("SerialNumber", 81, 14, MinSerialNumber, MaxSerialNumber, value)
    End Set
  End Property

  ' The middle item number plus serial number fields extracted as a single field
  Public ReadOnly Property UniqueId() As UInt64
    Get
      Return GetNumericField("UniqueID", 79, 16)
    End Get
  End Property

  ' The combination of the process code, item number and process code check fields
  Public ReadOnly Property ItemData() As String
    Get
      ' "D" prints each enum as its number, not its name. For example, Stained with W1234567
      ' gives "1.W1234567.1".
      Return String.Format("{0:D}.{1}.{2:D}", _
                           Me.ProcCode, Me.ItemNumber, Me.ProcCodeCheck)
    End Get
  End Property

  ''' <summary>
  ''' A string composed of the manufacturer, plant, station, shift date,
  ''' shift and serial number fields of the tag.
  ''' </summary>
  ''' <returns>A unique string identifier for the tag instance.</returns>
  Public ReadOnly Property UniqueData() As String
    Get
      ' The date uses the same form as ShiftDateFormat. Example: "12.3.7.2010-02-01.2.42".
      Dim fmt As String = "{0}.{1}.{2}.{3:yyyy-MM-dd}.{4}.{5}"
      Return String.Format(fmt, _
                           Me.MfrCode, Me.PlantCode, Me.StationId, Me.ShiftDate, Me.Shift, Me.SerialNumber)
    End Get
  End Property

  ''' <summary>
  ''' (Read-Only) PRODUCT CODE
  ''' </summary>
  ''' <returns>The item code of this tag.</returns>
  Public ReadOnly Property ItemCode() As String
    Get
      ' The plant code is padded to two digits; plant 5 with W1234567 gives "05W1234567". The
      ' maximum plant code of 31 never needs more than two.
      Return Me.PlantCode.ToString("00") & Me.ItemNumber
    End Get
  End Property

#End Region

#Region "Functions"

  ''' <summary>
  ''' Test if the two process codes in the tag instance match.
  ''' </summary>
  ''' <returns>True if the process codes match; otherwise returns False.</returns>
  Public Function ProcessCodesMatch() As Boolean
    Return Me.ProcCode = Me.ProcCodeCheck
  End Function

  ''' <summary>
  ''' Gets the encoding string of the tag.
  ''' </summary>
  ''' <returns>The encoding string representation of the tag.</returns>
  Public Overrides Function GetEncodingString() As String
    ' Fields come out in the same order as UriRegexPatternTagBody, e.g.
    ' "0.1.W1234567.1.12.3.7.2010-02-01.2.42". Adding the URN prefix gives text
    ' ParseTagEncodingURI can read, as long as each value lies within its URI pattern.
    Return String.Format("{0:D}.{1}.{2}", _
                         Me.FilterValue, Me.ItemData, Me.UniqueData)
  End Function

  ''' <summary>
  ''' Gets the display string for the tag.
  ''' </summary>
  ''' <returns>The display string representation of the tag.</returns>
  Public Function GetDisplayString() As String
    ' The "-" between the two halves means this string never matches the URI patterns.
    Return String.Format("{0}-{1}", _
                         Me.ItemData, Me.UniqueData)
  End Function

#Region "IComparable(Of T)"

  ''' <summary>
  ''' Compare the current object instance to the supplied object instance.
  ''' </summary>
  ''' <param name="obj">The object to which to compare.</param>
  ''' <returns>-1 if this instance is Less-Than obj, 0 if this instance is Equal-To 
  ''' obj, +1 if this instance is Greater-Than obj.</returns>
  Public Overloads Function CompareTo(ByVal obj As Object) As Integer
    ' An object that is not a MelleLioTag becomes Nothing through TryCast and is compared as
    ' Nothing.
    Return MyBase.CompareTo(TryCast(obj, MelleLioTag))
  End Function

  Public Overloads Function CompareTo(ByVal other As CALVENEX96) As Integer Implements IComparable(Of CALVENEX96).CompareTo
    Return MyBase.CompareTo(other)
  End Function

  ''' <summary>
  ''' Compare the supplied parameter object with this object instance testing for 
  ''' equality between the two object instances.
  ''' </summary>
  ''' <param name="other">The other CALVENEX96 object instance to which to compare equality.</param>
  ''' <returns>True if the supplied object is equal to the current object instance; 
  ''' otherwise returns False.</returns>
  Public Overloads Function Equals(ByVal other As CALVENEX96) As Boolean Implements IEquatable(Of CALVENEX96).Equals
    ' Equality is defined as the base ordering returning zero, so it agrees with CompareTo.
    Return MyBase.CompareTo(other) = 0
  End Function

  ''' <summary>
  ''' Compares two tag object instances.
  ''' </summary>
  ''' <param name="v1">The first tag object instance to compare.</param>
  ''' <param name="v2">The second tag object instance to compare.</param>
  ''' <returns>-1 if the first object is Less-Than the second parameter object, 0 if 
  ''' the first object is Equal-To the second parameter object, 1 if the first 
  ''' object is Greater-Than the second parameter object.</returns>
  Public Shared Shadows Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
    Return MelleLioTag.Compare(v1, v2)
  End Function

#End Region

  ''' <summary>
  ''' Fields are checked in encoding order and checking stops at the first failure. Raw field
  ''' reads are used rather than the property getters.
  ''' </summary>
  Public Overloads Function IsValid() As Boolean
    Dim valid As Boolean = True

    valid = IsNumericFieldValid("ProcCode", 0, 3, MinProcCode, MaxProcCode)

    If valid Then
      ' The whole 41-bit item field is read raw, then checked for an alpha code of 0 or 1 and a
      ' numeric part no larger than twelve nines.
      valid = IsItemNumberValid(GetNumericField("ItemNumber", 3, 41))
    End If

    If valid Then
      valid = IsNumericFieldValid("ProcCodeCheck", 44, 3, MinProcCode, MaxProcCode)
    End If

    If valid Then
      valid = IsNumericFieldValid("MfrCode", 47, 8, MinMfrCode, MaxMfrCode)
    End If

    If valid Then
      valid = IsNumericFieldValid("PlantCode", 55, 5, MinPlantCode, MaxPlantCode)
    End If

    If valid Then
      valid = IsNumericFieldValid("StationId", 60, 5, MinStationId, MaxStationId)
    End If

    If valid Then
      ' A 14-bit read is at most 16383, so CUShort cannot overflow. Day and range checks happen
      ' inside DecodeShiftDate.
      valid = IsShiftDateValid(CUShort(GetNumericField("ShiftDate", 65, 14)))
    End If

    If valid Then
      valid = IsNumericFieldValid("Shift", 79, 2, MinShift, MaxShift)
    End If

    If valid Then
      valid = IsNumericFieldValid("SerialNumber", 81, 14, MinSerialNumber, MaxSerialNumber)
    End If

    Return valid
  End Function


  ''' <summary>
  ''' Tries to convert the encoded data representation of a tag to an CALVENEX96 tag object instance.
  ''' </summary>
  ''' <param name="Data">The uint16 array of encoded tag data.</param>
  ''' <returns>an CALVENEX96 tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertTagDataToCALVENEX96(ByVal [Data]() As UInt16) As CALVENEX96
    ' Word 0 is the Gen2PC and words 1 to 6 are the EPC: 6 × 16 = 96 bits = NumBits. Any other
    ' length returns Nothing.
    If [Data] Is Nothing Then Return Nothing
    If [Data].Length <> MelleLioTag.MaxEncodingLength Then Return Nothing
    Dim Gen2PC As UInt16 = [Data](0)
    Dim epc() As UInt16 = GetSubset([Data], 1, MelleLioTag.MaxEncodingLength - 1)
    Return CALVENEX96.TryConvertTagDataToCALVENEX96(Gen2PC, epc)
  End Function

  ''' <summary>
  ''' Tries to convert the encoded data representation of a tag to an CALVENEX96 tag object instance.
  ''' </summary>
  ''' <param name="Gen2PC">The AFI value of the tag.</param>
  ''' <param name="EPCData">The uint16 array with the EPC data values.</param>
  ''' <returns>an CALVENEX96 tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertTagDataToCALVENEX96(ByVal Gen2PC As UInt16, _
                                                  ByVal EPCData() As UInt16) As CALVENEX96

    If EPCData Is Nothing Then Return Nothing
    If EPCData.Length <> MelleLioTag.EncodingLength Then Return Nothing
    ' An AFI outside &H10 to &H12 would make the constructor throw ArgumentException.
    If PCToAFI(Gen2PC) < &H10 OrElse &H12 < PCToAFI(Gen2PC) Then Return Nothing
    Return New CALVENEX96(Gen2PC, EPCData)
  End Function

  ''' <summary>
  ''' Tries to convert the hex string of an encoded tag to an CALVENEX-96 tag object instance.
  ''' </summary>
  ''' <param name="HexString">The hex string to convert.</param>
  ''' <returns>an CALVENEX96 tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertTagHexToCALVENEX96(ByVal HexString As String) As CALVENEX96

    If String.IsNullOrEmpty(HexString) Then Return Nothing
    ' If the hex decodes to another tag type, TryCast yields Nothing.
    Return TryCast(MelleLioTag.FromTagHex(HexString), CALVENEX96)
  End Function

  ''' <summary>
  ''' Tries to convert a raw URI string to an CALVENEX-96 tag object instance.
  ''' </summary>
  ''' <param name="RawURI">The RAW URI string to convert.</param>
  ''' <returns>an CALVENEX96 tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertRawURItoCALVENEX96(ByVal RawURI As String) As CALVENEX96

    If String.IsNullOrEmpty(RawURI) Then Return Nothing
    ' If the URI decodes to another tag type, TryCast yields Nothing.
    Return TryCast(MelleLioTag.FromRawUri(RawURI), CALVENEX96)
  End Function

  ''' <summary>
  ''' Tries to convert the hex string representation of a tag to an EPC object instance.
  ''' </summary>
  ''' <param name="TagHex">The hex string representation of the tag data to convert.</param>
  ''' <returns>an EPCEncoding tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
    ' Any exception raised while parsing is turned into Nothing.
    Try
      Dim e As EPCEncoding = Nothing
      EPCEncoding.TryParseTagHex(TagHex, e)
      Return e
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Tries to convert the encoded data representation of a tag to an EPC object instance.
  ''' </summary>
  ''' <param name="Gen2PC">The AFI value of the tag.</param>
  ''' <param name="EPCData">The uint16 array with the EPC data values.</param>
  ''' <returns>an EPCEncoding tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, _
                                                        ByVal EPCData() As UInt16) As EPCEncoding
    Try
      Dim epc As EPCEncoding
      ' The PC and each EPC word are written as four hex digits with no separator. One PC word
      ' plus six EPC words gives 28 characters.
      Dim tagHex As String = Gen2PC.ToString("X4") & _
                             Utility.ArrayEx.AsString(EPCData, "X4", "")
      epc = Nothing
      EPCEncoding.TryParseTagHex(tagHex, epc)
      Return epc
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Tries to convert a raw URI string to an EPC object instance.
  ''' </summary>
  ''' <param name="RawURI">The RAW URI string value to convert.</param>
  ''' <returns>an EPCEncoding tag object instance on success; otherwise returns Nothing.</returns>
  Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
    Try
      Dim e As EPCEncoding = Nothing
      EPCEncoding.TryParse(RawURI, e)
      Return e
    Catch ex As Exception
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Parses a full URI string representing an CALVENEX-96 encoding and returns the 
  ''' CALVENEX96 object instance that represents the tag.
  ''' A short URI without the leading URN prefix is completed first.
  ''' </summary>
  ''' <param name="Uri">A full URI string with prefix of "urn:mellelio:tag:calvenex-96:" 
  ''' representing an CALVENEX-96 encoding.</param>
  ''' <returns>An CALVENEX96 object instance representing the encoded tag.</returns>
  Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEX96
    ' Add the leading URN prefix to a short URI
    If Uri.StartsWith(UriTagType & ":") Then
      ' A Nothing Uri throws here; TryParseTagEncodingURI turns that into False.
      Uri = "urn:mellelio:tag:" & Uri
    End If

    ' Perform uri regex match test
    If Regex.Match(Uri, UriRegexPatternTag).Success Then
      ' Valid Uri format
      Dim parts() As String = Uri.Split(New Char() {":"c})
      ' Splitting on ":" gives urn, mellelio, tag, calvenex-96 and the body. The regex guarantees
      ' the body has ten dot-separated fields, each within the range its Parse call needs.
      Dim fields() As String = parts(4).Split(New Char() {"."c})

      ' Extract filter value
      Dim filterValue As FilterValues = CType(Byte.Parse(fields(0)), FilterValues)

      ' Extract proc code
      Dim procCode As ProcessCodes = CType(Byte.Parse(fields(1)), ProcessCodes)

      ' Extract item number
      Dim itemNumber As String = fields(2)

      ' Extract proc code check
      Dim procCodeCheck As ProcessCodes = CType(Byte.Parse(fields(3)), ProcessCodes)

      ' Extract manufacturer code
      Dim mfrCode As Byte = Byte.Parse(fields(4))

      ' Extract plant code
      Dim plantCode As Byte = Byte.Parse(fields(5))

      ' Extract station ID
      Dim stationId As Byte = Byte.Parse(fields(6))

      ' Extract date
      Dim shiftDate As String = fields(7)

      ' Extract shift
      Dim shift As Byte = Byte.Parse(fields(8))

      ' Extract serial number
      Dim serialNumber As UInt16 = UInt16.Parse(fields(9))

      ' Create a tag object instance
      Try
        ' The date is passed as a string so the string constructor checks it against the
        ' calendar.
        Return New CALVENEX96(filterValue, _
                         procCode, _
                         itemNumber, _
                         procCodeCheck, _
                         mfrCode, plantCode, stationId, _
                         shiftDate, shift, serialNumber)
      Catch ex As Exception
        Throw ex
      End Try
    Else
      ' A Uri that does not match the full pattern, after any prefix completion, is rejected
      ' here.
      Throw New ArgumentException(String.Format("Not a {0} tag URI: {1}", EncodingScheme, Uri), "Uri")
    End If
  End Function

  ''' <summary>
  ''' Tries to parse the given URI string into an CALVENEX96 tag object instance.
  ''' </summary>
  ''' <param name="Str">The URI string to parse.</param>
  ''' <param name="Tag">The parsed tag on success; otherwise Nothing.</param>
  ''' <returns>True if the URI string was parsed; otherwise returns False.</returns>
  Public Shared Function TryParseTagEncodingURI(ByVal Str As String, _
                                                ByRef Tag As CALVENEX96) As Boolean
    Try
      ' Any failure, whether in matching, parsing or construction, gives False and leaves Tag as
      ' Nothing.
      Tag = CALVENEX96.ParseTagEncodingURI(Str)
      Return True
    Catch ex As Exception
      Tag = Nothing
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Converts the filter value to an AFI value.
  ''' </summary>
  ''' <param name="FilterValue">The filter value to convert to AFI.</param>
  ''' <returns>The AFI code value that represents the given Filter Value.</returns>
  Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
    ' For example, Pallet (2) gives &H12 and 7 gives &H17.
    Return CByte(&H10) Or CByte(FilterValue)
  End Function

  ''' <summary>
  ''' Converts the AFI into a Filter Value.
  ''' </summary>
  ''' <param name="AFI">The AFI to convert into a Filter Value.</param>
  ''' <returns>The Filter Value represented by the AFI.</returns>
  Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
    ' Only the low three bits are kept, so &H12 gives 2 and the &H10 bit is dropped.
    Return CType(CByte(AFI And &H7), FilterValues)
  End Function

  ''' <summary>
  ''' Converts the filter value to a Gen2PC.
  ''' </summary>
  ''' <param name="FilterValue">The filter value to convert into a Gen2PC.</param>
  ''' <returns>The Gen2PC representation of the Filter Value.</returns>
  Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UInt16
    Dim afi As Integer = &H10
    Return ComposeGen2PC(afi, True, CByte(FilterValue))
  End Function

  ''' <summary>
  ''' Converts a Gen2PC into a Filter Value.
  ''' </summary>
  ''' <param name="Gen2PC">The Gen2PC to convert into a Filter Value.</param>
  ''' <returns>The Filter Value represented by the Gen2PC.</returns>
  Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As FilterValues
    Return AFIToFilterValue(PCToAFI(Gen2PC))
  End Function

  ''' <summary>
  ''' Tests if the supplied Gen2PC is valid.
  ''' </summary>
  ''' <param name="Gen2PC">The Gen2PC to test.</param>
  ''' <returns>True if the value is valid; otherwise returns False.</returns>
  Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
    Dim afi As Byte
    Dim pcAfi As Integer = PCToAFI(Gen2PC)
    ' Only the AFIs &H10 to &H12 (SingleItem, Grouping, Pallet) pass this check, the same ones
    ' the raw-data constructor accepts.
    If pcAfi < &H10 OrElse &H12 < pcAfi Then Return False

    ' User/Memory - Bit-9: Reserved value is 0 for this specific encode version.
    If Not IsValidGen2PC_UserMemoryBit(Gen2PC) Then Return False
    afi = PCToAFI(Gen2PC)
    Try
      AFIToFilterValue(afi)
    Catch ex As Exception
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' Tests if the supplied item number is valid.
  ''' </summary>
  ''' <param name="ItemNumber">The item number to test.</param>
  ''' <returns>True if the item number is valid; otherwise returns False.</returns>
  Public Shared Function IsValidItemNumber(ByVal ItemNumber As String) As Boolean
    ' The item number is valid only if it encodes without an exception. A Nothing argument also
    ' yields False.
    Try
      EncodeItemNumber(ItemNumber)
    Catch ex As Exception
      Return False
    End Try
    Return True

  End Function

  ''' <summary>
  ''' Tests if the supplied Station ID is valid.
  ''' </summary>
  ''' <param name="StationId">The Station ID to test.</param>
  ''' <returns>True if the station id is valid; otherwise false.</returns>
  Public Shared Function IsValidStationId(ByVal StationId As Byte) As Boolean
    ' Same bounds as MinStationId and MaxStationId.
    If (StationId < MinStationId Or MaxStationId < StationId) Then
      Return False
    End If
    Return True
  End Function

#End Region

#Region "Overrides"

  Protected Overrides ReadOnly Property _EncodingScheme() As String
    Get
      Return EncodingScheme
    End Get
  End Property

  Protected Overrides ReadOnly Property _UriTagType() As String
    Get
      Return UriTagType
    End Get
  End Property

#End Region

#Region "Helper Functions"

  Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
    If (FilterValue < MinFilterValue Or MaxFilterValue < FilterValue) Then
      Throw New EPCFieldInvalidException(EncodingScheme, "Filter Value", FilterValue, MinFilterValue, MaxFilterValue)
    End If
  End Sub

  ''' <summary>
  ''' Layout: the alpha code value sits at bit 40 and the numeric part in the low 40 bits.
  ''' X1234567 is (1 &lt;&lt; 40) Or 1234567 = 1099512862343.
  ''' </summary>
  Protected Shared Function IsItemNumberValid(ByVal EncodedItemNumber As UInt64) As Boolean
    Dim isValid As Boolean = True

    ' Test the item alpha code value
    Dim itemAlphaCodeValue As Byte = (EncodedItemNumber >> 40) And &HF
    Dim itemAlphaCode As Char
    Select Case itemAlphaCodeValue
      Case &H0 : itemAlphaCode = "W"c
      Case &H1 : itemAlphaCode = "X"c
      Case Else
        ' Invalid value
        isValid = False
    End Select

    ' Test item numeric value range.
    Dim itemNumericValue As UInt64 = EncodedItemNumber And &HFFFFFFFFFF
    ' The 40 low bits can hold up to 1099511627775, so anything above twelve nines is rejected.
    If (itemNumericValue < MinItemNumericValue Or MaxItemNumericValue < itemNumericValue) Then
      isValid = False
    End If

    ' Return the result of the previous tests
    Return isValid
  End Function

  ''' <summary>
  ''' The total length, including the W or X prefix, must be 7 to 13 characters. W maps to 0 and X
  ''' to 1, placed at bit 40.
  ''' </summary>
  Protected Shared Function EncodeItemNumber(ByVal ItemNumber As String) As UInt64
    If ItemNumber.Length < MinItemRefLength Then
      Throw New EPCFieldInvalidException(EncodingScheme, "ItemNumber", ItemNumber, "Item Number value is too small.")

    ElseIf ItemNumber.Length > MaxItemRefLength Then
      Throw New EPCFieldInvalidException(EncodingScheme, "ItemNumber", ItemNumber, "Item Number value is too large.")
    End If

    ' Extract the item alpha-code character
    Dim itemAlphaCode As Char = ItemNumber.ElementAt(0)

    ' Convert the item alpha-code character to numeric equivalent
    Dim itemAlphaCodeValue As Byte = &H0
    ' The prefix is case-sensitive; a lowercase w or x is rejected.
    Select Case itemAlphaCode
      Case "W"c : itemAlphaCodeValue = &H0
      Case "X"c : itemAlphaCodeValue = &H1
      Case Else : Throw New EPCFieldInvalidException(EncodingScheme, "ItemNumber", ItemNumber, "Item Number does not begin with a valid item alpha-code prefix.")
    End Select

    Dim enc As ULong = 0
    Dim valid As Boolean

    ' Extract the numeric component of the item number
    Dim idNumber As String = ItemNumber.Substring(1)
    valid = False
    If idNumber.Length > 12 Then
      If idNumber.ElementAt(0) = "0"c Then
        idNumber = idNumber.Substring(1)
      End If
    End If

    ' Text after the prefix that is not an unsigned integer is rejected here.
    valid = ULong.TryParse(idNumber, enc)
    If Not valid Then
      Throw New EPCFieldInvalidException(EncodingScheme, "ItemNumber", ItemNumber, "Item Number cannot be converted into a numeric value.")
    End If

    ' Test the numeric value range.
    If enc < MinItemNumericValue Or MaxItemNumericValue < enc Then
      Throw New EPCFieldInvalidException(EncodingScheme, "ItemNumber", ItemNumber, MinItemNumericValue, MaxItemNumericValue)
    End If

    ' COMPOSE THE ENCODING
    Return (CType(itemAlphaCodeValue, ULong) << 40) Or enc
  End Function

  Protected Shared Function DecodeItemNumber(ByVal EncodedItemNumber As UInt64) As String
    Dim alphaCode As Char
    Dim alphaCodeValue As Byte = (EncodedItemNumber >> 40) And &HF
    Select Case alphaCodeValue
      Case &H0 : alphaCode = "W"c
      Case &H1 : alphaCode = "X"c
      Case Else
        Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", EncodedItemNumber, "Item Number does not contain a valid item alpha-code value.")
    End Select

    Dim result As String
    Dim enc As UInt64 = EncodedItemNumber And &HFFFFFFFFFF
    If enc < MinItemNumericValue Or MaxItemNumericValue < enc Then
      Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", EncodedItemNumber, "Item Number numeric value is out of range.")
    End If

    ' Values below 1,000,000 are padded to seven digits, so 42 decodes as W0000042.
    If enc < 1000000 Then
      result = alphaCode & enc.ToString("0000000")

    Else
      ' No padding is applied at this size, so leading zeros of the original text are not
      ' restored: W0001234567 decodes as W1234567.
      result = enc.ToString()
      result = alphaCode & result
    End If

    Return result
  End Function

  ''' <summary>
  ''' Tests if the encoded shift date is valid.
  ''' </summary>
  ''' <param name="EncodedShiftDate">The encoded shift date to test.</param>
  ''' <returns>True if the encoded shift date is valid; otherwise returns false.</returns>
  Protected Shared Function IsShiftDateValid(ByVal EncodedShiftDate As UInt16) As Boolean
    ' True only when DecodeShiftDate completes without throwing.
    Dim shiftDateIsValid As Boolean = True
    Try
      DecodeShiftDate(EncodedShiftDate)
      shiftDateIsValid = True
    Catch ex As Exception
      shiftDateIsValid = False
    End Try
    Return shiftDateIsValid
  End Function

  Protected Shared Function EncodeShiftDate(ByVal ShiftDate As DateTime) As UInt16
    ' Both bounds are inclusive and compared with the time of day included.
    If (ShiftDate < MinShiftDate Or MaxShiftDate < ShiftDate) Then
      Throw New EPCFieldInvalidException(EncodingScheme, "ShiftDate", ShiftDate, MinShiftDate, MaxShiftDate)
    End If

    Dim DDD As Integer
    Dim YY As Integer = ShiftDate.Year
    DDD = ShiftDate.DayOfYear
    ' The year minus 2000 goes above bit 9 and the day of year (1 to 366) in the low 9 bits.
    ' Example: 2010-02-01 gives (10 << 9) Or 32 = 5152.
    Return CUShort(((YY - 2000) << 9) Or (DDD))
  End Function

  Protected Shared Function DecodeShiftDate(ByVal EncodedShiftDate As UInt16) As DateTime
    ' Reverses EncodeShiftDate: 5152 >> 9 = 10, giving year 2010, and 5152 And &H1FF = 32,
    ' giving 1 February.
    Dim srtYY As Integer = EncodedShiftDate >> 9
    Dim YY As Integer = 2000 + srtYY
    Dim DDD As Integer = EncodedShiftDate And &H1FF
    ' A day value of 0 is refused too; AddDays(-1) would land on 31 December of the previous year.
    If DDD < 1 OrElse DDD > CInt(IIf(DateTime.IsLeapYear(YY), 366, 365)) Then Throw New EPCFieldInvalidException(EncodingScheme, "Shift Date", EncodedShiftDate, "Shift Date day of year value is out of range.")
    Dim d As New DateTime(YY, 1, 1)
    Dim s As DateTime = d.AddDays(DDD - 1)

    ' Rejects years outside 2008 to 2031; a 16-bit value can otherwise give years up to 2127.
    If s < MinShiftDate OrElse s > MaxShiftDate Then Throw New EPCFieldInvalidException(EncodingScheme, "ShiftDate", EncodedShiftDate, MinShiftDate, MaxShiftDate)

    Return s
  End Function

#End Region

End Class
