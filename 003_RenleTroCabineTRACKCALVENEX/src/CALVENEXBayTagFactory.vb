' Singleton sub-factory that, once registered with NonEPCTag, recognises door-bay tags by AFI or
' URI preamble and builds or parses CALVENEXBayTag objects, returning Nothing for data that is not
' a valid tag of this kind.
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS


Public Class CALVENEXBayTagFactory
    Inherits RFID.EPCglobal.TDS.NonEPCTagSubFactory

    ''' <summary>
    ''' Created once at type initialisation; the protected constructor keeps callers on this
    ''' instance.
    ''' </summary>
    Protected Shared mInstance As CALVENEXBayTagFactory = New CALVENEXBayTagFactory
    Protected Sub New()

    End Sub
    Public Shared ReadOnly Property Instance() As CALVENEXBayTagFactory
        Get
            Return mInstance
        End Get
    End Property

    ''' <summary>
    ''' NonEPCTag can only dispatch to this factory after this call.
    ''' </summary>
    Public Shared Sub Register()
        NonEPCTag.RegisterSubFactory(mInstance)
    End Sub

    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        ' Only the AWCDOORBAY code is accepted; every other AFI gives False.
        Select Case AFI
            Case TDS.DSFID.AWCDOORBAY
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Return Uri.StartsWith(TDS.Constants.UriPreamble_CALVENEX_DoorBay)
    End Function

    Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' Delegates to the three-argument overload, which never reads NumBits.
        Return Create(TDS.DSFID.AWCDOORBAY, Gen2PC, EPCData)
    End Function

    Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' A PC word not marking a non-EPC tag is rejected before any tag object is built.
        If Not NonEPCTag.IsNonEPCTag(Gen2PC) Then Return Nothing

        Dim ret As CALVENEXBayTag = New CALVENEXBayTag(Gen2PC, EPCData)
        ' Data failing CALVENEXBayTag validation yields Nothing rather than an invalid tag.
        If Not ret.IsValid Then ret = Nothing
        Return ret
    End Function

    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
        Return CALVENEXBayTag.ParseTagEncodingURI(Uri)
    End Function
End Class
