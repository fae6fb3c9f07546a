' Reads and writes the program's stored market data: binary quote, correction, split and
' price-history files, plus pipe-separated text and byte records for corporate actions and
' fundamentals. Each binary file starts with a typed header that gives a version, a record count
' or price type, and a timestamp flag. The Load methods read that header and then decode the
' records after it, while the Save methods write a fresh header and then the records. The Update
' methods merge a freshly loaded SortedList into an existing one keyed by symbol. Decoding
' failures inside the Load methods go to the derived class's HandleDecodingException instead of
' escaping.
Imports System.IO
Imports System.Text
Imports ZenveLor
Imports VelnoMex.modUtility
Imports ZenveLor.modBase
Imports ZenveLor.modLocalize
Imports VelnoMex.modDBUtils
Imports VelnoMex.modGlobals
Imports VelnoMex.modFormat
Imports QuariVex.modPrilaVikStorage
Imports System.Data.SqlClient


''' <summary>
''' Derived classes must supply HandleDecodingException, which every Load method calls from its
''' Catch block and then carries on past.
''' </summary>
Public MustInherit Class COmniDatabase
    ''' <summary>
    ''' Goes between fields in both header and data lines. Several writers strip the trailing
    ''' separator with Substring(0, Length - 1), which only works while this stays one character
    ''' long.
    ''' </summary>
    Public Const FIELD_SEP As String = "|"
    ''' <summary>The Operation field of a data record: the row is inserted, or updated.</summary>
    Public Const FIELD_SEP_INS As String = "I"
    Public Const FIELD_SEP_UPD As String = "U"


    ''' <summary>
    ''' Returns the quotes through listQuotes, keyed by symbol, with country and type taken from the
    ''' arguments and exchange and name blanked. bTime reports whether the file carried timestamps.
    ''' The result is True on every path that reaches the end, so a failed decode shows up only
    ''' through HandleDecodingException and a listQuotes that may be partly filled or unset.
    ''' </summary>
    Public Function LoadQuotes(ByVal oStream As Stream, ByVal sQuotesFile As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef bTime As Boolean, ByRef listQuotes As SortedList) As Boolean
        Dim tHeader As TypeQuotesHeader
        Dim i As Integer
        Dim oReader As BinaryReader
        Dim oQuote As CSymbolQuote

        oReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)
        Try
            tHeader.FromBinary(oReader)
            ' Files of version 2 and lower are accepted, which matches the version SaveQuotes
            ' writes. A higher number is treated as corruption and routed through the Catch block.
            If tHeader.nVersion > 2 Then
                Throw New ApplicationException(sQuotesFile & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")
            End If
            ' save the time info for later
            bTime = tHeader.bTimeStamps
            ' The count from the header is used as the initial capacity. A duplicate symbol in the
            ' file makes Add throw, which also ends up in HandleDecodingException.
            listQuotes = New SortedList(tHeader.nNumQuotes)
            For i = 0 To tHeader.nNumQuotes - 1
                oQuote = New CSymbolQuote()
                oQuote.FromBinary(oReader, tHeader.nPriceType, tHeader.bTimeStamps)
                oQuote.tSymbol.sCountry = sCountry
                oQuote.tSymbol.nType = nType
                oQuote.tSymbol.sExchange = ""
                oQuote.tSymbol.sName = ""
                listQuotes.Add(oQuote.tSymbol.sSymbol, oQuote)
            Next
        Catch e As Exception
            HandleDecodingException("LoadQuotes", e, sCountry, nType, sQuotesFile, enuFileType.enuQuote)
            'Continue, the problem is handled by HandleDecodingException
        Finally
            ' Closing the BinaryReader also closes the stream the caller passed in, so that stream
            ' cannot be reused after this call.
            oReader.Close()
            oReader = Nothing
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Rewrites the stream from its start, so the header's count and flags describe exactly the
    ''' records in listQuotes. Bytes beyond the new end are not truncated by this method.
    ''' </summary>
    Public Sub SaveQuotes(ByVal oStream As Stream, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean, ByVal listQuotes As SortedList)
        Dim oWriter As BinaryWriter
        Dim oQuote As CSymbolQuote
        Dim tHeader As TypeQuotesHeader

        oStream.Seek(0, SeekOrigin.Begin)
        oWriter = New BinaryWriter(oStream, System.Text.Encoding.ASCII)

        tHeader.nVersion = 2
        tHeader.nNumQuotes = listQuotes.Count
        tHeader.nPriceType = nPriceType
        tHeader.bTimeStamps = bTimeStamps
        tHeader.ToBinary(oWriter)

        For Each oQuote In listQuotes.Values
            ' Symbols starting with "$" are written with zero volume. An empty symbol would make
            ' Substring throw here.
            If oQuote.tSymbol.sSymbol.Substring(0, 1) = "$" Then
                oQuote.tQuote.fVolume = 0.0F
            End If
            oQuote.ToBinary(oWriter, nPriceType, bTimeStamps)
        Next
    End Sub

    ''' <summary>
    ''' Merges srcQuotes into dstQuotes. Each source quote replaces any destination entry with the
    ''' same symbol, and new symbols are added. Nothing is removed from dstQuotes that is absent
    ''' from srcQuotes.
    ''' </summary>
    Public Sub UpdateQuotes(ByVal srcQuotes As SortedList, ByVal dstQuotes As SortedList, ByVal bTimeStamps As Boolean)
        Dim oDstQuote As CSymbolQuote
        Dim oSrcQuote As CSymbolQuote

        For Each oSrcQuote In srcQuotes.Values
            ' A non-generic SortedList returns Nothing for a missing key, which is what makes the
            ' IsNot Nothing test below work.
            oDstQuote = dstQuotes.Item(oSrcQuote.tSymbol.sSymbol)
            If oDstQuote IsNot Nothing Then
                If bTimeStamps Then
                    ' When timestamps are in use and the quote values compare equal, the old
                    ' posting date is copied onto the new quote. An unchanged quote therefore
                    ' keeps its original dDatePosted instead of looking newly posted.
                    If oDstQuote.tQuote.CompareTo(oSrcQuote.tQuote) = 0 Then
                        oSrcQuote.dDatePosted = oDstQuote.dDatePosted
                    End If
                End If
                ' Remove comes before Add because SortedList.Add throws on a key that already
                ' exists.
                dstQuotes.Remove(oSrcQuote.tSymbol.sSymbol)
            End If
            dstQuotes.Add(oSrcQuote.tSymbol.sSymbol, oSrcQuote)
        Next
    End Sub

    ''' <summary>
    ''' Same pattern as LoadQuotes, but for correction records. Version 3 is accepted here because
    ''' SaveCorrections writes version 3. Decoding errors also go to HandleDecodingException, and
    ''' the result is True on every path that reaches the end.
    ''' </summary>
    Public Function LoadCorrections(ByVal oStream As MemoryStream, ByVal sCorrFile As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef bTimeStamps As Boolean, ByRef listCorrections As SortedList) As Boolean
        Dim tHeader As TypeCorrectionsHeader
        Dim i As Integer
        Dim oCorr As CSymbolCorrection
        Dim oReader As BinaryReader
        Dim oQuote As CSymbolQuote

        ' This oQuote instance is not read anywhere in the method.
        oQuote = New CSymbolQuote
        oReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)
        Try
            tHeader.FromBinary(oReader)
            If tHeader.nVersion > 3 Then
                Throw New ApplicationException(sCorrFile & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")
            End If
            ' save the time info for later
            bTimeStamps = tHeader.bTimeStamps
            listCorrections = New SortedList(tHeader.nNumCorrections)
            For i = 0 To tHeader.nNumCorrections - 1
                oCorr = New CSymbolCorrection()
                oCorr.FromBinary(oReader, tHeader.nPriceType, tHeader.bTimeStamps)
                oCorr.tSymbol.sCountry = sCountry
                oCorr.tSymbol.nType = nType
                oCorr.tSymbol.sExchange = ""
                oCorr.tSymbol.sName = ""
                listCorrections.Add(oCorr.tSymbol.sSymbol, oCorr)
            Next
        Catch e As Exception
            HandleDecodingException("LoadCorrections", e, sCountry, nType, sCorrFile, enuFileType.enuCorrections)
            'Continue, the problem is handled by HandleDecodingException
        Finally
            If oReader IsNot Nothing Then
                oReader.Close()
                oReader = Nothing
            End If

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes the header and then every correction record from the stream's start, using version 3
    ''' and the count of listCorrections.
    ''' </summary>
    Public Sub SaveCorrections(ByVal oStream As Stream, ByVal nPriceType As enuPriceType, ByVal bTimeStamps As Boolean, ByVal listCorrections As SortedList)
        Dim oWriter As BinaryWriter
        Dim oCorr As CSymbolCorrection
        Dim i As Integer
        Dim tHeader As TypeCorrectionsHeader

        oStream.Seek(0, SeekOrigin.Begin)
        oWriter = New BinaryWriter(oStream, System.Text.Encoding.ASCII)

        tHeader.nVersion = 3
        tHeader.nNumCorrections = listCorrections.Count
        tHeader.nPriceType = nPriceType
        tHeader.bTimeStamps = bTimeStamps
        tHeader.ToBinary(oWriter)

        For Each oCorr In listCorrections.Values
            ' For "$" symbols the volume is zeroed on each of the first nNumCorrections bars,
            ' mirroring what SaveQuotes does for quotes.
            If oCorr.tSymbol.sSymbol.Substring(0, 1) = "$" Then
                For i = 0 To oCorr.nNumCorrections - 1
                    oCorr.atCorrections(i).tBar.tQuote.fVolume = 0.0F
                Next
            End If
            oCorr.ToBinary(oWriter, nPriceType, bTimeStamps)
        Next

    End Sub

    ''' <summary>
    ''' Merges source corrections into the destination and returns True if anything was added. For a
    ''' symbol already present, each source entry goes through the destination object's own Add. A
    ''' symbol not yet present has its whole source object inserted.
    ''' </summary>
    Public Function UpdateCorrections(ByVal srcCorrections As SortedList, _
        ByVal dstCorrections As SortedList, _
        ByVal bUpdateDatePosted As Boolean, _
        ByVal dDatePosted As Date) As Boolean
        Dim bModified As Boolean
        Dim oDstCorr As CSymbolCorrection
        Dim oSrcCorr As CSymbolCorrection
        Dim i As Integer

        For Each oSrcCorr In srcCorrections.Values
            oDstCorr = dstCorrections.Item(oSrcCorr.tSymbol.sSymbol)
            If oDstCorr IsNot Nothing Then
                For i = 0 To oSrcCorr.nNumCorrections - 1
                    'Add will preserve the special correction if it already exists
                    If oDstCorr.Add(oSrcCorr.atCorrections(i)) Then
                        If bUpdateDatePosted Then
                            oSrcCorr.atCorrections(i).dDatePosted = dDatePosted
                        End If
                        bModified = True
                    End If
                Next
            Else
                ' A symbol new to the destination has all of its entries stamped before the object
                ' is inserted, so the stamping happens ahead of the insert in this branch.
                If bUpdateDatePosted Then
                    For i = 0 To oSrcCorr.nNumCorrections - 1
                        oSrcCorr.atCorrections(i).dDatePosted = dDatePosted
                    Next
                End If
                dstCorrections.Add(oSrcCorr.tSymbol.sSymbol, oSrcCorr)
                bModified = True
            End If
        Next
        Return bModified
    End Function

    ''' <summary>
    ''' Same pattern as LoadQuotes, for split records. Splits carry no price type, so only the
    ''' timestamp flag is passed down to each record.
    ''' </summary>
    Public Function LoadSplits(ByVal oStream As MemoryStream, ByVal sSplitFile As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef bTimeStamps As Boolean, ByRef listSplits As SortedList) As Boolean
        Dim tHeader As TypeSplitsHeader
        Dim i As Integer
        Dim oReader As BinaryReader
        Dim oSplit As CSymbolSplit

        oReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)
        Try
            tHeader.FromBinary(oReader)
            If tHeader.nVersion > 2 Then
                Throw New ApplicationException(sSplitFile & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")
            End If
            ' save the time info for later
            bTimeStamps = tHeader.bTimeStamps
            listSplits = New SortedList(tHeader.nNumSplits)
            For i = 0 To tHeader.nNumSplits - 1
                oSplit = New CSymbolSplit()
                oSplit.FromBinary(oReader, tHeader.bTimeStamps)
                oSplit.tSymbol.sCountry = sCountry
                oSplit.tSymbol.nType = nType
                oSplit.tSymbol.sExchange = ""
                oSplit.tSymbol.sName = ""
                listSplits.Add(oSplit.tSymbol.sSymbol, oSplit)
            Next
        Catch e As Exception
            HandleDecodingException("LoadSplits", e, sCountry, nType, sSplitFile, enuFileType.enuSplits)
            'Continue, the problem is handled by HandleDecodingException
        Finally
            If oReader IsNot Nothing Then
                oReader.Close()
                oReader = Nothing
            End If

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Writes a version 2 split header with the list count and timestamp flag, then each split in
    ''' key order.
    ''' </summary>
    Public Sub SaveSplits(ByVal oStream As Stream, ByVal bTimeStamps As Boolean, ByVal listSplits As SortedList)
        Dim oWriter As BinaryWriter
        Dim oSplit As CSymbolSplit
        Dim tHeader As TypeSplitsHeader

        oStream.Seek(0, SeekOrigin.Begin)
        oWriter = New BinaryWriter(oStream, System.Text.Encoding.ASCII)

        tHeader.nVersion = 2
        tHeader.nNumSplits = listSplits.Count
        tHeader.bTimeStamps = bTimeStamps
        tHeader.ToBinary(oWriter)
        For Each oSplit In listSplits.Values
            oSplit.ToBinary(oWriter, bTimeStamps)
        Next
    End Sub

    ''' <summary>
    ''' The same merge as UpdateCorrections, applied to split entries. Returns True when at least
    ''' one split was added or a new symbol was inserted.
    ''' </summary>
    Public Function UpdateSplits(ByVal srcSplits As SortedList, _
        ByVal dstSplits As SortedList, _
        ByVal bUpdateDatePosted As Boolean, _
        ByVal dDatePosted As Date) As Boolean
        Dim bModified As Boolean
        Dim oDstSplits As CSymbolSplit
        Dim oSrcSplits As CSymbolSplit
        Dim i As Integer

        For Each oSrcSplits In srcSplits.Values
            oDstSplits = dstSplits.Item(oSrcSplits.tSymbol.sSymbol)
            If oDstSplits IsNot Nothing Then
                For i = 0 To oSrcSplits.nNumSplits - 1
                    'Add will preserve the special correction if it already exists
                    If oDstSplits.Add(oSrcSplits.atSplits(i)) Then
                        If bUpdateDatePosted Then
                            oSrcSplits.atSplits(i).dDatePosted = dDatePosted
                        End If
                        bModified = True
                    End If
                Next
            Else
                If bUpdateDatePosted Then
                    For i = 0 To oSrcSplits.nNumSplits - 1
                        oSrcSplits.atSplits(i).dDatePosted = dDatePosted
                    Next
                End If
                dstSplits.Add(oSrcSplits.tSymbol.sSymbol, oSrcSplits)
                bModified = True
            End If
        Next
        Return bModified
    End Function
    ''' <summary>
    ''' Reads a history file into atBars and nNumBars, and returns True only when at least one
    ''' usable bar was kept. An empty stream returns False with an empty array. A failed decode also
    ''' leaves nNumBars at 0, unless HandleDecodingException throws.
    ''' </summary>
    Public Function LoadHistory(ByVal oStream As Stream, ByVal tSymbol As TypeSymbol, ByVal sFileName As String, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean
        Dim tHeader As TypeHistHeader
        Dim oReader As BinaryReader
        Dim nNumBarsToLoad As Integer

        nNumBars = 0
        atBars = New TypeBar() {}

        If oStream.Length = 0 Then
            Return False
        End If

        oReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)
        Try
            tHeader.FromBinary(oReader)
            If tHeader.nVersion > 2 Then
                Throw New ApplicationException(sFileName & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")
            End If
            ' The bar count is derived from the stream length, not stored in the header. For
            ' example, if the stream is 1000 bytes, the header 100 and a bar 24, then (1000 - 100)
            ' \ 24 = 37 bars are read, and the 12 leftover bytes are ignored.
            nNumBarsToLoad = (oStream.Length - tHeader.nSize) \ TypeBar.Size(tHeader.nPriceType)
            LoadHistory(oReader, nNumBarsToLoad, tHeader.nPriceType, atBars, nNumBars)
            ' Both the success path and the Catch path close the reader, which also closes
            ' oStream.
            oReader.Close()
        Catch e As Exception
            oReader.Close()
            HandleDecodingException("LoadHistory", e, tSymbol.sCountry, tSymbol.nType, sFileName, enuFileType.enuHistory)
        End Try

        Return nNumBars > 0
    End Function

    ''' <summary>
    ''' Reads nNumBarsToLoad bars from the reader's current position. A bar is dropped when its
    ''' quote is empty, or when its date equals the date of the last bar kept. The array is then
    ''' shrunk to the bars that remain.
    ''' </summary>
    Public Function LoadHistory(ByVal oReader As BinaryReader, ByVal nNumBarsToLoad As Integer, ByVal nPriceType As enuPriceType, ByRef atBars() As TypeBar, ByRef nNumBars As Integer) As Boolean

        nNumBars = 0
        atBars = New TypeBar() {}
        If oReader.BaseStream.Length = 0 Then
            Return False
        End If
        ' When nNumBarsToLoad is 0, this yields an empty array and the loop below does not run.
        ReDim atBars(nNumBarsToLoad - 1)

        'Now load the rest of the file into memory
        'and also ignore bars having invalid data and ignore duplicates
        nNumBars = 0
        For i As Integer = 0 To nNumBarsToLoad - 1
            ' Each bar is decoded into the next free slot, so a rejected bar is simply overwritten
            ' by the next read. For example, with dates A, A, B, the second A lands in slot 1 and
            ' is not counted, and then B overwrites slot 1, leaving 2 bars.
            atBars(nNumBars).FromBinary(oReader, nPriceType)
            If Not atBars(nNumBars).tQuote.IsEmpty(nPriceType) Then
                ' Only adjacent bars are compared, so a repeated date is dropped only when it
                ' follows the bar with the same date.
                If nNumBars = 0 OrElse CompareDates(atBars(nNumBars).dDate, atBars(nNumBars - 1).dDate) <> 0 Then
                    nNumBars += 1
                End If
            End If
        Next i
        If nNumBars <> nNumBarsToLoad Then
            ' If every bar was rejected, this becomes ReDim Preserve atBars(-1), which leaves an
            ' empty array.
            ReDim Preserve atBars(nNumBars - 1)
        End If

        Return nNumBars > 0
    End Function

    ''' <summary>
    ''' Writes bars to a history stream and fills tInfo with the symbol, start and end dates,
    ''' previous close and last quote. It returns the stream length after writing, or 0 without
    ''' touching the stream when nNumBars is 0.
    ''' </summary>
    Public Function SaveHistory(ByVal oStream As Stream, ByVal tSymbol As TypeSymbol, ByVal sFileName As String, ByVal atBars() As TypeBar, ByVal nNumBars As Integer, ByRef tInfo As TypeHistoryInfo) As Int64
        Dim i As Integer
        Dim nPriceType As enuPriceType
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter

        oWriter = Nothing
        oReader = Nothing

        If nNumBars = 0 Then
            Return 0
        End If

        oWriter = New BinaryWriter(oStream, System.Text.Encoding.ASCII)
        Try
            ' The price type derived from the symbol type is only used for a new file. An existing
            ' file keeps the price type stored in its header, and the bars are written in that
            ' type.
            nPriceType = SymbolTypeToPriceType(tSymbol.nType)
            tInfo.tSymbol = tSymbol
            ' An empty or missing name is stored in tInfo as "N/A". The header of a new file still
            ' gets the unmodified tSymbol.
            If tInfo.tSymbol.sName Is Nothing OrElse tInfo.tSymbol.sName.Length = 0 Then
                tInfo.tSymbol.sName = "N/A"
            End If

            Dim tHeader As TypeHistHeader
            Dim TempBar As TypeBar

            ' A zero-length stream counts as a new file, so a header is written first, followed by
            ' all the bars.
            If oStream.Length = 0 Then
                'According to TextDBEncoder.cpp, new files must be of version 2
                tHeader.nVersion = 2
                tHeader.nPriceType = nPriceType
                tHeader.tSymbol = tSymbol

                tHeader.ToBinary(oWriter)

                tInfo.dStartDate = atBars(0).dDate
                ' The previous close is the close of the second-to-last bar being written. For
                ' example, with 3 bars it comes from atBars(1). With a single bar it falls back to
                ' that bar's own close.
                If nNumBars > 1 Then
                    tInfo.fPrevClose = atBars(nNumBars - 2).tQuote.fClose
                Else
                    tInfo.fPrevClose = atBars(nNumBars - 1).tQuote.fClose
                End If
            Else
                ' For an existing file, the header and first bar are read from the stream's
                ' current position to get the start date. The previous close comes from the file's
                ' last stored bar, not from the new bars.
                oReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)
                tHeader.FromBinary(oReader)
                TempBar.FromBinary(oReader, tHeader.nPriceType)
                tInfo.dStartDate = TempBar.dDate

                ' Seeking back one bar size from the end and reading that bar leaves the position
                ' at the end of the stream. That is why the loop below appends the new bars after
                ' the existing ones.
                Call oStream.Seek(-TypeBar.Size(tHeader.nPriceType), SeekOrigin.End)
                TempBar.FromBinary(oReader, tHeader.nPriceType)
                tInfo.fPrevClose = TempBar.tQuote.fClose

            End If
            For i = 0 To nNumBars - 1
                atBars(i).ToBinary(oWriter, tHeader.nPriceType)
            Next
            tInfo.dEndDate = atBars(nNumBars - 1).dDate
            tInfo.tLastBar = atBars(nNumBars - 1).tQuote

            ' The length is taken before the Finally block runs. Closing the writer there also
            ' closes oStream.
            Return oStream.Length

        Finally
            If oWriter IsNot Nothing Then oWriter.Close()
            If oReader IsNot Nothing Then oReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends one DataRow as a pipe-separated line, leaving out any column whose upper-cased name
    ''' occurs inside sExceptColumns. Because the test is a substring search, excluding "SYMBOLID"
    ''' also excludes a column named "SYMBOL". At least one column must remain, or trimming the
    ''' trailing separator fails.
    ''' </summary>
    Public Sub SaveCorporateActionsRecord(ByVal oWriter As StreamWriter, ByVal oRow As DataRow, ByVal sExceptColumns As String)
        Dim i As Integer
        Dim oType As Type
        Dim sData As String = Nothing

        sExceptColumns = sExceptColumns.ToUpper
        ' Flushing first makes BaseStream.Length include text still buffered in the writer, so the
        ' header is written only once, into an empty stream.
        oWriter.Flush()
        If oWriter.BaseStream.Length = 0 Then
            'Write header
            oWriter.WriteLine("Version=2005.1")
            For i = 0 To oRow.Table.Columns.Count - 1
                ' Each header token is the column name plus a type tag. For example, a Single
                ' column "Ratio" gives "Ratio:F", and a String column with MaxLength 10 gives
                ' "Name:S:10".
                If sExceptColumns.IndexOf(oRow.Table.Columns(i).ColumnName.ToUpper) < 0 Then
                    oType = oRow.Table.Columns(i).DataType
                    sData = sData & oRow.Table.Columns(i).ColumnName
                    If oType Is GetType(System.DateTime) Then
                        sData = sData & ":D"
                    ElseIf oType Is GetType(System.String) Then
                        sData = sData & ":S:" & oRow.Table.Columns(i).MaxLength
                    ElseIf oType Is GetType(System.Int32) Then
                        'Could be boolean as well. Just saving as integer for now.
                        sData = sData & ":I"
                    ElseIf oType Is GetType(System.Single) Then
                        sData = sData & ":F"
                    ElseIf oType Is GetType(System.Int16) Then
                        sData = sData & ":I"
                    Else
                        Throw New ApplicationException(String.Format("Column type not handled: {0}", oType))
                    End If
                    sData = sData & FIELD_SEP
                End If
            Next

            'Save record and trim last field separator
            sData = sData.Substring(0, sData.Length - 1)
            oWriter.WriteLine(sData)
        End If

        'Save data
        sData = ""
        For i = 0 To oRow.Table.Columns.Count - 1
            If sExceptColumns.IndexOf(oRow.Table.Columns(i).ColumnName.ToUpper) < 0 Then
                ' A DBNull value writes nothing, but the separator below is still added, so the
                ' field positions stay aligned with the header.
                If Not IsDBNull(oRow.Item(oRow.Table.Columns(i).ColumnName)) Then
                    oType = oRow.Table.Columns(i).DataType
                    If oType Is GetType(System.DateTime) Then
                        sData = sData & DateFormatToUS(CType(oRow.Item(oRow.Table.Columns(i).ColumnName), Date))
                    ElseIf oType Is GetType(System.String) Then
                        sData = sData & CType(oRow.Item(oRow.Table.Columns(i).ColumnName), String)
                    ElseIf oType Is GetType(System.Int32) Then
                        'Could be boolean as well. Just saving as integer for now.
                        sData = sData & NumericToUS(CType(oRow.Item(oRow.Table.Columns(i).ColumnName), Integer))
                    ElseIf oType Is GetType(System.Single) Then
                        sData = sData & NumericToUS(CType(oRow.Item(oRow.Table.Columns(i).ColumnName), Single))
                    ElseIf oType Is GetType(System.Int16) Then
                        ' Int16 values are converted through Single before formatting, while the
                        ' header tags them ":I".
                        sData = sData & NumericToUS(CType(oRow.Item(oRow.Table.Columns(i).ColumnName), Single))
                    Else
                        Throw New ApplicationException(String.Format("Column type not handled: {0}", oType))
                    End If
                End If
                sData = sData & FIELD_SEP
            End If
        Next
        'Save record and trim last field separator
        sData = sData.Substring(0, sData.Length - 1)
        oWriter.WriteLine(sData)
    End Sub
    ''' <summary>
    ''' Writes a rename line "R|old|new|date". It needs the stream to already hold the header from
    ''' the DataRow overload, and it throws on an empty stream.
    ''' </summary>
    Public Sub SaveCorporateActionsRecord(ByVal oWriter As StreamWriter, _
        ByVal sOldSymbol As String, _
        ByVal sNewSymbol As String, _
        ByVal dRenameDate As Date)
        Dim sText As String

        oWriter.Flush()
        If oWriter.BaseStream.Length = 0 Then
            Throw New ApplicationException("SaveCorporateActionsRecord: Unexpected rename operation")
        End If
        sText = String.Format("R|{0}|{1}|{2}", sOldSymbol, sNewSymbol, DateFormatToUS(dRenameDate))
        oWriter.WriteLine(sText)
    End Sub
    ''' <summary>
    ''' Prefixes the insert marker and strips the last character. sDataLine must end with a
    ''' separator: for example, "ABC|12|" becomes "I|ABC|12".
    ''' </summary>
    Public Sub SaveDataRecord(ByVal oWriter As StreamWriter, ByVal sDataLine As String)
        sDataLine = FIELD_SEP_INS & FIELD_SEP & sDataLine
        ' strip out the final field separator
        sDataLine = sDataLine.Substring(0, sDataLine.Length - 1)
        oWriter.WriteLine(sDataLine)
    End Sub
    ' This function for saving fundamentals
    Public Sub SaveFundamentalsRecord(ByVal oWriter As StreamWriter, ByVal sDataLine As String)
        ' Same as SaveDataRecord, but with the update marker "U", for a caller-built line that
        ' ends in a separator.
        sDataLine = FIELD_SEP_UPD & FIELD_SEP & sDataLine
        ' strip out the final field separator
        sDataLine = sDataLine.Substring(0, sDataLine.Length - 1)
        oWriter.WriteLine(sDataLine)
    End Sub
    ' This function for saving fundamentals
    Public Sub SaveFundamentalsRecord(ByVal oWriter As StreamWriter, ByVal drRow As DataRow, ByVal dccColumns As DataColumnCollection)
        Dim dcColumn As DataColumn
        Dim sDataLine As String
        For Each dcColumn In dccColumns
            SaveFundamentalsInfoField(drRow.Item(dcColumn), sDataLine)
        Next
        SaveFundamentalsRecord(oWriter, sDataLine)
    End Sub

    ''' <summary>
    ''' Writes the version line and then one header line. It starts with the Operation column and
    ''' then covers every column whose Ordinal is at most nLastField. Int64 and Double share ":N:",
    ''' Single and Decimal share ":F:", and other types throw.
    ''' </summary>
    Public Sub SaveHeaderData(ByVal oWriter As StreamWriter, _
                              ByVal nLastField As Integer, _
                              ByVal dccColumns As DataColumnCollection)
        Dim dcColumn As DataColumn
        Dim sHeaders As String = "Operation:S:1" & FIELD_SEP

        oWriter.WriteLine("Version=2005.1")

        For Each dcColumn In dccColumns
            If dcColumn.Ordinal <= nLastField Then
                sHeaders = sHeaders & dcColumn.ColumnName

                ' Select Case True runs the first Case whose condition is True, so exactly one tag
                ' is chosen per column.
                Select Case True
                    Case dcColumn.DataType.Equals(GetType(System.Boolean))
                        sHeaders = sHeaders & ":B:"
                    Case dcColumn.DataType.Equals(GetType(System.DateTime))
                        sHeaders = sHeaders & ":D:"
                    Case dcColumn.DataType.Equals(GetType(System.String))
                        sHeaders = sHeaders & ":S:" & dcColumn.MaxLength.ToString
                    Case dcColumn.DataType.Equals(GetType(System.Int64))
                        sHeaders = sHeaders & ":N:"
                    Case dcColumn.DataType.Equals(GetType(System.Int32))
                        sHeaders = sHeaders & ":I:"
                    Case dcColumn.DataType.Equals(GetType(System.Int16))
                        sHeaders = sHeaders & ":I:"
                    Case dcColumn.DataType.Equals(GetType(System.Single))
                        sHeaders = sHeaders & ":F:"
                    Case dcColumn.DataType.Equals(GetType(System.Decimal))
                        sHeaders = sHeaders & ":F:"
                    Case dcColumn.DataType.Equals(GetType(System.Double))
                        sHeaders = sHeaders & ":N:"
                    Case dcColumn.DataType.Equals(GetType(System.DBNull))
                        Throw New ApplicationException(TL("Data type not handled[%1]", dcColumn.DataType.ToString))
                    Case Else
                        Throw New ApplicationException(TL("Data type not handled[%1]", dcColumn.DataType.ToString))
                End Select
                sHeaders = sHeaders & FIELD_SEP
            End If
        Next
        ' strip out the final field separator
        sHeaders = sHeaders.Substring(0, sHeaders.Length - 1)
        oWriter.WriteLine(sHeaders)
    End Sub
    ' This sub will read column informations, save other informations
    Public Sub SaveFundamentalsInfoField(ByVal oField As Object, ByRef sDataList As String)
        Dim sData As String = Nothing
        Select Case True
            Case oField.GetType.Equals(GetType(System.Boolean))
                sData = NumericToUS(Math.Abs(CInt(oField)))
            Case oField.GetType.Equals(GetType(System.DateTime))
                sData = ServerDateFormatToUS(DirectCast(oField, Date))
            Case oField.GetType.Equals(GetType(System.String))
                ' Strings are trimmed of surrounding whitespace, and Int16 values are widened to
                ' Int32 before formatting.
                sData = CType(oField, String).Trim
            Case oField.GetType.Equals(GetType(System.Int64))
                sData = NumericToUS(CType(oField, Int64))
            Case oField.GetType.Equals(GetType(System.Int32))
                sData = NumericToUS(CType(oField, Int32))
            Case oField.GetType.Equals(GetType(System.Int16))
                sData = NumericToUS(CType(oField, Int32))
            Case oField.GetType.Equals(GetType(System.Single))
                sData = NumericToUS(CType(oField, Single))
            Case oField.GetType.Equals(GetType(System.Decimal))
                sData = NumericToUS(CType(oField, Decimal))
            Case oField.GetType.Equals(GetType(System.DBNull))
                ' an empty field is written
            Case oField.GetType.Equals(GetType(System.Double))
                sData = NumericToUS(CType(oField, Double))
            Case Else
                Throw New ApplicationException(TL("Data type not handled[%1]", CStr(oField)))
        End Select
        sDataList = sDataList & sData & FIELD_SEP
    End Sub
    ' This function for saving fundamentals
    Public Sub SaveFundamentalsHeaderAsBinary(ByVal oBinWriter As BinaryWriter, _
                                              ByVal asColumnNames() As String, _
                                              ByVal asColumnTypes() As String, _
                                              ByVal asColumnLen() As Integer, _
                                              ByVal drRow As DataRow, _
                                              ByVal dccColumns As DataColumnCollection)
        Dim dcColumn As DataColumn
        Dim nColumns As Integer
        Dim nIndex As Integer

        nColumns = asColumnTypes.Length - 1
        Dim sDataLine As String = ""

        StringToBinary("Version=2005.1", oBinWriter)
        StringToBinary(vbCrLf, oBinWriter)
        StringToBinary("Operation:S:1" & FIELD_SEP, oBinWriter)
        For Each dcColumn In dccColumns
            StringToBinary(asColumnNames(nIndex).ToString, oBinWriter)
            ' The tag is chosen from the type of the value in drRow, not from the column's
            ' declared type, so a DBNull value falls back to the SQL type name in
            ' asColumnTypes. Decimal and Double take the same tags as in SaveHeaderData.
            Select Case True
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Boolean))
                    StringToBinary(":B:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.DateTime))
                    StringToBinary(":D:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.String))
                    StringToBinary(":S:" & asColumnLen(nIndex).ToString, oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Int64))
                    ' Int64 is tagged ":L:" here, while SaveHeaderData tags it ":N:".
                    StringToBinary(":L:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Int32))
                    StringToBinary(":I:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Int16))
                    StringToBinary(":I:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Single))
                    StringToBinary(":F:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Decimal))
                    StringToBinary(":F:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.Double))
                    StringToBinary(":N:", oBinWriter)
                Case drRow.Item(dcColumn).GetType.Equals(GetType(System.DBNull))
                    If asColumnTypes(nIndex).CompareTo("bigint") = 0 Then
                        StringToBinary(":L:", oBinWriter)
                    ElseIf asColumnTypes(nIndex).CompareTo("int") = 0 Then
                        StringToBinary(":I:", oBinWriter)
                    ElseIf asColumnTypes(nIndex).CompareTo("real") = 0 Then
                        StringToBinary(":F:", oBinWriter)
                    Else
                        ' A DBNull value in a column whose SQL type is not bigint, int or real is
                        ' tagged ":X:". A value of any type not listed above writes no tag at all.
                        StringToBinary(":X:", oBinWriter)
                    End If
            End Select
            ' Separators go only between columns, so unlike SaveHeaderData there is no trailing
            ' separator to strip.
            If nIndex < dccColumns.Count - 1 Then
                StringToBinary(FIELD_SEP, oBinWriter)
            End If
            nIndex = nIndex + 1
        Next
        StringToBinary(vbCrLf, oBinWriter)
    End Sub
    ' This function for saving fundamentals
    Public Sub SaveFundamentalsRecordAsBinary(ByVal oBinWriter As BinaryWriter, ByVal sDataKeyList As String, ByVal sDataLine As String)
        Dim b As ASCIIEncoding = New ASCIIEncoding()

        sDataLine = FIELD_SEP_UPD & FIELD_SEP & sDataKeyList & sDataLine
        ' strip out the final field separator
        sDataLine = sDataLine.Substring(0, sDataLine.Length - 1)

        StringToBinary(sDataLine, oBinWriter)
        StringToBinary(vbCrLf, oBinWriter)
    End Sub
    ' This function for saving fundamentals
    Public Sub SaveFundamentalsRecordAsBinary(ByVal oBinWriter As BinaryWriter, ByVal drRow As DataRow, ByVal dccColumns As DataColumnCollection)
        Dim dcColumn As DataColumn
        Dim sDataLine As String
        Dim nIndex As Integer = 0
        sDataLine = FIELD_SEP_UPD & FIELD_SEP
        StringToBinary(sDataLine, oBinWriter)
        For Each dcColumn In dccColumns
            sDataLine = String.Empty
            SaveFundamentalsInfoFieldAsBinary(oBinWriter, drRow.Item(dcColumn))
        Next
        StringToBinary(vbCrLf, oBinWriter)
    End Sub
    ''' <summary>
    ''' Unlike SaveFundamentalsInfoField, strings and dates are wrapped in single quotes, and
    ''' strings pass through SQLFixup. Booleans are converted implicitly, which gives "True" or
    ''' "False" rather than 1 or 0.
    ''' </summary>
    Public Sub SaveFundamentalsInfoFieldAsBinary(ByVal oBinWriter As BinaryWriter, ByVal oField As Object)
        Dim sData As String = Nothing
        Select Case True
            Case oField.GetType.Equals(GetType(System.Boolean))
                sData = oField
            Case oField.GetType.Equals(GetType(System.DateTime))
                sData = "'" & DateFormatToUS(CType(oField, Date)) & "'"
            Case oField.GetType.Equals(GetType(System.String))
                sData = "'" & SQLFixup(CType(oField, String)) & "'"
            Case oField.GetType.Equals(GetType(System.Int64))
                sData = NumericToUS(CType(oField, Int64))
            Case oField.GetType.Equals(GetType(System.Int32))
                sData = NumericToUS(CType(oField, Int32))
            Case oField.GetType.Equals(GetType(System.Int16))
                sData = NumericToUS(CType(oField, Int32))
            Case oField.GetType.Equals(GetType(System.Single))
                sData = NumericToUS(CType(oField, Single))
            Case oField.GetType.Equals(GetType(System.Decimal))
                sData = NumericToUS(CType(oField, Decimal))
            Case oField.GetType.Equals(GetType(System.DBNull))
                ' an empty field is written
            Case oField.GetType.Equals(GetType(System.Double))
                sData = NumericToUS(CType(oField, Double))
            Case Else
                Throw New ApplicationException(String.Format("Data type not handled:"))
        End Select
        sData = sData & FIELD_SEP
        StringToBinary(sData, oBinWriter)
    End Sub
    ''' <summary>
    ''' Same as SaveDataRecord, but marks the line with "U" for an update. sDataLine must end with a
    ''' separator.
    ''' </summary>
    Public Sub UpdateDataRecord(ByVal oWriter As StreamWriter, ByVal sDataLine As String)
        sDataLine = FIELD_SEP_UPD & FIELD_SEP & sDataLine
        ' strip out the final field separator
        sDataLine = sDataLine.Substring(0, sDataLine.Length - 1)
        oWriter.WriteLine(sDataLine)
    End Sub

    ''' <summary>
    ''' Called from the Catch block of each Load method with the method name, the exception and the
    ''' file identity. Any exception it does not rethrow is swallowed by the caller.
    ''' </summary>
    Friend MustOverride Sub HandleDecodingException(ByVal sSource As String, ByVal e As Exception, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sFileName As String, ByVal nFileType As modPrilaVikStorage.enuFileType)

    ''' <summary>
    ''' Returns False only for ThreadAbortException and OutOfMemoryException, and True for every
    ''' other exception.
    ''' </summary>
    Protected Function IsDecodingException(ByVal e As Exception) As Boolean
        If TypeOf e Is System.Threading.ThreadAbortException Or _
            TypeOf e Is OutOfMemoryException Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Linear search that returns the index of the first match, or -1 when there is none, including
    ''' for an empty array. String.Compare here uses the current culture.
    ''' </summary>
    Protected Shared Function FindString(ByVal asValues() As String, ByVal sValue As String, ByVal bIgnoreCase As Boolean) As Integer
        Dim i As Integer

        'Force case sensitive if ignore case is false
        'Since invariant convert needed otherwise
        For i = 0 To asValues.Length - 1
            If String.Compare(asValues(i), sValue, bIgnoreCase) = 0 Then
                Return i
            End If
        Next
        Return -1
    End Function

    'Convert date format to US
    Public Shared Function ServerDateFormatToUS(ByVal dDate As Date) As String
        Dim sData As String

        sData = Format(Month(dDate), "00") & "/" & Format(dDate.Day, "00") & "/" & Format(dDate.Year, "0000")

        If dDate.TimeOfDay.Ticks <> 0 Then
            sData = sData & " " & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")
        End If
        Return sData
    End Function
    ''' <summary>
    ''' Produces the same text as ServerDateFormatToUS. It is used for corporate-action records,
    ''' renames and the quoted dates in binary fundamentals fields.
    ''' </summary>
    Private Function DateFormatToUS(ByVal dDate As Date) As String
        Dim sData As String

        sData = Format(Month(dDate), "00") & "/" & Format(dDate.Day, "00") & "/" & Format(Year(dDate), "0000")

        If dDate.TimeOfDay.CompareTo(TimeSpan.Zero) <> 0 Then
            sData = sData & " " & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")
        End If
        Return sData
    End Function
End Class
