Imports RenleTro.Logger
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.EPCglobal.TDS

Partial Public Class ReaderRevolution

#Region "Constant Declarations"

    ''' <summary>
    ''' Service-monitor interval in seconds.
    ''' </summary>
    Protected Const SERVICE_MONITOR_INTERVAL As Int32 = 15

    Protected Const NOT_IMPLEMENTED As String = "Not implemented."
    Protected Const NO_ERROR_DESCRIPTION As String = ""
    Protected Const ERR_UNKNOWN_EXCEPTION_OCCURRED_IN As String = "Unknown exception occurred: {0}"
    Protected Const TIMEOUT_UNKNOWN_ERROR As String = "Timed out waiting for the reader."
    Protected Const CMD_RFID_CTRL_NOT_CONNECTED As String = "The reader is not connected."
    Protected Const NO_ADD_RO_SPEC As String = "The reader did not accept the inventory spec."
    Protected Const ERR_CANT_GET_DEVICE_ID As String = "Cannot get the reader's identification."
    Protected Const MSG_ERR_COMMUNICATING_WITH_READER As String = "Error communicating with the reader."
    Protected Const NO_HANDLER_FOR_SET_READER_CONFIG_RESPONSE As String = "No response to SET_READER_CONFIG."
    Protected Const ERR_ENABLE_IMPINJ_EXT_TEMPLATE As String = "Enabling the Impinj extensions failed: {0}"
    Protected Const ERR_SENDING_ENABLE_IMPINJ_EXT_TEMPLATE As String = "Error sending IMPINJ_ENABLE_EXTENSIONS: {0} ({1}): {2}"
    Protected Const MSG_NO_HANDLER_IMPINJ_EXT As String = "No response to IMPINJ_ENABLE_EXTENSIONS."

    ''' <summary>
    ''' Reader-wide transmit power in dBm, snapped to the nearest entry of the reader's table.
    ''' </summary>
    Protected Const DEFAULT_TX_POWER As Double = 30.0
    ''' <summary>
    ''' Reader-wide receive sensitivity in dBm.
    ''' </summary>
    Protected Const DEFAULT_RX_SENSITIVITY As Int32 = -80
    Protected Const TX_HOP_TABLE_DEFAULT_ID As UInt16 = 160

#End Region

    ''' <summary>
    ''' A tag that no registered factory decodes: its PC and EPC words as they were read.
    ''' </summary>
    Protected Class RawEPCTag
        Inherits EPCEncoding

        Protected mTagHex As String

        Public Sub New(ByVal PC As UInt16, ByVal EPC As UInt16())
            mTagHex = PC.ToString("X4") & TDSUtils.PcBitIdentifier & EPC.AsString("X4", "")
        End Sub

        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Return Nothing
            End Get
        End Property

        Public Overrides Function GetEncodingString() As String
            Return mTagHex
        End Function

        Public Overrides ReadOnly Property TagHex() As String
            Get
                Return mTagHex
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Turns the tag reports of one RO_ACCESS_REPORT into tag activity, each tag decoded
    ''' through the registered tag factories, and hands it to HandleInventory.
    ''' </summary>
    Private Sub CollectInventoryEPCData(ByVal Reports As List(Of TagReportData))
        If Reports Is Nothing Then Return

        Dim epoch As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim tagList As New List(Of TagActivity)
        For Each report As TagReportData In Reports
            If report.EPC Is Nothing Then Continue For

            ' Without the PC bits the PC word gives only the EPC length.
            Dim pc As UInt16 = If(report.PC, CUShort(report.EPC.Length << 11))
            Dim tag As EPCEncoding = NonEPCTagFactory.Instance.TagFromData(pc, report.EPC)
            If tag Is Nothing Then tag = New RawEPCTag(pc, report.EPC)

            tagList.Add(New TagActivity(tag, report.AntennaID.GetValueOrDefault(), report.PeakRSSI.GetValueOrDefault(),
                                        epoch.AddTicks(CLng(report.FirstSeenTimestampUTC.GetValueOrDefault()) * 10),
                                        epoch.AddTicks(CLng(report.LastSeenTimestampUTC.GetValueOrDefault()) * 10),
                                        report.TagSeenCount.GetValueOrDefault()))
        Next

        HandleInventory(tagList)
    End Sub

End Class
