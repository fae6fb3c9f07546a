' Computes the Commodity Channel Index over a configurable period and passes it to the chart host
' in two ways. Plot draws it as a line with fixed guide levels. GetEntryFilterData returns the raw
' series for entry filters. Both leave the arithmetic to indCCI on the supplied indicator library,
' passing the data provider's high, low and close arrays and the rounded value of the first
' parameter slot. ValidParameters rejects periods below two, and Plot does not test the period
' itself.
Option Explicit On
Imports System
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

'--------------------
' Commodity Channel Index ("CCI")
'--------------------
Public NotInheritable Class CCCI
    Inherits CIndicatorBase

    ''' <summary>
    ''' Registers one parameter, Periods, with a default of 20, and one display line. The value is
    ''' stored as a Single and read back through mafParamValue(0).
    ''' </summary>
    Public Sub New()
        InitializeDescription("Commodity Channel Index", "CCI", "Distance of the typical price from its average over 0.015 times its mean deviation.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"CCI"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sInnerStackTrace As String = String.Empty
        Dim afIndicatorArray() As Single

        Try


            'PROCESS:	Plot a GDI+ Line

            Dim afPlotGuides(2) As Single : Dim asPlotGuides(2) As String

            With oDP
                ' Nothing is drawn unless indCCI returns True. CInt rounds the Single period to
                ' the nearest integer with ties to even, so 20.5 becomes 20 and 21.5 becomes 22.
                If oIndicators.indCCI(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), afIndicatorArray) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicatorArray, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicatorArray, afIndicatorArray)
                    ' There are three guides, at +100, 0 and -100, each paired by index with its
                    ' label. Both arrays were declared with upper bound 2, which gives three
                    ' slots, and iNumPlotGuides below is 3 to match. Adding a guide means growing
                    ' both arrays and the count together.
                    afPlotGuides(0) = 100.0F
                    afPlotGuides(1) = 0.0F
                    afPlotGuides(2) = -100.0F
                    asPlotGuides(0) = "100"
                    asPlotGuides(1) = "0"
                    asPlotGuides(2) = "-100"

                    Dim iNumPlotGuides As Integer = 3
                    'Do not use Lowest or Highest values in the indicator Array data
                    oPlot.PlotFullScaleCustom(iNumPlotGuides, afPlotGuides, asPlotGuides, afIndicatorArray, afIndicatorArray, False, oPlot.Palette(enuPCDPalette.enuPalScale))

                End If
            End With

        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ' The When filter runs before the stack unwinds, so GetExceptionPointers still
            ' describes the exception being filtered. Exceptions the filter declines propagate to
            ' the caller. Caught ones are logged with the native stack appended, and Plot then
            ' returns.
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

            ' The comparison uses the raw Single, so 1.9 is rejected even though CInt would round
            ' it to 2. Values of 2.0 and above pass.
            If mafParamValue(0) < 2.0F Then
                sErrorDescription = "Periods cannot be less than two (2)."
                ' Exit Function leaves the Boolean result at its default, False, and that False
                ' together with sErrorDescription reports the failure.
                Exit Function
            End If

            Return True
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ' After logging, control falls through to End Function and the result is the default
            ' False.
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        'PURPOSE: Provide indicator data for Entry Filters
        'PARAMETERS: oDP - data provider with initialized arrays
        '            afLongIndicator() - Long array that VT will do further processing on
        '            afShortIndicator() - alternative Short array
        '            bSeperateArrays - When True VT will treat the alternative arrays as Short; otherwise Long=Short
        '-----------------------------------------------
        Dim sInnerStackTrace As String = String.Empty


        Try

            Dim bOK As Boolean
            With oDP
                ' When the period is zero or negative, bOK keeps its default False. The output
                ' arrays and bSeperateArrays are then left untouched, and False is returned.
                If mafParamValue(0) > 0.0F Then ' Make sure the parameter has been defined FIRST!
                    bOK = oIndicators.indCCI(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
                    If bOK Then
                        ' Assigning an array copies the reference, so the long and short outputs
                        ' are one array object. A caller that writes into one changes the other.
                        afShortIndicator = afLongIndicator
                    End If
                    ' This is set whenever the period is positive, even if indCCI returned False.
                    bSeperateArrays = False
                End If
            End With


            Return bOK
        Catch excep As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sInnerStackTrace)
            ZenveLor.modOTError.LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sInnerStackTrace, False)
        End Try

    End Function
End Class
