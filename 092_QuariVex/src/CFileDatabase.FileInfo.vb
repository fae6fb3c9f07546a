Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Text
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip
Imports ZenveLor
Imports VTNDSServices110
Imports VelnoMex.modAppUtils
Imports ZenveLor.ComparisonOperator

''' <summary>
''' WARNING:
''' 
''' A CORPORATE ACTION CREATES A MULTIFILE QUOTES CACHE. TO GRAB QUOTE DATA
''' IS NECESARY TO CALL GETQUOTES AND CORRECTIONS TO GET EACH.
''' 
''' WARNING #2:
''' 
''' IN THIS CLASS WE HAVE FUNCTIONS TO SAVE QUOTES. BE IT REMEBERED THAT IT
''' IS BETTER TO SAVE QUOTES VIA THE CLOUD SAVE BECAUSE IT IS FASTER, WORKS
''' IN MT, HAS A WAY TO SORT OUT CORRECTIONS AND HAS FUNCTIONS TO BUILD CHARTS.
''' </summary>
Partial Public Class CFileDatabase
    Inherits COmniDatabase


    'NEW FILES
    'Obsolete?

    'VERY OLD STUFF THAT ONLY EXISTS IF UPDATING FROM VERY OLD VERSIONS

    'Fundamentals is an extension file for storing TypeFundamentals records that have not
    'changed from prev day. It is neccesary for several propreitary statistics calculations

    ''' <summary>
    ''' Obtains a list of symbols satisfying given criteria.
    ''' </summary>
    ''' <param name="sCountry">Country where symbols reside.</param>
    ''' <param name="sList">History list that the symbol belongs to.</param>
    ''' <param name="atSymbols">Array of symbol info records.</param>
    ''' <param name="nNumSymbols">Attains the number of symbols that were retrieved.</param>
    ''' <param name="sStartWithLetter">If not empty, obtain only those symbols whose name starts with this string.</param>
    ''' <param name="sStartSymbol">If not empty, obtain only symbols that follow this symbol alphabetically.</param>
    Public Sub GetSymbolListFromFiles(ByVal sCountry As String, ByVal sList As String, _
        ByRef atSymbols As TypeHistoryInfo(), ByRef nNumSymbols As Integer, _
        ByVal oThread As CThread, ByVal sStartWithLetter As String, ByVal sStartSymbol As String, _
        ByVal dCutOffDate As Date, ByRef oList As List(Of String))

        Dim asDirectories() As System.IO.DirectoryInfo
        Dim dirInfo As System.IO.DirectoryInfo
        Dim dirRoot As System.IO.DirectoryInfo
        Dim sDir As String
        Dim afFiles() As System.IO.FileInfo
        Dim bDone As Boolean
        Dim bSkipDate As Boolean
        Dim i As Integer, nStartPos As Integer
        Dim nType As enuSymbolType
        Dim tOld As TypeHistoryInfo
        ' The count restarts at zero on every call. An array passed in is regrown and
        ' overwritten from index 0.
        nNumSymbols = 0

        ' msRootPath is concatenated directly, so it must end with a path separator.
        sDir = msRootPath & sCountry & "\History\" & sList
        dirRoot = New DirectoryInfo(sDir)
        If Not dirRoot.Exists Then Exit Sub

        ' The symbol type comes from the list name once and is applied to every file in the
        ' list. The header reader may still override it by symbol prefix.
        nType = SymbolListToTypeEx(sList)

        asDirectories = dirRoot.GetDirectories()
        If sStartWithLetter.Length = 0 Then
            If sStartSymbol.Length > 0 Then sStartWithLetter = Left(sStartSymbol, 1)
        End If

        For Each dirInfo In asDirectories
            If sStartWithLetter.Length > 0 Then
                ' Only subdirectories whose names compare equal to or after sStartWithLetter,
                ' ignoring case, are scanned.
                If StrComp(dirInfo.Name, sStartWithLetter, CompareMethod.Text) >= 0 Then
                    afFiles = dirInfo.GetFiles("*" & HISTORY_EXT)

                    'If we have a starting symbol look for in the dir
                    If sStartSymbol.Length > 0 AndAlso Not bDone Then
                        ' The listing restarts just after the matching symbol, so the start
                        ' symbol itself is excluded. Once it has been found, later directories
                        ' start at their first file.
                        For i = 0 To afFiles.Length - 1
                            If StrComp(Path.GetFileNameWithoutExtension(afFiles(i).FullName), sStartSymbol, CompareMethod.Text) = 0 Then
                                nStartPos = i + 1
                                bDone = True
                                Exit For
                            End If
                        Next
                    Else
                        nStartPos = 0
                    End If

                    'Allocate memory for buffer
                    ReDim Preserve atSymbols(nNumSymbols + afFiles.Length - 1 - nStartPos)


                    For i = nStartPos To afFiles.Length - 1
                        ' bSkipDate True means the file is read. It turns False only for files
                        ' last written more than five days before the cutoff.
                        bSkipDate = True

                        ' A cutoff of 1/1/1900 turns the date filter off. For example, with
                        ' the cutoff on day 10, a file written on day 4 gives day 9, which is
                        ' earlier, so it is not read. A file written on day 6 gives day 11 and
                        ' is read.
                        If dCutOffDate <> #1/1/1900# Then
                            'Make sure the update date is up to cutoff date
                            If (afFiles(i).LastWriteTime.AddDays(5) < dCutOffDate) Then
                                bSkipDate = False

                                If Not oList Is Nothing Then
                                    If GetSymbolInfoFromFileInternal(afFiles(i).FullName, nType, tOld) Then oList.Add(tOld.tSymbol.sSymbol)
                                End If
                            End If
                        End If

                        If bSkipDate Then
                            ' Records are written at nNumSymbols, which only advances on a
                            ' successful read. A failed read leaves its slot to be overwritten
                            ' by the next file.
                            If GetSymbolInfoFromFileInternal(afFiles(i).FullName, nType, atSymbols(nNumSymbols)) Then
                                nNumSymbols += 1
                            End If
                        End If

                        If oThread IsNot Nothing Then
                            ' Every 100th file (i = 0, 100, 200, ...) yields the thread for 1
                            ' ms so other work can run during long scans.
                            If i Mod 100 = 0 Then oThread.Sleep(1)
                        End If
                    Next
                End If
            Else
                afFiles = dirInfo.GetFiles("*" & HISTORY_EXT)
                ReDim Preserve atSymbols(nNumSymbols + afFiles.Length - 1)

                For i = 0 To afFiles.Length - 1

                    bSkipDate = True
                    If dCutOffDate <> #1/1/1900# Then
                        'Make sure the update date is up to cutoff date
                        If (afFiles(i).LastWriteTime.AddDays(5) < dCutOffDate) Then
                            bSkipDate = False

                            If Not oList Is Nothing Then
                                If GetSymbolInfoFromFileInternal(afFiles(i).FullName, nType, tOld) Then oList.Add(tOld.tSymbol.sSymbol)
                            End If
                        End If
                    End If

                    If bSkipDate Then
                        If GetSymbolInfoFromFileInternal(afFiles(i).FullName, nType, atSymbols(nNumSymbols)) Then
                            nNumSymbols += 1
                        End If
                    End If

                    If oThread IsNot Nothing Then
                        If i Mod 100 = 0 Then oThread.Sleep(1)
                    End If
                Next
            End If
        Next
        ' The array is trimmed to the records actually read. When none were read it keeps its
        ' allocated size, so callers must use nNumSymbols.
        If nNumSymbols > 0 AndAlso atSymbols.Length <> nNumSymbols Then ReDim Preserve atSymbols(nNumSymbols - 1)

    End Sub


    ''' <summary>
    ''' The path is built from the symbol's own country and type, so no other folders are
    ''' searched.
    ''' </summary>
    Public Function GetSymbolInfoFromFile(ByVal tSymbol As TypeSymbol, ByRef tInfo As TypeHistoryInfo) As Boolean

        Dim sFile As String
        Dim sBaseDir As String = msRootPath & tSymbol.sCountry & "\History\"

        sFile = sBaseDir & SymbolTypeToPath(tSymbol.nType) & "\" & _
            SymbolToPath(tSymbol.sSymbol) & "\" & SymbolToFile(tSymbol.sSymbol) & HISTORY_EXT

        Return GetSymbolInfoFromFileInternal(sFile, tSymbol.nType, tInfo)

    End Function

    Public Function GetSymbolInfoFromFile(ByVal sSymbol As String, ByRef tInfo As TypeHistoryInfo) As Boolean

        Dim nType As Int32
        Dim sFile As String
        ' This overload searches only the US history tree.
        Dim sBaseDir As String = msRootPath & "US\History\"

        ' Each symbol type is tried in manAllTypes order. The first file that exists and reads
        ' correctly wins.
        For nType = 0 To manAllTypes.Length - 1
            sFile = sBaseDir & SymbolTypeToPath(manAllTypes(nType)) & "\" & _
                SymbolToPath(sSymbol) & "\" & SymbolToFile(sSymbol) & HISTORY_EXT

            If GetSymbolInfoFromFileInternal(sFile, manAllTypes(nType), tInfo) Then Return True
        Next

        Return False

    End Function


    ''' <summary>
    ''' Obtains the latest date for which a quotes file exists.
    ''' </summary>
    ''' <param name="bCorrections">If true returns the latest correction date.</param>
    ''' <returns>Date</returns>
    Public Function GetLastQuotesDate(ByVal bCorrections As Boolean) As Date

        Dim dCurDate As Date, nType As Int32
        ' Date.MinValue is returned when no type has any quote or correction file.
        Dim dResult As Date = Date.MinValue

        For nType = 0 To manAllTypes.Length - 1
            ' Only US folders are scanned, one per symbol type, and the latest date wins.
            dCurDate = GetLastQuotesDate(bCorrections, "US", manAllTypes(nType))
            If dCurDate > dResult Then dResult = dCurDate
        Next
        Return dResult

    End Function

    Public Function GetFundamentalFileInfo(ByVal nFileType As enuFileType, ByVal sCountry As String, _
                                           ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date, _
                                           ByVal bModifiedDate As Boolean, _
                                           ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Int32) As Boolean

        ' This shares the listing logic with quotes, but reads the fundamentals folder.
        Return GetFileInfoInternal(GetFundamentalsPath(sCountry, nSymbolType), nFileType, sCountry, nSymbolType, dStartDate, bModifiedDate, atFileInfo, nNumFiles)

    End Function
    ''' <summary>
    ''' Obtains file info for subscription subdirectory
    ''' </summary>
    ''' <param name="sCountry">Country whose files are to be searched.</param>
    ''' <param name="nSymbolType">Symbol type whose files are to be searched.</param>
    ''' <param name="sSubscription">Subscription product whose files are to be searched.</param>
    ''' <param name="dStartDate">Only dates later than this are returned</param>
    ''' <param name="bInitialUpdate">If true look in the initial load directory instead of 
    ''' the regular updates directory.</param>
    ''' <param name="atFileInfo">Returns file dates.</param>
    ''' <param name="nNumFiles">Attains the number of dates retrieved.</param>
    ''' <returns>True if at least one file exists after the given date.</returns>
    Public Function GetSubscriptionFileInfo(ByVal nFileType As enuFileType, ByVal sCountry As String, _
                                            ByVal nSymbolType As enuSymbolType, ByVal sSubscription As String, _
                                            ByVal bInitialUpdate As Boolean, ByVal dStartDate As Date, _
                                            ByVal bModifiedDate As Boolean, _
                                            ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Int32) As Boolean

        Dim sDir As String = GetSubscriptionsPath(sCountry, nSymbolType, sSubscription)

        ' Initial-load files live in a subfolder of the subscription folder.
        If bInitialUpdate Then sDir = sDir & "\InitialUpdate\"


        Return GetFileInfoInternal(sDir, nFileType, sCountry, nSymbolType, dStartDate, bModifiedDate, atFileInfo, nNumFiles)

    End Function

    Public Function GetFileInfo(ByVal nFileType As enuFileType, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
    ByVal dStartDate As Date, ByVal bModifiedDate As Boolean, _
    ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Int32) As Boolean

        Return GetFileInfoInternal(GetQuotesPath(sCountry, nSymbolType), nFileType, sCountry, nSymbolType, dStartDate, bModifiedDate, atFileInfo, nNumFiles)

    End Function

    ''' <summary>
    ''' Results accumulate across four folders, from general to specific: all, then protocol,
    ''' then product, then product and version. nNumFiles is reset once here and then only
    ''' grows.
    ''' </summary>
    Public Function GetSpecialDownloadsFileInfo(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType,
                                  ByVal sProtocolVersion As String, ByVal sProductName As String, ByVal sProductVersion As String,
                                  ByVal dStartDate As Date, ByVal bModifiedDate As Boolean,
                                  ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Int32) As Boolean

        'Initialize the number of files found
        nNumFiles = 0
        'Get the most general area folder (i.e. default for all protocols, versions and products)
        Dim sDir As String = GetSpecialDownloadsPath(sCountry, nSymbolType)
        'Get the list of all zip files for the most general area
        GetDirectoryFileInfo(sDir, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        'Get the folder for the protocol used
        sDir = GetSpecialDownloadsPathForProtocol(sCountry, nSymbolType, sProtocolVersion)
        'Get the list of all zip files for the protocol area
        GetDirectoryFileInfo(sDir, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        'Get the folder for the product used without the version
        'I do this so that all versions have access to some files if needed
        sDir = GetSpecialDownloadsPathForProduct(sCountry, nSymbolType, sProductName, "")
        'Get the list of all zip files for the product area (without the version)
        GetDirectoryFileInfo(sDir, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        'Get the folder for the product and version
        sDir = GetSpecialDownloadsPathForProduct(sCountry, nSymbolType, sProductName, sProductVersion)
        'Get the list of all zip files for the product area
        GetDirectoryFileInfo(sDir, ".ZIP", dStartDate, bModifiedDate, atFileInfo, nNumFiles)

        'If we did not find any files then return false
        Return (nNumFiles > 0)
    End Function

    Public Function GetDirectoryFileInfo(ByVal sPath As String, ByVal sExt As String,
                                         ByVal dStartDate As Date, ByVal bModifiedDate As Boolean,
                                         ByRef atFileInfo() As TypeFileInfo, ByRef nNumFiles As Int32) As Boolean
        Dim oDir As DirectoryInfo, dResultDate As Date = Nothing, i As Int32
        Dim afFiles As FileInfo()

        'Check for folder existence, return if not exists
        oDir = New DirectoryInfo(sPath)
        If Not oDir.Exists Then Return False

        'Now Get all files in directory faster
        afFiles = oDir.GetFiles("*" & sExt)
        ' An empty folder returns before the array is touched. Any earlier results and
        ' nNumFiles stay as they were.
        If afFiles.Length = 0 Then Return False

        'Increase result files size to store new files
        ReDim Preserve atFileInfo(nNumFiles + afFiles.Length - 1)

        For i = 0 To afFiles.Length - 1
            ' A search pattern with a three-character extension also matches longer extensions
            ' that start with it. This exact comparison keeps only files whose extension is
            ' sExt.
            If (String.Compare(afFiles(i).Extension, sExt, True) = 0) Then

                If bModifiedDate Then
                    dResultDate = afFiles(i).LastWriteTime
                Else
                    dResultDate = FileToDate(afFiles(i).Name)
                End If

                ' FileToDate returns Nothing (Date.MinValue) for names that do not start with
                ' a digit, so those files are skipped. Only files that CompareDates ranks
                ' after dStartDate are kept.
                If dResultDate <> Date.MinValue AndAlso CompareDates(dResultDate, dStartDate) > 0 Then
                    atFileInfo(nNumFiles).sFileName = afFiles(i).FullName
                    atFileInfo(nNumFiles).dFileDate = dResultDate
                    atFileInfo(nNumFiles).nFileSize = afFiles(i).Length
                    atFileInfo(nNumFiles).dLastUpdated = afFiles(i).LastWriteTime
                    nNumFiles += 1
                End If
            End If
        Next

        ' This trims the array to the kept entries. When none were kept and nNumFiles started
        ' at 0, the array becomes empty.
        ReDim Preserve atFileInfo(nNumFiles - 1)

        ' The whole accumulated array is sorted after every directory. A caller that gathers
        ' from several folders therefore gets one combined ordering.
        Array.Sort(atFileInfo)

        Return nNumFiles > 0
    End Function

    Public Function GetQuoteUpdateTime() As Date

        Dim dCurUpdateTime As Date, nType As Int32
        Dim dResult As Date

        For nType = 0 To manAllTypes.Length - 1
            ' Only US folders are scanned. Types without a quotes folder contribute
            ' Date.MinValue.
            dCurUpdateTime = GetQuoteUpdateTime("US", manAllTypes(nType))
            If dCurUpdateTime > dResult Then dResult = dCurUpdateTime
        Next
        Return dResult

    End Function

    ''' <summary>
    ''' Get the most recent date on which files have been updated
    ''' </summary>
    Public Function GetQuoteUpdateTime(ByVal sCountry As String, ByVal nType As enuSymbolType) As Date

        Dim oDir As DirectoryInfo
        Dim afFiles As FileInfo()
        Dim sDir As String = GetQuotesPath(sCountry, nType)
        Dim i As Int32, dResult As Date = Nothing

        oDir = New DirectoryInfo(sDir)
        If Not oDir.Exists Then Return Nothing

        'Now Get all files in directory faster
        afFiles = oDir.GetFiles("*" & QUOTES_EXT)
        For i = 0 To afFiles.Length - 1
            ' The extension is rechecked because the search pattern can also match longer
            ' extensions.
            If (String.Compare(afFiles(i).Extension, QUOTES_EXT, True) = 0) Then
                If afFiles(i).LastWriteTime > dResult Then dResult = afFiles(i).LastWriteTime
            End If
        Next

        Return dResult

    End Function

    ''' <summary>
    ''' Returns the latest date for which a file exists.
    ''' </summary>
    ''' <param name="bCorrections">If true return the latest correction date.</param>
    ''' <param name="sCountry">Country whose dates are returned.</param>
    ''' <param name="nType">Symbol type whose dates are returned.</param>
    Public Function GetLastQuotesDate(ByVal bCorrections As Boolean, ByVal sCountry As String, ByVal nType As enuSymbolType) As Date

        Dim oDir As DirectoryInfo
        Dim afFiles As FileInfo()
        Dim sDir As String = GetQuotesPath(sCountry, nType)
        Dim i As Int32, dResult As Date, dCurDate As Date = Nothing
        ' The file name date is taken from either correction files or quote files, never both.
        Dim sExt As String = CStr(IIf(bCorrections, CORRECTIONS_EXT, QUOTES_EXT))

        oDir = New DirectoryInfo(sDir)
        ' Returning Nothing from a Date function gives Date.MinValue, so a missing folder
        ' compares lower than any real date.
        If Not oDir.Exists Then Return Nothing

        'Now Get all files in directory faster
        afFiles = oDir.GetFiles("*" & sExt)
        For i = 0 To afFiles.Length - 1
            If (String.Compare(afFiles(i).Extension, sExt, True) = 0) Then

                ' Names that do not begin with a digit give Nothing and are ignored by the
                ' comparison below.
                dCurDate = FileToDate(afFiles(i).Name)
                If dCurDate <> Nothing And dCurDate > dResult Then
                    dResult = dCurDate
                End If
            End If
        Next

        Return dResult

    End Function

    ''' <summary>
    ''' Obtains the most recent update time of all files
    ''' </summary>
    Public Function GetLastUpdateTime(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bFundamentals As Boolean, ByVal sProtocolVersion As String, ByVal sProductName As String, ByVal sProductVersion As String) As Date

        ' There are 11 slots, but only five or six are filled. Folders that do not exist give
        ' Date.MinValue and never win.
        Dim sDirs(10) As String
        Dim nType2 As Int32
        Dim dResult, dCurTime As Date
        Dim nNumDirs As Int32

        'Add special directories to search
        sDirs(0) = GetQuotesPath(sCountry, nType)
        sDirs(1) = GetSpecialDownloadsPath(sCountry, nType)
        sDirs(2) = GetSpecialDownloadsPathForProtocol(sCountry, nType, sProtocolVersion)
        sDirs(3) = GetSpecialDownloadsPathForProduct(sCountry, nType, sProductName, "")
        sDirs(4) = GetSpecialDownloadsPathForProduct(sCountry, nType, sProductName, sProductVersion)

        nNumDirs = 5
        If bFundamentals Then
            sDirs(nNumDirs) = GetFundamentalsPath(sCountry, nType)
            nNumDirs = nNumDirs + 1
        End If

        For nType2 = 0 To nNumDirs - 1
            dCurTime = GetDirectoryLastUpdateTime(sDirs(nType2), "*.*")
            If dCurTime > dResult Then dResult = dCurTime
        Next

        Return dResult

    End Function

    ''' <summary>
    ''' Obtains the most recent update time of all files of a given type
    ''' </summary>
    Public Function GetLastUpdateTime(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As enuFileType) As Date

        Dim sDirs(10) As String
        Dim nType2 As Int32
        Dim dResult, dCurTime As Date
        Dim nNumDirs As Int32

        'Add special directories to search
        sDirs(0) = GetQuotesPath(sCountry, nType)
        nNumDirs = 1
        dResult = Nothing
        For nType2 = 0 To nNumDirs - 1
            ' The mask comes from GetFileExt, which throws for a file type it does not map.
            dCurTime = GetDirectoryLastUpdateTime(sDirs(nType2), "*" & GetFileExt(nFileType))
            If dCurTime > dResult Then dResult = dCurTime
        Next

        Return dResult

    End Function

    ''' <summary>
    ''' Returns the most recent file update time for subscriptions
    ''' </summary>
    ''' <param name="sCountry">Country whose subdirectory will be scanned.</param>
    ''' <param name="nType">Symbol type whose subdirectory will be scanned.</param>
    ''' <param name="sSubscription">Subscription product whose subdirectory will be scanned.</param>
    ''' <param name="bInitialUpdate">If true look in the subscription product Initial load directory.</param>
    Public Function GetSubscriptionFilesLastUpdated(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sSubscription As String, ByVal bInitialUpdate As Boolean) As Date

        Dim sDir As String

        sDir = GetSubscriptionsPath(sCountry, nType, sSubscription)
        If bInitialUpdate Then
            ' The path keeps the trailing separator that GetSubscriptionFileInfo also uses.
            sDir = sDir & "\InitialUpdate\"
        End If

        Return GetDirectoryLastUpdateTime(sDir, "*.*")

    End Function

    Public Function GetDirectoryLastUpdateTime(ByVal sDir As String, ByVal sMask As String) As Date

        Dim oDir As DirectoryInfo
        Dim afFiles As FileInfo()
        Dim i As Int32, dResult As Date = Nothing

        oDir = New DirectoryInfo(sDir)
        If Not oDir.Exists Then Return Nothing

        'Now Get all files in directory faster
        afFiles = oDir.GetFiles(sMask)
        For i = 0 To afFiles.Length - 1
            ' A mask with a wildcard accepts every listed file. A mask without one must equal
            ' the file's extension, ignoring case.
            If sMask.IndexOfAny("*?".ToCharArray) >= 0 OrElse String.Compare(afFiles(i).Extension, sMask, True) = 0 Then
                If afFiles(i).LastWriteTime > dResult Then dResult = afFiles(i).LastWriteTime
            End If
        Next

        Return dResult

    End Function

#Region "Date utility functions"

    ''' <summary>
    ''' Converts file name into date
    ''' </summary>
    ''' <param name="sFile">File name in the format yyyymmdd</param>
    Public Shared Function FileToDate(ByVal sFile As String) As Date

        ' Names that do not start with a digit give Nothing (Date.MinValue). Callers treat
        ' that value as "not a dated file".
        If Not Char.IsDigit(sFile.Chars(0)) Then Return Nothing

        Dim nYear, nMonth, nDay As Int32

        ' The first eight characters must be yyyymmdd. Shorter names or non-digits in those
        ' positions throw.
        nYear = Integer.Parse(sFile.Substring(0, 4))
        nMonth = Integer.Parse(sFile.Substring(4, 2))
        nDay = Integer.Parse(sFile.Substring(6, 2))

        ' An impossible month or day throws ArgumentOutOfRangeException, which is not caught
        ' here.
        Return New Date(nYear, nMonth, nDay)

    End Function

    Public Shared Function DateToQuoteFile(ByVal dDate As Date) As String
        ' Zero padding keeps the names the same length, so they sort alphabetically in date
        ' order.
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & CFileDatabase.QUOTES_EXT
    End Function

    Public Shared Function DateToSplitsFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & CFileDatabase.SPLITS_EXT
    End Function

    Public Shared Function DateToFundamentalFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & CFileDatabase.FUNDAMENTAL_EXT
    End Function

    Public Shared Function DateToFunCriteriaFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & CFileDatabase.FUNCRITERIA_EXT
    End Function

    Public Shared Function DateToFundamentalListFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & CFileDatabase.FUNLISTS_EXT
    End Function

    Public Shared Function DateToFile(ByVal dDate As Date) As String
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00")
    End Function

    Public Shared Function DateToFileName(ByVal dDate As Date, ByVal nFileType As enuFileType) As String

        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & GetFileExt(nFileType)

    End Function

    Public Shared Function DateToSubscriptionsFile(ByVal dDate As Date, ByVal sSubscription As String) As String

        ' The name is yyyymmdd, a dot, the subscription name, then the subscriptions
        ' extension.
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & "." & sSubscription & CFileDatabase.SUBSCRIPTIONS_EXT

    End Function

    Public Shared Function DateToGenericUpdateFile(ByVal dDate As Date, ByVal sName As String, ByVal sItem As String) As String

        ' sItem is appended after a space only when it is not empty. Otherwise the name ends
        ' with sName followed by the extension.
        Return Format(dDate.Year, "0000") & Format(dDate.Month, "00") & Format(dDate.Day, "00") & "." & sName & CStr(IIf(sItem <> String.Empty, " " & sItem, "")) & CFileDatabase.GENERIC_UPDATE_EXT

    End Function

#End Region

    Public Shared Function SubscriptionsTypeToString(ByVal nSubscriptionType As enuSubscriptionType) As String
        Select Case nSubscriptionType
            Case enuSubscriptionType.enuNone
                Return "NONE"
            Case enuSubscriptionType.enuSqueezeTrigger
                Return "SqueezeTrigger"
            Case enuSubscriptionType.enuPatternScans
                Return "PatternScans"
            Case Else
                ' Unlisted subscription types throw rather than return a default name.
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid Subscription Type.")
        End Select
    End Function

    Public Shared Function SubscriptionsTermToString(ByVal nTerm As enuSubscriptionTerm) As String
        Select Case nTerm
            Case enuSubscriptionTerm.enuNone
                Return "NONE"
            Case enuSubscriptionTerm.enuAll
                Return "ALL"
            Case enuSubscriptionTerm.enuLongTerm
                Return "LONG"
            Case enuSubscriptionTerm.enuShortTerm
                Return "SHORT"
            Case Else
                ' Unlisted terms throw rather than return a default string.
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid  Subscription Term.")
        End Select
    End Function
    Public Shared Function DateFormatToUS(ByVal dDate As Date) As String
        Dim sResult As String

        ' The format is MM/dd/yyyy. For a date at midnight only this part is returned.
        sResult = Format(Month(dDate), "00") & "/" & Format(dDate.Day, "00") & "/" & Format(dDate.Year, "0000")

        If dDate.TimeOfDay.Ticks <> 0 Then
            ' The time uses 24-hour fields, so 9:05:03 PM is written as 21:05:03.
            sResult = sResult & " " & Format(dDate.Hour, "00") & ":" & Format(dDate.Minute, "00") & ":" & Format(dDate.Second, "00")
        End If

        Return sResult

    End Function

    ''' <summary>
    ''' Every supported file type maps to exactly one extension. An unmapped type throws
    ''' CNSException with enuInvalidArgument.
    ''' </summary>
    Public Shared Function GetFileExt(ByVal nFileType As enuFileType) As String
        Select Case nFileType
            Case enuFileType.enuQuote
                Return QUOTES_EXT
            Case enuFileType.enuCorrections
                Return CORRECTIONS_EXT
            Case enuFileType.enuCacheCorrections
                Return CACHE_CORRECTIONS_EXT
            Case enuFileType.enuSplits
                Return SPLITS_EXT
            Case enuFileType.enuDividends
                Return DIVIDENDS_EXT
            Case enuFileType.enuHistory
                Return HISTORY_EXT
            Case enuFileType.enuSymbolInfo
                Return SYMUPD_EXT
            Case enuFileType.enuSymbolInfoV2
                Return SYMUPDV2_EXT
            Case enuFileType.enuFundamental
                Return FUNDAMENTAL_EXT
            Case enuFileType.enuFunCriteria
                Return FUNCRITERIA_EXT
            Case enuFileType.enuFunIndustryGroup
                Return FUNINDGROUP_EXT
            Case enuFileType.enuFunLists
                Return FUNLISTS_EXT
            Case enuFileType.enuFunFolders
                Return FUNLISTCAT_EXT
            Case enuFileType.enuDatabaseUpdate
                Return DBUPGRADE_EXT
            Case enuFileType.enuSQLCommands
                Return SQLCMD_EXT
            Case enuFileType.enuFileCommands
                Return FILECMD_EXT
            Case enuFileType.enuGroupTrader
                Return GROUPTRADER_EXT
            Case enuFileType.enuSubscriptions
                Return SUBSCRIPTIONS_EXT
            Case enuFileType.enuGenericUpdate
                Return GENERIC_UPDATE_EXT
            Case enuFileType.enuFundamentalsHistory
                Return FUNDAMENTALS_HISTORY_EXT
            Case Else
                Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid file type.")
        End Select
    End Function

    ''' <summary>
    ''' Saves a corporate action file.
    ''' </summary>
    ''' <param name="sCountry">Country where symbol is being saved.</param>
    ''' <param name="nType">Type of symbol.</param>
    ''' <param name="dDate">Date when corporate action occured.</param>
    ''' <param name="oRow">Record with data for file.</param>
    ''' <param name="sExceptColumns">Column names to ignore.</param>
    Public Overloads Sub SaveCorporateActionsRecord(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date,
                                          ByVal oRow As DataRow, ByVal sExceptColumns As String)
        Dim oFileWriter As StreamWriter, sTmpFileName As String, sFileName As String

        Dim sDir As String = GetQuotesPath(sCountry, nType)
        ' The quotes folder is created on first use, before the corporate action file is
        ' written there.
        If Not DirectoryExists(sDir) Then MkDir(sDir)

        sFileName = GetCorporateActionsFileName(sCountry, nType, dDate)
        ' The new content is written to a sibling file with TMP appended, then renamed over
        ' the real name.
        sTmpFileName = sFileName & "TMP"

        If File.Exists(sFileName) Then File.Copy(sFileName, sTmpFileName)

        oFileWriter = New StreamWriter(sTmpFileName, True)
        Try
            SaveCorporateActionsRecord(oFileWriter, oRow, sExceptColumns)

            ' The target is locked exclusively, waiting up to LOCK_TIMEOUT, before it is
            ' deleted and replaced.
            LockFile(sFileName, FileShare.None, LOCK_TIMEOUT)

            File.Delete(sFileName)
            oFileWriter.Close()

            ' The rename happens after the writer is closed so the temporary file is no longer
            ' held open.
            RenameFile(sTmpFileName, sFileName, 3)

        Finally
            oFileWriter.Close()
            ' The temporary file is removed here if the rename did not consume it, for example
            ' after an exception.
            If File.Exists(sTmpFileName) Then File.Delete(sTmpFileName)
            ' The lock is released on every path, including failures.
            UnlockFile(sFileName)
        End Try

    End Sub

    Private Function GetSymbolInfoFromFileInternal(ByVal sFile As String, ByVal nSymbolType As enuSymbolType, ByRef tInfo As TypeHistoryInfo) As Boolean

        ' A missing file returns False and leaves tInfo unchanged.
        If Not FileExists(sFile) Then Return False

        Dim oStream As Stream
        Dim oReader As BinaryReader
        Dim tBar As TypeBar
        Dim tHeader As TypeHistHeader

        ' The three-argument FileStream constructor opens with FileShare.Read. The open fails
        ' while another handle holds the file for writing.
        oStream = New FileStream(sFile, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream, System.Text.Encoding.ASCII)

        Try
            tHeader.FromBinary(oReader)
            ' Headers with a version above 2 throw. The exception is not caught here, so a
            ' caller such as GetSymbolListFromFiles stops at that file.
            If tHeader.nVersion > 2 Then Throw New ApplicationException(sFile & ": Invalid file version (" & tHeader.nVersion & "). Possible corrupted file.")

            tInfo.tSymbol = tHeader.tSymbol
            ' The caller's symbol type is the default. The prefix rules below can override it.
            tInfo.tSymbol.nType = nSymbolType
            ' Future.16.Aug.06
            ' All symbols that begin with $ are INDICES
            ' All symbols that begin with MG followed by a digit are FUTURES
            If tInfo.tSymbol.sSymbol.Chars(0) = "$" Then
                tInfo.tSymbol.nType = enuSymbolType.enuSymbolTypeIndex
            ElseIf (tInfo.tSymbol.sSymbol.Length > 2) AndAlso (tInfo.tSymbol.sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso Char.IsDigit(tInfo.tSymbol.sSymbol.Chars(2))) Then
                tInfo.tSymbol.nType = enuSymbolType.enuSymbolTypeFuture
            End If

            tInfo.sFile = sFile
            ' Bar count is the bytes after the header divided by the bar size for this price
            ' type. For example, a 1,000-byte file with a 100-byte header and 20-byte bars
            ' holds 45 bars. The division gives a Double, which CInt rounds to the nearest
            ' whole number.
            tInfo.nNumBars = CInt((oStream.Length - tHeader.nSize) / TypeBar.Size(tHeader.nPriceType))

            ' An empty history gets 1/1/1900 for both dates and still returns True. Exit Try
            ' runs the Finally block, so the reader is closed.
            If tInfo.nNumBars = 0 Then
                tInfo.dStartDate = #1/1/1900#
                tInfo.dEndDate = #1/1/1900#
                Exit Try
            End If

            tBar.FromBinary(oReader, tHeader.nPriceType)
            tInfo.dStartDate = tBar.dDate

            ' The last bar is read by seeking one bar size back from the end of the file. This
            ' relies on the file being the header followed by whole bars only.
            oReader.BaseStream.Seek(-(TypeBar.Size(tHeader.nPriceType)), SeekOrigin.End)
            tBar.FromBinary(oReader, tHeader.nPriceType)
            tInfo.dEndDate = tBar.dDate
            tInfo.tLastBar = tBar.tQuote

            If tInfo.nNumBars > 1 Then
                ' The bar before the last supplies the previous close. It is only read when
                ' there are at least two bars; otherwise the previous close is 0.
                oReader.BaseStream.Seek(-2 * TypeBar.Size(tHeader.nPriceType), SeekOrigin.End)

                tBar.FromBinary(oReader, tHeader.nPriceType)
                tInfo.fPrevClose = tBar.tQuote.fClose
            Else
                tInfo.fPrevClose = 0
            End If


        Finally
            oReader.Close()
        End Try

        Return True

    End Function

    Public Function CopyHistory(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sDstDbDir As String) As Integer

        If sDstDbDir.Chars(sDstDbDir.Length - 1) <> "\" Then sDstDbDir = sDstDbDir & "\"
        Dim asFiles() As String = Nothing
        Dim nNumFiles, i As Integer
        Dim oFileInfo As FileInfo
        Dim sDstPath, sDstFile As String

        Call GetHistoryFiles(sCountry, nType, asFiles, nNumFiles)

        ' Each history file is copied into the same relative folder under the destination
        ' database, overwriting any existing copy.
        For i = 0 To nNumFiles - 1
            oFileInfo = New FileInfo(asFiles(i))
            sDstPath = sDstDbDir & oFileInfo.DirectoryName.Substring(msRootPath.Length)
            If Not DirectoryExists(sDstPath) Then MkDir(sDstPath)

            sDstFile = sDstPath & "\" & oFileInfo.Name
            oFileInfo.CopyTo(sDstFile, True)
        Next

        Return nNumFiles

    End Function

    Public Sub CopyHistory(ByVal tSrcSym As TypeSymbol, ByVal tDstSym As TypeSymbol)
        Dim sSrcFile, sDstFile As String

        ' Nothing is copied when the source symbol has no history.
        If Not HistoryExists(tSrcSym) Then Exit Sub

        sSrcFile = GetHistoryFileName(tSrcSym)
        sDstFile = GetHistoryFileName(tDstSym)

        ' Any existing destination history is deleted first, because File.Copy without
        ' overwrite throws when the target exists.
        If File.Exists(sDstFile) Then File.Delete(sDstFile)
        File.Copy(sSrcFile, sDstFile)
    End Sub

    Public Sub CopyHistoryUpdateFile(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sHistFile As String)

        Dim sFileName As String = sHistFile
        Dim tSymbol As TypeSymbol
        Dim sSymbol As String = Nothing
        Dim dInputDate As Date = Nothing, sDstFile As String

        ' The update file's name supplies the symbol and date. Only the symbol is used to
        ' build the destination.
        ParseHistoryUpdateFile(sFileName, dInputDate, sSymbol)

        tSymbol = New TypeSymbol(sSymbol, sCountry, "", nType)
        sDstFile = GetHistoryFileName(tSymbol)

        ' The history file for the parsed symbol is replaced by the update file.
        File.Copy(sHistFile, sDstFile, True)
    End Sub

End Class
