''' <summary>
''' Indicator whose per-bar value is the base-10 log of the mean of volume times close over the
''' 15 bars before the requested record.
''' </summary>
<Microsoft.VisualBasic.ComClass("F6301A8F-4A63-49A6-B5B4-E0CCBED8E2BA", "FB640C1F-C507-4D91-BF98-DEEA407290EB")> _
Public Class CMeasureAvgVolumePrice
    Inherits ZenveLor.CMeasurementBase

    Public Sub New()
        InitializeDescription("Average Volume*Price", "AvgVolumePrice", "The mean of volume times close over the 15 bars before the bar.")
    End Sub

#Region "Member Variables and Constants"
    ''' <summary>
    ''' Window length and also the divisor of the sum. The window ends one bar before the requested
    ''' record, so changing this moves both the first computable record and the average.
    ''' </summary>
    Const AVGPERIODS As Integer = 15

    Private moPicture As ZenveLor.IOTPicture
    Private moDP As ZenveLor.IOTDP
    Private mlScale As Integer
#End Region

    '=========================================================================
    ' Public interface
    '=========================================================================

    Public Overrides ReadOnly Property DisplayName() As String
        Get
            ' The Catch filter decides whether the exception is caught. When it is, the text in
            ' sNativeExceptionInfo is appended to the logged stack, and the getter returns
            ' Nothing.
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                DisplayName = ZenveLor.modLocalize.TL("Average Volume*Price")
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Takes no parameters. The getter assigns nothing, so it returns 0 for any index, and the
    ''' setter discards the value.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
        End Set
    End Property

    ''' <summary>
    ''' A fixed level of 0.25 on the log10 output of Transform, paired with -0.25 for the negative
    ''' side. Neither level depends on the data.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                PositiveThreshold = 0.25
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                NegativeThreshold = -0.25
            Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                              e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
            End Try
        End Get

    End Property

    Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                        ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, _
                                        ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            fValue = 0
            fGhostValue = 0

            Dim lStartRec As Integer

            ' Worked example: lRec = 20 gives lStartRec = 20 - 1 - 14 = 5. The loop then covers
            ' records 5 to 19, exactly 15 bars, and leaves out the bar lRec itself.
            lStartRec = lRec - 1 - (AVGPERIODS - 1)

            ' Records 0 to 14 lack a full window. Leaving here returns False, with fValue and
            ' fGhostValue already zeroed.
            If lStartRec < 0 Then Exit Function

            Dim afClose() As Single
            Dim afVol() As Single
            Dim lTemp As Integer

            afClose = oDP.ArrClose
            afVol = oDP.ArrVolume

            ' The running sum and the result are held in Single, so large volume×close products
            ' accumulate at single precision.
            Dim nItera As Single

            nItera = 0
            For lTemp = lStartRec To lRec - 1
                nItera = nItera + (afVol(lTemp) * afClose(lTemp))
            Next

            nItera = nItera / AVGPERIODS
            ' If every product in the window is zero, Log10(0) gives negative infinity, and CSng
            ' keeps it. A negative mean gives NaN.
            nItera = CSng(Math.Log10(CDbl(nItera)))

            ' Only fValue carries a result. fGhostValue stays 0 whatever bCalculateMaxValue is.
            fValue = nItera

            Transform = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Fills afValues with one entry per record, each the plain volume×close of that same bar. It
    ''' does no windowing, averaging or logarithm.
    ''' </summary>
    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, _
                                            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                            ByRef afValues() As Single) As Boolean

        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' An empty or negative record count returns False and leaves afValues untouched.
            If oDP.NumRec <= 0 Then Exit Function

            Dim lTemp As Integer
            Dim afClose() As Single
            Dim afVol() As Single

            afVol = oDP.ArrVolume
            afClose = oDP.ArrClose
            ' Sizing to NumRec gives one output per record. ArrVolume and ArrClose are read up to
            ' index NumRec - 1, so each must hold at least that many entries.
            ReDim afValues(oDP.NumRec - 1)

            For lTemp = 0 To oDP.NumRec - 1
                afValues(lTemp) = (afVol(lTemp) * afClose(lTemp))
            Next

            TransformAll = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                              ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim sNativeExceptionInfo As String = String.Empty
        Try

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, _
                                          e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeExceptionInfo, False)
        End Try

    End Sub

#Region "Calculation Functions"

    ''' <summary>
    ''' Adds 1.5 to the full scale that CMeasureAvgVolume returns for the same period.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        GetFullScale = CMeasureAvgVolume.GetFullScale(oPeriod) + 1.5F
    End Function
#End Region

End Class
