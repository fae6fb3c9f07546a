' Stores the drawing state of one symbol: height, trail height, radius, body and roof colors,
' signal and clock values, plus data-loaded and dirty flags. The current values live in module
' fields. A second table holds one record per periodicity and compression pair; PCRecord finds or
' appends a slot, and PeriodicityCompression copies a slot into the current fields. The setters
' save the previous shape before comparing, and set a dirty flag only when something changed;
' GetGeometryDataEx and GetGeometryDataExPC blend previous and new values by step for animation. A
' date-sorted history is searched by FindRecord with a one-second tolerance. Exceptions that
' modOTError.FilterNativeException accepts are logged, not rethrown.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports VTPatternEngine110
Imports ZenveLor

''' <summary>
''' Registers the class for COM under the given class and interface identifiers, so its public
''' members are callable through COM.
''' </summary>
<ComClass("4020731B-520C-4606-9F3C-D8C804DCA701", "19C569BA-E9FE-4A4B-94A7-C8574DB14D65")>
Public Class CGeometry

    ''' <summary>
    ''' Stored and returned only by the Handle property; nothing else in this class reads it.
    ''' </summary>
    Private mnHandle As Integer
    Private msKey As String
    Private msList As String
    Private msSymbol As String
    Private msExchange As String
    Private msCountry As String
    Private mnSymbolType As enuSymbolType
    Private msGroup As String
    Private mnHeight As Integer
    Private mnTrailHeight As Integer
    Private mnRadius As Byte
    Private mnBodyColor As Byte
    Private mnRoofColor As Byte
    Private mnSignalColor As Byte
    ''' <summary>
    ''' Part of the change test in SetGeometryData, so loading data alone can raise the dirty flag
    ''' even when the shape is unchanged.
    ''' </summary>
    Private mbDataLoaded As Boolean
    Private mnSignal As Integer
    Private moPatternData As CPatternInfo
    Private mnSigBar As Integer
    Private mtStats As TSTATS
    ''' <summary>
    ''' The comp clock values are stored and returned as given, with no change test and no dirty
    ''' flag.
    ''' </summary>
    Private mfCompLeading As Single
    Private mfCompTrend As Single
    Private mnCompColor As Integer

    ''' <summary>
    ''' Previous shape values, captured at the start of every SetGeometryData call.
    ''' GetGeometryDataEx interpolates from these toward the current fields.
    ''' </summary>
    Private mnHeightOld As Integer
    Private mnTrailHeightOld As Integer
    Private mnRadiusOld As Byte
    Private mnBodyColorOld As Byte
    Private mnRoofColorOld As Byte

    ''' <summary>
    ''' Set whenever a shown value changes. It is cleared only by ResetGeometry, by the Dirty
    ''' setter, or by copying a slot's bDirty in PeriodicityCompression.
    ''' </summary>
    Private mbDirty As Boolean

    ''' <summary>
    ''' One record layout serves both the periodicity/compression table and the history. The table
    ''' keys on nPeriodicity and nCompression. History records only fill dDate, the shape fields and
    ''' the two clock values.
    ''' </summary>
    Private Structure tGeometryRec
        Dim dDate As Date
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        Dim nHeight As Integer
        Dim nTrailHeight As Integer
        Dim nRadius As Byte
        Dim nBodyColor As Byte
        Dim nRoofColor As Byte
        Dim nHeightOld As Integer
        Dim nTrailHeightOld As Integer
        Dim nRadiusOld As Byte
        Dim nBodyColorOld As Byte
        Dim nRoofColorOld As Byte
        Dim fClockLeading As Single
        Dim fClockTrend As Single
        Dim nClockColor As Integer
        Dim bDataLoaded As Boolean
        Dim bDirty As Boolean
        Dim fGroupClockLeading As Single
        Dim fGroupClockTrend As Single
        Dim nGroupClockColor As Integer
        Dim nSignal As Integer
        Dim nSignalColor As Byte
    End Structure
    ''' <summary>
    ''' Grown by one slot at a time in PCRecord; only indexes 0 to mnPCCount - 1 are in use.
    ''' </summary>
    Private matGeometryPC() As tGeometryRec
    Private mnPCCount As Integer

    ''' <summary>
    ''' A single backup slot. mbBackup makes RestorePC apply it at most once for each BackupPC call.
    ''' </summary>
    Private matGeometryBak As tGeometryRec
    Private mbBackup As Boolean

    ''' <summary>
    ''' Entries 0 to mnNumRec - 1 are kept in ascending dDate order. mnNumAlloc is the allocated
    ''' length, grown in steps of 64. mnLastIndex caches FindRecord's last hit, with -1 meaning no
    ''' cached position.
    ''' </summary>
    Private matHistory() As tGeometryRec
    Private mnNumRec As Integer
    Private mnNumAlloc As Integer
    Private mnLastIndex As Integer
    ''' <summary>
    ''' Raised by AddReference and lowered by FreeReference; it never goes below zero.
    ''' </summary>
    Private mnReferenceCount As Integer
    Private msStrategyName As String

    ''' <summary>
    ''' Sets the identity strings and empties the history by resetting its counters. The array
    ''' itself is kept; once mnNumAlloc is zero, the next AddGeometryHist re-dimensions it with
    ''' Preserve.
    ''' </summary>
    Public Sub Initialize(ByVal sKey As String, ByVal sList As String, ByVal sSymbol As String, ByVal sGroupName As String, ByVal sCountry As String, ByVal sExchange As String, _
     ByVal nSymbolType As enuSymbolType)

        Dim sNativeInfo As String = String.Empty

        Try
            msKey = sKey
            msList = sList
            msSymbol = sSymbol
            msGroup = sGroupName
            msCountry = sCountry
            msExchange = sExchange
            mnSymbolType = nSymbolType

            ' Raising the flag means a caller polling Dirty sees the freshly initialized object as
            ' needing a draw.
            mbDirty = True

            mnNumRec = 0
            mnNumAlloc = 0
            ' -1 tells FindRecord there is no cached neighbour to try before its binary search.
            mnLastIndex = -1

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Friend Sub AddReference()

        mnReferenceCount += 1

    End Sub

    ''' <summary>
    ''' Extra frees at zero are ignored, so the count stays non-negative.
    ''' </summary>
    Friend Sub FreeReference()

        If mnReferenceCount > 0 Then
            mnReferenceCount -= 1
        End If

    End Sub

    ''' <summary>
    ''' Assigning equal values leaves the dirty flag untouched. Only an actual change in either the
    ''' signal or its color marks the object for redraw.
    ''' </summary>
    Public Sub SetSignalData(ByVal lSignal As Integer, ByVal nSignalColor As Byte)

        Dim sNativeInfo As String = String.Empty

        Try
            If mnSignal <> lSignal Or mnSignalColor <> nSignalColor Then
                mnSignal = lSignal
                mnSignalColor = nSignalColor
                mbDirty = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the signal into the slot for this pair. The slot's bDirty is not touched, and neither
    ''' are the current fields.
    ''' </summary>
    Public Sub SetSignalDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nSignal As Integer, ByVal nSignalColor As Byte)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            ' PCRecord appends a new zeroed slot when the pair has not been seen, so any PC call
            ' with a new pair grows the table.
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                If .nSignal <> nSignal Or .nSignalColor <> nSignalColor Then
                    .nSignalColor = nSignalColor
                    .nSignal = nSignal
                End If
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Asking for an unseen pair creates its slot, and returns zero for both outputs.
    ''' </summary>
    Public Sub GetSignalDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef nSignal As Integer, _
     ByRef nSignalColor As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                nSignalColor = .nSignalColor
                nSignal = .nSignal
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Updates the current shape. The previous values are copied into the Old fields before the
    ''' comparison, whether or not anything changes. As a result, two identical calls in a row leave
    ''' Old equal to current, and GetGeometryDataEx then returns constant values at every step.
    ''' </summary>
    Public Sub SetGeometryData(ByVal nHeight As Integer, ByVal nTrailHeight As Integer, ByVal nRadius As Byte, ByVal nBodyColor As Byte, _
     ByVal nRoofColor As Byte, ByVal bDataLoaded As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            ' Example: current height 10, call with 30. The Old height becomes 10 and the current
            ' height 30, so a four-step animation runs 10, 15, 20, 25, then 30.
            mnHeightOld = mnHeight
            mnTrailHeightOld = mnTrailHeight
            mnRadiusOld = mnRadius
            mnBodyColorOld = mnBodyColor
            mnRoofColorOld = mnRoofColor

            'FIX: 20071113 MUST check for data load as it affects drawing
            '     if new data is loaded and the shape is the same and not
            '     altered by a strategy, we still need to set the dirty flag
            '     so the CDatamart will redraw the disc as having data.
            If mnHeight <> nHeight Or mnTrailHeight <> nTrailHeight Or mnRadius <> nRadius Or mnBodyColor <> nBodyColor Or mnRoofColor <> nRoofColor Or mbDataLoaded <> bDataLoaded Then
                mnHeight = nHeight
                mnTrailHeight = nTrailHeight
                mnRadius = nRadius
                mnBodyColor = nBodyColor
                mnRoofColor = nRoofColor
                mbDataLoaded = bDataLoaded
                mbDirty = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same rule as SetGeometryData, but applied to the slot for this pair; only the slot's own
    ''' bDirty is raised. The current fields change only once PeriodicityCompression or RestorePC
    ''' copies the slot.
    ''' </summary>
    Public Sub SetGeometryDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nHeight As Integer, ByVal nTrailHeight As Integer, _
     ByVal nRadius As Byte, ByVal nBodyColor As Byte, ByVal nRoofColor As Byte, ByVal bDataLoaded As Boolean)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)

                .nHeightOld = .nHeight
                .nTrailHeightOld = .nTrailHeight
                .nRadiusOld = .nRadius
                .nBodyColorOld = .nBodyColor
                .nRoofColorOld = .nRoofColor

                'FIX: 20071113 MUST check for data load as it affects drawing
                '     if new data is loaded and the shape is the same and not
                '     altered by a strategy, we still need to set the dirty flag
                '     so the CDatamart will redraw the disc as having data.
                If .nHeight <> nHeight Or .nTrailHeight <> nTrailHeight Or .nRadius <> nRadius Or .nBodyColor <> nBodyColor Or .nRoofColor <> nRoofColor Or _
                 .bDataLoaded <> bDataLoaded Then
                    .nHeight = nHeight
                    .nTrailHeight = nTrailHeight
                    .nRadius = nRadius
                    .nBodyColor = nBodyColor
                    .nRoofColor = nRoofColor
                    .bDataLoaded = bDataLoaded
                    .bDirty = True
                End If
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the raw current values with no interpolation, including the signal set by
    ''' SetSignalData.
    ''' </summary>
    Public Sub GetGeometryData(ByRef nHeight As Integer, ByRef nTrailHeight As Integer, ByRef lSignal As Integer, ByRef nSignalColor As Byte, _
     ByRef nRadius As Byte, ByRef nBodyColor As Byte, ByRef nRoofColor As Byte, ByRef bDataLoaded As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            nHeight = mnHeight
            nTrailHeight = mnTrailHeight
            nRadius = mnRadius
            nBodyColor = mnBodyColor
            nRoofColor = mnRoofColor
            bDataLoaded = mbDataLoaded
            lSignal = mnSignal
            nSignalColor = mnSignalColor

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub GetGeometryDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef nHeight As Integer, ByRef nTrailHeight As Integer, _
     ByRef nRadius As Byte, ByRef nBodyColor As Byte, ByRef nRoofColor As Byte, ByRef bDataLoaded As Boolean)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                nHeight = .nHeight
                nTrailHeight = .nTrailHeight
                nRadius = .nRadius
                nBodyColor = .nBodyColor
                nRoofColor = .nRoofColor
                bDataLoaded = .bDataLoaded
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' The clock color is stored only when the leading or trend value differs. A call that changes
    ''' only the color leaves the stored color as it was.
    ''' </summary>
    Public Sub SetClockDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal fClockLeading As Single, ByVal fClockTrend As Single, _
     ByVal nClockColor As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                If .fClockLeading <> fClockLeading Or _
                 .fClockTrend <> fClockTrend Then
                    .fClockLeading = fClockLeading
                    .fClockTrend = fClockTrend
                    .nClockColor = nClockColor
                End If
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the PC clock setters, this stores all three values unconditionally.
    ''' </summary>
    Public Sub SetCompClockData(ByVal fClockLeading As Single, ByVal fClockTrend As Single, ByVal nClockColor As Integer)

        Dim sNativeInfo As String = String.Empty

        Try
            mfCompLeading = fClockLeading
            mfCompTrend = fClockTrend
            mnCompColor = nClockColor

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub GetCompClockData(ByRef fClockLeading As Single, ByRef fClockTrend As Single, ByRef nClockColor As Integer)

        Dim sNativeInfo As String = String.Empty

        Try
            fClockLeading = mfCompLeading
            fClockTrend = mfCompTrend
            nClockColor = mnCompColor

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same change test as SetClockDataPC, applied to the group clock fields of the slot: a color
    ''' alone does not trigger a store.
    ''' </summary>
    Public Sub SetGroupClockDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal fClockLeading As Single, _
     ByVal fClockTrend As Single, ByVal nClockColor As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                If .fGroupClockLeading <> fClockLeading Or _
                 .fGroupClockTrend <> fClockTrend Then
                    .fGroupClockLeading = fClockLeading
                    .fGroupClockTrend = fClockTrend
                    .nGroupClockColor = nClockColor
                End If
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub GetGroupClockDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef fClockLeading As Single, _
     ByRef fClockTrend As Single, ByRef nClockColor As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                fClockLeading = .fGroupClockLeading
                fClockTrend = .fGroupClockTrend
                nClockColor = .nGroupClockColor
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub GetClockDataPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef fClockLeading As Single, ByRef fClockTrend As Single, _
     ByRef nClockColor As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                fClockLeading = .fClockLeading
                fClockTrend = .fClockTrend
                nClockColor = .nClockColor
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the shape for animation step nStep of nNumSteps. Values move linearly from the Old
    ''' fields to the current ones by the fraction nStep / nNumSteps. Height and trail height jump
    ''' straight to their new values once nStep reaches nNumSteps. Under Option Strict Off, the
    ''' Single results are rounded back into the Integer and Byte outputs.
    ''' </summary>
    Public Sub GetGeometryDataEx(ByVal nStep As Integer, ByVal nNumSteps As Integer, ByRef nHeight As Integer, ByRef nTrailHeight As Integer, _
     ByRef lSignal As Integer, ByRef nSignalColor As Byte, ByRef nRadius As Byte, ByRef nBodyColor As Byte, ByRef nRoofColor As Byte, _
     ByRef bDataLoaded As Boolean)

        Dim sNativeInfo As String = String.Empty

        Try
            If nStep < nNumSteps Then
                ' The trail is not interpolated when the old trail was shorter than the old height
                ' and on the same side of zero. Example: old height 20, old trail 5 gives the new
                ' trail at once. Note that (x > 0) puts zero on the negative side.
                If Math.Abs(mnTrailHeightOld) < Math.Abs(mnHeightOld) AndAlso (mnTrailHeightOld > 0) = (mnHeightOld > 0) Then
                    'trailheight curve is not crossing the x-axes
                    nTrailHeight = mnTrailHeight
                ElseIf (mnTrailHeightOld > 0) <> (mnTrailHeight > 0) Then
                    'trailheight new value is on other side of x-axes: no interpolation
                    nTrailHeight = mnTrailHeight
                Else
                    'normal interpolation of trailheight
                    nTrailHeight = mnTrailHeightOld + ((mnTrailHeight - mnTrailHeightOld) * CSng(nStep / nNumSteps))
                End If

                ' Example: old height 10, new height 30, step 1 of 4 gives 10 + 20 * 0.25 = 15.
                nHeight = mnHeightOld + ((mnHeight - mnHeightOld) * CSng(nStep / nNumSteps))
            Else
                nTrailHeight = mnTrailHeight
                nHeight = mnHeight
            End If
            ' CInt widens before subtracting, because Byte minus Byte cannot hold a negative
            ' difference. Example: old color 129, new color 128 gives CInt(128) - 129 = -1, then
            ' 129 - 0.25 = 128.75, rounded to 129 at step 1 of 4. These three lines sit outside
            ' the If, so they reach their new values when nStep equals nNumSteps.
            nRadius = mnRadiusOld + ((CInt(mnRadius) - mnRadiusOld) * CSng(nStep / nNumSteps))
            nBodyColor = mnBodyColorOld + ((CInt(mnBodyColor) - mnBodyColorOld) * CSng(nStep / nNumSteps))
            nRoofColor = mnRoofColorOld + ((CInt(mnRoofColor) - mnRoofColorOld) * CSng(nStep / nNumSteps))
            bDataLoaded = mbDataLoaded

            lSignal = mnSignal
            nSignalColor = mnSignalColor

            'geometry changes are different if within the steps
            If (nHeight > 0 And nTrailHeight < 0) Or (nHeight < 0 And nTrailHeight > 0) Then
                nTrailHeight = 0
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Plain linear blend of every shape field of the slot, by nStep / nNumSteps. There are none of
    ''' the trail special cases and no final-step branch of GetGeometryDataEx, and no signal is
    ''' returned.
    ''' </summary>
    Public Sub GetGeometryDataExPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStep As Integer, _
     ByVal nNumSteps As Integer, ByRef nHeight As Integer, ByRef nTrailHeight As Integer, ByRef nRadius As Byte, _
     ByRef nBodyColor As Byte, ByRef nRoofColor As Byte, ByRef bDataLoaded As Boolean)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                ' Uses the slot's Old fields, which SetGeometryDataPC fills, not the module-level
                ' Old fields.
                nHeight = .nHeightOld + ((.nHeight - .nHeightOld) * CSng(nStep / nNumSteps))
                nTrailHeight = .nTrailHeightOld + ((.nTrailHeight - .nTrailHeightOld) * CSng(nStep / nNumSteps))
                nRadius = .nRadiusOld + ((CInt(.nRadius) - .nRadiusOld) * CSng(nStep / nNumSteps))
                nBodyColor = .nBodyColorOld + ((CInt(.nBodyColor) - .nBodyColorOld) * CSng(nStep / nNumSteps))
                nRoofColor = .nRoofColorOld + ((CInt(.nRoofColor) - .nRoofColorOld) * CSng(nStep / nNumSteps))
                bDataLoaded = .bDataLoaded
            End With

            'geometry changes are different if within the steps
            If (nHeight > 0 And nTrailHeight < 0) Or (nHeight < 0 And nTrailHeight > 0) Then
                nTrailHeight = 0
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Structure assignment copies the whole slot, so later edits to the slot do not alter the
    ''' backup. A second BackupPC before a restore overwrites the first backup.
    ''' </summary>
    Public Sub BackupPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            matGeometryBak = matGeometryPC(lPCRecord)

            mbBackup = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing unless BackupPC has run since the last restore. Otherwise it writes the backup
    ''' into the slot for this pair, loads the current fields from it, marks the object dirty and
    ''' consumes the backup.
    ''' </summary>
    Public Sub RestorePC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            If Not mbBackup Then
                Exit Sub
            End If

            lPCRecord = PCRecord(nPeriodicity, nCompression)

            ' The copied record carries the periodicity and compression of the slot that was
            ' backed up. Restoring under a different pair therefore gives this slot the backed-up
            ' key.
            matGeometryPC(lPCRecord) = matGeometryBak

            With matGeometryPC(lPCRecord)
                mnHeight = .nHeight
                mnTrailHeight = .nTrailHeight
                mnRadius = .nRadius
                mnBodyColor = .nBodyColor
                mnRoofColor = .nRoofColor
                mbDataLoaded = .bDataLoaded
                mbDirty = True
                mbBackup = False
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Makes this pair's slot the current view by copying its shape and data-loaded flag into the
    ''' current fields. The dirty flag is taken from the slot rather than forced on. Signal and
    ''' clock values are not copied.
    ''' </summary>
    Public Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                mnHeight = .nHeight
                mnTrailHeight = .nTrailHeight
                mnRadius = .nRadius
                mnBodyColor = .nBodyColor
                mnRoofColor = .nRoofColor
                mbDataLoaded = .bDataLoaded
                ' The Old fields are not updated here, so a following GetGeometryDataEx blends
                ' from whatever SetGeometryData last saved.
                mbDirty = .bDirty
            End With

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a history record, or overwrites an existing one, while keeping the array sorted by
    ''' date. A date within one second of an existing record replaces that record, date included.
    ''' Otherwise the new record is appended after the last one, shifted in at the front, or
    ''' inserted after the latest earlier record.
    ''' </summary>
    Public Sub AddGeometryHist(ByVal dDate As Date, ByVal nHeight As Integer, ByVal nTrailHeight As Integer, ByVal nRadius As Byte, ByVal nBodyColor As Byte, _
     ByVal nRoofColor As Byte, ByVal fClockLeading As Single, ByVal fClockTrend As Single)

        Dim sNativeInfo As String = String.Empty
        Dim lRecordNum As Integer
        Dim lIndex As Integer

        Try
            ' The exact lookup also updates FindRecord's cached index. That cache is checked
            ' against the stored date before use, so the shifts below cannot make it return a
            ' wrong record.
            lRecordNum = FindRecord(dDate, True)
            If lRecordNum < 0 Then
                ' Capacity is raised before any shift, so index mnNumRec exists when the loops
                ' copy entries upward into it.
                If mnNumRec >= mnNumAlloc Then
                    mnNumAlloc = mnNumAlloc + 64
                    ReDim Preserve matHistory(mnNumAlloc - 1)
                End If
                If mnNumRec > 0 Then
                    If dDate > matHistory(mnNumRec - 1).dDate Then
                        lRecordNum = mnNumRec
                    ElseIf dDate < matHistory(0).dDate Then
                        For lIndex = mnNumRec To 1 Step -1
                            matHistory(lIndex) = matHistory(lIndex - 1)
                        Next lIndex
                        lRecordNum = 0
                    Else
                        ' Example: records at 0s, 10s and 20s, inserting 15s. The search ends with
                        ' lHi = 1, so lRecordNum becomes 2. The loop copies index 2 to 3 and index
                        ' 1 to 2, and the new record is written at 2, giving 0s, 10s, 15s, 20s.
                        lRecordNum = FindRecord(dDate, False)
                        lRecordNum = lRecordNum + 1
                        For lIndex = mnNumRec To lRecordNum Step -1
                            matHistory(lIndex) = matHistory(lIndex - 1)
                        Next lIndex
                    End If
                Else
                    lRecordNum = 0
                End If

                ' The count is raised only for a new record; an overwrite keeps mnNumRec the same.
                mnNumRec = mnNumRec + 1

            End If

            matHistory(lRecordNum).dDate = dDate
            matHistory(lRecordNum).nHeight = nHeight
            matHistory(lRecordNum).nTrailHeight = nTrailHeight
            matHistory(lRecordNum).nRadius = nRadius
            matHistory(lRecordNum).nBodyColor = nBodyColor
            matHistory(lRecordNum).nRoofColor = nRoofColor
            matHistory(lRecordNum).fClockLeading = fClockLeading
            matHistory(lRecordNum).fClockTrend = fClockTrend

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True and fills the outputs from the record within one second of dDate. When no
    ''' record matches, it returns False and leaves the ByRef arguments unchanged. If an exception
    ''' is caught, the function also returns its default, False.
    ''' </summary>
    Public Function GetGeometryHist(ByVal dDate As Date, ByRef nHeight As Integer, ByRef nTrailHeight As Integer, ByRef nRadius As Byte, ByRef nBodyColor As Byte, _
     ByRef nRoofColor As Byte, ByRef fClockLeading As Single, ByRef fClockTrend As Single) As Boolean

        Dim sNativeInfo As String = String.Empty
        Dim lRecordNum As Integer

        Try
            lRecordNum = FindRecord(dDate, True)
            If lRecordNum < 0 Then
                GetGeometryHist = False
                Exit Function
            End If

            nHeight = matHistory(lRecordNum).nHeight
            nTrailHeight = matHistory(lRecordNum).nTrailHeight
            nRadius = matHistory(lRecordNum).nRadius
            nBodyColor = matHistory(lRecordNum).nBodyColor
            nRoofColor = matHistory(lRecordNum).nRoofColor
            fClockLeading = matHistory(lRecordNum).fClockLeading
            fClockTrend = matHistory(lRecordNum).fClockTrend
            GetGeometryHist = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Releases the array and resets all counters. The next AddGeometryHist then allocates 64 fresh
    ''' entries.
    ''' </summary>
    Public Sub ResetHistory()

        Dim sNativeInfo As String = String.Empty

        Try
            matHistory = Nothing
            mnNumRec = 0
            mnNumAlloc = 0
            mnLastIndex = -1

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Gives every slot's shape and clock values the same defaults that ResetGeometry uses, then
    ''' resets the current fields. The slots' dirty, data-loaded, signal and group clock fields keep
    ''' their values.
    ''' </summary>
    Public Sub ResetAllGeometry()

        Dim sNativeInfo As String = String.Empty
        Dim lPCNum As Integer

        Try
            For lPCNum = 0 To mnPCCount - 1
                With matGeometryPC(lPCNum)
                    .nHeight = 0
                    .nTrailHeight = 0
                    .nRadius = 4
                    .nBodyColor = 128
                    .nRoofColor = 129
                    .fClockLeading = 0
                    .fClockTrend = 0
                End With
            Next lPCNum

            ResetGeometry()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Recomputes each slot's body and roof colors through goTransform.AdjustSaturation, passing
    ''' True for body and False for roof along with the matching previous saturation. The current
    ''' color fields are not recomputed here; they change only when a slot is next copied in.
    ''' </summary>
    Public Sub AdjustSaturation(ByVal nPrevBodySaturation As Integer, ByVal nPrevRoofSaturation As Integer)

        Dim sNativeInfo As String = String.Empty
        Dim lPCNum As Integer

        Try
            For lPCNum = 0 To mnPCCount - 1
                With matGeometryPC(lPCNum)
                    .nBodyColor = goTransform.AdjustSaturation(True, .nBodyColor, nPrevBodySaturation)
                    .nRoofColor = goTransform.AdjustSaturation(False, .nRoofColor, nPrevRoofSaturation)
                End With
            Next lPCNum

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Puts the current shape back to its defaults and clears both flags. The Old fields are kept,
    ''' so an animation read right after this blends from the last saved values toward the defaults.
    ''' </summary>
    Public Sub ResetGeometry()

        Dim sNativeInfo As String = String.Empty

        Try
            mnHeight = 0
            mnTrailHeight = 0
            mnRadius = 4
            mnBodyColor = 128
            mnRoofColor = 129

            mbDirty = False
            mbDataLoaded = False

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Resets one slot, including its dirty and data-loaded flags. It then resets the current
    ''' fields as well, whichever slot they were last copied from.
    ''' </summary>
    Public Sub ResetGeometryPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)

        Dim sNativeInfo As String = String.Empty
        Dim lPCRecord As Integer

        Try
            lPCRecord = PCRecord(nPeriodicity, nCompression)

            With matGeometryPC(lPCRecord)
                .nHeight = 0
                .nTrailHeight = 0
                .nRadius = 4
                .nBodyColor = 128
                .nRoofColor = 129
                .fClockLeading = 0
                .fClockTrend = 0
                .fClockLeading = 0
                .fClockTrend = 0
                .bDirty = False
                .bDataLoaded = False
            End With

            ResetGeometry()

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the index of the history record within one second of dDate, or -1. When bExactMatch
    ''' is False and no record matches, it returns the index of the latest record earlier than
    ''' dDate, so an insertion point can be derived from it. Matches need a gap strictly under one
    ''' second: records exactly one second apart from dDate do not match.
    ''' </summary>
    Private Function FindRecord(ByVal dDate As Date, ByVal bExactMatch As Boolean) As Integer

        Dim ts As TimeSpan
        Dim lHi As Integer
        Dim lLo As Integer
        Dim lTest As Integer

        ts = New TimeSpan(0, 0, 1)

        If mnNumRec <= 0 Then
            FindRecord = -1
            Exit Function
        ElseIf (dDate - matHistory(0).dDate < -ts) Then
            FindRecord = -1
            Exit Function
        Else
            lHi = mnNumRec - 1
            ' A date more than one second past the last record returns -1 for an exact lookup.
            ' Otherwise it returns the last index, which AddGeometryHist's append branch handles
            ' before ever asking.
            If dDate - matHistory(lHi).dDate > ts Then
                If bExactMatch Then
                    FindRecord = -1
                Else
                    mnLastIndex = lHi
                    FindRecord = lHi
                End If
            Else
                ' Fast path for forward sequential reads. Example: records at 0s, 10s and 20s with
                ' the cache at 0; a lookup of 10s checks index 1, matches, and moves the cache to
                ' 1 without a search. On a miss the cache is cleared.
                If mnLastIndex >= 0 And mnLastIndex < mnNumRec - 1 Then
                    If (dDate - matHistory(mnLastIndex + 1).dDate < ts AndAlso _
                     matHistory(mnLastIndex + 1).dDate - dDate < ts) Then
                        mnLastIndex = mnLastIndex + 1
                        FindRecord = mnLastIndex
                        Exit Function
                    End If
                    mnLastIndex = -1
                End If

                ' Binary search over indexes lLo..lHi, where lLo starts at zero from its default.
                ' When it ends without a match, lHi points at the last record dated before dDate.
                Do While lHi >= lLo
                    lTest = (lLo + lHi) \ 2
                    If ((dDate - matHistory(lTest).dDate < ts) AndAlso _
                     (matHistory(lTest).dDate - dDate < ts)) Then
                        mnLastIndex = lTest
                        FindRecord = lTest
                        Exit Function
                    ElseIf matHistory(lTest).dDate > dDate Then
                        lHi = lTest - 1
                    Else
                        lLo = lTest + 1
                    End If
                Loop

                If bExactMatch Then
                    FindRecord = -1
                ElseIf lHi >= mnNumRec Then
                    FindRecord = mnNumRec - 1
                ElseIf lHi < 0 Then
                    FindRecord = 0
                Else
                    FindRecord = lHi
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the slot index for a periodicity and compression pair, using a linear search over
    ''' the mnPCCount used slots. An unknown pair gets a new slot appended. Apart from its key, that
    ''' slot's fields are all zero, including radius and colors, and not the defaults set by
    ''' ResetGeometryPC.
    ''' </summary>
    Private Function PCRecord(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer

        Dim i As Integer
        Dim lRecord As Integer

        For i = 0 To mnPCCount - 1
            If nPeriodicity = matGeometryPC(i).nPeriodicity And nCompression = matGeometryPC(i).nCompression Then
                PCRecord = i
                Exit Function
            End If
        Next i

        ' The array grows one slot at a time so that index mnPCCount exists before it is filled (the
        ' first record makes it).
        If matGeometryPC Is Nothing OrElse mnPCCount > UBound(matGeometryPC) Then
            ReDim Preserve matGeometryPC(mnPCCount)
        End If
        lRecord = mnPCCount
        mnPCCount = mnPCCount + 1
        With matGeometryPC(lRecord)
            .nPeriodicity = nPeriodicity
            .nCompression = nCompression
        End With

        PCRecord = lRecord

    End Function

    Public ReadOnly Property Key() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Key = msKey

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public ReadOnly Property List() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                List = msList

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public ReadOnly Property Symbol() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Symbol = msSymbol

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public ReadOnly Property Country() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Country = msCountry

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public ReadOnly Property Group() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Group = msGroup

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public ReadOnly Property Exchange() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Exchange = msExchange

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public ReadOnly Property SymbolType() As enuSymbolType

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                SymbolType = mnSymbolType

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' The value is only stored and returned; nothing else in this class uses it.
    ''' </summary>
    Public Property Handle() As Integer

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Handle = mnHandle

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As Integer)
            mnHandle = Value

        End Set

    End Property

    ''' <summary>
    ''' Unlike the other properties, it has no Try block, because it only reads a field.
    ''' </summary>
    Friend ReadOnly Property ReferenceCount() As Integer

        Get
            ReferenceCount = mnReferenceCount

        End Get

    End Property

    Public Property Dirty() As Boolean

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Dirty = mbDirty

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As Boolean)
            mbDirty = Value

        End Set

    End Property

    ''' <summary>
    ''' Reads or writes the bDirty flag of the slot for this pair. Both the getter and the setter
    ''' create the slot if the pair is new.
    ''' </summary>
    Public Property DirtyPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

        Get
            Dim sNativeInfo As String = String.Empty
            Dim lPCRecord As Integer

            Try
                lPCRecord = PCRecord(nPeriodicity, nCompression)

                DirtyPC = matGeometryPC(lPCRecord).bDirty

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal bDirty As Boolean)
            Dim lPCRecord As Integer

            lPCRecord = PCRecord(nPeriodicity, nCompression)

            matGeometryPC(lPCRecord).bDirty = bDirty

        End Set
    End Property

    Public ReadOnly Property Signal() As Integer

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Signal = mnSignal

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' Assigning a pattern always marks the object dirty, even when the same instance is assigned
    ''' again.
    ''' </summary>
    Public Property PatternData() As CPatternInfo

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PatternData = moPatternData

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As CPatternInfo)
            moPatternData = Value
            mbDirty = True
        End Set

    End Property

    ''' <summary>
    ''' Backed by mnSigBar, which only this property reads or writes.
    ''' </summary>
    Public Property Bars() As Integer

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Bars = mnSigBar

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As Integer)
            mnSigBar = Value

        End Set

    End Property

    Public Property Stats() As TSTATS

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Stats = mtStats

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As TSTATS)
            mtStats = Value

        End Set

    End Property

    ''' <summary>
    ''' Returns the current stored height, not an interpolated animation value.
    ''' </summary>
    Public ReadOnly Property Height() As Integer

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Height = mnHeight

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public Property StrategyName() As String

        Get
            Dim sNativeInfo As String = String.Empty

            Try
                StrategyName = msStrategyName

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As String)
            msStrategyName = Value
        End Set

    End Property

End Class
