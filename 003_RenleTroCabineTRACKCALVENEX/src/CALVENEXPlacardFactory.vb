Imports RenleTro.RFID.EPCglobal

''' <summary>This class creates CALVENEX smart label tags as specified by the RFID Cabinet team.</summary>
''' <remarks>See cabinet project attachment CabinetsWorkingGroup_TIDEPCEncodingRules_ver1.xlsx for more information.</remarks>
Public Class CALVENEXPlacardFactory
    Inherits TDS.NonEPCTagSubFactory

    ''' <summary>
    ''' The single shared instance is created when the type initialises; since the constructor
    ''' is protected, Instance and Register always hand out this same object.
    ''' </summary>
    Protected Shared mInstance As CALVENEXPlacardFactory = New CALVENEXPlacardFactory

#Region "Properties"

    Public Shared ReadOnly Property Instance() As CALVENEXPlacardFactory
        Get
            Return mInstance
        End Get
    End Property

#End Region ' Properties

#Region "Constructors"

    Protected Sub New()
        'Nothing to do
    End Sub

#End Region ' Constructors

#Region "Shared Methods"

    Public Shared Sub Register()
        ' Hands the shared instance to NonEPCTagFactory.Instance through AddSubFactory, so
        ' every call passes the same object.
        RenleTro.RFID.EPCglobal.TDS.NonEPCTagFactory.Instance.AddSubFactory(mInstance)
    End Sub

#End Region

#Region "Instance Methods"

    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean

        ' The placard AFI is taken; the high-memory AFI only when dual tag access is enabled.
        Select Case AFI
            Case RFID.EPCglobal.TDS.NonEPCTag.AFINonEPCTagHighMemory
                Return mEnableDualTagAccessFIDRanges
            Case Else
                Return (AFI = CALVENEXPlacard.DefaultGen2AFIValue)
        End Select

    End Function

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        ' A plain prefix test on the URI; a null Uri throws NullReferenceException rather than
        ' returning False.
        Return Uri.StartsWith(CALVENEXPlacard.UriCALVENEXSmartLabelPrefix)
    End Function

    Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As TDS.NonEPCTag
        Return Create(CALVENEXPlacard.NumBits, Gen2PC, EPCData)
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing in two cases: the PC word shows no data-length field
    ''' in the EPC data, or the built placard fails the CALVENEX check digit.
    ''' </summary>
    Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As TDS.NonEPCTag

        If Not RFID.EPCglobal.TDS.NonEPCTag.HasDataLengthFieldInEPCData(Gen2PC) Then
            Return Nothing
        End If

        ' The check digit is tested on a constructed placard, so the tag is built first and
        ' dropped if it fails.
        Dim Placard As New CALVENEXPlacard(Gen2PC, EPCData)

        If Not CALVENEXTool.IsValidCALVENEXCheckDigit(Placard) Then
            Placard = Nothing
        End If

        Return Placard

    End Function

    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As TDS.NonEPCTag
        Return CALVENEXPlacard.ParseTagEncodingUri(Uri)
    End Function

#End Region ' Instance Methods

End Class
