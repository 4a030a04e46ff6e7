#Region " Imports "

Imports RenleTro.RFID.EPCglobal.TDS

#End Region

''' <summary>
''' Register hands the single shared instance to NonEPCTagFactory.RegisterSubFactory, and the
''' instance then answers AFI and encoding-URI checks, builds tags from the Gen2 PC word and EPC
''' memory, and parses URIs. Building returns Nothing on a bad PC checksum or when the new
''' CALVENEXEmployee reports itself invalid. URI parsing is delegated to CALVENEXEmployee.
''' </summary>
Public Class CALVENEXEmployeeFactory
    Inherits NonEPCTagSubFactory


#Region " Singleton-esque pattern "
    ''' <summary>
    ''' Created once when the type initializes; Register and Instance both use it.
    ''' </summary>
    Protected Shared mInstance As New CALVENEXEmployeeFactory()

    ''' <summary>
    ''' Protected so outside callers use Instance instead of making new factories.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As CALVENEXEmployeeFactory
        Get
            Return mInstance
        End Get
    End Property
#End Region

#Region " Registration Method "
    Public Shared Sub Register()
        NonEPCTagFactory.RegisterSubFactory(mInstance)
    End Sub
#End Region

#Region " Inherited methods "
    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Select Case AFI
            Case MelleLio.MelleLioTag.HEADER_CALVENEX_EMP_ID
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        ' Case-sensitive prefix test; a Nothing Uri throws NullReferenceException.
        Return Uri.StartsWith(CALVENEXEmployee.UriRegexPatternPrefix)
    End Function

    Public Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
        ' Forwards to the three-argument overload with a fixed first argument.
        Return Create(2000 + 8, Gen2PC, EPCData)
    End Function

    Public Overrides Function Create(ByVal NumBits As Integer, _
                                     ByVal Gen2PC As UInt16, _
                                     ByVal EPCData() As UInt16) As NonEPCTag
        ' The checksum is checked first, so a corrupt header never reaches the CALVENEXEmployee
        ' constructor.
        If Not BitOperations.IsValidGen2PCChecksum(Gen2PC) Then
            Return Nothing
        End If

        Dim tag As CALVENEXEmployee = New CALVENEXEmployee(Gen2PC, EPCData)
        If Not tag.IsValid Then
            tag = Nothing
        End If

        Return tag
    End Function

    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
        Return CALVENEXEmployee.ParseTagEncodingUri(Uri)
    End Function
#End Region

End Class
