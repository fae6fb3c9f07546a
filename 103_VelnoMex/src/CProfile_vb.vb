' Builds DAO/Jet SQL fragments that copy per-period statistics into FocusList columns, works out
' backtest dates from trade-period objects, and loads or saves profile settings through the INI
' object held in moIni. GetUpdateStatsSQL walks FocusList's fields and emits one assignment per
' matching field, adding the signal-percentage expression built by GetMasterSignalCount_SQL.
' CreateDefaultParameters declares the par-prefixed names those assignments use when query
' parameters are requested. The settings methods need SetProfileIni to have installed moIni first,
' and MakeBTDate reads the update period and nLenFT that LoadTestSettings stores. Exceptions
' accepted by the native-exception filter are logged, and the method then returns its type's
' default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class CProfile
  Implements IDisposable, IWorld

  ''' <summary>
  ''' Returns a list of "FocusList.&lt;field&gt; = &lt;source&gt;, " assignments, each ending in ",
  ''' ", so the caller must trim the final separator. Only fields whose base name appears in the
  ''' known list, SigRunDate, or SignalPercentage (when bSignalPercent is set) produce output.
  ''' </summary>
  Public Function GetUpdateStatsSQL(ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short, _
                                    ByVal sPrefixTable As String, _
                                    ByVal bPCFields As Boolean, _
                                    ByVal bQueryParameter As Boolean, _
                                    ByVal bSignalPercent As Boolean, _
                                    ByVal bDSS As Boolean) As String

    Dim sNativeException As String = String.Empty

    Dim nIndex As Integer
    Dim nFieldPeriodicity As enuPeriodicity
    Dim nFieldCompression As Short
    Dim sFieldName As String
    Dim sFieldString As String
    Dim sDaoFocus As String
    Dim sTempSQL As String
    Dim dbConfig As dao.Database
    Dim rs As dao.Recordset

    Try
      ' Names are pipe-delimited so the InStr test at the match below hits whole names only:
      ' "|BT|" is not found inside "|BTHR|".
      sFieldString = "|SIG|ADV|BARS|SIGTYPE|ADVISORCUTOFF|STRATEGY|BTHR|BTAPR|BTPROFPCT|BTNL|BTNS|BTNT|BTPL|BTPS|BTPT|BTZS|BTTDAYS|FTHR|FTAPR|FTPROFPCT|FTNL|FTNS|FTNT|FTPL|FTPS|FTPT|FTZS|FTTDAYS|ATR|BPY|"
      ' The two branches follow the same DSS split as CreateDefaultParameters, so each referenced
      ' par-name is declared there.
      If Not bDSS Then
        sFieldString = sFieldString & "GSIG|GSIGCOUNT|FULCRUM|PAT|PNAME|STR|PD|"
      Else
        sFieldString = sFieldString & "DSSRANK|"
      End If

      For nIndex = 0 To goGlobals.gdbProfile.TableDefs("FocusList").Fields.Count - 1
        sFieldName = goGlobals.gdbProfile.TableDefs("FocusList").Fields(nIndex).Name
        ' DeductPrefix splits the column name into periodicity, compression and base name; the
        ' next condition treats a base name equal to the full name as an unprefixed column.
        Call CPeriod.DeductPrefix(sFieldName, nFieldPeriodicity, nFieldCompression, sDaoFocus)
        ' Prefixed columns are kept only when they belong to the requested periodicity and
        ' compression; unprefixed columns are always kept.
        If ((sDaoFocus <> sFieldName) And (nFieldPeriodicity = nPeriodicity) And (nFieldCompression = nCompression)) Or (sDaoFocus = sFieldName) Then
          If InStr(sFieldString, "|" & UCase(sDaoFocus) & "|") > 0 Then
            ' The source column is the prefixed name when bPCFields is set and the base name
            ' otherwise, with "par" in front for query parameters. For example, with prefix "S.",
            ' base SIG and both flags off, this gives "FocusList.<field> = S.[SIG], ".
            sTempSQL = sTempSQL & "FocusList." & sFieldName & " = " & sPrefixTable & "[" & IIf(bQueryParameter, "par", "") & IIf(bPCFields, sFieldName, sDaoFocus) & "], "
          End If
          ' SigRunDate is not in the name list, so it is added here and always uses its plain
          ' name, even when bPCFields is set.
          If UCase(sFieldName) = "SIGRUNDATE" Then
            sTempSQL = sTempSQL & "FocusList.SigRunDate = " & sPrefixTable & "[" & IIf(bQueryParameter, "par", "") & "SigRunDate], "
          End If
          ' The configuration database is opened and closed again for each matching
          ' SignalPercentage column.
          If (bSignalPercent And (UCase(sDaoFocus) = "SIGNALPERCENTAGE")) Then
            dbConfig = goDBEngine.OpenDatabase(goProfile.ConfigurationDatabase(), True)
            With dbConfig
              ' Picks class 'S' rows whose SymbolType-prefixed FL or FLEasy value is positive.
              ' Each row's "field" value names a FocusList column that takes part in the vote.
              rs = .OpenRecordset("SELECT * FROM columns WHERE (" + SymbolType + "FL > 0 OR " + SymbolType + "FLEasy > 0) and Class = 'S' ", dao.RecordsetTypeEnum.dbOpenDynaset)
              ' The recordset must still be open while GetMasterSignalCount_SQL walks it, so it is
              ' closed only after this call.
              sTempSQL = sTempSQL & GetMasterSignalCount_SQL(nPeriodicity, nCompression, sPrefixTable, rs, bQueryParameter) & ", "
              rs.Close()
              .Close()
            End With
          End If
        End If
      Next nIndex

      GetUpdateStatsSQL = sTempSQL

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Function

  ''' <summary>
  ''' Runs one unconditioned UPDATE per goVote period, so every FocusList row's SignalPercentage is
  ''' recomputed from the columns named in rsSignals.
  ''' </summary>
  Private Sub SetMasterSignalCount(ByVal rsSignals As dao.Recordset)

    Dim oPeriod As CPeriod
    Dim sSQL As String
    Dim sCheckField As String
    Dim tdfFocusList As dao.TableDef
    Dim nIndex As Integer

    tdfFocusList = goGlobals.gdbProfile.TableDefs("focuslist")
    ' DAO raises an error on MoveFirst over an empty recordset, hence the RecordCount guard.
    If rsSignals.RecordCount > 0 Then rsSignals.MoveFirst()
    For nIndex = 0 To goVote.NumPeriods - 1
      oPeriod = goVote(nIndex)
      sCheckField = "SignalPercentage"
      If DAOFieldExists(tdfFocusList, sCheckField) Then
        sSQL = "UPDATE FocusList SET "
        ' With bQueryParameter False and prefix "FocusList.", the expression compares against the
        ' table's own [Sig] column.
        sSQL = sSQL & GetMasterSignalCount_SQL(oPeriod.Periodicity, oPeriod.Compression, "FocusList.", rsSignals, False)
        goGlobals.gdbProfile.Execute(sSQL)
      End If
    Next nIndex

  End Sub

  ''' <summary>
  ''' Produces "[FocusList].SignalPercentage=Fix(100.0*(A + B1 + ... + Bn)/(1+n))". A is 1 when the
  ''' row's own Sig is any listed signal code. Each Bi is 1 when column i and Sig both fall in
  ''' {-1,-3,-5,-8}, or both fall in {-2,-4,-6,-9}. Example: Sig -1, column 1 = -3, column 2 = -2
  ''' gives A=1, B1=1, B2=0, so Fix(100*2/3) = 66.
  ''' </summary>
  <System.CLSCompliant(False)> _
  Public Function GetMasterSignalCount_SQL(ByVal nPeriodicity As enuPeriodicity, _
                                           ByVal nCompression As Short, _
                                           ByVal sPrefixTable As String, _
                                           ByVal rsSignals As dao.Recordset, _
                                           ByVal bQueryParameter As Boolean) As String

    Dim sNativeException As String = String.Empty

    Try
      Dim sSigStringField As String
      Dim sSigStringValue As String
      Dim sSelectStr As String

      ' Query-parameter mode compares against the declared parSIG; otherwise it uses the prefixed
      ' [Sig] column.
      sSigStringField = IIf(bQueryParameter, "parSIG", sPrefixTable & "[Sig]")
      sSelectStr = "[FocusList].SignalPercentage=Fix(100.0*(IIf(" & sSigStringField & " IN (-1, -2, -3, -4, -5, -6, -8, -9), 1, 0) + "
      If rsSignals.RecordCount > 0 Then
        rsSignals.MoveFirst()
        While Not rsSignals.EOF
          ' The trimmed "field" value is placed inside brackets as a FocusList column name.
          sSigStringValue = Trim(CStr(rsSignals.Fields("field").Value))
          sSelectStr = sSelectStr & _
              "IIF(( (FocusList.[" & sSigStringValue & "] IN (-1, -3, -5, -8)) AND (" & sSigStringField & _
                " IN (-1, -3, -5, -8)) ) OR  ( " & _
                "(FocusList.[" & sSigStringValue & "] IN (-2, -4, -6, -9)) AND (" & sSigStringField & _
                " IN (-2, -4, -6, -9)) ), 1, 0) + "
          rsSignals.MoveNext()
        End While
      End If
      ' Left drops the trailing "+ " before the divisor is closed. After the loop has reached EOF,
      ' DAO's RecordCount covers every row, so n is exact. With no rows the result is
      ' Fix(100*A/1), which is 0 or 100.
      sSelectStr = Left(sSelectStr, Len(sSelectStr) - 2) & ")/(1+" & CStr(rsSignals.RecordCount) & "))"

      GetMasterSignalCount_SQL = sSelectStr

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Function

  ''' <summary>
  ''' Builds a Jet "PARAMETERS ...;" clause in which every entry but the last ends with ", " and the
  ''' last ends with "; ", ready to be placed before a statement that uses these par names.
  ''' </summary>
  Private Function CreateDefaultParameters(ByVal bDSS As Boolean) As String

    Dim sTemp As String
    Dim nPrefix As String

    ' Despite its n prefix, this holds the string "[par" that opens each bracketed parameter name.
    nPrefix = "[par"

    sTemp = "PARAMETERS "
    sTemp = sTemp & nPrefix & "SIG] LONG, "
    sTemp = sTemp & nPrefix & "ADV] LONG, "
    sTemp = sTemp & nPrefix & "BARS] LONG, "
    sTemp = sTemp & nPrefix & "ATR] FLOAT, "
    sTemp = sTemp & nPrefix & "BPY] LONG, "
    sTemp = sTemp & nPrefix & "SIGTYPE] LONG, "
    sTemp = sTemp & nPrefix & "ADVISORCUTOFF] LONG, "
    sTemp = sTemp & nPrefix & "STRATEGY] TEXT, "
    sTemp = sTemp & nPrefix & "SIGRUNDATE] DATETIME, "
    sTemp = sTemp & nPrefix & "BTHR] LONG, "
    sTemp = sTemp & nPrefix & "BTAPR] LONG, "
    sTemp = sTemp & nPrefix & "BTPROFPCT] LONG, "
    sTemp = sTemp & nPrefix & "BTTDAYS] LONG, "
    sTemp = sTemp & nPrefix & "BTNL] LONG, "
    sTemp = sTemp & nPrefix & "BTNS] LONG, "
    sTemp = sTemp & nPrefix & "BTNT] LONG, "
    sTemp = sTemp & nPrefix & "BTPL] LONG, "
    sTemp = sTemp & nPrefix & "BTPS] LONG, "
    sTemp = sTemp & nPrefix & "BTPT] LONG, "
    sTemp = sTemp & nPrefix & "BTZS] LONG, "
    sTemp = sTemp & nPrefix & "FTHR] LONG, "
    sTemp = sTemp & nPrefix & "FTAPR] LONG, "
    sTemp = sTemp & nPrefix & "FTPROFPCT] LONG, "
    sTemp = sTemp & nPrefix & "FTTDAYS] LONG, "
    sTemp = sTemp & nPrefix & "FTNL] LONG, "
    sTemp = sTemp & nPrefix & "FTNS] LONG, "
    sTemp = sTemp & nPrefix & "FTNT] LONG, "
    sTemp = sTemp & nPrefix & "FTPL] LONG, "
    sTemp = sTemp & nPrefix & "FTPS] LONG, "
    sTemp = sTemp & nPrefix & "FTPT] LONG, "
    sTemp = sTemp & nPrefix & "FTZS] LONG, "
    If Not bDSS Then
      sTemp = sTemp & nPrefix & "PAT] TEXT, "
      sTemp = sTemp & nPrefix & "PNAME] TEXT, "
      sTemp = sTemp & nPrefix & "PD] LONG, "
      sTemp = sTemp & nPrefix & "STR] LONG, "
      sTemp = sTemp & nPrefix & "GSIG] LONG, "
      sTemp = sTemp & nPrefix & "GSIGCOUNT] FLOAT, "
      sTemp = sTemp & nPrefix & "FULCRUM] LONG; "
    Else
      sTemp = sTemp & nPrefix & "DSSRANK] LONG; "
    End If

    CreateDefaultParameters = sTemp

  End Function

  ''' <summary>
  ''' Disposes any INI object already held before taking the new one, so CProfile owns whatever is
  ''' passed in.
  ''' </summary>
  Public Sub SetProfileIni(ByVal oProfileIni As CIni)

    Dim sNativeException As String = String.Empty

    Try
      If Not moIni Is Nothing Then
        moIni.Dispose()
      End If
      moIni = oProfileIni

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Sub

  ''' <summary>
  ''' Steps back nLenFT bars from the market date on oTP's bar grid, then converts the result to a
  ''' trade date of the update period. Example: with nLenFT = 5 and a valid market date, the end is
  ''' DateBarsAfter(date, -5). When nLenFT is 0 or the date is not a valid bar, the market date is
  ''' used unchanged.
  ''' </summary>
  Public Function CalculateBTEndDate(ByVal oTP As INSTradePeriodPC, ByVal dMarketDate As Date, ByVal nUpdatePeriodicity As enuPeriodicity, ByVal nUpdateCompression As Short, ByVal nLenFT As Integer) As Date

    Dim sNativeException As String = String.Empty

    Try
      Dim dBTEnd As Date
      Dim oTP_Update As INSTradePeriodPC

      ' With no trade period given, the profile's minimum periodicity and compression supply one.
      If oTP Is Nothing Then oTP = goTradePeriodMgr(Me.mnMinPeriodicity, Me.mnMinCompression)

      If nLenFT <> 0 Then
        If oTP.IsValidDate(dMarketDate) Then
          dBTEnd = oTP.DateBarsAfter(dMarketDate, 0 - nLenFT)
        Else
          dBTEnd = dMarketDate
        End If
      Else
        dBTEnd = dMarketDate
      End If

      ' Same symbol, country and exchange, but at the update period in the system time zone, so
      ' the returned date lines up with update bars.
      oTP_Update = goTradePeriodMgr.GetReference(oTP.Symbol, oTP.Country, oTP.Exchange, nUpdatePeriodicity, nUpdateCompression, enuNSTimeZone.enuTZSystem, Nothing)
      dBTEnd = oTP_Update.MakeTradeDate(dBTEnd)
      CalculateBTEndDate = dBTEnd

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Function

  ''' <summary>
  ''' Returns the date one bar after dPrevBTDate on the update-period grid.
  ''' </summary>
  Public Function NextBTDate(ByVal dPrevBTDate As Date) As Date

    Dim sNativeException As String = String.Empty

    Dim dNextDate As Date
    Dim dBTEndDate As Date

    Try
      With goTradePeriodMgr(Me.mnUpdatePeriodicity, Me.mnUpdateCompression)
        ' Only dates that are not valid bar dates go through GetDateBounds before the one-bar
        ' step.
        If Not .IsValidDate(dPrevBTDate) Then .GetDateBounds(dPrevBTDate, dBTEndDate)
        dNextDate = .DateBarsAfter(dPrevBTDate, 1)
      End With

      NextBTDate = dNextDate

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Function

  ''' <summary>
  ''' Any date on or before 1/1/1970 is returned as 1/1/1970 without a trade-period lookup. Other
  ''' dates use the update period and nLenFT, which LoadTestSettings sets.
  ''' </summary>
  Public Function MakeBTDate(ByVal oTP As INSTradePeriodPC, ByVal dDate As Date) As Date

    Dim sNativeException As String = String.Empty

    Try
      If dDate <= #1/1/1970# Then
        MakeBTDate = #1/1/1970#
        Exit Function
      End If

      MakeBTDate = CalculateBTEndDate(oTP, dDate, Me.mnUpdatePeriodicity, Me.mnUpdateCompression, mtSettings.nLenFT)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Function

  ''' <summary>
  ''' Sets fixed analysis values first, then reads the "Time Periods", "Profit Calculation" and
  ''' "Analysis" INI sections into mtSettings, using the defaults shown when a key is missing.
  ''' </summary>
  Public Sub LoadTestSettings()

    Dim sNativeException As String = String.Empty

    Try
      ' Despite its b prefix, this is a Date used only as the swap temporary below.
      Dim bTemp As Date

      mtSettings.nPass = enuNeuralNetworkPass.enuAnalyze
      mtSettings.bOptimized = False
      mtSettings.dLastOptimized = #1/1/1998#
      mtSettings.nAnalyzedStrategies = enuAnalyzedStrategies.enuSpecified

      mtSettings.bFixedMarketDate = moIni.LoadData("Time Periods", "FixedMarketDate", False)
      ' The INI market date is read only when a fixed market date is enabled; otherwise 1/1/1998
      ' is stored.
      If mtSettings.bFixedMarketDate Then
        mtSettings.dMarketDate = moIni.LoadData("Time Periods", "MarketDate", #1/1/1998#)
      Else
        mtSettings.dMarketDate = #1/1/1998#
      End If
      mtSettings.dStatsDate = mtSettings.dMarketDate
      mtSettings.nLenBT = moIni.LoadData("Time Periods", "LenBT", 250)
      ' In lab-begin mode the forward-test length is forced to 0, so CalculateBTEndDate does not
      ' shift the backtest end.
      If goGlobals.LabModeBegin Then
        mtSettings.nLenFT = 0
      Else
        mtSettings.nLenFT = moIni.LoadData("Time Periods", "LenFT", 0)
      End If
      mtSettings.bFloatingBacktest = moIni.LoadData("Time Periods", "FloatingBacktest", True)
      mtSettings.bDynamicBacktest = moIni.LoadData("Time Periods", "DynamicBacktest", False)
      mtSettings.dBTFixedStartDate = moIni.LoadData("Time Periods", "FixedStartDate", #1/1/1998#)
      mtSettings.dBTFixedEndDate = moIni.LoadData("Time Periods", "FixedEndDate", #1/1/1998#)
      ' Keeps start on or before end: a start of 3/1 with an end of 1/1 is swapped to 1/1 through
      ' 3/1.
      If mtSettings.dBTFixedStartDate > mtSettings.dBTFixedEndDate Then
        bTemp = mtSettings.dBTFixedStartDate
        mtSettings.dBTFixedStartDate = mtSettings.dBTFixedEndDate
        mtSettings.dBTFixedEndDate = bTemp
      End If
      mtSettings.bFloatingForwadTest = moIni.LoadData("Time Periods", "FloatingForwardTest", True)
      mtSettings.dFTFixedStartDate = moIni.LoadData("Time Periods", "ForwardStartDate", #1/1/1998#)
      mtSettings.dFTFixedEndDate = moIni.LoadData("Time Periods", "ForwardEndDate", #1/1/1998#)
      If mtSettings.dFTFixedStartDate > mtSettings.dFTFixedEndDate Then
        bTemp = mtSettings.dFTFixedStartDate
        mtSettings.dFTFixedStartDate = mtSettings.dFTFixedEndDate
        mtSettings.dFTFixedEndDate = bTemp
      End If
      ' The update period goes into the member fields read by NextBTDate and MakeBTDate, and is
      ' also copied into mtSettings.
      mnUpdatePeriodicity = CType(moIni.LoadData("Time Periods", "UpdatePeriodicity", enuPeriodicity.enuPeriodDaily), enuPeriodicity)
      mnUpdateCompression = moIni.LoadData("Time Periods", "UpdateCompression", CShort(1))
      mtSettings.nUpdatePeriodicity = mnUpdatePeriodicity
      mtSettings.nUpdateCompression = mnUpdateCompression
      mtSettings.dBTEndDate = moIni.LoadData("Time Periods", "BTEndDate", #1/1/1998#)

      mtSettings.tCommissions.nCalculationMethod = CType(moIni.LoadData("Profit Calculation", "CalculationMethod", enuCalculationMethod.enuCalculationMethodNet), enuCalculationMethod)
      mtSettings.tCommissions.fSlippage = moIni.LoadData("Profit Calculation", "Slippage", 0.02F)
      mtSettings.tCommissions.fEntryCommission = moIni.LoadData("Profit Calculation", "EntryCommission", 0.01F)
      mtSettings.tCommissions.fExitCommission = moIni.LoadData("Profit Calculation", "ExitCommission", 0.01F)

      ' The same two keys are also read by LoadAnalysisSettings into member fields, so both stores
      ' hold the INI values.
      mtSettings.bAnalyzeFormingBars = moIni.LoadData("Analysis", "AnalyzeFormingBars", False)
      mtSettings.bAnalyzePriorBarCompletion = moIni.LoadData("Analysis", "AnalyzePriorBarCompletion", False)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Sub

  Public Sub LoadAnalysisSettings()

    Dim sNativeException As String = String.Empty

    Try
      mbAnalyzeFormingBars = moIni.LoadData("Analysis", "AnalyzeFormingBars", False)
      mbAnalyzePriorBarCompletion = moIni.LoadData("Analysis", "AnalyzePriorBarCompletion", False)
      ' When the key is missing, MAX_PROFILE_LEN is the default number of seconds.
      mnSecondsPriorBarCompletion = moIni.LoadData("Analysis", "SecondsPriorBarCompletion", MAX_PROFILE_LEN)
      ' And binds tighter than Or, so the default is True for RT mode, or for invalid mode when
      ' RunPortfolioSimulation is set.
      mbEnableDataForReports = moIni.LoadData("Analysis", "EnableDataForReports", mnProfileMode = enuProfileMode.enuRT Or mnProfileMode = enuProfileMode.enuInvalid And RunPortfolioSimulation)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Sub

  Public Sub LoadNTBPeriodSettings()

    Dim sNativeException As String = String.Empty

    Try
      ' Each calculation-price setting defaults to 1, and SaveNTBPeriodSettings writes back the
      ' same three keys.
      goGlobals.RenkoCalculationPrice = moIni.LoadData(PERIODSETTINGS_TABLE, "RenkoCalculationPrice", 1)
      goGlobals.RangeBarCalculationPrice = moIni.LoadData(PERIODSETTINGS_TABLE, "RangeBarCalculationPrice", 1)
      goGlobals.PFCalculationPrice = moIni.LoadData(PERIODSETTINGS_TABLE, "PFCalculationPrice", 1)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Sub

  ''' <summary>
  ''' Writes the three global calculation prices back under the keys LoadNTBPeriodSettings reads.
  ''' </summary>
  Public Sub SaveNTBPeriodSettings() Implements IWorld.SaveNTBPeriodsSettings

    Dim sNativeException As String = String.Empty

    Try
      moIni.SaveData(PERIODSETTINGS_TABLE, "RenkoCalculationPrice", goGlobals.RenkoCalculationPrice)
      moIni.SaveData(PERIODSETTINGS_TABLE, "RangeBarCalculationPrice", goGlobals.RangeBarCalculationPrice)
      moIni.SaveData(PERIODSETTINGS_TABLE, "PFCalculationPrice", goGlobals.PFCalculationPrice)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Sub

  ''' <summary>
  ''' Fills tSettings from the ETF-trader or group-trader section. ETF defaults sort by Weight and
  ''' turn on weighted voting and strategies on group symbols; group defaults sort by GCorr and turn
  ''' both off. Values stored in the INI override these defaults.
  ''' </summary>
  Public Sub LoadGroupTraderSettings(ByVal bETF As Boolean, ByRef tSettings As TypeGroupTraderSettings) Implements IWorld.LoadGroupTraderSettings

    Dim sNativeException As String = String.Empty

    Try
      Dim bProfile_RunStrategiesOnGroupSymbols As Boolean
      Dim bProfile_WeightedVoting As Boolean
      Dim sSortField As String
      Dim sSection As String

      If bETF Then
        sSection = PROFILE_SECT_ETFTRADER
        sSortField = "Weight"
        bProfile_RunStrategiesOnGroupSymbols = True
        bProfile_WeightedVoting = True
      Else
        sSection = PROFILE_SECT_GROUPTRADER
        sSortField = "GCorr"
        bProfile_RunStrategiesOnGroupSymbols = False
        bProfile_WeightedVoting = False
      End If

      tSettings.sSortField = moIni.LoadData(sSection, PROFILE_VOTING_ITEM_SORTFIELD, sSortField)
      tSettings.nTopCharts = moIni.LoadData(sSection, PROFILE_VOTING_ITEM_TOPCHARTS, 10)
      tSettings.nLoopBack = moIni.LoadData(sSection, PROFILE_VOTING_ITEM_LOOPBACK, 15)
      tSettings.nVotingMethod = CType(moIni.LoadData(sSection, PROFILE_VOTING_ITEM_METHOD, enuGroupVotingMethod.enuPercentage), enuGroupVotingMethod)
      tSettings.fPercentage = moIni.LoadData(sSection, PROFILE_VOTING_ITEM_PERCENT, 0.4F)
      tSettings.bAnalyzeAll = moIni.LoadData(sSection, PROFILE_VOTING_ITEM_ANALYZEALL, False)
      tSettings.bUseNewAndReinforced = moIni.LoadData(sSection, PROFILE_VOTING_ITEM_USENEW, True)
      tSettings.bWeightedVoting = moIni.LoadData(sSection, PROFILE_VOTING_WEIGHTED, bProfile_WeightedVoting)
      tSettings.bPlotGroupChart = moIni.LoadData(sSection, PROFILE_ITEM_PLOTGROUPCHART, True)
      tSettings.bFastPlotting = moIni.LoadData(sSection, PROFILE_ITEM_FASTPLOT, False)
      tSettings.bPlotMainSymbolOnly = moIni.LoadData(sSection, PROFILE_ITEM_PLOTMAINSYMBOLONLY, True)
      tSettings.bRunStrategiesOnGroupSymbols = moIni.LoadData(sSection, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, bProfile_RunStrategiesOnGroupSymbols)

      ' These correlation and strength keys are literal names rather than constants, and they are
      ' read from the same chosen section.
      tSettings.nCorrelationPeriods = moIni.LoadData(sSection, "CorrelationPeriods", 250)
      tSettings.nCorrelationEMAPeriods = moIni.LoadData(sSection, "CorrelationEMAPeriods", 14)
      tSettings.nCorrelationSecantPeriods = moIni.LoadData(sSection, "CorrelationSecantPeriods", 5)
      tSettings.nBetaCorrelationPeriods = moIni.LoadData(sSection, "BetaCorrelationPeriods", 21)
      tSettings.nRelativeStrengthPeriods = moIni.LoadData(sSection, "RelativeStrengthPeriods", 7)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
    End Try

  End Sub

End Class
