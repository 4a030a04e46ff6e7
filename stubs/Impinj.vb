' STAND-IN for the Impinj Speedway Revolution reader device and its LLRP library (not the real library):
' the Impinj extension messages and parameters, and the reader-operation functions that ReaderRevolution
' calls as Impinj.X(...). Each function asks the reader simulated by LLRPComm (LLRPComm.vb).

Imports RenleTro.RFID.EPCglobal.LLRP

Namespace RenleTro.RFID.Impinj.LLRP

    Public Enum ImpinjInventorySearchType
        DualTarget
        DeselectOnly
    End Enum

    Public Enum ImpinjSerializedTIDMode
        Enabled
    End Enum

    Public Module ImpinjMessageIds
        Public Const LLRP_MSG_ID_IMPINJ_ENABLE_EXTENSIONS As UInt32 = 1
    End Module

    Public Class IMPINJ_ENABLE_EXTENSIONS
        Inherits Message
        Public Property MessageID As UInt32

        Public Shared Function NewIMPINJ_ENABLE_EXTENSIONS(ByVal messageId As UInt32) As IMPINJ_ENABLE_EXTENSIONS
            Return New IMPINJ_ENABLE_EXTENSIONS With {.MessageID = messageId}
        End Function
    End Class

    Public Class IMPINJ_ENABLE_EXTENSIONS_RESPONSE
        Inherits Message
        Public Property LLRPStatus As LLRPStatus
    End Class

    Public Class ImpinjInventorySearchMode
        Inherits Parameter
        Public Property InventorySearchMode As ImpinjInventorySearchType

        Public Sub New(ByVal mode As ImpinjInventorySearchType)
            InventorySearchMode = mode
        End Sub
    End Class

    Public Class ImpinjTagReportContentSelector
        Inherits Parameter
    End Class

    Public Class ImpinjEnableSerializedTID
        Inherits Parameter
        Public Property SerializedTIDMode As ImpinjSerializedTIDMode

        Public Sub New(ByVal mode As ImpinjSerializedTIDMode)
            SerializedTIDMode = mode
        End Sub
    End Class

End Namespace

Namespace RenleTro.RFID.Impinj

    ''' <summary>
    ''' Reader operations. Each returns True on success; otherwise False with the reason in
    ''' comm.LastStatus (also when comm is not connected).
    ''' </summary>
    Public Module ReaderOperations

        Public Function ResetDevice(ByVal comm As LLRPComm) As Boolean
            Return comm.Ask(Function(r) r.Reset())
        End Function

        ''' <summary>Id 0 deletes every ROSpec.</summary>
        Public Function DeleteROSpec(ByVal comm As LLRPComm, ByVal roSpecId As UInt32) As Boolean
            Return comm.Ask(Function(r) r.DeleteROSpec(roSpecId))
        End Function

        ''' <summary>Id 0 deletes every AccessSpec.</summary>
        Public Function DeleteAccessSpec(ByVal comm As LLRPComm, ByVal accessSpecId As UInt32) As Boolean
            Return comm.Ask(Function(r) r.DeleteAccessSpec(accessSpecId))
        End Function

        Public Function AddROSpec(ByVal comm As LLRPComm, ByVal spec As ROSpec) As Boolean
            Return comm.Ask(Function(r) r.AddROSpec(spec))
        End Function

        Public Function EnableROSpec(ByVal comm As LLRPComm, ByVal roSpecId As UInt32) As Boolean
            Return comm.Ask(Function(r) r.EnableROSpec(roSpecId))
        End Function

        ''' <summary>Antenna id 0 asks for every antenna; the GPI/GPO port numbers are not used.</summary>
        Public Function GetReaderConfig(ByVal comm As LLRPComm, ByVal requestedData As GetReaderConfigRequestedData, ByRef params As List(Of Parameter),
                                        ByVal antennaId As UInt16, ByVal gpiPortNum As UInt16, ByVal gpoPortNum As UInt16) As Boolean
            Dim reply As New List(Of Parameter)
            If Not comm.Ask(Function(r) r.GetReaderConfig(requestedData, antennaId, reply)) Then Return False
            params = reply
            Return True
        End Function

        Public Function GetDeviceCapabilities(ByVal comm As LLRPComm, ByVal requestedData As GetReaderCapabilitiesRequestedData, ByRef params As List(Of Parameter)) As Boolean
            Dim reply As New List(Of Parameter)
            If Not comm.Ask(Function(r) r.GetCapabilities(reply)) Then Return False
            params = reply
            Return True
        End Function

    End Module

End Namespace
