''' <summary>
''' Packet types of the gateway (login) protocol, in CBinaryData.Type. The error note and the time
''' update are the connection layer's own packets; the distribution and history servers use the
''' same numbers (1 error, 2 login, 4 logoff, 9 time update) below their own types (enuScanData).
''' </summary>
Public Enum enuNSPacketType As Byte
    Error_Note = CBinaryData.enuDataTypes.NSError
    Login2_Req = 2
    Login2_Resp = 2
    Ex_Logoff = 4
    Time_Update = CBinaryData.enuDataTypes.TimeUpdate
End Enum
