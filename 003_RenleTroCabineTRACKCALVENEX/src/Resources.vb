''' <summary>The texts of My.Resources that the placard formats, by name.</summary>
Friend NotInheritable Class Resources

    ''' <summary>
    ''' When My.Resources.Culture is Nothing, the lookup uses the current UI culture; a name with no
    ''' resource gives Nothing.
    ''' </summary>
    Friend Shared Function GetExString(ByVal Name As String) As String
        Return My.Resources.ResourceManager.GetString(Name, My.Resources.Culture)
    End Function

    ''' <summary>
    ''' These shared initializers run once, on the first use of the class, so the texts keep the
    ''' culture in force then; a later change to My.Resources.Culture does not reach them.
    ''' </summary>
    Friend Shared ReadOnly Property Ex_Value_SupportsLengthInGen2PCOnly As String = GetExString("Ex_Value_SupportsLengthInGen2PCOnly")
    Friend Shared ReadOnly Property Ex_Format_TEConstruction As String = GetExString("Ex_Format_TEConstruction")
    Friend Shared ReadOnly Property URI_URNFormat As String = GetExString("URI_URNFormat")
    Friend Shared ReadOnly Property Ex_ValueCannotBeLongerThanLetter As String = GetExString("Ex_ValueCannotBeLongerThanLetter")
    Friend Shared ReadOnly Property Ex_NumericString_Must_Be_12 As String = GetExString("Ex_NumericString_Must_Be_12")
    Friend Shared ReadOnly Property Ex_ValueCannotBeShorterThanLetter As String = GetExString("Ex_ValueCannotBeShorterThanLetter")
    Friend Shared ReadOnly Property Ex_PartValue_NotValidFormat As String = GetExString("Ex_PartValue_NotValidFormat")

End Class
