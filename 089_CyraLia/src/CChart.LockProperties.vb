' Exposes the chart's lock switches, lock-button visibility flags and display options as
' properties of the partial CChart class. Each getter reads its backing field inside a Try. The
' exception filter passes the native exception pointers to FilterNativeException, and LogError
' records whatever the filter accepts. Each setter stores the value and calls SetDirty with a tag
' naming what changed. LockZoom and LockTimeFrame do more: LockZoom saves the timeframe lock when
' zoom is unlocked and restores it on relock, raising MouseWheelZoomReset and SetTimeframe.
' LockTimeFrame re-initializes the chart at the global main periodicity and compression when it is
' released.
Imports VTPatternEngine110
Imports VTIndicators110
Imports ZenveLor
Imports VTUIControls110
Imports VTProcess110
Imports VelnoMex
Imports System.Collections.Generic
Imports VTGraphs110
Imports System.Runtime.InteropServices

Partial Public Class CChart
    Implements ZenveLor.IGalmeLia
    Implements ZenveLor.IOTGraph
    Implements ZenveLor.IOTDataNotify
    Implements ZenveLor.IOTAnalyzeNotify
    Implements ZenveLor.IOTGraphNotify
    Implements ZenveLor.IOTPicture
    Implements ZenveLor.IOTGraphManager
    Implements System.IDisposable
    ''' <summary>
    ''' Groups an interaction type with a window handle held as an Integer and an untyped object.
    ''' Being a Structure, it is copied on assignment, so changing a copy leaves the original
    ''' untouched.
    ''' </summary>
    Private Structure InteractionData
        Dim nContext As enuInteractionType
        Dim hWnd As Integer
        Dim lpObject As Object
    End Structure


    ''' <summary>
    ''' Pairs an Integer extension with a date. A default instance holds zero and Date's minimum
    ''' value, not Nothing.
    ''' </summary>
    Private Structure CalendarHit
        Dim lExtension As Integer
        Dim dtDate As Date
    End Structure
    ''' <summary>
    ''' Holds an index and a trend type together with the CTrendSerie they were taken from, so all
    ''' three travel as one value.
    ''' </summary>
    Private Structure TrendHit
        Dim lIndex As Integer
        Dim nType As enuTrendType
        Dim TrendSerie As CTrendSerie
    End Structure


    ''' <summary>
    ''' Identifies a point by series number and index within that series. Both default to zero,
    ''' which is also a valid-looking position, so a default instance cannot be told apart from a
    ''' real hit at series 0, index 0.
    ''' </summary>
    Private Structure LineHit
        Dim nSerie As Integer
        Dim lIndex As Integer
    End Structure


    Private mlNumBars As Integer
    Private mfBarWidth As Single
    Private mrcPriceRegion As Rectangle
    Private mrcDateRegion As Rectangle
    Private moPriceScale As PriceScale
    Private moDateScale As DateScale

    Private moDrawing As DrawingTools

    ''' <summary>
    ''' A default instance has bValid False, an empty Rectangle and oChart Nothing. Check bValid
    ''' before reading the region or chart.
    ''' </summary>
    Private Structure LegendInfoType
        Dim rcSourceRegion As Rectangle
        Dim bValid As Boolean
        Dim oChart As CyraLia.CChart
    End Structure

    Private moPanel As CyraLia.CChartPanel
    Private moStateInfo As CChartStateInfo

    Private mbOriginalTF As Boolean
    Private mnOrigMarginPct As Integer
    Private mnOrigZoneWidth As Integer

    ''' <summary>
    ''' With no explicit values, the members number from zero: NONE is 0, UP 1, DOWN 2 and FIXED 3.
    ''' </summary>
    Private Enum enuReScaleDirBehaviour
        NONE
        UP
        DOWN
        FIXED
    End Enum

    ''' <summary>
    ''' Starts as NONE, the enumeration's zero value, until something assigns it.
    ''' </summary>
    Private mnRescaleBehaviour As enuReScaleDirBehaviour

    ''' <summary>
    ''' Read-only, with no setter. The getter pattern used throughout runs the When clause before
    ''' the stack unwinds, which is why Marshal.GetExceptionPointers can still be read there. If the
    ''' filter returns False the exception propagates unchanged. If it returns True, LogError gets
    ''' the managed stack with the native details appended, and the getter returns its type's
    ''' default value.
    ''' </summary>
    Public ReadOnly Property ColorCrossHairs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ColorCrossHairs = mlColorCrossHairs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The setter has no change check: it stores the value and marks the chart dirty with the
    ''' "ShowBidAsk" tag even when the new value equals the old one.
    ''' </summary>
    Public Property ShowBidAsk() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowBidAsk = mbShowBidAsk
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bShowBidAsk As Boolean)
            mbShowBidAsk = bShowBidAsk
            SetDirty("ShowBidAsk")
        End Set
    End Property

    ''' <summary>
    ''' Stores the stdole.Font reference exactly as passed, Nothing included. The chart and the
    ''' caller then share one font object, so later edits through the caller's reference show up
    ''' here too.
    ''' </summary>
    Public Property Font() As stdole.Font
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Font = moFont
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oFont As stdole.Font)
            moFont = oFont
            SetDirty("Font")
        End Set
    End Property

    Public Property ScaleAtLeft() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ScaleAtLeft = mbScaleAtLeft
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bScaleAtLeft As Boolean)
            ' In Lite mode the requested value is ignored and the scale stays on the right. For
            ' example, setting True in Lite leaves mbScaleAtLeft False, yet SetDirty below still
            ' runs in both modes.
            If goGlobals.Mode = ZenveLor.enuMode.Lite Then
                mbScaleAtLeft = False
            Else
                mbScaleAtLeft = bScaleAtLeft
            End If
            SetDirty("ScaleAtLeft")
        End Set
    End Property

    ''' <summary>
    ''' Plain flag: the getter returns mbSignalsVisible, and the setter stores it and tags the
    ''' change "SignalsVisible".
    ''' </summary>
    Public Property SignalsVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SignalsVisible = mbSignalsVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bSignalsVisible As Boolean)
            mbSignalsVisible = bSignalsVisible
            SetDirty("SignalsVisible")
        End Set
    End Property

    Public Property TitlebarVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TitlebarVisible = mbTitlebarVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bTitlebarVisible As Boolean)
            mbTitlebarVisible = bTitlebarVisible
            SetDirty("TitlebarVisible")
        End Set
    End Property

    Public Property ShowReinforcedSignals() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ShowReinforcedSignals = mbShowReinforcedSignals
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bShowReinforcedSignals As Boolean)
            mbShowReinforcedSignals = bShowReinforcedSignals
            SetDirty("ShowReinforcedSignals")
        End Set
    End Property

    Public Property TemplateDropdownVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TemplateDropdownVisible = mbTemplateDropdownVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bTemplateDropdownVisible As Boolean)
            mbTemplateDropdownVisible = bTemplateDropdownVisible
            SetDirty("TemplateDropdownVisible")
        End Set
    End Property

    ''' <summary>
    ''' Same store-then-SetDirty shape as the other flags. Nothing else is recalculated here when
    ''' volume visibility changes.
    ''' </summary>
    Public Property VolumeVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                VolumeVisible = mbVolumeVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bVolumeVisible As Boolean)
            mbVolumeVisible = bVolumeVisible
            SetDirty("VolumeVisible")
        End Set
    End Property

    ''' <summary>
    ''' Read and written through mbMarkEarnings. The dirty tag passed by the setter is the string
    ''' shown, not the property name.
    ''' </summary>
    Public Property MarkEarnings() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MarkEarnings = mbMarkEarnings
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bMarkEarnings As Boolean)
            mbMarkEarnings = bMarkEarnings
            SetDirty("MarkEarning")
        End Set
    End Property

    Public Property LockZoomVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockZoomVisible = mbLockZoomVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockZoomVisible As Boolean)
            mbLockZoomVisible = bLockZoomVisible
            SetDirty("LockZoomVisible")
        End Set
    End Property

    Public Property LockTradeVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockTradeVisible = mbLockTradeVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bVisible As Boolean)
            mbLockTradeVisible = bVisible
            SetDirty("LockTradeVisible")
        End Set
    End Property

    ''' <summary>
    ''' The getter returns mbLockTrade in the usual guarded way.
    ''' </summary>
    Public Property LockTrade() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockTrade = mbLockTrade
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLock As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The setter both records the zoom lock and keeps a saved copy of the timeframe lock state.
    ''' That copy lets a later relock put back the periodicity and compression that were active when
    ''' zoom was released.
    ''' </summary>
    Public Property LockZoom() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockZoom = mbLockZoom
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockZoom As Boolean)
            ' Static locals in an instance member persist per CChart instance across calls. They
            ' start as False and the zero values, so the first lock ever made raises no
            ' SetTimeframe.
            Static bRestoreTimeFrame As Boolean
            Static nRestorePeriodicity As enuPeriodicity
            Static nRestoreCompression As Integer

            ' A real change is handled here. Assigning False while already unlocked matches
            ' neither branch and, since mbLockZoom stays False, does nothing at all.
            If mbLockZoom <> bLockZoom Then
                ' The snapshot is taken only when unlocking, and before mbLockZoom changes. It
                ' captures the timeframe lock, periodicity and compression that the relock path
                ' will restore.
                If Not bLockZoom Then
                    bRestoreTimeFrame = mbLockTimeFrame
                    nRestorePeriodicity = mnPeriodicity
                    nRestoreCompression = mnCompression
                End If
                mbLockZoom = bLockZoom
                SetDirty("LockZoom")
            ElseIf mbLockZoom AndAlso mbLockTimeFrame Then
                bRestoreTimeFrame = mbLockTimeFrame
                nRestorePeriodicity = mnPeriodicity
                nRestoreCompression = mnCompression
            End If
            ' Runs for a fresh lock and for a repeated True while locked. After an unlock
            ' mbLockZoom is False, so none of this executes.
            If mbLockZoom Then
                ' The date-scale adjustment is cleared first, so only the price scale, price
                ' offset and date offset decide the auto-scale lock. For example, with
                ' mfAdjustPriceScale 0.2 the result is False. With all three at zero it is True.
                mfAdjustDateScale = 0
                mbLockAutoScale = Not (mfAdjustPriceScale <> 0 OrElse mfAdjustPriceOffset <> 0 OrElse mfAdjustDateScale <> 0 OrElse mfAdjustDateOffset <> 0)
                ' Reads the MTCMouseWheel/MTZoom setting with a default of False. The
                ' multi-timeframe counter is reset to 0 only when the setting is on.
                If goGlobals.goIni.LoadData("MTCMouseWheel", "MTZoom", False) Then
                    mnMultiTimeframe = 0
                End If
                ' Events are suppressed once shutdown has begun, so listeners are not asked to
                ' redraw or change timeframe while the application is exiting.
                If Not goGlobals.ExitStarted Then
                    RaiseEvent MouseWheelZoomReset()
                End If
                ' Example: zoom locked with timeframe locked at compression 5, then unlocked,
                ' saving True and 5. On relock the saved True leads here: SetTimeframe is raised
                ' with the saved periodicity and 5, and the timeframe lock is set back on.
                If bRestoreTimeFrame Then
                    If Not goGlobals.ExitStarted Then
                        RaiseEvent SetTimeframe(nRestorePeriodicity, nRestoreCompression)
                    End If
                    ' Assigns the field directly instead of going through LockTimeFrame. The
                    ' Initialize call that setter makes on a change is therefore skipped here.
                    mbLockTimeFrame = bRestoreTimeFrame
                    SetDirty("LockZoom:Timeframe Restore")
                End If
            End If
        End Set
    End Property

    Public Property LockSymbolVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockSymbolVisible = mbLockSymbolVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockSymbolVisible As Boolean)
            mbLockSymbolVisible = bLockSymbolVisible
            SetDirty("LockSymbolVisible")
        End Set
    End Property

    Public Property LockTimeframeVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockTimeframeVisible = mbLockTimeframeVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockTimeframeVisible As Boolean)
            mbLockTimeframeVisible = bLockTimeframeVisible
            SetDirty("LockTimeframeVisible")
        End Set
    End Property

    ''' <summary>
    ''' The backing field is mbLockSynchVisible, whose name differs from the property's.
    ''' </summary>
    Public Property LockSynchronizationVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockSynchronizationVisible = mbLockSynchVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockSynchVisible As Boolean)
            mbLockSynchVisible = bLockSynchVisible
            SetDirty("LockSynchronizationVisible")
        End Set
    End Property

    ''' <summary>
    ''' Backed by mbLockGroupVisible. The setter only stores and marks dirty.
    ''' </summary>
    Public Property GroupLockVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                GroupLockVisible = mbLockGroupVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bGroupLockVisible As Boolean)
            mbLockGroupVisible = bGroupLockVisible
            SetDirty("GroupLockVisible")
        End Set
    End Property

    ''' <summary>
    ''' This visibility flag is separate from mbLockAutoScale, which the LockZoom setter recomputes.
    ''' Changing one does not touch the other.
    ''' </summary>
    Public Property AutoScaleLockVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AutoScaleLockVisible = mbLockAutoScaleVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bAutoScaleLockVisible As Boolean)
            mbLockAutoScaleVisible = bAutoScaleLockVisible
            SetDirty("AutoScaleLockVisible")
        End Set
    End Property

    ''' <summary>
    ''' Unlike LockTimeFrame, the setter neither checks for a change nor reloads any data. It only
    ''' stores the flag and marks the chart dirty.
    ''' </summary>
    Public Property LockSymbol() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockSymbol = mbLockSymbol
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockSymbol As Boolean)
            mbLockSymbol = bLockSymbol
            SetDirty("LockSymbol")
        End Set
    End Property

    ''' <summary>
    ''' Stores any enuLockType value without checking it against the defined members.
    ''' </summary>
    Public Property LockType() As ZenveLor.enuLockType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockType = mnLockType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nLockType As ZenveLor.enuLockType)
            mnLockType = nLockType
            SetDirty("LockType")
        End Set
    End Property

    ''' <summary>
    ''' The setter acts only on a real change, so assigning the current value neither marks the
    ''' chart dirty nor re-initializes it.
    ''' </summary>
    Public Property LockTimeFrame() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockTimeFrame = mbLockTimeFrame
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockTimeFrame As Boolean)
            If mbLockTimeFrame <> bLockTimeFrame Then
                mbLockTimeFrame = bLockTimeFrame
                SetDirty("LockTimeFrame")
                ' Releasing the lock rebuilds the chart from moRTData at the global main
                ' periodicity and compression, so the chart falls back to the main timeframe. This
                ' path dereferences moRTData, so it must be set before the lock is cleared.
                ' Locking does not reload anything.
                If Not mbLockTimeFrame Then
                    Initialize(moRTData, moRTData.DPObject(goGlobals.MainPeriodicity, goGlobals.MainCompression), moAnalyze, mtSymbolInfo, mtSymbolInfoPure, goGlobals.MainPeriodicity, goGlobals.MainCompression)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Visibility flag backed by mbLockLeftDateVisible and marked dirty on every assignment.
    ''' </summary>
    Public Property LockLeftDateVisible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockLeftDateVisible = mbLockLeftDateVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockLeftDateVisible As Boolean)
            mbLockLeftDateVisible = bLockLeftDateVisible
            SetDirty("LockLeftDateVisible")
        End Set
    End Property

    ''' <summary>
    ''' Stores the left-date lock as given. Nothing here changes the visible range or the date
    ''' scale.
    ''' </summary>
    Public Property LockLeftDate() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LockLeftDate = mbLockLeftDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bLockLeftDate As Boolean)
            mbLockLeftDate = bLockLeftDate
            SetDirty("LockLeftDate")
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Integer, including zero and negatives, with no range check. The value is stored
    ''' and the chart is marked dirty with the "SynchronizationIndex" tag.
    ''' </summary>
    Public Property SynchronizationIndex() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SynchronizationIndex = mnSynchronizationIndex
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nSynchronizationIndex As Integer)
            mnSynchronizationIndex = nSynchronizationIndex
            SetDirty("SynchronizationIndex")
        End Set
    End Property

End Class
