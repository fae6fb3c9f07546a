' Computes, for each record, the exponential average of the close multiplied by the exponential
' average of the volume, both over the single Periods parameter, and plots it as a volume-based
' indicator. GetEntryFilterData does the calculation and returns one array for both long and short
' use; Plot calls it and draws the result over the full record range. Each method wraps its body
' in a filtered catch that logs the error and then returns its default value, so failures show up
' as False or an empty plot instead of a thrown exception.
Option Strict On
Option Explicit On
Imports ZenveLor
Imports System.Runtime.InteropServices

Public NotInheritable Class CMFLO
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("MFLO", "MFLO", "The exponential average of the close times the exponential average of the volume, over the same periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeVolumeBased)
        ' The single parameter defaults to 10 periods and is read as mafParamValue(0) by
        ' ValidParameters and GetEntryFilterData.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {10})
        InitializeDisplaySettings(1, New String() {"MFLO"})
    End Sub
    '
    ' ### Custom Indicator Code ###
    '

    Public Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
        Dim sDebug As String = String.Empty ' must be initialized
        Dim aClose() As Single
        Dim bSeperateArrays As Boolean

        Try
            ' initialize variables
            With oDP
                ' On False (either average failed, or an exception was logged) nothing is drawn;
                ' the same array fills the long and short arguments because the calculation yields
                ' one shared series.
                If Not Me.GetEntryFilterData(oDP, oIndicators, aClose, aClose, bSeperateArrays) Then Exit Sub

                oPlot.PlotFullIndicator(0, .NumRec - 1, aClose, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0), aClose, aClose)
                oPlot.PlotFullScaleAuto(aClose, aClose)
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sDebug As String = String.Empty ' must be initialized

        Try
            ' validate parameters
            If Me.mafParamValue(0) < 1 Then ' periods
                sErrorDescription = "Periods cannot be less than one (1)."
                ' Leaving without an assignment returns the Boolean default, False, so the caller
                ' treats this as a rejection with the message set above.
                Exit Function
            End If

            ' everything checks out
            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Function

    Public Overrides Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sDebug As String = String.Empty ' must be initialized
        Dim nRecs As Integer
        Dim aMA() As Single
        Dim aDE() As Single

        Try
            ' calculate custom indicator values
            With oDP
                ' get needed indicators
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, CInt(Me.mafParamValue(0)), aMA) Then Exit Function
                ' Both averages use the same period after CInt, which rounds half to even, so 10.5
                ' becomes 10.
                If Not oIndicators.indExpMovAvg(0, .NumRec, .ArrVolume, CInt(Me.mafParamValue(0)), aDE) Then Exit Function

                ' set indicator values
                ReDim afLongIndicator(.NumRec - 1)
                ' Multiplies each record's two averages, so a close average of 20.5 and a volume
                ' average of 1,000 give 20,500.
                For nRecs = 0 To .NumRec - 1
                    ' calc
                    afLongIndicator(nRecs) = aMA(nRecs) * aDE(nRecs)
                Next nRecs
                ' Assigning an array copies the reference, so long and short share one array,
                ' which matches bSeperateArrays being False.
                afShortIndicator = afLongIndicator

                ' set global variables
                bSeperateArrays = False

                ' all done
                GetEntryFilterData = True
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sDebug)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDebug, False) 'log and display error message
        End Try
    End Function
End Class
