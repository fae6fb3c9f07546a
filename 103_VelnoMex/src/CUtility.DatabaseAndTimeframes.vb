' Gathers CUtility helpers for database compaction and upgrade, folder and file dialogs, bar-count
' checks, time-weighted values, group vote signals, data-source names, and reloading of timeframes
' and industry groups. Every public member runs its body in a Try whose Catch is guarded by
' FilterNativeException, which receives the exception pointers while the filter runs, before the
' stack unwinds. When that handler catches, the error is logged and functions return their type's
' default. LoadAllTimeFrames and LoadAllGroups rebuild the shared moTimeFrames and moGroups
' collections and record vanished entries in msRemovedTimeFrames and msRemovedGroups, which
' GetRemovedTimeframes and GetRemovedGroups hand out. UpgradeVTListsDatabases drives
' UpgradeVTDataBase and ADOTableExits over each list database.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class CUtility

  '***********************************************************************
  ' Returns First ethernet MAC address Up on this PC.  Empty if none found.
  '***********************************************************************
  Public Function GetMACAddress() As String


    ' The result comes from the first interface reporting Up in enumeration order, whatever its
    ' type, not only ethernet. GoTo Done jumps past the empty-string assignment once one is found,
    ' and PhysicalAddress.ToString gives the hex digits without separators.
    Dim NIC As System.Net.NetworkInformation.NetworkInterface
    Dim sNativeInfo As String = String.Empty

    Try
      Try
        For Each NIC In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
          If NIC.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up Then
            GetMACAddress = NIC.GetPhysicalAddress.ToString
            GoTo Done
          End If
        Next

      Catch Exception As Exception
        ' Errors while enumerating are logged here and swallowed, so control falls through to the
        ' empty result instead of reaching the outer handler.
        LogException(Exception, False)
      End Try
      GetMACAddress = ""  ' Not found...
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      ' sNativeInfo was handed to the filter and is appended after the managed stack trace, so the
      ' log holds both.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
Done:
  End Function

  '********************************************************
  Public Function NeedToCompact(ByVal oINI As CIni, ByVal sSection As String, ByVal sPathDB As String) As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      ' Yields False when the filtered handler catches, because the function value is then never
      ' assigned.
      NeedToCompact = modDBUtils.NeedToCompact(oINI, sSection, sPathDB)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function
  '2014.02.26 change declaration of ByRef aim to ByVal
  Public Function DBCompact(ByVal sPath As String) As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      ' Like NeedToCompact, a caught exception leaves the result False, so callers cannot tell a
      ' failed compact from an exception.
      DBCompact = modDBUtils.DBCompact(sPath)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  ' Called after a DB compact ...
  Public Sub UpdateCompactedStatistics(ByVal oIni As CIni, ByVal sSection As String, ByVal sPathDB As String)
    Dim sNativeInfo As String = String.Empty

    Try
      modDBUtils.UpdateCompactedStatistics(oIni, sSection, sPathDB)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Function CalculateCommissions(ByRef tCommissions As ZenveLor.TypeTradeCommissions, _
                                       ByVal oProfitData As ZenveLor.IProfitData, _
                                       ByVal fEntryValue As Single, _
                                       ByVal fExitValue As Single) As Double
    Dim sNativeInfo As String = String.Empty

    Try
      ' If the handler catches, the function ends without a Return and yields 0.
      Return modProfit.CalculateCommissions(tCommissions, oProfitData, fEntryValue, fExitValue)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '***********************************************************************
  ' Try to validate the number of bars.  Note that this may not work in
  ' the strictest sense, but it does work in the VB6 sense, and we want
  ' to make sure that this continues to work.
  '
  ' VB6 does not properly handle initialization dates before the FirstDate
  ' of the tradeperiod, and brings in the firstdate and continue until the
  ' user specified number of bars, thus making the data incorrect.  We should
  ' address that in the future, but for now we will have to validate the
  ' initialization date against the current number of bars.
  '***********************************************************************
  Public Shared Function ValidateNumBars(ByVal nNumBars As Integer, _
                                         ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short, _
                                         ByVal dMarketDate As Date, _
                                         ByRef nMaxBars As Integer) As Boolean

    Dim oTP As INSTradePeriodPC
    Dim dTemp As Date
    Dim e As Exception
    Dim sNativeInfo As String = String.Empty

    Try
      ' The trade period always uses the manager's default country and exchange, whatever market
      ' the bars belong to.
      oTP = goTradePeriodMgr.GetReference("", goTradePeriodMgr.DefaultCountry, _
                                          goTradePeriodMgr.DefaultExchange, _
                                          nPeriodicity, nCompression, 0, Nothing)

      ' Each pass asks DateBarsAfter for a date 100 bars further back than requested. Any
      ' exception drops the count by one and retries. Example: with nNumBars 500, if offsets 600
      ' and 599 throw but 598 succeeds, nMaxBars becomes 498 and the function returns True.
      Do While nNumBars > 0
        Try
          dTemp = oTP.DateBarsAfter(dMarketDate, -(nNumBars + 100))
          ' nMaxBars is only written on success. If every count down to 1 fails, or nNumBars
          ' starts at 0 or below, the caller's value is kept.
          nMaxBars = nNumBars
          Exit Do
        Catch e
          nNumBars -= 1
        End Try
      Loop

      ' After a success nNumBars equals nMaxBars, so the result is True exactly when some count of
      ' at least 1 worked. Callers must read nMaxBars to learn whether the count was reduced.
      ValidateNumBars = (nNumBars >= 1) AndAlso (nNumBars <= nMaxBars)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  '********************************************************
  ' Purpose: provide directory selection functionality
  '********************************************************
  Public Function SelectDirectory(ByVal sDescription As String, _
                                  ByVal bAllowNewFolder As Boolean, _
                                  ByRef sPath As String) As Boolean
    Dim oFB As FolderBrowserDialog
    Dim bOK As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      oFB = New FolderBrowserDialog()
      oFB.Description = sDescription

      ' The start folder falls back from the path itself to its root, then to My Computer. For
      ' example, a missing D:\Data\Old on an existing D: drive opens at D:\.
      If Directory.Exists(sPath) Then
        oFB.SelectedPath = sPath
      ElseIf Directory.Exists(Path.GetPathRoot(sPath)) Then
        oFB.SelectedPath = Path.GetPathRoot(sPath)
      Else
        oFB.RootFolder = Environment.SpecialFolder.MyComputer
      End If
      oFB.ShowNewFolderButton = bAllowNewFolder
      bOK = oFB.ShowDialog() = DialogResult.OK
      ' sPath is left unchanged on cancel, so the caller keeps its previous value.
      If bOK Then sPath = oFB.SelectedPath
      oFB.Dispose()

      Return bOK
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '**********************************************************************
  ' Purpose: present dialog to user, and return map name chosen
  '**********************************************************************
  Public Function OpenFileDialog() As String
    Dim oFD As OpenFileDialog
    Dim sFileName As String
    Dim sNativeInfo As String = String.Empty

    Try
      oFD = New OpenFileDialog()
      oFD.DefaultExt = "vtp"
      ' The filter takes the "description|pattern" form, with the extension passed to TL for both
      ' placeholders.
      oFD.Filter = TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")
      oFD.InitialDirectory = AppPath & "\PROFILES"
      ' FileName is cleared first and ShowDialog's result is ignored, so a cancelled dialog
      ' returns an empty string. CheckFileExists ensures an accepted name points to an existing
      ' file.
      oFD.FileName = ""
      oFD.Title = TL("Open Map")
      oFD.CheckFileExists = True
      oFD.CheckPathExists = True
      oFD.ShowReadOnly = False
      oFD.ShowDialog()
      sFileName = oFD.FileName
      oFD.Dispose()
      oFD = Nothing
      Return sFileName
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Brings one symbol database to the current version. A missing Version table is first created
  ''' with "2009". The first Number row is then compared case-insensitively with
  ''' CUR_VT_SYM32_VERSION: a match returns at once, otherwise UpgradeVTTablesPR2009R1 runs. An
  ''' empty Version table leads to no upgrade.
  ''' </summary>
  Private Sub UpgradeVTDataBase(ByVal oConn As ADODB.Connection)

    Dim oRS As New ADODB.Recordset
    Dim sVTSymVersion As String
    Dim sSQL As String

    If Not ADOTableExits(oConn, "Version") Then
      AddVersionTableADO(oConn, "2009")
    End If
    sSQL = "SELECT NUMBER FROM [Version]"
    ' A forward-only, read-only cursor is enough because only the first row is read.
    oRS.Open(sSQL, oConn, ADODB.CursorTypeEnum.adOpenForwardOnly, ADODB.LockTypeEnum.adLockReadOnly)

    If Not oRS.EOF Then

      sVTSymVersion = oRS.Fields("Number").Value
      If StrComp(sVTSymVersion, CUR_VT_SYM32_VERSION, CompareMethod.Text) = 0 Then
        Exit Sub
      End If

      UpgradeVTTablesPR2009R1(oConn)
    End If
    oRS.Close()

  End Sub
  ''' <summary>
  ''' Walks the ADOX catalog bound to the open connection and matches names case-insensitively, so
  ''' "version" finds a table named "Version".
  ''' </summary>
  Private Function ADOTableExits(ByVal oConn As ADODB.Connection, ByVal sName As String) As Boolean

    Dim oCATDb As New ADOX.Catalog
    Dim oTBL As ADOX.Table

    oCATDb.ActiveConnection = oConn
    For Each oTBL In oCATDb.Tables
      If StrComp(oTBL.Name, sName, CompareMethod.Text) = 0 Then
        Return True
      End If
    Next
    oTBL = Nothing
    oCATDb = Nothing
    Return False

  End Function

  Public Sub UpgradeVTListsDatabases()

    Dim i As Integer
    Dim oConn As ADODB.Connection
    Dim sConn As String
    Dim asSubDirs() As String
    Dim sNativeInfo As String = String.Empty

    Try
      oConn = New ADODB.Connection
      sConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
      ' Every immediate subfolder of AppPath\Lists is treated as a list holding Symbols32.vtd,
      ' opened with the Jet 4.0 provider. If the Lists folder is missing, GetDirectories throws
      ' and the filtered handler decides.
      asSubDirs = IO.Directory.GetDirectories(AppPath & "\Lists\")
      'do not upgrade the ZZ List
      masVTListTables = New String() {"Stocks", "Indexes", "Funds_AL", "Funds_MZ", "Futures"}
      ' masVTListTables holds the table names only while the loop runs and is reset to an empty
      ' array after it. One connection is reused, opened and closed once per folder.
      oConn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
      For i = 0 To asSubDirs.Length - 1
        ' ToUpper makes the test case-insensitive, and any folder whose name ends in ZZ is
        ' skipped, not only one named ZZ.
        If asSubDirs(i).ToUpper.EndsWith("ZZ") = False Then
          oConn.Open(sConn & asSubDirs(i) & "\Symbols32.vtd")
          UpgradeVTDataBase(oConn)
          oConn.Close()
        End If
      Next
      oConn = Nothing
      masVTListTables = New String() {}
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub


  '***********************************************************************
  ' Returns the Ratio which tPrevValue and tCurrentValue should be
  ' weighted for a given point in time in their life.
  ' We use this to properly build current bar from previous more granular
  ' tradeperiod
  ' dOpen are TradePeriod UTC start time
  ' dDateLastTrade is the timestamp of the current time tick
  ' if dDateLastTrade > dOpen this function returns the ratio between tCurrentValue and tPrevValue
  '
  ' The intent of this function is to generate a synthetic trace of
  ' floating point values based on the time since the last value began.
  '***********************************************************************
  Public Shared Function CalculateTimeRatio(ByVal oTP As INSTradePeriodPC, _
                                            ByVal dOpen As Date, _
                                            ByVal dDateLastTrade As Date, _
                                            ByVal fPrevValue As Single, _
                                            ByVal fCurrentValue As Single) As Single

    Dim nDuration As Double
    Dim dTemp As Date, tPeriodDuration As TimeSpan
    Dim sNativeInfo As String = String.Empty

    Try
      ' Outside the session the weight is 1, so fCurrentValue is returned unchanged.
      If oTP.InSession(dDateLastTrade) Then    ' If the trade time is within the session.
        ' The bar length is the smaller of the bar starting at dOpen and the bar before it, both
        ' measured through the trade period's own calendar.
        dTemp = oTP.DateBarsAfter(dOpen, 1)
        tPeriodDuration = dTemp.Subtract(dOpen)

        dTemp = oTP.DateBarsAfter(dOpen, -1)
        Dim tPreviousBarPeriodDuration As TimeSpan = dOpen.Subtract(dTemp)
        If (tPreviousBarPeriodDuration < tPeriodDuration) Then
          tPeriodDuration = tPreviousBarPeriodDuration
        End If

        ' Example: with 60-minute bars, dOpen 10:00 and a last trade at 10:15, the weight is 900 /
        ' 3600 = 0.25, giving 0.25 of fCurrentValue plus 0.75 of fPrevValue. A trade before dOpen
        ' clamps to fPrevValue, and one past the bar end clamps to fCurrentValue.
        nDuration = dDateLastTrade.Subtract(dOpen).TotalSeconds / tPeriodDuration.TotalSeconds
        If nDuration < 0.0 Then
          nDuration = 0
        ElseIf nDuration > 1.0 Then
          nDuration = 1.0
        End If
      Else
        nDuration = 1.0
      End If
      Return CSng((fCurrentValue * nDuration) + (fPrevValue * (1.0 - nDuration)))
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Function GenerateGroupSignalVB6(ByVal nVoteMethod As enuGroupVotingMethod, ByVal fVotePct As Single, ByVal nNumSources As Integer, ByVal nNumLongs As Integer, ByVal nNumShorts As Integer) As enuSignals
    ' Return Nothing, if neither value is above the minimum.
    ' Return resulting group signal.
    Dim sNativeInfo As String = String.Empty

    ' The Integer from GenerateGroupSignal is converted to enuSignals. 0 is returned for no
    ' signal, including when the handler catches.
    Try
      Return GenerateGroupSignal(nVoteMethod, fVotePct, nNumSources, nNumLongs, nNumShorts)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Shared Function GenerateGroupSignal(ByVal nVoteMethod As ZenveLor.enuGroupVotingMethod, ByVal fVotePct As Single, ByVal nNumSources As Integer, ByVal nNumLongs As Integer, ByVal nNumShorts As Integer) As Integer
    ' Return Nothing, if neither value is above the minimum.
    ' Return resulting group signal.

    Dim fNeedPct As Single, fTotalCount As Single
    Dim sNativeInfo As String = String.Empty

    Try
      ' 0 is the no-signal result and stays in place for every Exit Function below.
      GenerateGroupSignal = 0
      ' If a single value is given for both signals, no group signal can occur.
      If (nNumSources = 0) Or ((nNumLongs = 0) And (nNumShorts = 0)) Then
        Exit Function
      End If
      ' Majority divides by the sources that voted and needs just over half. All and Percentage
      ' divide by every source, so abstaining sources count against the vote. fVotePct is compared
      ' directly with a ratio, so it is a fraction such as 0.6.
      Select Case nVoteMethod
        Case ZenveLor.enuGroupVotingMethod.enuMajority
          fNeedPct = 0.501
          fTotalCount = nNumLongs + nNumShorts
        Case ZenveLor.enuGroupVotingMethod.enuAll
          fNeedPct = 1.0
          fTotalCount = nNumSources
        Case ZenveLor.enuGroupVotingMethod.enuPercentage
          fNeedPct = fVotePct
          fTotalCount = nNumSources
        Case Else
          Exit Function
      End Select

      ' Example with 10 sources, 6 longs and 2 shorts. Majority gives 6/8 = 0.75 >= 0.501, so
      ' Long. All gives 6/10 < 1.0, so 0. Percentage with fVotePct 0.5 gives 0.6, so Long. Equal
      ' long and short counts always give 0.
      If (nNumLongs > nNumShorts) Then
        If ((nNumLongs > 0) And ((nNumLongs / fTotalCount) >= fNeedPct)) Then
          Return ZenveLor.enuSignals.enuSignalsLong
        Else
          Exit Function
        End If
      ElseIf (nNumShorts > nNumLongs) Then
        If ((nNumShorts > 0) And ((nNumShorts / fTotalCount) >= fNeedPct)) Then
          Return ZenveLor.enuSignals.enuSignalsShort
        Else
          Exit Function
        End If
      Else
        Exit Function
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
  '2014.03.28 changed code for 11.2 to use enum for dataservice
  Public Function GetDataSourceId(ByVal sServiceId As String) As String
    Dim sNativeInfo As String = String.Empty

    Try
      ' A new CPlugins is created on each call only to ask whether the id belongs to an intraday
      ' service.
      Dim oPlugins As New CPlugins
      ' Every intraday plugin service reports the single id "Dalriza". Other ids pass through
      ' unchanged.
      If oPlugins.Intraday(sServiceId) Then
        Return "Dalriza"
      Else
        Return sServiceId
      End If
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function
  Public Function DataSourceIdToName(ByVal nDataSourceId As Integer) As String
    Dim sNativeInfo As String = String.Empty

    Try
      Select Case nDataSourceId
        Case 1001
          Return "TC2000"
        Case 1002
          Return "AIQ"
        Case 1003
          Return "CSV"
        Case 1010 'for futures data provided by Logical Information Machines
          Return "OMNIDATA"
        ' Any id not listed, including 0, maps to "Dalriza".
        Case Else
          Return "Dalriza"
      End Select
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function
  '*********************************************************************
  ' Purpose: translate enum for bad ticks filter, return friendly string
  '*********************************************************************
  Public Function BadTicksFilterString(ByVal nBadTicksFilter As enuBadTicksFilter) As String
    Dim sNativeInfo As String = String.Empty

    Try
      ' Drops the first three characters of the member name, so a member named enuSomething yields
      ' "Something". A value with no defined name converts to its digits, and one shorter than
      ' three characters makes Substring throw.
      Return nBadTicksFilter.ToString.Substring(3)
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  Public Sub LoadAllTimeFrames(ByRef oIni As CIni)

    Dim oPeriodTmp() As CPeriod
    Dim nIndex As Integer
    Dim bMissing As Boolean
    Dim nKeyIndex As Integer
    Dim nNumKeys As Integer
    Dim nCnt As Integer
    Dim sNativeInfo As String = String.Empty

    Try
      nCnt = 0
      ' Every entry is built into oPeriodTmp before moTimeFrames is touched. A missing or zero
      ' count gives an empty array, since ReDim to -1 has no elements.
      nNumKeys = oIni.LoadData("Timeframes", "NumTimeframes", 0S)
      ReDim oPeriodTmp(nNumKeys - 1)
      For nIndex = 0 To nNumKeys - 1
        oPeriodTmp(nIndex) = New CPeriod(oIni.LoadData("Timeframes", "Periodicity_" & nIndex, -100), _
                                         oIni.LoadData("Timeframes", "Compression_" & nIndex, 1S), _
                                         oIni.LoadData("Timeframes", "BasePeriodicity_" & nIndex, -100), _
                                         oIni.LoadData("Timeframes", "BaseCompression_" & nIndex, 1S), _
                                         oIni.LoadData("Timeframes", "Parameters_" & nIndex, ""))
        ' Voting_n and Patterns_n default to False, so analysis stays off for entries that lack
        ' those keys.
        oPeriodTmp(nIndex).AnalyzeStrategies = oIni.LoadData("Timeframes", "Voting_" & nIndex, False)
        oPeriodTmp(nIndex).AnalyzePatterns = oIni.LoadData("Timeframes", "Patterns_" & nIndex, False)
      Next
      ' The removed list is rebuilt on every call and reports only entries dropped since the
      ' previous load. On the first load it stays empty.
      ReDim msRemovedTimeFrames(-1)
      If Not moTimeFrames Is Nothing Then
        ReDim msRemovedTimeFrames(moTimeFrames.Count - 1)
        For nIndex = 0 To moTimeFrames.Count - 1
          bMissing = True
          For nKeyIndex = 0 To nNumKeys - 1
            ' An old timeframe counts as removed when no new CPeriod has the same Key. Its
            ' translated short description, not its key, is recorded.
            If moTimeFrames.Keys(nIndex) = oPeriodTmp(nKeyIndex).Key Then
              bMissing = False
              Exit For
            End If
          Next
          If bMissing Then
            msRemovedTimeFrames(nCnt) = moTimeFrames.Values(nIndex).XShortDescriptionTL
            nCnt += 1
          End If
        Next
        ' Trims the array to the entries found; with none removed this leaves an empty array.
        ReDim Preserve msRemovedTimeFrames(0 To nCnt - 1)
      Else
        moTimeFrames = New SortedList(Of String, CPeriod)(nNumKeys, StringComparer.CurrentCultureIgnoreCase)
      End If
      ' The existing list is cleared and refilled rather than replaced, so the same instance and
      ' comparer stay in use. A duplicate Key makes Add throw, and the filtered handler decides.
      moTimeFrames.Clear()
      For nIndex = 0 To nNumKeys - 1
        moTimeFrames.Add(oPeriodTmp(nIndex).Key, oPeriodTmp(nIndex))
      Next
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  <CLSCompliant(False)> Public Sub LoadAllGroups(ByRef oDb As dao.Database)

    Dim nIndex As Integer
    Dim bMissing As Boolean
    Dim nCnt As Integer
    Dim oRS As dao.Recordset
    Dim sSQL As String
    Dim sGrp As String
    Dim nRecs As Integer
    Dim sNativeInfo As String = String.Empty

    Try

      ' If the focus list has no rows, the method returns before touching moGroups or
      ' msRemovedGroups, so both keep their previous contents.
      sSQL = "SELECT DISTINCT [NVIndustry] FROM [FocusList]"
      oRS = oDb.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenSnapshot)
      If oRS.EOF Then
        oRS.Close()
        Exit Sub
      End If
      ' MoveLast comes before RecordCount because a DAO snapshot counts only the rows visited so
      ' far.
      oRS.MoveLast()
      nRecs = oRS.RecordCount
      oRS.MoveFirst()

      ReDim msRemovedGroups(-1)
      If Not moGroups Is Nothing Then
        ReDim msRemovedGroups(moGroups.Count - 1)
        For nIndex = 0 To moGroups.Count - 1
          ' Each previously known group is looked up among the new distinct values, with the name
          ' passed through SQLFixup before being quoted in the criteria.
          oRS.FindFirst("[NVindustry] = '" + SQLFixup(moGroups(nIndex)) + "'")
          If oRS.NoMatch Then
            bMissing = True
          Else
            bMissing = False
          End If
          If bMissing Then
            msRemovedGroups(nCnt) = moGroups(nIndex)
            nCnt += 1
          End If
        Next
        ReDim Preserve msRemovedGroups(0 To nCnt - 1)
      Else
        ' On the first load the list is sized from the distinct row count. Blank names are skipped
        ' below, so it may end up holding fewer.
        moGroups = New List(Of String)(nRecs)
      End If

      moGroups.Clear()
      ' FindFirst moved the cursor, so it is returned to the first row before the copy loop.
      oRS.MoveFirst()
      For nIndex = 0 To nRecs - 1
        sGrp = CStr(ScreenForNull(oRS.Fields("NVIndustry").Value, ""))
        'A blank group name can't be added to the list, so it is skipped.
        If sGrp.Trim.Length <> 0 Then
          moGroups.Add(sGrp)
        End If
        oRS.MoveNext()
      Next

      oRS.Close()
      oRS = Nothing
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Function GetRemovedTimeframes() As String()
    Dim sNativeInfo As String = String.Empty

    Try
      ' Never returns Nothing: before LoadAllTimeFrames has run, the field becomes an empty array.
      ' The field's own array is returned, so callers share it.
      If msRemovedTimeFrames Is Nothing Then
        ReDim msRemovedTimeFrames(-1)
      End If
      Return msRemovedTimeFrames
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function
  Public Function GetRemovedGroups() As String()
    Dim sNativeInfo As String = String.Empty

    Try
      ' Same rule as GetRemovedTimeframes: an unset field becomes an empty array, and the shared
      ' array itself is returned.
      If msRemovedGroups Is Nothing Then
        ReDim msRemovedGroups(-1)
      End If
      Return msRemovedGroups
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

End Class
