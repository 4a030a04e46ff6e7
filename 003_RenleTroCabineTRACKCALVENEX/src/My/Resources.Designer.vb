Namespace My.Resources

    ''' <summary>The texts in Resources.resx (written by hand: the build does not generate this file).</summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("RenleTro.CabineTRACK.CALVENEX.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ErrorMsg1_TagWithPCinvalid() As String
            Get
                Return ResourceManager.GetString("ErrorMsg1_TagWithPCinvalid", Culture)
            End Get
        End Property

        Friend ReadOnly Property ExceptionMsg_EmployeeBadgeIdValueNull() As String
            Get
                Return ResourceManager.GetString("ExceptionMsg_EmployeeBadgeIdValueNull", Culture)
            End Get
        End Property

        Friend ReadOnly Property ExceptionMsg_EmployeeBadgeIdValueZeroLength() As String
            Get
                Return ResourceManager.GetString("ExceptionMsg_EmployeeBadgeIdValueZeroLength", Culture)
            End Get
        End Property

        Friend ReadOnly Property ExceptionMsg_EmployeeBadgeIdValueTooLong() As String
            Get
                Return ResourceManager.GetString("ExceptionMsg_EmployeeBadgeIdValueTooLong", Culture)
            End Get
        End Property

        Friend ReadOnly Property ExceptionMsg_EmployeeBadgeIdValueUnsupported() As String
            Get
                Return ResourceManager.GetString("ExceptionMsg_EmployeeBadgeIdValueUnsupported", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMsg3_interpretationLESSTHANmin() As String
            Get
                Return ResourceManager.GetString("ErrorMsg3_interpretationLESSTHANmin", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMsg3_interpretationGREATERTHANmax() As String
            Get
                Return ResourceManager.GetString("ErrorMsg3_interpretationGREATERTHANmax", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMsg6_DefnFieldValueInvalid() As String
            Get
                Return ResourceManager.GetString("ErrorMsg6_DefnFieldValueInvalid", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMsg7_PrimaryFieldValueCannotBeStored() As String
            Get
                Return ResourceManager.GetString("ErrorMsg7_PrimaryFieldValueCannotBeStored", Culture)
            End Get
        End Property

        Friend ReadOnly Property ErrorMsg7_BadgeId_OutOfRange() As String
            Get
                Return ResourceManager.GetString("ErrorMsg7_BadgeId_OutOfRange", Culture)
            End Get
        End Property

    End Module

End Namespace
