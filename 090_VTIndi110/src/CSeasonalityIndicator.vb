' Maps each bar's date onto a yearly seasonal profile taken from the data provider, for plotting
' and as an entry filter. Plot and GetEntryFilterData both convert the provider to COTDPBase and
' call the shared indSeasonality, which reads SeasonalityData and the bar dates. Each bar's value
' is the profile entry at the fraction of the year elapsed, scaled to the profile's length. No
' parameters are defined, and ValidParameters returns True.
Imports ZenveLor

Public NotInheritable Class CSeasonalityIndicator
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Seasonality Futures", "SEAFUT", "Each bar's date on the symbol's yearly seasonal profile.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeDisplaySettings(1, New String() {"Seasonality"})
    End Sub

    Public Const FLT_FLOOR As Single = -1.0E+38
    Public Const FLT_CEILING As Single = 1.0E+38

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sTrace As String = String.Empty

        Try
            Dim bRetVal As Boolean
            ' This converts the provider to COTDPBase at run time. A provider of another type
            ' throws here, inside the Try.
            Dim oDP2 As COTDPBase = oDP 'cast to OTDP to gain access to SeasonalityData property

            bRetVal = indSeasonality(oDP2, afLongIndicator)
            ' The long and short filters share one array.
            If bRetVal Then afShortIndicator = afLongIndicator
            bSeperateArrays = False

            ' Returns False when there is no seasonal data or there are no bars.
            Return bRetVal

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sTrace As String = String.Empty
        Dim afIndicator() As Single

        Try
            Dim oDP2 As COTDPBase = oDP 'cast to OTDP to gain access to SeasonalityData property

            If indSeasonality(oDP2, afIndicator) Then
                ' The series serves as both range arrays, as in the other level indicators.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub


    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sTrace As String = String.Empty

        Try
            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' This method is Shared and works only on its arguments, with no instance state.
    ''' </summary>
    Private Shared Function indSeasonality(ByVal oDP As COTDPBase, ByRef afIndicator() As Single) As Boolean
        Dim afDollarSeasonal() As Single
        Dim adtDate() As Date
        Dim i As Integer
        Dim iNumRecs As Integer

        ' Without a profile nothing can be built, and callers skip drawing.
        If oDP.SeasonalityData Is Nothing Then Return False

        iNumRecs = oDP.SeasonalityData.NumRecs

        ' Either side being empty returns False before any array is created, so afIndicator keeps
        ' whatever the caller passed.
        If iNumRecs = 0 Or oDP.NumRec = 0 Then Return False

        afDollarSeasonal = oDP.SeasonalityData.Data
        adtDate = oDP.ArrDate

        ' The upper bound NumRec gives NumRec+1 elements. The loop fills 0..NumRec-1, and the last
        ' element stays zero.
        ReDim afIndicator(oDP.NumRec)

        For i = 0 To oDP.NumRec - 1
            ' Leap years divide by 366 and others by 365, so the last day of any year lands on the
            ' last profile index. With 250 entries, day 100 of a common year gives 100/365*249 ≈
            ' 68.22, which rounds to index 68. Math.Round sends exact halves to the even integer.
            If System.DateTime.IsLeapYear(adtDate(i).Year) Then
                afIndicator(i) = afDollarSeasonal(System.Math.Round(adtDate(i).DayOfYear / 366 * (iNumRecs - 1)))
            Else
                afIndicator(i) = afDollarSeasonal(System.Math.Round(adtDate(i).DayOfYear / 365 * (iNumRecs - 1)))
            End If
        Next

        Return True
    End Function
End Class
