' Computes the force index from the close and volume arrays through the indicator library's
' indForceIndex and uses it two ways. Plot draws it as one line across every bar and scales the
' pane to it. GetEntryFilterData hands the same series back as both the long and the short filter.
' The class has no parameters, so validation has nothing to check. When the native-exception
' filter accepts an error, it is logged and the method ends with its default result.
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor


Public NotInheritable Class CForceIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Force Index", "FORCE", "The change of the close times the volume.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeDisplaySettings(1, New String() {"Force Index"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sCurrentLocation As String = String.Empty
        Try
            Dim afData() As Single

            With oDP
                ' The library call fills afData and returns a success flag, so nothing is drawn or
                ' scaled when the computation fails.
                If oIndicators.indForceIndex(0, .NumRec, .ArrClose, .ArrVolume, afData) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afData, _
                    manLineColor(0), manLineStyle(0), manLineWidth(0), _
                    afData, afData)

                    'to auto scale include the following line of code.
                    oPlot.PlotFullScaleAuto(afData, afData)
                End If
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sCurrentLocation As String = String.Empty
        Try
            ' There are no parameters, so any configuration is accepted.
            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sCurrentLocation As String = String.Empty
        Try
            With oDP
                GetEntryFilterData = oIndicators.indForceIndex(0, .NumRec, .ArrClose, .ArrVolume, afLongIndicator)
                ' Arrays are reference types, so both outputs now point to one array and a change
                ' through either name shows in the other.
                If GetEntryFilterData Then afShortIndicator = afLongIndicator
                ' False matches the shared array assigned just above.
                bSeperateArrays = False 'This plots overlay on the pane
            End With

            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentLocation)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentLocation, False)
        End Try
    End Function
End Class
