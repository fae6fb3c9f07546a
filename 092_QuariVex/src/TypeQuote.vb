' Holds one price record that can be read and written in several binary layouts chosen by a price
' type: a close-only value, an open/high/low/close/volume bar, a thirteen-value option quote, or
' an option-statistics record made of a rate plus call and put parameter blocks. FromBinary,
' ToBinary and Size switch on the same type values and must agree field for field. FromBinary and
' ToBinary also store the type in nPriceType, which ToString and both CompareTo overloads later
' read to decide which fields count. CheckPrices runs the validators in a fixed order (zero
' prices, negative prices, spikes, then high/low order); each validator reads this record's own
' fields and writes any repair into a separate caller-supplied quote. Every method except
' DetermineMaxDiffPct logs exceptions accepted by modOTError's native-exception filter and then
' returns its type's default value; exceptions the filter rejects propagate to the caller.
Imports System.IO
Imports ZenveLor

''' <summary>
''' Explicit layout places each field by byte offset. The price fields start at offset 2, after
''' nPriceType, and sit 4 bytes apart, one Single each.
''' </summary>
<System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)> _
Public Structure TypeQuote
    Implements IComparable

    <System.Runtime.InteropServices.FieldOffset(0)> Public nPriceType As enuPriceType
    <System.Runtime.InteropServices.FieldOffset(2)> Public fOpen As Single
    <System.Runtime.InteropServices.FieldOffset(6)> Public fHigh As Single
    <System.Runtime.InteropServices.FieldOffset(10)> Public fLow As Single
    <System.Runtime.InteropServices.FieldOffset(14)> Public fClose As Single
    <System.Runtime.InteropServices.FieldOffset(18)> Public fVolume As Single
    <System.Runtime.InteropServices.FieldOffset(22)> Public fOpenInt As Single
    <System.Runtime.InteropServices.FieldOffset(26)> Public fBid As Single
    <System.Runtime.InteropServices.FieldOffset(30)> Public fAsk As Single
    <System.Runtime.InteropServices.FieldOffset(34)> Public fIV As Single
    <System.Runtime.InteropServices.FieldOffset(38)> Public fDelta As Single
    <System.Runtime.InteropServices.FieldOffset(42)> Public fGamma As Single
    <System.Runtime.InteropServices.FieldOffset(46)> Public fTheta As Single
    <System.Runtime.InteropServices.FieldOffset(50)> Public fVega As Single
    ''' <summary>
    ''' fIR shares offset 2 with fOpen, tIVCalls starts at fHigh's offset and tIVPuts at fDelta's,
    ''' so the option-statistics fields and the price fields use the same storage and writing either
    ''' view changes what the other reads back.
    ''' </summary>
    <System.Runtime.InteropServices.FieldOffset(2)> Public fIR As Single
    <System.Runtime.InteropServices.FieldOffset(6)> Public tIVCalls As TypeIVParams
    <System.Runtime.InteropServices.FieldOffset(38)> Public tIVPuts As TypeIVParams

    ''' <summary>
    ''' Sets only the five bar values and leaves nPriceType and the option fields alone; because of
    ''' the overlapping layout, this still overwrites fIR and the start of tIVCalls.
    ''' </summary>
    Public Sub SetQuote(fOpen As Single,
                        fHigh As Single,
                        fLow As Single,
                        fClose As Single,
                        fVolume As Single)

        Const sPROC As String = "SetQuote"

        Dim sStack As String = String.Empty

        Try
            Me.fOpen = fOpen
            Me.fHigh = fHigh
            Me.fLow = fLow
            Me.fClose = fClose
            Me.fVolume = fVolume

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Sub


    ''' <summary>
    ''' Returns the first problem found and reports the affected price bits in nPrice; bCorrected
    ''' and tCorrectedQuote tell whether a usable repaired bar exists, though CheckPrices only
    ''' treats the repair as a success in the zero-price case.
    ''' </summary>
    Public Function CheckPrices(ByRef tCorrectedQuote As TypeQuote, _
                                ByRef nPrice As enuPriceMask, _
                                ByRef bCorrected As Boolean) As enuPriceError

        Const sPROC As String = "CheckPrices"

        Dim sStack As String = String.Empty

        Try
            bCorrected = False
            nPrice = enuPriceMask.enuNone
            ' Copies only the five bar values into the target, so its other fields keep whatever
            ' the caller passed in; each later check then patches individual prices there.
            tCorrectedQuote.SetQuote(fOpen, fHigh, fLow, fClose, fVolume)
            If CheckForZeroPrices(False, tCorrectedQuote, nPrice, bCorrected) Then
                ' A zero price counts as fixed only if a repair was made and the repaired close is
                ' non-zero. Example: O=H=L=C=0 triggers all four "others equal" repairs, but they
                ' copy zeros, so the result is still enuZero.
                If Not bCorrected OrElse tCorrectedQuote.fClose = 0 Then
                    Return enuPriceError.enuZero
                End If
                Return enuPriceError.enuNone
            End If
            ' This pass is reached only when no price is zero. Any negative price returns
            ' enuNegative, even if the pass wrote a repair into tCorrectedQuote.
            If CheckForZeroPrices(True, tCorrectedQuote, nPrice, bCorrected) Then
                Return enuPriceError.enuNegative
            End If
            ' Each check clears bCorrected on entry, so after a failing step bCorrected and nPrice
            ' describe that step alone.
            If Not CheckForPriceSpikes(tCorrectedQuote, nPrice, bCorrected) Then
                Return enuPriceError.enuSpike
            End If
            If Not CheckHighLowPrices(tCorrectedQuote, nPrice, bCorrected) Then
                Return enuPriceError.enuHighLow
            End If
            Return enuPriceError.enuNone

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' With bNegative False it flags prices equal to zero, and with True it flags prices below
    ''' zero. Flags are Or'd into nPrice, so several prices can be reported at once. A flagged price
    ''' is repaired only when the other three are equal to each other.
    ''' </summary>
    Public Function CheckForZeroPrices(ByVal bNegative As Boolean, _
                                       ByRef tNewQuote As TypeQuote, _
                                       ByRef nPrice As enuPriceMask, _
                                       ByRef bCorrected As Boolean) As Boolean

        Const sPROC As String = "CheckForZeroPrices"

        Dim sStack As String = String.Empty

        Try
            bCorrected = False
            nPrice = enuPriceMask.enuNone
            ' Example, zero mode: O=0, H=L=C=5 sets the open bit and writes 5 into
            ' tNewQuote.fOpen.
            If (Not bNegative And fOpen = 0) OrElse (bNegative And fOpen < 0) Then
                If fLow = fHigh And fLow = fClose Then
                    tNewQuote.fOpen = fClose
                    bCorrected = True
                End If
                nPrice = nPrice Or enuPriceMask.enuOpen
            End If
            If (Not bNegative And fHigh = 0) OrElse (bNegative And fHigh < 0) Then
                If fOpen = fLow And fOpen = fClose Then
                    tNewQuote.fHigh = fClose
                    bCorrected = True
                End If
                nPrice = nPrice Or enuPriceMask.enuHigh
            End If
            If (Not bNegative And fLow = 0) OrElse (bNegative And fLow < 0) Then
                If fOpen = fHigh And fOpen = fClose Then
                    tNewQuote.fLow = fClose
                    bCorrected = True
                End If
                nPrice = nPrice Or enuPriceMask.enuLow
            End If
            If (Not bNegative And fClose = 0) OrElse (bNegative And fClose < 0) Then
                If fOpen = fLow And fOpen = fHigh Then
                    ' The close is the one price repaired from the open, since the close itself is
                    ' the value being replaced.
                    tNewQuote.fClose = fOpen
                    bCorrected = True
                End If
                nPrice = nPrice Or enuPriceMask.enuClose
            End If
            ' Handles a bar where only the open was recorded. Example: O=7, H=L=C=0 flags high,
            ' low and close; none of the single-price repairs apply because 7 is not 0, so this
            ' block fills all three with 7 and CheckPrices then returns enuNone. The test uses
            ' zero in both modes.
            If fOpen <> 0 And fHigh = 0 And fLow = 0 And fClose = 0 Then
                tNewQuote.fHigh = fOpen
                tNewQuote.fLow = fOpen
                tNewQuote.fClose = fOpen
                bCorrected = True
            End If

            ' True means at least one price was flagged, whether or not it was repaired.
            Return (nPrice <> enuPriceMask.enuNone)

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Returns False on the first price whose relative distance from the mean of the other three
    ''' exceeds the band limit. High, low and close are only checked after open passes. nPrice is
    ''' not cleared on entry.
    ''' </summary>
    Public Function CheckForPriceSpikes(ByRef tNewQuote As TypeQuote, _
                                        ByRef nPrice As enuPriceMask, _
                                        ByRef bCorrected As Boolean) As Boolean

        Const sPROC As String = "CheckForPriceSpikes"

        Dim sStack As String = String.Empty

        Try
            bCorrected = False

            Dim fAvg As Single
            Dim fMaxDiffPct As Single

            ' The limit is a plain ratio, not a percentage: 1.5 allows a deviation of 150% of the
            ' price being tested.
            fMaxDiffPct = DetermineMaxDiffPct()
            fAvg = (fHigh + fLow + fClose) / 3
            ' Dividing by the tested price makes a low outlier far easier to flag than a high one.
            ' Example: H=L=C=20 gives a limit of 1.5; O=60 yields |40/60| = 0.67 and passes, while
            ' O=2 yields |-18/2| = 9 and is flagged. When reached from CheckPrices no price is
            ' zero, so these ratios stay finite and the "= 0" repair branches below do not fire on
            ' that path.
            If Math.Abs((fOpen - fAvg) / fOpen) > fMaxDiffPct Then
                If fOpen = 0 And fLow = fHigh And fLow = fClose Then
                    tNewQuote.fOpen = fClose
                    bCorrected = True
                End If
                ' Assigns rather than Or's, so only the first failing price is reported.
                nPrice = enuPriceMask.enuOpen
                Return False
            End If
            fAvg = (fOpen + fLow + fClose) / 3
            If Math.Abs((fHigh - fAvg) / fHigh) > fMaxDiffPct Then
                If fHigh = 0 And fOpen = fLow And fOpen = fClose Then
                    tNewQuote.fHigh = fClose
                    bCorrected = True
                End If
                nPrice = enuPriceMask.enuHigh
                Return False
            End If
            fAvg = (fOpen + fHigh + fClose) / 3
            If Math.Abs((fLow - fAvg) / fLow) > fMaxDiffPct Then
                If fLow = 0 And fOpen = fHigh And fOpen = fClose Then
                    tNewQuote.fLow = fClose
                    bCorrected = True
                End If
                nPrice = enuPriceMask.enuLow
                Return False
            End If
            fAvg = (fOpen + fHigh + fLow) / 3
            If Math.Abs((fClose - fAvg) / fClose) > fMaxDiffPct Then
                If fClose = 0 And fOpen = fLow And fOpen = fHigh Then
                    tNewQuote.fClose = fOpen
                    bCorrected = True
                End If
                nPrice = enuPriceMask.enuClose
                Return False
            End If
            Return True

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Checks that the high is the largest price and the low the smallest. It only fixes and
    ''' reports the first failure, so a bad low is not examined while the high is also bad.
    ''' </summary>
    Public Function CheckHighLowPrices(ByRef tNewQuote As TypeQuote, _
                                       ByRef nPrice As enuPriceMask, _
                                       ByRef bCorrected As Boolean) As Boolean

        Const sPROC As String = "CheckHighLowPrices"

        Dim sStack As String = String.Empty

        Try
            bCorrected = False
            If fHigh < fOpen Or fHigh < fClose Or fHigh < fLow Then
                ' Example: O=10, H=9, L=8, C=11 fails because 9 < 11, and the corrected high
                ' becomes max(10, 8, 11) = 11.
                tNewQuote.fHigh = Math.Max(fOpen, Math.Max(fLow, fClose))
                nPrice = enuPriceMask.enuHigh
                bCorrected = True
                Return False
            End If
            If fLow > fOpen Or fLow > fClose Or fLow > fHigh Then
                tNewQuote.fLow = Math.Min(fOpen, Math.Min(fHigh, fClose))
                nPrice = enuPriceMask.enuLow
                bCorrected = True
                Return False
            End If
            Return True

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Picks the spike tolerance from the largest of the four prices; cheaper instruments get much
    ''' wider tolerance. Example: a maximum of 0.5 gives 25, and a maximum of 7 gives 3.
    ''' </summary>
    Private Function DetermineMaxDiffPct() As Single

        Const sPROC As String = "DetermineMaxDiffPct"

        Dim fMaxPrice As Single

        fMaxPrice = Math.Max(fOpen, Math.Max(fHigh, Math.Max(fLow, fClose)))
        ' If all prices are negative the maximum is below 0.001, so the widest band, 200, applies.
        If fMaxPrice < 0.001 Then
            Return 200
        ElseIf fMaxPrice < 0.01 Then
            Return 100
        ElseIf fMaxPrice < 0.1 Then
            Return 50
        ElseIf fMaxPrice < 1 Then
            Return 25
        ElseIf fMaxPrice < 5 Then
            Return 10
        ElseIf fMaxPrice < 10 Then
            Return 3
        Else
            Return 1.5
        End If

    End Function

    ''' <summary>
    ''' Uses the nPriceType argument, which shadows the field, so callers choose which layout's
    ''' fields must all be zero.
    ''' </summary>
    Public Function IsEmpty(nPriceType As enuPriceType) As Boolean

        Const sPROC As String = "IsEmpty"

        Dim sStack As String = String.Empty

        Try
            If nPriceType = enuPriceType.enuOptionableStats OrElse nPriceType = enuPriceType.enuOptionableStatsV2 Then
                ' Emptiness of the call and put blocks is judged by TypeIVParams itself.
                Return (fIR = 0 AndAlso tIVCalls.IsEmpty(nPriceType) AndAlso tIVPuts.IsEmpty(nPriceType))
            ElseIf nPriceType = enuPriceType.enuOptionQuote Then
                ' Delta, gamma, theta and vega are not part of this test, so an option quote with
                ' only Greeks set still counts as empty.
                Return (fOpen = 0 And fHigh = 0 And fLow = 0 And fClose = 0 And fVolume = 0 And _
                        fOpenInt = 0 And fIV = 0 And fBid = 0 And fAsk = 0)
            Else
                Return (fOpen = 0 And fHigh = 0 And fLow = 0 And fClose = 0 And fVolume = 0)
            End If

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Reads exactly the values ToBinary writes for the same type and in the same order, so any
    ''' change must be mirrored there and in Size. The type is stored in nPriceType first so later
    ''' comparisons and formatting use this layout.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader, _
                          ByVal nPriceType As enuPriceType)

        Const sPROC As String = "FromBinary"

        Dim sStack As String = String.Empty

        Try
            Me.nPriceType = nPriceType
            Select Case nPriceType
                Case enuPriceType.enuClose
                    ' A close-only record carries one value, which is copied into open, high and
                    ' low so the bar looks flat to the price checks; fVolume is not read and keeps
                    ' its previous value.
                    fClose = oBin.ReadSingle
                    fOpen = fClose
                    fHigh = fClose
                    fLow = fClose
                Case enuPriceType.enuOHLC
                    fOpen = oBin.ReadSingle
                    fHigh = oBin.ReadSingle
                    fLow = oBin.ReadSingle
                    fClose = oBin.ReadSingle
                    fVolume = oBin.ReadSingle
                Case enuPriceType.enuOptionableStats, enuPriceType.enuOptionableStatsV2
                    ' Because of the overlapping layout, reading statistics overwrites the open
                    ' through vega storage.
                    fIR = oBin.ReadSingle
                    tIVCalls.FromBinary(oBin, nPriceType)
                    tIVPuts.FromBinary(oBin, nPriceType)
                Case enuPriceType.enuOptionQuote
                    fOpen = oBin.ReadSingle
                    fHigh = oBin.ReadSingle
                    fLow = oBin.ReadSingle
                    fClose = oBin.ReadSingle
                    fVolume = oBin.ReadSingle
                    fOpenInt = oBin.ReadSingle
                    fBid = oBin.ReadSingle
                    fAsk = oBin.ReadSingle
                    fIV = oBin.ReadSingle
                    fDelta = oBin.ReadSingle
                    fGamma = oBin.ReadSingle
                    fTheta = oBin.ReadSingle
                    fVega = oBin.ReadSingle
                Case Else
                    ' This is thrown inside the Try, so whether it reaches the caller or is only
                    ' logged depends on the same native-exception filter.
                    Throw New ApplicationException("Invalid price type value: " & nPriceType)

            End Select

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Sub

    ''' <summary>
    ''' Writes one 4-byte Single per value through BinaryWriter in the order FromBinary reads them.
    ''' It also records the type in nPriceType, changing how this instance later compares and
    ''' formats.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As BinaryWriter, _
                        ByVal nPriceType As enuPriceType)

        Const sPROC As String = "ToBinary"

        Dim sStack As String = String.Empty

        Try
            Me.nPriceType = nPriceType
            Select Case nPriceType
                Case enuPriceType.enuClose
                    ' Only the close survives for this type; open, high, low and volume are
                    ' dropped, and FromBinary restores them as copies of the close.
                    oBin.Write(fClose)
                Case enuPriceType.enuOHLC
                    oBin.Write(fOpen)
                    oBin.Write(fHigh)
                    oBin.Write(fLow)
                    oBin.Write(fClose)
                    oBin.Write(fVolume)
                Case enuPriceType.enuOptionableStats, enuPriceType.enuOptionableStatsV2
                    oBin.Write(fIR)
                    tIVCalls.ToBinary(oBin, nPriceType)
                    tIVPuts.ToBinary(oBin, nPriceType)
                Case enuPriceType.enuOptionQuote
                    oBin.Write(fOpen)
                    oBin.Write(fHigh)
                    oBin.Write(fLow)
                    oBin.Write(fClose)
                    oBin.Write(fVolume)
                    oBin.Write(fOpenInt)
                    oBin.Write(fBid)
                    oBin.Write(fAsk)
                    oBin.Write(fIV)
                    oBin.Write(fDelta)
                    oBin.Write(fGamma)
                    oBin.Write(fTheta)
                    oBin.Write(fVega)
                Case Else
                    Throw New ApplicationException("Invalid price type value: " & nPriceType)

            End Select

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Sub

    ''' <summary>
    ''' Byte count of one record in each layout. Len of a Single is 4, so close-only is 4, OHLC is
    ''' 20 and an option quote is 52, matching ToBinary's write counts.
    ''' </summary>
    Public Shared Function Size(ByVal nPriceType As enuPriceType) As Integer

        Const sPROC As String = "Size"

        Dim sStack As String = String.Empty

        Try
            Select Case nPriceType
                Case enuPriceType.enuClose
                    Return 1 * Len(New Single)
                Case enuPriceType.enuOHLC
                    Return 5 * Len(New Single)
                Case enuPriceType.enuOptionableStats, enuPriceType.enuOptionableStatsV2
                    ' For statistics this holds only while TypeIVParams.Size agrees with what
                    ' TypeIVParams.ToBinary writes.
                    Return Len(New Single) + 2 * TypeIVParams.Size(nPriceType)
                Case enuPriceType.enuOptionQuote
                    Return 13 * Len(New Single)
                Case Else
                    Throw New ApplicationException("Invalid price type value: " & nPriceType)

            End Select

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Compares field by field in a fixed order and returns the first non-zero result, after
    ''' rounding prices to nDecimals and volume to whole units of nShares. The layout comes from
    ''' this instance's nPriceType, not from tQuote's.
    ''' </summary>
    Public Function CompareTo(ByVal tQuote As TypeQuote, _
                              ByVal nDecimals As Integer, _
                              ByVal nShares As Integer) As Integer

        Const sPROC As String = "CompareTo"

        Dim sStack As String = String.Empty

        Try
            Dim nValue As Integer

            If nPriceType = enuPriceType.enuOptionableStats OrElse nPriceType = enuPriceType.enuOptionableStatsV2 Then
                ' Math.Round works on the value widened to Double. Example with nDecimals = 2:
                ' 10.004 and 10.001 both round to 10.00 and compare equal.
                nValue = Math.Round(fIR, nDecimals).CompareTo(Math.Round(tQuote.fIR, nDecimals))
                If nValue <> 0 Then Return nValue
                nValue = tIVCalls.CompareTo(tQuote.tIVCalls, nPriceType, nDecimals)
                If nValue <> 0 Then Return nValue
                nValue = tIVPuts.CompareTo(tQuote.tIVPuts, nPriceType, nDecimals)
                If nValue <> 0 Then Return nValue
            Else
                nValue = Math.Round(fOpen, nDecimals).CompareTo(Math.Round(tQuote.fOpen, nDecimals))
                If nValue <> 0 Then Return nValue
                nValue = Math.Round(fHigh, nDecimals).CompareTo(Math.Round(tQuote.fHigh, nDecimals))
                If nValue <> 0 Then Return nValue
                nValue = Math.Round(fLow, nDecimals).CompareTo(Math.Round(tQuote.fLow, nDecimals))
                If nValue <> 0 Then Return nValue
                nValue = Math.Round(fClose, nDecimals).CompareTo(Math.Round(tQuote.fClose, nDecimals))
                If nValue <> 0 Then Return nValue
                ' nShares must be non-zero, because dividing by zero gives an infinite or NaN
                ' Single that CLng cannot convert. Example with nShares = 100: volumes 1049 and
                ' 1010 become 10.49 and 10.1, both of which CLng turns into 10, so they compare
                ' equal.
                nValue = CLng(fVolume / nShares).CompareTo(CLng(tQuote.fVolume / nShares))
                If nValue <> 0 Then Return nValue
                If nPriceType = enuPriceType.enuOptionQuote Then
                    nValue = Math.Round(fOpenInt, nDecimals).CompareTo(Math.Round(tQuote.fOpenInt, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fBid, nDecimals).CompareTo(Math.Round(tQuote.fBid, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fAsk, nDecimals).CompareTo(Math.Round(tQuote.fAsk, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fIV, nDecimals).CompareTo(Math.Round(tQuote.fIV, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fDelta, nDecimals).CompareTo(Math.Round(tQuote.fDelta, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fGamma, nDecimals).CompareTo(Math.Round(tQuote.fGamma, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fTheta, nDecimals).CompareTo(Math.Round(tQuote.fTheta, nDecimals))
                    If nValue <> 0 Then Return nValue
                    nValue = Math.Round(fVega, nDecimals).CompareTo(Math.Round(tQuote.fVega, nDecimals))
                    If nValue <> 0 Then Return nValue
                End If
            End If
            Return 0

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Exact counterpart of the rounding overload, used by sorting through IComparable. It compares
    ''' the same fields in the same order with no rounding and no volume scaling.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        Const sPROC As String = "CompareTo"

        Dim sStack As String = String.Empty

        Try
            Dim nValue As Integer
            Dim tQuote As TypeQuote

            ' Implicit conversion unboxes obj; an object of another type fails the cast, and that
            ' failure goes through the same catch filter.
            tQuote = obj
            If nPriceType = enuPriceType.enuOptionableStats OrElse nPriceType = enuPriceType.enuOptionableStatsV2 Then
                nValue = fIR.CompareTo(tQuote.fIR)
                If nValue <> 0 Then Return nValue
                nValue = tIVCalls.CompareTo(tQuote.tIVCalls)
                If nValue <> 0 Then Return nValue
                nValue = tIVPuts.CompareTo(tQuote.tIVPuts)
                If nValue <> 0 Then Return nValue
            Else
                nValue = fOpen.CompareTo(tQuote.fOpen)
                If nValue <> 0 Then Return nValue
                nValue = fHigh.CompareTo(tQuote.fHigh)
                If nValue <> 0 Then Return nValue
                nValue = fLow.CompareTo(tQuote.fLow)
                If nValue <> 0 Then Return nValue
                nValue = fClose.CompareTo(tQuote.fClose)
                If nValue <> 0 Then Return nValue
                nValue = fVolume.CompareTo(tQuote.fVolume)
                If nValue <> 0 Then Return nValue
                If nPriceType = enuPriceType.enuOptionQuote Then
                    nValue = fOpenInt.CompareTo(tQuote.fOpenInt)
                    If nValue <> 0 Then Return nValue
                    nValue = fBid.CompareTo(tQuote.fBid)
                    If nValue <> 0 Then Return nValue
                    nValue = fAsk.CompareTo(tQuote.fAsk)
                    If nValue <> 0 Then Return nValue
                    nValue = fIV.CompareTo(tQuote.fIV)
                    If nValue <> 0 Then Return nValue
                    nValue = fDelta.CompareTo(tQuote.fDelta)
                    If nValue <> 0 Then Return nValue
                    nValue = fGamma.CompareTo(tQuote.fGamma)
                    If nValue <> 0 Then Return nValue
                    nValue = fTheta.CompareTo(tQuote.fTheta)
                    If nValue <> 0 Then Return nValue
                    nValue = fVega.CompareTo(tQuote.fVega)
                    If nValue <> 0 Then Return nValue
                End If
            End If
            Return 0

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

    ''' <summary>
    ''' Chooses the text layout from the stored nPriceType. Close-only and OHLC records both print
    ''' the five bar values, and the statistics text omits fIR.
    ''' </summary>
    Public Overrides Function ToString() As String

        Const sPROC As String = "ToString"

        Dim sStack As String = String.Empty

        Try
            Select Case nPriceType
                Case enuPriceType.enuOptionableStats, enuPriceType.enuOptionableStatsV2
                    Return String.Format("IVC={0},IVP={1}", _
                                         tIVCalls.ToString, _
                                         tIVPuts.ToString)
                Case enuPriceType.enuOptionQuote
                    ' Each value uses the general "G" format, so digits are not fixed and small or
                    ' large values may print in exponent form.
                    Return String.Format("O={0},H={1},L={2},C={3},V={4},OI={5},Bid={6},Ask={7},IV={8},Delta={9},Gamma={10},Theta={11},Vega={12}", _
                                         Format(fOpen, "G"), _
                                         Format(fHigh, "G"), _
                                         Format(fLow, "G"), _
                                         Format(fClose, "G"), _
                                         Format(fVolume, "G"), _
                                         Format(fOpenInt, "G"), _
                                         Format(fBid, "G"), _
                                         Format(fAsk, "G"), _
                                         Format(fIV, "G"), _
                                         Format(fDelta, "G"), _
                                         Format(fGamma, "G"), _
                                         Format(fTheta, "G"), _
                                         Format(fVega, "G"))
                Case Else
                    Return String.Format("O={0},H={1},L={2},C={3},V={4}", _
                                         Format(fOpen, "G"), _
                                         Format(fHigh, "G"), _
                                         Format(fLow, "G"), _
                                         Format(fClose, "G"), _
                                         Format(fVolume, "G"))
            End Select

        Catch e As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sStack, False)

        End Try
    End Function

End Structure
