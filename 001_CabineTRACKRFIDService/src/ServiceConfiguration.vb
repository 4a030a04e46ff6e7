Imports System.Xml.Serialization

''' <summary>
''' The service's settings, kept in CabineTRACKRFIDServiceConfig.xml. A new instance holds the
''' defaults: no readers and the default ports.
''' </summary>
<Serializable()>
Public Class CabineTRACKRFIDServiceConfig
    Public ReaderConfigList As New List(Of ReaderConfiguration)
    Public XmlServicePort As Integer = XmlServer.DEFAULT_XML_PORT_NUMBER
    Public WebServicePort As Integer = WebServer.DEFAULT_HTTP_PORT_NUMBER
End Class

''' <summary>
''' One reader: the name requests use, the id the reader is reached by, and its antennas.
''' </summary>
<Serializable()>
Public Class ReaderConfiguration
    Public FriendlyName As String
    Public ReaderId As String
    Public AntennaConfigList As New List(Of AntennaConfig)
End Class

<Serializable()>
Public Class AntennaConfig
    Public AntennaId As Integer
    Public Enabled As Boolean = True
    Public TxPower_dBm As Double = 30.0
    Public RxSensitivity_dBm As Integer = -80
    ''' <summary>
    ''' Run-time state set by the reader, not a setting.
    ''' </summary>
    <XmlIgnore()>
    Public Connected As Boolean
End Class
