Option Strict Off
Option Explicit On

Namespace Global.VTVBA110

    ''' <summary>
    ''' The text constants 092's custom groups name under VTVBA110 (the script library's
    ''' namespace, whose own files hold none of them).
    ''' </summary>
    Friend Module modStrings
        Friend Const str_NewLine As String = vbCrLf
        Friend Const str_Hypen As String = "-"
    End Module

End Namespace
