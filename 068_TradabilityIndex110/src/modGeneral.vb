''' <summary>
''' Holds shared constants: Win32 color values, which the indicator turns into colors with
''' ColorTranslator.FromWin32, so their low byte is red and high byte blue; the lowest finite Single
''' value as a floor; a log file name; and pairs of class and interface identifier strings in GUID
''' form, each pair named after a class.
''' </summary>
Module modGeneral

    Public Const DARKGREY As Integer = &H808080
    Public Const DARKRED As Integer = &HFF&
    Public Const BRIGHTRED As Integer = &H80FF&
    Public Const BRIGHTPURPLE As Integer = &HFF60E0
    Public Const GREEN As Integer = &HC000&
    Public Const WHITE As Integer = &HFFFFFF
    Public Const BLACK As Integer = &H0
    Public Const FLT_FLOOR As Single = -3.4028235E+38

    Public Const LOGFILE As String = "VelmeVik.log"

    Friend Const CPriceRetracementClassId As String = "31815100-FEA9-47D9-B750-FA8EE5EC59BE"
    Friend Const CPriceRetracementInterfaceId As String = "B36D406A-A3DC-4726-BAF4-20722231196D"

    Friend Const CRetracementClassId As String = "1D7CD1CE-B839-4E65-8AE2-041AC0BC1AE4"
    Friend Const CRetracementInterfaceId As String = "8C19BCEF-B455-4749-AE51-9C6D50C98C1A"

    Friend Const CTradabilityIndexClassId As String = "4AFA2B36-3D1C-45D6-B0D2-87E9B2449CA5"
    Friend Const CTradabilityIndexInterfaceId As String = "84239FE3-3641-45AF-80BB-8BD18DBF4DB0"

    Friend Const CGapCounterClassId As String = "1A9EA2BF-AD12-4E45-ACFF-8857DB30E1E2"
    Friend Const CGapCounterInterfaceId As String = "5FB1AF07-5802-4C88-BA1C-0002C3203B31"

End Module
