' Holds module-wide state and a helper that configures a money zone object from caller parameters
' and fills high and low zone arrays from a given entry record.
Option Explicit On
Option Strict On

Imports ZenveLor

Module modGeneral

    Friend goMouse As INSMouse
    Public Const VBTRACETXTFILE As String = "MoneyZone2.txt"

    ''' <summary>
    ''' afParams must have at least seven elements because index 6 is read; True means the zone
    ''' arrays were filled.
    ''' </summary>
    Friend Function GetMZLevels(ByVal oDp As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bPlot As Boolean, ByVal oPlot As CSystemPlotBase, ByVal nEntryRec As Integer, ByVal afParams() As Single, ByRef afMZHigh() As Single, ByRef afMZLow() As Single) As Boolean

        Dim bValid As Boolean
        Dim i As Integer
        Dim oMoneyZone As New vtMoneyZoneTwo110.CMoneyZone

        ' Load the money zone plottable.
        If oMoneyZone Is Nothing Then Return False
        ' Parameters 0 to 3 are copied straight from afParams.
        For i = 0 To 3
            oMoneyZone.ParameterValue(i) = afParams(i)
        Next i
        ' The last parameter is set to 100 before index 4 is set, so if they are the same slot,
        ' afParams(6) wins.
        oMoneyZone.ParameterValue(oMoneyZone.NumParameters - 1) = 100
        oMoneyZone.ParameterValue(4) = afParams(6) ' Set disparity calculation to standard.

        ' Attempt to get the money zone values.
        If Not oMoneyZone.GetEntryFilterDataWithStartRec(oDp, nEntryRec, oIndicators, afMZHigh, afMZLow, bValid) Then
            Return False
        End If

        oMoneyZone = Nothing
        Return True

    End Function

End Module
