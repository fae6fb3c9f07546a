Option Strict Off
Option Explicit On

Public Class COmniVestAccountsManager
End Class
