''' <summary>
''' Mutable parse result, starting with bOK True, nLineNumber -1 and no message.
''' </summary>
Public Class CParseStatus
    Public bOK As Boolean = True
    Public nLineNumber As Integer = -1
    Public sErrorMsg As String = Nothing
End Class
