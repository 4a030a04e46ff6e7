' Fixed English message texts for the service's start-up logging. The ones holding {0} are
' composite format strings that take exactly one argument.
Namespace My

    ''' <summary>
    ''' The service's message texts.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property RFIDSvc_StartFailed As String
            Get
                ' The caller must supply the one {0} argument, because String.Format throws
                ' FormatException when the argument list is empty.
                Return "The CabineTRACK RFID Service failed to start: {0}"
            End Get
        End Property

        Friend ReadOnly Property Svc_StartingServer As String
            Get
                Return "Starting the CabineTRACK RFID server."
            End Get
        End Property

        Friend ReadOnly Property Svc_ServerStarted As String
            Get
                Return "The CabineTRACK RFID server has started."
            End Get
        End Property

        Friend ReadOnly Property Svc_ErrorStartingServer As String
            Get
                ' Same one-argument format as RFIDSvc_StartFailed, for failures while the server
                ' itself starts.
                Return "Error starting the CabineTRACK RFID server: {0}"
            End Get
        End Property

    End Module

End Namespace
