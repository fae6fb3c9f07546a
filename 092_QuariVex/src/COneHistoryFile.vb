' Keeps a disk cache of price bars for one country and one symbol type in a single binary file,
' and serves those bars from memory. Each bar holds a date, open, high, low, close and volume. The
' outer class owns a SortedList of COneFileSymbol objects keyed by upper-case symbol. Create fills
' the list from a database and Save writes it out; Load or LoadSymbolsInfo read it back;
' LoadHistory, AppendHistory and the update, rename, split and check members read or change it in
' memory. The file holds a fixed header, then a table of fixed-size symbol records, then one
' fixed-size bar block per symbol sized for MaxNumBars bars, which lets BeginWrite and EndWrite
' bracket in-place rewrites of single records and blocks. The outer class's public methods wrap
' their work in a filtered handler: an exception that FilterNativeException accepts is logged and
' swallowed, so the method returns its type's default value.
Imports ZenveLor
Imports ZenveLor.ModuleGlobals
Imports VelnoMex
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.modMathUtils
Imports VelnoMex.modUtilityMain
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Owns the in-memory symbol list, the load flags and the cache file path. LoadHistory returns
''' False until the cache is fully loaded, so the instance goes through Initialize, CheckFile or
''' Load before it serves data.
''' </summary>
Public Class COneHistoryFile
    Implements IDisposable

    Public Event StatusMessage(ByVal sStatus As String)
    Public Event PercentDone(ByVal nPercent As Integer)

    ''' <summary>
    ''' Callback shapes accepted by InitializeStatus. When the required callbacks are supplied,
    ''' Status and Progress forward to them instead of to the built-in progress form.
    ''' </summary>
    Public Delegate Sub DelegateStatus(ByVal sStatus As String)
    Public Delegate Sub DelegateProgress(ByVal nProgress As Integer)

    Public Partial Structure TypeOneFileHeader
        ''' <summary>
        ''' ToBinary and FromBinary serialise these fields in declaration order: an Int16 version,
        ''' an Int32 bar limit, an Int32 symbol count, the end date as an OLE Automation double and
        ''' the corrupted flag as an Int32. That makes 22 bytes in all (2 + 3 × 4 + 8).
        ''' </summary>
        Public nVersion As Short
        ''' <summary>
        ''' Every bar block in the file is reserved for this many bars, so this value fixes the
        ''' file's layout; CheckFileHeader moves the file aside when it differs from the instance's
        ''' setting.
        ''' </summary>
        Public nMaxNumBars As Integer
        Public nNumSymbols As Integer
        ''' <summary>
        ''' SaveInternal sets this to the latest last-bar date over all symbols;
        ''' IsCacheFileCorrupted compares it with the database's last history update date.
        ''' </summary>
        Public dEndDate As DateTime
        Public nCorrupted As enuCorruptedData

        ''' <summary>
        ''' Sets only the version and the bar limit; the symbol count, end date and flag keep their
        ''' defaults until the caller fills them.
        ''' </summary>
        Public Sub New(ByVal nVersion As Short, ByVal nMaxNumBars As Integer)
            Me.nVersion = nVersion
            Me.nMaxNumBars = nMaxNumBars
        End Sub

        ''' <summary>
        ''' Reads in the same order ToBinary writes, so the reader must be positioned at the start
        ''' of the file.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader)

            Dim sKey As String = String.Empty

            Try

                nVersion = oBin.ReadInt16
                nMaxNumBars = oBin.ReadInt32
                nNumSymbols = oBin.ReadInt32
                dEndDate = DateTime.FromOADate(oBin.ReadDouble)
                ' The Int32 is assigned to the enum field by implicit conversion, without a range
                ' check.
                nCorrupted = oBin.ReadInt32

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
            End Try

        End Sub

        ''' <summary>
        ''' Writes the 22-byte header at the writer's current position; SaveInternal,
        ''' SetFileVersionCurrent and SetFileCorruptedFlag seek to 0 before they call it.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)

            Dim sKey As String = String.Empty

            Try

                oBin.Write(nVersion)
                oBin.Write(nMaxNumBars)
                oBin.Write(nNumSymbols)
                oBin.Write(dEndDate.ToOADate)
                oBin.Write(Convert.ToInt32(nCorrupted))

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
            End Try

        End Sub

        ''' <summary>
        ''' Len of Short, Integer and Double is 2, 4 and 8 bytes, giving 2 + 12 + 8 = 22, which is
        ''' also the byte offset of the first symbol record.
        ''' </summary>
        Public Shared Function Size() As Integer

            Dim sKey As String = String.Empty

            Try

                Size = 1 * Len(New Short) + _
                    3 * Len(New Integer) + _
                    1 * Len(New Double)

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
            End Try

        End Function

    End Structure

    ''' <summary>
    ''' Holds one symbol's descriptor, its two file offsets and its bars as six parallel arrays
    ''' indexed by bar. The arrays must stay in ascending date order because AppendBars, UpdateData,
    ''' GetPartialData and CheckBar find dates with Array.BinarySearch. Only the first mnNumBars
    ''' entries are valid, and the arrays may be longer than that.
    ''' </summary>
    Private Class COneFileSymbol
        Implements IDisposable

        ''' <summary>
        ''' Fixed widths of the space-padded text fields in a symbol record, one byte per character
        ''' under the ASCII encoding the writers use. With the type byte and the Int32 bars offset,
        ''' a record is 12 + 2 + 16 + 1 + 4 = 35 bytes.
        ''' </summary>
        Const SYM_LEN As Integer = 12
        Const COUNTRY_LEN As Integer = 2
        Const EXCHANGE_LEN As Integer = 16

        Public mtSymbol As TypeSymbol
        ''' <summary>
        ''' File position of this symbol's record. The value 0 means the symbol has no place in the
        ''' file yet, since real records start after the 22-byte header; SaveSymbolInfo and
        ''' RenameSymbol rely on this.
        ''' </summary>
        Public mlSymbolOffset As Long
        ''' <summary>
        ''' File position of this symbol's bar block; here too 0 means there is no block, and
        ''' SaveSymbolHistory then writes nothing.
        ''' </summary>
        Public mnBarsOffset As Integer
        Public madDate() As DateTime
        Public mafOpen() As Single
        Public mafHigh() As Single
        Public mafLow() As Single
        Public mafClose() As Single
        Public mafVolume() As Single
        ''' <summary>
        ''' Number of valid bars at the front of the arrays.
        ''' </summary>
        Public mnNumBars As Integer

        ''' <summary>
        ''' Reads a symbol record at the reader's current position; the bars are read only when
        ''' ReadBars is called later.
        ''' </summary>
        Public Sub New(ByVal oBin As BinaryReader)

            MyBase.New()

            FromBinary(oBin)

        End Sub

        ''' <summary>
        ''' Creates a symbol that exists only in memory, with both offsets at 0 and no bars.
        ''' </summary>
        Public Sub New(ByVal tSymbol As TypeSymbol)

            MyBase.New()

            mtSymbol = tSymbol
            mlSymbolOffset = 0

        End Sub

        ''' <summary>
        ''' Records the start position before reading so a later in-place rewrite can seek back to
        ''' it. Padding spaces are trimmed and the text is upper-cased, which is why the mListData
        ''' keys come out upper-case.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader)

            mlSymbolOffset = oBin.BaseStream.Position
            mtSymbol.sSymbol = New String(oBin.ReadChars(SYM_LEN)).TrimEnd(QuariVex.COneHistoryFile.TRIM_CHAR).ToUpper
            mtSymbol.sCountry = New String(oBin.ReadChars(COUNTRY_LEN)).TrimEnd(QuariVex.COneHistoryFile.TRIM_CHAR).ToUpper
            mtSymbol.sExchange = New String(oBin.ReadChars(EXCHANGE_LEN)).TrimEnd(QuariVex.COneHistoryFile.TRIM_CHAR).ToUpper
            ' The type is stored as a single byte; ToBinary converts it back with CByte.
            mtSymbol.nType = oBin.ReadByte
            mnBarsOffset = oBin.ReadInt32

        End Sub

        ''' <summary>
        ''' Padding keeps each text field at its fixed width, so consecutive records stay exactly 35
        ''' bytes apart.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)

            mlSymbolOffset = oBin.BaseStream.Position
            oBin.Write(mtSymbol.sSymbol.PadRight(SYM_LEN).ToCharArray)
            oBin.Write(mtSymbol.sCountry.PadRight(COUNTRY_LEN).ToCharArray)
            oBin.Write(mtSymbol.sExchange.PadRight(EXCHANGE_LEN).ToCharArray)
            oBin.Write(CByte(mtSymbol.nType))
            oBin.Write(mnBarsOffset)

        End Sub

        ''' <summary>
        ''' Merges a date-sorted batch into the series and drops any bar whose five values are all
        ''' zero. With no bars yet, the arrays are allocated at the batch size and filled. Otherwise
        ''' the batch replaces everything from its first date onward.
        ''' </summary>
        Public Sub AppendBars(ByVal atBars() As TypeBar, _
            ByVal nNumBars As Integer)

            ' Empty series: the arrays get nNumBars slots. mnNumBars ends below that count when
            ' zero bars were skipped, which leaves unused slots at the end.
            If mnNumBars = 0 Then

                AllocateData(nNumBars)
                For nBar As Integer = 0 To nNumBars - 1
                    ' A bar whose five values are all zero is treated as a placeholder and not
                    ' stored; ReadBars and CheckData skip such bars in the same way.
                    If atBars(nBar).tQuote.fOpen = 0 AndAlso _
                        atBars(nBar).tQuote.fHigh = 0 AndAlso _
                        atBars(nBar).tQuote.fLow = 0 AndAlso _
                        atBars(nBar).tQuote.fClose = 0 AndAlso _
                        atBars(nBar).tQuote.fVolume = 0 Then
                        Continue For
                    End If

                    madDate(mnNumBars) = atBars(nBar).dDate
                    mafOpen(mnNumBars) = atBars(nBar).tQuote.fOpen
                    mafHigh(mnNumBars) = atBars(nBar).tQuote.fHigh
                    mafLow(mnNumBars) = atBars(nBar).tQuote.fLow
                    mafClose(mnNumBars) = atBars(nBar).tQuote.fClose
                    mafVolume(mnNumBars) = atBars(nBar).tQuote.fVolume

                    mnNumBars += 1
                Next nBar

            Else

                Dim nIndex As Integer

                ' Example: with stored dates D1..D4, a batch starting at D3 gives nIndex 2, so D3
                ' and D4 are overwritten by the batch. A batch starting after D4 gives the
                ' complement 4 and is appended.
                nIndex = Array.BinarySearch(madDate, 0, mnNumBars, atBars(0).dDate)
                If nIndex < 0 Then
                    nIndex = Not nIndex
                    ' An insertion point of 0 means the batch starts before the first stored bar;
                    ' the series is then left unchanged.
                    If nIndex <= 0 Then Exit Sub
                End If

                ' The count is truncated before resizing so the batch is written from nIndex on;
                ' the resized arrays hold the kept bars plus room for the whole batch.
                mnNumBars = nIndex

                AllocateData(nIndex + nNumBars, True)

                For nBar As Integer = 0 To nNumBars - 1
                    If atBars(nBar).tQuote.fOpen = 0 AndAlso _
                        atBars(nBar).tQuote.fHigh = 0 AndAlso _
                        atBars(nBar).tQuote.fLow = 0 AndAlso _
                        atBars(nBar).tQuote.fClose = 0 AndAlso _
                        atBars(nBar).tQuote.fVolume = 0 Then
                        Continue For
                    End If

                    madDate(mnNumBars) = atBars(nBar).dDate
                    mafOpen(mnNumBars) = atBars(nBar).tQuote.fOpen
                    mafHigh(mnNumBars) = atBars(nBar).tQuote.fHigh
                    mafLow(mnNumBars) = atBars(nBar).tQuote.fLow
                    mafClose(mnNumBars) = atBars(nBar).tQuote.fClose
                    mafVolume(mnNumBars) = atBars(nBar).tQuote.fVolume

                    mnNumBars += 1
                Next nBar

            End If

        End Sub

        ''' <summary>
        ''' Overwrite mode rebuilds the series from the batch through AppendBars. Merge mode inserts
        ''' or replaces bars one at a time, using only the newest nMaxNumBars bars of the batch.
        ''' Either way the result is trimmed to nMaxNumBars. The return value is True in overwrite
        ''' mode; in merge mode it is True when at least one bar was processed.
        ''' </summary>
        Public Function UpdateData(ByVal atBars() As TypeBar, _
            ByVal nNumBars As Integer, _
            ByVal nMaxNumBars As Integer, _
            ByVal bOverwriteAll As Boolean) As Boolean

            If bOverwriteAll Then

                ' Resetting the count sends AppendBars down its empty-series branch, which
                ' reallocates the arrays.
                mnNumBars = 0
                AppendBars(atBars, nNumBars)
                UpdateData = True

            Else

                Dim nStartBar As Integer
                Dim nBar As Integer, nIndex As Integer

                ' Example: 300 incoming bars with a limit of 250 start at index 50, because the
                ' older bars would be trimmed anyway.
                If nNumBars > nMaxNumBars Then
                    nStartBar = nNumBars - nMaxNumBars
                Else
                    nStartBar = 0
                End If

                For nBar = nStartBar To nNumBars - 1
                    ' When the date is found, the bar keeps its slot and only the values set below
                    ' are replaced.
                    nIndex = Array.BinarySearch(madDate, 0, mnNumBars, atBars(nBar).dDate)
                    If nIndex < 0 Then
                        nIndex = Not nIndex
                        If nIndex < 0 Then nIndex = 0
                        ' Each array grows to mnNumBars + 1 elements, then the tail shifts one
                        ' place right to open a slot at the insertion point. Example: with D1 and
                        ' D3 stored, a new D2 gives the complement 1; D3 moves to index 2 and D2
                        ' goes in at index 1.
                        ReDim Preserve madDate(mnNumBars)
                        ReDim Preserve mafOpen(mnNumBars)
                        ReDim Preserve mafHigh(mnNumBars)
                        ReDim Preserve mafLow(mnNumBars)
                        ReDim Preserve mafClose(mnNumBars)
                        ReDim Preserve mafVolume(mnNumBars)
                        Array.Copy(madDate, nIndex, madDate, nIndex + 1, mnNumBars - nIndex)
                        Array.Copy(mafOpen, nIndex, mafOpen, nIndex + 1, mnNumBars - nIndex)
                        Array.Copy(mafHigh, nIndex, mafHigh, nIndex + 1, mnNumBars - nIndex)
                        Array.Copy(mafLow, nIndex, mafLow, nIndex + 1, mnNumBars - nIndex)
                        Array.Copy(mafClose, nIndex, mafClose, nIndex + 1, mnNumBars - nIndex)
                        Array.Copy(mafVolume, nIndex, mafVolume, nIndex + 1, mnNumBars - nIndex)

                        madDate(nIndex) = atBars(nBar).dDate
                        mnNumBars += 1
                    End If

                    mafOpen(nIndex) = atBars(nBar).tQuote.fOpen
                    mafHigh(nIndex) = atBars(nBar).tQuote.fHigh
                    mafLow(nIndex) = atBars(nBar).tQuote.fLow
                    mafClose(nIndex) = atBars(nBar).tQuote.fClose
                    mafVolume(nIndex) = atBars(nBar).tQuote.fVolume

                    UpdateData = True
                Next nBar

            End If

            SetMaxNumBars(nMaxNumBars)

        End Function

        ''' <summary>
        ''' Keeps only the newest nMaxNumBars bars by shifting them to the front and shrinking the
        ''' arrays. Example: 260 bars with a limit of 250 drop the first 10. Nothing changes when
        ''' the count is already within the limit, even if the arrays are longer.
        ''' </summary>
        Public Sub SetMaxNumBars(ByVal nMaxNumBars As Integer)

            If mnNumBars > nMaxNumBars Then

                Dim nDelNumBars As Integer = mnNumBars - nMaxNumBars

                mnNumBars = nMaxNumBars

                Array.Copy(madDate, nDelNumBars, madDate, 0, mnNumBars)
                Array.Copy(mafOpen, nDelNumBars, mafOpen, 0, mnNumBars)
                Array.Copy(mafHigh, nDelNumBars, mafHigh, 0, mnNumBars)
                Array.Copy(mafLow, nDelNumBars, mafLow, 0, mnNumBars)
                Array.Copy(mafClose, nDelNumBars, mafClose, 0, mnNumBars)
                Array.Copy(mafVolume, nDelNumBars, mafVolume, 0, mnNumBars)

                ReDim Preserve madDate(mnNumBars - 1)
                ReDim Preserve mafOpen(mnNumBars - 1)
                ReDim Preserve mafHigh(mnNumBars - 1)
                ReDim Preserve mafLow(mnNumBars - 1)
                ReDim Preserve mafClose(mnNumBars - 1)
                ReDim Preserve mafVolume(mnNumBars - 1)

            End If

        End Sub

        ''' <summary>
        ''' Runs AdjustForSplit once for each split in the list, over the in-memory arrays. Returns
        ''' True when any of those calls returns a negative value, and returns False at once when
        ''' there are no bars.
        ''' </summary>
        Public Function ApplySplit(ByVal oSplit As CSymbolSplit) As Boolean

            'Check if data exists
            If mnNumBars = 0 Then Return False

            For nSplit As Integer = 0 To oSplit.nNumSplits - 1
                ' The function's own name serves as the accumulator: it starts False, and Or keeps
                ' any earlier True.
                ApplySplit = ApplySplit Or (AdjustForSplit(madDate, _
                    mafOpen, mafHigh, mafLow, mafClose, mafVolume, _
                    mnNumBars, oSplit.atSplits(nSplit).dDate, _
                    oSplit.atSplits(nSplit).fRatio, False, False) < 0)
            Next nSplit

        End Function

        ''' <summary>
        ''' Seeks to mnBarsOffset, so FromBinary must have run first, and expects mnNumBars to be 0.
        ''' It reads the stored count, then that many bars, each an OLE date double followed by five
        ''' singles. Each bar is read into slot mnNumBars and kept only if it is not all zero and
        ''' its date differs from the previous kept bar. Example: dates D1, D1, D2 keep D1 at slot
        ''' 0; the second D1 fills slot 1 but is not kept; D2 then overwrites slot 1 and is kept,
        ''' giving two bars.
        ''' </summary>
        Public Sub ReadBars(ByVal oBin As BinaryReader)

            oBin.BaseStream.Seek(mnBarsOffset, SeekOrigin.Begin)
            Dim nNumBars As Integer = oBin.ReadInt32
            AllocateData(nNumBars)
            For nBar As Integer = 0 To nNumBars - 1
                madDate(mnNumBars) = DateTime.FromOADate(oBin.ReadDouble)
                mafOpen(mnNumBars) = oBin.ReadSingle
                mafHigh(mnNumBars) = oBin.ReadSingle
                mafLow(mnNumBars) = oBin.ReadSingle
                mafClose(mnNumBars) = oBin.ReadSingle
                mafVolume(mnNumBars) = oBin.ReadSingle

                If mafOpen(mnNumBars) = 0 AndAlso _
                    mafHigh(mnNumBars) = 0 AndAlso _
                    mafLow(mnNumBars) = 0 AndAlso _
                    mafClose(mnNumBars) = 0 AndAlso _
                    mafVolume(mnNumBars) = 0 Then Continue For

                ' OrElse stops the first bar from being compared with index -1.
                If mnNumBars = 0 OrElse madDate(mnNumBars) <> madDate(mnNumBars - 1) Then
                    mnNumBars += 1
                End If
            Next nBar

        End Sub

        ''' <summary>
        ''' Writes the count, then the newest bars up to nMaxNumBars, in the layout ReadBars
        ''' expects. The cap keeps the block inside the slot that SaveInternal sized with
        ''' DataSize(nMaxNumBars).
        ''' </summary>
        Public Sub WriteBars(ByVal oBin As BinaryWriter, _
            ByVal nMaxNumBars As Integer)

            Dim nNumBars As Integer, nStartBar As Integer
            Dim nBar As Integer

            If mnNumBars > nMaxNumBars Then
                nStartBar = mnNumBars - nMaxNumBars
                nNumBars = nMaxNumBars
            Else
                nStartBar = 0
                nNumBars = mnNumBars
            End If

            oBin.Write(nNumBars)
            For nBar = nStartBar To nStartBar + nNumBars - 1
                oBin.Write(madDate(nBar).ToOADate)
                oBin.Write(mafOpen(nBar))
                oBin.Write(mafHigh(nBar))
                oBin.Write(mafLow(nBar))
                oBin.Write(mafClose(nBar))
                oBin.Write(mafVolume(nBar))
            Next nBar

        End Sub

        ''' <summary>
        ''' Pulls the symbol's history through LoadCachedHistory up to dEndDate with no bar limit
        ''' and merges it with AppendBars. It then runs ApplySplits and two ApplyCorrections passes
        ''' from dMinDate, the first with the flag False and the second with True. Splits and
        ''' corrections run even when nothing new was loaded.
        ''' </summary>
        Public Sub LoadCachedData(ByVal dMinDate As DateTime, _
            ByVal dEndDate As DateTime)

            Dim tBars() As TypeBar
            Dim nNumBars As Integer

            If LoadCachedHistory(mtSymbol, dEndDate, Integer.MaxValue, tBars, nNumBars) Then _
                AppendBars(tBars, nNumBars)

            ApplySplits(mtSymbol, mnNumBars, madDate, mafOpen, mafHigh, _
                mafLow, mafClose, mafVolume)

            ApplyCorrections(mtSymbol, False, dMinDate, mnNumBars, _
                madDate, mafOpen, mafHigh, mafLow, mafClose, mafVolume, Nothing)

            ApplyCorrections(mtSymbol, True, dMinDate, mnNumBars, _
                madDate, mafOpen, mafHigh, mafLow, mafClose, mafVolume, Nothing)

        End Sub

        ''' <summary>
        ''' Loads up to nMaxNumBars bars from the general history loader with no end-date cap.
        ''' Unlike LoadDBUpdatesData and LoadDBCDData, it does not trim afterwards.
        ''' </summary>
        Public Sub LoadAllData(ByVal nMaxNumBars As Integer)

            Dim tBars() As TypeBar
            Dim nNumBars As Integer

            If modDataGlobal.LoadHistory(mtSymbol, DateTime.MaxValue, nMaxNumBars, tBars, nNumBars) Then _
                AppendBars(tBars, nNumBars)

        End Sub

        ''' <summary>
        ''' Bars are merged only when LoadSavedHistoryEx returns True, and that result is also the
        ''' return value.
        ''' </summary>
        Public Function LoadSavedData(ByVal nMaxNumBars As Integer) As Boolean

            Dim tBars() As TypeBar
            Dim nNumBars As Integer

            LoadSavedData = LoadSavedHistoryEx(mtSymbol, _
                nMaxNumBars, False, tBars, nNumBars)

            If LoadSavedData Then _
                AppendBars(tBars, nNumBars)

        End Function

        ''' <summary>
        ''' Merges the bars from the update source, then trims to nMaxNumBars because AppendBars can
        ''' grow the series past the limit.
        ''' </summary>
        Public Function LoadDBUpdatesData(ByVal nMaxNumBars As Integer) As Boolean

            Dim tBars() As TypeBar
            Dim nNumBars As Integer

            LoadDBUpdatesData = goDBUpdates.LoadHistory(mtSymbol, tBars, nNumBars)
            If LoadDBUpdatesData Then
                AppendBars(tBars, nNumBars)
                SetMaxNumBars(nMaxNumBars)
            End If

        End Function

        ''' <summary>
        ''' Same as LoadDBUpdatesData but reads from goDBCD; the private LoadSavedData calls it when
        ''' a split is detected.
        ''' </summary>
        Public Function LoadDBCDData(ByVal nMaxNumBars As Integer) As Boolean

            Dim tBars() As TypeBar
            Dim nNumBars As Integer

            LoadDBCDData = goDBCD.LoadHistory(mtSymbol, tBars, nNumBars)
            If LoadDBCDData Then
                AppendBars(tBars, nNumBars)
                SetMaxNumBars(nMaxNumBars)
            End If

        End Function

        ''' <summary>
        ''' Fills the ByRef arrays with bars ending at dEndDate, or at the last bar before it when
        ''' that date is absent, and returns how many. With a limited request, it copies that many
        ''' bars ending there, clamped at the first bar. Example: an end at index 9 with 5 requested
        ''' copies indices 5 to 9; with 20 requested it copies 10 bars from index 0. It returns 0
        ''' and leaves the arrays untouched when every stored date is after dEndDate.
        ''' </summary>
        Public Function GetPartialData(ByVal dEndDate As DateTime, _
            ByVal nNumBarsToLoad As Integer, _
            ByRef adDate() As Date, _
            ByRef afOpen() As Single, _
            ByRef afHigh() As Single, _
            ByRef afLow() As Single, _
            ByRef afClose() As Single, _
            ByRef afVolume() As Single) As Integer

            Dim nIndex As Integer, nStartBar As Integer

            nIndex = Array.BinarySearch(Of DateTime)(madDate, 0, mnNumBars, dEndDate)
            If nIndex < 0 Then

                nIndex = Not nIndex
                ' An insertion point of 0 means no stored bar is on or before dEndDate.
                If nIndex <= 0 Then Exit Function

                ' Steps back from the insertion point to the last bar before dEndDate.
                nIndex -= 1

            End If

            If nNumBarsToLoad <> Integer.MaxValue Then

                nStartBar = nIndex - nNumBarsToLoad + 1
                If nStartBar < 0 Then
                    nStartBar = 0
                    nNumBarsToLoad = nIndex + 1
                End If

            Else

                ' For an unlimited request that reaches the last bar, the caller receives
                ' references to this object's own arrays, not copies, so changes made through them
                ' alter the cache. Those arrays can be longer than the returned count.
                If nIndex + 1 >= mnNumBars Then
                    adDate = madDate
                    afOpen = mafOpen
                    afHigh = mafHigh
                    afLow = mafLow
                    afClose = mafClose
                    afVolume = mafVolume
                    Return mnNumBars
                Else
                    ' Otherwise the copy starts at the first bar, with a count of mnNumBars.
                    nStartBar = 0
                    nNumBarsToLoad = mnNumBars
                End If

            End If

            ReDim adDate(nNumBarsToLoad - 1)
            ReDim afOpen(nNumBarsToLoad - 1)
            ReDim afHigh(nNumBarsToLoad - 1)
            ReDim afLow(nNumBarsToLoad - 1)
            ReDim afClose(nNumBarsToLoad - 1)
            ReDim afVolume(nNumBarsToLoad - 1)

            Array.Copy(madDate, nStartBar, adDate, 0, nNumBarsToLoad)
            Array.Copy(mafOpen, nStartBar, afOpen, 0, nNumBarsToLoad)
            Array.Copy(mafHigh, nStartBar, afHigh, 0, nNumBarsToLoad)
            Array.Copy(mafLow, nStartBar, afLow, 0, nNumBarsToLoad)
            Array.Copy(mafClose, nStartBar, afClose, 0, nNumBarsToLoad)
            Array.Copy(mafVolume, nStartBar, afVolume, 0, nNumBarsToLoad)

            Return nNumBarsToLoad

        End Function

        ''' <summary>
        ''' Compares the cached bars with a database series, newest bar first, and reports the first
        ''' difference. Each side skips its own all-zero bars independently, so only non-zero bars
        ''' are paired. The walk stops when either side runs out, so a longer series is checked only
        ''' over the overlap. sDescription is set only when something is reported.
        ''' </summary>
        Public Function CheckData(ByVal dCDDate As DateTime, _
            ByVal nNumBars As Integer, _
            ByVal adDate() As Date, _
            ByVal afOpen() As Single, _
            ByVal afHigh() As Single, _
            ByVal afLow() As Single, _
            ByVal afClose() As Single, _
            ByVal afVolume() As Single, _
            ByVal afOpenInt() As Single, _
            ByRef sDescription As String) As enuCorruptedData

            Dim nCIndex As Integer, nDIndex As Integer
            Dim bCorrupt As Boolean
            Dim bDateMismatch As Boolean
            Dim bProcess As Boolean

            ' Exactly one empty side counts as the whole symbol being corrupted; two empty sides
            ' fall through to not corrupted.
            If (nNumBars = 0) <> (mnNumBars = 0) Then
                sDescription = String.Format("Amount of data mismatch: DB={0}, Cache={1}", nNumBars, mnNumBars)
                Return enuCorruptedData.enuEntireData    'This symbol is corrupted
            End If

            nCIndex = mnNumBars - 1
            nDIndex = nNumBars - 1
            ' And evaluates both comparisons; both indexes must still be at least 0 for the loop
            ' to continue.
            Do While nCIndex >= 0 And nDIndex >= 0

                ' An iteration that skips a zero bar on either side compares nothing, and the loop
                ' runs again with the moved index.
                bProcess = True

                'Find the last non-zero record in the cache data
                If mafOpen(nCIndex) = 0 AndAlso _
                    mafHigh(nCIndex) = 0 AndAlso _
                    mafLow(nCIndex) = 0 AndAlso _
                    mafClose(nCIndex) = 0 AndAlso _
                    mafVolume(nCIndex) = 0 Then
                    nCIndex -= 1
                    bProcess = False

                End If

                'Find the last non-zero record in the DB data
                If afOpen(nDIndex) = 0 AndAlso _
                    afHigh(nDIndex) = 0 AndAlso _
                    afLow(nDIndex) = 0 AndAlso _
                    afClose(nDIndex) = 0 AndAlso _
                    afVolume(nDIndex) = 0 Then
                    nDIndex -= 1
                    bProcess = False
                End If

                'Compare the last non-zero records
                If bProcess Then

                    ' A non-zero CompareDates result counts as a mismatch; it stops the walk with
                    ' both indexes left on the mismatching pair.
                    If CompareDates(madDate(nCIndex), adDate(nDIndex)) Then
                        bCorrupt = True
                        bDateMismatch = True
                        Exit Do
                    End If

                    ' The four prices go through ComparePrices, while volume goes through
                    ' CompareSingles with a tolerance argument of 1.
                    If ComparePrices(mafOpen(nCIndex), afOpen(nDIndex)) OrElse _
                        ComparePrices(mafHigh(nCIndex), afHigh(nDIndex)) OrElse _
                        ComparePrices(mafLow(nCIndex), afLow(nDIndex)) OrElse _
                        ComparePrices(mafClose(nCIndex), afClose(nDIndex)) OrElse _
                        CompareSingles(mafVolume(nCIndex), afVolume(nDIndex), 1) Then
                        bCorrupt = True
                        Exit Do
                    End If

                    nCIndex -= 1
                    nDIndex -= 1

                End If

            Loop

            If bCorrupt Then

                If bDateMismatch Then
                    sDescription = String.Format("Dates doesn't match: Cache={0}, DB={1}", _
                        DateFormatToUS(madDate(nCIndex)), DateFormatToUS(adDate(nDIndex)))
                Else
                    sDescription = String.Format("{0}: Prices doesn't match: Cache={1};{2};{3};{4};{5}, DB={6};{7};{8};{9};{10}", _
                        DateFormatToUS(madDate(nCIndex)), mafOpen(nCIndex), mafHigh(nCIndex), mafLow(nCIndex), mafClose(nCIndex), mafVolume(nCIndex), _
                        afOpen(nDIndex), afHigh(nDIndex), afLow(nDIndex), afClose(nDIndex), afVolume(nDIndex))
                End If

                ' The kind of corruption depends on the mismatched cache bar's date: on or before
                ' dCDDate gives enuHistoricalCDData, and a later date gives enuDownloadedData.
                Return If(madDate(nCIndex) <= dCDDate, enuCorruptedData.enuHistoricalCDData, enuCorruptedData.enuDownloadedData)

            Else

                Return enuCorruptedData.enuNotCorrupted

            End If

        End Function

        ''' <summary>
        ''' Returns True only when a bar with the exact date exists and all five values match; no
        ''' bars, a missing date or any difference returns False.
        ''' </summary>
        Public Function CheckBar(ByVal tBar As TypeBar) As Boolean

            Dim nIndex As Integer

            If mnNumBars = 0 Then Exit Function

            nIndex = Array.BinarySearch(Of DateTime)(madDate, 0, mnNumBars, tBar.dDate)
            If nIndex < 0 Then Exit Function

            If ComparePrices(mafOpen(nIndex), tBar.tQuote.fOpen) OrElse _
                ComparePrices(mafHigh(nIndex), tBar.tQuote.fHigh) OrElse _
                ComparePrices(mafLow(nIndex), tBar.tQuote.fLow) OrElse _
                ComparePrices(mafClose(nIndex), tBar.tQuote.fClose) OrElse _
                CompareSingles(mafVolume(nIndex), tBar.tQuote.fVolume, 1) Then Exit Function

            CheckBar = True

        End Function

        ''' <summary>
        ''' Orders two symbols by their newest bar date. An empty series sorts before a non-empty
        ''' one, and two empty series are equal. Load and LoadSymbolsInfo use this to keep the newer
        ''' of two records for the same symbol.
        ''' </summary>
        Public Function CompareLastDateTo(ByVal oSymbol As COneFileSymbol) As Integer

            If oSymbol.mnNumBars = 0 And mnNumBars = 0 Then Return 0
            If mnNumBars = 0 And oSymbol.mnNumBars > 0 Then Return -1
            If oSymbol.mnNumBars = 0 And mnNumBars > 0 Then Return 1

            Return madDate(mnNumBars - 1).CompareTo(oSymbol.madDate(oSymbol.mnNumBars - 1))

        End Function

        ''' <summary>
        ''' Returns 35 bytes: 12 + 2 + 16 text bytes, one type byte and the Int32 bars offset.
        ''' </summary>
        Public Shared Function SymbolSize() As Integer

            Return SYM_LEN + COUNTRY_LEN + EXCHANGE_LEN + _
                Len(New Byte) + Len(New Integer)

        End Function

        ''' <summary>
        ''' Size of one bar block: an Int32 count plus room for nNumBars bars at TypeBar.Size for
        ''' OHLC. Every block is reserved at the full limit, whatever the symbol holds, so each
        ''' block starts at a fixed position.
        ''' </summary>
        Public Shared Function DataSize(ByVal nNumBars As Integer) As Integer

            Return Len(New Integer) + nNumBars * TypeBar.Size(enuPriceType.enuOHLC)

        End Function

        ''' <summary>
        ''' Drops the bar arrays but keeps mtSymbol and both offsets, so a disposed symbol still
        ''' serves as symbol-table data for GetSymbols and for in-place writes.
        ''' </summary>
        Public Sub Dispose() Implements Global.System.IDisposable.Dispose

            mnNumBars = 0
            madDate = Nothing
            mafOpen = Nothing
            mafHigh = Nothing
            mafLow = Nothing
            mafClose = Nothing
            mafVolume = Nothing

            GC.SuppressFinalize(Me)

        End Sub

        ''' <summary>
        ''' Resizes all six arrays to nNumBars elements together so they stay parallel; without
        ''' bPreserve the old contents are discarded. mnNumBars is not touched, so callers set it
        ''' themselves. A count of 0 yields empty arrays.
        ''' </summary>
        Private Sub AllocateData(ByVal nNumBars As Integer, _
            Optional ByVal bPreserve As Boolean = False)

            If bPreserve Then
                ReDim Preserve madDate(nNumBars - 1)
                ReDim Preserve mafOpen(nNumBars - 1)
                ReDim Preserve mafHigh(nNumBars - 1)
                ReDim Preserve mafLow(nNumBars - 1)
                ReDim Preserve mafClose(nNumBars - 1)
                ReDim Preserve mafVolume(nNumBars - 1)
            Else
                ReDim madDate(nNumBars - 1)
                ReDim mafOpen(nNumBars - 1)
                ReDim mafHigh(nNumBars - 1)
                ReDim mafLow(nNumBars - 1)
                ReDim mafClose(nNumBars - 1)
                ReDim mafVolume(nNumBars - 1)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' 1,048,576 bytes. Load uses it to compare file lengths in bytes with memory figures in
    ''' megabytes.
    ''' </summary>
    Const BYTES_PER_MB As Long = 1024& * 1024&
    ''' <summary>
    ''' Load's in-memory path requires consumed memory plus the file size plus a 50 MB margin to
    ''' stay under this many megabytes.
    ''' </summary>
    Const MAX_CONSUMED_MEMORY As Long = 800
    ''' <summary>
    ''' 104,857,600 bytes. Files this size or larger are read and written straight through the file
    ''' stream instead of a memory buffer.
    ''' </summary>
    Const MAX_MEMORY_FILE_SIZE As Long = 100 * BYTES_PER_MB
    ''' <summary>
    ''' SaveInternal copies its memory buffer to disk in 1 MB pieces.
    ''' </summary>
    Const CHUNK_SIZE As Integer = 1 * 1024 * 1024
    ''' <summary>
    ''' CheckVersion deletes files below version 3, IsCacheFileCorrupted and FixCacheData treat
    ''' anything below version 5 as needing repair, and SaveInternal writes version 5.
    ''' </summary>
    Const ONEFILE_VERSION_1 As Short = 1
    Const ONEFILE_VERSION_2 As Short = 2
    Const ONEFILE_VERSION_3 As Short = 3    'Add nCorrupted flag
    Const ONEFILE_VERSION_4 As Short = 4    'Sorted by symbol bars sequence for faster loading
    Const ONEFILE_VERSION_5 As Short = 5    'Volume correction
    Const CURRENT_VERSION As Short = ONEFILE_VERSION_5

    ''' <summary>
    ''' Used to trim the padding from the fixed-width text fields in symbol records.
    ''' </summary>
    Private Shared TRIM_CHAR() As Char = " ".ToCharArray

    Private msFileName As String
    Private msCountry As String
    Private mnSymbolType As enuSymbolType
    ''' <summary>
    ''' Bars kept per symbol and the size of each bar block; Load and LoadSymbolsInfo replace it
    ''' with the value from the file header.
    ''' </summary>
    Private mnMaxNumBars As Integer
    ''' <summary>
    ''' Comes from the header after a load, or from the database in Create; EndDate returns this
    ''' value once the file is loaded.
    ''' </summary>
    Private mdEndDate As DateTime
    Private mbInitialized As Boolean
    ''' <summary>
    ''' When set, Initialize defers CheckFile until the first LoadHistory, AppendHistory or
    ''' ApplySplit call.
    ''' </summary>
    Private mbLoadOnDemand As Boolean
    Private mdelProgress As DelegateProgress
    Private mdelStatus As DelegateStatus
    Private mdelEnableCancel As DelegateEnableCancel
    Private mdelIsCancelled As DelegateIsCancelled
    Private mbStatusEnabled As Boolean
    Private mbCancelEnabled As Boolean
    Private mbUserStatus As Boolean
    Private mbUserCancel As Boolean
    ''' <summary>
    ''' mbFileLoaded means the whole cache, with bars, is in memory and LoadHistory can serve it.
    ''' mbSymbolsLoaded means at least the symbol table is loaded. mbDataLoaded means the bar arrays
    ''' were read from the file and are still held. UnloadData clears mbFileLoaded and mbDataLoaded;
    ''' Unload clears all three.
    ''' </summary>
    Private mbFileLoaded As Boolean
    Private mbSymbolsLoaded As Boolean
    Private mbDataLoaded As Boolean
    Private mbDBUpdLoaded As Boolean
    Private mbDBUpdExists As Boolean
    ''' <summary>
    ''' Set by UpdateWithSavedData so that a Load run during that update skips LoadCachedSymbols and
    ''' FixCacheData.
    ''' </summary>
    Private mbUpdInProgress As Boolean
    Private mbUserAbort As Boolean
    ''' <summary>
    ''' Keys are upper-case symbols, so lookups upper-case the symbol first. The SortedList indexer
    ''' returns Nothing for a missing key, which the code tests for. Add throws on a duplicate key,
    ''' so callers look the key up before adding.
    ''' </summary>
    Private mListData As SortedList    'of COneFileSymbol
    Private moStatusForm As frmBatchDownload
    ''' <summary>
    ''' Row filter passed to GetHistoryInfoSQL when listing the database's symbols.
    ''' </summary>
    Private msListSQL As String
    ''' <summary>
    ''' Zero-filled buffer of 2 × MaxNumBars + 1 elements that LoadHistory's whole-series path hands
    ''' out as the open-interest array. Every symbol shares it, and it is resized whenever the bar
    ''' limit changes.
    ''' </summary>
    Private mafOpenInt() As Single

    ''' <summary>
    ''' When False, Status, Progress and EnableCancel do nothing, so no progress form appears.
    ''' </summary>
    Public Property StatusEnabled() As Boolean
        Get
            Dim sKey As String = String.Empty

            Try

                Return mbStatusEnabled

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            mbStatusEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' When False, ProcessIsCancelled returns False, so loads and saves cannot be cancelled.
    ''' </summary>
    Public Property CancelEnabled() As Boolean
        Get
            Dim sKey As String = String.Empty

            Try

                Return mbCancelEnabled

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            mbCancelEnabled = Value
        End Set
    End Property

    Public Property MaxNumBars() As Integer
        Get
            Dim sKey As String = String.Empty

            Try

                Return mnMaxNumBars

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
            End Try

        End Get
        Set(ByVal Value As Integer)
            ' Setting the limit resizes the open-interest buffer and runs CheckFileHeader. That
            ' renames an existing file whose header holds a different limit to a _bak name, so the
            ' cache is rebuilt at the new size.
            mnMaxNumBars = Value
            ReDim mafOpenInt(2 * mnMaxNumBars)
            CheckFileHeader()
        End Set
    End Property

    ''' <summary>
    ''' #1/1/1900# is the "nothing cached" date. EndDate returns it when there is no file, and
    ''' LoadHistory treats any date up to it as a request for the whole series.
    ''' </summary>
    ''' <summary>
    ''' The cache of the country's symbols of the type under the data root sPath, holding up to
    ''' nMaxNumBars bars a symbol.
    ''' </summary>
    Public Sub New(ByVal sPath As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal nMaxNumBars As Integer)
        CommonConstruct(sPath, sCountry, nSymbolType, nMaxNumBars)
    End Sub

    ''' <summary>
    ''' Creates the data folder sPath\sCountry when it is missing, fills the fields and checks an
    ''' existing file's header against nMaxNumBars; nothing is loaded yet.
    ''' </summary>
    Public Sub CommonConstruct(ByVal sPath As String, _
        ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
        ByVal nMaxNumBars As Integer)

        Dim sKey As String = String.Empty

        Try

            Dim sDataPath As String = sPath & gsBACKSLASH & sCountry

            If Not Directory.Exists(sDataPath) Then Directory.CreateDirectory(sDataPath)

            msListSQL = String.Format("[Type] IN ({0},{1},{2})", 1, 2, 3)
            ' The cache file of the type, beside the country's symbols database: Stocks.osd.
            msFileName = sDataPath & gsBACKSLASH & GetCacheFileName(nSymbolType)
            msCountry = sCountry
            mnSymbolType = nSymbolType
            mnMaxNumBars = nMaxNumBars
            mdEndDate = #1/1/1900#
            mbStatusEnabled = True
            mbCancelEnabled = True
            ReDim mafOpenInt(2 * nMaxNumBars)

            ' A file written with a different bar limit is moved aside here, before any load.
            CheckFileHeader()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' The name is the symbol type's list name followed by the .osd extension.
    ''' </summary>
    Public Shared Function GetCacheFileName(ByVal nSymbolType As enuSymbolType) As String

        Dim sKey As String = String.Empty

        Try

            Return SymbolTypeToList(nSymbolType) & ".osd"

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Once the file is loaded, the in-memory value is returned; otherwise only the 22-byte header
    ''' on disk is read.
    ''' </summary>
    Public Function EndDate() As DateTime

        Dim sKey As String = String.Empty

        Try

            If mbFileLoaded Then
                Return mdEndDate
            Else

                If Not File.Exists(msFileName) Then
                    'Use the earliest possible date
                    'Since the entire file will have to be downloaded
                    Return #1/1/1900#
                End If

                Dim oStream As Stream
                Dim oBinReader As BinaryReader
                Dim tHeader As TypeOneFileHeader

                oStream = New FileStream(msFileName, FileMode.Open, FileAccess.Read)
                oBinReader = New BinaryReader(oStream)
                Try
                    tHeader.FromBinary(oBinReader)
                    ' Closing the reader also closes the file stream.
                    oBinReader.Close()
                    Return tHeader.dEndDate
                Catch Exc As Exception
                    'Could not load the data, rename to file to .._err and create a new one
                    Dim sErrFile As String
                    ' The reader is closed first so the file is no longer held open when it is
                    ' renamed to _err; a later CheckFile then finds no file and rebuilds the
                    ' cache. The ApplicationException carries the original error as its inner
                    ' exception.
                    oBinReader.Close()
                    sErrFile = msFileName & "_err"
                    RenameFile(msFileName, sErrFile, 5)
                    Throw New ApplicationException(Exc.Message, Exc)
                End Try

            End If

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Restarts the instance. Terminate clears the status callbacks and unloads an earlier
    ''' initialisation, so on an already initialised instance InitializeStatus must be called after
    ''' Initialize. CheckVersion deletes a file with an unusable version, and the cache is then
    ''' created or loaded now unless loading is on demand.
    ''' </summary>
    Public Sub Initialize(ByVal bLoadOnDemand As Boolean)

        Dim sKey As String = String.Empty

        Try

            Terminate()

            ' Without user callbacks, the delegates point at this class's own Status and Progress,
            ' which use the built-in form because mbUserStatus stays False.
            If Not mbUserStatus Then

                mdelProgress = AddressOf Progress
                mdelStatus = AddressOf Status

            End If

            CheckVersion()

            mbLoadOnDemand = bLoadOnDemand

            If Not mbLoadOnDemand Then
                CheckFile()
            End If

            mbInitialized = True

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing until Initialize has completed; after that it resets the callbacks and releases
    ''' memory and the form through Dispose.
    ''' </summary>
    Public Sub Terminate()

        Dim sKey As String = String.Empty

        Try

            If Not mbInitialized Then Exit Sub

            ResetUserStatus()
            Dispose()

            mbInitialized = False

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Sub

    ''' <summary>
    ''' Callbacks count as user status only when the status, progress and enable-cancel delegates
    ''' are all given; the cancel query is accepted on its own. Otherwise Status and Progress fall
    ''' back to the built-in form.
    ''' </summary>
    Public Sub InitializeStatus(ByVal delStatus As DelegateStatus, _
        ByVal delProgress As DelegateProgress, _
        ByVal delIsCancelled As DelegateIsCancelled, _
        ByVal delEnableCancel As DelegateEnableCancel)

        Dim sKey As String = String.Empty

        Try

            mdelStatus = delStatus
            mdelProgress = delProgress
            mdelIsCancelled = delIsCancelled
            mdelEnableCancel = delEnableCancel
            mbUserStatus = (delStatus IsNot Nothing) And (delProgress IsNot Nothing) And (delEnableCancel IsNot Nothing)
            mbUserCancel = (delIsCancelled IsNot Nothing)
            mbUserAbort = False

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Sub

    ''' <summary>
    ''' Returns status and cancel handling to the built-in form and clears any pending abort.
    ''' </summary>
    Public Sub ResetUserStatus()

        Dim sKey As String = String.Empty

        Try

            mdelStatus = Nothing
            mdelProgress = Nothing
            mdelIsCancelled = Nothing
            mdelEnableCancel = Nothing
            mbUserCancel = False
            mbUserAbort = False
            mbUserStatus = False

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Sub

    ''' <summary>
    ''' Checks only the file on disk; the cache may still be unloaded.
    ''' </summary>
    Public Function Exists() As Boolean

        Dim sKey As String = String.Empty

        Try

            Return System.IO.File.Exists(msFileName)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Moves the cache file to a .orig name, replacing any older backup, unloads memory, and
    ''' records the current bar limit in the ini file so RestoreCacheFile can bring both back. Does
    ''' nothing when there is no cache file.
    ''' </summary>
    Public Sub BackupCacheFile()

        Dim sKey As String = String.Empty

        Try

            If Not File.Exists(msFileName) Then Exit Sub

            Dim sBakCacheFile As String = msFileName & ".orig"

            If File.Exists(sBakCacheFile) Then File.Delete(sBakCacheFile)
            RenameFile(msFileName, sBakCacheFile, 5)
            Unload()

            CIni.SaveStringToIni(gsDalrizaINI, "OmniScan", "NumBarsCachedOrig", Format(mnMaxNumBars))

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reverses BackupCacheFile. The .orig file replaces the current cache and memory is unloaded;
    ''' when a positive limit was recorded, it is written back under NumBarsCached and applied.
    ''' </summary>
    Public Sub RestoreCacheFile()

        Dim sKey As String = String.Empty

        Try

            Dim sBakCacheFile As String = msFileName & ".orig"

            If Not File.Exists(sBakCacheFile) Then Exit Sub

            If File.Exists(msFileName) Then File.Delete(msFileName)
            RenameFile(sBakCacheFile, msFileName, 5)
            Unload()

            Dim nNumBarsOrig As Integer = CIni.LoadStringFromIni(gsDalrizaINI, "OmniScan", "NumBarsCachedOrig", "0")
            If nNumBarsOrig > 0 Then
                CIni.SaveStringToIni(gsDalrizaINI, "OmniScan", "NumBarsCached", Format(nNumBarsOrig))
                ' The value is assigned to the field rather than to the MaxNumBars property, so
                ' CheckFileHeader does not run here.
                mnMaxNumBars = nNumBarsOrig
                ReDim mafOpenInt(2 * mnMaxNumBars)
            End If

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    Public ReadOnly Property Initialized() As Boolean
        Get
            Dim sKey As String = String.Empty

            Try

                Return mbInitialized

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property Loaded() As Boolean
        Get
            Dim sKey As String = String.Empty

            Try

                Return mbFileLoaded

            Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
                LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                            "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Builds the cache from goDBCD, using the general history loader for each symbol.
    ''' </summary>
    Public Sub Create()

        Dim sKey As String = String.Empty

        Try

            Create(goDBCD, False)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the cache from scratch. It lists the database's symbols and loads up to MaxNumBars
    ''' bars for each, up to the database end date, keeping symbols whose newest bar is at most 7
    ''' days before that date. LoadCachedSymbols then fills in more, and the result is saved. With
    ''' bDBDataOnly, bars come from oDB alone. The list is replaced, not merged.
    ''' </summary>
    Public Sub Create(ByVal oDB As CFileDatabase, _
        ByVal bDBDataOnly As Boolean)

        Dim sKey As String = String.Empty

        Try

            Dim tSymbols() As TypeHistoryInfo
            Dim nNumSymbols As Integer
            Dim bRet As Boolean
            Dim dMarketDate As DateTime, dAppendMin As DateTime
            Dim lTimer As Long

            If Not IsFullOmniScan() Then Exit Sub

            lTimer = Now.Ticks

            Try

                mbUserAbort = False

                Status(TL("Building OmniScan Cache for Fast Technical Scans..."))

                If gbOmniScanEntitled Then
                    ' The end date depends on the entitled flag: the last complete date when it is
                    ' set, otherwise the last entitled date.
                    mdEndDate = oDB.LastCompleteDate(msCountry, mnSymbolType)
                Else
                    mdEndDate = oDB.LastOmniScanEntitledDate(msCountry, mnSymbolType)
                End If

                oDB.GetHistoryInfoSQL(msCountry, mnSymbolType, msListSQL, True, tSymbols, nNumSymbols)

                mListData = New SortedList(nNumSymbols)

                For nSymbol As Integer = 0 To nNumSymbols - 1

                    Dim tBars() As TypeBar, nNumBars As Integer
                    Dim oSymbol As COneFileSymbol

                    If bDBDataOnly Then
                        bRet = oDB.LoadHistory(tSymbols(nSymbol).tSymbol, mdEndDate, mnMaxNumBars, tBars, nNumBars)
                    Else
                        bRet = modDataGlobal.LoadHistory(tSymbols(nSymbol).tSymbol, mdEndDate, mnMaxNumBars, tBars, nNumBars)
                    End If

                    If bRet AndAlso nNumBars > 0 Then
                        ' Example: an end date on the 10th keeps a symbol whose last bar is on the
                        ' 3rd (7 days) and drops one ending on the 2nd (8 days).
                        If mdEndDate.Subtract(tBars(nNumBars - 1).dDate).Days <= 7 Then
                            oSymbol = New COneFileSymbol(tSymbols(nSymbol).tSymbol)
                            oSymbol.AppendBars(tBars, nNumBars)
                            mListData.Add(tSymbols(nSymbol).tSymbol.sSymbol.ToUpper, oSymbol)
                        End If
                    End If

                    ' DoEvents keeps the window responsive during the long loop, and progress is
                    ' reported every tenth symbol.
                    Application.DoEvents()
                    If nSymbol Mod 10 = 0 Then Progress(nSymbol / nNumSymbols * 100)

                Next nSymbol

                If gbOmniScanEntitled Then
                    dMarketDate = Date.MaxValue
                    ' Look-back start for LoadCachedSymbols at 1.46 calendar days per bar, so a
                    ' limit of 250 bars reaches back CInt(365) = 365 days. With the entitled flag
                    ' the end date is Date.MaxValue, which makes LoadCachedSymbols skip its 7-day
                    ' freshness test.
                    dAppendMin = oDB.LastCompleteDate(msCountry, mnSymbolType).AddDays(-CInt(mnMaxNumBars * 1.46))
                Else
                    dMarketDate = oDB.LastOmniScanEntitledDate(msCountry, mnSymbolType)
                    dAppendMin = dMarketDate.AddDays(-CInt(mnMaxNumBars * 1.46))
                End If
                LoadCachedSymbols(dAppendMin, dMarketDate, _
                    oDB.LastHistUpdateDate(msCountry, mnSymbolType), tSymbols, nNumSymbols)

                TraceTiming(lTimer, "Loading the data into memory took ")

                ' Marks the in-memory cache as complete, which Save below requires before it
                ' writes anything.
                mbFileLoaded = True

            Finally

                ' Closed in Finally so the main window, which is disabled while the form shows, is
                ' enabled again even when loading fails.
                CloseStatusForm()

            End Try

            ' Saved after the form is closed; SaveInternal then opens its own status form.
            Save()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces memory with the file's contents; returns True on success and False when there is no
    ''' file. A small enough file is read whole into memory, otherwise it is parsed straight from
    ''' disk. Records are decoded by computed offset, and for a duplicate symbol the record with the
    ''' later last bar is kept. Afterwards, unless an update is in progress, database symbols are
    ''' merged in and, with the entitled flag, an old or outdated file is repaired and saved.
    ''' </summary>
    Public Function Load() As Boolean

        Dim sKey As String = String.Empty

        Try

            Dim atBuf As Byte()
            Dim nBytesRead As Long
            Dim nBytesToRead As Integer = 1024 * 1024 * 5
            Dim lTotalRead As Integer
            Dim tHeader As TypeOneFileHeader
            Dim nSymOffset As Integer
            Dim bDoneReading As Boolean
            Dim oSymbol As COneFileSymbol
            Dim lStartTime As Long, lDecTime As Long, lCleanTime As Long
            Dim oStream As Stream
            Dim oMemory As MemoryStream
            Dim oBinReader As BinaryReader
            Dim tDBSymbols() As TypeHistoryInfo
            Dim nDBNumSymbols As Integer
            Dim dDBEndDate As Date
            Dim dLastCompleteDate As Date
            Dim dLastUpdate As Date
            Dim oCache As VelnoMex.CUtility = New VelnoMex.CUtility

            ' Clears the previous list and flags first, so a failed load does not leave old data
            ' marked as loaded.
            Unload()

            'Check if the file exists
            If Not File.Exists(msFileName) Then Return False

            lStartTime = Now.Ticks

            mbUserAbort = False

            ' The cancel control stays disabled for the whole load and is enabled again in
            ' Finally.
            EnableCancel(False)

            Try

                Status(TL("Loading OmniScan Cache File for Fast Technical Scans..."))

                ' Collects garbage before allocating a buffer the size of the file.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                oStream = New FileStream(msFileName, FileMode.Open, FileAccess.ReadWrite)

                ' The in-memory path is used only when the file is under 100 MB, under twice the
                ' available memory, and consumed memory plus the file size plus a 50 MB margin
                ' stays under 800 MB. Example: a 60 MB file with 200 MB available and 500 MB
                ' consumed passes (60 < 100, 60 < 400, 610 < 800).
                If oStream.Length < MAX_MEMORY_FILE_SIZE AndAlso _
                        oStream.Length < 2 * oCache.AvailableMemory * BYTES_PER_MB AndAlso _
                        oCache.ConsumedMemory + oStream.Length / (1024 * 1024) + 50 < MAX_CONSUMED_MEMORY Then

                    Log("Loading cache file using optimized method. File Size={0}Mb, Memory Availabe={1}Mb, Memory Consumed={2}Mb", _
                        oStream.Length \ BYTES_PER_MB, oCache.AvailableMemory, oCache.ConsumedMemory)

                    Try

                        ReDim atBuf(oStream.Length - 1)

                        lTotalRead = 0
                        Do

                            If ProcessIsCancelled() Then Throw New CNSException(enuNSError.enuUserAbort, "Load One History File Aborted")

                            ' Reads in 5 MB steps; the step that would pass the end is shortened
                            ' to the remainder and ends the loop. Example: a 12 MB file is read as
                            ' 5, 5 and 2 MB.
                            If lTotalRead + nBytesToRead > oStream.Length Then
                                nBytesToRead = oStream.Length - lTotalRead
                                bDoneReading = True
                            End If

                            nBytesRead = oStream.Read(atBuf, lTotalRead, nBytesToRead)
                            If nBytesRead = 0 Or bDoneReading Then Exit Do

                            ' The total advances by the requested count, and reading reports
                            ' progress from 0 to 50 percent.
                            lTotalRead += nBytesToRead
                            Progress(lTotalRead / oStream.Length * 50)

                        Loop

                        ' The MemoryStream wraps the buffer, so clearing atBuf only drops the
                        ' local reference.
                        oMemory = New MemoryStream(atBuf)
                        atBuf = Nothing
                        GC.Collect()

                        oBinReader = New BinaryReader(oMemory, Encoding.ASCII)

                    Finally
                        ' The file is closed as soon as its bytes are in memory.
                        oStream.Close()
                        oStream = Nothing

                    End Try

                Else

                    Log("Loading cache file using non-optimized method. File Size={0}Mb, Memory Availabe={1}Mb, Memory Consumed={2}Mb", _
                        oStream.Length \ BYTES_PER_MB, oCache.AvailableMemory, oCache.ConsumedMemory)

                    ' Large-file path: the header and records are read from the open file, which
                    ' stays open until decoding ends.
                    oBinReader = New BinaryReader(oStream, Encoding.ASCII)

                End If

                TraceTiming(lStartTime, "Reading the whole file took ")

                lDecTime = Now.Ticks

                Try
                    tHeader.FromBinary(oBinReader)
                    ' The file's own bar limit and end date replace the instance's values.
                    mnMaxNumBars = tHeader.nMaxNumBars
                    mdEndDate = tHeader.dEndDate
                    mListData = New SortedList(tHeader.nNumSymbols)

                    For nSymbol As Integer = 0 To tHeader.nNumSymbols - 1

                        If ProcessIsCancelled() Then Throw New CNSException(enuNSError.enuUserAbort, "Load One History File Aborted")

                        ' Each record is found by position, header size + index × 35, because
                        ' ReadBars leaves the stream inside the bar blocks. Example: record 3
                        ' starts at 22 + 3 × 35 = 127.
                        nSymOffset = COneHistoryFile.TypeOneFileHeader.Size + _
                            nSymbol * COneFileSymbol.SymbolSize
                        oBinReader.BaseStream.Seek(nSymOffset, SeekOrigin.Begin)

                        oSymbol = New COneFileSymbol(oBinReader)
                        oSymbol.ReadBars(oBinReader)

                        'Old object, from the db update (if any)
                        Dim oSymOld As COneFileSymbol, bLoadIt As Boolean
                        ' A key already in the list means the file holds this symbol twice. The
                        ' record with the later last bar stays; on a tie, the first one read
                        ' stays.
                        oSymOld = mListData(oSymbol.mtSymbol.sSymbol)
                        bLoadIt = True
                        If oSymOld IsNot Nothing Then
                            If oSymbol.CompareLastDateTo(oSymOld) > 0 Then
                                mListData.Remove(oSymOld.mtSymbol.sSymbol)
                            Else
                                bLoadIt = False
                            End If
                        End If
                        If bLoadIt Then mListData.Add(oSymbol.mtSymbol.sSymbol, oSymbol)

                        If nSymbol Mod 10 = 0 Then
                            Application.DoEvents()
                            ' Decoding reports progress from 50 to 100 percent.
                            Progress(50 + CInt(nSymbol / tHeader.nNumSymbols * 50))
                        End If

                    Next nSymbol

                    If oMemory IsNot Nothing Then
                        oMemory.Close()
                        oMemory = Nothing
                    End If
                    If oStream IsNot Nothing Then
                        oStream.Close()
                        oStream = Nothing
                    End If
                    oBinReader.Close()
                    oBinReader = Nothing

                Catch Exc As Exception
                    'Could not load the data, rename to file to .._err and create a new one
                    Dim sErrFile As String
                    ' On a decode failure the streams are closed, the file is renamed to _err so
                    ' it is rebuilt next time, and the error is rethrown wrapped.
                    If oMemory IsNot Nothing Then oMemory.Close()
                    If oStream IsNot Nothing Then oStream.Close()
                    oBinReader.Close()
                    If File.Exists(msFileName) Then
                        sErrFile = msFileName & "_err"
                        RenameFile(msFileName, sErrFile, 5)
                    End If
                    Throw New ApplicationException(Exc.Message, Exc)
                End Try

                mbDataLoaded = True
                mbSymbolsLoaded = True
                TraceTiming(lDecTime, "Decoding the data took ")

                lCleanTime = Now.Ticks

                ' Skipped while UpdateWithSavedData runs, and when the installed flag is off.
                If Not mbUpdInProgress AndAlso gbOmniScanInstalled Then

                    goDBCD.GetHistoryInfoSQL(msCountry, mnSymbolType, msListSQL, True, tDBSymbols, nDBNumSymbols)

                    If gbOmniScanEntitled Then
                        dDBEndDate = Date.MaxValue
                        ' With the entitled flag there is no end-date cap, and FixCacheData
                        ' repairs an old-version or outdated file before new symbols are added.
                        dLastCompleteDate = goDBCD.LastCompleteDate(msCountry, mnSymbolType).AddDays(-CInt(mnMaxNumBars * 1.46))
                        FixCacheData(tHeader, tDBSymbols, nDBNumSymbols)
                    Else
                        dDBEndDate = goDBCD.LastOmniScanEntitledDate(msCountry, mnSymbolType)
                        dLastCompleteDate = dDBEndDate.AddDays(-CInt(mnMaxNumBars * 1.46))
                    End If

                    dLastUpdate = goDBCD.LastHistUpdateDate(msCountry, mnSymbolType)

                    ' Adds database symbols that are missing from the file and merges cached
                    ' history into the others.
                    LoadCachedSymbols(dLastCompleteDate, dDBEndDate, dLastUpdate, tDBSymbols, nDBNumSymbols)

                End If

                mbFileLoaded = True

                TraceTiming(lCleanTime, "Loading new symbols took ")

            Finally

                EnableCancel(True)

                CloseStatusForm()

            End Try

            ForceGC()

            Return True

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Loads only the symbol table, giving each symbol its name and file offsets but no bars, which
    ''' is what BeginWrite needs for in-place writes. Returns True at once when the file or the
    ''' symbol table is already loaded. A file that IsCacheFileCorrupted rejects is fully loaded,
    ''' and so repaired, by Load, and its bars are then dropped again.
    ''' </summary>
    Public Function LoadSymbolsInfo() As Boolean

        Dim sKey As String = String.Empty

        Try

            Dim bAdd As Boolean
            Dim nSymOffset As Integer
            Dim tHeader As TypeOneFileHeader
            Dim oSymbol As COneFileSymbol, oSymOld As COneFileSymbol
            Dim lStartTime As Long

            'The data has already been loaded
            If mbFileLoaded Or mbSymbolsLoaded Then Return True

            'Check if the file exists
            If Not File.Exists(msFileName) Then Return False

            mbUserAbort = False

            mbSymbolsLoaded = False

            'Load the symbols from the list
            Dim oStream As Stream
            Dim oBinReader As BinaryReader
            oStream = New FileStream(msFileName, FileMode.Open, FileAccess.Read)
            oBinReader = New BinaryReader(oStream)

            lStartTime = Now.Ticks

            Try

                tHeader.FromBinary(oBinReader)

                If IsCacheFileCorrupted(tHeader) Then
                    oBinReader.Close()
                    mbSymbolsLoaded = Load()
                    ' UnloadData leaves mListData filled, so the symbol table survives while
                    ' mbFileLoaded goes back to False.
                    If mbSymbolsLoaded Then UnloadData()
                Else

                    mnMaxNumBars = tHeader.nMaxNumBars
                    mdEndDate = tHeader.dEndDate
                    mListData = New SortedList(tHeader.nNumSymbols)

                    For nSymbol As Integer = 0 To tHeader.nNumSymbols - 1

                        nSymOffset = COneHistoryFile.TypeOneFileHeader.Size + _
                            nSymbol * COneFileSymbol.SymbolSize
                        oBinReader.BaseStream.Seek(nSymOffset, SeekOrigin.Begin)

                        oSymbol = New COneFileSymbol(oBinReader)
                        oSymOld = mListData(oSymbol.mtSymbol.sSymbol)
                        bAdd = True
                        ' For a duplicate, the bars of both records are read only to compare last
                        ' dates, then dropped again so every entry stays bar-free. The reader's
                        ' position does not matter afterwards because the next record is reached
                        ' by Seek.
                        If oSymOld IsNot Nothing Then
                            'The symbol is already in the list
                            'Add it, only if it has latest data
                            oSymbol.ReadBars(oBinReader)
                            oSymOld.ReadBars(oBinReader)
                            If oSymbol.CompareLastDateTo(oSymOld) > 0 Then
                                mListData.Remove(oSymOld.mtSymbol.sSymbol)
                            Else
                                bAdd = False
                            End If
                            oSymbol.Dispose()
                            oSymOld.Dispose()
                        End If
                        If bAdd Then mListData.Add(oSymbol.mtSymbol.sSymbol, oSymbol)

                    Next nSymbol

                    oBinReader.Close()
                    mbSymbolsLoaded = True
                End If

            Catch Exc As Exception
                'Could not load the data, rename to file to .._err
                mbSymbolsLoaded = False
                ' Any read error renames the file to _err and rethrows it wrapped, with
                ' mbSymbolsLoaded left False.
                oBinReader.Close()
                If File.Exists(msFileName) Then
                    Dim sErrFile As String
                    sErrFile = msFileName & "_err"
                    RenameFile(msFileName, sErrFile, 5)
                End If
                Throw New ApplicationException(Exc.Message, Exc)
            End Try

            TraceTiming(lStartTime, "Loading Symbol Information Only data took ")

            Return mbSymbolsLoaded

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Writes only a fully loaded cache: stale symbols are removed, the file is rewritten through a
    ''' temp file, and then the cache-correction files are deleted.
    ''' </summary>
    Public Sub Save()

        Dim sKey As String = String.Empty

        Try

            If Not mbFileLoaded Then Exit Sub

            ' Cleanup applies only when the bars were read from a file (mbDataLoaded), so it is
            ' skipped for a cache just built by Create.
            CleanupCacheData()

            SaveInternal()

            DeleteCacheCorrectionFiles()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Releases the bars and the symbol list and clears all load flags; does nothing when nothing
    ''' is loaded.
    ''' </summary>
    Public Sub Unload()

        Dim sKey As String = String.Empty

        Try

            If Not (mbFileLoaded Or mbSymbolsLoaded Or mbDataLoaded) Then Exit Sub

            UnloadData()

            mListData.Clear()

            mbFileLoaded = False
            mbSymbolsLoaded = False
            mbDataLoaded = False

            ForceGC()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Drops the bar arrays but keeps the list entries with their names and offsets. Clearing
    ''' mbFileLoaded makes LoadHistory and Save treat the cache as not loaded.
    ''' </summary>
    Public Sub UnloadData()

        Dim sKey As String = String.Empty
        Dim oSymbol As COneFileSymbol

        Try

            If Not mbDataLoaded Then Exit Sub

            For Each oSymbol In mListData.Values
                oSymbol.Dispose()
            Next oSymbol

            mbDataLoaded = False
            mbFileLoaded = False

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Merges cached history into each loaded symbol again, up to the current end date, and
    ''' re-applies splits and corrections. The look-back start uses 1.46 days per bar, so 250 bars
    ''' reach 365 days back. Nothing is saved here.
    ''' </summary>
    Public Sub RefreshCache()

        Dim sKey As String = String.Empty
        Dim dMinDate As Date, dEndDate As Date
        Dim oSymbol As COneFileSymbol
        Dim dLastCompleteDate As Date

        Try

            If Not mbFileLoaded Then Exit Sub

            If gbOmniScanEntitled Then
                dEndDate = Date.MaxValue
                dLastCompleteDate = goDBCD.LastCompleteDate(msCountry, mnSymbolType)
                dMinDate = dLastCompleteDate.AddDays(-CInt(mnMaxNumBars * 1.46))
            Else
                dEndDate = goDBCD.LastOmniScanEntitledDate(msCountry, mnSymbolType)
                dMinDate = dEndDate.AddDays(-CInt(mnMaxNumBars * 1.46))
            End If

            For Each oSymbol In mListData.Values
                oSymbol.LoadCachedData(dMinDate, dEndDate)
            Next oSymbol

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Loads or creates the cache through CheckFile, then copies each symbol's descriptor in list
    ''' key order. Returns False with count 0 when there is no list, and False with an empty array
    ''' when the list has no symbols.
    ''' </summary>
    Public Function GetSymbols(ByRef atSymbols() As TypeSymbol, _
        ByRef nNumSymbols As Integer) As Boolean

        Dim sKey As String = String.Empty

        Try

            CheckFile()

            If mListData Is Nothing Then
                nNumSymbols = 0
                Return False
            End If

            nNumSymbols = mListData.Count
            ' With no symbols, ReDim to upper bound -1 gives an empty array.
            ReDim atSymbols(nNumSymbols - 1)
            For nSymbol As Integer = 0 To mListData.Count - 1
                Dim oSymbol As COneFileSymbol
                oSymbol = mListData.GetByIndex(nSymbol)
                atSymbols(nSymbol) = oSymbol.mtSymbol
            Next nSymbol

            GetSymbols = nNumSymbols > 0

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns True when the symbol has bars. A sentinel-or-earlier date hands out the symbol's
    ''' arrays by reference. A later date copies a slice ending on or before that date through
    ''' GetPartialData and pairs it with a fresh zero-filled open-interest array.
    ''' </summary>
    Public Function LoadHistory(ByVal tSymbol As TypeSymbol, _
        ByVal dMarketDate As Date, _
        ByVal nNumBarsToLoad As Integer, _
        ByRef adDate() As Date, _
        ByRef afOpen() As Single, _
        ByRef afHigh() As Single, _
        ByRef afLow() As Single, _
        ByRef afClose() As Single, _
        ByRef afVolume() As Single, _
        ByRef afOpenInt() As Single, _
    ByRef nNumBars As Integer) As Boolean

        Dim sKey As String = String.Empty

        Try

            If mbLoadOnDemand Then CheckFile()

            If Not mbFileLoaded Then Exit Function

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then Exit Function

            If dMarketDate <= #1/1/1900# Then
                ' These are the symbol's own arrays, so nNumBars, not their length, tells how many
                ' entries are valid.
                adDate = oSymbol.madDate
                afOpen = oSymbol.mafOpen
                afHigh = oSymbol.mafHigh
                afLow = oSymbol.mafLow
                afClose = oSymbol.mafClose
                afVolume = oSymbol.mafVolume
                afOpenInt = mafOpenInt
                nNumBars = oSymbol.mnNumBars
            Else
                nNumBars = oSymbol.GetPartialData(dMarketDate, _
                    nNumBarsToLoad, adDate, afOpen, afHigh, afLow, _
                    afClose, afVolume)
                ' A count of 0 gives an empty array, and the function then returns False.
                ReDim afOpenInt(nNumBars - 1)
            End If

            LoadHistory = nNumBars > 0

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Merges bars into the in-memory series, creating the symbol when it is missing. A new symbol
    ''' has both offsets at 0, so it has no place in the file until the next full Save, and in-place
    ''' writes skip it.
    ''' </summary>
    Public Sub AppendHistory(ByVal tSymbol As TypeSymbol, _
        ByVal atBars() As TypeBar, _
        ByVal nNumBars As Integer)

        Dim sKey As String = String.Empty

        Try

            If mbLoadOnDemand Then CheckFile()

            If Not mbFileLoaded Then Exit Sub

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then
                oSymbol = New COneFileSymbol(tSymbol)
                mListData.Add(tSymbol.sSymbol.ToUpper, oSymbol)
            End If
            oSymbol.AppendBars(atBars, nNumBars)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the symbol table and its offsets are known, then opens the existing file for
    ''' in-place writes. The caller owns the returned writer and passes it to EndWrite, which closes
    ''' it; UpdateSymbolsData and RenameSymbols do so in Finally.
    ''' </summary>
    Public Function BeginWrite() As BinaryWriter

        Dim sKey As String = String.Empty

        Try

            Dim oStream As Stream

            'Get the info about the symbols
            If Not LoadSymbolsInfo() Then _
                Throw New ApplicationException("LoadSymbolsInfo failed. Cannot start writting to the file")

            oStream = New FileStream(msFileName, FileMode.Open, FileAccess.Write)
            ' ASCII gives one byte per character, matching the 35-byte record layout.
            Return New BinaryWriter(oStream, Encoding.ASCII)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    Public Sub EndWrite(ByVal oBinWriter As BinaryWriter)

        Dim sKey As String = String.Empty

        Try

            oBinWriter.Close()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Refreshes each listed symbol and rewrites its bar block in place, all inside one
    ''' BeginWrite/EndWrite bracket.
    ''' </summary>
    Public Sub UpdateSymbolsData(ByVal atSymbols() As TypeSymbol, _
        ByVal nNumSymbols As Integer, _
        ByVal bSavedOnly As Boolean)

        Dim sKey As String = String.Empty

        Try

            Dim lTimer As Long
            Dim nSymbol As Integer
            Dim oBinWriter As BinaryWriter

            If Not IsFullOmniScan() Then Exit Sub

            If nNumSymbols = 0 Then Exit Sub

            lTimer = Now.Ticks

            oBinWriter = BeginWrite()
            Try
                For nSymbol = 0 To nNumSymbols - 1
                    ' Passes True for saved-only, overwrite-all and save-in-file.
                    UpdateSymbolData(atSymbols(nSymbol), True, True, True, oBinWriter)
                Next nSymbol
            Finally
                EndWrite(oBinWriter)
            End Try

            TraceTiming(lTimer, "Updating data for " & nNumSymbols.ToString & " symbols took ")

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the database's last updated date as the freshness reference for every rename, and all
    ''' renames write through one shared writer.
    ''' </summary>
    Public Sub RenameSymbols(ByVal atRenRecs() As TypeRenameRec, _
        ByVal nNumRenRecs As Integer)

        Dim sKey As String = String.Empty

        Try

            Dim lTimer As Long
            Dim nRec As Integer
            Dim oBinWriter As BinaryWriter
            Dim dEndDate As DateTime

            If nNumRenRecs = 0 Then Exit Sub

            lTimer = Now.Ticks

            dEndDate = goDBCD.LastUpdatedDate(msCountry, mnSymbolType)

            oBinWriter = BeginWrite()
            Try
                For nRec = 0 To nNumRenRecs - 1
                    RenameSymbol(dEndDate, atRenRecs(nRec).tOldSym, atRenRecs(nRec).tNewSym, oBinWriter)
                Next nRec
            Finally
                EndWrite(oBinWriter)
            End Try

            TraceTiming(lTimer, "Renaming " & nNumRenRecs.ToString & " symbols took ")

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads one symbol's bars, up to MaxNumBars, either from saved history or from the general
    ''' loader with no end date. It applies them through UpdateData and can also rewrite the
    ''' symbol's bar block. Symbols not in the list are ignored.
    ''' </summary>
    Public Function UpdateSymbolData(ByVal tSymbol As TypeSymbol, _
        ByVal bSavedOnly As Boolean, _
        ByVal bOverwriteAll As Boolean, _
        ByVal bSaveInFile As Boolean, _
        ByVal oBinWriter As BinaryWriter) As Boolean

        Dim sKey As String = String.Empty

        Try

            If Not IsFullOmniScan() Then Exit Function
            ' Without bSaveInFile the cache must be fully loaded; with it, the method proceeds
            ' even when only the symbol table from LoadSymbolsInfo is loaded.
            If Not bSaveInFile And Not mbFileLoaded Then Exit Function

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then Exit Function

            Dim atBars() As TypeBar, nNumBars As Integer
            Dim bRetVal As Boolean

            If bSavedOnly Then
                LoadSavedHistoryEx(tSymbol, mnMaxNumBars, False, atBars, nNumBars)
            Else
                modDataGlobal.LoadHistory(tSymbol, Date.MaxValue, mnMaxNumBars, atBars, nNumBars)
            End If

            bRetVal = oSymbol.UpdateData(atBars, nNumBars, mnMaxNumBars, bOverwriteAll)
            ' Writes nothing when the symbol has no bar block yet (offset 0).
            If bSaveInFile Then SaveSymbolHistory(oSymbol, oBinWriter)

            Return bRetVal

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Same as the overload above, but the caller supplies the bars.
    ''' </summary>
    Public Function UpdateSymbolData(ByVal tSymbol As TypeSymbol, _
        ByVal atBars() As TypeBar, _
        ByVal nNumBars As Integer, _
        ByVal bOverwriteAll As Boolean, _
        ByVal bSaveInFile As Boolean, _
        ByVal oBinWriter As BinaryWriter) As Boolean

        Dim sKey As String = String.Empty

        Try

            If Not IsFullOmniScan() Then Exit Function
            If Not bSaveInFile And Not mbFileLoaded Then Exit Function

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then Exit Function

            Dim bRetVal As Boolean

            bRetVal = oSymbol.UpdateData(atBars, nNumBars, mnMaxNumBars, bOverwriteAll)
            If bSaveInFile Then SaveSymbolHistory(oSymbol, oBinWriter)

            Return bRetVal

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Gives the old symbol's file slot to the new symbol and fills it with the new symbol's
    ''' history. It exits when the old symbol is absent and the new one is absent or not yet in the
    ''' file, and in the mirror case for the new symbol. It also exits when the new symbol has no
    ''' history or its newest bar is more than 7 days before dEndDate. A new symbol already in the
    ''' file keeps its own slot and is only refreshed.
    ''' </summary>
    Public Sub RenameSymbol(ByVal dEndDate As DateTime, _
        ByVal tOldSymbol As TypeSymbol, _
        ByVal tNewSymbol As TypeSymbol, _
        ByVal oBinWriter As BinaryWriter)

        Dim sKey As String = String.Empty

        Try

            Dim atBars() As TypeBar, nNumBars As Integer
            Dim oOldSymbol As COneFileSymbol, oNewSymbol As COneFileSymbol
            Dim bOldNotFound As Boolean, bNewNotFound As Boolean

            oOldSymbol = mListData(tOldSymbol.sSymbol.ToUpper)
            oNewSymbol = mListData(tNewSymbol.sSymbol.ToUpper)
            If oOldSymbol Is Nothing AndAlso _
                (oNewSymbol Is Nothing OrElse oNewSymbol.mlSymbolOffset = 0) Then
                bOldNotFound = True
            Else
                bOldNotFound = False
            End If
            If oNewSymbol Is Nothing AndAlso _
                (oOldSymbol Is Nothing OrElse oOldSymbol.mlSymbolOffset = 0) Then
                bNewNotFound = True
            Else
                bNewNotFound = False
            End If
            If bOldNotFound Or bNewNotFound Then Exit Sub

            ' Loads 10 bars beyond the limit; UpdateData below trims the series back to
            ' MaxNumBars.
            modDataGlobal.LoadHistory(tNewSymbol, Date.MaxValue, mnMaxNumBars + 10, atBars, nNumBars)
            If nNumBars = 0 OrElse dEndDate.Subtract(atBars(nNumBars - 1).dDate).Days > 7 Then Exit Sub

            If oOldSymbol IsNot Nothing Then mListData.Remove(tOldSymbol.sSymbol.ToUpper)

            If oNewSymbol Is Nothing Then

                oNewSymbol = New COneFileSymbol(tNewSymbol)
                ' Reusing both offsets writes the new name into the old record and the new bars
                ' into the old block, so the file layout is unchanged. SaveSymbolInfo writes the
                ' record only when the offset is non-zero.
                oNewSymbol.mlSymbolOffset = oOldSymbol.mlSymbolOffset
                oNewSymbol.mnBarsOffset = oOldSymbol.mnBarsOffset
                SaveSymbolInfo(oNewSymbol, oBinWriter)
                mListData.Add(tNewSymbol.sSymbol.ToUpper, oNewSymbol)

            ElseIf oNewSymbol.mlSymbolOffset = 0 Then

                'We added a new symbol into the cache. Now it got renamed
                oNewSymbol.mlSymbolOffset = oOldSymbol.mlSymbolOffset
                oNewSymbol.mnBarsOffset = oOldSymbol.mnBarsOffset
                SaveSymbolInfo(oNewSymbol, oBinWriter)

            End If

            ' Overwrites the series, then rewrites the block in place.
            oNewSymbol.UpdateData(atBars, nNumBars, mnMaxNumBars, True)
            SaveSymbolHistory(oNewSymbol, oBinWriter)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Adjusts only the in-memory bars; the file changes at the next Save.
    ''' </summary>
    Public Function ApplySplit(ByVal oSplit As CSymbolSplit) As Boolean

        Dim sKey As String = String.Empty

        Try

            If mbLoadOnDemand Then CheckFile()

            If Not mbFileLoaded Then Exit Function

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(oSplit.tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then Exit Function

            Return oSymbol.ApplySplit(oSplit)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Ensures the cache is in memory. A missing file is created, and saved by Create, unless
    ''' goGlobals.DownloadFLSymbolsOnly is set; the file is then loaded. When creation is skipped,
    ''' Load finds no file and returns False, so the cache stays unloaded.
    ''' </summary>
    Public Sub CheckFile()

        Dim sKey As String = String.Empty

        Try

            If mbFileLoaded Then Exit Sub

            If Not File.Exists(msFileName) Then

                If goGlobals.DownloadFLSymbolsOnly Then Exit Sub

                Create()

            End If

            Load()

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the whole list to a temp file with a fixed layout and renames it over the cache file,
    ''' so a failure leaves the old file in place. Symbol i's record goes at 22 + i × 35, and its
    ''' bar block at 22 + Count × 35 + i × DataSize(MaxNumBars). Files under 100 MB are built in a
    ''' MemoryStream and then copied out; larger ones are written to the file directly.
    ''' </summary>
    Private Sub SaveInternal()

        Dim sTmpFileName As String = Nothing
        Dim oStream As Stream = Nothing
        Dim oMemory As MemoryStream
        Dim oBinWriter As BinaryWriter
        Dim tHeader As TypeOneFileHeader
        Dim nIndex As Integer
        Dim oSymbol As COneFileSymbol
        Dim lStartTime As Long
        Dim nFileLen As Integer
        Dim atBuf() As Byte
        Dim nIndex2 As Integer

        If mListData Is Nothing Then Exit Sub

        lStartTime = Now.Ticks

        EnableCancel(False)
        mbUserAbort = False

        Try

            Status(TL("Saving OmniScan Cache File for Fast Technical Scans..."))

            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            ' Example: 100 symbols need 22 + 100 × (35 + DataSize) bytes. The length is set up
            ' front so every block position exists.
            nFileLen = COneHistoryFile.TypeOneFileHeader.Size + _
                mListData.Count * (COneFileSymbol.SymbolSize + COneFileSymbol.DataSize(mnMaxNumBars))

            ' The temp name appends tmp to the full file name.
            sTmpFileName = msFileName & "tmp"
            oStream = New FileStream(sTmpFileName, FileMode.Create, FileAccess.Write)
            oStream.SetLength(nFileLen)
            If nFileLen < MAX_MEMORY_FILE_SIZE Then
                oMemory = New MemoryStream(nFileLen)
                oBinWriter = New BinaryWriter(oMemory, Encoding.ASCII)
            Else
                oBinWriter = New BinaryWriter(oStream, Encoding.ASCII)
            End If

            Try
                ' The header is written last, because the end date is the latest last-bar date
                ' over all symbols and is known only after the loop.
                tHeader = New TypeOneFileHeader(ONEFILE_VERSION_5, mnMaxNumBars)
                tHeader.dEndDate = Date.MinValue
                tHeader.nNumSymbols = mListData.Count
                For nIndex = 0 To mListData.Count - 1
                    If ProcessIsCancelled() Then Throw New CNSException(enuNSError.enuUserAbort, "Save One History File Aborted")
                    oSymbol = mListData.GetByIndex(nIndex)
                    If oSymbol.mnNumBars > 0 AndAlso _
                        oSymbol.madDate(oSymbol.mnNumBars - 1) > tHeader.dEndDate Then _
                        tHeader.dEndDate = oSymbol.madDate(oSymbol.mnNumBars - 1)
                    ' Offsets are reassigned from the list order, which keeps them valid for later
                    ' in-place writes and for LoadSymbolsInfo.
                    oSymbol.mlSymbolOffset = COneHistoryFile.TypeOneFileHeader.Size + _
                        nIndex * COneFileSymbol.SymbolSize
                    oSymbol.mnBarsOffset = _
                        COneHistoryFile.TypeOneFileHeader.Size + _
                        mListData.Count * COneFileSymbol.SymbolSize + _
                        nIndex * COneFileSymbol.DataSize(mnMaxNumBars)
                    oBinWriter.BaseStream.Seek(oSymbol.mlSymbolOffset, SeekOrigin.Begin)
                    oSymbol.ToBinary(oBinWriter)
                    oBinWriter.BaseStream.Seek(oSymbol.mnBarsOffset, SeekOrigin.Begin)
                    oSymbol.WriteBars(oBinWriter, mnMaxNumBars)

                    Application.DoEvents()
                    If nIndex Mod 10 = 0 Then Progress(nIndex / mListData.Count * 100)

                Next nIndex
                oBinWriter.BaseStream.Seek(0, SeekOrigin.Begin)
                tHeader.ToBinary(oBinWriter)
                If oMemory IsNot Nothing Then
                    ' GetBuffer returns the stream's internal array, which may be longer than
                    ' Length, so the copy is bounded by Length. Example: 2.5 MB is written as 1
                    ' MB, 1 MB and 0.5 MB.
                    atBuf = oMemory.GetBuffer
                    nIndex2 = 0
                    Do
                        If nIndex2 + CHUNK_SIZE > oMemory.Length Then
                            oStream.Write(atBuf, nIndex2, oMemory.Length - nIndex2)
                            Exit Do
                        Else
                            oStream.Write(atBuf, nIndex2, CHUNK_SIZE)
                            nIndex2 += CHUNK_SIZE
                        End If
                    Loop
                    oMemory.Close()
                End If
                oStream.Close()

                oBinWriter.Close()

                ' Renames only after the stream and the writer are both closed, so the file is
                ' complete and no longer held open.
                RenameFile(sTmpFileName, msFileName, 5)

            Catch Exc As Exception

                ' On failure the temp file is deleted, and the existing cache file stays as it
                ' was.
                If Not oMemory Is Nothing Then oMemory.Close()

                oBinWriter.Close()

                If Not oStream Is Nothing Then
                    oStream.Close()
                    File.Delete(sTmpFileName)
                End If

                Throw New ApplicationException(Exc.Message, Exc)

            End Try

            TraceTiming(lStartTime, "Saving the data from memory took ")

        Finally

            EnableCancel(True)
            CloseStatusForm()

        End Try

    End Sub

    ''' <summary>
    ''' For a database symbol missing from the list whose database end date is within 7 days of
    ''' dLastHistUpdateDate, LoadAllData fetches its full history. Every other symbol, new or
    ''' existing, gets cached history merged through LoadCachedData. New symbols are added only when
    ''' they have bars and either dEndDate is Date.MaxValue or their last bar is within 7 days of
    ''' dEndDate; existing symbols are updated in place.
    ''' </summary>
    Private Sub LoadCachedSymbols(ByVal dMinDate As Date, _
        ByVal dEndDate As DateTime, _
        ByVal dLastHistUpdateDate As Date, _
        ByVal atSymbols() As TypeHistoryInfo, _
        ByVal nNumSymbols As Integer)

        Dim bExists As Boolean
        Dim nSym As Integer
        Dim oSymbol As COneFileSymbol

        For nSym = 0 To nNumSymbols - 1

            oSymbol = mListData(atSymbols(nSym).tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then
                oSymbol = New COneFileSymbol(atSymbols(nSym).tSymbol)
                bExists = False
            Else
                bExists = True
            End If

            If Not bExists Then
                ' Example: a last update on the 10th and a database end date on the 4th give 6
                ' days, so the full history is loaded.
                If dLastHistUpdateDate.Subtract(atSymbols(nSym).dEndDate.Date).Days <= 7 Then
                    oSymbol.LoadAllData(mnMaxNumBars)
                    Log("{0} not found in the cache file. Loaded entire data ({1} - {2}.", _
                        atSymbols(nSym).tSymbol.sSymbol, _
                        DateFormatToUS(atSymbols(nSym).dStartDate), _
                        DateFormatToUS(atSymbols(nSym).dEndDate))
                    ' Skips LoadCachedData, since the full load already holds the data.
                    GoTo AddSymbol
                End If
            End If

            oSymbol.LoadCachedData(dMinDate, dEndDate)

AddSymbol:

            ' Existing symbols are never added again, which keeps Add from throwing on a duplicate
            ' key.
            If oSymbol.mnNumBars > 0 AndAlso _
                (dEndDate = Date.MaxValue OrElse _
                dEndDate.Subtract(oSymbol.madDate(oSymbol.mnNumBars - 1)).Days <= 7) AndAlso _
                Not bExists Then mListData.Add(atSymbols(nSym).tSymbol.sSymbol.ToUpper, oSymbol)

            If nSym Mod 10 = 0 Then Application.DoEvents()

        Next nSym

    End Sub

    ''' <summary>
    ''' Offset 0 cannot be a real block position because the header occupies the start of the file,
    ''' so it marks a symbol that has no block.
    ''' </summary>
    Private Sub SaveSymbolHistory(ByVal oSymbol As COneFileSymbol, _
        ByVal oBinWriter As BinaryWriter)

        If oSymbol.mnBarsOffset = 0 Then Exit Sub

        oBinWriter.BaseStream.Seek(oSymbol.mnBarsOffset, SeekOrigin.Begin)
        oSymbol.WriteBars(oBinWriter, mnMaxNumBars)

    End Sub

    ''' <summary>
    ''' The record offset uses the same 0 sentinel.
    ''' </summary>
    Private Sub SaveSymbolInfo(ByVal oSymbol As COneFileSymbol, _
        ByVal oBinWriter As BinaryWriter)

        If oSymbol.mlSymbolOffset = 0 Then Exit Sub

        oBinWriter.BaseStream.Seek(oSymbol.mlSymbolOffset, SeekOrigin.Begin)
        oSymbol.ToBinary(oBinWriter)

    End Sub

    ''' <summary>
    ''' Deletes a file older than version 3 so it is rebuilt; versions 3 and 4 are kept and handled
    ''' by the repair steps in Load.
    ''' </summary>
    Public Sub CheckVersion()

        Dim sKey As String = String.Empty

        Try

            'If this file exists, make sure it has proper version
            If Not System.IO.File.Exists(msFileName) Then Exit Sub

            Dim oStream As Stream, oBinReader As BinaryReader
            oStream = New FileStream(msFileName, FileMode.Open, FileAccess.ReadWrite)
            Try
                oBinReader = New BinaryReader(oStream, Encoding.ASCII)
                Try
                    Dim tHeader As TypeOneFileHeader
                    tHeader.FromBinary(oBinReader)
                    ' The stream is closed before the delete so the file is no longer held open.
                    oStream.Close()
                    oStream = Nothing
                    If tHeader.nVersion < ONEFILE_VERSION_3 Then
                        'Delete this file, it'll be re-created with current version
                        System.IO.File.Delete(msFileName)
                    End If
                Finally
                    oBinReader.Close()
                End Try
            Finally
                If Not oStream Is Nothing Then oStream.Close()
            End Try

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Removes symbols that have no bars or whose last bar is more than 7 days before
    ''' gdStocksLastCompleteDate; it runs only when the bars came from the file. The index advances
    ''' only when nothing is removed, because RemoveAt shifts later entries down.
    ''' </summary>
    Private Sub CleanupCacheData()

        Dim nSymbol As Integer

        If Not mbDataLoaded Then Exit Sub

        Do While mListData.Count > 0 AndAlso nSymbol < mListData.Count
            Dim oSymbol As COneFileSymbol
            oSymbol = mListData.GetByIndex(nSymbol)
            If oSymbol.mnNumBars = 0 OrElse _
                gdStocksLastCompleteDate.Subtract(oSymbol.madDate(oSymbol.mnNumBars - 1)).Days > 7 Then
                mListData.RemoveAt(nSymbol)
            Else
                nSymbol += 1
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Routes the message to the caller's callback or to the built-in form, which is created on
    ''' first use; DoEvents lets the form repaint during long work.
    ''' </summary>
    Private Sub Status(ByVal sMessage As String)

        If Not mbStatusEnabled Then Exit Sub

        If mbUserStatus Then
            mdelStatus(sMessage)
        Else
            CheckStatusForm()
            moStatusForm.SetStatusMessage(sMessage)
            Application.DoEvents()
        End If

    End Sub

    Private Sub Progress(ByVal nProgress As Integer)

        If Not mbStatusEnabled Then Exit Sub

        If mbUserStatus Then
            mdelProgress(nProgress)
        Else
            CheckStatusForm()
            moStatusForm.SetProgressOverall(nProgress)
            Application.DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Returns False when cancelling is disabled; otherwise it returns the caller's query result,
    ''' or the flag the built-in form sets through Abort.
    ''' </summary>
    Private Function ProcessIsCancelled() As Boolean

        If Not mbCancelEnabled Then Exit Function

        If mbUserCancel Then
            Return mdelIsCancelled()
        Else
            Return mbUserAbort
        End If

    End Function

    ''' <summary>
    ''' Callback handed to the form in CheckStatusForm; after it runs, the next ProcessIsCancelled
    ''' check reports a cancel when no user cancel query is installed.
    ''' </summary>
    Private Sub Abort(ByVal bFormClosed As Boolean)

        mbUserAbort = True

    End Sub

    ''' <summary>
    ''' Forwarded only when status is enabled and user callbacks are installed.
    ''' </summary>
    Private Sub EnableCancel(ByVal bEnable As Boolean)

        If Not mbStatusEnabled OrElse Not mbUserStatus Then Exit Sub

        mdelEnableCancel(bEnable)

    End Sub

    ''' <summary>
    ''' Creates and shows the form once, centred on the program window when that window is visible,
    ''' and disables the window while the form is up. CloseStatusForm re-enables it, so each path
    ''' that shows the form ends by closing it.
    ''' </summary>
    Private Sub CheckStatusForm()

        If moStatusForm Is Nothing Then

            moStatusForm = New frmBatchDownload

            ' Without the program's window (none given) the form is centred on the screen.
            If gnAppWindow <> IntPtr.Zero AndAlso IsWindowVisible(gnAppWindow) Then
                moStatusForm.StartPosition = FormStartPosition.Manual
                CenterWindow(moStatusForm.Handle, gnAppWindow, False)
            Else
                moStatusForm.StartPosition = FormStartPosition.CenterScreen
            End If

            moStatusForm.ProgressFileEnabled = False
            moStatusForm.SetCancelable(False)
            moStatusForm.SetCancelVisible(False)
            moStatusForm.Initialize(TL("OmniScan Cache"), AddressOf Abort)

            moStatusForm.Show()

            'Disable the window to prevent user actions
            If gnAppWindow.ToInt32 <> 0 Then EnableWindow(gnAppWindow, False)

        End If

    End Sub

    Private Sub CloseStatusForm()

        If moStatusForm Is Nothing Then Exit Sub

        moStatusForm.Close()
        moStatusForm.Dispose()
        moStatusForm = Nothing

        If gnAppWindow.ToInt32 <> 0 Then EnableWindow(gnAppWindow, True)

    End Sub

    ''' <summary>
    ''' Returns True for files below version 5 or whose end date is earlier than the database's last
    ''' history update, and False when there is no database object to compare with. LoadSymbolsInfo
    ''' falls back to a full Load when this returns True.
    ''' </summary>
    Private Function IsCacheFileCorrupted(ByVal tHeader As TypeOneFileHeader) As Boolean

        If tHeader.nVersion < ONEFILE_VERSION_5 Then Return True

        If goDBCD Is Nothing Then Return False

        Return tHeader.dEndDate.Date < goDBCD.LastHistUpdateDate(msCountry, mnSymbolType).Date

    End Function

    ''' <summary>
    ''' Repairs a loaded cache. Files below version 5 get their last-bar volume recomputed, and old
    ''' or outdated files get the database updates merged in. The file is saved when anything
    ''' changed, and the return value says whether it did.
    ''' </summary>
    Private Function FixCacheData(ByVal tHeader As TypeOneFileHeader, _
        ByVal atSymbols() As TypeHistoryInfo, _
        ByVal nNumSymbols As Integer) As Boolean

        If Not mbDataLoaded Then Exit Function

        If tHeader.nVersion < ONEFILE_VERSION_5 Then
            FixCacheVolumeLastBar()
            FixCacheData = True
        End If

        Dim dLastHistUpdateDate As DateTime = goDBCD.LastHistUpdateDate(msCountry, mnSymbolType)

        If tHeader.nVersion < ONEFILE_VERSION_5 OrElse _
            tHeader.dEndDate.Date < dLastHistUpdateDate.Date Then
            Status(TL("OmniScan Cache File outdated. Updating it may take a few minutes..."))
            ' True selects bDBUpdatesOnly, so LoadDBUpdatesData is the source.
            FixCacheData = FixCacheData Or LoadSavedData(atSymbols, nNumSymbols, True)
        End If

        ' SaveInternal runs while Load is still under way; Load has already closed its streams by
        ' then.
        If FixCacheData Then SaveInternal()

    End Function

    ''' <summary>
    ''' Replaces each symbol's last-bar volume with the rounded-up average of the bars before it,
    ''' taking at most five. Example: with 10 bars the start is 4 and the count 5, covering indices
    ''' 4 to 8; with 3 bars the start is clamped to 0 and the count becomes 2. Symbols with fewer
    ''' than two bars are left alone.
    ''' </summary>
    Private Sub FixCacheVolumeLastBar()

        For Each oFileSymbol As COneFileSymbol In mListData.Values
            If oFileSymbol.mnNumBars > 1 Then
                Dim nFirstbar As Integer = oFileSymbol.mnNumBars - 6
                Dim nNumBars As Integer
                If nFirstbar < 0 Then
                    nFirstbar = 0
                    nNumBars = oFileSymbol.mnNumBars - 1
                Else
                    nNumBars = 5
                End If
                oFileSymbol.mafVolume(oFileSymbol.mnNumBars - 1) = Math.Ceiling(AverageArray(oFileSymbol.mafVolume, nFirstbar, nNumBars))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Loads the cache when its bars are not in memory, lists the database's symbols and merges
    ''' saved history into each one. Returns whether any symbol took new data.
    ''' </summary>
    Public Function LoadSavedData() As Boolean

        Dim sKey As String = String.Empty

        Try

            Dim tSymbols() As TypeHistoryInfo
            Dim nNumSymbols As Integer

            If Not IsFullOmniScan() Then Exit Function

            If Not mbDataLoaded Then Load()

            goDBCD.GetHistoryInfoSQL(msCountry, mnSymbolType, msListSQL, True, tSymbols, nNumSymbols)

            Return LoadSavedData(tSymbols, nNumSymbols, False)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Works on the global goOneHistoryFile, while the in-progress flag is set on this instance;
    ''' the two coincide when this object is that global. The flag stops a Load run inside
    ''' LoadSavedData from running LoadCachedSymbols and FixCacheData. The cache is saved only when
    ''' something was loaded.
    ''' </summary>
    Public Sub UpdateWithSavedData()

        Dim sKey As String = String.Empty

        Try

            If Not IsFullOmniScan() Then Exit Sub

            mbUpdInProgress = True

            Try

                If goOneHistoryFile.LoadSavedData Then goOneHistoryFile.Save()

            Finally

                mbUpdInProgress = False

            End Try

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' For each database symbol, merges data from the update source (bDBUpdatesOnly) or from saved
    ''' history, and adds new symbols that received data. In update mode, for a symbol that already
    ''' had bars, ScanForSplit runs in both modes on the previous last bar and the bar after it; a
    ''' hit reloads the symbol from goDBCD. Progress is reported every hundredth symbol.
    ''' </summary>
    Private Function LoadSavedData(ByVal atSymbols() As TypeHistoryInfo, _
        ByVal nNumSymbols As Integer, _
        ByVal bDBUpdatesOnly As Boolean) As Boolean

        Dim atBars(1) As TypeBar
        Dim nSym As Integer
        Dim oSymbol As COneFileSymbol
        Dim bLoaded As Boolean, bUseIt As Boolean
        Dim bExists As Boolean
        Dim bPrevExists As Boolean
        Dim dLastDate As Date

        If Not IsFullOmniScan() Then Exit Function

        Status(TL("Updating OmniScan Cache File with the latest data..."))

        For nSym = 0 To nNumSymbols - 1

            oSymbol = mListData(atSymbols(nSym).tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then
                oSymbol = New COneFileSymbol(atSymbols(nSym).tSymbol)
                bExists = False
            Else
                bExists = True
            End If
            If oSymbol.mnNumBars > 0 Then
                dLastDate = oSymbol.madDate(oSymbol.mnNumBars - 1)
                ' The split check is armed only in update mode, and only for symbols that already
                ' had bars.
                bPrevExists = bDBUpdatesOnly
            Else
                bPrevExists = False
            End If

            If bDBUpdatesOnly Then
                bUseIt = oSymbol.LoadDBUpdatesData(mnMaxNumBars)
            Else
                bUseIt = oSymbol.LoadSavedData(mnMaxNumBars)
            End If

            If bUseIt Then

                bLoaded = True

                If bPrevExists Then

                    Dim nIndex2 As Integer

                    nIndex2 = Array.BinarySearch(oSymbol.madDate, 0, oSymbol.mnNumBars, dLastDate)
                    ' The previous last date must be found and followed by at least one new bar.
                    ' Example: bars ending D, D+1 after the merge compare the D bar with the D+1
                    ' bar.
                    If nIndex2 >= 0 AndAlso nIndex2 + 1 < oSymbol.mnNumBars Then

                        atBars(0).dDate = oSymbol.madDate(nIndex2)
                        atBars(0).tQuote.SetQuote(oSymbol.mafOpen(nIndex2), _
                            oSymbol.mafHigh(nIndex2), _
                            oSymbol.mafLow(nIndex2), _
                            oSymbol.mafClose(nIndex2), _
                            oSymbol.mafVolume(nIndex2))
                        atBars(1).dDate = oSymbol.madDate(nIndex2 + 1)
                        If atBars(1).dDate > atBars(0).dDate Then

                            atBars(1).tQuote.SetQuote(oSymbol.mafOpen(nIndex2 + 1), _
                                oSymbol.mafHigh(nIndex2 + 1), _
                                oSymbol.mafLow(nIndex2 + 1), _
                                oSymbol.mafClose(nIndex2 + 1), _
                                oSymbol.mafVolume(nIndex2 + 1))
                            If ScanForSplit(atBars, False, Date.MinValue, 0, 0.0F, 0.2F) OrElse _
                                ScanForSplit(atBars, True, Date.MinValue, 0, 0.0F, 0.2F) Then

                                oSymbol.LoadDBCDData(mnMaxNumBars)

                            End If
                        End If

                    End If

                End If

                If Not bExists Then mListData.Add(atSymbols(nSym).tSymbol.sSymbol.ToUpper, oSymbol)

            End If

            If nSym Mod 100 = 0 Then

                Progress(nSym / nNumSymbols * 100)
                Application.DoEvents()

            End If

        Next nSym

        mbDBUpdLoaded = True
        ' Records whether any symbol took data in this pass.
        mbDBUpdExists = bLoaded

        Return bLoaded

    End Function

    ''' <summary>
    ''' Rewrites the header in place with version 5 when the version differs; the rest of the file
    ''' is untouched.
    ''' </summary>
    Public Sub SetFileVersionCurrent()

        Dim sKey As String = String.Empty

        Try
            Dim oStream As Stream, oBinReader As BinaryReader, oBinWriter As BinaryWriter = Nothing
            Dim tHeader As TypeOneFileHeader

            If Not File.Exists(msFileName) Then Exit Sub

            oStream = New FileStream(msFileName, FileMode.Open, FileAccess.ReadWrite)
            oBinReader = New BinaryReader(oStream)

            Try
                tHeader.FromBinary(oBinReader)
                If tHeader.nVersion <> ONEFILE_VERSION_5 Then
                    tHeader.nVersion = ONEFILE_VERSION_5
                    oBinWriter = New BinaryWriter(oStream, Encoding.ASCII)
                    oBinWriter.BaseStream.Seek(0, SeekOrigin.Begin)
                    tHeader.ToBinary(oBinWriter)
                End If
            Finally
                If oBinWriter IsNot Nothing Then oBinWriter.Close()
                oBinReader.Close()
                oStream.Close()
            End Try

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the header in place with the new corrupted value when it differs; the other header
    ''' fields are written back as read.
    ''' </summary>
    Public Sub SetFileCorruptedFlag(ByVal nCorrupted As enuCorruptedData)

        Dim sKey As String = String.Empty

        Try
            Dim oStream As Stream, oBinReader As BinaryReader, oBinWriter As BinaryWriter = Nothing
            Dim tHeader As TypeOneFileHeader

            If Not File.Exists(msFileName) Then Exit Sub

            oStream = New FileStream(msFileName, FileMode.Open, FileAccess.ReadWrite)
            oBinReader = New BinaryReader(oStream)

            Try
                tHeader.FromBinary(oBinReader)
                If tHeader.nCorrupted <> nCorrupted Then
                    tHeader.nCorrupted = nCorrupted
                    oBinWriter = New BinaryWriter(oStream, Encoding.ASCII)
                    oBinWriter.BaseStream.Seek(0, SeekOrigin.Begin)
                    tHeader.ToBinary(oBinWriter)
                End If
            Finally
                If oBinWriter IsNot Nothing Then oBinWriter.Close()
                oBinReader.Close()
                oStream.Close()
            End Try

        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

    ''' <summary>
    ''' Compares a database series with the cached one and returns enuNotCorrupted whenever the
    ''' check does not apply. That covers an unloaded cache, another symbol type, or either side's
    ''' last bar giving a negative CompareDates result against gdStocksLastCompleteDate. A symbol
    ''' missing from the cache counts as corrupted only when the database has bars for it.
    ''' </summary>
    Public Function CheckSymbolData(ByVal dCDDate As Date, _
        ByVal tSymbol As TypeSymbol, _
        ByVal nNumBars As Integer, _
        ByVal adDate() As Date, _
        ByVal afOpen() As Single, _
        ByVal afHigh() As Single, _
        ByVal afLow() As Single, _
        ByVal afClose() As Single, _
        ByVal afVolume() As Single, _
        ByVal afOpenInt() As Single, _
        ByRef sDescription As String) As enuCorruptedData

        Dim sKey As String = String.Empty

        Try

            If Not mbFileLoaded Then Return enuCorruptedData.enuNotCorrupted
            If tSymbol.nType <> mnSymbolType Then Return enuCorruptedData.enuNotCorrupted
            If nNumBars > 0 AndAlso CompareDates(adDate(nNumBars - 1).Date, gdStocksLastCompleteDate) < 0 Then Return enuCorruptedData.enuNotCorrupted

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then
                If nNumBars <> 0 Then
                    sDescription = "Symbol not found in the cache file."
                    Return enuCorruptedData.enuEntireData
                End If
                Return enuCorruptedData.enuNotCorrupted
            End If

            If oSymbol.mnNumBars > 0 AndAlso CompareDates(oSymbol.madDate(oSymbol.mnNumBars - 1).Date, gdStocksLastCompleteDate) < 0 Then Return enuCorruptedData.enuNotCorrupted

            Return oSymbol.CheckData(dCDDate, nNumBars, adDate, afOpen, afHigh, afLow, _
                afClose, afVolume, afOpenInt, sDescription)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Function

    ''' <summary>
    ''' Checks one symbol; when it is corrupted, marks it in goDBCD with the description and
    ''' overwrites the cached series with the database arrays. The replacement is made in memory and
    ''' reaches the file at the next Save.
    ''' </summary>
    Public Sub CheckFixSymbolData(ByVal tSymbol As TypeSymbol, _
        ByVal nNumBars As Integer, _
        ByVal adDate() As Date, _
        ByVal afOpen() As Single, _
        ByVal afHigh() As Single, _
        ByVal afLow() As Single, _
        ByVal afClose() As Single, _
        ByVal afVolume() As Single, _
        ByVal afOpenInt() As Single)

        Dim sKey As String = String.Empty

        Try

            Dim atBars() As TypeBar
            Dim dMaxLastDate As DateTime
            Dim nCorrupted As enuCorruptedData
            Dim oSymbol As COneFileSymbol
            Dim sDescription As String

            If nNumBars > 0 Then
                'If the last bar in the DB is more than a week older than the last bar in the cache
                'then skip checking this symbol
                dMaxLastDate = goDBCD.LastUpdatedDate(tSymbol.sCountry, tSymbol.nType)
                ' Example: a database last updated on the 10th and a series ending on the 2nd (8
                ' days apart) skip the check.
                If dMaxLastDate.Subtract(adDate(nNumBars - 1)).Days > 7 Then Exit Sub
            End If

            With Me
                ' goDBCD's last history date is the boundary CheckData uses to choose between
                ' historical and downloaded corruption.
                nCorrupted = .CheckSymbolData(goDBCD.LastHistDate(tSymbol.sCountry, tSymbol.nType).Date, tSymbol, _
                    nNumBars, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, sDescription)
            End With

            If nCorrupted = enuCorruptedData.enuNotCorrupted Then Exit Sub

            goDBCD.SetSymbolCacheCorrupted(tSymbol, nCorrupted, sDescription)

            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol IsNot Nothing Then
                ConvertArraysToBars(adDate, afOpen, afHigh, afLow, _
                    afClose, afVolume, afOpenInt, nNumBars, atBars)
                oSymbol.UpdateData(atBars, nNumBars, mnMaxNumBars, True)
            End If

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)

        End Try

    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to compare against, because the cache is not loaded or
    ''' the symbol is absent; otherwise it returns the result of CheckBar.
    ''' </summary>
    Public Function CheckSymbolBar(ByVal tSymbol As TypeSymbol, _
        ByVal tBar As TypeBar) As Boolean

        Dim sKey As String = String.Empty

        Try

            If Not mbFileLoaded Then Return True

            Dim oSymbol As COneFileSymbol
            oSymbol = mListData(tSymbol.sSymbol.ToUpper)
            If oSymbol Is Nothing Then
                Return True
            End If

            Return oSymbol.CheckBar(tBar)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Function

    ''' <summary>
    ''' Save calls this only after SaveInternal has written the file.
    ''' </summary>
    Private Sub DeleteCacheCorrectionFiles()

        If goDBUpdates Is Nothing Then Exit Sub

        goDBUpdates.DeleteFiles(msCountry, mnSymbolType, enuFileType.enuCacheCorrections)

    End Sub

    ''' <summary>
    ''' Reads the header of an existing file. When its bar limit differs from MaxNumBars, memory is
    ''' unloaded and the file is renamed to _bak so the cache is rebuilt with the current limit. An
    ''' unreadable header renames the file to _err and throws.
    ''' </summary>
    Private Sub CheckFileHeader()

        If Not System.IO.File.Exists(msFileName) Then Return

        Dim oStream As Stream
        Dim oBinReader As BinaryReader
        Dim tHeader As TypeOneFileHeader

        oStream = New FileStream(msFileName, FileMode.Open, FileAccess.Read)
        oBinReader = New BinaryReader(oStream)
        Try
            tHeader.FromBinary(oBinReader)
            oBinReader.Close()
            If tHeader.nMaxNumBars <> mnMaxNumBars Then
                Dim sBakFile As String
                Unload()
                sBakFile = msFileName & "_bak"
                RenameFile(msFileName, sBakFile, 5)
            End If
        Catch Exc As Exception
            'Could not load the data, rename to file to .._err and create a new one
            Dim sErrFile As String
            oBinReader.Close()
            sErrFile = msFileName & "_err"
            RenameFile(msFileName, sErrFile, 5)
            Throw New ApplicationException(Exc.Message, Exc)
        End Try

    End Sub

    ''' <summary>
    ''' Unloads memory and disposes the status form if one exists.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Dim sKey As String = String.Empty

        Try

            Unload()

            If moStatusForm IsNot Nothing Then moStatusForm.Dispose()

            GC.SuppressFinalize(Me)

        Catch Exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sKey)
            LogError(Exc, Err.Number, Err.Description, Exc.StackTrace & gsNEWLINE2 & _
                        "NATIVE EXCEPTION INFO/STACK:" & gsNEWLINE & sKey, False)
        End Try

    End Sub

End Class
