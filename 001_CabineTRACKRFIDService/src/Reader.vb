Imports System.Xml.Serialization
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' The kinds of reader the service can control.
''' </summary>
Public Enum ReaderType As Integer
    ImpinjRevolution
End Enum

''' <summary>
''' Base of every RFID reader control object. The reader runs its own thread (ThreadMain) and
''' answers the service's reader requests.
''' </summary>
Public MustInherit Class Reader
    Inherits ThreadManager

    ''' <summary>
    ''' One read of a tag, as queued for PollInventory and sent in a PollInventoryResponse.
    ''' </summary>
    Public Class TagActivity

        ''' <summary>
        ''' The decoded tag. On the wire it is EPC, its text.
        ''' </summary>
        <XmlIgnore()>
        Public EPCTag As EPCEncoding

        ''' <summary>
        ''' The tag as text: its URI when it has one, else its tag hex.
        ''' </summary>
        Public EPC As String
        Public Antenna As Integer
        Public RSSI As Integer
        Public FirstSeen As Date
        Public LastSeen As Date
        Public SeenCount As Integer

        Public Sub New()

        End Sub

        Public Sub New(ByVal Tag As EPCEncoding, ByVal Antenna As Integer, ByVal RSSI As Integer, ByVal FirstSeen As Date, ByVal LastSeen As Date, ByVal SeenCount As Integer)
            EPCTag = Tag
            EPC = Tag
            Me.Antenna = Antenna
            Me.RSSI = RSSI
            Me.FirstSeen = FirstSeen
            Me.LastSeen = LastSeen
            Me.SeenCount = SeenCount
        End Sub

    End Class

    ''' <summary>
    ''' Where the reader is found; for the stand-in reader, the path of its reader file.
    ''' </summary>
    Protected mReaderId As String
    Protected mReaderCfg As ReaderLicense

    Protected Sub New(ByVal ReaderId As String, ByVal License As ReaderLicense)
        mReaderId = ReaderId
        mReaderCfg = License
    End Sub

    ''' <summary>
    ''' The licence entry given for this reader (Nothing when it has none).
    ''' </summary>
    Public ReadOnly Property ReaderCfg As ReaderLicense
        Get
            Return mReaderCfg
        End Get
    End Property

    ''' <summary>
    ''' The serial number the connected reader reports.
    ''' </summary>
    Public ReadOnly Property SerialNumber As String
        Get
            Return GetSerialNumber()
        End Get
    End Property

    Public MustOverride Sub Enable()
    Public MustOverride Sub Disable()
    Public MustOverride Function GetSerialNumber() As String
    Public MustOverride ReadOnly Property IsConnected As Boolean
    Public MustOverride ReadOnly Property IsEnabled As Boolean
    Public MustOverride ReadOnly Property Type As ReaderType

    Public MustOverride Function ReadTag(ByRef EPCData As String, ByRef ErrMsg As String) As Boolean
    Public MustOverride Function WriteTag(ByVal EPCData As String, ByRef ErrMsg As String) As Boolean
    Public MustOverride Function PollInventory(ByVal MaxTags As Integer, ByRef TagList As List(Of TagActivity), ByRef RemainingTags As Int32, ByRef ErrMsg As String) As Boolean
    Public MustOverride Function ClearAntennaBuffer(ByVal AntennaId As Integer, ByRef ErrMsg As String) As Boolean
    Public MustOverride Function StartInventory(ByVal ReaderMode As Integer, ByRef ErrMsg As String) As Boolean
    Public MustOverride Function StopInventory(ByRef ErrMsg As String) As Boolean

End Class
