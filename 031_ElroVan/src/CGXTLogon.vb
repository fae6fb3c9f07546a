''' <summary>
''' A trader's logon on the server's side; CFixServer.DoProcessMessage declares one and never
''' sets it on this side of the connection.
''' </summary>
Public Class CGXTLogon
End Class
