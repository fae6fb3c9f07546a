' Volume-at-price indicator with six parameters and two display slots, set up in the constructor.
' Plot sizes two arrays to the record count and hands them to RunVolumeAtPriceIndicator, which
' draws the main line. If the profile count is positive, it then calls PlotVolumeProfile with the
' size, unit, bar span and boundary. GetEntryFilterData runs the same routine with no plot object
' and returns its result. Each public member catches exceptions that pass FilterNativeException
' and logs them with the native stack text.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Volume at price indicator. It can also draw a volume profile.
''' </summary>
Public Class CVolumeAtPrice
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Volume At Price", "VAP", "The price that traded the most volume in each period between the chosen boundaries, with the volume profile of the latest periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        ' Names, types and defaults line up by index: 0 Size 1, 1 Unit in ticks per increment, 2
        ' EOD lookback 20, 3 RT lookback 2, 4 default Boundary, 5 one profile.
        InitializeParameters(6, New String() {"Size", "Unit", "Lookback EOD", "Lookback RT", "Boundary", "Number of Profiles"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement, 20, 2, enuMoneyZoneBoundaries.enuDefault, 1})
        ' Slot 1, "Volume Profile", supplies the colour, style and width that Plot passes to
        ' PlotVolumeProfile.
        InitializeDisplaySettings(2, New String() {"Volume at Price", "Volume Profile"})
    End Sub

    ''' <summary>
    ''' Checks only size and the two lookbacks, so Unit, Boundary and a zero or negative profile
    ''' count all pass; Plot then just skips the profile.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sPROC_NAME As String = "ValidParameters"

        ' FilterNativeException fills this string while filtering, and the catch block appends it
        ' to the logged stack trace.
        Dim sNATIVE_STACK As String = String.Empty

        Try

            If ParameterValue(0) <= 0 Then
                sErrorDescription = "Size must be positive."
                Return False
            End If

            ' Both lookbacks are checked, because Plot picks one of them by periodicity.
            If ParameterValue(2) <= 0 OrElse ParameterValue(3) <= 0 Then
                sErrorDescription = "Lookback must be positive."
                Return False
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            ' After logging, control falls off the end of the function, so the caller gets False,
            ' the Boolean default.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Function
    ''' <summary>
    ''' Draws the main indicator first, then at most one profile call. The two arrays and
    ''' bSeperateArrays are not read here after the first call.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                               ByVal oIndicators As CIndicatorLibBase, _
                               ByVal oPlot As CSystemPlotExBase, _
                               ByVal oSignals As CVoteLineBase)


        Const sPROC_NAME As String = "Plot"

        Dim sNATIVE_STACK As String = String.Empty

        Try
            Dim afLongIndicator() As Single
            Dim afShortIndicator() As Single
            Dim bSeperateArrays As Boolean
            Dim sngWidth As Single
            Dim nBarSpan As Integer
            Dim eUnitType As enuMoneyZoneUnit
            ' The Boundary value, index 4, goes to the profile straight from mafParamValue rather
            ' than through a local.
            Dim nNumLines As Integer

            ' One slot per record, indexed 0 to NumRec - 1. An empty series gives ReDim an upper
            ' bound of -1, which is an empty array.
            ReDim afLongIndicator(0 To oDP.NumRec - 1)
            ReDim afShortIndicator(0 To oDP.NumRec - 1)

            ' NumParameters - 1 reads index 5, Number of Profiles, because six parameters are
            ' registered.
            sngWidth = ParameterValue(0)
            eUnitType = ParameterValue(1)
            ' Single to Integer rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
            nNumLines = ParameterValue(NumParameters - 1)
            ' Periodicity 1 or lower uses parameter 3; anything else uses parameter 2.
            If oDP.Periodicity <= 1 Then
                ' With the defaults, a series of periodicity 1 or less spans 2 bars and any other
                ' spans 20.
                nBarSpan = ParameterValue(3)
            Else
                nBarSpan = ParameterValue(2)
            End If

            ' The main indicator is drawn before the line count is checked, so it appears even
            ' when no profile follows.
            Call RunVolumeAtPriceIndicator(oDP, oIndicators, oPlot, True, afLongIndicator, afShortIndicator, _
                                                   bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, True)
            ' A zero or negative line count skips only the profile.
            If nNumLines <= 0 Then Exit Sub
            ' The profile uses line slot 1's colour, style and width.
            Call PlotVolumeProfile(oDP, oPlot, oIndicators, sngWidth, eUnitType, nBarSpan, nNumLines, _
                                   ArrLineColor(1), ArrLineStyle(1), ArrLineWidth(1), False, mafParamValue(4))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Sub
    ''' <summary>
    ''' If the routine throws, the assignment never happens, so after the exception is logged the
    ''' function returns False.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, _
                                                  ByVal oIndicators As CIndicatorLibBase, _
                                                  ByRef afLongIndicator() As Single, _
                                                 ByRef afShortIndicator() As Single, _
                                                ByRef bSeperateArrays As Boolean) As Boolean


        Const sPROC_NAME As String = "GetEntryFilterData"

        Dim sNATIVE_STACK As String = String.Empty

        Try

            ' Same routine without a plot object. The arrays come from the caller unsized.
            GetEntryFilterData = RunVolumeAtPriceIndicator(oDP, oIndicators, Nothing, False, _
                                                       afLongIndicator, afShortIndicator, _
                                                       bSeperateArrays, mafParamValue, manLineColor, manLineStyle, manLineWidth, True)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_STACK)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNATIVE_STACK, False)

        End Try

    End Function


End Class
