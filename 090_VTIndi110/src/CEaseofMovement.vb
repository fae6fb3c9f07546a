Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Indicator Ease of Movement
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CEaseofMovement
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Ease of Movement", "EOM", "The move of the bar's midpoint per unit of volume and range, averaged over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Ease of Movement"})
    End Sub

    ' ********************************************************
    ' Routine:          Plot()
    ' Action:           Plot the Indicator
    ' Inputs:           CNSDPBase object (oDP)
    '                   CSystemPlotExBase object (oPlot)
    ' Returns:          None
    ' ********************************************************
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        ' ********************************************************
        ' Variable Delcaration
        ' ********************************************************
        Dim sCBStackTrace As String = String.Empty  ' Call back stack trace
        ' Filled by reference by indEaseOfMovement. Nothing is plotted when that call returns
        ' False.
        Dim afIndicator() As Single                 ' Indicator data

        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try

            ' High, low and volume arrays and NumRec all come from the same oDP, so the three
            ' series and the record count describe the same bars.
            With oDP

                ' ********************************************************
                ' Calculate Indicator
                ' ********************************************************
                If oIndicators.indEaseOfMovement(0, .NumRec, .ArrHigh, .ArrLow, .ArrVolume, CType(ParameterValue(0), Integer), afIndicator) Then

                    ' ********************************************************
                    ' Output Indicator Plot
                    ' ********************************************************
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    ' Both scale inputs are the indicator line itself, so the automatic scale is
                    ' taken from this one series only.
                    oPlot.PlotFullScaleAuto(afIndicator, afIndicator)

                End If

            End With

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCBStackTrace)

            ' *****************************************************
            ' Log the error and bubble up to the caller
            ' *****************************************************
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCBStackTrace, False)

        End Try

    End Sub

    ' *****************************************************
    ' Routine:          ValidParameters()
    ' Inputs:           an error description
    ' Action:           Validate the Parameters
    ' Returns:          True if valid.  
    '                   False if invalid, with sErrorDescription set to the error
    ' *****************************************************
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' ************************************************************
        ' Variable definition
        ' ************************************************************
        Dim sCBStackTrace As String = String.Empty  ' Stack trace info from the call back

        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try

            ' ********************************************************
            ' Validate Periods
            ' *******************************************************
            If ParameterValue(0) < 1 Then

                ' The period is checked as a number before CType rounds it to Integer, half to
                ' even. A value of 1.5 passes and runs as 2, while 0.9 is rejected.
                sErrorDescription = "Periods cannot be less than one (1)."
                ' Exit Function leaves the return value at its default of False, which signals
                ' that sErrorDescription is set.
                Exit Function

            End If

            ' Passes all validations
            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCBStackTrace)

            ' *****************************************************
            ' Log the error and bubble up to the caller
            ' *****************************************************
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCBStackTrace, False)

        End Try

    End Function

    ' *****************************************************
    ' Routine:          GetEntryFilterData()
    ' Action:           Calculate the data used by entry filters
    ' Inputs:           - CNSDPBase object (oDP)
    '                   - CIndicatorLibBase object (oIndicators)
    '                   - ByRef afLongIndicator() as Single
    '                   - ByRef aflShortIndicator() as Single
    '                   - ByRef bSeperateArrays as Boolean
    ' Returns:          aflongIndicator contains the calculated data
    '                   If the indicator is not capable of providing filter data
    '                   then NULL (VB) should be returned in aflLongInicator array.
    '                   True if the function completed successfully
    ' *****************************************************
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        ' ********************************************************
        ' Variable Declaration
        ' ********************************************************
        Dim sCBStackTrace As String = String.Empty      ' Call back stack trace

        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try

            ' The return value is exactly the result of indEaseOfMovement. bSeperateArrays is set
            ' to False whether or not that call succeeds.
            With oDP

                ' ********************************************************
                ' Calculate Indicator
                ' ********************************************************
                GetEntryFilterData = oIndicators.indEaseOfMovement(0, .NumRec, .ArrHigh, .ArrLow, .ArrVolume, CType(ParameterValue(0), Integer), afLongIndicator)

                ' ********************************************************
                ' Only one indicator line so short is the same as long
                ' ********************************************************
                If GetEntryFilterData Then
                    ' Only on success does the short array take the same reference as the long
                    ' one, not a copy. On failure it keeps whatever the caller passed in.
                    afShortIndicator = afLongIndicator
                End If

                ' ********************************************************
                ' Indicate if long and short are in separate arrays, FALSE 
                ' in this case
                ' ********************************************************
                bSeperateArrays = False


            End With

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCBStackTrace)

            ' *****************************************************
            ' Log the error and bubble up to the caller
            ' *****************************************************
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCBStackTrace, False)

        End Try

    End Function


End Class
