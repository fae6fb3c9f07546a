''' <summary>
''' Indicates the type of socket connection that was made, regardless
''' of protocol.  Client sockets connect to a listening socket.  Server
''' sockets accept connections.
''' </summary>
Public Enum enuConnectionType
    enuClient = 0
    enuServer = 1
End Enum

''' <summary>
''' Represents the milliseconds after which a connection attempt times
''' out. Passed to Connection.Connect.
''' </summary>
Public Enum enuConnectionTimeout
    ''' <summary>
    ''' 2147483647 is Integer.MaxValue, about 24.8 days in milliseconds, the longest wait an
    ''' Integer can hold.
    ''' </summary>
    enuInfinite = 2147483647
End Enum
