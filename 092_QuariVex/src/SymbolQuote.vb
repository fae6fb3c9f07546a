' Holds one symbol's price quote and a symbol's list of price corrections, and reads and writes
' both as binary records whose fields follow a fixed order. CSymbolQuote pairs a symbol with one
' quote and a posted date. CSymbolCorrection keeps a symbol's TypeCorrection entries in an array
' sorted by bar date, which Add relies on for its binary search. Each FromBinary reads fields in
' the same order that the matching ToBinary writes them, and each Size adds up those same fields.
' Every member catches exceptions only when FilterNativeException accepts them, logs them, and
' then returns the default value.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Sorting and searching compare on the symbol alone, so several quotes for the same symbol rank as
''' equal.
''' </summary>
Public Class CSymbolQuote : Implements IComparable

	Public tSymbol As TypeSymbol
	Public dDatePosted As Date
	Public tQuote As TypeQuote

    ''' <summary>
    ''' If the exception filter accepts an error, nothing is assigned and the caller gets Nothing
    ''' rather than an exception.
    ''' </summary>
    Public Function Clone() As CSymbolQuote
        Dim sStack As String = String.Empty
        Try
            Dim oSymbolQuote As New CSymbolQuote
            oSymbolQuote.tSymbol = tSymbol
            oSymbolQuote.tQuote = tQuote
            oSymbolQuote.dDatePosted = dDatePosted

            Clone = oSymbolQuote
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Sub SetQuote(ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single)
        Dim sStack As String = String.Empty
        Try
            tQuote.SetQuote(fOpen, fHigh, fLow, fClose, fVolume)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

	''' <summary>
	''' Reads the symbol string, then the quote in the layout given by nPriceType, then an OLE date
	''' only when bTimeStamps is set; the writer must have used the same nPriceType and bTimeStamps
	''' or every later field will be misread.
	''' </summary>
	Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
        Dim sStack As String = String.Empty
        Try
            tSymbol.sSymbol = StringFromBinary(oBin)
            tQuote.FromBinary(oBin, nPriceType)
            If (bTimeStamps) Then
                Dim dOADate As Double = oBin.ReadDouble
                ' Both bounds are strict, so a stored value exactly at the DateTime limits counts
                ' as invalid and gets the fallback date.
                If (dOADate > Date.MinValue.ToOADate And dOADate < Date.MaxValue.ToOADate) Then
                    dDatePosted = Date.FromOADate(dOADate)
                Else
                    TraceWarning("CSymbolQuote.FromBinary", "Invalid OLE date value read: {0}.", dOADate)
                    dDatePosted = #1/1/1900#
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

	''' <summary>
	''' Writes fields in the order FromBinary reads them. An out-of-range date is only logged and is
	''' still written.
	''' </summary>
	Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
        Dim sStack As String = String.Empty
        Try
            StringToBinary(tSymbol.sSymbol, oBin)
            tQuote.ToBinary(oBin, nPriceType)
            If (bTimeStamps) Then
                'Make sure date is valid
                If (dDatePosted <= Date.MinValue Or dDatePosted >= Date.MaxValue) Then
                    LogMsg("CSymbolQuote.ToBinary", "{0}: Invalid date written - {1}.", tSymbol.sSymbol, dDatePosted)
                End If
                oBin.Write(dDatePosted.ToOADate)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

	''' <summary>
	''' With timestamps on, Len of the Double returned by ToOADate adds 8 bytes, which matches the
	''' ReadDouble in FromBinary. The parameter order here is the reverse of TypeCorrection.Size.
	''' </summary>
	Public Function Size(ByVal bTimeStamps As Boolean, ByVal nPriceType As enuPriceType) As Integer
        Dim sStack As String = String.Empty
        Try
            Dim nSize As Integer = tSymbol.Size + TypeQuote.Size(nPriceType)
            If (bTimeStamps) Then nSize += Len(dDatePosted.ToOADate)

            Size = nSize
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

	''' <summary>
	''' Produces "symbol,posted date,quote". The date uses the current culture's default format.
	''' </summary>
	Public Overrides Function ToString() As String
        Dim sStack As String = String.Empty
        Try
            Return String.Format("{0},{1},{2}", tSymbol.sSymbol, dDatePosted, tQuote.ToString)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Copies only the posted date and the quote; oDst keeps its own symbol.
    ''' </summary>
    Public Sub CopyTo(ByVal oDst As CSymbolQuote)
        Dim sStack As String = String.Empty
        Try
            oDst.dDatePosted = Me.dDatePosted
            oDst.tQuote = Me.tQuote
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

	''' <summary>
	''' Accepts another CSymbolQuote, a bare TypeSymbol or anything CStr can turn into a string, so
	''' a sorted array can be searched by symbol text alone. A value CStr cannot convert raises an
	''' exception inside the Try.
	''' </summary>
	Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim sStack As String = String.Empty
        Try
            If (TypeOf obj Is CSymbolQuote) Then
                Return tSymbol.CompareTo(DirectCast(obj, CSymbolQuote).tSymbol)
            ElseIf (TypeOf obj Is TypeSymbol) Then
                Return tSymbol.CompareTo(DirectCast(obj, TypeSymbol))
            Else
                Return tSymbol.sSymbol.CompareTo(CStr(obj))
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

End Class


''' <summary>
''' One corrected bar plus the date the correction was posted; ordering looks only at the bar's
''' date.
''' </summary>
Public Structure TypeCorrection : Implements IComparable
    Public tBar As TypeBar
    Public dDatePosted As Date

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
        Dim sStack As String = String.Empty
        Try

            ' The bar comes first and the optional OLE date after it, mirroring ToBinary below.
            tBar.FromBinary(oBin, nPriceType)
            If (bTimeStamps) Then
                Dim dOADate As Double = oBin.ReadDouble
                ' Uses the same strict range test and 1/1/1900 fallback as
                ' CSymbolQuote.FromBinary.
                If (dOADate > Date.MinValue.ToOADate And dOADate < Date.MaxValue.ToOADate) Then
                    dDatePosted = Date.FromOADate(dOADate)
                Else
                    TraceWarning("TypeCorrection.FromBinary", "Invalid OLE date value read: {0}.", dOADate)
                    dDatePosted = #1/1/1900#
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' No date check is made here; CSymbolCorrection.ToBinary logs bad posted dates before calling
    ''' this.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
        Dim sStack As String = String.Empty
        Try
            tBar.ToBinary(oBin, nPriceType)
            If (bTimeStamps) Then
                oBin.Write(dDatePosted.ToOADate)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shared so a record size can be found without an instance. Len of a Double gives 8, so
    ''' timestamps add 8 bytes to TypeBar.Size.
    ''' </summary>
    Public Shared Function Size(ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean) As Integer
        Dim sStack As String = String.Empty
        Try
            Dim nSize As Integer = TypeBar.Size(nPriceType)
            If (bTimeStamps) Then nSize += Len(Date.FromOADate(0).ToOADate)

            Size = nSize
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Orders by the bar date via CompareDates and ignores the posted date and the prices, so two
    ''' corrections for the same bar date compare equal. DirectCast fails on anything that is not a
    ''' TypeCorrection.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim sStack As String = String.Empty
        Try
            Dim tOther As TypeCorrection
            Dim nResult As Integer

            tOther = DirectCast(obj, TypeCorrection)

            nResult = CompareDates(tBar.dDate, tOther.tBar.dDate)

            If (nResult = 0) Then
                Return 0
            Else
                Return nResult
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

	Public Overrides Function ToString() As String
        Dim sStack As String = String.Empty
        Try
            ' The bar's ToString is called with argument 0.
            Return String.Format("{0},{1}", dDatePosted, tBar.ToString(0))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function
End Structure

''' <summary>
''' All of a symbol's corrections. Entries from 0 to nNumCorrections - 1 are valid and stay sorted
''' by bar date, and Remove keeps the array's length equal to the count, or Nothing when the count
''' is zero.
''' </summary>
Public Class CSymbolCorrection : Implements IComparable

    Public tSymbol As TypeSymbol
    Public nNumCorrections As Integer
    Public atCorrections() As TypeCorrection


    ''' <summary>
    ''' Returns True when the list changed. An entry with the same bar date is replaced only if its
    ''' quote differs; an identical one leaves the list unchanged and returns False.
    ''' </summary>
    Public Function Add(ByVal tCorrection As TypeCorrection) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim nIndex As Integer
            If (atCorrections IsNot Nothing) Then
                ' The binary search needs the array sorted; the sort below keeps it so, and
                ' FromBinary trusts the stream to already be in date order.
                nIndex = Array.BinarySearch(atCorrections, tCorrection)

                If (nIndex >= 0) Then
                    'Correction Already exists
                    If (atCorrections(nIndex).tBar.tQuote.CompareTo(tCorrection.tBar.tQuote) = 0) Then
                        '...and is identical
                        Return False
                    Else
                        '...but is different
                        atCorrections(nIndex) = tCorrection
                        Return True
                    End If
                End If
            End If

            ' With no match the array grows by one slot at index nNumCorrections. For example,
            ' with [Jan 2, Jan 5] and a Jan 3 correction, Jan 3 goes to index 2 and the sort gives
            ' [Jan 2, Jan 3, Jan 5] with a count of 3.
            ReDim Preserve atCorrections(nNumCorrections)
            atCorrections(nNumCorrections) = tCorrection
            nNumCorrections += 1

            If (nNumCorrections > 1) Then
                ' Sorting only the first nNumCorrections entries keeps any unused tail out of the
                ' order.
                Array.Sort(atCorrections, 0, nNumCorrections)
            End If
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Wraps a posted date and a bar into a TypeCorrection and adds it through the single-entry
    ''' Add.
    ''' </summary>
    Public Function Add(ByVal dDatePosted As Date, ByVal tBar As TypeBar) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim tCorrection As TypeCorrection

            tCorrection.dDatePosted = dDatePosted
            tCorrection.tBar = tBar
            Return Add(tCorrection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' VB's Or evaluates both sides, so every entry is added even after an earlier one has returned
    ''' True. The result is True if any entry changed the list.
    ''' </summary>
    Public Function Add(ByVal atCorrections() As TypeCorrection, ByVal nNumCorrections As Integer) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim bResult As Boolean
            For n As Integer = 0 To nNumCorrections - 1
                bResult = bResult Or Add(atCorrections(n))
            Next
            Return bResult
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Finds the first entry whose bar falls on the same calendar day, ignoring time of day, posted
    ''' date and prices, and deletes it by shifting later entries down.
    ''' </summary>
    Public Function Remove(ByVal tCorrection As TypeCorrection) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim n As Integer
            Dim nItem As Integer = -1
            If (atCorrections IsNot Nothing) Then
                For n = 0 To nNumCorrections - 1
                    If (atCorrections(n).tBar.dDate.Date = tCorrection.tBar.dDate.Date) Then
                        nItem = n
                        Exit For
                    End If
                Next

                If (nItem >= 0) Then
                    ' Counts how many entries follow the match. For example, with 4 entries and a
                    ' match at index 1, 2 entries move from index 2 to index 1.
                    n = (nNumCorrections - 1) - nItem
                    System.Array.Copy(atCorrections, nItem + 1, atCorrections, nItem, n)
                Else
                    'Item not in list
                    Return False
                End If
            Else
                'List is empty
                Return False
            End If
            nNumCorrections -= 1

            If (nNumCorrections > 0) Then
                ' Shrinking the array keeps its length equal to the count, which CopyTo relies on.
                ReDim Preserve atCorrections(nNumCorrections - 1)
            Else
                ' An empty list goes back to Nothing, the same state as a new instance, so Add and
                ' Remove take their empty-list paths.
                atCorrections = Nothing
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Only dQuoteDate affects which entry is removed; the posted date and prices are filled in but
    ''' Remove does not compare them.
    ''' </summary>
    Public Function Remove(ByVal dDatePosted As Date, ByVal dQuoteDate As Date, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fVolume As Single) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim tCorrection As TypeCorrection

            tCorrection.dDatePosted = dDatePosted
            tCorrection.tBar.dDate = dQuoteDate
            tCorrection.tBar.tQuote.fOpen = fOpen
            tCorrection.tBar.tQuote.fHigh = fHigh
            tCorrection.tBar.tQuote.fLow = fLow
            tCorrection.tBar.tQuote.fClose = fClose
            tCorrection.tBar.tQuote.fVolume = fVolume

            Return Remove(tCorrection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Function Remove(ByVal atCorrections() As TypeCorrection, ByVal nNumCorrections As Integer) As Boolean
        Dim sStack As String = String.Empty
        Try
            Dim bResult As Boolean
            ' Runs from the end of the passed array to its start. The non-short-circuit Or tries
            ' every removal and returns True if any succeeded.
            For n As Integer = nNumCorrections - 1 To 0 Step -1
                bResult = bResult Or Remove(atCorrections(n))
            Next

            Return bResult

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function


    ''' <summary>
    ''' Expects an empty instance; the assert only fires in debug builds, and any existing entries
    ''' are replaced.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
        Dim sStack As String = String.Empty
        Try
            Debug.Assert(nNumCorrections = 0)
            tSymbol.sSymbol = StringFromBinary(oBin)
            ' The count is stored as an Int16. A zero count gives ReDim(-1), which makes an empty
            ' array rather than Nothing.
            nNumCorrections = oBin.ReadInt16
            ReDim atCorrections(nNumCorrections - 1)
            For n As Integer = 0 To nNumCorrections - 1
                atCorrections(n).FromBinary(oBin, nPriceType, bTimeStamps)
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Layout: symbol string, Int16 count, then each correction in array order. A count above
    ''' Short.MaxValue makes CShort throw.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean)
        Dim sStack As String = String.Empty
        Try
            StringToBinary(tSymbol.sSymbol, oBin)
            oBin.Write(CShort(nNumCorrections))
            For n As Integer = 0 To nNumCorrections - 1
                ' A posted date at the DateTime limits is logged but still written.
                If (bTimeStamps) Then
                    'Make sure date is valid
                    If (atCorrections(n).dDatePosted <= Date.MinValue OrElse _
                        atCorrections(n).dDatePosted >= Date.MaxValue) Then
                        LogMsg("CSymbolCorrection.ToBinary", "{0}: Invalid date written - {1}.", tSymbol.sSymbol, atCorrections(n).dDatePosted)
                    End If
                End If
                atCorrections(n).ToBinary(oBin, nPriceType, bTimeStamps)
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    Public Function Size(ByVal bTimeStamps As Boolean, ByVal nPriceType As enuPriceType) As Integer
        Dim sStack As String = String.Empty
        Try
            ' The symbol's size, 2 bytes for the Int16 count, and one fixed-size record per
            ' correction.
            Size = tSymbol.Size + Len(CShort(0)) + (nNumCorrections * TypeCorrection.Size(nPriceType, bTimeStamps))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Overrides Function ToString() As String
        Dim sStack As String = String.Empty
        Try
            Dim n As Integer
            Dim sResult As String
            Dim sNewLine As String
            ' One line per correction, each prefixed with the symbol and joined by CRLF with no
            ' trailing break; with no corrections the string stays Nothing.
            For n = 0 To nNumCorrections - 1
                sNewLine = tSymbol.sSymbol & "," & atCorrections(n).ToString
                If (n < (nNumCorrections - 1)) Then sNewLine &= vbCrLf
                sResult &= sNewLine
            Next

            Return sResult
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

    Public Sub CopyTo(ByVal oDst As CSymbolCorrection)
        Dim sStack As String = String.Empty
        Try
            If (Me.atCorrections IsNot Nothing) Then
                ' Sizes the destination to the count before CopyTo, which copies the whole source
                ' array; this works because the source array's length always equals the count. The
                ' symbol is not copied.
                ReDim oDst.atCorrections(nNumCorrections - 1)
                Me.atCorrections.CopyTo(oDst.atCorrections, 0)
            Else
                oDst.atCorrections = Nothing
            End If
            oDst.nNumCorrections = Me.nNumCorrections
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Compares by symbol in the same way as CSymbolQuote.CompareTo, so a sorted array of these can
    ''' be searched by symbol text.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim sStack As String = String.Empty
        Try
            If (TypeOf obj Is CSymbolCorrection) Then
                Return tSymbol.CompareTo(DirectCast(obj, CSymbolCorrection).tSymbol)
            ElseIf (TypeOf obj Is TypeSymbol) Then
                Return tSymbol.CompareTo(DirectCast(obj, TypeSymbol))
            Else
                Return tSymbol.sSymbol.CompareTo(CStr(obj))
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStack, False)
        End Try
    End Function

End Class
