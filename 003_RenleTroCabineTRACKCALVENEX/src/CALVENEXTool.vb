''' <summary>Checks the placard factory applies to a decoded placard.</summary>
Public NotInheritable Class CALVENEXTool

    ''' <summary>True when the placard's header, subheader and colour code are valid; False (not an exception) for corrupt data.</summary>
    Public Shared Function IsValidCALVENEXCheckDigit(ByVal Placard As CALVENEXPlacard) As Boolean
        Try
            Return Placard.IsValid()
        Catch ex As RenleTro.RFID.EPCglobal.TDS.EncodingException
            Return False
        End Try
    End Function

End Class
