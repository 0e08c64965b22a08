'Коды пакетов RADIUS (RFC 2865, 2866, 3576)
Public Enum PacketType
    Access_Request = 1
    Access_Accept = 2
    Access_Reject = 3
    Accounting_Request = 4
    Accounting_Response = 5
    Access_Challenge = 11
    ''' <summary>
    ''' Sent to a client's IncomingPort; HandlePacket never answers received ones.
    ''' </summary>
    DisconnectRequest = 40
End Enum
