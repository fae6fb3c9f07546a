' Defines two fixed-size records: TypeQuoteInfo holds open, high, low, close, volume and open
' interest as Singles, and TypeBarInfo pairs one quote with a timestamp. Both write and read
' themselves through BinaryWriter and BinaryReader, and their Size functions give the byte length
' of one record: 24 for a quote and 32 for a bar. Comparison comes in two forms: IComparable
' versions on raw values, and overloads that truncate dates to the second or round prices and
' scale volume. Every member except CompareDates wraps its body in a catch filtered by
' FilterNativeException, which logs managed and native stacks through LogError.
Imports System.IO
Imports System.Runtime.InteropServices

<Guid("B863FC89-D9F2-4FAA-ABD4-69CA6925EAEA")>
Public Structure TypeBarInfo
    Implements IComparable
    Public dDate As DateTime
    Public tQuote As TypeQuoteInfo

    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Dim sNativeStack As String = String.Empty

        Try
            ' The date is stored as an OLE Automation double, so the value read back is whatever
            ' that double holds rather than the original ticks.
            dDate = DateTime.FromOADate(oBin.ReadDouble())
            tQuote.FromBinary(oBin)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            ' When the filter returns False, the exception propagates unlogged. When it returns
            ' True, the error is logged and the bar keeps whatever fields were read before the
            ' failure.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Dim sNativeStack As String = String.Empty

        Try
            oBin.Write(dDate.ToOADate())
            tQuote.ToBinary(oBin)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Len on a Double variable gives 8 and TypeQuoteInfo.Size gives 24, so a bar is 32 bytes,
    ''' matching what ToBinary writes.
    ''' </summary>
    Public Shared Function Size() As Integer
        Dim sNativeStack As String = String.Empty

        Try

            Dim dTemp As Double = 0.0
            Return Len(dTemp) + TypeQuoteInfo.Size

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            ' If the filter accepts an exception, the function ends without a Return and yields 0.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function ToString() As String
        Dim sNativeStack As String = String.Empty

        Try

            ' The date uses the current culture's default format, so the text varies between
            ' machines.
            Return String.Format("{0},{1}", dDate, tQuote.ToString)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Dates are compared to the whole second first, and the quote decides only when the
    ''' seconds match and bQuotes is True. If the filter accepts an exception, the result is 0, which reads as
    ''' equal.
    ''' </summary>
    Public Function CompareTo(ByVal tBar As TypeBarInfo, ByVal bQuotes As Boolean) As Integer
        Dim sNativeStack As String = String.Empty

        Try

            Dim nReturn As Integer

            ' CompareDates drops fractions of a second: 10:00:00.400 and 10:00:00.900 tie here,
            ' while the IComparable overload ranks the first lower.
            nReturn = CompareDates(dDate, tBar.dDate)
            If nReturn <> 0 OrElse Not bQuotes Then Return nReturn

            ' With one argument this resolves to TypeQuoteInfo's IComparable overload, so quotes
            ' are compared exactly on raw Singles, with no rounding.
            Return tQuote.CompareTo(tBar.tQuote)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Accepts either another bar or a bare DateTime, and compares full ticks rather than truncated
    ''' seconds. Any other argument type makes DirectCast throw into the filter.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sNativeStack As String = String.Empty

        Try

            If TypeOf obj Is TypeBarInfo Then
                Return (dDate.CompareTo(DirectCast(obj, TypeBarInfo).dDate))
            Else
                Return dDate.CompareTo(DirectCast(obj, DateTime))
            End If

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilding each date from year down to second discards milliseconds and smaller ticks and
    ''' resets Kind to Unspecified; DateTime.CompareTo looks only at ticks, so Kind plays no part.
    ''' </summary>
    Private Function CompareDates(ByVal dDate1 As Date, ByVal dDate2 As Date) As Integer
        dDate1 = New Date(dDate1.Year, dDate1.Month, dDate1.Day, dDate1.Hour, dDate1.Minute, dDate1.Second)
        dDate2 = New Date(dDate2.Year, dDate2.Month, dDate2.Day, dDate2.Hour, dDate2.Minute, dDate2.Second)
        Return dDate1.CompareTo(dDate2)
    End Function
End Structure

<Guid("63D24E2C-8F10-4ED4-8889-6A4EC10B03E6")>
Public Structure TypeQuoteInfo
    Implements IComparable
    Public fOpen As Single
    Public fHigh As Single
    Public fLow As Single
    Public fClose As Single
    Public fVolume As Single
    Public fOpenInt As Single

    ''' <summary>
    ''' The parameters share the field names, so Me. is what selects the fields; without it, each
    ''' line would assign a parameter to itself.
    ''' </summary>
    Public Sub SetQuote(ByVal fOpen As Single, ByVal fHigh As Single, _
            ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single, _
            ByVal fOpenInt As Single)
        Dim sNativeStack As String = String.Empty

        Try

            Me.fOpen = fOpen
            Me.fHigh = fHigh
            Me.fLow = fLow
            Me.fClose = fClose
            Me.fVolume = fVolume
            Me.fOpenInt = fOpenInt

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    Public Function IsNullQuote() As Boolean
        Dim sNativeStack As String = String.Empty

        Try

            ' Open interest is left out, so all-zero prices and volume with open interest 500
            ' still count as null. A NaN field never equals 0, which makes the quote non-null.
            Return (fOpen = 0 And fHigh = 0 And fLow = 0 And fClose = 0 And fVolume = 0)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Dim sNativeStack As String = String.Empty

        Try

            ' Reading in declaration order instead would put the close into fOpen and shift every
            ' later field.
            fClose = oBin.ReadSingle()
            fOpen = oBin.ReadSingle()
            fHigh = oBin.ReadSingle()
            fLow = oBin.ReadSingle()
            fVolume = oBin.ReadSingle()
            fOpenInt = oBin.ReadSingle()

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Dim sNativeStack As String = String.Empty

        Try
            oBin.Write(fClose)
            oBin.Write(fOpen)
            oBin.Write(fHigh)
            oBin.Write(fLow)
            oBin.Write(fVolume)
            oBin.Write(fOpenInt)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Sub

    Public Shared Function Size() As Integer
        Dim sNativeStack As String = String.Empty

        Try

            Dim fQuote As Single = 0.0

            ' Len on a Single gives 4, so 6 × 4 = 24 bytes, one per field ToBinary writes.
            Return (6 * Len(fQuote))

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Same field order as the IComparable overload, but prices are rounded to nDecimals, which
    ''' must be 0 to 15 or Math.Round throws. Example with nDecimals 2: opens of 10.001 and 10.004
    ''' both become 10.00 and tie, so high decides next.
    ''' </summary>
    Public Function CompareTo(ByVal tQuote As TypeQuoteInfo, _
        ByVal nDecimals As Integer, ByVal nShares As Integer) As Integer
        Dim sNativeStack As String = String.Empty

        Try

            Dim nReturn As Integer

            nReturn = (Math.Round(CDbl(Me.fOpen), nDecimals)).CompareTo(Math.Round(CDbl(tQuote.fOpen), nDecimals))
            If nReturn <> 0 Then Return nReturn

            nReturn = (Math.Round(CDbl(Me.fHigh), nDecimals)).CompareTo(Math.Round(CDbl(tQuote.fHigh), nDecimals))
            If nReturn <> 0 Then Return nReturn

            nReturn = (Math.Round(CDbl(Me.fLow), nDecimals)).CompareTo(Math.Round(CDbl(tQuote.fLow), nDecimals))
            If nReturn <> 0 Then Return nReturn

            nReturn = (Math.Round(CDbl(Me.fClose), nDecimals)).CompareTo(Math.Round(CDbl(tQuote.fClose), nDecimals))
            If nReturn <> 0 Then Return nReturn

            ' Volume is compared in whole lots of nShares. For example, 12,340 and 12,390 with
            ' nShares 100 become 123 and 124, giving -1; halves round to even, so 122.5 becomes
            ' 122. nShares must be non-zero, since an infinite or NaN quotient makes CLng throw.
            nReturn = (CLng(Math.Round(Me.fVolume / nShares))).CompareTo(CLng(Math.Round(tQuote.fVolume / nShares)))
            If nReturn <> 0 Then Return nReturn

            nReturn = Me.fOpenInt.CompareTo(tQuote.fOpenInt)
            If nReturn <> 0 Then Return nReturn

            Return 0

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The first differing field decides. Single.CompareTo ranks NaN below every number and equal
    ''' to another NaN, and DirectCast throws for anything that is not a TypeQuoteInfo.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sNativeStack As String = String.Empty

        Try
            Dim nReturn As Integer
            Dim tQuote As TypeQuoteInfo = DirectCast(obj, TypeQuoteInfo)

            nReturn = Me.fOpen.CompareTo(tQuote.fOpen)
            If nReturn <> 0 Then Return nReturn

            nReturn = Me.fHigh.CompareTo(tQuote.fHigh)
            If nReturn <> 0 Then Return nReturn

            nReturn = Me.fLow.CompareTo(tQuote.fLow)
            If nReturn <> 0 Then Return nReturn

            nReturn = Me.fClose.CompareTo(tQuote.fClose)
            If nReturn <> 0 Then Return nReturn

            nReturn = Me.fVolume.CompareTo(tQuote.fVolume)
            If nReturn <> 0 Then Return nReturn

            nReturn = Me.fOpenInt.CompareTo(tQuote.fOpenInt)
            If nReturn <> 0 Then Return nReturn

            Return 0

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function ToString() As String
        Dim sNativeStack As String = String.Empty

        Try

            ' General format gives each Single its shortest form, and the current culture picks
            ' the decimal mark, which may itself be a comma like the field separator.
            Return String.Format("O={0},H={1},L={2},C={3},V={4}, OI={5}", _
                Format(Me.fOpen, "G"), Format(Me.fHigh, "G"), Format(Me.fLow, "G"), _
                Format(Me.fClose, "G"), Format(Me.fVolume, "G"), _
                Format(Me.fOpenInt, "G"))

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.CrLf & ControlChars.CrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function
End Structure
