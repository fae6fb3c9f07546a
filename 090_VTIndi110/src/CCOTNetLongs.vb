' Supplies three COT net-long lines (commercials, non-commercials, non-reportables) as a level
' indicator. The shared routine indCOTNetLongs asks the data provider for its COT net-long
' calculation and takes back five arrays: the three series, plus the min and max arrays used for
' scaling. Plot draws the three series against those shared min and max arrays and then
' auto-scales the chart. GetEntryFilterData passes on only the first series, the commercials, and
' points both the long and short outputs at it. Each method logs any exception its
' native-exception filter accepts and then returns its type's default, which is False for the
' Boolean functions.
Imports System.Runtime.InteropServices
Imports VelnoMex, ZenveLor, System.Drawing

Public NotInheritable Class CCOTNetLongs
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("COT Net Longs", "COT_NET", "Net long positions of the commercials, the non-commercials and the non-reportables from the Commitments of Traders data.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        ' The order of these three names sets the display slots 0, 1 and 2 that Plot uses to pick
        ' colour, style and width for each series.
        InitializeDisplaySettings(3, New String() {"Commercials", "Non-Commercials", "Non-Reportables"})
    End Sub

    ''' <summary>
    ''' GetEntryFilterData
    ''' </summary>
    ''' <param name="oDP"></param>
    ''' <param name="oIndicators"></param>
    ''' <param name="afLongIndicator"></param>
    ''' <param name="afShortIndicator"></param>
    ''' <param name="bSeperateArrays"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Used to populate indicator arrays that will participate in an
    ''' EntryFilter formula. If TRUE then the indicator values populated
    ''' in the afLongIndicator and afShortIndicator arrays will be used to
    ''' populate Value1..3 fields of EntryFilter records.
    ''' </remarks>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROCEDURE As String = "CCOTNetLongs.GetEntryFilterData"
        Dim sNativeStackInfo As String = [String].Empty
        Try

            Dim bRetVal As Boolean
            Dim anNumNetLongCommercial As Integer
            Dim afNetLongNonCommercial() As Single
            Dim anNumNetLongNonCommercial As Integer
            Dim afNetLongUnreportable() As Single
            Dim anNumNetLongUnreportable As Integer
            Dim afMin() As Single
            Dim afMax() As Single

            'Call indicator calculation routine
            bRetVal = indCOTNetLongs(oDP, afLongIndicator, anNumNetLongCommercial, afNetLongNonCommercial, anNumNetLongNonCommercial, afNetLongUnreportable, anNumNetLongUnreportable, afMin, afMax)

            ' The outputs are only paired up on success; on failure afShortIndicator is left as
            ' the caller passed it.
            If bRetVal Then
                'Results are only stored in the afLongIndicator sub-array, so assign the same
                'values to the afShortIndicator array by reference...
                afShortIndicator = afLongIndicator
            End If

            'BCS does not support Seperate Arrays for Long and Short Side of Indicator
            bSeperateArrays = False

            ' Separate arrays are always reported as False here, whether the calculation succeeded
            ' or not.
            Return bRetVal

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' Falling out of this Catch leaves no Return, so the function yields False.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try


    End Function

    ' Purpose: Call indicator calculation procedures and plot results
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROCEDURE As String = "CCOTNetLongs.Plot"
        Dim sNativeStackInfo As String = [String].Empty
        Try

            Dim afNetLongCommercial() As Single
            Dim anNumNetLongCommercial As Integer
            Dim afNetLongNonCommercial() As Single
            Dim anNumNetLongNonCommercial As Integer
            Dim afNetLongUnreportable() As Single
            Dim anNumNetLongUnreportable As Integer
            Dim afMin() As Single
            Dim afMax() As Single


            'Call indicator calculation routine
            If indCOTNetLongs(oDP, afNetLongCommercial, anNumNetLongCommercial, afNetLongNonCommercial, anNumNetLongNonCommercial, afNetLongUnreportable, anNumNetLongUnreportable, afMin, afMax) Then

                'Plot results in passed chart
                oPlot.PlotFullIndicator(0, anNumNetLongCommercial - 1, afNetLongCommercial, manLineColor(0), manLineStyle(0), manLineWidth(0), afMin, afMax)
                ' Each series is drawn from index 0 to its own record count minus one, so the
                ' three lines can differ in length; with 250 records the range is 0 to 249.
                oPlot.PlotFullIndicator(0, anNumNetLongNonCommercial - 1, afNetLongNonCommercial, manLineColor(1), manLineStyle(1), manLineWidth(1), afMin, afMax)
                oPlot.PlotFullIndicator(0, anNumNetLongUnreportable - 1, afNetLongUnreportable, manLineColor(2), manLineStyle(2), manLineWidth(2), afMin, afMax)
                ' Scaling runs only after all three lines are drawn, using the same min and max
                ' arrays the lines were plotted against.
                oPlot.PlotFullScaleAuto(afMin, afMax)
            End If

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Sub

    ' Purpose: Return success if default parameters are valid

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE As String = "CCOTNetLongs.ValidParameters"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            ' The constructor sets up no parameters, so there is nothing to check.
            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function

    ' Purpose: This procedure calculates the % change in Net Long Open Interest

    Public Function indCOTNetLongs( _
    ByVal oDP As COTDPBase, _
    ByRef afNetLongCommercial() As Single, ByRef nNumLongCommercial As Integer, _
    ByRef afNetLongNonCommercial() As Single, ByRef nNumLongNonCommercial As Integer, _
    ByRef afNetLongUnreportable() As Single, ByRef nNumLongUnreportable As Integer, _
    ByRef afMin() As Single, ByRef afMax() As Single _
    ) As Boolean
        Const sPROCEDURE As String = "CCOTNetLongs.indCOTNetLongs"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            Dim afParams() As Single
            Dim oCalcs As CCalculationsBase

            ' A one-element parameter array holding zero is sent with the calculation request.
            afParams = New Single() {0}

            'Get COT net Longs
            oCalcs = oDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeCOTNetLongData, enuTerm.enuTermLong, afParams)

            ' A missing calculation ends the routine before any ByRef output is assigned.
            If oCalcs Is Nothing Then
                Return False
            End If

            ' Slots 0 to 2 of the calculation hold the three series and slots 3 and 4 hold the min
            ' and max arrays; each is passed through CopyArray before being handed back.
            afNetLongCommercial = CopyArray(oCalcs.ArraySingleData(0))
            afNetLongNonCommercial = CopyArray(oCalcs.ArraySingleData(1))
            afNetLongUnreportable = CopyArray(oCalcs.ArraySingleData(2))
            afMin = CopyArray(oCalcs.ArraySingleData(3))
            afMax = CopyArray(oCalcs.ArraySingleData(4))

            ' Record counts are read only for the three series; the min and max arrays have none.
            nNumLongCommercial = oCalcs.ArrayNumRec(0)
            nNumLongNonCommercial = oCalcs.ArrayNumRec(1)
            nNumLongUnreportable = oCalcs.ArrayNumRec(2)

            ' The outputs are already assigned by this point, so on a False result the caller may
            ' still hold some non-Nothing arrays.
            If afNetLongCommercial Is Nothing Or afNetLongNonCommercial Is Nothing Or afNetLongUnreportable Is Nothing Or afMin Is Nothing Or afMax Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' As in the other methods, logging here leads to a False return.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function


End Class
