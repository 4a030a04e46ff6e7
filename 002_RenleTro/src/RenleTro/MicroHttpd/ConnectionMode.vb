' Two connection modes; KeepAlive is member 0, so it is the default.
Namespace RenleTro.MicroHttpd
Public Enum ConnectionMode
    KeepAlive
    [Close]
End Enum
End Namespace
