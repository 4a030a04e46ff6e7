' STAND-IN for the Impinj Speedway Revolution reader device and its LLRP library (not the real library):
' the LLRP messages, parameters and enums that ReaderRevolution uses, as plain objects. No network, no
' binary encoding; LLRPComm.vb simulates the reader in-process from a plain reader file.

Namespace RenleTro.RFID.EPCglobal.LLRP

    Public Enum StatusCode As UShort
        M_Success = 0
        M_FieldError = 101
        M_UnsupportedMessage = 109
        M_UnsupportedParameter = 111
        A_Invalid = 300
        R_DeviceError = 401
    End Enum

    ''' <summary>Parameter types, as GetParameterType returns them (0 = a type not listed here).</summary>
    Public Enum ParameterType As UShort
        ''' <summary>
        ''' These numbers are this stub's own sequence starting at 1, not the parameter type numbers
        ''' the LLRP standard assigns, so GetParameterType results here do not match the real
        ''' library.
        ''' </summary>
        AntennaProperties = 1
        Identification
        GeneralDeviceCapabilities
        ReceiveSensitivityTableEntry
        RegulatoryCapabilities
        UHFBandCapabilities
        TransmitPowerLevelTableEntry
        GPIEvent
        ReaderExceptionEvent
        ReportBufferLevelWarningEvent
        ReportBufferOverflowErrorEvent
        ROSpecEvent
        AntennaEvent
        HoppingEvent
        Def_LLRPCapabilities
        Def_TransmitPowerLevelTableEntry
        Def_VendorExtension
        Def_AirProtocolUHFRFModeTableEntry
        Def_C1G2UHFRFModeTableEntry
        Def_FrequencyHopTable
        Def_FrequencyInformation
    End Enum

    Public Enum GetReaderConfigRequestedData
        Identification
        AntennaProperties
    End Enum

    Public Enum GetReaderCapabilitiesRequestedData
        All
    End Enum

    Public Enum IdentificationType
        MACAddress
        EPCGlobal96
    End Enum

    Public Enum AntennaEventType
        Antenna_Disconnected
    End Enum

    Public Enum ROSpecEventType
        Start_Of_ROSpec
        End_Of_ROSpec
    End Enum

    Public Enum NotificationEventType
        AntennaEvent
        GPIEvent
        GPOEvent
        HopEvent
        ReaderExceptionEvent
        ReportBufferFillWarning
        ROSpecEvent
        AISpecEvent
    End Enum

    Public Enum ROSpecState
        Disabled
        Inactive
        Active
    End Enum

    Public Enum ROSpecStartTriggerType
        ''' <summary>
        ''' Immediate is 0 here; in LLRP the value 0 is the Null trigger and Immediate is 1.
        ''' </summary>
        Immediate
    End Enum

    Public Enum ROSpecStopTriggerType
        Null
        Duration
    End Enum

    Public Enum AISpecStopTriggerType
        ''' <summary>
        ''' Duration is 0 here; in LLRP 0 is Null and Duration is 1.
        ''' </summary>
        Duration
    End Enum

    Public Enum AirProtocols
        EPCGlobalClass1Gen2
    End Enum

    Public Enum ROReportTriggerType
        ''' <summary>
        ''' This is 0 here; in LLRP it is 2, after None and Upon_N_Tags_Or_End_Of_AISpec.
        ''' </summary>
        Upon_N_Tags_Or_End_Of_ROSpec
    End Enum

    Public Class Parameter
        Public ReadOnly Property SubParameters As New List(Of Parameter)

        ''' <summary>The parameters nested in this one.</summary>
        Friend Overridable ReadOnly Property Children As IEnumerable(Of Parameter)
            Get
                Return SubParameters
            End Get
        End Property
    End Class

    Public Class Message
        Public ReadOnly Property SubParameters As New List(Of Parameter)
    End Class

    Public Class LLRPStatus
        Public Property StatusCode As StatusCode
        Public Property ErrorDescription As String

        Public Sub New(ByVal code As StatusCode, ByVal description As String)
            StatusCode = code
            ErrorDescription = description
        End Sub
    End Class

    Public Class ERROR_MESSAGE
        Inherits Message
        Public Property LLRPStatus As LLRPStatus
    End Class

    Public Class SET_READER_CONFIG
        Inherits Message
        Public Property MessageID As UInt32
        Public Property ResetToFactoryDefault As Boolean

        Public Shared Function NewSET_READER_CONFIG(ByVal messageId As UInt32, ByVal resetToFactoryDefault As Boolean) As SET_READER_CONFIG
            Return New SET_READER_CONFIG With {.MessageID = messageId, .ResetToFactoryDefault = resetToFactoryDefault}
        End Function
    End Class

    Public Class SET_READER_CONFIG_RESPONSE
        Inherits Message
        Public Property LLRPStatus As LLRPStatus
    End Class

    Public Class RO_ACCESS_REPORT
        Inherits Message
        Public Property TagReportData As List(Of TagReportData)
    End Class

    ''' <summary>One tag read. A field the ROSpec's TagReportContentSelector leaves off is Nothing.</summary>
    Public Class TagReportData
        Inherits Parameter
        ''' <summary>The EPC words (the PC word not included).</summary>
        Public Property EPC As UInt16()
        ''' <summary>The Gen2 PC word (C1G2EPCMemorySelector's enablePCBits).</summary>
        Public Property PC As UInt16?
        Public Property AntennaID As UInt16?
        ''' <summary>dBm.</summary>
        Public Property PeakRSSI As SByte?
        ''' <summary>Microseconds since 1970-01-01 UTC.</summary>
        Public Property FirstSeenTimestampUTC As UInt64?
        Public Property LastSeenTimestampUTC As UInt64?
        Public Property TagSeenCount As UInt16?
    End Class

    Public Class Identification
        Inherits Parameter
        Public Property IDType As IdentificationType
        Public Property ReaderID As New List(Of Byte)
    End Class

    Public Class AntennaProperties
        Inherits Parameter
        Public Property AntennaID As UInt16
        Public Property AntennaConnected As Boolean
    End Class

    Public Class GeneralDeviceCapabilities
        Inherits Parameter
        Public Property DeviceManufacturerName As UInt32
        Public Property ModelName As UInt32
        Public Property ReaderFirmwareVersion As String
        Public Property MaxNumberOfAntennaSupported As UInt16
    End Class

    Public Class ReceiveSensitivityTableEntry
        Inherits Parameter
        Public Property Index As UInt16
        ''' <summary>dBm + 80.</summary>
        Public Property ReceiveSensitivityValue As UInt16
    End Class

    ''' <summary>
    ''' No fields here; in LLRP this parameter carries the country code and communications standard
    ''' along with the UHF band capabilities.
    ''' </summary>
    Public Class RegulatoryCapabilities
        Inherits Parameter
    End Class

    Public Class UHFBandCapabilities
        Inherits Parameter
    End Class

    Public Class TransmitPowerLevelTableEntry
        Inherits Parameter
        Public Property Index As UInt16
        ''' <summary>dBm × 100.</summary>
        Public Property TransmitPowerValue As UInt16
    End Class

    ''' <summary>
    ''' No fields here; in LLRP it carries a timestamp along with the event parameters.
    ''' </summary>
    Public Class ReaderEventNotificationData
        Inherits Parameter
    End Class

    Public Class ROSpecEvent
        Inherits Parameter
        Public Property EventType As ROSpecEventType
        Public Property ROSpecID As UInt32
    End Class

    Public Class AntennaEvent
        Inherits Parameter
        Public Property EventType As AntennaEventType
        Public Property AntennaID As UInt16
    End Class

    Public Class ROSpec
        Inherits Parameter
        Public Property ROSpecID As UInt32
        Public Property Priority As Byte
        Public Property CurrentState As ROSpecState

        Public Sub New(ByVal id As UInt32, ByVal priority As Byte, ByVal state As ROSpecState)
            ROSpecID = id
            Me.Priority = priority
            CurrentState = state
        End Sub
    End Class

    Public Class ROBoundarySpec
        Inherits Parameter
        Public Property ROSpecStartTrigger As ROSpecStartTrigger
        Public Property ROSpecStopTrigger As ROSpecStopTrigger
    End Class

    Public Class ROSpecStartTrigger
        Inherits Parameter
        Public Property ROSpecStartTriggerType As ROSpecStartTriggerType

        Public Sub New(ByVal type As ROSpecStartTriggerType)
            ROSpecStartTriggerType = type
        End Sub
    End Class

    Public Class ROSpecStopTrigger
        Inherits Parameter
        Public Property ROSpecStopTriggerType As ROSpecStopTriggerType
        ''' <summary>Milliseconds.</summary>
        Public Property DurationTriggerValue As UInt32

        Public Sub New(ByVal type As ROSpecStopTriggerType, ByVal durationMs As UInt32)
            ROSpecStopTriggerType = type
            DurationTriggerValue = durationMs
        End Sub
    End Class

    Public Class AISpec
        Inherits Parameter
        ''' <summary>Antennas to read on; 0 means all.</summary>
        Public ReadOnly Property AntennaIDs As New List(Of UInt16)
    End Class

    Public Class AISpecStopTrigger
        Inherits Parameter
        Public Property AISpecStopTriggerType As AISpecStopTriggerType
        Public Property DurationTrigger As UInt32

        Public Sub New(ByVal type As AISpecStopTriggerType, ByVal durationMs As UInt32)
            AISpecStopTriggerType = type
            DurationTrigger = durationMs
        End Sub
    End Class

    Public Class InventoryParameterSpec
        Inherits Parameter
        Public Property InventoryParameterSpecID As UInt16
        Public Property ProtocolID As AirProtocols

        Public Sub New(ByVal id As UInt16, ByVal protocol As AirProtocols)
            InventoryParameterSpecID = id
            ProtocolID = protocol
        End Sub
    End Class

    Public Class AntennaConfiguration
        Inherits Parameter
        ''' <summary>Antenna id 0 addresses every antenna.</summary>
        Public Const ALL_ANTENNAS As UInt16 = 0
        Public Property AntennaID As UInt16
        Public ReadOnly Property RFReceiver As New List(Of RFReceiver)
        Public ReadOnly Property RFTransmitter As New List(Of RFTransmitter)
        Public ReadOnly Property AirProtocolInventoryCommandSettings As New List(Of C1G2InventoryCommand)

        Public Shared Function NewAntennaConfiguration(ByVal antennaId As UInt16) As AntennaConfiguration
            Return New AntennaConfiguration With {.AntennaID = antennaId}
        End Function

        Friend Overrides ReadOnly Property Children As IEnumerable(Of Parameter)
            Get
                Return SubParameters.Concat(RFReceiver).Concat(RFTransmitter).Concat(AirProtocolInventoryCommandSettings)
            End Get
        End Property
    End Class

    Public Class RFReceiver
        Inherits Parameter
        ''' <summary>Index into the receive-sensitivity table (1-based).</summary>
        Public Property ReceiverSensitivity As UInt16

        Public Sub New(ByVal sensitivityIndex As UInt16)
            ReceiverSensitivity = sensitivityIndex
        End Sub
    End Class

    Public Class RFTransmitter
        Inherits Parameter
        Public Property HopTableID As UInt16
        Public Property ChannelIndex As UInt16
        ''' <summary>Index into the transmit-power table (1-based).</summary>
        Public Property TransmitPower As UInt16

        Public Sub New(ByVal hopTableId As UInt16, ByVal channelIndex As UInt16, ByVal transmitPowerIndex As UInt16)
            Me.HopTableID = hopTableId
            Me.ChannelIndex = channelIndex
            TransmitPower = transmitPowerIndex
        End Sub
    End Class

    Public Class C1G2InventoryCommand
        Inherits Parameter
        Public Property TagInventoryStateAware As Boolean

        Public Sub New(ByVal tagInventoryStateAware As Boolean)
            Me.TagInventoryStateAware = tagInventoryStateAware
        End Sub
    End Class

    Public Class C1G2RFControl
        Inherits Parameter
        Public Property ModeIndex As UInt16
        Public Property Tari As UInt16

        Public Sub New(ByVal modeIndex As UInt16, ByVal tari As UInt16)
            Me.ModeIndex = modeIndex
            Me.Tari = tari
        End Sub
    End Class

    Public Class C1G2SingulationControl
        Inherits Parameter

        Public Enum SALType
            Dynamic
        End Enum

        Public Property Session As Byte
        Public Property SAL As SALType
        Public Property TagTransitTime As UInt32

        Public Sub New(ByVal session As Byte, ByVal sal As SALType, ByVal tagTransitTime As UInt32)
            Me.Session = session
            Me.SAL = sal
            Me.TagTransitTime = tagTransitTime
        End Sub
    End Class

    Public Class TagReportContentSelector
        Inherits Parameter
        Public Property EnableROSpecID As Boolean
        Public Property EnableSpecIndex As Boolean
        Public Property EnableInventoryParameterSpecID As Boolean
        Public Property EnableAntennaID As Boolean
        Public Property EnableChannelIndex As Boolean
        Public Property EnablePeakRSSI As Boolean
        Public Property EnableFirstSeenTimestamp As Boolean
        Public Property EnableLastSeenTimestamp As Boolean
        Public Property EnableTagSeenCount As Boolean
        Public Property EnableAccessSpecID As Boolean
    End Class

    Public Class C1G2EPCMemorySelector
        Inherits Parameter
        Public Property EnableCRC As Boolean
        Public Property EnablePCBits As Boolean

        Public Sub New(ByVal enableCRC As Boolean, ByVal enablePCBits As Boolean)
            Me.EnableCRC = enableCRC
            Me.EnablePCBits = enablePCBits
        End Sub
    End Class

    Public Class ROReportSpec
        Inherits Parameter
        Public Property ROReportTrigger As ROReportTriggerType
        Public Property N As UInt16

        Public Sub New(ByVal trigger As ROReportTriggerType, ByVal n As UInt16)
            ROReportTrigger = trigger
            Me.N = n
        End Sub
    End Class

    Public Class EventNotificationState
        Inherits Parameter
        Public Property EventType As NotificationEventType
        Public Property NotificationState As Boolean
    End Class

    Public Class ReaderEventNotificationSpec
        Inherits Parameter
        Public ReadOnly Property EventNotificationState As New List(Of EventNotificationState)

        Public Shared Function NewReaderEventNotificationSpec() As ReaderEventNotificationSpec
            Return New ReaderEventNotificationSpec
        End Function
    End Class

    Public Module LLRPFunctions

        ''' <summary>The parameter's type number; 0 for a type that ParameterType does not list.</summary>
        Public Function GetParameterType(ByVal par As Parameter) As UInt16
            Dim type As ParameterType
            ' Looks the class name up in ParameterType, so classes such as ROSpec or
            ' AntennaConfiguration give 0 here, whereas in LLRP every parameter type has its own
            ' number.
            If par IsNot Nothing AndAlso [Enum].TryParse(par.GetType().Name, type) Then
                Return type
            End If
            Return 0
        End Function

        Public Function StringFromLLRPStatus(ByVal status As LLRPStatus) As String
            Return String.Format("{0} ({1}): {2}", status.StatusCode, CUShort(status.StatusCode), status.ErrorDescription)
        End Function

        Public Function NewNotificationEventType(ByVal eventType As NotificationEventType, ByVal enabled As Boolean) As EventNotificationState
            Return New EventNotificationState With {.EventType = eventType, .NotificationState = enabled}
        End Function

    End Module

End Namespace
