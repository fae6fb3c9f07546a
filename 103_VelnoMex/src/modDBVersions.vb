' Holds the trade plan version label as one shared public constant.
Option Strict Off
Option Explicit On
Public Module modDBVersions
    Public Const CURRENT_TRADEPLAN_VERSION As String = "2016 PR3D"
End Module
