' Keeps per-handle clock values in two sorted lists and turns them into published figures. Leading
' values give an average with separate positive and negative parts, each doubled and clamped to
' between -1 and 1. Trend values give an unclamped average scaled by two thirds. Callers feed
' values through either AddClock overload, read results through the read-only properties, and
' check Dirty to learn whether a published figure has moved since it was last cleared. Running
' sums are kept beside each list so an update adjusts a sum instead of rescanning. Option Strict
' Off lets list items and IIf results, both typed Object, be assigned straight to Single.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports ZenveLor.modRegDB
Imports System.Runtime.InteropServices

<ComClass("46003021-0FF5-4479-9C1F-21B084D6F27C", "2607111A-BFBE-483E-B3AD-2BC52ED43CAB")> Public Class CClock

  Private msId As String
  ''' <summary>
  ''' Latest non-zero leading value per Integer handle; its Count is the divisor for all three
  ''' leading figures, positive and negative parts included.
  ''' </summary>
  Private mcolLeading As SortedList
  ''' <summary>
  ''' Latest non-zero trend value per handle; its Count divides the trend sum.
  ''' </summary>
  Private mcolTrend As SortedList
  Private mfClockTrend As Single ' holds sum of all clock trends
  Private mfClockLeading As Single ' holds sum of all leadings
  Private mfClockLeadingPositive As Single ' holds sum of positive leading
  Private mfClockLeadingNegative As Single ' holds sum of negative leading

  ''' <summary>
  ''' These four fields hold the published results derived from the running sums above; the getters
  ''' return these, never the raw sums.
  ''' </summary>
  Private mfClockTrendValue As Single
  Private mfClockLeadingValue As Single
  Private mfClockLeadingPositiveValue As Single
  Private mfClockLeadingNegativeValue As Single

  ''' <summary>
  ''' Turned on by the Add routines when a published figure changes, and stays on until Reset or the
  ''' Dirty setter clears it.
  ''' </summary>
  Private mbDirty As Boolean

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public Sub New()

    mcolLeading = New SortedList
    mcolTrend = New SortedList

  End Sub

  Public Property Id() As String

    Get
      Dim sNativeInfo As String = String.Empty
      ' Errors that pass the native filter are logged and not rethrown, so the getter then returns
      ' the type's default value.
      Try
        Id = msId
        Exit Property
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal value As String)
      msId = value
    End Set
  End Property

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public ReadOnly Property ClockTrend() As Single

    Get
      Dim sNativeInfo As String = String.Empty
      Try
        ClockTrend = mfClockTrendValue
        Exit Property
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public ReadOnly Property ClockLeading() As Single

    Get
      Dim sNativeInfo As String = String.Empty
      Try
        ClockLeading = mfClockLeadingValue
        Exit Property
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public ReadOnly Property ClockLeadingPositive() As Single

    Get
      Dim sNativeInfo As String = String.Empty
      Try
        ClockLeadingPositive = mfClockLeadingPositiveValue
        Exit Property
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public ReadOnly Property ClockLeadingNegative() As Single

    Get
      Dim sNativeInfo As String = String.Empty
      Try
        ClockLeadingNegative = mfClockLeadingNegativeValue
        Exit Property
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public Property Dirty() As Boolean

    Get
      Dim sNativeInfo As String = String.Empty
      Try
        Dirty = mbDirty
        Exit Property
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
    Set(ByVal bDirty As Boolean)
      mbDirty = bDirty
    End Set
  End Property

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Public Sub AddClock(nHandle As Integer, fClockLeading As Single, fClockTrend As Single)

    Dim sNativeInfo As String = String.Empty
    Try
      ' Zero values are skipped, so a zero never removes or overwrites a value already stored for
      ' the handle.
      If fClockLeading <> 0 Then AddClockLeading(nHandle, fClockLeading)
      If fClockTrend <> 0 Then AddClockTrend(nHandle, fClockTrend)
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  Public Sub AddClock(nHandle As Integer, ByRef tyClock As tSymbolClock)

    Dim sNativeInfo As String = String.Empty
    Try
      If tyClock.fClockLeading <> 0 Then AddClockLeading(nHandle, tyClock.fClockLeading)
      If tyClock.fClockTrend <> 0 Then AddClockTrend(nHandle, tyClock.fClockTrend)
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub
  ''' <summary>
  ''' Clearing the lists together with the sums keeps each sum equal to the total of its list, which
  ''' the Add routines rely on when they subtract a replaced entry.
  ''' </summary>
  Public Sub Reset()

    Dim sNativeInfo As String = String.Empty
    Try
      mcolLeading.Clear()
      mcolTrend.Clear()
      mfClockTrend = 0
      mfClockLeading = 0
      mfClockLeadingValue = 0
      mfClockLeadingPositive = 0
      mfClockLeadingPositiveValue = 0
      mfClockLeadingNegative = 0
      mfClockLeadingNegativeValue = 0
      mfClockTrendValue = 0
      mbDirty = False

      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Private Sub AddClockLeading(nHandle As Integer, fValue As Single)

    Dim fOldValue As Single

    ' Keeping zero out of the list means every stored value is strictly positive or negative, so
    ' the sign test below puts a replaced value back into the bucket it came from.
    If (fValue = 0) Then Return

    ' For a known handle the old value is taken out of the total and out of its sign bucket before
    ' the new one is added below; replacing 0.3 with -0.2 moves that handle from the positive sum
    ' to the negative sum.
    If mcolLeading.Contains(nHandle) Then
      fOldValue = mcolLeading(nHandle)
      mcolLeading(nHandle) = fValue
      mfClockLeading -= fOldValue
      If fOldValue > 0 Then
        mfClockLeadingPositive -= fOldValue
      Else
        mfClockLeadingNegative -= fOldValue
      End If
    Else
      mcolLeading.Add(nHandle, fValue)
    End If

    ' Published figures are captured before recomputing so the dirty test can compare them.
    fOldValue = Me.mfClockLeadingValue
    Dim fOldPos As Single = Me.mfClockLeadingPositiveValue
    Dim fOldNeg As Single = Me.mfClockLeadingNegativeValue

    mfClockLeading += fValue
    If fValue > 0 Then
      mfClockLeadingPositive += fValue
    Else
      mfClockLeadingNegative += fValue
    End If

    ' Each sum is doubled and divided by the number of handles. Example: handle 1 at 0.3 and
    ' handle 2 at -0.1 give 0.2*2/2 = 0.2 overall, 0.3*2/2 = 0.3 positive and -0.1*2/2 = -0.1
    ' negative. Count is at least one here because an entry was just added or replaced.
    mfClockLeadingValue = mfClockLeading * 2 / (mcolLeading.Count)
    mfClockLeadingPositiveValue = mfClockLeadingPositive * 2 / (mcolLeading.Count)
    mfClockLeadingNegativeValue = mfClockLeadingNegative * 2 / (mcolLeading.Count)

    ' Clamp to the range -1 to 1: a lone handle at 0.6 gives 0.6*2/1 = 1.2, stored as 1.
    mfClockLeadingValue = IIf(mfClockLeadingValue > 1, 1, IIf(mfClockLeadingValue < -1, -1, mfClockLeadingValue))
    mfClockLeadingPositiveValue = IIf(mfClockLeadingPositiveValue > 1, 1, IIf(mfClockLeadingPositiveValue < -1, -1, mfClockLeadingPositiveValue))
    mfClockLeadingNegativeValue = IIf(mfClockLeadingNegativeValue > 1, 1, IIf(mfClockLeadingNegativeValue < -1, -1, mfClockLeadingNegativeValue))

    ' A change in any of the three clamped figures turns Dirty on; a new raw value that clamps to
    ' the same result leaves it unchanged.
    mbDirty = mbDirty Or Not (fOldValue = Me.mfClockLeadingValue) _
    Or Not (fOldPos = Me.mfClockLeadingPositiveValue) _
    Or Not (fOldNeg = Me.mfClockLeadingNegativeValue)

  End Sub

  '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
  Private Sub AddClockTrend(nHandle As Integer, fValue As Single)

    Dim fOldValue As Single
    If (fValue = 0) Then Return

    ' Same replace-or-add pattern as the leading list, with no sign buckets.
    If mcolTrend.Contains(nHandle) Then
      fOldValue = mcolTrend(nHandle)
      mcolTrend(nHandle) = fValue
      mfClockTrend -= fOldValue
    Else
      mcolTrend.Add(nHandle, fValue)
    End If

    fOldValue = mfClockTrendValue
    mfClockTrend += fValue
    ' Scaled per handle and not clamped: handles at 0.9 and 0.6 give 1.5*2/3/2 = 0.5.
    mfClockTrendValue = mfClockTrend * 2 / 3 / (mcolTrend.Count)

    mbDirty = mbDirty Or Not (fOldValue = mfClockTrendValue)

  End Sub

End Class
