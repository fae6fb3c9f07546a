' Exposes a chart template's display settings (target overlays, projections, trade-scope colours
' and thresholds, scale and signal options) as COM-visible properties, each backed by a private
' m-prefixed field. Every getter only copies its field out, inside a Try whose exception filter
' hands the native exception pointers to FilterNativeException and, when that filter accepts,
' reports through LogError. Most setters compare the incoming value with the field and OR the
' result into mbDirty, so the flag accumulates changes and nothing here clears it. TradeScope and
' SymbolTradeScope also call Refresh on every assignment. PlotVotedSignals,
' VotedSignalSizeMultiplier and ShowStops act only on a real change and then redraw through
' DisplayVotedSignals or DisplayStops.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternEngine110
Imports VTProcess110
Imports VelnoMex
Imports VTVotingEngine110
Imports ZenveLor.modOTError

<Microsoft.VisualBasic.ComClass("B1AC455E-5B64-4025-B200-9DCE6F491C37", "758C7A6D-7A8D-41F1-96A6-45DD0F0F1BC6", "E7C116D3-5438-4557-8B6E-77F74A7C33F3")> Partial Public Class CChartTemplate
    Implements ZenveLor.IOTVBAScriptNotify
    Implements ZenveLor.IChartTemplate
    Implements System.IDisposable

    ''' <summary>
    ''' Assigning this only records a change in mbDirty; no redraw is triggered here, unlike
    ''' TradeScope or PlotVotedSignals.
    ''' </summary>
    Public Property ShowTargetCycles As Boolean
        Get
            ' Declared outside the Try because a variable declared inside the Try block is not in
            ' scope in the When clause or the Catch body, and both use it.
            Dim sExceptionInfo As String = String.Empty

            ' The When filter runs before the stack unwinds, which is why
            ' Marshal.GetExceptionPointers can still return this exception's pointers when it is
            ' passed to FilterNativeException.
            Try

                ' If an exception is caught, the getter returns False, because the property's
                ' return variable is never assigned on that path.
                ShowTargetCycles = mbShowTargetCycles

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                ' VB fills Err() when the Catch is entered, so Number and Description describe ex;
                ' the native text is appended below the managed stack trace under its own heading.
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(ByVal bShowTargetCycles As Boolean)
            ' Example: with mbDirty False and the field False, assigning True makes mbDirty True;
            ' assigning False again afterwards leaves mbDirty True, since the OR can set the flag
            ' but never clear it.
            mbDirty = mbDirty Or (bShowTargetCycles <> mbShowTargetCycles)
            mbShowTargetCycles = bShowTargetCycles
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter follow the same pattern as ShowTargetCycles; a change is only flagged,
    ''' not drawn.
    ''' </summary>
    Public Property ShowTargetProjection() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                ShowTargetProjection = mbShowTargetProjection

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bShowTargetProjection As Boolean)
            ' Reassigning the current value ORs in False, so mbDirty keeps whatever it already
            ' held.
            mbDirty = mbDirty Or (bShowTargetProjection <> mbShowTargetProjection)
            mbShowTargetProjection = bShowTargetProjection
        End Set
    End Property

    ''' <summary>
    ''' Like the other target options, the setter records a change only; nothing here redraws the
    ''' chart.
    ''' </summary>
    Public Property ShowTargetRuleOfEights() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                ShowTargetRuleOfEights = mbShowTargetRuleOfEights

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bShowTargetRuleOfEights As Boolean)
            mbDirty = mbDirty Or (bShowTargetRuleOfEights <> mbShowTargetRuleOfEights)
            mbShowTargetRuleOfEights = bShowTargetRuleOfEights
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including zero and negatives, because the setter does no range
    ''' check.
    ''' </summary>
    Public Property HorizontalProjection() As Integer
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                HorizontalProjection = mnHorizontalProjection

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(nHorizontalProjection As Integer)
            ' Integer comparison is exact, so only a different number marks the template dirty.
            mbDirty = mbDirty Or (nHorizontalProjection <> mnHorizontalProjection)
            mnHorizontalProjection = nHorizontalProjection
        End Set
    End Property

    ''' <summary>
    ''' A Single setting with no range check, compared exactly, so 0.5 and 0.50000006 count as
    ''' different values.
    ''' </summary>
    Public Property VerticalProjection() As Single
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                VerticalProjection = mfVerticalProjection

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(fVerticalProjection As Single)
            ' In VB a comparison involving NaN makes <> True, so assigning NaN sets mbDirty on
            ' every assignment, even when the field already holds NaN.
            mbDirty = mbDirty Or (fVerticalProjection <> mfVerticalProjection)
            mfVerticalProjection = fVerticalProjection
        End Set
    End Property

    ''' <summary>
    ''' One of the two setters that refresh immediately: the display is rebuilt on every assignment,
    ''' not just on a change.
    ''' </summary>
    Public Property TradeScope As String
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScope = msTradeScope

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(sTradeScope As String)
            ' VB string comparison treats Nothing and an empty string as equal, so switching
            ' between them does not mark the template dirty.
            mbDirty = mbDirty Or (msTradeScope <> sTradeScope)
            msTradeScope = sTradeScope
            ' Refresh is called after the new scope is stored, so anything it reads from
            ' msTradeScope sees the new value; it runs even when the value did not change.
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Like TradeScope, assignment triggers Refresh unconditionally, so setting both properties in
    ''' a row refreshes twice.
    ''' </summary>
    Public Property SymbolTradeScope As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                SymbolTradeScope = mbSymbolTradeScope

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(bSymbolTradeScope As Boolean)
            mbDirty = mbDirty Or (mbSymbolTradeScope <> bSymbolTradeScope)
            mbSymbolTradeScope = bSymbolTradeScope
            ' Called after mbSymbolTradeScope is updated, so the refresh works from the new
            ' setting.
            Refresh()
        End Set
    End Property

    ''' <summary>
    ''' The three trade-scope colours are plain Integers with no validation; any value is stored as
    ''' given.
    ''' </summary>
    Public Property TradeScopeLowColor() As Integer
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopeLowColor = mnTradeScopeLowColor

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(nTradeScopeLowColor As Integer)
            ' Only a different colour value marks the template dirty; nothing redraws until
            ' something else refreshes.
            mbDirty = mbDirty Or (nTradeScopeLowColor <> mnTradeScopeLowColor)
            mnTradeScopeLowColor = nTradeScopeLowColor
        End Set
    End Property

    Public Property TradeScopeMiddleColor() As Integer
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopeMiddleColor = mnTradeScopeMiddleColor

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(nTradeScopeMiddleColor As Integer)
            mbDirty = mbDirty Or (nTradeScopeMiddleColor <> mnTradeScopeMiddleColor)
            mnTradeScopeMiddleColor = nTradeScopeMiddleColor
        End Set
    End Property

    ''' <summary>
    ''' The setter neither checks this colour against the low and middle colours nor changes them.
    ''' </summary>
    Public Property TradeScopeHighColor() As Integer
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopeHighColor = mnTradeScopeHighColor

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(nTradeScopeHighColor As Integer)
            mbDirty = mbDirty Or (nTradeScopeHighColor <> mnTradeScopeHighColor)
            mnTradeScopeHighColor = nTradeScopeHighColor
        End Set
    End Property

    ''' <summary>
    ''' The three colour thresholds are independent Singles; the setters do not require low ≤ middle
    ''' ≤ high.
    ''' </summary>
    Public Property TradeScopeLowColorValue() As Single
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopeLowColorValue = mfTradeScopeLowColorValue

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(fTradeScopeLowColorValue As Single)
            ' Exact Single comparison: a value that differs only in the last bit still sets
            ' mbDirty.
            mbDirty = mbDirty Or (fTradeScopeLowColorValue <> mfTradeScopeLowColorValue)
            mfTradeScopeLowColorValue = fTradeScopeLowColorValue
        End Set
    End Property

    Public Property TradeScopeMiddleColorValue() As Single
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopeMiddleColorValue = mfTradeScopeMiddleColorValue

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(fTradeScopeMiddleColorValue As Single)
            ' Setting middle above high, or below low, is accepted and stored unchanged.
            mbDirty = mbDirty Or (fTradeScopeMiddleColorValue <> mfTradeScopeMiddleColorValue)
            mfTradeScopeMiddleColorValue = fTradeScopeMiddleColorValue
        End Set
    End Property

    Public Property TradeScopeHighColorValue() As Single
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopeHighColorValue = mfTradeScopeHighColorValue

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(fTradeScopeHighColorValue As Single)
            ' As with the other thresholds, no redraw happens here; only mbDirty records the
            ' change.
            mbDirty = mbDirty Or (fTradeScopeHighColorValue <> mfTradeScopeHighColorValue)
            mfTradeScopeHighColorValue = fTradeScopeHighColorValue
        End Set
    End Property

    ''' <summary>
    ''' No bounds check; a negative margin is stored and flagged like any other change.
    ''' </summary>
    Public Property HorizontalMargin() As Integer
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                HorizontalMargin = mnHorizontalMargin

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(nHorizontalMargin As Integer)
            mbDirty = mbDirty Or (nHorizontalMargin <> mnHorizontalMargin)
            mnHorizontalMargin = nHorizontalMargin
        End Set
    End Property

    ''' <summary>
    ''' A change is flagged in mbDirty only; the scale itself is not recomputed by this setter.
    ''' </summary>
    Public Property AdjustVerticalScale() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                AdjustVerticalScale = mbAdjustVerticalScale

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bAdjustVerticalScale As Boolean)
            mbDirty = mbDirty Or (bAdjustVerticalScale <> mbAdjustVerticalScale)
            mbAdjustVerticalScale = bAdjustVerticalScale
        End Set
    End Property

    ''' <summary>
    ''' Switching historical plotting on or off only marks the template dirty; it does not redraw by
    ''' itself.
    ''' </summary>
    Public Property TradeScopePlotHistorical() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                TradeScopePlotHistorical = mbTradeScopePlotHistorical

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(bTradeScopePlotHistorical As Boolean)
            mbDirty = mbDirty Or (bTradeScopePlotHistorical <> mbTradeScopePlotHistorical)
            mbTradeScopePlotHistorical = bTradeScopePlotHistorical
        End Set
    End Property


    ''' <summary>
    ''' A boolean display toggle that follows the record-only pattern.
    ''' </summary>
    Public Property ShowBidAsk() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                ShowBidAsk = mbShowBidAsk

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bShowBidAsk As Boolean)
            mbDirty = mbDirty Or (bShowBidAsk <> mbShowBidAsk)
            mbShowBidAsk = bShowBidAsk
        End Set
    End Property

    ''' <summary>
    ''' Toggling the log scale changes no plotted data here; the setter only stores the flag and
    ''' records the change.
    ''' </summary>
    Public Property LogScale() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                LogScale = mbLogScale

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bLogScale As Boolean)
            mbDirty = mbDirty Or (bLogScale <> mbLogScale)
            mbLogScale = bLogScale
        End Set
    End Property

    ''' <summary>
    ''' Moving the scale between sides only updates the flag and mbDirty.
    ''' </summary>
    Public Property ScaleAtLeft() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                ScaleAtLeft = mbScaleAtLeft

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bScaleAtLeft As Boolean)
            mbDirty = mbDirty Or (bScaleAtLeft <> mbScaleAtLeft)
            mbScaleAtLeft = bScaleAtLeft
        End Set
    End Property

    ''' <summary>
    ''' Offset in pixels with no range check; zero and negative values are stored as given.
    ''' </summary>
    Public Property DateScalePixelOffset() As Integer
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                DateScalePixelOffset = mnDateScalePixelOffset

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(nDateScalePixelOffset As Integer)
            mbDirty = mbDirty Or (nDateScalePixelOffset <> mnDateScalePixelOffset)
            mnDateScalePixelOffset = nDateScalePixelOffset
        End Set
    End Property

    ''' <summary>
    ''' Visibility of signals is tracked differently from the other settings, as the setter shows.
    ''' </summary>
    Public Property SignalsVisible() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                SignalsVisible = mbSignalsVisible

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bSignalsVisible As Boolean)
            ' This setter leaves mbDirty unchanged, so toggling visibility alone does not mark the
            ' template as modified, and it triggers no redraw.
            mbSignalsVisible = bSignalsVisible
        End Set
    End Property

    ''' <summary>
    ''' A setting that redraws voted signals immediately when it actually changes.
    ''' </summary>
    Public Property PlotVotedSignals() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                PlotVotedSignals = mbPlotVotedSignals

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(bPlotVotedSignals As Boolean)
            ' The If makes reassigning the current value a no-op, so DisplayVotedSignals is not
            ' called needlessly; mbDirty can be set to True outright because this branch already
            ' proves a change.
            If mbPlotVotedSignals <> bPlotVotedSignals Then
                mbDirty = True
                mbPlotVotedSignals = bPlotVotedSignals
                ' Called after the field is stored, so any read of mbPlotVotedSignals during the
                ' redraw sees the new value.
                DisplayVotedSignals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Scales how voted signals are drawn; there is no range check, so zero or negative multipliers
    ''' are stored as given.
    ''' </summary>
    Public Property VotedSignalSizeMultiplier() As Single
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                VotedSignalSizeMultiplier = mfVotedSignalSizeMultiplier

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(fVotedSignalsSizeMultiplier As Single)
            ' Because VB's <> is True when either side is NaN, assigning NaN passes this check
            ' every time and repeats the redraw.
            If mfVotedSignalSizeMultiplier <> fVotedSignalsSizeMultiplier Then
                mbDirty = True
                mfVotedSignalSizeMultiplier = fVotedSignalsSizeMultiplier
                ' Redraws voted signals with the new multiplier right away, and only after a real
                ' change.
                DisplayVotedSignals()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like PlotVotedSignals, this setting redraws at once, but only when the value changes.
    ''' </summary>
    Public Property ShowStops() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                ShowStops = mbShowStops

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get

        Set(bShowStops As Boolean)
            If mbShowStops <> bShowStops Then
                mbDirty = True
                mbShowStops = bShowStops
                ' DisplayStops is called after mbShowStops is updated, so it sees the new choice,
                ' whether stops are being shown or hidden.
                DisplayStops()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike ShowStops, a change is only recorded in mbDirty, with no immediate redraw.
    ''' </summary>
    Public Property ShowReinforcedSignals() As Boolean
        Get
            Dim sExceptionInfo As String = String.Empty

            Try

                ShowReinforcedSignals = mbShowReinforcedSignals

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)
                LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

            End Try
        End Get
        Set(bShowReinforcedSignals As Boolean)
            ' Example: if mbDirty is already True, assigning the current value keeps it True; if
            ' mbDirty is False, only a different value sets it.
            mbDirty = mbDirty Or (bShowReinforcedSignals <> mbShowReinforcedSignals)
            mbShowReinforcedSignals = bShowReinforcedSignals
        End Set
    End Property

End Class
