Imports System
Imports System.Collections
Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.DataTable
Imports System.Data.DataColumn
Imports System.ComponentModel

Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports VelnoMex
Imports ZenveLor
Imports VTOmniVestAPI110
Imports VTNDSServices110

Partial Public Class CFileDatabase
  Inherits COmniDatabase

  ' --------------------------------------------------------------------------------
  ' Function: UpdateCorrections()
  ' 
  ' Purpose:   Update corrections
  ' --------------------------------------------------------------------------------
  Public Overloads Sub UpdateCorrections(ByVal sCountry As String, ByVal nType As enuSymbolType, _
ByVal bCacheCorr As Boolean, ByVal dDate As Date, ByVal bTimeStamps As Boolean, ByVal newCorrections As SortedList)
    Dim sFileName As String
    Dim oFile As FileStream
    Dim Buffer() As Byte
    Dim Store As MemoryStream
    Dim bDateFormat As Boolean
    Dim oCorrections As SortedList
    Dim ePriceType As enuPriceType

    sFileName = GetCorrectionsFileName(sCountry, nType, bCacheCorr, dDate)

    ' OpenOrCreate with FileShare.None holds the file exclusively for the whole read, merge and
    ' write. A missing file is created empty and takes the Length = 0 branch.
    oFile = OpenFile(sFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)

    ePriceType = modPrilaVikStorage.SymbolTypeToPriceType(nType)
    Try
      If oFile.Length > 0 Then
        ' An upper bound of Length - 1 gives exactly Length bytes. The Long length is narrowed
        ' to Integer, so the file must stay under 2 GB.
        ReDim Buffer(oFile.Length - 1)
        oFile.Read(Buffer, 0, Buffer.Length)
        Store = New MemoryStream(Buffer)
        Try
          If LoadCorrections(Store, sFileName, sCountry, nType, bDateFormat, oCorrections) Then
            ' When the loaded file carries time stamps but the new entries do not, any entry
            ' posted on or before 1/1/1900 counts as undated. It gets dDate's date with a zero
            ' time part. This changes the caller's objects in place.
            If bDateFormat And Not bTimeStamps Then
              ' Update the date to have the proper time.
              Dim sCorrections As CSymbolCorrection
              For Each sCorrections In newCorrections.Values
                Dim nCorr As Integer = 0
                For nCorr = 0 To sCorrections.nNumCorrections - 1
                  If (sCorrections.atCorrections(nCorr).dDatePosted <= #1/1/1900#) Then
                    sCorrections.atCorrections(nCorr).dDatePosted = dDate.Date
                  End If
                Next
              Next
            End If
            ' The save below uses the format flag read from the file, not the caller's flag. An
            ' update therefore keeps an existing file in the format it was loaded with. This
            ' only applies when LoadCorrections returns True.
            bTimeStamps = bDateFormat
          End If
        Finally
          ' Only the in-memory copy is closed here. oFile stays open and locked for the save.
          Store.Close()
          Store = Nothing
        End Try
      Else
        ' For an empty or new file, the caller's bTimeStamps decides the format written.
        oCorrections = New SortedList()
      End If

      ' Now we have loaded the corrections for this symbol/dates/type.
      ' We will add the corrections that have been passed in if they don't exist
      If UpdateCorrections(newCorrections, oCorrections, False, Now) Then
        ' There were additions or replacements...save the file.
        SaveCorrections(oFile, ePriceType, bTimeStamps, oCorrections)
      End If
    Finally
      ' SaveCorrections writes through oFile, so it must run before this close. The Finally
      ' releases the lock even when loading or saving throws.
      CloseFile(oFile, mbFileLocking)
      oFile = Nothing
    End Try
  End Sub
  ' --------------------------------------------------------------------------------
  ' Function: UpdateCorrections()
  ' 
  ' Purpose:   Update the corrections structure for this symbol.
  '   So my implementation will manage the global update...Update all symbols
  '   for a given date...which is the only access we will have for the system.
  '   I wiil update the file for each symbol...I may need to save the data in a 
  '   temp file once a country
  ' --------------------------------------------------------------------------------
  Public Overloads Sub UpdateCorrections(ByVal bCacheCorr As Boolean, ByVal dDate As Date, ByVal bTimeStamps As Boolean, _
  ByVal oCorrections As System.Collections.Generic.SortedList(Of String, CSymbolCorrection))
    Dim transactionCorr As New SortedList
    ' Starting at -1 makes the first correction count as a new group, for any real type other
    ' than -1. So a file is always opened before anything is added.
    Dim eCurSymbolType As enuSymbolType = enuSymbolType.enuSymbolTypeInvalid
    Dim eCurPriceType As enuPriceType
    Dim oCurFile As FileStream
    Dim sCurCorFile As String
    Dim sCorrData() As Byte
    Dim CorrStore As MemoryStream
    Dim bCurDateFormat As Boolean
    Dim oCurCorrections As SortedList
    Dim sCountry As String

    ' Remember that we need to add these corrections to all our corrections files.
    '   We need to do the traditional add/replace logic on this info to refresh the file.
    If (oCorrections IsNot Nothing) Then
      ' An empty list returns without touching any file. Nothing also touches no file, because
      ' the final flush sees an empty batch.
      If (oCorrections.Count = 0) Then
        Exit Sub
      End If
      Dim sCorr As CSymbolCorrection
      Try
      ' Corrections are grouped by walking the list in key order. Each time the country or type
      ' changes, the group so far is merged into its file and saved, and the next file is
      ' opened. If one country/type shows up in runs that are not next to each other, its file
      ' is opened, reloaded from disk, merged and saved once per run. Two corrections in one
      ' group with the same sSymbol make SortedList.Add throw.
      For Each sCorr In oCorrections.Values
        If (sCorr.tSymbol.nType <> eCurSymbolType) Or (sCorr.tSymbol.sCountry <> sCountry) Then
          ' This is a new country/type combo...update the current corrections structure.
          If (transactionCorr.Count > 0) Then
            ' The Finally closes the previous group's file even when the merge or save throws.
            ' The exception then leaves the loop, and later groups are not written. That group
            ' is saved with time stamps if the caller or the file asked for them.
            Try
              ' Update the file
              If (UpdateCorrections(transactionCorr, oCurCorrections, False, Now)) Then
                ' We have either corrections or replacement...Save the file.
                SaveCorrections(oCurFile, eCurPriceType, bTimeStamps Or bCurDateFormat, oCurCorrections)
              End If
              transactionCorr.Clear()
            Finally
              CloseFile(oCurFile, mbFileLocking)
              oCurFile = Nothing
            End Try
          End If

          ' And open the correct corrections file to keep adding data.
          eCurSymbolType = sCorr.tSymbol.nType
          eCurPriceType = SymbolTypeToPriceType(eCurSymbolType)
          sCountry = sCorr.tSymbol.sCountry
          sCurCorFile = GetCorrectionsFileName(sCountry, eCurSymbolType, bCacheCorr, dDate)
          ' This exclusive hold lasts across loop iterations until the group is flushed. Only
          ' one corrections file is held at a time.
          oCurFile = OpenFile(sCurCorFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)
          ' The list starts fresh for each group. An empty file leaves it empty. The result of
          ' LoadCorrections is not checked here.
          oCurCorrections = New SortedList()
          ' LoadCorrections sets this flag from the file it reads. It is reset for every
          ' group, so an empty file keeps the caller's format.
          bCurDateFormat = False
          If (oCurFile.Length > 0) Then
            ReDim sCorrData(oCurFile.Length - 1)
            oCurFile.Read(sCorrData, 0, sCorrData.Length)
            CorrStore = New MemoryStream(sCorrData)
            Try
              LoadCorrections(CorrStore, sCurCorFile, sCountry, eCurSymbolType, bCurDateFormat, oCurCorrections)
            Finally
              CorrStore.Close()
              CorrStore = Nothing
            End Try
          End If
        End If

        ' Now, modify the date of the corrections that have no date
        If (bCurDateFormat And Not bTimeStamps) Then
          ' Update the date to have the proper time.
          Dim nCorr As Integer = 0
          ' This is the same undated-entry rule as the single-file overload, applied to each
          ' correction as it joins the group. It uses the flag of the file currently open.
          For nCorr = 0 To sCorr.nNumCorrections - 1
            If (sCorr.atCorrections(nCorr).dDatePosted <= #1/1/1900#) Then
              sCorr.atCorrections(nCorr).dDatePosted = dDate.Date
            End If
          Next
        End If

        ' Now add this correction to the transaction list.
        transactionCorr.Add(sCorr.tSymbol.sSymbol, sCorr)
      Next
      Catch
        If (oCurFile IsNot Nothing) Then CloseFile(oCurFile, mbFileLocking)
        oCurFile = Nothing
        Throw
      End Try
    End If

    ' We need to process the last file.  When do we save the corrections file for this load.
    '     For now we will save it after on save per processing/type/country. So we save all changes
    '     every time we change symbol type and/or country.
    If (transactionCorr.Count > 0) Then
      ' This flushes the last group, which the loop never reaches because no change of country
      ' or type follows it.
      Try
        ' Update the file
        If (UpdateCorrections(transactionCorr, oCurCorrections, False, Now)) Then
          ' We have either corrections or replacement...Save the file.
          SaveCorrections(oCurFile, eCurPriceType, bTimeStamps Or bCurDateFormat, oCurCorrections)
        End If
      Finally
        CloseFile(oCurFile, mbFileLocking)
        oCurFile = Nothing
      End Try
    End If
  End Sub
  ' --------------------------------------------------------------------------------
  ' Function: CorrectionsTimeStamps
  ' 
  ' Purpose:  Return True if this file uses Time/day or just the date.
  ' --------------------------------------------------------------------------------
  Public Function CorrectionsTimeStamps(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date) As Boolean
    Dim sFileName As String
    Dim oFile As FileStream
    Dim oReader As BinaryReader
    Dim tHeader As TypeCorrectionsHeader

    ' A missing file returns False, the same as a date-only file.
    If Not CorrectionsExists(sCountry, nType, bCacheCorr, dDate) Then Return False

    sFileName = GetCorrectionsFileName(sCountry, nType, bCacheCorr, dDate)
    ' FileStream(path, FileMode) opens with read/write access and FileShare.Read, and without
    ' OpenFile's lock wait. It fails at once while an update here holds the file with
    ' FileShare.None.
    oFile = New FileStream(sFileName, FileMode.Open)
    oReader = New BinaryReader(oFile, System.Text.Encoding.ASCII)

    Try
      tHeader.FromBinary(oReader)
      ' Corrections headers are accepted up to version 3. Splits headers are accepted only up to
      ' version 2.
      If (tHeader.nVersion > 3) Then
        Throw New ApplicationException(sFileName + ": Invalid file version (" + CStr(tHeader.nVersion) + "). Possible corrupted file.")
      End If
      Return tHeader.bTimeStamps
    Finally
      oFile.Close()
      oFile = Nothing
      oReader.Close()
      oReader = Nothing
    End Try

  End Function

  ' --------------------------------------------------------------------------------
  ' Function: LoadSplit()
  ' 
  ' Purpose:   Load the split for a specific date/symbol
  ' --------------------------------------------------------------------------------
  Public Function LoadSplit(ByVal dDate As Date, ByVal bArchive As Boolean, ByVal tSymbol As TypeSymbol, _
   ByVal bDividend As Boolean, ByRef oSplit As CSymbolSplit) As Boolean

    Dim oSplitsList As SortedList
    Dim bDateFormat As Boolean

    ' Load the split data
    If Not LoadSplits(tSymbol.sCountry, tSymbol.nType, dDate, bArchive, bDividend, bDateFormat, oSplitsList) Then
      ' No file for this date
      Return False
    End If

    ' Get the specific symbol
    oSplit = oSplitsList.Item(tSymbol.sSymbol)
    ' The non-generic SortedList returns Nothing for a missing key, so no exception is raised
    ' here.
    If (oSplit Is Nothing) Then
      Return False ' This symbol not in the file(shouldn't happen)
    End If

    ' Return true to indicate a split/dividend is found for this symbol/date.
    Return True
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: SaveSplit()
  ' 
  ' Purpose: Save a specific split.. rewrite the whole split/dividend database.
  ' --------------------------------------------------------------------------------
  Public Sub SaveSplit(ByVal dDate As Date, ByVal bArchive As Boolean, ByVal oSplit As CSymbolSplit, ByVal bDividend As Boolean)
    Dim sFileName As String
    Dim oFile As FileStream
    Dim Buffer() As Byte
    Dim Store As MemoryStream
    Dim bDateFormat As Boolean
    Dim oSplitsList As SortedList

    ' Get the name of the splits file
    sFileName = Me.GetSplitsFileName(oSplit.tSymbol.sCountry, oSplit.tSymbol.nType, dDate, bArchive, bDividend)

    ' Open (or create) the file with a LOCK
    oFile = OpenFile(sFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)
    Try
      If oFile.Length > 0 Then
        ' File exists, get the number of splits.
        ReDim Buffer(oFile.Length - 1) 'File will be less than 2 Gig
        oFile.Read(Buffer, 0, Buffer.Length)
        Store = New MemoryStream(Buffer)  'File is stored in memory
        Try
          LoadSplits(Store, sFileName, oSplit.tSymbol.sCountry, oSplit.tSymbol.nType, bDateFormat, oSplitsList)
        Finally
          Store.Close()
          Store = Nothing
        End Try

        ' If the split is already there..it will be either replaced...or deleted, then re-added.
        If oSplitsList.Contains(oSplit.tSymbol.sSymbol) Then
          ' SortedList.Add throws on an existing key, so the old entry is removed before the new
          ' one is added.
          oSplitsList.Remove(oSplit.tSymbol.sSymbol) ' Remove it...then we will add it after.
        End If
      Else
        ' A file created by SaveSplit always carries time stamps. An existing file keeps the
        ' format it was loaded with.
        bDateFormat = True
        oSplitsList = New SortedList(1)
      End If

      ' add it to the list
      oSplitsList.Add(oSplit.tSymbol.sSymbol, oSplit)
      ' This writes through the locked handle before the Finally closes it.
      SaveSplits(oFile, bDateFormat, oSplitsList)

      ' Save the SplitsList
    Finally
      CloseFile(oFile, mbFileLocking)
      oFile = Nothing
    End Try
  End Sub


  ' --------------------------------------------------------------------------------
  ' Function: LoadSplits()
  ' 
  ' Purpose:   Start retrieval of a dividends
  ' --------------------------------------------------------------------------------
  Public Overloads Function LoadSplits(ByVal sCountry As String, ByVal nType As enuSymbolType, _
 ByVal dDate As Date, ByVal bArchive As Boolean, ByVal bDividends As Boolean, _
 ByRef bTimeStamps As Boolean, ByRef listSplits As SortedList) As Boolean

    Dim sFileName As String, Buffer() As Byte
    Dim oFile As FileStream, Store As MemoryStream

    ' A missing file yields an empty list rather than Nothing, so callers can enumerate it.
    ' bTimeStamps is left unchanged.
    If Not SplitsExists(sCountry, nType, dDate, bArchive, bDividends) Then
      ' No file for this date
      listSplits = New SortedList
      Return False
    End If

    ' Get the path to the splits file for this symbol/date
    sFileName = Me.GetSplitsFileName(sCountry, nType, dDate, bArchive, bDividends)

    ' Read the whole file in memory
    oFile = OpenFile(sFileName, FileMode.Open, FileAccess.Read, FileShare.Read, mbFileLocking, LOCK_TIMEOUT)
    Try
      ReDim Buffer(oFile.Length - 1) 'File will be less than 2 Gig
      oFile.Read(Buffer, 0, Buffer.Length)
    Finally
      ' The lock is released before parsing, so writers are not blocked while the copy in memory
      ' is decoded.
      CloseFile(oFile, mbFileLocking)
      oFile = Nothing
    End Try

    Store = New MemoryStream(Buffer)  'File is stored in memory
    Try
      Return LoadSplits(Store, sFileName, sCountry, nType, bTimeStamps, listSplits)
    Finally
      Store.Close()
      Store = Nothing
    End Try
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: SaveSplits()
  ' 
  ' Purpose:   Save the splits into a file
  ' --------------------------------------------------------------------------------
  Public Overloads Sub SaveSplits(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, _
   ByVal bArchive As Boolean, ByVal bDividends As Boolean, ByVal bTimeStamps As Boolean, _
   ByVal listSplits As SortedList)

    Dim sSplitsPath As String, oStream As MemoryStream
    Dim sFileName As String, oSplitsFile As FileStream
    Dim sTmpFile As String

    ' Be sure the Splits folder exists
    sSplitsPath = GetSplitsPath(sCountry, nType)
    If Not VelnoMex.modAppUtils.DirectoryExists(sSplitsPath) Then
      MkDir(sSplitsPath)
    End If

    ' Optimization
    ' Let's compute how much space we will need for our memory stream.
    ' This helps allocating the whole stream object at once...instead of having
    ' the default memory stream object "guess" the size.
    oStream = New MemoryStream(TypeSplitsHeader.Size + listSplits.Count * (TypeSplit.Size(bTimeStamps) + 8)) ' 8 extra bytes per split

    ' Save all data in the memory stream
    SaveSplits(oStream, bTimeStamps, listSplits)

    ' Now copy the memory stream to the file in a single I/O to help disk optimization.
    sFileName = Me.GetSplitsFileName(sCountry, nType, dDate, bArchive, bDividends)

    ' Write this data in a temporary file
    sTmpFile = sFileName + "TMP"
    ' FileMode.Create truncates any temp file left by an earlier run that did not finish.
    oSplitsFile = New FileStream(sTmpFile, FileMode.Create, FileAccess.Write)
    Try
      ' GetBuffer returns the whole internal buffer, including unused capacity, so only
      ' oStream.Length bytes are written.
      oSplitsFile.Write(oStream.GetBuffer, 0, CInt(oStream.Length))

      ' Lock the original file, delete it and renamed the temp file to the original (atomic operation)
      LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)

      ' Delete the original file.
      System.IO.File.Delete(sFileName)

      ' The temp handle must be closed before the rename, because Windows cannot rename an open
      ' file. Calling Close again in the Finally has no effect.
      oSplitsFile.Close()
      VelnoMex.modAppUtils.RenameFile(sTmpFile, sFileName, 3)

    Finally
      oSplitsFile.Close()

      ' When leaving this funciton make sure the temp file is removed.
      If System.IO.File.Exists(sTmpFile) Then System.IO.File.Delete(sTmpFile)

      UnlockFile(sFileName)

      oStream.Close()
    End Try

  End Sub

  ' --------------------------------------------------------------------------------
  ' Function: UpdateSplits()
  ' 
  ' Purpose:   Update the Splits structure for this symbol.
  '   So my implementation will manage the global update...Update all symbols
  '   for a given date...which is the only access we will have for the system.
  '   I wiil update the file for each symbol...I may need to save the data in a 
  '   temp file once a country
  ' --------------------------------------------------------------------------------
  Public Overloads Sub UpdateSplits(ByVal sCountry As String, ByVal nType As enuSymbolType, _
   ByVal dDate As Date, ByVal bArchive As Boolean, ByVal bDividends As Boolean, _
   ByVal bTimeStamps As Boolean, ByVal newSplits As SortedList)

    Dim sFileName As String, Buffer() As Byte, oStream As MemoryStream
    Dim oSplitsFile As FileStream, bDateFormat As Boolean, oSplits As SortedList

    ' Get the name of the splits file
    sFileName = Me.GetSplitsFileName(sCountry, nType, dDate, bArchive, bDividends)

    ' Open (or create) the file with a LOCK
    oSplitsFile = OpenFile(sFileName, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None, mbFileLocking, LOCK_TIMEOUT)
    Try
      If oSplitsFile.Length > 0 Then
        ' File exists, get the number of splits.
        ReDim Buffer(oSplitsFile.Length - 1) 'File will be less than 2 Gig
        oSplitsFile.Read(Buffer, 0, Buffer.Length)
        oStream = New MemoryStream(Buffer)  'File is stored in memory
        Try
          If LoadSplits(oStream, sFileName, sCountry, nType, bDateFormat, oSplits) Then
            ' The undated-entry rule is the same as for corrections: splits posted on or before
            ' 1/1/1900 take dDate's date.
            If bDateFormat And Not bTimeStamps Then
              ' Update the date to have the proper time.
              Dim sSplit As CSymbolSplit
              For Each sSplit In newSplits.Values
                Dim nSplit As Integer = 0
                For nSplit = 0 To sSplit.nNumSplits - 1
                  If (sSplit.atSplits(nSplit).dDatePosted <= #1/1/1900#) Then
                    sSplit.atSplits(nSplit).dDatePosted = dDate.Date
                  End If
                Next
              Next
            End If
            ' An existing file keeps its loaded format when it is saved again.
            bTimeStamps = bDateFormat
          End If
        Finally
          oStream.Close()
          oStream = Nothing
        End Try
      Else
        oSplits = New SortedList()
      End If

      ' Now we have loaded the splits for this symbol/dates/type.
      ' We will add the splits that have been passed in if they don't exist
      If UpdateSplits(newSplits, oSplits, False, Now) Then
        ' There were additions or replacements...save the file.
        SaveSplits(oSplitsFile, bTimeStamps, oSplits)
      End If
    Finally
      ' SaveSplits writes through this handle, so the close must come after it.
      CloseFile(oSplitsFile, mbFileLocking)
      oSplitsFile = Nothing
    End Try
  End Sub
  ' --------------------------------------------------------------------------------
  ' Function: Splits TimeStamps
  ' 
  ' Purpose:  Return True if this file uses Time/day or just the date.
  ' --------------------------------------------------------------------------------
  Public Function SplitsTimeStamps(ByVal sCountry As String, ByVal nType As enuSymbolType, _
   ByVal dDate As Date, ByVal bArchive As Boolean, ByVal bDividends As Boolean) As Boolean

    Dim sFileName As String
    Dim oFile As FileStream
    Dim oReader As BinaryReader
    Dim tHeader As TypeSplitsHeader

    If Not SplitsExists(sCountry, nType, dDate, bArchive, bDividends) Then Return False

    sFileName = Me.GetSplitsFileName(sCountry, nType, dDate, bArchive, bDividends)
    oFile = New FileStream(sFileName, FileMode.Open)
    oReader = New BinaryReader(oFile, System.Text.Encoding.ASCII)

    Try
      tHeader.FromBinary(oReader)
      If (tHeader.nVersion > 2) Then
        Throw New ApplicationException(sFileName + ": Invalid file version (" + CStr(tHeader.nVersion) + "). Possible corrupted file.")
      End If
      Return tHeader.bTimeStamps
    Finally
      oFile.Close()
      oFile = Nothing
      oReader.Close()
      oReader = Nothing
    End Try
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: LoadCorporateActions
  ' 
  ' Purpose:  
  ' --------------------------------------------------------------------------------
  Public Function LoadCorporateActions(ByVal sCountry As String, ByVal nType As enuSymbolType, _
  ByVal dDate As Date, ByRef sCAData As String) As Boolean
    Dim sFileName As String
    Dim oReader As StreamReader

    ' Load the corporate actions from the file
    sFileName = Me.GetCorporateActionsFileName(sCountry, nType, dDate)
    ' A missing file returns False and sets sCAData to a single quote, not to an empty string.
    ' Callers must test the return value.
    If Not File.Exists(sFileName) Then
      sCAData = "'"
      Return False
    End If

    oReader = New StreamReader(sFileName)
    Try
      sCAData = oReader.ReadToEnd()
    Finally
      oReader.Close()
    End Try

    ' True only when there is content. An existing empty file returns False.
    Return Not ((sCAData Is Nothing) OrElse (sCAData.Length <= 0))
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: SaveCorporateActions
  ' 
  ' Purpose:  
  ' --------------------------------------------------------------------------------
  Public Sub SaveCorporateActions(ByVal sCountry As String, ByVal nType As enuSymbolType, _
  ByVal dDate As Date, ByVal sCAData As String)
    Dim sFileName As String
    Dim oWriter As StreamWriter

    sFileName = Me.GetCorporateActionsFileName(sCountry, nType, dDate)

    If (File.Exists(sFileName)) Then
      File.Delete(sFileName)
    End If

    oWriter = New StreamWriter(sFileName)
    Try
      ' By default StreamWriter writes UTF-8, which the StreamReader in LoadCorporateActions
      ' reads back.
      oWriter.Write(sCAData)
    Finally
      oWriter.Close()
    End Try
  End Sub
  ' --------------------------------------------------------------------------------
  ' Function: SaveCorporateActionsV2
  ' 
  ' Purpose:  saves the corporate actions to a V2 file
  ' --------------------------------------------------------------------------------
  Public Sub SaveCorporateActionsV2(ByVal sCountry As String, ByVal nType As enuSymbolType, _
  ByVal dDate As Date, ByVal sCAData As String)
    Dim sFileName As String
    Dim oWriter As StreamWriter

    sFileName = Me.GetCorporateActionsFileNameV2(sCountry, nType, dDate)

    If (System.IO.File.Exists(sFileName)) Then
      System.IO.File.Delete(sFileName)
    End If

    oWriter = New StreamWriter(sFileName)
    Try
      oWriter.Write(sCAData)
    Finally
      oWriter.Close()
    End Try
  End Sub
  ' --------------------------------------------------------------------------------
  ' Function: UpdateCorporateActions
  ' 
  ' Purpose: Processed the commands in the FILE IO COMMANDS file
  '
  ' When an error occurs, first make sure all files that were opened in this process
  ' are closed properly before returning false.
  '
  ' Return True: everything is ok
  ' Return False: An Error occured, Do NOT Delete the FILE IO COMMANDS file.
  ' --------------------------------------------------------------------------------
  Public Function UpdateCorporateActions(ByVal sCountry As String, ByVal nType As enuSymbolType, _
   ByVal dDate As Date, ByVal dUpdateDate As Date, _
   ByVal bRemoveProcessedCommand As Boolean) As Boolean

    Dim sFileName As String
    ' Extract the symbol base information in the symbol file
    sFileName = Me.GetCorporateActionsFileName(sCountry, nType, dDate)
    ' No rename records are collected for corporate actions.
    Return UpdateSymbolInformation(sCountry, nType, sFileName, dUpdateDate, bRemoveProcessedCommand, Nothing, Nothing)
  End Function

  Public Function UpdateDatabaseDefinition(ByVal sCountry As String, _
  ByVal nType As enuSymbolType, ByVal sInfoFile As String) As Boolean

    ' Extract the symbol base information in the symbol file
    If Not File.Exists(sInfoFile) Then Return False

    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)

    If (oDatabase IsNot Nothing) Then oDatabase.UpdateDatabaseDefinition(sInfoFile)

    ' True only means the input file existed. No update happens when no symbols database is
    ' found.
    Return True
  End Function

  Public Function ProcessSQLCommands(ByVal sCountry As String, _
  ByVal nType As enuSymbolType, ByVal sSQLFile As String) As Boolean

    ' Extract the symbol base information in the symbol file
    If Not File.Exists(sSQLFile) Then Return False

    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)

    If (oDatabase IsNot Nothing) Then oDatabase.ProcessSQLCommands(sSQLFile)

    Return True
  End Function
  ' --------------------------------------------------------------------------------
  ' Function: UpdateFundamentals(sRootPath,sCountry,nType,dDate)
  ' 
  ' Purpose:  Updates the Fundamentals
  ' --------------------------------------------------------------------------------
  Public Function UpdateFundamentals(ByVal sCountry As String, ByVal nType As enuSymbolType, _
    ByVal dDate As Date) As Boolean

    Dim sFileName As String
    ' Extract the symbol base information in the symbol file
    sFileName = Me.GetFundamentalsFileName(sCountry, nType, dDate)
    Return UpdateFundamentalInformation(sCountry, nType, sFileName)
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: UpdateFundamentalInformation
  ' 
  ' Purpose:  update the symbol database for this symbol type
  ' --------------------------------------------------------------------------------
  Public Function UpdateFundamentalInformation(ByVal sCountry As String, ByVal nType As enuSymbolType, _
   ByVal sInfoFile As String) As Boolean
    ' Extract the symbol base information in the symbol file

    Dim fieldsUpdated As New StringCollection
    If Not File.Exists(sInfoFile) Then Return False

    ' Update the database objects
    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If (oDatabase IsNot Nothing) Then
      Dim lStartTime As Long
      ' The start time in ticks feeds TraceTiming, which logs how long the update took.
      lStartTime = Now.Ticks
      oDatabase.UpdateTableDataDAO(sInfoFile, "Symbols", False, fieldsUpdated)
      modAppUtils.TraceTiming(lStartTime, "UpdateTableData for Fundamentals took ")
    End If

    Return True
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: UpdateFundtamentalHistory
  ' 
  ' Purpose:  update the history of changes for the fundamentals
  ' --------------------------------------------------------------------------------
  Public Function UpdateFundamentalHistory(ByVal sCountry As String, ByVal nType As enuSymbolType, _
    ByVal sHistoryFile As String) As Boolean
    ' Extract the symbol base information in the symbol file

    Dim fieldsUpdated As New StringCollection
    If Not File.Exists(sHistoryFile) Then Return False

    ' Update the database objects
    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If (oDatabase IsNot Nothing) Then
      Dim lStartTime As Long
      lStartTime = Now.Ticks
      oDatabase.UpdateTableDataGenericDAO(sHistoryFile, fieldsUpdated)
      modAppUtils.TraceTiming(lStartTime, "UpdateTableDataDAO for Fundamentals History took ")
    End If

    Return True
  End Function

  Public Function UpdateSubscriptionsData(ByVal sCountry As String, ByVal nType As enuSymbolType, _
    ByVal sInfoFile As String, ByRef colFieldsUpdated As StringCollection) As Boolean
    ' Extract the symbol base information in the symbol file

    If Not File.Exists(sInfoFile) Then Return False

    ' Update the database objects
    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If (oDatabase IsNot Nothing) Then
      Dim lStartTime As Long
      lStartTime = Now.Ticks
      oDatabase.UpdateTableDataDAO(sInfoFile, "Symbols", True, colFieldsUpdated)
      modAppUtils.TraceTiming(lStartTime, "Update pattern scans data took ")
    End If

    Return True
  End Function

  Public Function UpdateGenericData(ByVal sCountry As String, ByVal nType As enuSymbolType, _
    ByVal sUpdateFile As String, ByRef colFieldsUpdated As StringCollection) As Boolean
    ' Extract the symbol base information in the symbol file

    If Not File.Exists(sUpdateFile) Then Return False

    ' Update the database objects
    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    If (oDatabase IsNot Nothing) Then
      Dim lStartTime As Long
      lStartTime = Now.Ticks
      oDatabase.UpdateTableDataGeneric(sUpdateFile, colFieldsUpdated)
      modAppUtils.TraceTiming(lStartTime, String.Format("{0}: Update generic data took ", sUpdateFile))
    End If

    Return True
  End Function
  ' --------------------------------------------------------------------------------
  ' Function: UpdateSymbolInformation
  ' 
  ' Purpose: update the symbol database for this symbol type
  '   It may be passed in the FILE IO COMMDANS file.
  '
  ' When an error occurs, first make sure all files that were opened in this process
  ' are closed properly before returning false.
  '
  ' Return True: everything is ok
  ' Return False: An Error occured, Do NOT Delete the FILE IO COMMANDS file.
  ' --------------------------------------------------------------------------------
  Public Function UpdateSymbolInformation(ByVal sCountry As String, ByVal nType As enuSymbolType, _
 ByVal sInfoFile As String, ByVal dUpdateDate As Date, _
 ByVal bRemoveProcessedCommand As Boolean, _
 ByRef atRenameRecs() As TypeRenameRec, ByRef nNumRenameRecs As Integer) As Boolean

    ' Extract the symbol base information in the symbol file
    If Not File.Exists(sInfoFile) Then Return False

    ' Update the database objects
    Dim oDatabase As CClientDatabase = GetSymbolsDatabase(sCountry, nType)
    ' The rename records are passed through ByRef, so whatever UpdateSymbolInfo sets reaches the
    ' caller.
    If (oDatabase IsNot Nothing) Then oDatabase.UpdateSymbolInfo(sInfoFile, dUpdateDate, bRemoveProcessedCommand, atRenameRecs, nNumRenameRecs)

    Return True
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: LoadFundamentals(sRootPath,sCountry,nType,dDate,bTimeStamps,listCorrections)
  ' 
  ' Purpose:  Loads the fundamentals based on the type,date and country specified.
  ' --------------------------------------------------------------------------------
  Public Function LoadFundamentals(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, _
  ByRef bTimeStamps As Boolean, ByRef listCorrections As SortedList) As Boolean
    Dim sFunData As String

    Return LoadFundamentals(sCountry, nType, dDate, sFunData)

  End Function

  Public Function LoadFundamentals(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, _
    ByRef sFunData As String) As Boolean
    Dim sFileName As String

    ' Load the fundamentals file
    sFileName = Me.GetFundamentalsFileName(sCountry, nType, dDate)
    Return LoadDataFile(sFileName, sFunData)
  End Function

  Public Function LoadFundamentalsHistory(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, _
    ByRef sFunHistData As String) As Boolean
    Dim sFileName As String

    ' Load the fundamentals history file
    sFileName = Me.GetFundamentalsHistoryFileName(sCountry, nType, dDate)
    Return LoadDataFile(sFileName, sFunHistData)
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: LoadDataFile()
  ' 
  ' Purpose:   Load data file
  ' --------------------------------------------------------------------------------
  Public Function LoadDataFile(ByVal sFileName As String, ByRef sData As String) As Boolean
    Dim oReader As StreamReader

    ' A missing file gives an empty string and False, and is logged rather than thrown.
    If Not File.Exists(sFileName) Then
      sData = ""
      LogMsg("LoadDataFile", " {0}: No Data File for this date.", sFileName)
      Return False
    End If

    oReader = New StreamReader(sFileName)
    Try
      sData = oReader.ReadToEnd()
    Finally
      oReader.Close()
    End Try

    Return Not ((sData Is Nothing) OrElse (sData.Length <= 0))
  End Function

  ' --------------------------------------------------------------------------------
  ' Function: SaveFundamentalsFile(sCountry,nType,dDate,sFundamentalFile)
  ' 
  ' Purpose:  Saves a copy of the fundamentals file.
  ' --------------------------------------------------------------------------------
  Public Sub SaveFundamentalsFile(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, _
   ByVal sFundamentalFile As String)

    Dim sFileName As String

    ' If this path ever differs from GetFundamentalsFileName, LoadFundamentals will not read the
    ' copied file.
    sFileName = GetFundamentalsPath(Me.msRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNDAMENTAL_EXT

    ' File.Copy without overwrite throws when the target exists, so the old copy is removed
    ' first.
    If (File.Exists(sFileName)) Then
      File.Delete(sFileName)
    End If

    ' A missing source leaves no file for that date, even though the previous copy has already
    ' been deleted.
    If (File.Exists(sFundamentalFile)) Then
      File.Copy(sFundamentalFile, sFileName)
    End If

  End Sub
  ' --------------------------------------------------------------------------------
  ' Function: SaveFundamentals(sCountry,nType,dDate,sFunData)
  ' 
  ' Purpose:  Saves the fundamentals.
  ' --------------------------------------------------------------------------------
  Public Sub SaveFundamentals(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, _
   ByVal sFunData As String)
    Dim sFileName As String
    Dim oWriter As StreamWriter

    ' Save the fundamentals from memory
    sFileName = Me.GetFundamentalsFileName(sCountry, nType, dDate)
    If (File.Exists(sFileName)) Then
      File.Delete(sFileName)
    End If
    oWriter = New StreamWriter(sFileName)
    Try
      oWriter.Write(sFunData)
    Finally
      oWriter.Close()
    End Try

  End Sub

  Public Function AreDifferentDBValues(ByVal oNewField As Object, ByVal oOldField As Object) As Boolean
    Dim sNew As String, sOld As String

    ' ToString runs before the null test, so Nothing (as opposed to DBNull) throws here. DBNull
    ' gives "".
    sNew = oNewField.ToString
    sOld = oOldField.ToString
    ' If exactly one value is DBNull, they differ. If both are DBNull, they count as equal.
    If (IsDBNull(oNewField) Or IsDBNull(oOldField)) Then
      ' One OF THE FIELDS IS NULL
      Return (IsDBNull(oNewField) Xor IsDBNull(oOldField))    ' XOR
    End If
    ' Values are compared by their culture-sensitive string form. For example, Decimal 1.0
    ' ("1.0") and Integer 1 ("1") count as different.
    Return Not (sNew.CompareTo(sOld) = 0)
  End Function
  ' --------------------------------------------------------------------------------
  ' Sub: ConvertNullToDefaultValue
  '   Convert a null field to the default value based on the type of the existing
  '   field.
  ' --------------------------------------------------------------------------------
  Public Sub ConvertNullToDefaultValue(ByRef oNewField As Object, ByVal oOldField As Object)

    ' Non-null values are returned unchanged.
    If (Not IsDBNull(oNewField)) Then Exit Sub

    Select Case True

      Case (oOldField.GetType.Equals(GetType(Date)))
        ' Day and month are both 1, so this parse gives the same date in any culture's day/month
        ' order. 1/1/1900 is also the cut-off the corrections and splits code treats as undated.
        oNewField = ServerDateFormatToUS(Convert.ToDateTime("1/1/1900"))

      ' When the old value is itself DBNull, the new null value becomes the "*" string.
      Case oOldField.GetType.Equals(GetType(String)), oOldField.GetType.Equals(GetType(DBNull))
        oNewField = "*"

      Case oOldField.GetType.Equals(GetType(Boolean)), _
       oOldField.GetType.Equals(GetType(Long)), _
       oOldField.GetType.Equals(GetType(Integer)), _
       oOldField.GetType.Equals(GetType(Short)), _
       oOldField.GetType.Equals(GetType(Single)), _
       oOldField.GetType.Equals(GetType(Decimal))

        ' The default is boxed as Integer 0 whatever the old field's numeric type. Double is not
        ' listed, so it reaches Case Else and throws.
        oNewField = 0

      Case Else
        Throw New ApplicationException(TL("ConvertNullToValue: Data type not handled [%1]", oOldField.GetType.ToString))

    End Select

  End Sub
  ' --------------------------------------------------------------------------------
  ' Sub: ConvertNullToDefaultValue
  '   Convert a null field to the default value based on the type of the existing
  '   field.
  ' --------------------------------------------------------------------------------
  Public Sub ConvertNullToDefaultValue(ByRef oNewField As Object, ByVal oColumn As DataColumn)

    If (Not IsDBNull(oNewField)) Then Exit Sub

    Select Case True

      ' Here the type comes from the column's declared DataType, so there is no DBNull case as
      ' in the overload above.
      Case (oColumn.DataType.Equals(GetType(Date)))
        oNewField = ServerDateFormatToUS(Convert.ToDateTime("1/1/1900"))

      Case (oColumn.DataType.Equals(GetType(String)))
        oNewField = "*"

      Case oColumn.DataType.Equals(GetType(Boolean)), _
       oColumn.DataType.Equals(GetType(Long)), _
       oColumn.DataType.Equals(GetType(Integer)), _
       oColumn.DataType.Equals(GetType(Short)), _
       oColumn.DataType.Equals(GetType(Single)), _
       oColumn.DataType.Equals(GetType(Decimal))

        oNewField = 0

      Case Else
        Throw New ApplicationException(TL("ConvertNullToValue: Data type not handled [%1]", CStr(oNewField)))

    End Select

  End Sub

  Public Sub CheckEmptyStringField(ByVal oColumn As DataColumn, ByRef oDBField As Object)
    ' Read-only columns and non-string columns are left as they are.
    If Not oColumn.ReadOnly Then
      If Not oColumn.DataType Is GetType(String) Then Exit Sub

      ' OrElse stops before CStr reaches Nothing or DBNull. Nothing, DBNull and "" all become
      ' "*", the same marker used for null strings above.
      If (oDBField Is Nothing) OrElse (IsDBNull(oDBField)) OrElse (CStr(oDBField).Length = 0) Then
        oDBField = "*"
      End If
    End If
  End Sub

  Public Sub SaveFundamentalsHeader(ByVal bGenericFile As Boolean, _
  ByVal sTableInfo As String, ByVal oWriter As StreamWriter, _
  ByVal asColumnNames() As String, ByVal asColumnTypes() As String, ByVal asColumnLen() As Integer, _
  ByVal drRow As DataRow, ByVal dccColumns As DataColumnCollection)

    Dim oColumn As DataColumn, nIndex As Integer
    Dim sHeader As String = ""
    Dim sTableDataValues As String = ""

    ' Generic files are marked 2010.1 and carry the table-info line next. All others are marked
    ' 2005.1.
    oWriter.WriteLine("Version=" & CStr(IIf(bGenericFile, "2010.1", "2005.1")))

    If bGenericFile Then oWriter.WriteLine(sTableInfo)

    ' The first field is always a one-character Operation string, ahead of the data columns.
    sHeader &= "Operation:S:1|"

    ' nIndex starts at 0 and moves with each column. The name, type and length arrays must
    ' follow dccColumns order and be at least as long.
    For Each oColumn In dccColumns

      sHeader &= asColumnNames(nIndex).ToString

      Select Case True

        ' The tag comes from the row's value, not from the column's DataType. A null value falls
        ' through to the SQL type names.
        Case (drRow.Item(oColumn).GetType.Equals(GetType(Boolean)))
          sHeader = sHeader & ":B:"

        Case (drRow.Item(oColumn).GetType.Equals(GetType(Date)))
          sHeader = sHeader & ":D:"

        Case (drRow.Item(oColumn).GetType.Equals(GetType(String)))
          ' Only strings carry a length. A 20-character column named Sym gives "Sym:S:20|",
          ' while other types end with an empty length, as in "Px:N:|".
          sHeader = sHeader & ":S:" & asColumnLen(nIndex).ToString

        Case (drRow.Item(oColumn).GetType.Equals(GetType(Long)))
          sHeader = sHeader & ":L:"

        Case (drRow.Item(oColumn).GetType.Equals(GetType(Integer)))
          sHeader = sHeader & ":I:"

        ' Short is written with the same :I: tag as Integer.
        Case (drRow.Item(oColumn).GetType.Equals(GetType(Short)))
          sHeader = sHeader & ":I:"

        Case (drRow.Item(oColumn).GetType.Equals(GetType(Double)))
          sHeader = sHeader & ":N:"
        Case (drRow.Item(oColumn).GetType.Equals(GetType(Single)))
          sHeader = sHeader & ":F:"

        Case (drRow.Item(oColumn).GetType.Equals(GetType(Decimal)))
          sHeader = sHeader & ":N:"

        ' Only bigint, int and real are recognised for null values. Any other type is logged and
        ' tagged :X:.
        Case (drRow.Item(oColumn).GetType.Equals(GetType(DBNull)))
          ' Check with the original metadata
          If (asColumnTypes(nIndex).CompareTo("bigint") = 0) Then
            sHeader &= ":L:"
          ElseIf (asColumnTypes(nIndex).CompareTo("int") = 0) Then
            sHeader &= ":I:"
          ElseIf (asColumnTypes(nIndex).CompareTo("real") = 0) Then
            sHeader &= ":F:"
          Else
            LogMsg("SaveFundamentalsHeader", TL("[%1] Not valid type", asColumnTypes(nIndex)))
            sHeader &= ":X:"
          End If

        Case Else
          LogMsg("SaveFundamentalsHeader", TL("[%1] Not valid type", asColumnTypes(nIndex)))
          sHeader &= ":X:"

      End Select

      sHeader &= "|"

      nIndex = nIndex + 1

    Next

    ' This drops the trailing "|". With no columns the header is just "Operation:S:1".
    sHeader = sHeader.Substring(0, sHeader.Length - 1) ' Remove the last (unused) char

    oWriter.WriteLine(sHeader)

  End Sub
End Class
