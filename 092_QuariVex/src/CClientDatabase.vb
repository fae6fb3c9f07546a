Option Strict Off
Option Explicit On

Public Class CClientDatabase
End Class
