Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Indicator Exponetial Moving Average
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CExpMovAvg
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Exponential Moving Average", "EMA", "Exponential moving average of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"EMA"})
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
        ' Filled by reference by indExpMovAvg. It is plotted only when that call returns True, so
        ' a failed calculation draws nothing.
        Dim afIndicator() As Single                 ' Indicator data

        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try

            ' NumRec and ArrClose come from the same data provider, so the plot covers records 0
            ' to NumRec - 1 of the closes passed in.
            With oDP

                ' ********************************************************
                ' Calculate Indicator
                ' ********************************************************
                If oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, CType(mafParamValue(0), Integer), afIndicator) Then

                    ' ********************************************************
                    ' Output Indicator Plot
                    ' PriceIndicators are software indicators that use global 
                    ' Price-bar data as output 
                    ' ********************************************************
                    oPlot.PlotPriceIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))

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
            If mafParamValue(0) < 1 Then

                ' The period is checked as a number before Plot converts it with CType, which
                ' rounds half to even. A value of 2.5 passes here and runs as 2, while 0.5 is
                ' rejected.
                sErrorDescription = "Periods cannot be less than one (1)."
                ' Exit Function leaves the return value at its default of False. That tells the
                ' caller that sErrorDescription holds the message.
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

            ' The short array gets the same reference as the long one, not a copy, so a caller
            ' that changes one changes the other; bSeperateArrays = False reports this. The short
            ' array is assigned even when indExpMovAvg returns False. If an exception is caught
            ' and logged, the function returns the last value assigned to GetEntryFilterData, or
            ' False if none was assigned.
            With oDP

                ' ********************************************************
                ' Calculate Indicator
                ' ********************************************************
                GetEntryFilterData = oIndicators.indExpMovAvg(0, .NumRec, .ArrClose, CType(mafParamValue(0), Integer), afLongIndicator)

                '********************************************************
                'Only one indicator line so short is the same as long
                '********************************************************
                afShortIndicator = afLongIndicator

                ' ********************************************************
                ' Indicate if long and short are in separate arrays, FALSE
                ' in this case
                '********************************************************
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
