' Builds every folder and file path the file database uses, and turns history-update file names
' back into a date and symbol. Paths are laid out as root, country, a category folder (Quotes,
' Fundamentals, History or SpecialDownloads), then usually the symbol type's subfolder. Instance
' overloads pass msRootPath to shared overloads that take an explicit root, so both give the same
' layout. GetPath and GetFileName map a file type to the right folder or dated file name.
' SymbolToFile and SymbolToPath map a symbol to a file name and a history subfolder. The private
' GetBarPosition and GetLastBarPosition routines read history files backwards from the end to find
' the byte offset of a bar.
#Region "Imports"
Imports ZenveLor
Imports ZenveLor.modStringUtil
Imports VelnoMex.modFileUtil
Imports VelnoMex.modDateUtil

Imports System
Imports System.IO
Imports System.Text

#End Region

Partial Public Class CFileDatabase
  Inherits COmniDatabase

  '************************************************************************************
  'ParseHistoryUpdateFile
  '   Gets the date and symbol from a history update file name
  '************************************************************************************
  Public Shared Sub ParseHistoryUpdateFile(ByVal sFile As String, ByRef dDate As Date, ByRef sSymbol As String)
    Dim asParts() As String
    Dim n As Integer

    ' Only the file's own name is split on periods, so periods in folder names don't affect the
    ' result. The last element is treated as the extension and is never copied into the symbol.
    Dim oFileName As System.IO.FileInfo = New System.IO.FileInfo(sFile)
    asParts = oFileName.Name.Split(New Char() {"."c})

    ' Three or more parts means there is room for a date prefix. For a name shaped date.BRK.A.His
    ' where FileToDate accepts the first part, the parts are [date, "BRK", "A", "His"], and the
    ' loop rejoins parts 1 and 2 into the symbol "BRK.A".
    If asParts.Length > 2 Then
      dDate = FileToDate(asParts(0))
      ' FileToDate gave the default Date, so the first part is read as the start of the symbol.
      ' For example, BRK.A.His splits into ["BRK", "A", "His"] and gives "BRK.A".
      If dDate = Nothing Then
        sSymbol = asParts(0)

        For n = 1 To asParts.Length - 2
          sSymbol += "." & asParts(n)
        Next
      Else
        sSymbol = asParts(1)

        For n = 2 To asParts.Length - 2
          sSymbol += "." & asParts(n)
        Next
      End If
    Else

      ' With one or two parts, such as MSFT.His, there is no room for a date. The fixed New
      ' Date(1900, 1, 1) is returned with the first part as the symbol.
      dDate = New Date(1900, 1, 1)
      sSymbol = asParts(0)
    End If
  End Sub

  '************************************************************************************
  'ParseHistoryUpdateFileFutures
  '   Gets the date and symbol from a history update file name
  '************************************************************************************
  Public Shared Sub ParseHistoryUpdateFileFutures(ByVal sFile As String, ByRef dDate As Date, ByRef sSymbol As String)
    Dim oFileName As System.IO.FileInfo = New System.IO.FileInfo(sFile)
    Dim sFileNameWithoutExtension As String

    sFileNameWithoutExtension = Path.GetFileNameWithoutExtension(sFile)

    'code to handle processing of symbols with period in symbol name e.g. /ES.
    'without this code file name like /GG..10D.His will get corrupted
    If sFileNameWithoutExtension.IndexOf("..") > 0 Then
      ' A ".." in the name means the symbol itself ends in a period. Splitting GG..10D.His would
      ' give ["GG", "", "10D", "His"], so the whole name without its extension is kept as the
      ' symbol, with the same 1900-01-01 date as the short-name case.
      dDate = New Date(1900, 1, 1)
      sSymbol = sFileNameWithoutExtension
    Else
      ' Names with no ".." follow the normal split-and-rejoin rules.
      ParseHistoryUpdateFile(sFile, dDate, sSymbol)
    End If

  End Sub

  '************************************************************************************
  'GetHistoryFiles
  '************************************************************************************
  Public Overloads Sub GetHistoryFiles(ByVal sCountry As String, ByVal nType As enuSymbolType, ByRef asFiles() As String, _
                                       ByRef nNumFiles As Integer)
    ' Converts the symbol type to its folder name with SymbolTypeToPath and scans that History
    ' subfolder.
    GetHistoryFiles(sCountry, SymbolTypeToPath(nType), asFiles, nNumFiles)
  End Sub

  ''' <summary>
  ''' Collects the full paths of history files for one country and list folder. Results are appended
  ''' into asFiles, and nNumFiles ends up equal to the number of valid entries.
  ''' </summary>
  Public Overloads Sub GetHistoryFiles(ByVal sCountry As String, ByVal sList As String, ByRef asFiles() As String, ByRef nNumFiles As Integer)
    Dim nFile As Integer
    Dim oTopDir As System.IO.DirectoryInfo
    Dim oSubDir As System.IO.DirectoryInfo
    Dim aoFiles() As System.IO.FileInfo

    ' The count is reset first, so on the early return below the caller gets zero while asFiles
    ' stays as it was passed in.
    nNumFiles = 0
    ' msRootPath is joined to sCountry with no separator here, unlike the shared path builders,
    ' which insert a backslash after the root.
    oTopDir = New System.IO.DirectoryInfo(msRootPath & sCountry & "\History\" & sList)
    If Not oTopDir.Exists Then
      Return
    End If

    ' Only files inside the top folder's direct subfolders are collected. Files lying directly in
    ' the top folder, or nested deeper, are not listed.
    For Each oSubDir In oTopDir.GetDirectories
      aoFiles = oSubDir.GetFiles("*" & HISTORY_EXT)

      ' The array grows by exactly this subfolder's file count. When the subfolder is empty and
      ' nothing has been found yet, the bound is -1, which yields an empty array rather than
      ' Nothing.
      ReDim Preserve asFiles(nNumFiles + aoFiles.Length - 1)
      For nFile = 0 To aoFiles.Length - 1
        asFiles(nNumFiles) = aoFiles(nFile).FullName
        nNumFiles = nNumFiles + 1
      Next
    Next

    ' If there were no subfolders at all, asFiles may still be Nothing. ReDim to nNumFiles - 1
    ' (that is, -1) then gives an empty array, so once the folder exists the caller always gets an
    ' array whose length equals nNumFiles.
    If asFiles Is Nothing OrElse asFiles.Length <> nNumFiles Then
      ReDim Preserve asFiles(nNumFiles - 1)
    End If

  End Sub

  '************************************************************************************
  '************************************************************************************
  '************************************************************************************
  Public Function GetPath(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal nFileType As modPrilaVikStorage.enuFileType, ByVal sSymbol As String) As String
    Dim oSymbol As TypeSymbol

    ' Chooses the folder for a file type. Several types share the Quotes folder and are told apart
    ' only by the extension that GetFileName adds.
    Select Case nFileType
      Case modPrilaVikStorage.enuFileType.enuQuote
        Return GetQuotesPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuCorrections
        Return GetCorrectionsPath(sCountry, nType)

      ' Cache corrections live beside ordinary corrections. The two differ only in the extension
      ' chosen in GetCorrectionsFileName.
      Case modPrilaVikStorage.enuFileType.enuCacheCorrections
        Return GetCorrectionsPath(sCountry, nType)

      ' Splits and dividends share one folder. GetSplitsFileName picks a different extension for
      ' each.
      Case modPrilaVikStorage.enuFileType.enuSplits, modPrilaVikStorage.enuFileType.enuDividends
        Return GetSplitsPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuSymbolInfo
        Return GetQuotesPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuSymbolInfoV2
        Return GetQuotesPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuSQLCommands
        Return GetQuotesPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuFileCommands
        Return GetQuotesPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuFundamental
        Return GetFundamentalsPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuGroupTrader
        Return GetFundamentalsPath(sCountry, nType)

      Case modPrilaVikStorage.enuFileType.enuSubscriptions
        ' Subscriptions are the only type here that passes an extra empty argument to its path
        ' builder.
        Return GetSubscriptionsPath(sCountry, nType, "")

      Case modPrilaVikStorage.enuFileType.enuHistory
        ' History folders depend on the symbol, so a TypeSymbol is built from the loose arguments
        ' to reach the per-symbol subfolder.
        oSymbol = New TypeSymbol(sSymbol, sCountry, "", nType)
        Return GetHistoryPath(oSymbol)

      Case modPrilaVikStorage.enuFileType.enuFundamentalsHistory
        oSymbol = New TypeSymbol(sSymbol, sCountry, "", nType)
        Return GetFundamentalsPath(sCountry, nType)

      ' Any file type not listed above is rejected with an exception rather than given a default
      ' folder.
      Case Else
        Throw New ApplicationException("Invalid file type: " & CStr(nFileType))
    End Select

  End Function

  '************************************************************************************
  'GetQuotesPath
  '************************************************************************************
  Public Overloads Function GetQuotesPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    ' Instance form of the quotes path, bound to this database's msRootPath.
    Return GetQuotesPath(msRootPath, sCountry, nType)
  End Function

  Public Overloads Shared Function GetQuotesPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    ' The result is root\country\Quotes\<type folder>, with no trailing separator, so callers add
    ' "\" before a file name.
    Return sRootPath & "\" & sCountry & "\Quotes\" & SymbolTypeToPath(nType)
  End Function

  '************************************************************************************
  'GetFundamentalsPath
  '************************************************************************************
  Public Overloads Function GetFundamentalsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    ' Instance form of the fundamentals path, bound to msRootPath.
    Return GetFundamentalsPath(msRootPath, sCountry, nType)
  End Function

  Public Overloads Shared Function GetFundamentalsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    ' nType is accepted for a uniform signature but does not affect the result. All symbol types
    ' of a country share one Fundamentals folder, and the returned path already ends with a
    ' backslash.
    Return sRootPath & "\" & sCountry & "\Fundamentals\"
  End Function

  ''' <summary>
  ''' Corrections have no folder of their own; both overloads return the quotes path.
  ''' </summary>
  Public Overloads Function GetCorrectionsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    Return GetQuotesPath(sCountry, nType)
  End Function

  Public Overloads Shared Function GetCorrectionsPath(ByVal sRootPath As String, ByVal sCountry As String, _
                                                      ByVal nType As enuSymbolType) As String
    Return GetQuotesPath(sRootPath, sCountry, nType)
  End Function

  Public Overloads Function GetDBUpgradePath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    Return GetDBUpgradePath(msRootPath, sCountry, nType)
  End Function
  ''' <summary>
  ''' Database upgrade files are kept in the Fundamentals folder.
  ''' </summary>
  Public Overloads Shared Function GetDBUpgradePath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    Return GetFundamentalsPath(sRootPath, sCountry, nType)
  End Function

  '************************************************************************************
  'GetHistoryPath
  '************************************************************************************
  Public Function GetHistoryPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String

    ' Same layout as the shared overload, but msRootPath is joined to sCountry directly, with no
    ' backslash inserted between them.
    Return msRootPath & sCountry & "\History\" & SymbolTypeToPath(nType)
  End Function

  Public Shared Function GetHistoryPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String

    Return sRootPath & "\" & sCountry & "\History\" & SymbolTypeToPath(nType)
  End Function

  ''' <summary>
  ''' Returns the per-symbol history subfolder: the type's History folder plus a one-character (or
  ''' "(Other)") bucket chosen by SymbolToPath.
  ''' </summary>
  Public Function GetHistoryPath(ByVal tSymbol As TypeSymbol) As String
    Dim sSymbol As String
    Dim nPos As Integer

    sSymbol = tSymbol.sSymbol

    ' For corporate symbols that carry an identifier prefix, only the part after the separator
    ' picks the bucket. For example, "ABC:XYZ" is bucketed under "X", not "A".
    If tSymbol.nType = enuSymbolType.enuCorp Then

      'Get symbols with CUSIP and SecurityId format
      nPos = tSymbol.sSymbol.IndexOf(":")

      If nPos >= 0 Then
        sSymbol = sSymbol.Substring(nPos + 1, sSymbol.Length - nPos - 1)
      Else
        ' If there is no literal ":", the symbol is also checked for the four-character marker
        ' "{58}", which has the same {number} shape SymbolToFile writes. The text after it is
        ' kept.
        nPos = sSymbol.IndexOf("{58}")

        If nPos >= 0 Then
          sSymbol = sSymbol.Substring(nPos + 4, sSymbol.Length - nPos - 4)
        End If
      End If

    End If

    ' Only the subfolder uses the stripped symbol. GetHistoryFileName still builds the file name
    ' from the full tSymbol.sSymbol.
    Return GetHistoryPath(tSymbol.sCountry, tSymbol.nType) & "\" & SymbolToPath(sSymbol)
  End Function

  '************************************************************************************
  'GetSplitsPath
  '************************************************************************************
  Public Function GetSplitsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    ' Splits and dividends files sit in the same folder as quotes. This builder and GetQuotesPath
    ' produce identical strings.
    Return GetSplitsPath(msRootPath, sCountry, nType)
  End Function

  Public Shared Function GetSplitsPath(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    Return sRootPath & "\" & sCountry & "\Quotes\" & SymbolTypeToPath(nType)
  End Function

  Public Function GetSpecialDownloadsPath(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    ' Special downloads follow the same root\country\category\type layout as quotes, under a
    ' SpecialDownloads folder.
    Return msRootPath & "\" & sCountry & "\SpecialDownloads\" & SymbolTypeToPath(nType)
  End Function

  Public Function GetSpecialDownloadsPathForProtocol(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sProtocolVersion As String) As String
    Dim sProtocolPath As String

    sProtocolPath = GetSpecialDownloadsPath(sCountry, nType)

    ' An empty protocol version leaves the base special-downloads folder unchanged. Otherwise the
    ' version becomes one more subfolder.
    If sProtocolVersion.Length <> 0 Then
      sProtocolPath += "\" & sProtocolVersion
    End If

    Return sProtocolPath

  End Function

  Public Function GetSpecialDownloadsPathForProduct(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal sProductName As String, ByVal sProductVersion As String) As String
    Dim sProductPath As String

    sProductPath = GetSpecialDownloadsPath(sCountry, nType)

    ' The product version is only appended under a non-empty product name. A version given with an
    ' empty name is ignored, not placed directly under the base folder.
    If sProductName.Length <> 0 Then
      sProductPath += "\" & sProductName
      If sProductVersion.Length <> 0 Then
        sProductPath += "\" & sProductVersion
      End If
    End If

    Return sProductPath

  End Function

  '************************************************************************************
  'GetQuotesFileName
  '************************************************************************************
  Public Function GetQuotesFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Daily quote files are named by DateToFile's form of the date plus QUOTES_EXT, in the type's
    ' Quotes folder.
    Return GetQuotesPath(sCountry, nType) & "\" & DateToFile(dDate) & QUOTES_EXT
  End Function

  '************************************************************************************
  'GetCorrectionsFileName
  '************************************************************************************
  Public Function GetCorrectionsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal bCacheCorr As Boolean, ByVal dDate As Date) As String
    ' Same date-based name as the quote file. bCacheCorr only switches the extension between
    ' CACHE_CORRECTIONS_EXT and CORRECTIONS_EXT.
    Return GetQuotesPath(sCountry, nType) & "\" & DateToFile(dDate) & CStr(IIf(bCacheCorr, CACHE_CORRECTIONS_EXT, CORRECTIONS_EXT))
  End Function

  '************************************************************************************
  'GetHistoryFileName
  '************************************************************************************
  Public Function GetHistoryFileName(ByVal tSymbol As TypeSymbol) As String
    ' The file name comes from SymbolToFile on the full symbol, so characters in
    ' INVALID_FILE_CHARS appear as {code} sequences and reserved names get a leading underscore.
    Return GetHistoryPath(tSymbol) & "\" & SymbolToFile(tSymbol.sSymbol) & HISTORY_EXT
  End Function

  '************************************************************************************
  'GetInfoFileName
  '************************************************************************************
  Public Function GetInfoFileName(ByVal tSymbol As TypeSymbol) As String
    ' Info files sit beside the history file for the same symbol, with the same encoded name and
    ' INFO_EXT in place of HISTORY_EXT.
    Return GetHistoryPath(tSymbol) & "\" & SymbolToFile(tSymbol.sSymbol) & INFO_EXT
  End Function

  '************************************************************************************
  'GetHistoryUpdateFileName
  '************************************************************************************
  Public Function GetHistoryUpdateFileName(ByVal dDate As Date, ByVal tSymbol As TypeSymbol) As String
    ' Update files are named date.symbol plus HISTORY_EXT in the Quotes folder.
    ' ParseHistoryUpdateFile reverses this by splitting on periods and rejoining the middle parts,
    ' because the encoded symbol may itself contain periods.
    Return GetQuotesPath(tSymbol.sCountry, tSymbol.nType) & "\" & DateToFile(dDate) & "." & SymbolToFile(tSymbol.sSymbol) _
      & HISTORY_EXT
  End Function

  '************************************************************************************
  'GetCorporateActionsFileName
  '************************************************************************************
  Public Overloads Shared Function GetCorporateActionsFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                               ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Corporate action (symbol update) files are dated files with SYMUPD_EXT in the quotes folder.
    Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & SYMUPD_EXT
  End Function

  Public Overloads Function GetCorporateActionsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetCorporateActionsFileName(msRootPath, sCountry, nType, dDate)
  End Function

  Public Overloads Function GetCorporateActionsFileNameV2(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetCorporateActionsFileNameV2(msRootPath, sCountry, nType, dDate)
  End Function

  Public Overloads Shared Function GetCorporateActionsFileNameV2(ByVal sRootPath As String, ByVal sCountry As String, _
                                                               ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' The V2 form uses the same folder and date naming as the first form; only the extension,
    ' SYMUPDV2_EXT, differs.
    Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & SYMUPDV2_EXT
  End Function

  '************************************************************************************
  'GetDBUpgradeFileName
  '************************************************************************************
  Public Overloads Shared Function GetDBUpgradeFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                               ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' GetFundamentalsPath already ends with a backslash, so this result holds two separators
    ' before the date part. The same holds for every fundamentals file name below.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & DBUPGRADE_EXT
  End Function

  Public Overloads Function GetDBUpgradeFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetDBUpgradeFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetFundamentalCriteriaFileName
  '************************************************************************************
  Public Overloads Shared Function GetFundamentalCriteriaFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                               ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated fundamental criteria file, FUNCRITERIA_EXT, in the country's Fundamentals folder.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNCRITERIA_EXT
  End Function

  Public Overloads Function GetFundamentalCriteriaFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetFundamentalCriteriaFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetFundamentalFoldersFileName
  '************************************************************************************
  Public Overloads Function GetFundamentalFoldersFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetFundamentalFoldersFileName(msRootPath, sCountry, nType, dDate)
  End Function

  Public Overloads Shared Function GetFundamentalFoldersFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated fundamental folder list file, FUNLISTCAT_EXT, in the Fundamentals folder.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNLISTCAT_EXT
  End Function

  '************************************************************************************
  'GetFundamentalListsFileName
  '************************************************************************************
  Public Overloads Function GetFundamentalListsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetFundamentalListsFileName(msRootPath, sCountry, nType, dDate)
  End Function

  Public Overloads Shared Function GetFundamentalListsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                                               ByVal dDate As Date) As String
    ' Dated fundamental lists file, FUNLISTS_EXT, in the Fundamentals folder.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNLISTS_EXT
  End Function

  Public Overloads Shared Function GetIndustryGroupFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated industry group file, FUNINDGROUP_EXT, in the Fundamentals folder.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNINDGROUP_EXT
  End Function

  Public Overloads Function GetIndustryGroupFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetIndustryGroupFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetFundamentalsFileName
  '************************************************************************************
  Public Overloads Shared Function GetFundamentalsFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated fundamentals file, FUNDAMENTAL_EXT, shared by all symbol types of the country.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNDAMENTAL_EXT
  End Function

  Public Overloads Function GetFundamentalsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetFundamentalsFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetFundamentalsHistoryFileName
  '************************************************************************************
  Public Overloads Shared Function GetFundamentalsHistoryFileName(ByVal sRootPath As String, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated fundamentals history file, FUNDAMENTALS_HISTORY_EXT, also in the Fundamentals folder.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FUNDAMENTALS_HISTORY_EXT
  End Function

  Public Overloads Function GetFundamentalsHistoryFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetFundamentalsHistoryFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetGroupTraderFileName
  '************************************************************************************
  Public Overloads Shared Function GetGroupTraderFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                              ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated group trader file, GROUPTRADER_EXT, in the Fundamentals folder.
    Return GetFundamentalsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & GROUPTRADER_EXT
  End Function

  Public Overloads Function GetGroupTraderFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    Return GetGroupTraderFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetSplitsFileName
  '************************************************************************************
  Public Overloads Shared Function GetSplitsFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                     ByVal nType As enuSymbolType, ByVal bArchive As Boolean, _
                                                     ByVal dDate As Date, ByVal bDividends As Boolean) As String
    ' An archived file gets ".arc" inserted before the type extension. Archived dividends become
    ' date.arc plus DIVIDENDS_EXT, and live splits become date plus SPLITS_EXT.
    Return GetSplitsPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & CStr(IIf(bArchive, ".arc", "")) _
                    & CStr(IIf(bDividends, DIVIDENDS_EXT, SPLITS_EXT))
  End Function

  ''' <summary>
  ''' This instance overload takes dDate before bArchive, while the shared overload takes bArchive
  ''' before dDate. The call below reorders them, so keep the order in mind when calling either one
  ''' directly.
  ''' </summary>
  Public Overloads Function GetSplitsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                    ByVal dDate As Date, ByVal bArchive As Boolean, _
                                    ByVal bDividends As Boolean) As String
    Return GetSplitsFileName(msRootPath, sCountry, nType, bArchive, dDate, bDividends)
  End Function

  '************************************************************************************
  'GetSQLCommandsFileName
  '************************************************************************************
  Public Overloads Shared Function GetSQLCommandsFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                          ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated SQL command file, SQLCMD_EXT, in the quotes folder.
    Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & SQLCMD_EXT
  End Function

  Public Overloads Function GetSQLCommandsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                         ByVal dDate As Date) As String
    Return GetSQLCommandsFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetFileCommandsFileName
  '************************************************************************************
  Public Overloads Shared Function GetFileCommandsFileName(ByVal sRootPath As String, ByVal sCountry As String, _
                                                          ByVal nType As enuSymbolType, ByVal dDate As Date) As String
    ' Dated file command file, FILECMD_EXT, in the quotes folder.
    Return GetQuotesPath(sRootPath, sCountry, nType) & "\" & DateToFile(dDate) & FILECMD_EXT
  End Function

  Public Overloads Function GetFileCommandsFileName(ByVal sCountry As String, ByVal nType As enuSymbolType, _
                                          ByVal dDate As Date) As String
    Return GetFileCommandsFileName(msRootPath, sCountry, nType, dDate)
  End Function

  '************************************************************************************
  'GetFileName
  '************************************************************************************
  Public Function GetFileName(ByVal nFileType As modPrilaVikStorage.enuFileType, ByVal sCountry As String, ByVal nType As enuSymbolType, ByVal dDate As Date, ByVal bArchive As Boolean) As String

    ' Maps a file type to its dated file name. bArchive is used only for splits and dividends.
    Select Case nFileType
      Case modPrilaVikStorage.enuFileType.enuQuote
        Return GetQuotesFileName(sCountry, nType, dDate)

      Case modPrilaVikStorage.enuFileType.enuCorrections
        Return GetCorrectionsFileName(sCountry, nType, False, dDate)

      Case modPrilaVikStorage.enuFileType.enuCacheCorrections
        Return GetCorrectionsFileName(sCountry, nType, True, dDate)

      Case modPrilaVikStorage.enuFileType.enuSplits
        Return GetSplitsFileName(sCountry, nType, dDate, bArchive, False)

      Case modPrilaVikStorage.enuFileType.enuDividends
        Return GetSplitsFileName(sCountry, nType, dDate, bArchive, True)

      Case modPrilaVikStorage.enuFileType.enuSymbolInfo
        Return GetCorporateActionsFileName(sCountry, nType, dDate)

      Case modPrilaVikStorage.enuFileType.enuSymbolInfoV2
        Return GetCorporateActionsFileNameV2(sCountry, nType, dDate)

      Case modPrilaVikStorage.enuFileType.enuFundamental
        Return GetFundamentalsFileName(sCountry, nType, dDate)

      ' Unlike GetPath, this case goes to the fundamentals history builder, which gives a dated
      ' file in the Fundamentals folder.
      Case modPrilaVikStorage.enuFileType.enuFundamentalsHistory
        Return GetFundamentalsHistoryFileName(sCountry, nType, dDate)

      Case modPrilaVikStorage.enuFileType.enuSQLCommands
        Return GetSQLCommandsFileName(sCountry, nType, dDate)

      Case modPrilaVikStorage.enuFileType.enuFileCommands
        Return GetFileCommandsFileName(sCountry, nType, dDate)

      Case modPrilaVikStorage.enuFileType.enuGroupTrader
        Return GetGroupTraderFileName(sCountry, nType, dDate)

      ' Types with no dated file name here, such as enuHistory and enuSubscriptions, reach this
      ' branch and throw.
      Case Else
        Throw New ApplicationException("Invalid file type: " & CStr(nFileType))
    End Select

  End Function

  '************************************************************************************
  'SymbolToPath
  'Get the path for a specific symbol. We divide Symbols into sub-folders.  The subfolder
  'name should be a valid file name and alphanumeric.
  '************************************************************************************
  Public Shared Function SymbolToPath(ByVal sSymbol As String) As String
    Dim nChar As Integer

    ' Scans left to right for the first character that is a letter or digit and not in
    ' INVALID_FILE_CHARS. That single character names the bucket, so "^SPX" goes under "S" when
    ' "^" is not a letter.
    For nChar = 0 To sSymbol.Length - 1
      If Char.IsLetterOrDigit(sSymbol, nChar) AndAlso INVALID_FILE_CHARS.IndexOf(sSymbol.Chars(nChar)) < 0 Then
        ' The Char is returned as a one-character string, which becomes the subfolder name.
        Return sSymbol.Chars(nChar)
      End If
    Next

    ' Symbols with no usable character, including an empty symbol, all share the "(Other)" folder.
    Return "(Other)"

  End Function

  Public Shared Function SymbolToFile(ByVal sSymbol As String) As String
    Dim sFileName As String
    Dim nChar As Integer
    Dim sFile As String
    Dim nEnidx As Integer

    ' Special read-only files
    sFileName = vbNullString
    ' First pass: each character in INVALID_FILE_CHARS is replaced by its character code in
    ' braces. If "/" were in that set, "A/B" would become "A{47}B". All other characters are
    ' copied unchanged.
    For nChar = 0 To sSymbol.Length - 1
      If INVALID_FILE_CHARS.IndexOf(sSymbol.Chars(nChar)) >= 0 Then
        sFileName = sFileName & "{" & Asc(sSymbol.Chars(nChar)).ToString & "}"
      Else
        sFileName = sFileName & sSymbol.Chars(nChar)
      End If
    Next nChar

    ' This symbol is an invalid symbol.
    For nChar = 0 To masInvalidFileName.Length - 1

      ' If its a ?, we're not done yet
      If masInvalidFileName(nChar).Chars(masInvalidFileName(nChar).Length - 1) = "?" Then
        ' An entry ending in "?" stands for nine names with the digits 1 to 9. A hypothetical
        ' entry "AB?" would match "AB1" through "AB9", but not "AB0" or "AB10".
        For nEnidx = 1 To 9
          sFile = masInvalidFileName(nChar).Substring(0, masInvalidFileName(nChar).Length - 1) & nEnidx.ToString

          ' if we've got a match then stop here
          If String.Compare(sFileName, sFile, True) = 0 Then
            ' The comparison is case-insensitive and is made on the already-encoded name. A
            ' reserved match gets a leading underscore so the file system will accept it.
            Return "_" & sFileName
          End If
        Next nEnidx
      ElseIf String.Compare(sFileName, masInvalidFileName(nChar), True) = 0 Then
        Return "_" & sFileName
      End If
    Next nChar
    ' Names that match no reserved entry are returned with only the brace encoding applied.
    Return sFileName
  End Function

  Public Shared Function MakeReadableFileName(ByVal sFile As String) As String
    Dim sReadable As String
    Dim nChar As Integer
    Dim nEnd As Integer
    Dim sNum As String

    ' Undoes SymbolToFile's brace encoding: each {number} whose content is numeric is replaced by
    ' the character with that code. The leading underscore added for reserved names is not
    ' removed.
    For nChar = 0 To sFile.Length - 1
      If sFile(nChar) = "{" Then
        nEnd = sFile.IndexOf("}", nChar + 1)
        ' With no closing brace after the "{", the "{" is kept literally and the scan goes on with
        ' the next character.
        If nEnd > 0 Then
          sNum = sFile.Substring(nChar + 1, nEnd - nChar - 1)
          If IsNumeric(sNum) Then
            sReadable += Chr(Integer.Parse(sNum))
            ' Moving the index onto the closing brace makes the loop's Next step past it, so the
            ' encoded digits are not copied as well.
            nChar = nEnd
          Else
            ' Braces that hold something non-numeric are kept as written, which lets literal "{"
            ' text survive the round trip.
            sReadable += sFile(nChar)
          End If
        Else
          sReadable += sFile(nChar)
        End If
      Else
        sReadable += sFile(nChar)
      End If
    Next nChar

    Return sReadable

  End Function


  '************************************************************************************
  'FileToSymbol
  '************************************************************************************
  Public Shared Function FileToSymbol(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, _
                            ByVal sFile As String) As TypeSymbol

    ' The symbol is the bare file name without its extension. No brace decoding or underscore
    ' removal is applied, so encoded symbols come back in their encoded form.
    Return New TypeSymbol(System.IO.Path.GetFileNameWithoutExtension(sFile), sCountry, "", nSymbolType)
  End Function


  '************************************************************************************
  'GetBarPosition
  '************************************************************************************
  Private Function GetBarPosition(ByVal tSymbol As TypeSymbol, ByVal dBarDate As Date, ByRef tHeader As TypeHistHeader, ByRef dLastDate As Date, ByRef lBarPos As Long) As Boolean
    Dim ioFile As System.IO.FileStream
    Dim ioReader As BinaryReader = Nothing
    Dim tBar As TypeBar
    Dim sHistFile As String
    Dim bHaveDate As Boolean
    Dim lLength As Long
    Dim bFound As Boolean
    Dim nAdjBarLen As Integer
    Dim nNumBars As Integer

    ' dLastDate starts at the 1900-01-01 value, so a missing or empty file reports that date
    ' rather than leaving the caller's value unchanged.
    dLastDate = New Date(1900, 1, 1)

    ' The history file is located through the same SymbolToFile encoding used when it was written.
    sHistFile = GetHistoryFileName(tSymbol)
    If Not File.Exists(sHistFile) Then
      Return False
    End If

    ' Open the stream and a binary reader
    ioFile = OpenFile(sHistFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None, _
                      mbFileLocking, LOCK_TIMEOUT)

    ' The Finally block below closes the file and the reader on every exit, including the early
    ' Return False inside the loop.
    Try
      ioReader = New BinaryReader(ioFile, System.Text.Encoding.ASCII)

      'Read the file header
      If ioFile.Length > 0 Then

        tHeader.FromBinary(ioReader)

        'Get the total length of bars, make sure it divides by the size of a bar
        lLength = CLng(ioFile.Length) - tHeader.nSize
        nNumBars = lLength / TypeBar.Size(tHeader.nPriceType)

        If nNumBars > 0 Then

          ' nAdjBarLen is the distance back from the end of the file. It grows by one bar each
          ' pass, so the search walks from the newest bar towards the oldest.
          nAdjBarLen = TypeBar.Size(tHeader.nPriceType)

          ' The loop stops once the distance would reach back into the header, or as soon as the
          ' bar is found.
          While nAdjBarLen <= lLength And Not bFound

            'Get the last bar in the file
            ioReader.BaseStream.Seek(-nAdjBarLen, System.IO.SeekOrigin.End)
            tBar.FromBinary(ioReader, tHeader.nPriceType)

            'We are done if this is the bar
            If Not bHaveDate Then
              dLastDate = tBar.dDate
              bHaveDate = True
            End If

            ' Finding an older bar ends the search with False. This early stop is only valid
            ' because bars are expected in ascending date order, so no earlier bar can match.
            If tBar.dDate < dBarDate Then
              Return False
            ElseIf tBar.dDate = dBarDate Then
              ' After FromBinary the stream sits just past the bar, so stepping back one bar size
              ' gives its start. For example, with a 40-byte header, 32-byte bars and a 136-byte
              ' file, the newest bar is read at 104 and lBarPos becomes 136 - 32 = 104.
              lBarPos = ioReader.BaseStream.Position - TypeBar.Size(tHeader.nPriceType)

              bFound = True
            Else
              ' The bar is newer than the one wanted, so the next pass seeks one bar further back
              ' from the end.
              nAdjBarLen = nAdjBarLen + TypeBar.Size(tHeader.nPriceType)

            End If
          End While
        End If
      End If

    Finally

      ' Clean it up, in case of an error
      CloseFile(ioFile, mbFileLocking)
      ioFile = Nothing
      If Not ioReader Is Nothing Then
        ioReader.Close()
        ioReader = Nothing
      End If
    End Try

    ' bFound is only True after an exact date match. A file newer than dBarDate throughout, with
    ' no match, also returns False.
    Return bFound
  End Function


  '************************************************************************************
  'GetBarPosition
  '************************************************************************************
  Private Function GetBarPosition(ByVal sHistFile As String, ByVal oReader As BinaryReader, ByVal dBarDate As Date, ByRef tHeader As TypeHistHeader, ByRef lBarPos As Long) As Boolean
    ' Unlike the other overload, this one works on a reader the caller already has open. It
    ' returns the offset of the newest bar dated on or before dBarDate, not only an exact match.
    Dim tBar As TypeBar
    Dim lSavePos As Long
    Dim nAdjBarLen As Integer
    Dim lLength2 As Long
    Dim nNumBars As Integer


    ' An empty stream has no header to read, so the search ends before any seek.
    If oReader.BaseStream.Length = 0 Then
      Return False
    End If

    Try
      ' The caller's stream position is saved so the Finally block can restore it, whether the
      ' search succeeds, fails or throws.
      lSavePos = oReader.BaseStream.Position

      tHeader.FromBinary(oReader)
      ' Only header versions up to 2 are read. A higher value is treated as a damaged file and
      ' raised as an exception naming sHistFile.
      If tHeader.nVersion > 2 Then
        Throw New ApplicationException(sHistFile & ": Invalid file version (" & CStr(tHeader.nVersion) & "). Possible corrupted file.")
      End If

      'Get the total length of bars, make sure it divides by the size of a bar
      lLength2 = oReader.BaseStream.Length - tHeader.nSize
      nNumBars = lLength2 / TypeBar.Size(tHeader.nPriceType)

      If nNumBars > 0 Then

        nAdjBarLen = TypeBar.Size(tHeader.nPriceType)

        ' The same backward walk from the end as the other overload, bounded by the bar bytes that
        ' follow the header.
        While nAdjBarLen <= lLength2

          'Get the last bar in the file
          oReader.BaseStream.Seek(-nAdjBarLen, System.IO.SeekOrigin.End)
          tBar.FromBinary(oReader, tHeader.nPriceType)

          ' Since bars run in ascending date order, the first bar met going backwards that is not
          ' after dBarDate is the closest one at or before it. For bars d1 < d2 < d3 and a date
          ' between d2 and d3, this returns d2's offset.
          If tBar.dDate <= dBarDate Then
            lBarPos = oReader.BaseStream.Position - TypeBar.Size(tHeader.nPriceType)
            Return True
          Else
            nAdjBarLen = nAdjBarLen + TypeBar.Size(tHeader.nPriceType)
          End If

        End While
      End If
    Finally
      ' Restoring the position means this lookup has no effect on where the caller's next read or
      ' write happens.
      oReader.BaseStream.Position = lSavePos
    End Try

    ' Reached when every bar is newer than dBarDate or the file holds no whole bar.
    Return False
  End Function

  '************************************************************************************
  'GetLastBarPosition
  '************************************************************************************
  Private Function GetLastBarPosition(ByVal tSymbol As TypeSymbol, ByVal dBarDate As Date, ByRef tHeader As TypeHistHeader, ByRef dLastSavedDate As Date, ByRef lBarPos As Long) As Boolean
    Dim ioReader As BinaryReader = Nothing
    Dim ioFile As System.IO.FileStream
    Dim tBar As TypeBar
    Dim sHistFile As String
    Dim nNumPricePeriods As Integer

    ' dLastSavedDate defaults to the 1900-01-01 value, so callers get a defined date even when the
    ' file is missing or empty.
    dLastSavedDate = New Date(1900, 1, 1)

    sHistFile = GetHistoryFileName(tSymbol)
    If Not System.IO.File.Exists(sHistFile) Then
      Return False
    End If

    ' Open the stream and a binary reader
    ioFile = OpenFile(sHistFile, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None, _
                      mbFileLocking, LOCK_TIMEOUT)

    Try
      ioReader = New BinaryReader(ioFile, System.Text.Encoding.ASCII)

      'Read the file header
      If ioFile.Length > 0 Then

        tHeader.FromBinary(ioReader)
        If tHeader.nVersion > 2 Then
          Throw New ApplicationException(sHistFile & ": Invalid history file version (" & CStr(tHeader.nVersion) & "). Possible corrupted file.")
        End If

        'Get the total length of bars, make sure it divides by the size of a bar
        nNumPricePeriods = CInt((ioFile.Length - tHeader.nSize) / TypeBar.Size(tHeader.nPriceType))

        ' Only the final bar is examined. Unlike GetBarPosition, there is no backward walk.
        If nNumPricePeriods > 0 Then

          'Get the last bar in the file
          ioReader.BaseStream.Seek(-TypeBar.Size(tHeader.nPriceType), System.IO.SeekOrigin.End)
          tBar.FromBinary(ioReader, tHeader.nPriceType)

          ' The date of the last stored bar is always reported when at least one bar exists, even
          ' if it does not match dBarDate.
          dLastSavedDate = tBar.dDate


          ' A match gives the start offset of the last bar, which is the file length minus one bar
          ' size.
          If dLastSavedDate = dBarDate Then
            lBarPos = ioReader.BaseStream.Position - TypeBar.Size(tHeader.nPriceType)

            Return True
          End If
        End If
      End If

    Finally

      ' Clean it up, in case of an error
      CloseFile(ioFile, mbFileLocking)
      ioFile = Nothing
      If Not ioReader Is Nothing Then
        ioReader.Close()
        ioReader = Nothing
      End If
    End Try
  End Function

  ''' <summary>
  ''' The instance form always gives the working database in this object's msRootPath.
  ''' </summary>
  Public Overloads Function GetSymbolsDatabaseName(ByVal sCountry As String, ByVal nType As enuSymbolType) As String
    Return GetSymbolsDatabaseName(msRootPath, sCountry, nType, enuDatabaseType.enuWorking)
  End Function

  Public Overloads Shared Function GetSymbolsDatabaseName(ByVal sDBPath As String, ByVal sCountry As String, _
                                                          ByVal nType As enuSymbolType, _
                                                          ByVal nDatabaseType As enuDatabaseType) As String

    ' A trailing backslash is added when missing, so "Root" and "Root\" produce the same path.
    If sDBPath.Chars(sDBPath.Length - 1) <> "\" Then
      sDBPath = sDBPath & "\"
    End If


    ' The variants differ only in the file name. OriginalV1 gets a "~" prefix, Original a "_"
    ' prefix, Install an "_Install" suffix, and every other type, including working, the plain
    ' list name, all with the .OTD extension in the country folder.
    If nDatabaseType = enuDatabaseType.enuOriginalV1 Then
      Return sDBPath & sCountry & "\~" & SymbolTypeToList(nType) & ".OTD"
    ElseIf nDatabaseType = enuDatabaseType.enuOriginal Then
      Return sDBPath & sCountry & "\_" & SymbolTypeToList(nType) & ".OTD"
    ElseIf nDatabaseType = enuDatabaseType.enuInstall Then
      Return sDBPath & sCountry & "\" & SymbolTypeToList(nType) & "_Install.OTD"
    Else
      Return sDBPath & sCountry & "\" & SymbolTypeToList(nType) & ".OTD"
    End If
  End Function

  ''' <summary>
  ''' Returns only the file name, with no folder, for the given symbol type.
  ''' </summary>
  Private Overloads Function GetSymbolsDatabaseName(ByVal nType As enuSymbolType) As String
    Return SymbolTypeToList(nType) & ".OTD"
  End Function

End Class 'CFileDatabase
