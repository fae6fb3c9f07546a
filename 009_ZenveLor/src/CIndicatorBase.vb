' CIndicatorBase is the abstract base for indicators, built on CPlottableBase and implementing
' INSIndicator. Its interface entry points cast the INS-typed arguments to concrete base classes,
' run AdjustDP on the data provider first, and call the abstract GetEntryFilterData or Plot only
' when that succeeds. The indicator type and signals flag are set by derived classes through
' InitializeIndicator. GetHashCode builds its value from ToString, the parameter values and the
' symbol.
Imports System.Runtime.InteropServices

#Region " INDICATOR "
Partial Public MustInherit Class CIndicatorBase
    Inherits CPlottableBase
    Implements INSIndicator

#Region "COMMON"
    Private mnIndicatorType As enuIndicatorType
    Private mbSeparate As Boolean

    ''' <summary>
    ''' Fills the long and short arrays; bSeperateArrays is ByRef, so the implementation can tell
    ''' the caller whether both arrays carry separate data.
    ''' </summary>
    Public MustOverride Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
    Public MustOverride Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)

    ''' <summary>
    ''' Protected, so only derived indicators set their type and signals-based flag.
    ''' </summary>
    Protected Sub InitializeIndicator(nIndiType As enuIndicatorType, bSignalsBased As Boolean)
        mnIndicatorType = nIndiType
        mbSignalsBased = bSignalsBased
    End Sub

    ''' <summary>
    ''' Shorthand for an indicator that is not signals-based.
    ''' </summary>
    Protected Sub InitializeIndicator(nIndiType As enuIndicatorType)
        InitializeIndicator(nIndiType, False)
    End Sub
#End Region

#Region "NONCOMMON"
    ''' <summary>
    ''' Two indicators hash equal when ToString, every parameter value in index order and the symbol
    ''' give the same concatenated text. If an exception is caught, the result stays at 0.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer
            Dim s As String = Me.ToString()
            For i = 0 To NumParameters() - 1
                s &= ParameterValue(i)
            Next i

            ' A Nothing or all-blank symbol adds nothing, so it hashes the same as having no
            ' symbol.
            If Not (Symbol Is Nothing) AndAlso Symbol.Trim.Length > 0 Then
                s &= Symbol
            End If

            GetHashCode = s.GetHashCode()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Property SeparateArrays As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SeparateArrays = mbSeparate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(Value As Boolean)

            mbSeparate = Value

        End Set
    End Property

    ''' <summary>
    ''' If AdjustDP fails, the result is False and the ByRef arrays and flag are left as the caller
    ''' passed them.
    ''' </summary>
    Private Function GetEntryFilterData(oDP As INSDP, oIndicators As INSIndicatorLib, ByRef afLongIndicator As Single(), ByRef afShortIndicator As Single(), ByRef bSeperateArrays As Boolean) As Boolean Implements INSIndicator.GetEntryFilterData
        Dim oCompositeMaxDP As CNSDPBase = CType(oDP, CNSDPBase)
        Dim bOk As Boolean
        bOk = AdjustDP(oCompositeMaxDP)
        If Not bOk Then
            GetEntryFilterData = False
            Exit Function
        End If

        GetEntryFilterData = GetEntryFilterData(oCompositeMaxDP, CType(oIndicators, CIndicatorLibBase), afLongIndicator, afShortIndicator, bSeperateArrays)

    End Function

    ''' <summary>
    ''' On a failed AdjustDP nothing is plotted and nothing is reported back to the caller.
    ''' </summary>
    Private Sub Plot(oDP As INSDP, oIndicators As INSIndicatorLib, oPlot As IOTSystemPlot, oSignals As INSVoteLine) Implements INSIndicator.Plot
        Dim oCompositeMaxDP As CNSDPBase = CType(oDP, CNSDPBase)
        Dim bOk As Boolean
        bOk = AdjustDP(oCompositeMaxDP)
        If Not bOk Then
            Exit Sub
        End If

        Plot(oCompositeMaxDP, CType(oIndicators, CIndicatorLibBase), CType(oPlot, CSystemPlotExBase), CType(oSignals, CVoteLineBase))

    End Sub

    Public ReadOnly Property IndicatorType As enuIndicatorType Implements INSIndicator.IndicatorType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndicatorType = mnIndicatorType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' NotOverridable, so every derived indicator reports enuPlotTypeIndicator.
    ''' </summary>
    Public NotOverridable Overrides ReadOnly Property PlotType As enuPlotType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                PlotType = enuPlotType.enuPlotTypeIndicator
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
#End Region

End Class
#End Region
