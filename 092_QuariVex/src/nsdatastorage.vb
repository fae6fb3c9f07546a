' Keeps, for one symbol, a sorted array of dated ratio records and moves them to and from a binary
' stream. TypeSplit is one record: an effective date, a ratio and an optional posted date, ordered
' by effective date and then by posted date. CSymbolSplit owns the array atSplits together with
' its count nNumSplits. Add and Remove keep that array exactly nNumSplits long and sorted, which
' their Array.BinarySearch calls depend on. Serialization writes the symbol, an Int16 count and
' then each record, whose length depends on the bTimeStamps flag, so reader and writer must pass
' the same flag. Every method catches exceptions that pass the FilterNativeException filter and
' sends them to LogError.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Value type, so assigning it or reading it out of atSplits copies all three fields. CompareTo
''' ignores fRatio, so two records with the same dates but different ratios sort as equal.
''' </summary>
Public Structure TypeSplit : Implements IComparable
   Public dDate As Date          ' Date of split (really set this to be "effective as of")
   Public fRatio As Single       ' Ratio from before to after. For example, a 2:1 split has a ratio of 2.0

   ''' <summary>
   ''' Serialized only when bTimeStamps is set; on read, an out-of-range value becomes 1/1/1900.
   ''' </summary>
   Public dDatePosted As Date    ' Date this was entered

    ''' <summary>
    ''' Sets only the effective date and the ratio; dDatePosted keeps whatever value it already had.
    ''' </summary>
    Public Sub SetSplit(ByVal dDate As Date, ByVal fRatio As Single)
        Dim sNativeErrDesc As String = String.Empty

        Try
            Me.dDate = dDate
            Me.fRatio = fRatio
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Sub

   ''' <summary>
   ''' Reads the layout ToBinary writes: an OLE Automation date as Double, the ratio as Single, and,
   ''' only when bTimeStamps is True, a second Double for the posted date. The flag must match the
   ''' one used when writing, or every later record is read from the wrong offset.
   ''' </summary>
   Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal bTimeStamps As Boolean)
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim dTemp As Double

            dTemp = oBin.ReadDouble
            dDate = Date.FromOADate(dTemp)
            fRatio = oBin.ReadSingle

            If bTimeStamps Then
                dTemp = oBin.ReadDouble
                ' Values at or beyond the OLE limits of Date are not converted, so Date.FromOADate
                ' is never handed an unrepresentable value; the record still loads, with the
                ' fallback posted date.
                If dTemp > Date.MinValue.ToOADate And dTemp < Date.MaxValue.ToOADate Then
                    dDatePosted = Date.FromOADate(dTemp)
                Else
                    TraceWarning("CSymbolSplit.FromBinary", "Invalid OLE date value read: {0}.", dTemp)
                    dDatePosted = #1/1/1900#
                End If
            End If
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same 12 or 20 byte record that FromBinary reads.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal bTimeStamps As Boolean)
        Dim sNativeErrDesc As String = String.Empty

        Try
            oBin.Write(dDate.ToOADate)
            oBin.Write(fRatio)
            If bTimeStamps Then
                ' The extreme dates are only logged; the value is still written so that the record
                ' length stays fixed.
                If dDatePosted <= Date.MinValue Or dDatePosted >= Date.MaxValue Then
                    LogMsg("TypeSplit.ToBinary", "Invalid date written: {0}.", dDatePosted)
                End If
                oBin.Write(dDatePosted.ToOADate)
            End If
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Sub

    ''' <summary>
    ''' Len of a Date, a Single and a Double is 8, 4 and 8 bytes, so a record is 12 bytes without
    ''' timestamps and 20 with them, matching what ToBinary writes.
    ''' </summary>
    Public Shared Function Size(ByVal bTimeStamps As Boolean) As Integer
        Dim sNativeErrDesc As String = String.Empty

        Try
            Dim dTemp As Double
            Dim fTemp As Single
            Dim dTempDate As Date

            If bTimeStamps Then
                Size = Len(dTempDate) + Len(fTemp) + Len(dTemp)
            Else
                Size = Len(dTempDate) + Len(fTemp)
            End If
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
        End Try
    End Function


   ''' <summary>
   ''' Orders by effective date and then by posted date, both through CompareDates. fRatio plays no
   ''' part, which is why Add and Remove check the ratio separately after a binary search. Any
   ''' object that is not a TypeSplit is cast to Date and compared with dDate alone.
   ''' </summary>
   Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
      Dim sNativeErrDesc As String = String.Empty

      Try
         If TypeOf obj Is TypeSplit Then
            Dim tSplit As TypeSplit
            Dim nResult As Integer

            tSplit = CType(obj, TypeSplit)
            nResult = CompareDates(dDate, tSplit.dDate)
            If nResult = 0 Then
               nResult = CompareDates(dDatePosted, tSplit.dDatePosted)
            End If

            CompareTo = nResult
         Else
            CompareTo = CompareDates(dDate, DirectCast(obj, Date))
         End If
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function


   Public Overrides Function ToString() As String
      Dim sNativeErrDesc As String = String.Empty
      Dim sResult As String = String.Empty

      Try
         ' Fields come out as posted date first, then the effective date in short form, then the
         ' ratio; for a 2:1 split the last field is 2.
         sResult = String.Format("{0},{1},{2}", dDatePosted, dDate.ToShortDateString, fRatio)
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try

      Return sResult
   End Function

End Structure

''' <summary>
''' Holds the records for one symbol. After Add and Remove, atSplits is sorted by
''' TypeSplit.CompareTo and is either Nothing or exactly nNumSplits long; FromBinary and CopyTo
''' instead leave an empty array when the count is zero.
''' </summary>
Public Class CSymbolSplit : Implements IComparable
   Public tSymbol As TypeSymbol  ' Identity of the symbol
   Public nNumSplits As Integer
   Public atSplits() As TypeSplit


   ''' <summary>
   ''' Matches on calendar day only, ignoring time of day, and on ratios rounded to three decimals.
   ''' For example, 2.0004 and 2.0 both round to 2.000 and match, while 1.5 and 1.501 do not. Falls
   ''' through to the default False when nothing matches.
   ''' </summary>
   Public Function Contains(ByVal dDate As Date, ByVal fRatio As Single) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         If atSplits Is Nothing Then Return False
         For Each tSplit As TypeSplit In atSplits
            If tSplit.dDate.Date = dDate.Date Then
               If Math.Round(tSplit.fRatio, 3) = Math.Round(fRatio, 3) Then
                  Contains = True
                  Exit Function
               End If
            End If
         Next
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Uses the same day test as the two-argument overload, but a record with any ratio counts.
   ''' </summary>
   Public Function Contains(ByVal dDate As Date) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         If atSplits Is Nothing Then Return False
         For Each tSplit As TypeSplit In atSplits
            If tSplit.dDate.Date = dDate.Date Then
               Contains = True
               Exit Function
            End If
         Next
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Scans the whole array rather than stopping at the first hit, so that a second record on the
   ''' same day is detected. tSplit receives the first match and still holds it when the exception
   ''' is built, so PrevRatio is the earlier record's ratio. Returns False when no day matches.
   ''' </summary>
   Public Function TryGetSplit(ByVal dDate As Date, ByRef tSplit As TypeSplit) As Boolean
      Dim sNativeErrDesc As String = String.Empty
      Dim bFound As Boolean = False

      Try
         Dim tTempSplit As TypeSplit

         If atSplits Is Nothing Then Return False
         For Each tTempSplit In atSplits
            If tTempSplit.dDate.Date = dDate.Date Then
               If bFound Then
                  Throw New Exception(String.Format("{0} : Duplicate split/dividend on {1}, " & _
                                                    "CurRatio={2}, PrevRatio={3}", _
                                                    tSymbol.sSymbol, dDate.ToShortDateString, _
                                                    tTempSplit.fRatio, tSplit.fRatio))
               Else
                  bFound = True
                  tSplit = tTempSplit
               End If
            End If
         Next
         TryGetSplit = bFound
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Rejects only a record equal on effective date, posted date and ratio; a record with the same
   ''' dates but a different ratio is appended as a new entry. Returns True when the record was
   ''' added.
   ''' </summary>
   Public Function Add(ByVal tSplit As TypeSplit) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
          If Not atSplits Is Nothing Then
              ' Check if the split being added already exists;
              '  addition will fail if BinarySearch returns a non-negative value
              '  and the ratios match, since BinarySearch will only return a non-negative
              '  value if the value it is searching for exactly matches one in the list.
              Dim nEntryIndex As Integer = Array.BinarySearch(atSplits, tSplit)
              ' BinarySearch compares with TypeSplit.CompareTo, so an exact match here means both
              ' dates are equal. When several entries share those dates, only the one the search
              ' lands on has its ratio checked.
              If nEntryIndex >= 0 AndAlso atSplits(nEntryIndex).fRatio = tSplit.fRatio Then
                  Return False
              End If
          End If

         ' Grows the array by one slot. This works because the array length equals nNumSplits
         ' before the call, so index nNumSplits is the new last slot.
         ReDim Preserve atSplits(nNumSplits)
         With atSplits(nNumSplits)
            .dDate = tSplit.dDate
            .fRatio = tSplit.fRatio
            .dDatePosted = tSplit.dDatePosted
         End With
         nNumSplits = nNumSplits + 1

         ' Sorting after every insert keeps the order that the binary searches in Add and Remove
         ' need. For example, adding a 5/1/2019 record to an array holding one dated 1/10/2020
         ' puts the new record at index 0.
         If nNumSplits > 1 Then
            Array.Sort(atSplits, 0, nNumSplits)
         End If

         Return True
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Builds a record from its parts and defers to Add(TypeSplit), so the same duplicate rule
   ''' applies.
   ''' </summary>
   Public Function Add(ByVal dDatePosted As Date, ByVal dDate As Date, ByVal fRatio As Single) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim tTempSplit As TypeSplit

         tTempSplit.dDatePosted = dDatePosted
         tTempSplit.dDate = dDate
         tTempSplit.fRatio = fRatio

         Return Add(tTempSplit)
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Adds the first nNumSplits entries of the given array; the parameters shadow the fields of the
   ''' same names here. Or, rather than OrElse, makes every Add run even after one has returned
   ''' True. The result is True if any entry was added.
   ''' </summary>
   Public Function Add(ByVal atSplits() As TypeSplit, ByVal nNumSplits As Integer) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim bChanged As Boolean
         Dim nSplit As Integer

         For nSplit = 0 To nNumSplits - 1
            bChanged = bChanged Or Add(atSplits(nSplit))
         Next

         Return bChanged
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Finds the record by both dates, requires an exact ratio match, then closes the gap and
   ''' shrinks the array. Example: with three records and a match at index 0, nTrailingOnes is 2, so
   ''' elements 1 and 2 move to slots 0 and 1 and the array is cut to two elements.
   ''' </summary>
   Public Function Remove(ByVal tSplit As TypeSplit) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         If Not atSplits Is Nothing Then
            Dim nEntryIndex As Integer = Array.BinarySearch(atSplits, tSplit)
            ' Computed before the index is known to be valid; it is used only when nEntryIndex is
            ' non-negative.
            Dim nTrailingOnes As Integer = nNumSplits - 1 - nEntryIndex
            If nEntryIndex >= 0 Then
               If atSplits(nEntryIndex).fRatio = tSplit.fRatio Then
                  Array.Copy(atSplits, nEntryIndex + 1, atSplits, nEntryIndex, nTrailingOnes)
               Else
                  Return False
               End If
            Else
               Return False
            End If
         Else
            Return False
         End If
         nNumSplits = nNumSplits - 1
         If nNumSplits > 0 Then
            ReDim Preserve atSplits(nNumSplits - 1)
         Else
            ' Removing the last record leaves atSplits as Nothing, which the Nothing checks in the
            ' other methods handle.
            atSplits = Nothing
         End If

         Return True
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Builds a record from its parts and defers to Remove(TypeSplit), so matching uses both dates
   ''' and the exact ratio.
   ''' </summary>
   Public Function Remove(ByVal dDatePosted As Date, ByVal dDate As Date, ByVal fRatio As Single) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim tTempSplit As TypeSplit

         tTempSplit.dDatePosted = dDatePosted
         tTempSplit.dDate = dDate
         tTempSplit.fRatio = fRatio

         Return Remove(tTempSplit)
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Tries each of the first nNumSplits entries, from last to first. Or keeps every Remove
   ''' running, and the result is True if any record was removed.
   ''' </summary>
   Public Function Remove(ByVal atSplit() As TypeSplit, ByVal nNumSplits As Integer) As Boolean
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim bChanged As Boolean

         For nSplit As Integer = nNumSplits - 1 To 0 Step -1
            bChanged = bChanged Or Remove(atSplit(nSplit))
         Next

         Return bChanged
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Reads the symbol, an Int16 count and that many records. Nothing is sorted here, so Add and
   ''' Remove expect the records in the sorted order that ToBinary writes from a sorted array. A
   ''' count of zero gives an empty array rather than Nothing.
   ''' </summary>
   Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal bTimeStamps As Boolean)
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim nSplit As Integer

         tSymbol.sSymbol = StringFromBinary(oBin)
         nNumSplits = oBin.ReadInt16
         ReDim atSplits(nNumSplits - 1)
         For nSplit = 0 To nNumSplits - 1
            atSplits(nSplit).FromBinary(oBin, bTimeStamps)
         Next
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Sub

   ''' <summary>
   ''' The count is stored as Int16, so CShort raises an overflow when there are more than 32767
   ''' records.
   ''' </summary>
   Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal bTimeStamps As Boolean)
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim nSplit As Integer

         StringToBinary(tSymbol.sSymbol, oBin)
         oBin.Write(CShort(nNumSplits))
         For nSplit = 0 To nNumSplits - 1
            atSplits(nSplit).ToBinary(oBin, bTimeStamps)
         Next
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Sub

   ''' <summary>
   ''' Produces a header line, then one tab-indented TypeSplit.ToString line per record. The
   ''' header's own line break plus the one placed before each record leaves a blank line after the
   ''' header.
   ''' </summary>
   Public Overrides Function ToString() As String
      Dim sNativeErrDesc As String = String.Empty

      Try
         Dim nSplit As Integer
         Dim sResult As String

         sResult = "Splits for " & tSymbol.sSymbol & ":" & vbCrLf
         For nSplit = 0 To nNumSplits - 1
            sResult = sResult & vbCrLf & vbTab & atSplits(nSplit).ToString
         Next
         ToString = sResult
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

   ''' <summary>
   ''' Copies the records and the count into oDst, but not tSymbol. Each TypeSplit is a value type,
   ''' so oDst gets its own copies. The new array is exactly nNumSplits long, and empty when the
   ''' count is zero.
   ''' </summary>
   Public Sub CopyTo(ByVal oDst As CSymbolSplit)
      Dim sNativeErrDesc As String = String.Empty

      Try
         ReDim oDst.atSplits(nNumSplits - 1)
         If atSplits IsNot Nothing Then atSplits.CopyTo(oDst.atSplits, 0)
         oDst.nNumSplits = nNumSplits
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Sub


   ''' <summary>
   ''' Compares by symbol, through TypeSymbol.CompareTo, against another CSymbolSplit or a
   ''' TypeSymbol. Any other object is cast to String and compared with sSymbol alone, so a sorted
   ''' collection can be searched by a bare symbol string.
   ''' </summary>
   Public Overloads Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
      Dim sNativeErrDesc As String = String.Empty

      Try
         If TypeOf obj Is CSymbolSplit Then
            CompareTo = Me.tSymbol.CompareTo(CType(obj, CSymbolSplit).tSymbol)
         ElseIf TypeOf obj Is TypeSymbol Then
            CompareTo = Me.tSymbol.CompareTo(CType(obj, TypeSymbol))
         Else
            CompareTo = tSymbol.sSymbol.CompareTo(DirectCast(obj, String))
         End If
      Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeErrDesc)
         LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrDesc, False)
      End Try
   End Function

End Class
