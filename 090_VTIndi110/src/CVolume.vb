' Presents raw bar volume as a volume-based indicator with no parameters; the constructor sets
' only a description, the type and one display line. Plot draws the volume series directly, and
' GetEntryFilterData returns it for both directions, with no library computation involved.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CVolume
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Volume", "VOL", "The volume bars.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeVolumeBased)
        InitializeDisplaySettings(1, New String() {"Volume"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sBuf As String = String.Empty

        Try

            With oDP
                ' The volume chart call replaces the full-indicator plot and auto-scaling used by
                ' the computed indicators; bars 0 to NumRec - 1 are drawn.
                oPlot.PlotVolumeIndicator(0, .NumRec - 1, oDP.ArrVolume(), Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0))
            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sBuf As String = String.Empty

        Try

            ' With no parameters there is nothing to check, so this returns True.
            Return True

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try
    End Function


    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sBuf As String = String.Empty

        Try

            With oDP
                ' Each output gets the result of its own ArrVolume call and the flag is False; the
                ' method returns True without any success check.
                afLongIndicator = oDP.ArrVolume()
                afShortIndicator = oDP.ArrVolume()
                bSeperateArrays = False
                Return True
            End With

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sBuf)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sBuf, False)
        End Try

    End Function

End Class
