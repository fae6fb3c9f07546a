Imports ZenveLor
''' <summary>
''' Positive volume index over all bars, computed by the indicator library from closes and volumes.
''' </summary>
Public NotInheritable Class CPosVolIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Positive Volume Index", "PVI", "The index that moves with the close only on bars whose volume rises.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeDisplaySettings(1, New String() {"PVI"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sTrace As String = String.Empty
        Dim fPosVolIndex() As Single
        Try
            With oDP
                If oIndicators.indPosVolumeIndex(0, oDP.NumRec, oDP.ArrClose, oDP.ArrVolume, fPosVolIndex) Then
                    ' ** Plot PosVolIndex
                    oPlot.PlotFullIndicator(0, oDP.NumRec - 1, fPosVolIndex, _
                            manLineColor(0), manLineStyle(0), manLineWidth(0), fPosVolIndex, fPosVolIndex)
                    oPlot.PlotFullScaleAuto(fPosVolIndex, fPosVolIndex)

                End If
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sTrace As String = String.Empty
        Try
            ' There are no parameters to check, so validation always passes.
            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        ' Method: GetEntryFilterData
        ' What:   Returns the indicator data for entry filtering.
        ' Parameters:
        '     oDP - (In) Data provider
        '     oIndicators - (In) Indicator library
        '     afLongIndicator - (Out) Long entry indicator
        '     afShortIndicator - (Out) Short entry indicator
        '     bSeperateArrays - (Out) Signal that the long and short have been populated.
        ' Returns:
        '     True - The indicator values were calculated.
        '     False - The indicator values could not be calculated.
        Dim sTrace As String = String.Empty
        Try
            With oDP
                'If we can calculate the values then calculate the values, otherwise fail out of
                'the routine and return False.  No sense in going forward.
                GetEntryFilterData = oIndicators.indPosVolumeIndex(0, oDP.NumRec, oDP.ArrClose, oDP.ArrVolume, afLongIndicator)
                If GetEntryFilterData Then

                    ' Arrays are reference types, so long and short share one instance. A change
                    ' through either one shows in both.
                    afShortIndicator = afLongIndicator

                End If
                ' Set to False even when the calculation fails.
                bSeperateArrays = False
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

End Class
