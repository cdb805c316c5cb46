''' <summary>
''' Defines two enumeration values naming the transport protocols TCP and UDP.
''' </summary>
Public Enum enumTipoTcpUdp
    TCP
    UDP
End Enum
