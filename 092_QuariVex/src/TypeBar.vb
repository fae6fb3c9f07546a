' Defines fixed-layout binary records for a price history store: a dated bar wrapping a quote, a
' general history header, and headers for quotes, corrections and splits, plus a file-listing
' record and a rename record. Each record with FromBinary and ToBinary reads and writes its fields
' in one fixed order, so a file is only readable if the reader calls these in the same sequence
' the writer did. Shared Size functions return the byte counts those writes produce. Comparisons
' order bars, files and renames mainly by date through modPrilaVikStorage.CompareDates. Every
' method wraps its body in a Try whose filter, FilterNativeException, fills sNativeExceptionInfo;
' when the filter accepts, LogError records the error and a Function returns its type's default
' value.
Imports System.IO
Imports ZenveLor.modOTError

Public Structure TypeBar
    Implements IComparable

    ''' <summary>
    ''' Stored on disk as an 8-byte OLE Automation double through ToOADate and FromOADate, not as
    ''' ticks.
    ''' </summary>
    Public dDate As Date
    Public tQuote As TypeQuote 'Volume and Open Interest quotes are single
    '                              precision to save disk space

    Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal nPriceType As modPrilaVikStorage.enuPriceType)
        Const sPROC_NAME As String = "FromBinary"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' The read order mirrors ToBinary: the date double comes first, then the quote bytes,
            ' whose layout depends on nPriceType. The same price type must be passed here as was
            ' used when writing, or every later field is misaligned. Date.FromOADate throws
            ' ArgumentException if the double is outside the OA date range.
            dDate = Date.FromOADate(oBin.ReadDouble)
            tQuote.FromBinary(oBin, nPriceType)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try

    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter, ByVal nPriceType As modPrilaVikStorage.enuPriceType)
        Const sPROC_NAME As String = "ToBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            ' Writes exactly the 8 bytes that FromBinary reads back first and that Size counts as
            ' Len(Value).
            oBin.Write(dDate.ToOADate)
            tQuote.ToBinary(oBin, nPriceType)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Gives the on-disk length of one bar for a price type, matching what ToBinary writes. For
    ''' example, if TypeQuote.Size returns 20 for some type, a bar takes 8 + 20 = 28 bytes, so
    ''' record N starts at offset N * 28 after whatever headers precede it.
    ''' </summary>
    Public Shared Function Size(ByVal nPriceType As modPrilaVikStorage.enuPriceType) As Integer
        Const sPROC_NAME As String = "Size"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Dim Value As Double
            ' Len on a Double local returns 8, the byte count of the date written by
            ' oBin.Write(Double).
            Return Len(Value) + TypeQuote.Size(nPriceType)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

    ''' <summary>
    ''' Declared Shadows rather than Overrides, so only a call through a TypeBar-typed variable
    ''' reaches this text. A boxed bar used as Object gets the inherited ValueType.ToString instead.
    ''' The date uses the current culture's default format, followed by a comma and the quote's own
    ''' text.
    ''' </summary>
    Public Shadows Function ToString() As String
        Const sPROC_NAME As String = "ToString"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Return String.Format("{0},{1}", dDate, tQuote.ToString())
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

    ''' <summary>
    ''' Emptiness is decided by the quote alone for the given price type; the date is not
    ''' considered.
    ''' </summary>
    Public Function IsEmpty(ByVal nPriceType As modPrilaVikStorage.enuPriceType) As Boolean
        Const sPROC_NAME As String = "IsEmpty"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            Return tQuote.IsEmpty(nPriceType)
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

    ''' <summary>
    ''' Typed overload orders by date first and falls back to the quote's own ordering, so two bars
    ''' on the same date are still distinguished.
    ''' </summary>
    Public Function CompareTo(ByVal tBar As TypeBar) As Integer
        Const sPROC_NAME As String = "CompareTo"
        Dim sNativeExceptionInfo As String = String.Empty


        Try

            Dim nResult As Integer

            nResult = modPrilaVikStorage.CompareDates(dDate, tBar.dDate)
            ' The Integer is used as a Boolean, so any nonzero result from CompareDates counts as
            ' True and is returned with its sign intact.
            If nResult Then Return nResult
            Return tQuote.CompareTo(tBar.tQuote)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the typed overload, this IComparable version compares dates only and ignores the
    ''' quote. It also accepts a bare Date as the other operand, so a caller can search or compare a
    ''' bar collection with a Date as the key. Any other type fails in CType with
    ''' InvalidCastException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Const sPROC_NAME As String = "CompareTo"
        Dim sNativeExceptionInfo As String = String.Empty


        Try

            If TypeOf obj Is TypeBar Then
                ' The boxed argument is unboxed into a local copy here, so nothing done to tBar
                ' affects the caller's value.
                Dim tBar As TypeBar = obj
                Return modPrilaVikStorage.CompareDates(dDate, tBar.dDate)
            Else
                Return modPrilaVikStorage.CompareDates(dDate, CType(obj, Date))
            End If

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

End Structure


''' <summary>
''' The sort key is dFileDate alone; the remaining fields are carried along for the caller and take
''' no part in ordering.
''' </summary>
Public Structure TypeFileInfo
    Implements IComparable

    ' this struct is being used to sort the files when trying to list them
    ' in reverse chronological order.
    Public sFileName As String
    Public nFileSize As Long
    Public dFileDate As Date
    Public bArchive As Boolean
    Public dLastUpdated As Date
    Public bTimeStamps As Boolean ' whether this file has timestamps - set based on file size
    Public colData As SortedList

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Const sPROC_NAME As String = "CompareTo"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim OtherFileInfo As TypeFileInfo
            ' CType unboxes a copy of the other record and throws InvalidCastException if obj is
            ' not a TypeFileInfo.
            OtherFileInfo = CType(obj, TypeFileInfo)
            ' The return value is assigned to the function name rather than returned, so it is
            ' what the Function yields when the Try completes.
            CompareTo = modPrilaVikStorage.CompareDates(dFileDate, OtherFileInfo.dFileDate)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function
End Structure

Public Structure TypeHistHeader
    ' nSize will contain the size of the header.  This is
    ' important for accommodating changes to the header without losing the ability
    ' to read older files.
    Public nSize As Short    ' 16 bits
    Public nVersion As Short ' 16 bits
    ''' <summary>
    ''' On disk this is always a 16-bit value, whatever the enum's underlying type, because ToBinary
    ''' writes CShort and FromBinary reads Int16.
    ''' </summary>
    Public nPriceType As modPrilaVikStorage.enuPriceType ' 16 bits
    Public tSymbol As TypeSymbol

    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Const sPROC_NAME As String = "FromBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            ' Fields are read in the order ToBinary writes them: size, version, price type, then
            ' symbol. nSize is only loaded into the field, and the stream position afterwards
            ' depends on how many bytes tSymbol.FromBinary consumes.
            nSize = oBin.ReadInt16
            nVersion = oBin.ReadInt16
            ' CType performs no range check, so a stored number with no matching enum member is
            ' kept as an unnamed enum value.
            nPriceType = CType(oBin.ReadInt16, modPrilaVikStorage.enuPriceType)
            tSymbol.FromBinary(oBin)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub
    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Const sPROC_NAME As String = "ToBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            ' nSize is recomputed on every write so the stored size always matches the fields
            ' being written: 2 + 2 + 2 + tSymbol.Size. For example, a 12-byte symbol gives 18.
            ' This also changes nSize on the variable ToBinary was called on.
            nSize = Len(nSize) + Len(nVersion) + Len(CShort(nPriceType)) + tSymbol.Size
            oBin.Write(nSize)
            oBin.Write(nVersion)
            ' CShort throws OverflowException if the enum value does not fit in 16 bits.
            oBin.Write(CShort(nPriceType))
            tSymbol.ToBinary(oBin)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub

End Structure

' Contains the file header for unadjusted history storage files
Public Structure TypeQuotesHeader  ' This header is preceded by a TypeHistHeader strucure
    ''' <summary>
    ''' This record follows a TypeHistHeader and repeats the version and price type fields for the
    ''' quotes section.
    ''' </summary>
    Public nVersion As Short    ' 16 bits
    Public nPriceType As modPrilaVikStorage.enuPriceType
    Public nNumQuotes As Integer ' 32 bits
    Public bTimeStamps As Boolean  ' If true, timestamps follow quotes and this flag is after corrections in file




    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Const sPROC_NAME As String = "FromBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            nVersion = oBin.ReadInt16
            nPriceType = CType(oBin.ReadInt16, modPrilaVikStorage.enuPriceType)
            nNumQuotes = oBin.ReadInt32
            ' CBool treats any nonzero byte as True, so both 1 and 255 read back as True.
            bTimeStamps = CBool(oBin.ReadByte)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Const sPROC_NAME As String = "ToBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            oBin.Write(nVersion)
            oBin.Write(CShort(nPriceType))
            oBin.Write(nNumQuotes)
            ' In VB, CByte(True) is 255 and CByte(False) is 0, so a set flag is stored as 255.
            ' FromBinary accepts it because any nonzero byte reads back as True.
            oBin.Write(CByte(bTimeStamps))

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 9: two Shorts (2 + 2), one Integer (4) and one Byte (1), which is exactly what
    ''' ToBinary writes for version, price type, count and flag.
    ''' </summary>
    Public Shared Function Size() As Integer
        Const sPROC_NAME As String = "Size"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim nType As Short
            Dim nType2 As Integer
            Dim nType3 As Byte

            Return 2 * Len(nType) + Len(nType2) + Len(nType3)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function
End Structure

' Contains the file header for unadjusted history storage files
Public Structure TypeCorrectionsHeader  ' This header is preceded by a TypeHistHeader strucure
    Public nVersion As Short    ' 16 bits
    Public nPriceType As modPrilaVikStorage.enuPriceType

    ''' <summary>
    ''' Declares how many correction records a reader should expect after this header.
    ''' </summary>
    Public nNumCorrections As Integer ' 32 bits
    Public bTimeStamps As Boolean  ' If true, timestamps follow quotes and this flag is after corrections in file


    ''' <summary>
    ''' Same layout and read order as TypeQuotesHeader, with the count taken as the number of
    ''' corrections.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Const sPROC_NAME As String = "FromBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            nVersion = oBin.ReadInt16
            nPriceType = CType(oBin.ReadInt16, modPrilaVikStorage.enuPriceType)
            nNumCorrections = oBin.ReadInt32
            bTimeStamps = CBool(oBin.ReadByte)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Const sPROC_NAME As String = "ToBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            oBin.Write(nVersion)
            oBin.Write(CShort(nPriceType))
            oBin.Write(nNumCorrections)
            ' The flag byte is 255 for True and 0 for False, as in the quotes header.
            oBin.Write(CByte(bTimeStamps))
        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 9, the same layout as TypeQuotesHeader: 2 + 2 + 4 + 1.
    ''' </summary>
    Public Shared Function Size() As Integer
        Const sPROC_NAME As String = "Size"
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim nType As Short
            Dim nType2 As Integer
            Dim nType3 As Byte

            Return 2 * Len(nType) + Len(nType2) + Len(nType3)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function
End Structure

''' <summary>
''' Has no price type field, so its layout is shorter than the quotes and corrections headers:
''' version, split count, flag.
''' </summary>
Public Structure TypeSplitsHeader
    Public nVersion As Short    ' 16 bits
    Public nNumSplits As Integer ' 32 bits
    Public bTimeStamps As Boolean  ' If true, timestamps follow quotes and this flag is after corrections in file


    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Const sPROC_NAME As String = "FromBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            nVersion = oBin.ReadInt16
            nNumSplits = oBin.ReadInt32
            ' CBool maps any nonzero byte to True.
            bTimeStamps = CBool(oBin.ReadByte)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Const sPROC_NAME As String = "ToBinary"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            oBin.Write(nVersion)
            oBin.Write(nNumSplits)
            ' The flag byte is 255 for True and 0 for False, and FromBinary reads any nonzero byte
            ' back as True.
            oBin.Write(CByte(bTimeStamps))

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub
    Public Shared Function Size() As Integer
        Const sPROC_NAME As String = "Size"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim nType As Short
            Dim nType2 As Integer
            Dim nType3 As Byte

            ' Returns 7 (2 + 4 + 1), matching the three writes in ToBinary. The Short is counted
            ' once here, unlike the 9-byte headers that also hold a price type.
            Return Len(nType) + Len(nType2) + Len(nType3)

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function
End Structure

' Rename Record
Public Structure TypeRenameRec
    Implements IComparable

    Public tOldSym As TypeSymbol
    Public tNewSym As TypeSymbol
    Public dRenameDate As Date

    ''' <summary>
    ''' Orders rename records by old symbol, then new symbol, then rename date, so records for the
    ''' same old symbol sort together and their renames fall in date order.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Const sPROC_NAME As String = "CompareTo"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            Dim objTypeRenameRec As TypeRenameRec
            Dim nResult As Integer
            ' CType unboxes a copy and throws InvalidCastException if obj is not a TypeRenameRec.
            objTypeRenameRec = CType(obj, TypeRenameRec)
            nResult = tOldSym.CompareTo(objTypeRenameRec.tOldSym)
            ' Each nonzero Integer result is treated as True, so the first field that differs
            ' decides the order with its sign passed through unchanged.
            If nResult Then
                CompareTo = nResult
            Else
                nResult = tNewSym.CompareTo(objTypeRenameRec.tNewSym)
                If nResult Then
                    CompareTo = nResult
                Else
                    ' Old and new Symbols match
                    ' Compare RenameDates
                    nResult = modPrilaVikStorage.CompareDates(dRenameDate, objTypeRenameRec.dRenameDate)
                    If nResult Then
                        CompareTo = nResult
                    Else
                        ' Reached only when the old symbol, new symbol and rename date all compare
                        ' equal.
                        CompareTo = 0
                    End If
                End If
            End If

        Catch e As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

End Structure
