Partial Public Class CALVENEXPlacard

    ''' <summary>The AFI of a placard's PC word (DefaultPC &amp;H3107).</summary>
    Public Const DefaultGen2AFIValue As Byte = &H7

    Public Const UriCALVENEXSmartLabelPrefix As String = UriRegexPatternPrefix

    ''' <summary>The whole color code reference: 1 to 4 upper-case letters or digits, anchored at both ends.</summary>
    Protected Const UriRegexPatternColorCode As String = "^" & RegexPatternColorCode & "$"

    ''' <summary>Bit positions in the EPC words: header bits 0-13, subheader 14-15, colour code 16-47 (two words).</summary>
    Protected Enum WorkingBits
        Header = 0
        SubHeader = 14
        Start = 16
        ColorCode = 16
        ColorCodeWordsNeeded = 2
        ColorCodeEndBitIndex = 47
    End Enum

    Public Enum TagPart
        ColorCode
    End Enum

    Public ReadOnly Property SuperHeader() As Byte
        Get
            Return Me.SubHeader
        End Get
    End Property

    Public ReadOnly Property ColorCodeRef() As String
        Get
            Return Me.ColorCode
        End Get
    End Property

End Class
