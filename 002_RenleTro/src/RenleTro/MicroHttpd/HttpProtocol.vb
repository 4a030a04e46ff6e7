' Plain HTTP or HTTPS; Http is member 0, so it is the default.
Namespace RenleTro.MicroHttpd
Public Enum HttpProtocol
    Http
    Https
End Enum
End Namespace
