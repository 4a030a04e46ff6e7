Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS

Public Class CALVENEX96Factory
    Inherits RenleTro.RFID.EPCglobal.TDS.NonEPCTagSubFactory

#Region "Singleton Factory"

    ''' <summary>
    ''' The constructor is protected, so outside code cannot create instances and must use the
    ''' shared object exposed by Instance.
    ''' </summary>
    Protected Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' This single object is created when the type initialises, and both Instance and Register hand
    ''' out this same object.
    ''' </summary>
    Protected Shared mInstance As New CALVENEX96Factory()

    Public Shared ReadOnly Property Instance() As CALVENEX96Factory
        Get
            Return mInstance
        End Get

    End Property 'Instance

    Public Shared Sub Register()
        ' Registers the shared instance with NonEPCTagFactory, not a new object, so the factory
        ' that is registered is always the one that Instance returns.
        RenleTro.RFID.EPCglobal.TDS.NonEPCTagFactory.RegisterTagFactory(mInstance)

    End Sub

#End Region

    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        ' The five listed response AFIs map to RFID4TS.Private, and every other byte maps to
        ' Public.
        Select Case AFI
            Case TDS.AFI.ResponseAFI.HandheldScanner_1Bit, TDS.AFI.ResponseAFI.Rail_2Bit, TDS.AFI.ResponseAFI.HandheldScanner_2Bits, TDS.AFI.ResponseAFI.HandheldScanner_3Bits, TDS.AFI.ResponseAFI.Rail_1Bit
                Return TDS.RFID4TS.[Private]
            Case Else
                Return TDS.RFID4TS.[Public]
        End Select ' Select Case AFI

    End Function 'IsValidAFI

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        ' Matches the start of the URI, and ignores case.
        Return Uri.StartsWith(CALVENEX96.UriRegexPatternPrefix, System.StringComparison.OrdinalIgnoreCase)
    End Function 'IsValidTagEncoding

    Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As TDS.NonEPCTag
        Return Create(CALVENEX96.NumBits, Gen2PC, EPCData)
    End Function 'Create

    Public Overrides Function Create(ByVal NumBits As Int32, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As TDS.NonEPCTag
        ' Rejects unsuitable protocol control words before any tag is built, and returns Nothing
        ' for them, the same as for a tag that fails IsValid.
        If Not Gen2Tag.Gen2PCValidForType(Gen2PC) Then Return Nothing
        Dim ret As CALVENEX96 = New CALVENEX96(Gen2PC, EPCData)
        If Not ret.IsValid() Then ret = Nothing
        Return ret
    End Function 'Create


    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As TDS.NonEPCTag
        Return CALVENEX96.ParseTagEncodingUri(Uri)
    End Function 'ParseTagEncodingUri

End Class ' CALVENEX96Factory
