' Exposes the chart's layout, margin, pixel-size, visibility, record-count and date/price
' scale-adjustment settings as properties backed by fields of the CChart partial class. Every
' getter follows one pattern: it reads a field inside Try, and an exception is caught only when
' modOTError.FilterNativeException accepts it, in which case it is logged with the native details
' gathered into ExceptionString. The getter then reaches End Get without a Return and yields the
' type's default value. Setters are not wrapped. Most store the value and call SetDirty with a
' reason text, and several do nothing when the value is unchanged. Date and price adjustment
' setters clear mbLockAutoScale when given a nonzero value, and the NumRec setter keeps the record
' count and mfAdjustDateScale from summing below 2 before refreshing the graphs.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports System.Collections.Generic
Imports ZenveLor
Imports VTProcess110
Imports VelnoMex
Imports System.Drawing
Imports VTExchangeMgr110
Imports System.Drawing.Drawing2D
Imports VTIndicators110

Partial Public Class CChart
    Implements IGalmeLia

#Region "Properties"


    ''' <summary>
    ''' Reads only the first entry of matScales; other scales in the array are not consulted. If
    ''' matScales is Nothing or empty the access throws, and the getter returns 0 only when the
    ''' filter accepts that exception; otherwise it propagates to the caller.
    ''' </summary>
    Public ReadOnly Property Top() As Single
        Get
            ' ExceptionString is passed to FilterNativeException and later appended to the log
            ' text under the native-exception header, so it is declared before the Try where both
            ' the filter and the Catch can reach it.
            Dim ExceptionString As String = String.Empty

            Try

                Return matScales(0).tDevScale.fOriginY

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                ' After logging, control falls out of the Catch to End Get with no Return, so the
                ' caller receives 0 rather than an exception.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property Width() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try

                ' Like Top, this is the device-scale width of the first scale only, so it depends
                ' on matScales(0) being populated.
                Return matScales(0).tDevScale.fWidth

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property Height() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try

                ' Like Top and Width, this is the device-scale height of the first scale only.
                Return matScales(0).tDevScale.fHeight

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try

        End Get
    End Property

    Public Property AutoAdjustMargin() As Boolean
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mbAutoAdjustMargin

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal bAutoAdjustMargin As Boolean)
            ' The value is stored with no SetDirty call, so changing it does not by itself mark
            ' the chart for redraw.
            mbAutoAdjustMargin = bAutoAdjustMargin
        End Set
    End Property

    Public Property OptionDataValuesWinPos() As enuDataValuesWinPos
        Get

            Dim ExceptionString As String = String.Empty

            Try
                Return mnOptionDataValuesWinPos

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try

        End Get
        Set(ByVal nOptionDataValuesWinPos As enuDataValuesWinPos)
            ' Stored without SetDirty, so a new position is not flagged for redraw here.
            mnOptionDataValuesWinPos = nOptionDataValuesWinPos
        End Set
    End Property

    Public Property Enable3StatesCrosshairs() As Boolean
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mbEnable3StatesCrosshairs

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try

        End Get
        Set(ByVal bEnable3StatesCrosshairs As Boolean)
            ' Stored without SetDirty, unlike the margin and pixel-size setters.
            mbEnable3StatesCrosshairs = bEnable3StatesCrosshairs
        End Set
    End Property

    Public Property LeftMargin() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mfLeftMargin

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fLeftMargin As Single)
            ' LeftMargin is stored and SetDirty is called on every assignment, even when the value
            ' equals the current margin, whereas RightMargin checks for a change first.
            mfLeftMargin = fLeftMargin
            SetDirty("LeftMargin changed")
        End Set
    End Property

    Public Property RightMargin() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mfRightMargin

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fRightMargin As Single)
            ' The comparison means assigning the current margin again neither stores nor calls
            ' SetDirty.
            If mfRightMargin <> fRightMargin Then
                mfRightMargin = fRightMargin
                SetDirty("RightMargin changed")
            End If
        End Set
    End Property

    Public Property OnePixelSizeX() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mfOnePixelSizeX

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fOnePixelSizeX As Single)
            ' Skips SetDirty when the size is unchanged; a change to the horizontal size of one
            ' pixel marks the chart dirty with its own reason text.
            If mfOnePixelSizeX <> fOnePixelSizeX Then
                mfOnePixelSizeX = fOnePixelSizeX
                SetDirty("OnePixelSizeX changed")
            End If
        End Set
    End Property

    Public Property OnePixelSizeY() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mfOnePixelSizeY

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fOnePixelSizeY As Single)
            ' Same change check as OnePixelSizeX, applied to the vertical pixel size.
            If mfOnePixelSizeY <> fOnePixelSizeY Then
                mfOnePixelSizeY = fOnePixelSizeY
                SetDirty("OnePixelSizeY changed")
            End If
        End Set
    End Property

    Public Property UserPriceAreaPixelOffset() As Integer
        Get
            Dim ExceptionString As String = String.Empty

            Try

                Return mnUserPriceAreaPixelOffset

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal nUserPriceAreaPixelOffset As Integer)
            ' Stored in mnUserPriceAreaPixelOffset, a field separate from the
            ' mnPriceAreaPixelOffset that SetPriceAreaPixelOffset writes, and stored without any
            ' dirty flag.
            mnUserPriceAreaPixelOffset = nUserPriceAreaPixelOffset
        End Set
    End Property

    Public ReadOnly Property MinPriceAreaPixelOffset() As Integer
        Get
            Dim ExceptionString As String = String.Empty

            Try

                ' Exposes mnMinPriceAreaPixelOffset read-only. SetPriceAreaPixelOffset compares
                ' against it to decide whether a new offset marks the scale dirty.
                Return mnMinPriceAreaPixelOffset

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
    End Property

    Public Sub SetPriceAreaPixelOffset(ByVal nPriceAreaPixelOffset As Integer)
        Dim ExceptionString As String = String.Empty

        Try
            ' An equal value returns without touching any state, so repeated calls with the same
            ' offset are cheap.
            If nPriceAreaPixelOffset <> mnPriceAreaPixelOffset Then
                mnPriceAreaPixelOffset = nPriceAreaPixelOffset
                ' The offset is always stored once it changes, but mbDirtyScale is set only when
                ' the new offset exceeds the minimum. For example, with a minimum of 20, a new
                ' offset of 15 is recorded without flagging the scale, while 25 flags it. Nothing
                ' here clears mbDirtyScale.
                If mnPriceAreaPixelOffset > mnMinPriceAreaPixelOffset Then
                    mbDirtyScale = True
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

        End Try

    End Sub

    Public Function UniqueKey() As String
        Dim ExceptionString As String = String.Empty

        Try

            ' msUniqueKey is separate from msKey behind the Key property, and this function has no
            ' setter counterpart here. A caught exception makes it return Nothing.
            Return msUniqueKey

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

        End Try
    End Function


    Public Property Key() As String
        Get
            Dim ExceptionString As String = String.Empty

            Try

                ' Key is a plain stored string. Its setter accepts any value, including Nothing,
                ' and triggers no dirty flag.
                Return msKey
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal sKey As String)
            msKey = sKey
        End Set
    End Property

    Public ReadOnly Property SelectedPlot() As IOTSystemPlotEx
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Dim oRetPlot As IOTSystemPlotEx

                ' Plots are scanned in mcolPlots enumeration order and the first one with Selected
                ' set is returned, so if several are selected only the earliest is reported.
                For Each oRetPlot In mcolPlots
                    If oRetPlot.Selected Then Return oRetPlot
                Next
                ' Reached when mcolPlots is empty or no plot is selected.
                Return Nothing

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
    End Property

    Public Property WindowState() As FormWindowState
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mnWindowState

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal nWindowState As FormWindowState)
            ' State changes are the only trigger. Setting the same state again does not move the
            ' chart.
            If mnWindowState <> nWindowState Then
                mnWindowState = nWindowState
                ' Only a switch to Normal restores the stored normal bounds through Move;
                ' switching to any other state records the state without resizing here.
                If mnWindowState = FormWindowState.Normal Then
                    Move(mfNormalX, mfNormalY, mfNormalWidth, mfNormalHeight)
                End If

            End If
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mbVisible

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal bVisible As Boolean)
            ' Nothing happens unless visibility actually flips; every flip marks the chart dirty.
            If mbVisible <> bVisible Then
                mbVisible = bVisible
                SetDirty("Visible")
                ' Plot updates deferred while the chart was hidden (mbNeedToUpdatePlots) are
                ' applied only on the transition to visible. Plots are updated first, then the
                ' right-clicked item plots. The picture is refreshed only if the chart is still
                ' dirty and moPicture exists.
                If mbVisible And mbNeedToUpdatePlots Then
                    UpdatePlots(False, True, False)
                    UpdateRightClickedItemPlots()
                    If mbDirty And (moPicture IsNot Nothing) Then
                        moPicture.Refresh()
                    End If
                End If
            End If
        End Set
    End Property

    Public Property NumRec() As Integer Implements IGalmeLia.NumRec
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mlNumRec

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal lNumRec As Integer)
            ' The multi-timeframe ratio is read before mlNumRec is overwritten.
            Dim fMultiTimeFrameRatio As Single
            fMultiTimeFrameRatio = MultiTimeFrameRatio(mnMultiTimeframe, True)
            mlNumRec = lNumRec
            ' With zoom locked, a ratio below 1 shrinks the requested count. For example, 200
            ' records with a ratio of 0.5 store 100. CInt rounds to the nearest integer, with
            ' halves going to the even neighbour. A ratio of 1 or more leaves the count as given.
            If mbLockZoom Then
                If fMultiTimeFrameRatio < 1 Then
                    mlNumRec = CInt(lNumRec * fMultiTimeFrameRatio)
                End If
            End If
            ' Keeps the effective count, mlNumRec plus mfAdjustDateScale, at no less than 2. The
            ' fields are written directly rather than through the AdjustDateScale property, so
            ' mbLockAutoScale is not cleared here.
            If mlNumRec + mfAdjustDateScale < 2 Then 'adjust dscale
                SetDirty("NegativeNumRec")
                If mfAdjustDateScale = 0 Then
                    ' With no date-scale adjustment, the count alone is clamped. For example, 1
                    ' becomes 2.
                    mlNumRec = 2
                Else
                    If mlNumRec < 2 Then
                        ' Because mlNumRec is already 2 when the next line runs, mfAdjustDateScale
                        ' becomes 0. For example, mlNumRec 1 with an adjustment of -3 ends as 2
                        ' and 0.
                        mlNumRec = 2
                        mfAdjustDateScale = 2 - mlNumRec
                    Else
                        ' Here the count is kept and the adjustment is reduced so the sum is
                        ' exactly 2. For example, mlNumRec 5 with an adjustment of -4 (sum 1)
                        ' becomes an adjustment of -3.
                        mfAdjustDateScale = 2 - mlNumRec
                    End If

                End If
            End If 'adjust dscale
            ' A negative price-scale adjustment or any price offset also marks the chart dirty
            ' when the record count changes.
            If mfAdjustPriceScale < 0 Or mfAdjustPriceOffset <> 0 Then 'adjust pscale
                SetDirty("IOTGraph:MouseMove: ReClip")
            End If 'adjust pscale
            ' The graphs are refreshed and both dirty flags are set on every assignment, even when
            ' the count is unchanged.
            RefreshGraphs()
            mbDirtyScale = True
            mbDirtyGraphs = True

        End Set
    End Property

    Public Property RightDate() As DateTime Implements IGalmeLia.RightDate
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mdRightDate

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal dRightDate As Date)
            ' Only an actual date change stores the value and calls SetDirty.
            If mdRightDate <> dRightDate Then
                mdRightDate = dRightDate
                SetDirty("RightDate")
            End If
        End Set
    End Property

    Public Property AdjustDateScale() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mfAdjustDateScale

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fAdjustDateScale As Single)
            ' Any nonzero adjustment turns off mbLockAutoScale. Setting 0 leaves the lock as it
            ' was rather than re-enabling it. SetDirty is called on every assignment.
            mfAdjustDateScale = fAdjustDateScale
            If mfAdjustDateScale <> 0 Then
                mbLockAutoScale = False
            End If
            SetDirty("AdjustDateScale")
        End Set
    End Property

    Public Property AdjustDateOffsetTotal() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try
                ' The total is the stored offset plus the current pixel offset converted by
                ' DateOffsetPixelToTBO, so it changes whenever that conversion does even if
                ' mfAdjustDateOffset does not.
                Return mfAdjustDateOffset + DateOffsetPixelToTBO()

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fAdjustDateOffset As Single)
            ' The setter stores only the part beyond the pixel-derived offset, so reading the
            ' total back returns the written value while DateOffsetPixelToTBO is unchanged. For
            ' example, with a conversion of 1.5, writing 10 stores 8.5. The lock test uses the
            ' stored part, so writing exactly the converted amount stores 0 and leaves
            ' mbLockAutoScale untouched.
            mfAdjustDateOffset = fAdjustDateOffset - DateOffsetPixelToTBO()
            If mfAdjustDateOffset <> 0 Then
                mbLockAutoScale = False
            End If
            SetDirty("AdjustDateOffset")
        End Set
    End Property

    Public Property AdjustDateOffset() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mfAdjustDateOffset

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fAdjustDateOffset As Single)
            ' Writes the raw offset with no pixel conversion, unlike AdjustDateOffsetTotal. A
            ' nonzero value releases the auto-scale lock, and SetDirty is called every time.
            mfAdjustDateOffset = fAdjustDateOffset
            If mfAdjustDateOffset <> 0 Then
                mbLockAutoScale = False
            End If

            SetDirty("AdjustDateOffset")

        End Set
    End Property

    ''' <summary>
    ''' This property is not part of IGalmeLia. Its setter gives the same reason text to SetDirty as
    ''' AdjustDateOffset.
    ''' </summary>
    Public Property AdjustDateOffsetLabMode() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mfAdjustDateOffsetLabmode

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fAdjustDateOffsetLabMode As Single)
            ' Writes mfAdjustDateOffsetLabmode, a field distinct from mfAdjustDateOffset, so the
            ' two offsets are tracked independently. A nonzero value still clears the shared
            ' mbLockAutoScale.
            mfAdjustDateOffsetLabmode = fAdjustDateOffsetLabMode
            If mfAdjustDateOffsetLabmode <> 0 Then
                mbLockAutoScale = False
            End If

            SetDirty("AdjustDateOffset")

        End Set
    End Property

    '-- PRICESCALE
    Public Property AdjustPriceScale() As Single
        Get
            Dim ExceptionString As String = String.Empty

            Try
                Return mfAdjustPriceScale

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), ExceptionString)

                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionString, False)

            End Try
        End Get
        Set(ByVal fAdjustPriceScale As Single)
            ' Follows the same rule as the date adjustments: nonzero releases mbLockAutoScale,
            ' zero leaves it, and SetDirty always runs. A negative value also makes the NumRec
            ' setter mark the chart dirty.
            mfAdjustPriceScale = fAdjustPriceScale
            If mfAdjustPriceScale <> 0 Then
                mbLockAutoScale = False
            End If
            SetDirty("AdjustPriceScale")
        End Set
    End Property
#End Region


End Class
