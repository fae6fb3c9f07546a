' Computes the Chaikin Oscillator from high, low, close and volume, for plotting and for entry
' filters. The constructor registers no parameters, so Plot and GetEntryFilterData pass only the
' data provider's bar count and arrays to indChaikinOsc on the supplied library. Plot draws the
' result with an automatic scale when that call succeeds. GetEntryFilterData hands the same array
' back as both the long and the short series.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

'--------------------
' Chaikin Oscillator
'--------------------
Public NotInheritable Class CChaikinOsc
    Inherits CIndicatorBase

    ''' <summary>
    ''' The indicator is typed as zero-based rather than oscillator, and InitializeParameters is not
    ''' called. The library calls below take no period argument.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Chaikin Oscillator", "CHOSC", "The 3-bar less the 10-bar exponential average of the accumulation/distribution line.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeDisplaySettings(1, New String() {"Chaikin Oscillator"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sInnerStackTrace As String = String.Empty
        Dim afIndicatorArray() As Single

        Try


            'PROCESS:	Plot a GDI+ Line

            With oDP
                ' No period is passed, so the averaging lengths are whatever indChaikinOsc uses.
                ' On a False return nothing is drawn.
                If oIndicators.indChaikinOsc(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, .ArrVolume, afIndicatorArray) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicatorArray, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicatorArray, afIndicatorArray)
                    oPlot.PlotFullScaleAuto(afIndicatorArray, afIndicatorArray)
                End If
            End With

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        'PURPOSE: Validate indicator input parameters
        'PARAMETERS: sErrorDescription - explaination of error
        'RETURNS: True/Valid False/Invalid
        '-----------------------------------------------
        Dim sInnerStackTrace As String = String.Empty
        Try
            ' With no parameters to check, the result is True and sErrorDescription is left
            ' unchanged.
            Return True
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sInnerStackTrace As String = String.Empty
        Try
            Dim bOK As Boolean
            With oDP
                ' afLongIndicator is passed straight through. Whatever indChaikinOsc leaves in it
                ' reaches the caller, even when bOK is False.
                bOK = oIndicators.indChaikinOsc(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, .ArrVolume, afLongIndicator)
                If bOK Then
                    ' This copies the reference, so long and short are one array object.
                    afShortIndicator = afLongIndicator
                End If
                ' This is set regardless of bOK.
                bSeperateArrays = False
            End With
            Return bOK
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ' After logging, the function yields its default False.
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function
End Class
