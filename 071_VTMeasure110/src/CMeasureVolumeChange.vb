' Computes a volume-ratio measurement: the mean volume of the newest three bars divided by the
' mean of the 100 bars just before them, then divided by a fixed full-scale factor of 3. Transform
' computes one bar directly from the volume array and can fill a ghost value by calling itself on
' an earlier bar. TransformAll builds the whole series from two simple moving averages supplied by
' the indicator library, and Plot draws that series. Each public member catches exceptions that
' pass the native-exception filter and hands them to LogError, so the Boolean functions then
' return False.
Option Explicit On
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor


''' <summary>
''' Exposes the class to COM with fixed class and interface GUIDs, so changing them breaks existing
''' COM registrations.
''' </summary>
<ComClass("F7EC111A-27EA-4470-B2A3-8547134FB2BE", "EDF9A7FE-7C47-4003-9EBC-A526B0E9778E")> _
Public Class CMeasureVolumeChange
    Inherits CMeasurementBase

    Public Sub New()
        InitializeDescription("Volume Change", "VolumeChange", "The average volume of the last 3 bars over the average of the 100 bars before them.")
    End Sub

    '-----------------------------
    'CONSTANTS:
    '-----------------------------
    Private Const LONG_AVG As Short = 100
    ''' <summary>
    ''' These windows drive Transform's loops and its minimum bar; TransformAll and Plot write the 3
    ''' as a literal in LONG_AVG + 3 rather than using SHORT_AVG.
    ''' </summary>
    Private Const SHORT_AVG As Short = 3

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Const sPROCEDURE_NAME As String = "DisplayName"
            Dim sNativeStack As String = String.Empty

            Try
                '+++ VB/Rig Begin Push +++
                DisplayName = TL("Volume Change")
                '--- VB/Rig End Pop ---
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' The getter's Try block is empty, so it returns 0 for every index, and the setter discards
    ''' the value.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Const sPROCEDURE_NAME As String = "Parameter"
            Dim sNativeStack As String = String.Empty

            Try
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal Value As Single)
        End Set
    End Property
    ''' <summary>
    ''' Both thresholds are 0.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Const sPROCEDURE_NAME As String = "PositiveThreshold"
            Dim sNativeStack As String = String.Empty

            Try
                '+++ VB/Rig Begin Push +++
                PositiveThreshold = 0
                '--- VB/Rig End Pop ---
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property
    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Const sPROCEDURE_NAME As String = "NegativeThreshold"
            Dim sNativeStack As String = String.Empty

            Try
                '+++ VB/Rig Begin Push +++
                NegativeThreshold = 0
                '--- VB/Rig End Pop ---
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Const sPROCEDURE_NAME As String = "Transform"
        Dim sNativeStack As String = String.Empty

        Try
            '---------------------------------------------------------------------------
            ' Purpose: RECENT_SUM_Threee(3) / SIMPSUM(0, 100)
            '---------------------------------------------------------------------------
            '+++ VB/Rig Begin Push +++
            fValue = 0
            '--- VB/Rig End Pop ---

            Dim avVolume() As Single
            ' Holds the sum, then the mean, of the 100 volumes ending three bars before lRec.
            Dim adLRecMinus103 As Double  ' there are 103 recs before lRecA.
            Dim adSumVolume As Single
            Dim lRpA As Integer


            ' The long window reaches back to lRec - 102, so any lRec of 104 or less is rejected
            ' and the first bar computed is 105.
            If lRec <= (LONG_AVG + SHORT_AVG + 1) Then
                '+++ VB/Rig Begin Push +++
                Transform = False
                '--- VB/Rig End Pop ---
                Exit Function
            End If

            ' Always 3, whatever the periodicity.
            Dim nFullScale As Single = GetFullScale(oDP.Periodicity, oDP.Compression)

            avVolume = oDP.ArrVolume()

            adLRecMinus103 = 0
            ' With lRec = 200 this sums bars 98 through 197, stopping just before the short
            ' window.
            For lRpA = (lRec - SHORT_AVG) - LONG_AVG + 1 To lRec - SHORT_AVG
                adLRecMinus103 = adLRecMinus103 + avVolume(lRpA)
            Next lRpA
            adLRecMinus103 = adLRecMinus103 / LONG_AVG

            adSumVolume = 0
            ' Bars lRec - 2 to lRec, each divided by 3 as it is added, so the sum is already the
            ' mean. Example: volumes 300, 300, 300 against a long mean of 150 give 2, and 2 / 3 ≈
            ' 0.667.
            For lRpA = lRec - (SHORT_AVG - 1) To lRec
                adSumVolume = adSumVolume + avVolume(lRpA) / SHORT_AVG
            Next lRpA
            ' A zero long mean, as from 100 bars with no volume, yields 0 instead of an infinite
            ' or undefined ratio.
            If adLRecMinus103 = 0 Then
                fValue = 0
            Else
                fValue = (adSumVolume / adLRecMinus103) / nFullScale
            End If

            ' The ghost value comes from a recursive call on bar lRec - BARS_BACK with ghost
            ' calculation off, writing into fGhostValue; if that bar is too early, the call zeroes
            ' it and returns False.
            If bCalculateMaxValue Then
                '+++ VB/Rig Begin Push +++
                Transform(oDP, oIndicators, lRec - BARS_BACK, False, dLastTick, fGhostValue, Nothing)
                '--- VB/Rig End Pop ---
            Else
                fGhostValue = 0
            End If
            '+++ VB/Rig Begin Push +++
            Transform = True
            '--- VB/Rig End Pop ---

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Const sPROCEDURE_NAME As String = "TransformAll"
        Dim sNativeStack As String = String.Empty

        Try

            Dim avShortMvgAvg() As Single
            Dim avLongMvgAvg() As Single
            Dim lRecNum As Integer
            Dim nFullScale As Single = GetFullScale(oDP.Periodicity, oDP.Compression)
            Dim avVolume() As Single

            avVolume = oDP.ArrVolume()

            ' Both averages span all NumRec bars of volume; a False from either makes TransformAll
            ' fail, so Plot draws nothing.
            If oIndicators.indSimpleMovAvg(0, oDP.NumRec, avVolume, LONG_AVG, avLongMvgAvg) = False Then
                '+++ VB/Rig Begin Push +++
                TransformAll = False
                '--- VB/Rig End Pop ---
                Exit Function
            End If

            If oIndicators.indSimpleMovAvg(0, oDP.NumRec, avVolume, SHORT_AVG, avShortMvgAvg) = False Then
                '+++ VB/Rig Begin Push +++
                TransformAll = False
                '--- VB/Rig End Pop ---
                Exit Function
            End If

            ' Entries before index 103, and any with a zero long average, keep the 0 that ReDim
            ' gives them.
            ReDim afValues(oDP.NumRec - 1)
            For lRecNum = LONG_AVG + 3 To oDP.NumRec - 1
                ' Reads the long average three bars back, matching Transform, which ends its long
                ' window at lRec - 3; starting the loop at 103 keeps that index at 100 or above.
                If avLongMvgAvg(lRecNum - 3) <> 0 Then
                    afValues(lRecNum) = (avShortMvgAvg(lRecNum) / avLongMvgAvg(lRecNum - 3)) / nFullScale
                End If
            Next lRecNum

            '+++ VB/Rig Begin Push +++
            TransformAll = True
            '--- VB/Rig End Pop ---

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase)
        Const sPROCEDURE_NAME As String = "Plot"
        Dim sNativeStack As String = String.Empty

        Try
            Dim afValue() As Single

            If Not TransformAll(oDP, oIndicators, afValue) Then
                Exit Sub
            Else
                oPlot.PlotFullScaleAuto(afValue, afValue)
                ' Plotting starts at the same index, 103, where TransformAll begins filling
                ' values.
                oPlot.PlotFullIndicator(LONG_AVG + 3, oDP.NumRec - 1, afValue, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValue, afValue)

            End If

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)

            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Ignores both arguments and returns 3 for every periodicity, so every output is the raw
    ''' volume ratio divided by 3.
    ''' </summary>
    Private Function GetFullScale(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Single
        Return (3.0!)
    End Function

End Class
