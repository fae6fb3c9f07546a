' Runs self-tests of the voting engine and reports results through ByRef counters. The tests cover
' strategy block settings and serialization, INI-style settings storage, the results data store
' and calculation objects. They also cover point-and-figure output, stops, VBA stops and systems,
' option position sets, margin, and trained model files. Each test adds to the caller's test and
' failure counters, so totals accumulate across calls; where a test reads bErrorOnFailure, that
' flag decides whether a failure raises or is only logged. Public tests wrap their work in a Try
' whose Catch filter hands native exception details to modOTError. Tests build their own data
' through CDP, IOTTesting data sets or profiles, and share the lazily created goIndiLib and the
' field i.
Imports System.IO
Imports System.Runtime.InteropServices
Imports VTIndi110
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Exposes the class to COM with a fixed class GUID and interface GUID, so a COM test harness can
''' create it and call its public members; changing either GUID breaks existing COM registrations of
''' the class.
''' </summary>
<ComClass("B6513C0B-7685-4629-BF24-D7923C9EDB24", "18764A85-EEAC-43F4-9739-45CDB69476CA")> _
Public Class CTesting

   Private Const BRIGHTRED As Long = &H80FF
   ''' <summary>
   ''' Seed for the unique IDs in TestStrategyBlock. On the first call it is 0, so it becomes a
   ''' random value from 0 to 10000: Rnd 0.4321 gives 4321. Each later call adds 1, so every block
   ''' tested by the same instance gets a different "MyUnID_" ID. If the random draw rounds to 0,
   ''' the next call sees 0 again and draws again. Several methods declare a local i that hides this
   ''' field.
   ''' </summary>
   Private i As Int32

   ''' <summary>
   ''' Counts one test and one failure when the focus-list rating nRating differs from the rating
   ''' the advisor computes for the last record of oDP. A mismatch throws after counting, so the
   ''' error message reaches the shared Catch.
   ''' </summary>
   Public Sub TestFLAdvisorRating(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, _
                                ByVal oDP As ZenveLor.CNSDPBase, _
                                ByVal oSymbol As ZenveLor.INSSymbol, _
                                ByVal nRating As Integer, _
                                ByVal oSignals As ZenveLor.CVotingSignalsBase)

      Dim sError As String = String.Empty

      Try

         ' The method returns without counting a test when there are no signals, no data or zero
         ' records, so lNumTests reflects only comparisons that could actually run.
         If Not oSignals Is Nothing Then
            If oDP Is Nothing Then Exit Sub
            If oDP.NumRec = 0 Then Exit Sub
         Else
            Exit Sub
         End If

         lNumTests += 1

         Dim nAdvRating As Integer
         ' Evaluates the advisor at record NumRec - 1, the newest bar, using the data's own
         ' periodicity and compression; with 250 records that is index 249.
         nAdvRating = CStrategyManager.DoAdvisor(oDP, oSignals, oSymbol, oDP.Periodicity, oDP.Compression, oDP.NumRec - 1, False)

         ' The failure counter is raised before the throw, so the count holds even though the
         ' throw abandons the rest of the method.
         If Not nAdvRating = nRating Then
            lNumFailed += 1
            Throw New Exception("The value of the focus list (" & nRating & ") for symbol " & oSignals.Symbol & " does not match the value of the advisor ( " & nAdvRating & ").")
         End If

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         ' This Catch runs only when FilterNativeException returns True for the exception, after
         ' the filter has filled sError with native details; any exception the filter rejects
         ' leaves the method and propagates to the caller. The same pattern closes every public
         ' test below.
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Checks that the strategy block named sBlock yields the expected long signal nSidSig and no
   ''' short signal at record nRec. One test is counted per call.
   ''' </summary>
   Public Sub TestSidVoteProbe(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, _
                  ByVal oDP As ZenveLor.CNSDPBase, _
                  ByVal nSidSig As ZenveLor.enuSignals, _
                  ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                  ByVal sBlock As String, _
                  ByVal nRec As Int32)

      Dim sError As String = String.Empty

      Try
         lNumTests += 1

         ' Replaces the local oSignals with the signals of the named block; because the parameter
         ' is ByVal, the caller's reference is unchanged.
         oSignals = oSignals.GetSignals(sBlock)
         Dim nBlkLong As enuSignals
         Dim nBlkShort As enuSignals

         ' GetBlockSignal fills nBlkLong and nBlkShort through ByRef arguments for the single
         ' record nRec.
         frmStrategyMain.GetBlockSignal(oDP, oSignals, nRec, nBlkLong, nBlkShort)


         ' A block holding both a long and a short on the same record is counted and thrown, so it
         ' is logged through the Catch instead of falling into the comparison below.
         If Not nBlkLong = enuSignals.enuSignalsNone And Not nBlkShort = enuSignals.enuSignalsNone Then
            lNumFailed = lNumFailed + 1
            Throw New Exception("A strategy block cannot have a long and a short at the same record.")
         Else
            ' Otherwise the test passes only when the long matches nSidSig and the short is empty.
            ' For example, nSidSig Long with long Long and short None passes; long None fails
            ' silently, without a throw.
            If Not nBlkLong = nSidSig Or Not nBlkShort = enuSignals.enuSignalsNone Then
               lNumFailed = lNumFailed + 1
            End If
         End If

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Creates every registered strategy block, runs TestStrategyBlock on each, then times four
   ''' passes over all blocks: fresh load, save, reload and delete, all against the shared Test.ots
   ''' file. The four passes must run in this order so that each load reads what the save pass wrote
   ''' and the delete pass cleans up last.
   ''' </summary>
   Public Sub TestStrategyBlocks(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByRef sResults As String)

      Dim sError As String = String.Empty

      Try

         Dim colStrategies As New SortedList
         Dim oStrat As ZenveLor.CStrategyBlockBase
         Dim dTimer As Double
         Dim sPath As String
         Dim sStratName As String
         ' Every block in the four timing passes reads and writes this one settings file, and
         ' TestStrategyBlock overwrites it from the template on each call.
         sPath = AppPath() & "\Strategies\Test.ots"
         Dim oDP As CDP = New CDP
         Dim oError As Object
         Dim lNumError As Integer

         Dim nNumDisposables As Integer

         nNumDisposables = VTVBA110.modGlobals.goIDE.NumNotifyObjects()

         ' One test is counted for the whole sweep; TestStrategyBlock counts its own steps per
         ' block.
         lNumTests += 1

         ' Create all strategy blocks
         CreateAllStrategyBlocks(colStrategies)
         ' An empty log line separates the creation timings from the per-phase timings that
         ' follow.
         modOTError.Log("")

         ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
         ' Test individual blocks
         For Each oStrat In colStrategies.Values
            ' Passes the type name, not the instance: TestStrategyBlock builds its own fresh block
            ' from that string, so the instance in colStrategies stays untouched for the timing
            ' passes. The shared CDP has no records.
            TestStrategyBlock(oStrat.GetType.ToString, bErrorOnFailure, lNumTests, lNumFailed, oDP, sResults)
         Next


         ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
         ' First, copy settings to new UniqueIDs so we accurately measure performance
         For Each oStrat In colStrategies.Values

            ' Captures the type name for the log lines before the UniqueID is changed.
            sStratName = oStrat.GetType.ToString
            ' Gives each block a new ID so the load below finds no saved settings and measures a
            ' first-time load. For a type name such as VTVotingEngine110.CBlockFilter,
            ' Substring(10) leaves "Engine110.CBlockFilter", which SafeTableName turns into a
            ' table-safe ID prefixed with "xxx". A type name shorter than 10 characters would make
            ' Substring throw.
            oStrat.UniqueID = "xxx" & SafeTableName(oStrat.GetType.ToString.Substring(10))
            ' Removes any settings already stored under the new ID, so the timed load below always
            ' starts from nothing.
            oStrat.DeleteSettings(sPath)

            ' The block is disposed and then used again by LoadSettings, so each block type must
            ' accept calls after Dispose.
            If TypeOf oStrat Is IDisposable Then
               CType(oStrat, IDisposable).Dispose()
            End If

            ' If we need to load an object from a settings file, we need to give it the OTD to load.
            dTimer = DateAndTime.Timer
            ' DateAndTime.Timer counts seconds since midnight, so a phase that crosses midnight
            ' logs a negative duration.
            oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")

            ' Logs a line such as "Load (new): <type><tab>: 0.123", with seconds to three
            ' decimals.
            modOTError.Log("Load (new): " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dTimer, "0.000"))

         Next oStrat

         modOTError.Log("")
         ' Saves every block under its new ID so that the reload pass reads real settings back.
         For Each oStrat In colStrategies.Values
            sStratName = oStrat.GetType.ToString
            dTimer = DateAndTime.Timer

            ' Save type settings
            oStrat.SaveSettings(sPath, False)

            modOTError.Log("Save: " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dTimer, "0.000"))

            If TypeOf oStrat Is IDisposable Then
               CType(oStrat, IDisposable).Dispose()
            End If

         Next oStrat

         modOTError.Log("")
         ' Reload pass: the same load call as the fresh-load pass, but now the settings written by
         ' the save pass exist.
         For Each oStrat In colStrategies.Values
            sStratName = oStrat.GetType.ToString
            dTimer = DateAndTime.Timer

            ' If we need to load an object from a settings file, we need to give it the OTD to load.
            oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")

            modOTError.Log("Load: " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dTimer, "0.000"))

         Next oStrat

         modOTError.Log("")
         ' Deletes the saved settings and disposes each block, leaving Test.ots without the "xxx"
         ' IDs.
         For Each oStrat In colStrategies.Values
            sStratName = oStrat.GetType.ToString
            dTimer = DateAndTime.Timer
            oStrat.DeleteSettings(sPath)

            modOTError.Log("Delete: " & sStratName & vbTab & ": " & Format(DateAndTime.Timer - dTimer, "0.000"))

            If TypeOf oStrat Is IDisposable Then
               CType(oStrat, IDisposable).Dispose()
            End If

         Next oStrat


      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Creates one instance of every strategy type registered in modSDK.gcolAllStrategyBlocks, logs
   ''' how long each creation takes, and collects the instances keyed by Name.
   ''' </summary>
   Private Sub CreateAllStrategyBlocks(ByVal colStrategies As SortedList)

      Dim dTimer As Double
      Dim oStrat As ZenveLor.CStrategyBlockBase
      Dim sStrategyType As String
      ' Iterates the collection's values, which are the type strings that CreateStrategyBlock
      ' accepts.
      For Each sStrategyType In modSDK.gcolAllStrategyBlocks.Values
         dTimer = DateAndTime.Timer
         oStrat = CVotingEngineLib.CreateStrategyBlock(sStrategyType)
         modOTError.Log("Creation: " & sStrategyType & vbTab & ": " & Format(DateAndTime.Timer - dTimer, "0.000"))

         ' CStrategyMain and CStrategyManager are left out of the collection. The CStrategyMain
         ' instance is disposed at once; the CStrategyManager instance is simply dropped.
         If Not TypeOf oStrat Is CStrategyMain AndAlso Not TypeOf oStrat Is CStrategyManager Then
            ' SortedList.Add throws on a duplicate or null key, so two blocks sharing a Name stop
            ' the whole sweep. The sorted keys also mean the later passes visit blocks in Name
            ' order.
            colStrategies.Add(oStrat.Name, oStrat)
         Else
            If TypeOf oStrat Is CStrategyMain Then
               CType(oStrat, CStrategyMain).Dispose()
            End If
         End If

      Next sStrategyType

   End Sub


   ''' <summary>
   ''' Runs a fixed lifecycle on a fresh block created from sProgID: metadata present, UniqueID
   ''' round trip, Dirty set on creation and cleared by LoadSettings, repeated delete,
   ''' load/save/dispose cycles that leave no extra tables, and binary serialization. It ends with
   ''' an Analyze call for the strategy main and manager names. Each check that fails raises error
   ''' STRAT_PROGID, which jumps to the Catch and skips the remaining steps for this block.
   ''' </summary>
   Public Sub TestStrategyBlock(ByVal sProgID As String, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByVal oDP As ZenveLor.COTDPBase, ByRef sResults As String)

      ' APPLICATION-SPECIFIC ERROR NUMBERS ONLY!
      Const STRAT_PROGID As Integer = -1

      Dim sError As String = String.Empty

      Try

         Dim nNumRecBefore As Integer
         Dim nNumRecAfter As Integer
         Dim oDB As CADOConnection
         ' A BinaryFormatter over a MemoryStream makes the serialization round trip, so the block
         ' type must be serializable.
         Dim oBinary As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
         Dim oSignals As ZenveLor.CVotingSignalsBase
         Dim oStrat As ZenveLor.CStrategyBlockBase
         Dim anSignals() As Int32 : ReDim anSignals(0)
         Dim aPeriodicities(0) As enuPeriodicity
         Dim aiSignalComp() As Int16
         Dim aiSignalStrength() As Int16

         Dim ms As New System.IO.MemoryStream

         ' The template copy, every settings call and the table count below all use this same
         ' file.
         Dim sPath As String = AppPath() & "\Strategies\Test.ots"

         ' This ADO connection is used only to count tables in Test.ots before and after the save
         ' cycles. The Data Source is the test file path appended at the end of the connection
         ' string.
         oDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath)

         Dim tAnalyze As New TypeAnalyzeSettings

         ' Makes each call's UniqueID distinct; see the field i for how the values are produced.
         If i = 0 Then
            Randomize()
            i = CType(10000 * Rnd(), Int32)
         Else
            i += 1
         End If

         ' FileCopy replaces Test.ots with the template on every call, so each block starts from
         ' the same settings file regardless of what earlier blocks left behind.
         FileCopy(AppPath() & "\Strategies\Template\Default.ots", sPath)

         oStrat = CVotingEngineLib.CreateStrategyBlock(sProgID)

         ' Basic test to make sure we can query settings
         lNumTests += 1

         ' Or evaluates all three lengths. Len of Nothing is 0, so a null Name, Description or
         ' LongDescription fails just like an empty one.
         If Len(oStrat.Name) = 0 Or Len(oStrat.Description) = 0 Or Len(oStrat.LongDescription) = 0 Then
            lNumFailed += 1
            Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "Name, Description, or LongDescription not set")
         End If

         ' Writes the UniqueID and reads it straight back; a block that ignores or rewrites the ID
         ' fails here.
         oStrat.UniqueID = "MyUnID_" & i.ToString
         If oStrat.UniqueID <> "MyUnID_" & i.ToString Then
            lNumFailed += 1
            Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "UniqueID cannot be set")
         End If

         lNumTests += 1

         ' A newly created block must report Dirty.
         If Not oStrat.Dirty Then
            lNumFailed += 1
            Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "Dirty should be set on creation.")
         End If

         ' The second argument is Nothing, unlike the later calls that pass sPath twice; after
         ' this load the block must no longer be Dirty.
         oStrat.LoadSettings(sPath, Nothing, AppPath() & "\Results\default.otr", "")

         If oStrat.Dirty Then
            lNumFailed += 1
            Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "LoadSettings does not reset the Dirty flag")
         End If

         ' Baseline table count, taken before any save by this block; the count after the
         ' save/delete cycle is compared against it.
         oDB.Open()
         nNumRecBefore = oDB.NumTables
         oDB.Close()

         lNumTests += 1

         ' Deleting twice in a row checks that DeleteSettings tolerates settings that are already
         ' gone.
         oStrat.DeleteSettings(sPath)
         oStrat.DeleteSettings(sPath)

         ' Disposing here and then loading again requires the block to stay usable after Dispose.
         If TypeOf oStrat Is IDisposable Then
            CType(oStrat, IDisposable).Dispose()
         End If

         lNumTests += 1

         ' Two load/save rounds with a Dispose between them exercise saving from both a fresh
         ' state and a reloaded state.
         oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
         oStrat.SaveSettings(sPath, False)
         If TypeOf oStrat Is IDisposable Then
            CType(oStrat, IDisposable).Dispose()
         End If
         oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
         oStrat.SaveSettings(sPath, False)

         ' After the final delete, the table count must not exceed the baseline. For example, 12
         ' tables before and 13 after means this block left a table behind.
         oStrat.DeleteSettings(sPath)
         oDB.Open()
         nNumRecAfter = oDB.NumTables
         oDB.Close()

         ' Equal or fewer tables pass; only growth counts as a failure.
         If nNumRecAfter > nNumRecBefore Then
            lNumFailed += 1
            Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "Not all tables/settings are removed properly!")
         End If

         ' Serializes the whole block, disposes it, and rebuilds it from the stream, so the
         ' rebuilt object must not depend on anything released by Dispose.
         oBinary.Serialize(ms, oStrat)
         If TypeOf oStrat Is IDisposable Then
            CType(oStrat, IDisposable).Dispose()
         End If
         oStrat = Nothing

         ' The stream must be rewound to 0, or Deserialize would start reading at the end of the
         ' data just written.
         ms.Position = 0

         oStrat = CType(oBinary.Deserialize(ms), CStrategyBlockBase)
         ms.Close()
         ' The deserialized block is required to report Dirty.
         If Not oStrat.Dirty Then
            lNumFailed += 1
            Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "LoadSettings does not reset the Dirty flag")
         End If

         ' Runs Analyze only when the block's Name equals one of these two strings; StrComp with
         ' CompareMethod.Text ignores case.
         If StrComp(oStrat.Name, "VTVotingEngine110.CStrategyMain", CompareMethod.Text) = 0 Or StrComp(oStrat.Name, "VTVotingEngine110.CStrategyManager", CompareMethod.Text) = 0 Then
            ' Requires the passed data to be a CNSDPBase and replaces it with daily data,
            ' compression 1, for the stock symbol "ZZZ".
            oDP = CType(oDP, CNSDPBase).GetDPEx("ZZZ", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, enuPeriodicity.enuPeriodDaily, 1)
            ' The backtest window ends ten days before now and spans 250 records; market and
            ' statistics dates are now, and the pass is set to analyze.
            tAnalyze.dBTEndDate = Now.AddDays(-10)
            tAnalyze.nLenBT = 250
            tAnalyze.dMarketDate = Now
            tAnalyze.dStatsDate = Now
            tAnalyze.nPass = enuNeuralNetworkPass.enuAnalyze
            oSignals = Nothing
            oStrat.LoadSettings(sPath, sPath, AppPath() & "\Results\default.otr", "")
            ' Analyze returns the signals through the ByRef oSignals, which was cleared first, so
            ' a Nothing afterwards means Analyze produced nothing.
            oStrat.Analyze(oDP, enuPeriodicity.enuPeriodDaily, 1, 0, 0, False, tAnalyze, Nothing, Nothing, oSignals, aiSignalComp, aiSignalStrength)
            If oSignals Is Nothing Then
               lNumFailed += 1
               Err.Raise(STRAT_PROGID, "TestBasicStrategyCalls: " & oStrat.GetType.ToString, "oStrategy.Analyze did not return a signals object!")
            End If
         End If

         oDB.Dispose()
         oDB = Nothing

         If TypeOf oStrat Is IDisposable Then
            CType(oStrat, IDisposable).Dispose()
         End If

         ' Appends this block's result to sResults. lNumFailed is the caller's running total, so
         ' once any earlier test has failed, every later block is also reported as failed.
         CheckForErrors("Strategy Block - " & oStrat.Name, lNumFailed, sResults)
      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Runs the settings-storage tests in a fixed order. First the concurrency check, then a 5 by 5
   ''' load/save run, then TestINIFunctions, which deletes items and sections and finally drops the
   ''' table. Two more load/save runs then rebuild data in the emptied store.
   ''' </summary>
   Public Sub TestINI(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

      Dim sError As String = String.Empty

      Try
         ' Counts one test; a mismatch adds a failure only when bErrorOnFailure is set.
         TestINIConcurrency(bErrorOnFailure, nNumTests, nNumFailed)

         ' Save & Load test
         TestINILoadSave(bErrorOnFailure, 5, 5, nNumTests, nNumFailed)
         ' Must follow the 5 by 5 run, because it deletes and copies the sections that run
         ' created.
         TestINIFunctions(bErrorOnFailure, nNumTests, nNumFailed)

         ' Report only typical human size tests
         Dim dTimer As Long
         dTimer = Now.Ticks
         ' These two runs write 1 section of 5 items and 1 section of 100 items into the table
         ' dropped just before.
         TestINILoadSave(bErrorOnFailure, 1, 5, nNumTests, nNumFailed)
         dTimer = Now.Ticks
         TestINILoadSave(bErrorOnFailure, 1, 100, nNumTests, nNumFailed)

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Writes through one CIni instance and reads through a second instance on the same file and
   ''' title, checking that the second instance sees the first one's save.
   ''' </summary>
   Private Sub TestINIConcurrency(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
      Dim oIni As VelnoMex.CIni
      Dim oIni2 As VelnoMex.CIni
      Dim nGoBack As Integer

      nNumTests += 1

      oIni = New VelnoMex.CIni(AppPath() & "\TestIni.otd", "Test")
      ' Reads the stored counter, with 0 when it is missing.
      nGoBack = oIni.LoadData("Test", "Test", 0)
      ' Advances the counter and wraps it at 1000: 0 becomes 1, and 999 becomes 0. Each run
      ' therefore writes a value different from the previous run's value.
      nGoBack = (nGoBack + 1) Mod 1000
      oIni.SaveData("Test", "Test", nGoBack)

      oIni2 = New VelnoMex.CIni(AppPath() & "\TestIni.otd", "Test")
      ' The second instance must read exactly what the first just saved.
      If nGoBack <> oIni2.LoadData("Test", "Test", 0) Then
         If bErrorOnFailure Then
            nNumFailed += 1
            Err.Raise(-1, "CTesting.TestIni", "Saved data is not read in properly. Database Concurrency problem!")
         End If
      End If
      oIni.Dispose()
      oIni2.Dispose()

   End Sub

   ''' <summary>
   ''' Saves and immediately reloads seven value types in nNumSections sections of nNumItems items
   ''' each. Sections are named "Test_&lt;i&gt;" and items "&lt;Type&gt;_&lt;j&gt;". Each load
   ''' passes a default different from the saved value, so a missing item shows up as a mismatch.
   ''' One test is counted per call, but each mismatching value adds a failure, and the error is
   ''' raised only when bErrorOnFailure is set.
   ''' </summary>
   Private Sub TestINILoadSave(ByVal bErrorOnFailure As Boolean, ByVal nNumSections As Integer, ByVal nNumItems As Integer, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

      Dim oIni As VelnoMex.CIni
      Dim dTime As Date
      Dim i As Long
      Dim j As Long
      Dim sPath As String
      Dim sTitle As String
      oIni = New VelnoMex.CIni
      sTitle = "INITest"

      nNumTests += 1

      sPath = AppPath() & "\TestIni.otd"
      oIni.Initialize(sPath, sTitle)

      ' Numer of sections
      For i = 0 To nNumSections - 1
         ' Number of items
         For j = 0 To nNumItems - 1
            ' Main Data types
            dTime = Now.AddHours(j)
            ' The default False is the opposite of the saved True, so a missing item fails the
            ' check.
            oIni.SaveData("Test_" & i, "Boolean_" & j, True)
            If oIni.LoadData("Test_" & i, "Boolean_" & j, False) = False Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type BOOLEAN could not be saved or loaded.")
               End If
            End If

            ' Dates are shifted by j hours from Now, which keeps fractional seconds. The equality
            ' check therefore needs the store to round-trip the full Date value.
            oIni.SaveData("Test_" & i, "Date_" & j, dTime)
            If oIni.LoadData("Test_" & i, "Date_" & j, #1/1/1970#) <> dTime Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Date type could not be saved or loaded.")
               End If
            End If

            ' For j = 2 this saves the Decimal 2.55 and expects exactly 2.55 back; the default
            ' 1.25 can never match.
            oIni.SaveData("Test_" & i, "Currency_" & j, CDec(j + 0.55))
            If oIni.LoadData("Test_" & i, "Currency_" & j, CType(1.25, System.Decimal)) <> CDec(j + 0.55) Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type CURRENCY could not be saved or loaded.")
               End If
            End If

            ' Additional types
            oIni.SaveData("Test_" & i, "Integer_" & j, CInt(15000 + j))
            ' For j = 2 this saves 15002; the default 3000 can never match.
            If oIni.LoadData("Test_" & i, "Integer_" & j, 3000) <> 15000 + j Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type INTEGER could not be saved or loaded.")
               End If
            End If
            ' Both sides use the same CSng conversion, so the comparison is exact only if the
            ' store keeps all Single bits.
            oIni.SaveData("Test_" & i, "Single_" & j, CSng(j + 0.23))
            If oIni.LoadData("Test_" & i, "Single_" & j, CType(1.25, System.Single)) <> CSng(j + 0.23) Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type SINGLE could not be saved or loaded.")
               End If
            End If
            ' j is a Long here, so 55000 + j is saved as a Long; for j = 2 the expected value is
            ' 55002.
            oIni.SaveData("Test_" & i, "Long_" & j, 55000 + j)
            If oIni.LoadData("Test_" & i, "Long_" & j, 33000L) <> 55000 + j Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type LONG could not be saved or loaded.")
               End If
            End If
            ' For j = 2 the expected value is 65323434.23, compared exactly as a Double.
            oIni.SaveData("Test_" & i, "Double_" & j, 65323432.23 + CType(j, Double))
            If oIni.LoadData("Test_" & i, "Double_" & j, 1.25) <> 65323432.23 + CType(j, Double) Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type DOUBLE could not be saved or loaded.")
               End If
            End If
            ' For j = 2 the expected string is "Testing #2".
            oIni.SaveData("Test_" & i, "String_" & j, "Testing #" & j)
            If oIni.LoadData("Test_" & i, "String_" & j, "Foo") <> "Testing #" & j Then
               nNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "TestINILoadSave", "Data type STRING could not be saved or loaded.")
               End If
            End If


         Next j
      Next i

      oIni.Dispose()

   End Sub

   ''' <summary>
   ''' Exercises item deletion, section copy, section deletion and dropping the table on the same
   ''' store that TestINILoadSave filled. After the 5 by 5 run, sections Test_0 to Test_4 each hold
   ''' items 0 to 4, so the deletes for index 5 hit items and a section that do not exist.
   ''' </summary>
   Private Sub TestINIFunctions(ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
      Dim oIni As VelnoMex.CIni
      Dim i As Long
      Dim j As Long
      Dim sTitle As String
      Dim sPath As String
      oIni = New VelnoMex.CIni


      sTitle = "INITest"

      nNumTests += 1

      sPath = AppPath() & "\TestIni.otd"
      oIni.Initialize(sPath, sTitle)

      ' Six sections, 0 through 5, are visited.
      For i = 0 To 5
         For j = 0 To 5
            ' Only the Boolean and String items are deleted; the other five types stay until the
            ' section itself goes.
            oIni.DeleteItem("Test_" & i, "Boolean_" & j)
            oIni.DeleteItem("Test_" & i, "String_" & j)
         Next j
         ' & binds more loosely than -, so the target is "Test_" followed by i - 1. For i = 0 the
         ' copy goes to "Test_-1", and for i = 3 it goes to "Test_2", which was already deleted
         ' earlier in the loop.
         oIni.CopySection("Test_" & i, "Test_" & i - 1)
         oIni.DeleteSection("Test_" & i)
      Next i

      ' Drops the whole table after the loop, so the next load/save run in TestINI starts from an
      ' empty store.
      oIni.DropTable()

      oIni.Dispose()
   End Sub

   ''' <summary>
   ''' Opens a results manager on TestDataStore.otr under sPath\Results and runs the Boolean,
   ''' Single, Single-array and speed tests against it, in that order.
   ''' </summary>
   Public Sub TestDataStore(ByVal sPath As String, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim sError As String = String.Empty

      Try

         ' The constructor and Initialize receive the same file, title and database engine.
         Dim oDB As New VTDataStoreAPI110.CResultsMgr(sPath & "\Results\TestDataStore.otr", "TestDataStore", goDBResults())
         oDB.Initialize(sPath & "\Results\TestDataStore.otr", "TestDataStore", goDBResults())
         TestDataStoreBoolean(oDB, bErrorOnFailure, lNumTests, lNumFailed)
         TestDataStoreSingle(oDB, bErrorOnFailure, lNumTests, lNumFailed)
         TestDataStoreSingleArray(oDB, bErrorOnFailure, lNumTests, lNumFailed)
         ' The speed test uses 50000 symbols with one save/load each.
         TestDataStoreSpeed(oDB, bErrorOnFailure, 50000, 1, lNumTests, lNumFailed)
         oDB.Dispose()

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Checks that a Boolean deleted through one result object is missing from both it and a second
   ''' object, then saves a random value and reads it back through the same object and through a
   ''' fresh one. The keys use Now.Date, evaluated on every call, so all calls agree only while the
   ''' run stays within one calendar day.
   ''' </summary>
   Private Sub TestDataStoreBoolean(ByVal oData As VTDataStoreAPI110.CResultsMgr, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
      Dim bUnAssignedValue As Boolean
      Dim bAssignedValue As Boolean
      Dim bReadValue As Boolean
      Dim oResult As CVotingResultBase = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
      Dim oResult2 As CVotingResultBase

      lNumTests += 1

      ' Removes any TestB value left by an earlier run, so the following loads must report it as
      ' absent.
      oResult.DeleteItem(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestB")
      ' The second result object is obtained after the delete, so it checks that a newly fetched
      ' object does not see the deleted item either.
      oResult2 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)

      ' LoadBoolean returns True when the item is found; a hit on either object is a failure.
      If oResult.LoadBoolean(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestB", bUnAssignedValue) _
      Or oResult2.LoadBoolean(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestB", bUnAssignedValue) Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Item found after it got deleted.")
         End If
      End If

      ' A random value covers both True and False across runs; one fixed value could pass by
      ' matching a default.
      bAssignedValue = Rnd() > 0.5

      oResult.SaveBoolean(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestB", bAssignedValue)

      If oResult.LoadBoolean(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestB", bReadValue) Then
         If bAssignedValue <> bReadValue Then
            lNumFailed += 1
            If bErrorOnFailure Then
               Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
            End If
         End If
      Else
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
         End If
      End If

      ' A fresh result object checks that the saved value is visible beyond the instance that
      ' wrote it.
      oResult = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
      If oResult.LoadBoolean(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestB", bReadValue) Then
         If bAssignedValue <> bReadValue Then
            lNumFailed += 1
            If bErrorOnFailure Then
               Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
            End If
         End If
      Else
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
         End If
      End If

      oResult.Dispose()
      oResult2.Dispose()

   End Sub
   ''' <summary>
   ''' Same delete, save and reload sequence as the Boolean test, for a Single stored under TestF.
   ''' </summary>
   Private Sub TestDataStoreSingle(ByVal oData As VTDataStoreAPI110.CResultsMgr, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim fUnassignedValue As Single
      Dim fAssignedValue As Single
      Dim fReadValue As Single

      Dim oResult As CVotingResultBase = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
      Dim oResult2 As CVotingResultBase

      lNumTests += 1

      ' Clears TestF so that the loads below must report it as missing.
      oResult.DeleteItem(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF")
      oResult2 = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)

      If oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF", fUnassignedValue) _
      Or oResult2.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF", fUnassignedValue) Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Item found after it got deleted.")
         End If
      End If

      ' The return value is ignored. fAssignedValue holds whatever LoadFloat leaves in it, and 1.5
      ' is added to that; when it stays 0, the saved value is 1.5.
      oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF", fAssignedValue)
      fAssignedValue += 1.5F

      oResult.SaveFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF", fAssignedValue)

      If oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF", fReadValue) Then
         If fAssignedValue <> fReadValue Then
            lNumFailed += 1
            If bErrorOnFailure Then
               Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
            End If
         End If
      Else
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
         End If
      End If

      ' Reloads through a fresh result object to confirm the value persisted beyond the writer.
      oResult = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
      If oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestF", fReadValue) Then
         If fAssignedValue <> fReadValue Then
            lNumFailed += 1
            If bErrorOnFailure Then
               Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data does not return original")
            End If
         End If
      Else
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save single; data is not found")
         End If
      End If

      oResult.Dispose()
      oResult2.Dispose()

   End Sub

   ''' <summary>
   ''' Checks that an array of three Singles survives save and load with its length and values,
   ''' through the writing object and through a fresh one.
   ''' </summary>
   Private Sub TestDataStoreSingleArray(ByVal oData As VTDataStoreAPI110.CResultsMgr, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim aUnassignedValue() As Single
      Dim aAssignedValue(2) As Single
      Dim aReadValue() As Single
      Dim lNum As Integer

      Dim oResult As CVotingResultBase = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)

      lNumTests += 1

      ' DeleteAll clears every item of this result, so the first array load must find nothing.
      oResult.DeleteAll()

      aAssignedValue(0) = 1
      aAssignedValue(1) = 2
      aAssignedValue(2) = 3

      ' Invalid data test
      lNum = oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestAF", aUnassignedValue)
      ' Any positive count from the load just above, made before anything is saved, means data
      ' survived DeleteAll.
      If lNum > 0 Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "LoadDataArray delete did not actually delete!")
         End If
      End If

      oResult.SaveFloatArray(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestAF", aAssignedValue)

      ' Both the returned count and the array's length must be 3.
      If Not oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestAF", aReadValue) = 3 Or Not aReadValue.Length = 3 Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different number of elements!")
         End If
      End If
      ' Copies the loaded values over the original array, so the check below compares what was
      ' read, not what was written. CopyTo throws if the loaded array has more than 3 elements.
      aReadValue.CopyTo(aAssignedValue, 0)
      If (aAssignedValue(0) <> 1 Or aAssignedValue(1) <> 2 Or aAssignedValue(2) <> 3) Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different values!")
         End If
      End If

      ' Repeats the length and value checks through a newly fetched result object.
      oResult = oData.GetResult("Test", "DELL", "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
      If Not oResult.LoadFloatArray(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "TestAF", aReadValue) = 3 Or Not aReadValue.Length = 3 Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different number of elements!")
         End If
      End If
      aReadValue.CopyTo(aAssignedValue, 0)
      If (aAssignedValue(0) <> 1 Or aAssignedValue(1) <> 2 Or aAssignedValue(2) <> 3) Then
         lNumFailed += 1
         If bErrorOnFailure Then
            Err.Raise(-1, "CTesting.TestDataStore", "Load/Save returned different values!")
         End If
      End If

      oResult.Dispose()

   End Sub

   ''' <summary>
   ''' Times nNumSymbols by nNumSaveLoads round trips, each through its own result object, and logs
   ''' the total. Only one test is counted, and no failure is recorded here.
   ''' </summary>
   Private Sub TestDataStoreSpeed(ByVal oData As VTDataStoreAPI110.CResultsMgr, ByVal bErrorOnFailure As Boolean, ByVal nNumSymbols As Integer, ByVal nNumSaveLoads As Integer, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim fValue As Single
      Dim dTimer As Long
      Dim i As Integer
      Dim j As Integer
      Dim oResult As CVotingResultBase

      lNumTests += 1

      ' Speed test the data store
      dTimer = Now.Ticks
      ' Each symbol gets its own name and item by appending the index: index 7 uses the base name
      ' plus "7" and the item "RSI-C7".
      For i = 0 To nNumSymbols - 1
         For j = 0 To nNumSaveLoads - 1
            ' A result object is fetched and disposed on every round trip, so the timing includes
            ' object creation and cleanup.
            oResult = oData.GetResult("Test", "DELL" & i.ToString, "US", "NYSE", enuSymbolType.enuSymbolTypeStock)
            oResult.SaveFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "RSI-C" & i.ToString, 2)
            oResult.LoadFloat(enuPeriodicity.enuPeriodDaily, 1, Now.Date, "RSI-C" & i.ToString, fValue)

            oResult.Dispose()
         Next j

         ' Forces a garbage collection at indexes 0, 1000, 2000 and so on, which keeps memory from
         ' growing across the 50000 iterations.
         If i Mod 1000 = 0 Then
            CVotingEngineLib.ForceGCShared()
         End If
      Next i
      ' Timing receives the start ticks and a label and writes the elapsed time for the whole
      ' loop.
      Timing(dTimer, "DataStore Save\Load Time for (" & nNumSymbols.ToString & ") symbols (" & nNumSaveLoads & ") time(s) each loading\saving: ")
   End Sub

   ''' <summary>
   ''' Imports the Default.otp profile from the Profiles folder, with its models taken from the
   ''' Models folder. Any exception goes through the shared Catch; no failure is counted.
   ''' </summary>
   Public Sub TestProfileImport(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim sError As String = String.Empty

      Try
         Dim oImporter As New CProfileImport

         lNumTests += 1
         ' The old profile and its models in the program folder.
         oImporter.ImportProfile(AppPath() & "\Profiles\Default.otp", "Default", AppPath() & "\Models\")

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' A test to make sure the editor itself works
   ''' </summary>
   Public Sub TestFlowChartEditor(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      ' Opens the strategy editor form on a test profile and strategy file, then adds, moves and
      ' deletes blocks through its test hooks before closing the form with an OK result.
      Dim sError As String = String.Empty

      Try
         Dim sProfilePath As String
         Dim sStrategyPath As String
         Dim oFrmFlowChart As frmStrategyMain
         Dim oStrategies As CVotingTree
         Dim oDB As DAO.Database
         Dim colResults As SortedList

         ' Both test files sit in the application folder and are reused between runs.
         sProfilePath = AppPath() & "\Profiles\TestFlowChartEditor.otp"
         sStrategyPath = AppPath() & "\Strategies\TestFlowChartEditor.ots"
         oFrmFlowChart = New frmStrategyMain
         oStrategies = New CVotingTree
         colResults = New SortedList

         lNumTests += 1

         ' Create the flow chart
         If Len(Dir(sProfilePath, FileAttribute.Normal)) = 0 Then
            ' Dir returns an empty string when the file is missing, so an empty database is
            ' created only for a missing file; an existing file keeps its content from earlier
            ' runs.
            oDB = goDBEngine().CreateDatabase(sProfilePath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            oDB.Close()
         End If
         If Len(Dir(sStrategyPath, FileAttribute.Normal)) = 0 Then
            oDB = goDBEngine().CreateDatabase(sStrategyPath, ";LANGID=0x0409;CP=1252;COUNTRY=0")
            oDB.Close()
         End If

         ' The same colResults list is passed for two of the arguments, and the form is shown
         ' before the test hooks are driven.
         oFrmFlowChart.InitEditMode(sStrategyPath, sProfilePath, "", oStrategies, "TestFlowChartEditor", "TestFlowChartEditor", colResults, colResults, True, "", "", True, "Editing: TestFlowChartEditor", Nothing, Nothing)
         oFrmFlowChart.Show()

         ' Now, inject a variant set of flow charts and drop in test
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockSystemTesting")
         ' Nine block types are added by ProgID; the same types are named in the delete list below
         ' by their display names.
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockSystemRanking")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockClassicOTVoting")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockStops")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockClassicConfirmation")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockFilter")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockScoring")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockGASignals")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockTradePlans")

         ' Each call passes one block name followed by four neighbouring names, some of them
         ' empty.
         oFrmFlowChart.TestMovingBlock("Orders", "Vote", "Confirm", "Systems", "Performance")
         oFrmFlowChart.TestMovingBlock("Orders", "Systems", "Performance", "", "Systems")
         oFrmFlowChart.TestMovingBlock("Orders", "", "Systems", "Filter", "")
         oFrmFlowChart.TestMovingBlock("Orders", "Filter", "", "", "Confirm")
         oFrmFlowChart.TestMovingBlock("Vote", "Performance", "Confirm", "", "Orders")
         oFrmFlowChart.TestMovingBlock("Filter", "Confirm", "", "Orders", "")

         ' Deletes the blocks added above by display name.
         oFrmFlowChart.TestDeletingBlock("Filter")
         oFrmFlowChart.TestDeletingBlock("Voter")
         oFrmFlowChart.TestDeletingBlock("Orders")
         oFrmFlowChart.TestDeletingBlock("Performance")
         oFrmFlowChart.TestDeletingBlock("System Testing")
         oFrmFlowChart.TestDeletingBlock("Confirm")
         oFrmFlowChart.TestDeletingBlock("NN Score")
         oFrmFlowChart.TestDeletingBlock("GA Signals")
         oFrmFlowChart.TestDeletingBlock("TradePlans")

         ' Two blocks are added again after the deletes, so the form closes with a non-empty
         ' chart.
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockClassicOTVoting")
         oFrmFlowChart.TestAddingBlock("VTVotingEngine110.CBlockStops")

         ' The DialogResult is set before Close, so the form closes as if OK had been pressed.
         oFrmFlowChart.DialogResult = System.Windows.Forms.DialogResult.OK
         oFrmFlowChart.Close()

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Times one calculation type on every focus-list data set with at least 1000 records, logging
   ''' the totals for full and incremental calculation. Exceptions inside are rethrown to the shared
   ''' Catch, and the progress text is reset either way.
   ''' </summary>
   Public Sub TestCalcObjectSpeed(ByVal oTestOT As ZenveLor.IOTTesting, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer, ByVal nCalcType As enuDPCalculationType)

      Dim sError As String = String.Empty
      Dim aoDP() As COTDPBase

      Try

         nNumTests += 1

         Dim oCalc As CCalculationsBase

         Dim dTime As Double
         Dim nStartTicks As Long

         Try

            ' Futures data is requested only for the COT net-long calculation. When the setup
            ' fails, one failure is counted and the method leaves; the inner Finally still resets
            ' the progress text.
            If SetupCalcObjectTest(oTestOT, 1000, (nCalcType = enuDPCalculationType.enuDPCalculationTypeCOTNetLongData), aoDP) = False Then
               nNumFailed += 1
               Exit Sub
            End If

            ' Returns a new calculation object with Term short and default parameter values.
            oCalc = GetCalcObject(nCalcType)

            ' Speed Tests First
            goProcess.DoEvents(False)
            goProcess.ProcessMajor = "Testing calculation speed for '" & oCalc.Name & "'; NumRec(" & 1000 & ")"
            nStartTicks = Now.Ticks

            ' 200 full passes over every qualifying data set, each calculating from record 0.
            For k As Int32 = 1 To 200
               For i As Int32 = 0 To aoDP.Length - 1
                  If aoDP(i).NumRec >= 1000 Then
                     oCalc.Calculate(aoDP(i), 0)
                  End If
               Next i
            Next k

            ' Ticks are units of 100 ns, so dividing by 10000000 gives seconds: 25000000 ticks log
            ' as "2.500".
            dTime = CType((Now.Ticks - nStartTicks), Double) / 10000000
            modOTError.Log("SPEED" & vbTab & vbTab & vbTab & oCalc.Name & vbTab & vbTab & 1000 & vbTab & Format(dTime, "0.000") & vbTab & "NumSymbols: " & aoDP.Length)

            ' Speed Test Incremental
            goProcess.ProcessMajor = "Testing incremental calculation speed for '" & oCalc.Name

            nStartTicks = Now.Ticks
            ' The same 200 passes, but each calculation starts at the last record, which times the
            ' incremental path.
            For k As Int32 = 1 To 200
               For i As Int32 = 0 To aoDP.Length - 1
                  If aoDP(i).NumRec >= 1000 Then
                     oCalc.Calculate(aoDP(i), aoDP(i).NumRec - 1)
                  End If
               Next i
            Next k

            dTime = CType((Now.Ticks - nStartTicks), Double) / 10000000

            modOTError.Log("SPEED INCREMENTAL" & vbTab & oCalc.Name & vbTab & vbTab & 1000 & vbTab & Format(dTime, "0.000"))

         Catch ex As Exception
            ' Rethrows the exception to the outer Catch, so logging happens in one place.
            Throw ex
         Finally
            ' The progress text is reset on success, on error and on the early Exit Sub above.
            goProcess.ProcessMajor = "Done."
         End Try


      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' For each focus-list data set, compares an incremental calculation against a full one on
   ''' ever-longer copies of the data. Each record where the two differ counts as a failure, so one
   ''' symbol can add many failures.
   ''' </summary>
   Public Sub TestCalcObjectIncremental(ByVal oTestOT As ZenveLor.IOTTesting, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer, ByVal nCalcType As enuDPCalculationType)

      Dim sError As String = String.Empty
      Dim aoDP() As COTDPBase

      Try

         nNumTests += 1

         ' Get common dps
         If SetupCalcObjectTest(oTestOT, 1000, (nCalcType = enuDPCalculationType.enuDPCalculationTypeCOTNetLongData), aoDP) = False Then
            ' A failed setup counts once and ends the test.
            nNumFailed += 1
            Exit Sub
         End If

         Dim oCalcStatic As CCalculationsBase
         Dim oCalcInc As CCalculationsBase
         Dim oDP As COTDPBase


         ' Test incremental calc
         For l As Int32 = 0 To aoDP.Length - 1
            ' Fresh static and incremental calculation objects per data set keep one symbol's
            ' state from leaking into the next.
            goProcess.DoEvents(False)
            oCalcStatic = GetCalcObject(nCalcType)
            oCalcInc = GetCalcObject(nCalcType)
            goProcess.ProcessMajor = "Testing incremental calculation for '" & oCalcInc.Name & "' " & String.Format("{0}/{1}", l, aoDP.Length - 1)
            ' One step per record of the current data set, so the cost grows with record count
            ' times calculation cost.
            For i As Int32 = 0 To aoDP(l).NumRec - 1
               ' Builds a copy with CDP.Copy(i) and processes it before both calculations use it.
               oDP = CType(CType(aoDP(l), CDP).Copy(i), COTDPBase)
               oDP.ProcessDP(True, False, 0, False)
               ' The static object always starts at record 0.
               oCalcStatic.Calculate(oDP, 0)
               ' The incremental object is reused across every i and starts at i - 1, so it relies
               ' on state from the previous step; for i = 0 it starts at -1.
               oCalcInc.Calculate(oDP, i - 1)
               ' CompareTo must return 0 for the two objects' results to count as equal.
               If oCalcInc.CompareTo(oCalcStatic) <> 0 Then
                  nNumFailed += 1
               End If
            Next i
         Next l

         goProcess.ProcessMajor = "Done"


      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try

   End Sub


   ''' <summary>
   ''' Builds a standard test profile with nNumRec bars and returns its daily focus-list data
   ''' through aoDP. A futures profile is used when bFutures is set; otherwise a named stock list is
   ''' used. Returns True only when enough bars exist. On a shortfall it shows a critical message
   ''' box and falls through to the default return value False.
   ''' </summary>
   Private Function SetupCalcObjectTest(ByVal oTestOT As ZenveLor.IOTTesting, ByVal nNumRec As Integer, ByVal bFutures As Boolean, ByRef aoDP() As COTDPBase) As Boolean
      Dim sError As String

      If bFutures Then
         oTestOT.CreateStandardProfile("CalcObjectsFutures-Test", True, "", nNumRec)
      Else
         oTestOT.CreateStandardProfile("CalcObjects-Test", False, "Dow 30", nNumRec)
      End If
      ' Check to make sure we have data
      If Not oTestOT.CheckMinBars(nNumRec, sError) Then
         ' Shows the shortfall reported by CheckMinBars.
         MsgBox(sError, MsgBoxStyle.Critical)
      Else
         ' GetDPs may return Nothing when the profile provides no focus-list data.
         aoDP = GetDPs(oTestOT)
         Return True
      End If
   End Function

   ''' <summary>
   ''' Maps a calculation type to a new calculation object, sets Term to short and resets every
   ''' parameter to its default, so each caller starts from the same configuration.
   ''' </summary>
   Private Function GetCalcObject(ByVal nCalcType As enuDPCalculationType) As CCalculationsBase
      Dim oCalc As CCalculationsBase

      Select Case nCalcType
      Case enuDPCalculationType.enuDPCalculationTypeVolatility
         oCalc = New CCalc_DPVolatility
      Case enuDPCalculationType.enuDPCalculationTypeTrendLines
         oCalc = New CCalc_DPTrendLines
      ' The pivot-points type maps to the zig-zag calculation class.
      Case enuDPCalculationType.enuDPCalculationTypePivotPoints
         oCalc = New CCalc_DPZigZags
      Case enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg
         oCalc = New CCalc_SimpleMovAvg
      Case enuDPCalculationType.enuDPCalculationTypeMedian
         oCalc = New CCalc_DPMedian
      Case enuDPCalculationType.enuDPCalculationTypeCOTNetLongData
         oCalc = New CCalc_DPCOTData
      Case enuDPCalculationType.enuDPCalculationTypePointAndFigure
         oCalc = New CCalc_PointAndFigure
      ' Unknown types are logged with their numeric value.
      Case Else
         Log("Unknown calc type: " & CInt(nCalcType))
         oCalc = Nothing
      End Select

      ' Term is set before the parameter values are reset below.
      oCalc.Term = enuTerm.enuTermShort

      ' Copies each default into the current value, so each returned object starts from its
      ' declared defaults.
      For j As Int32 = 0 To oCalc.NumParameters - 1
         oCalc.ParameterValue(j) = oCalc.ParameterValueDefault(j)
      Next

      Return oCalc

   End Function

   ''' <summary>
   ''' Fetches daily, compression-1 focus-list data from the test object and converts it to a
   ''' COTDPBase array with nNumDPs elements.
   ''' </summary>
   Private Function GetDPs(ByVal oTestOT As ZenveLor.IOTTesting) As COTDPBase()

      Dim aoDP() As IOTDP
      Dim nNumDPs As Integer
      Dim aoDPTemp() As COTDPBase
      Dim i As Integer

      ' Fills aoDP and nNumDPs through ByRef arguments.
      oTestOT.GetFocusListData(enuPeriodicity.enuPeriodDaily, 1, aoDP, nNumDPs)

      ' Nothing from the test object is passed on as Nothing.
      If aoDP Is Nothing Then
         GetDPs = Nothing
         Exit Function
      Else
         ' With nNumDPs = 0, ReDim to -1 makes an empty array, so callers receive an array of
         ' length 0.
         ReDim aoDPTemp(nNumDPs - 1)
      End If

      For i = 0 To nNumDPs - 1
         ' Each element must be a COTDPBase, or the cast throws InvalidCastException.
         aoDPTemp(i) = CType(aoDP.GetValue(i), COTDPBase)
      Next i

      Return aoDPTemp

   End Function

   ''' <summary>
   ''' Builds a 1000-bar profile from a named stock list and runs the synthetic and real-data
   ''' point-and-figure look-ahead tests, with the busy cursor shown throughout.
   ''' </summary>
   Public Sub TestPointAndFigure(ByVal oTestOT As ZenveLor.IOTTesting, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

      Dim sError As String = String.Empty
      Dim sErr As String

      Try
         Try

            ' The busy cursor is cleared by the Finally below, including on the early Exit Sub.
            goMouse.Busy()
            oTestOT.CreateStandardProfile("AutoTestCalculations", False, "Nasdaq 100", 1000)

            ' Fewer than 1000 bars shows a message and ends the test without counting anything.
            If Not oTestOT.CheckMinBars(1000, sErr) Then
               MsgBox(sErr, MsgBoxStyle.Critical)
               Exit Sub
            End If

            ' The synthetic-data test runs before the real-data test.
            TestPointAndFigureAntiCheat1(oTestOT, bErrorOnFailure, nNumTests, nNumFailed)
            TestPointAndFigureAnticheatRealData(oTestOT, bErrorOnFailure, nNumTests, nNumFailed)

         Finally
            goMouse.Done()
         End Try

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Runs every combination of three point-and-figure parameters over synthetic data sets 0 to 2,
   ''' of 200 to 500 records, starting the calculation at three different records. Each result is
   ''' checked structurally with ValidatePFData. Failures are thrown or logged but not added to
   ''' nNumFailed; one test is counted at the end.
   ''' </summary>
   Private Sub TestPointAndFigureAntiCheat1(ByVal oTestOT As ZenveLor.IOTTesting, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

      Dim i, j, k As Int32
      Dim sErr As String
      Dim fMin(2) As Single
      Dim fMax(2) As Single
      Dim fInc(2) As Single
      Dim fDef(2) As Single
      Dim fCur(2) As Single
      Dim abOptimize(2) As Boolean

      Dim atColumns() As CPNFColumn
      Dim atBoxes() As CPNFBox
      Dim nNumColumns As Int32
      Dim nNumBoxes As Int32
      Dim nCurParam As Int32
      Dim nNumParamSets As Int32
      Dim afParam()() As Single
      Dim oCalc As CCalculationsBase
      Dim oTestDP As COTDPBase
      Dim l As Int32
      Dim nEndingRec As Int32

      goProcess.DoEvents(False)

      ' Parameter 0 ranges 1 to 3 and parameter 1 ranges 1 to 5; parameter 2 ranges 1 to 4 with
      ' default 3. All steps are 1 and all three parameters are optimized.
      fMin(0) = 1 : fMax(0) = 3 : fInc(0) = 1 : fDef(0) = 1 : abOptimize(0) = True
      fMin(1) = 1 : fMax(1) = 5 : fInc(1) = 1 : fDef(1) = 1 : abOptimize(1) = True
      fMin(2) = 1 : fMax(2) = 4 : fInc(2) = 1 : fDef(2) = 3 : abOptimize(2) = True

      ' Produces 3 times 5 times 4, which is 60 parameter sets. Parameter 0 varies fastest, so the
      ' sets begin (1,1,1), (2,1,1), (3,1,1), (1,2,1).
      GetParameterCombinations(3, 2, fMin, fMax, fInc, fDef, fCur, abOptimize, afParam, nNumParamSets)

      ' l picks the starting record, i the data set, and j the record count: 200, 300, 400 or 500.
      For l = 0 To 2
         For i = 0 To 2
            goProcess.DoEvents(False)
            For j = 200 To 500 Step 100
               goProcess.ProcessMajor = "Testing Point&Figure (" & i & ", " & j & ");  Anti-Cheat 1."
               oTestDP = New CDP
               ' The calculation is created with the first parameter set before the data exists;
               ' its parameters are overwritten for each set below.
               oCalc = oTestDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParam(0))
               oTestOT.CreateDataSet(i, oTestDP, j, enuPeriodicity.enuPeriodDaily, 1, False)
               ' Starting record by l. For l = 0 it is 100. For l = 1 it is NumRec - 250 but at
               ' least 99, so 300 records give 99 and 500 give 250. For l = 2 it is 250 when more
               ' than 250 records exist, otherwise NumRec - 1, so 200 records give 199.
               Select Case l
               Case 0
                  nEndingRec = 100
               Case 1
                  nEndingRec = IIf(oTestDP.NumRec - 250 < 99, 99, oTestDP.NumRec - 250)
               Case 2
                  nEndingRec = IIf(oTestDP.NumRec > 250, 250, oTestDP.NumRec - 1)
               End Select

               ' Loads each parameter set into the same calculation object in turn.
               For nCurParam = 0 To nNumParamSets - 1
                  For k = 0 To oCalc.NumParameters - 1
                     oCalc.ParameterValue(k) = afParam(nCurParam)(k)
                  Next

                  ' Calculates from nEndingRec onward and then reads back the columns and boxes it
                  ' produced.
                  oCalc.Calculate(oTestDP, nEndingRec)
                  oCalc.PointAndFigureData(atColumns, nNumColumns, atBoxes, nNumBoxes, Nothing)

                  ' Every box record index must lie between 0 and j, the requested record count.
                  If Not ValidatePFData(oTestDP, 0, j, atColumns, nNumColumns, atBoxes, nNumBoxes, sErr) Then
                     Dim sErrMsg As String = String.Format("Symbol={0}, StartDate={1}, EndDate={2}, DataSet={3}: {4}", oTestDP.Symbol, oTestDP.Date(nEndingRec), oTestDP.Date(oTestDP.NumRec - 1), i, sErr)
                     If bErrorOnFailure Then
                        Throw New System.ApplicationException(sErrMsg)
                     Else
                        Log(sErrMsg)
                     End If
                  End If

                  goProcess.DoEvents(False)
               Next nCurParam
            Next j
         Next i
      Next l
      ' One test is counted for the whole sweep.
      nNumTests += 1

   End Sub

   ''' <summary>
   ''' Runs the real-data look-ahead test on every daily focus-list symbol and counts one test
   ''' overall.
   ''' </summary>
   Private Sub TestPointAndFigureAnticheatRealData(ByVal oTestOT As ZenveLor.IOTTesting, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
      Dim aoDPs() As IOTDP
      Dim nSymbolIndex As Int32
      Dim nNumSymbols As Int32

      ' Fills the data array and the symbol count through ByRef arguments.
      oTestOT.GetFocusListData(enuPeriodicity.enuPeriodDaily, 1, aoDPs, nNumSymbols)

      ' With no symbols, the test either throws or logs and returns without counting a test.
      If nNumSymbols = 0 Then
         Const ms As String = "TestStrategyAnticheatRealData: no symbols to test."
         If bErrorOnFailure Then
            Throw New System.ApplicationException(ms)
         Else
            Log(ms)
            Exit Sub
         End If
      End If

      For nSymbolIndex = 0 To nNumSymbols - 1
         ' Each element must cast to COTDPBase.
         TestPointAndFigureSymbolRealData(CType(aoDPs(nSymbolIndex), COTDPBase), bErrorOnFailure)
      Next
      nNumTests += 1
   End Sub

   ''' <summary>
   ''' For each of 60 parameter sets, walks the last 500 records of one symbol, recalculating
   ''' point-and-figure data on a copy that grows by one record at a time. Each result must pass
   ''' ValidatePFData, and each result after the first in a set must agree with the previous one
   ''' through CheckPFDataAnticheat. Any disagreement is thrown or logged.
   ''' </summary>
   Private Sub TestPointAndFigureSymbolRealData(ByVal oDP As COTDPBase, ByVal bErrorOnFailure As Boolean)

      Dim sErr As String
      Dim fReversalInPoints() As Single
      Dim fAllowedOffsetInBox() As Single
      Dim fBoxSizeInPoints() As Single
      Dim fPercentToJumpReversal() As Single
      Dim fMaxPercentToJumpReversal() As Single
      Dim abOptimize() As Boolean
      Dim atColumns() As CPNFColumn
      Dim atBoxes() As CPNFBox
      Dim atPrevColumns() As CPNFColumn = Nothing
      Dim atPrevBoxes() As CPNFBox = Nothing
      Dim nNumColumns As Int32
      Dim nNumBoxes As Int32
      Dim nNumPrevColumns As Int32 = Nothing
      Dim nNumPrevBoxes As Int32 = Nothing
      Dim nStartIndex As Int32
      Dim nEndIndex As Int32
      Dim nCurParam As Int32
      Dim nNumParamSets As Int32
      Dim afParam()() As Single
      Dim bError As Boolean
      Dim oCalc As CCalculationsBase
      Dim oTestDP As COTDPBase
      Dim nBoxPreStart As Int32
      Dim nPrevRec As Int32
      Dim nCurRec As Int32

      goProcess.ProcessMajor = oDP.Symbol & ": Testing P&F real data range."
      goProcess.DoEvents(False)

      ' Index 2 is the upper bound, so each array holds three elements, one per parameter.
      ReDim fReversalInPoints(2), fAllowedOffsetInBox(2), fBoxSizeInPoints(2), fPercentToJumpReversal(2), fMaxPercentToJumpReversal(2), abOptimize(2)

      ' The arrays reach GetParameterCombinations positionally as minimum, maximum, increment,
      ' default and scratch. Minimums are all 1, maximums 3, 5 and 4, and steps 1, which gives the
      ' same 60 sets as the synthetic test.
      fReversalInPoints(0) = 1 : fBoxSizeInPoints(0) = 3 : fAllowedOffsetInBox(0) = 1 : fPercentToJumpReversal(0) = 1 : abOptimize(0) = True
      fReversalInPoints(1) = 1 : fBoxSizeInPoints(1) = 5 : fAllowedOffsetInBox(1) = 1 : fPercentToJumpReversal(1) = 1 : abOptimize(1) = True
      fReversalInPoints(2) = 1 : fBoxSizeInPoints(2) = 4 : fAllowedOffsetInBox(2) = 1 : fPercentToJumpReversal(2) = 3 : abOptimize(2) = True

      ' Built Param array
      GetParameterCombinations(3, 2, fReversalInPoints, fBoxSizeInPoints, fAllowedOffsetInBox, fPercentToJumpReversal, fMaxPercentToJumpReversal, abOptimize, afParam, nNumParamSets)

      ' The calculation starts with the first set; the loop below overwrites its parameters for
      ' each set.
      oCalc = oDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParam(0))

      ' Run the anticheating test
      nEndIndex = oDP.NumRec - 1
      ' The window covers the last 500 records: with 1000 records, indexes 500 to 999. The
      ' caller's 1000-bar check keeps the start from going negative.
      nStartIndex = oDP.NumRec - 500

      For nCurParam = 0 To nNumParamSets - 1
         For i As Int32 = 0 To oCalc.NumParameters - 1
            oCalc.ParameterValue(i) = afParam(nCurParam)(i)
         Next i
         ' Resetting the previous column count makes the first record of each parameter set skip
         ' the comparison with the previous result.
         nNumPrevColumns = 0
         ' Each step adds one record to the copy, so consecutive results differ by exactly one
         ' bar.
         For nCurRec = nStartIndex To nEndIndex
            goProcess.ProcessMajor = oDP.Symbol & ": Testing P&F real data(ParamSet=" & nCurParam & "/" & nNumParamSets & ", EndDate=" & Format(oDP.Date(nCurRec), "") & ", EndRec=" & nCurRec & ")"

            ' Copy(nCurRec + 1) gives the copy used for end record nCurRec, which is also the
            ' upper bound passed to ValidatePFData.
            oTestDP = CType(CType(oDP, CDP).Copy(nCurRec + 1), COTDPBase)
            oCalc.Calculate(oTestDP, 0)
            oCalc.PointAndFigureData(atColumns, nNumColumns, atBoxes, nNumBoxes, Nothing)

            ' The structural check runs first, and the look-ahead comparison runs only on a
            ' structurally valid result that has a predecessor.
            bError = Not ValidatePFData(oTestDP, 0, nCurRec, atColumns, nNumColumns, atBoxes, nNumBoxes, sErr)
            ' AndAlso skips the comparison after a structural error or on the first record of a
            ' set.
            If Not bError AndAlso nNumPrevColumns > 0 Then
               bError = Not CheckPFDataAnticheat(oTestDP, atColumns, nNumColumns, atBoxes, nNumBoxes, nCurRec, atPrevColumns, nNumPrevColumns, atPrevBoxes, nNumPrevBoxes, nPrevRec, sErr)
            End If

            ' The current result becomes the baseline for the next, longer copy.
            atPrevColumns = atColumns
            nNumPrevColumns = nNumColumns
            atPrevBoxes = atBoxes
            nNumPrevBoxes = nNumBoxes
            nBoxPreStart = 0
            nPrevRec = nCurRec

            If bError Then
               ' The message reports the whole window's first and last dates; the failing record
               ' appears in the progress text.
               Dim sErrMsg As String = String.Format("Symbol={0}, StartDate={1}, EndDate={2}: {3}", oDP.Symbol, oDP.Date(nStartIndex), oDP.Date(nEndIndex), sErr)
               If bErrorOnFailure Then
                  Throw New System.ApplicationException(sErrMsg)
               Else
                  Log(sErrMsg)
               End If
            End If

            goProcess.DoEvents(False)
         Next nCurRec
      Next nCurParam
   End Sub

   ''' <summary>
   ''' Structural check of point-and-figure output. Directions must be up or down, every column
   ''' needs boxes, and box and record indexes must stay inside the given ranges. Returns False with
   ''' a message in sErr at the first violation.
   ''' </summary>
   Private Function ValidatePFData(ByVal oDP As COTDPBase, ByVal nStartRec As Int32, ByVal nEndRec As Int32, ByVal atColumns() As CPNFColumn, ByVal nNumColumns As Int32, ByVal atBoxes() As CPNFBox, _
                                    ByVal nNumBoxes As Int32, ByRef sErr As String) As Boolean
      ' Zero columns or zero boxes counts as no result at all.
      If nNumColumns <= 0 Or nNumBoxes <= 0 Then
         sErr = "No P&F data calculated"
         Return False
      End If

      Dim i As Int32
      Dim oColumn As CPNFColumn
      Dim oBox As CPNFBox
      For i = 0 To nNumColumns - 1
         oColumn = atColumns(i)
         ' Only the two direction values are accepted.
         If oColumn.nDirection <> enuDirection.enuDirectionDown And oColumn.nDirection <> enuDirection.enuDirectionUp Then
            sErr = String.Format("Columns {0} has invalid direction: {1}", i, oColumn.nDirection)
            Return False
         End If
         If oColumn.nNumBoxes <= 0 Then
            sErr = String.Format("Columns {0} has ZERO boxes.", i)
            Return False
         End If
         ' The first entry of anBox may not exceed the second; the message labels them the down
         ' box and up box indexes.
         If oColumn.anBox(0) > oColumn.anBox(1) Then
            sErr = String.Format("Columns {0}: Invalid Up/Down Box Index values: DownBox={1}, UpBox={2}.", i, oColumn.anBox(0), oColumn.anBox(1))
            Return False
         End If
         ' First and last box indexes must lie in 0 to nNumBoxes inclusive and be ordered, so a
         ' last index equal to nNumBoxes is still accepted.
         If oColumn.nFirstBoxIndex < 0 Or oColumn.nFirstBoxIndex > nNumBoxes Or oColumn.nLastBoxIndex < 0 Or oColumn.nLastBoxIndex > nNumBoxes Or oColumn.nFirstBoxIndex > oColumn.nLastBoxIndex Then
            sErr = String.Format("Columns {0}: Invalid First/Last Box Index values: FirstBox={1}, LastBox={2}.", i, oColumn.nFirstBoxIndex, oColumn.nLastBoxIndex)
            Return False
         End If
         oColumn = Nothing
      Next i

      For i = 0 To nNumBoxes - 1
         oBox = atBoxes(i)
         If oBox.nDirection <> enuDirection.enuDirectionDown And oBox.nDirection <> enuDirection.enuDirectionUp Then
            sErr = String.Format("Box {0} has invalid direction: {1}", i, oBox.nDirection)
            Return False
         End If
         ' The column number may range from 0 to nNumColumns inclusive.
         If oBox.nColumn < 0 Or oBox.nColumn > nNumColumns Then
            sErr = String.Format("Box {0} has out-of-range Column Number (nColumn) value: {1}", i, oBox.nColumn)
            Return False
         End If
         ' A box's price index must lie in nStartRec to nEndRec.
         If oBox.nPriceIndex < nStartRec Or oBox.nPriceIndex > nEndRec Then
            sErr = String.Format("Box {0} has out-of-range PriceIndex value: {1}", i, oBox.nPriceIndex)
            Return False
         End If
         ' And binds tighter than Or, so the next-box index may exceed nEndRec only on the last
         ' box, and only by one. With nEndRec 499, the last box may point to 500, while any other
         ' box pointing to 500 fails.
         If oBox.nPriceIndexNextBox < nStartRec Or (i < nNumBoxes - 1 And oBox.nPriceIndexNextBox > nEndRec Or i = nNumBoxes - 1 And oBox.nPriceIndexNextBox > nEndRec + 1) Then
            sErr = String.Format("Box {0} has out-of-range PriceIndexNextBox value: {1}", i, oBox.nPriceIndexNextBox)
            Return False
         End If
         ' A box cannot point to a next-box record earlier than its own record.
         If oBox.nPriceIndexNextBox < oBox.nPriceIndex Then
            sErr = String.Format("Box {0} has bad relation between PriceIndex/PriceIndexNextBox values: PriceIndex={1}, PriceIndexNextBox={2}", i, oBox.nPriceIndex, oBox.nPriceIndexNextBox)
            Return False
         End If
         oBox = Nothing
      Next i

      Return True
   End Function

   ''' <summary>
   ''' Compares a result computed with one more bar against the previous result. Existing columns
   ''' and boxes may not change; only the last column may grow, or new columns may be appended. Any
   ''' other difference means the earlier result depended on data that was not yet available, and
   ''' the method returns False with sErr set.
   ''' </summary>
   Private Function CheckPFDataAnticheat(ByVal oDP As COTDPBase, ByVal atColumns() As CPNFColumn, ByVal nNumColumns As Int32, ByVal atBoxes() As CPNFBox, _
                                    ByVal nNumBoxes As Int32, ByVal nEndRec As Int32, ByVal atPrevColumns() As CPNFColumn, ByVal nPrevNumColumns As Int32, ByVal atPrevBoxes() As CPNFBox, ByVal nPrevNumBoxes As Int32, ByVal nPrevEndRec As Int32, _
                                    ByRef sErr As String) As Boolean
      ' The number of columns and boxes may only stay the same or grow when a bar is added.
      If nNumColumns < nPrevNumColumns Then
         sErr = String.Format("Too many columns: Current number of columns={0} > previous number of columns={1}.", nNumColumns, nPrevNumColumns)
         Return False
      End If
      If nNumBoxes < nPrevNumBoxes Then
         sErr = String.Format("Too many columns: Current number of boxes={0} > previous number of boxes={1}.", nNumBoxes, nPrevNumBoxes)
         Return False
      End If
      Dim i, j, nTo As Int32
      Dim oBox, oPrevBox As CPNFBox
      Dim oColumn, oPrevColumn As CPNFColumn
      ' With the same column count, the newest bar can only have extended the last column, which
      ' is checked with growth rules here; all earlier columns must match exactly.
      If nNumColumns = nPrevNumColumns Then ' When the last column added new data
         ' Earlier columns are 0 to count - 2: with 10 columns, columns 0 to 8 must match exactly
         ' and column 9 may grow.
         nTo = nPrevNumColumns - 2
         i = nNumColumns - 1
         oColumn = atColumns(i)
         oPrevColumn = atPrevColumns(i)
         If oColumn.nDirection <> oPrevColumn.nDirection _
            Or oColumn.nFirstBoxIndex <> oPrevColumn.nFirstBoxIndex _
            Or oColumn.nLastBoxIndex < oPrevColumn.nLastBoxIndex _
            Or oColumn.nNumBoxes < oPrevColumn.nNumBoxes Then
            sErr = String.Format("Column {0}: data from the future has been used.", i)
            Return False
         End If
         ' A down column may only extend downward: its upper bound anBox(1) stays fixed and its
         ' lower bound anBox(0) may only fall. An up column mirrors this: anBox(0) stays and
         ' anBox(1) may only rise.
         If oColumn.nDirection = enuDirection.enuDirectionDown Then
            If oColumn.anBox(1) <> oPrevColumn.anBox(1) Or oColumn.anBox(0) > oPrevColumn.anBox(0) Then
               sErr = String.Format("Column {0}: data from the future has been used.", i)
               Return False
            End If
         Else
            If oColumn.anBox(0) <> oPrevColumn.anBox(0) Or oColumn.anBox(1) < oPrevColumn.anBox(1) Then
               sErr = String.Format("Column {0}: data from the future has been used.", i)
               Return False
            End If
         End If
      Else
         ' When a column was added, every previous column must match exactly: with 10 columns
         ' before and 11 now, columns 0 to 9 are compared.
         nTo = nPrevNumColumns - 1
      End If
      ' Direction, first and last box indexes and box count must all be unchanged for these
      ' columns.
      For i = 0 To nTo
         oColumn = atColumns(i)
         oPrevColumn = atPrevColumns(i)
         If oColumn.nDirection <> oPrevColumn.nDirection _
            Or oColumn.nFirstBoxIndex <> oPrevColumn.nFirstBoxIndex _
            Or oColumn.nLastBoxIndex <> oPrevColumn.nLastBoxIndex _
            Or oColumn.nNumBoxes <> oPrevColumn.nNumBoxes Then
            sErr = String.Format("Column {0}: data from the future has been used.", i)
            Return False
         End If
         ' The loop runs over the previous column's anBox length; a shorter current anBox would
         ' make the index fail.
         For j = 0 To oPrevColumn.anBox.Length - 1
            If oPrevColumn.anBox(j) <> oColumn.anBox(j) Then
               sErr = String.Format("Column {0}: data from the future has been used.", i)
               Return False
            End If
         Next j
      Next i

      ' Every previous box must be identical in all fields, including its price; new boxes beyond
      ' nPrevNumBoxes are not compared.
      For i = 0 To nPrevNumBoxes - 1
         oBox = atBoxes(i)
         oPrevBox = atPrevBoxes(i)
         If oBox.nDirection <> oPrevBox.nDirection _
         Or oBox.nBox <> oPrevBox.nBox _
         Or oBox.nBoxColIndex <> oPrevBox.nBoxColIndex _
         Or oBox.nColumn <> oPrevBox.nColumn _
         Or oBox.nPriceIndex <> oPrevBox.nPriceIndex _
         Or oBox.nPriceIndexNextBox <> oPrevBox.nPriceIndexNextBox _
         Or oBox.fBoxPrice <> oPrevBox.fBoxPrice Then
            sErr = String.Format("Column {0}, Box {1}: data from the future has been used.", oPrevBox.nColumn, i)
            Return False
         End If
      Next i
      Return True
   End Function

   ''' <summary>
   ''' Recursively enumerates every parameter combination, starting at parameter nParNum and working
   ''' down to 0, and appends each finished combination as a row of afParam. nNumCombin counts the
   ''' rows and must start at 0. Because the lowest index is the innermost level, parameter 0 varies
   ''' fastest.
   ''' </summary>
   Private Sub GetParameterCombinations(ByVal nNumParam As Int32, ByVal nParNum As Int32, ByVal afMin() As Single, ByVal afMax() As Single, _
               ByVal afInc() As Single, ByVal afDef() As Single, ByVal afCur() As Single, ByVal abOptimize() As Boolean, _
               ByRef afParam()() As Single, ByRef nNumCombin As Int32)

      Dim fCVal As Single
      Dim i As Int32

      ' Below index 0 every parameter has a value, so the current scratch values in afCur are
      ' stored as a new row.
      If nParNum < 0 Then
         ' The outer array grows by one row per combination; the inner ReDim sizes the new row to
         ' nNumParam values.
         ReDim Preserve afParam(nNumCombin)
         ReDim Preserve afParam(nNumCombin)(nNumParam - 1)
         For i = 0 To nNumParam - 1
            afParam(nNumCombin)(i) = afCur(i)
         Next i
         nNumCombin = nNumCombin + 1
         Exit Sub
      End If

      ' A parameter that is not optimized takes only its default value.
      If Not abOptimize(nParNum) Then
         afCur(nParNum) = afDef(nParNum)
         GetParameterCombinations(nNumParam, nParNum - 1, _
               afMin, afMax, afInc, afDef, afCur, abOptimize, afParam, nNumCombin)
         Exit Sub
      End If

      ' A zero or negative step collapses the parameter to its minimum.
      If afInc(nParNum) <= 0 Then
         afCur(nParNum) = afMin(nParNum)
         GetParameterCombinations(nNumParam, nParNum - 1, _
               afMin, afMax, afInc, afDef, afCur, abOptimize, afParam, nNumCombin)
         Exit Sub
      End If

      ' When the range times the step is 0 or less, this branch adds no combinations at all. For
      ' example, minimum 2, maximum 2 and step 1 gives 0 times 1, so nothing is added for the
      ' whole branch.
      If (afMax(nParNum) - afMin(nParNum)) * afInc(nParNum) <= 0 Then Exit Sub

      ' Single-precision steps; with minimum 1, maximum 4 and step 1 this visits 1, 2, 3 and 4.
      For fCVal = afMin(nParNum) To afMax(nParNum) Step afInc(nParNum)
         afCur(nParNum) = fCVal
         GetParameterCombinations(nNumParam, nParNum - 1, _
               afMin, afMax, afInc, afDef, afCur, abOptimize, afParam, nNumCombin)
      Next
   End Sub




   ''' <summary>
   ''' Opens, closes and disposes each of the four AI block forms in turn, counting one test. Any
   ''' exception is wrapped in CException and reaches the shared Catch.
   ''' </summary>
   Public Sub TestAIBlocks(ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

      Dim sError As String = String.Empty

      Try
         Dim oFrmScore As New VTVotingEngine110.frmBlockScore
         Dim oFrmScoring As New VTVotingEngine110.frmBlockScoring
         Dim frmBlockGA As New VTVotingEngine110.frmBlockGA
         Dim oGASignalsBlock As New VTVotingEngine110.frmBlockGASignals


         ' Counted before the forms open, so a form that fails still counts as a test run.
         nNumTests += 1

         ' Each form is shown and closed at once, which exercises its load and close paths without
         ' any user input.
         Try

            ' Run the block forms
            oFrmScore.Show()
            oFrmScore.Close()
            oFrmScore.Dispose()

            oFrmScoring.Show()
            oFrmScoring.Close()
            oFrmScoring.Dispose()

            frmBlockGA.Show()
            frmBlockGA.Close()
            frmBlockGA.Dispose()

            oGASignalsBlock.Show()
            oGASignalsBlock.Close()
            oGASignalsBlock.Dispose()

         Catch ex As Exception

            ' Wraps the error number, description and original exception, then throws to the outer
            ' Catch.
            Throw New CException(Err.Number, Err.Description, ex)

         Finally

            ' The progress text is reset whether the forms succeeded or failed.
            goProcess.ProcessMajor = "Done."

         End Try


      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Inspects saved training results: four neural network files, two consensus matrix files and
   ''' the genetic algorithm knowledge bases. Failures are logged and counted. The neural network
   ''' and matrix helpers add to nNumFailed themselves, and the genetic algorithm check adds here.
   ''' </summary>
   Public Sub CheckTrainingSuccess(ByVal sNNPath As String, ByVal sGAPath As String, ByVal sNNSymbolPath As String, ByVal sNNDynamicPath As String, ByVal sNNClusterPath As String, ByVal sCMPath As String, ByVal sCMSymbolPath As String, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

      Dim sError As String = String.Empty
      Dim bLongData, bShortData, bIsOptionsTrained As Boolean

      Try

         ' Counts five tests up front, whatever the individual outcomes.
         nNumTests += 5

         ' A False return is only logged here, because the helper has already raised nNumFailed.
         If CheckNNTrainingSuccess(sNNPath, nNumFailed) = False Then Log("Global network training failed!")
         If CheckNNTrainingSuccess(sNNSymbolPath, nNumFailed) = False Then Log("Symbol network training failed!")
         If CheckNNTrainingSuccess(sNNDynamicPath, nNumFailed) = False Then Log("Dynamic network training failed!")
         If CheckNNTrainingSuccess(sNNClusterPath, nNumFailed) = False Then Log("Cluster network training failed!")
         If CheckConsensusTrainingSuccess(sCMPath, nNumFailed) = False Then Log("Global consensus matrix training failed!")
         If CheckConsensusTrainingSuccess(sCMSymbolPath, nNumFailed) = False Then Log("Symbol consensus matrix training failed!")

         ' Opens the "GA Signals" genetic algorithm on sGAPath; the argument 10 is passed through
         ' as given.
         Dim ga As VTGeneticAlgorithmSolver110.CGeneticAlgorithm = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm("GA Signals", 10, sGAPath)
         ga.CheckKBs(bLongData, bShortData, bIsOptionsTrained)

         ' The test fails when either the long or the short data is missing.
         If (bLongData = False Or bShortData = False) AndAlso (bLongData = False Or bShortData = False) Then
            nNumFailed = nNumFailed + 1
            ' IIf picks the first letter, so the log reads "Data was collected..." when
            ' bIsOptionsTrained is True and "No data was collected..." otherwise.
            Log(IIf(bIsOptionsTrained, "D", "No d") & "ata was collected for training of genetic algorithm.")
            If bLongData = False Then
               Log("Training of long genetic algorithm failed!.")
            End If
            If bShortData = False Then
               Log("Training of short genetic algorithm failed!")
            End If
         End If

         ga = Nothing

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Opens the neural network file through ADO and checks whether the "NN Score" network has long
   ''' and short trained networks. When either side is untrained, it adds exactly one failure, logs
   ''' which sides failed and whether data had been collected for them, and returns False.
   ''' </summary>
   Private Function CheckNNTrainingSuccess(ByVal sNNPath As String, ByRef nNumFailed As Integer) As Boolean

      Dim bNNLongData As Boolean
      Dim bNNShortData As Boolean
      Dim bNNLongTrained As Boolean
      Dim bNNShortTrained As Boolean
      Dim bNNIsOptionsTrained As Boolean
      Dim bNNOptionsDataWithoutTraining As Boolean

      Dim oNN As VTNeuralNetworkSolver110.CNeuralNetwork = New VTNeuralNetworkSolver110.CNeuralNetwork
      Dim oDB As CADOConnection
      ' The Data Source is sNNPath, appended to the connection string.
      oDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sNNPath)


      oDB.Open()
      ' Fills the trained and data flags through ByRef arguments; the connection is closed and
      ' disposed before they are evaluated.
      oNN.CheckNetworkExistance(oDB, "NN Score", bNNLongTrained, bNNShortTrained, bNNIsOptionsTrained, bNNOptionsDataWithoutTraining, bNNLongData, bNNShortData)
      oDB.Close()
      oDB.Dispose()

      ' One missing side or both sides missing still adds exactly one failure.
      If bNNLongTrained = False Or bNNShortTrained = False Then
         nNumFailed = nNumFailed + 1
         If bNNLongTrained = False Then
            Log(IIf(bNNLongData, "D", "No d") & "ata was collected for training of long neural network.")
            Log("Training of long neural network failed.")
         End If
         If bNNShortTrained = False Then
            Log(IIf(bNNShortData, "D", "No d") & "ata was collected for training of short neural network.")
            Log("Training of short neural network failed.")
         End If

         Return False

      End If

      oNN = Nothing
      Return True

   End Function

   ''' <summary>
   ''' Same check as the neural network helper, for the "Consensus" matrix. CheckMatrixExistance
   ''' supplies the trained flags and CheckDataExistance supplies the data flags.
   ''' </summary>
   Private Function CheckConsensusTrainingSuccess(ByVal sCMPath As String, ByRef nNumFailed As Integer) As Boolean

      Dim bCMLongData As Boolean
      Dim bCMShortData As Boolean
      Dim bCMLongTrained As Boolean
      Dim bCMShortTrained As Boolean
      Dim oCM As VTConsensusMatrixSolver110.CMatrix = New VTConsensusMatrixSolver110.CMatrix
      Dim oDB As CADOConnection
      oDB = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sCMPath)
      oDB.Open()
      ' Both queries run on the same open connection before it is closed.
      oCM.CheckMatrixExistance(oDB, "Consensus", bCMLongTrained, bCMShortTrained)
      oCM.CheckDataExistance(oDB, "Consensus", bCMLongData, bCMShortData)
      oDB.Close()
      oDB.Dispose()

      ' Either side untrained adds one failure and returns False.
      If bCMLongTrained = False Or bCMShortTrained = False Then
         nNumFailed = nNumFailed + 1
         If bCMLongTrained = False Then
            Log(IIf(bCMLongData, "D", "No d") & "ata was collected for training of long consensus matrix.")
            Log("Training of long consensus matrix failed.")
         End If
         If bCMShortTrained = False Then
            Log(IIf(bCMShortData, "D", "No d") & "ata was collected for training of short consensus matrix.")
            Log("Training of short consensus matrix failed.")
         End If

         Return False

      End If

      oCM = Nothing
      Return True

   End Function


   ''' <summary>
   ''' Creates a VBA stop by ProgID and runs it on a fixed 300-bar synthetic data set with every
   ''' non-Boolean parameter set to 1. The exit bars for long and short entries are compared with
   ''' fixed expected bars for three known ProgIDs, across every price unit and both close-price
   ''' settings.
   ''' </summary>
   Public Sub TestVBAStop(ByVal sProgID As String, ByVal bErrorOnFailure As Boolean, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByRef oDPMgr As ZenveLor.IOTDPMgr, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim sError As String = String.Empty

      Try
         Dim oVBASTOP As ZenveLor.INSStops
         Dim i As Integer
         Dim oDPTest As ZenveLor.IOTDP
         Dim oPlottable As ZenveLor.IZalviRo
         Dim oTypeExitInfo As ZenveLor.INSStops.TypeExitInfo
         Dim nPriceInd As Int32 = Nothing
         Dim oPriceUnit As enuPriceUnit
         Dim nUseClosePrice As Int16
         Dim nStartOfLongData As Integer
         Dim nExitGoldStandardLong As Integer
         Dim nExitGoldStandardShort As Integer

         ' goIndiLib is shared and created on first use by whichever test needs it.
         If goIndiLib Is Nothing Then
            goIndiLib = New CIndicatorLib
         End If

         ' Create VBA Stop
         oVBASTOP = CVotingEngineLib.CreateStopObject(sProgID)
         oPlottable = oVBASTOP
         ' A ProgID that yields no stop object ends the test without counting anything.
         If oVBASTOP Is Nothing Then Exit Sub
         oDPTest = New CDP
         CreateVBAStopDataSet(300, enuPeriodicity.enuPeriodDaily, 1, oDPTest, oTradePeriodPC, oDPMgr)

         ' ProgID matching ignores case. For any other ProgID all start records and expected exit
         ' bars stay 0.
         If StrComp(sProgID, "VBASTOP.RisingStop", CompareMethod.Text) = 0 Then
            nStartOfLongData = 0
            nPriceInd = 0
            nExitGoldStandardLong = 7
            nExitGoldStandardShort = 2
         ElseIf StrComp(sProgID, "VBASTOP.RangeStop", CompareMethod.Text) = 0 Then
            nStartOfLongData = 1
            nPriceInd = 151
            nExitGoldStandardLong = 233
            nExitGoldStandardShort = 237
         ElseIf StrComp(sProgID, "VBAStop.TrailingExtremeValue", CompareMethod.Text) = 0 Then
            nStartOfLongData = 1
            nPriceInd = 1
            nExitGoldStandardLong = 150
            nExitGoldStandardShort = 1

         End If

         ' Step through all units of price
         For oPriceUnit = enuPriceUnit.enuPriceUnitATR To enuPriceUnit.enuPriceUnitPoints
            ' The loop runs over the enum values from ATR to Points inclusive, so it relies on
            ' their numeric order.
            oVBASTOP.Unit = oPriceUnit

            ' Step through Use Close for Signals
            For nUseClosePrice = 0 To 1

               oVBASTOP.UseClosePrice = (nUseClosePrice = 1)

               ' The stops must be unfixed in order to modify. Set FixedValue to the default value.
               For i = 0 To oPlottable.NumParameters - 1
                  ' Every non-Boolean parameter is set to 1, so the expected bars apply with fixed
                  ' inputs.
                  If oPlottable.ParameterType(i) <> enuParamType.enuParamTypeBoolean Then
                     oPlottable.ParameterValue(i) = 1
                  End If
               Next i

               ' Test long signals
               lNumTests += 1

               ' The exit bar is preset to the last record, 299, as an upper limit; CalculateExit
               ' is expected to lower it to the bar where the stop fires.
               oTypeExitInfo.nExitBar = 299
               oVBASTOP.CalculateExit(True, oDPTest, goIndiLib, nStartOfLongData, oDPTest.ArrClose(nStartOfLongData), False, Nothing, Nothing, oTypeExitInfo)
               If oTypeExitInfo.nExitBar <> nExitGoldStandardLong Then
                  lNumFailed += 1
                  Log("TestVBAStop: " & sProgID & " Exit record different than gold standard (long signals)")
                  If bErrorOnFailure Then
                     Err.Raise(-1, "TestVBAStop", "Exit record different than gold standard (long signals)")
                  End If
               End If

               ' Test short signals
               lNumTests += 1

               oTypeExitInfo.nExitBar = 299
               ' The short test enters at the record given by nPriceInd at that bar's close, while
               ' the long test enters at nStartOfLongData.
               oVBASTOP.CalculateExit(False, oDPTest, goIndiLib, nPriceInd, oDPTest.ArrClose(nPriceInd), False, Nothing, Nothing, oTypeExitInfo)
               If oTypeExitInfo.nExitBar <> nExitGoldStandardShort Then
                  lNumFailed += 1
                  Log("TestVBAStop: " & sProgID & " Exit record different than gold standard (short signals)")
                  If bErrorOnFailure Then
                     Err.Raise(-1, "TestVBAStop", "Exit record different than gold standard (short signals)")
                  End If
               End If

            Next nUseClosePrice
         Next oPriceUnit

         CType(oVBASTOP, CPlottableBase).Dispose()

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Fills oDP with nNumRec synthetic bars, dated consecutively from nNumRec + 50 trading bars
   ''' before now. The pattern rises for 150 bars and falls afterwards.
   ''' </summary>
   Private Sub CreateVBAStopDataSet(ByVal nNumRec As Integer, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Int16, ByRef oDP As ZenveLor.IOTDP, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByRef oDPMgr As ZenveLor.IOTDPMgr)

      Dim nStartTBO As Integer
      Dim fOpen, fClose, fHigh, fLow, fVolume As Single
      Dim i As Integer

      ' DateBarsAfter steps back nNumRec + 50 bars from now, and the resulting date becomes the
      ' starting bar offset.
      nStartTBO = oTradePeriodPC.ConvertDateToTBO(oTradePeriodPC.DateBarsAfter(Now, 0 - (nNumRec + 50)))


      ' Set up test data
      oDP.Initialize("TestSymbol", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, 0, New CPeriod(nPeriod, nCompression), oTradePeriodPC, oDPMgr, Nothing, Nothing)
      ' The record count is set before prices are written into the slots.
      oDP.SetNumRec(nNumRec)

      fVolume = 1000
      For i = 0 To nNumRec - 1
         ' The open starts at 0 and rises by 0.5 times i each bar, and the high sits 0.2 times i
         ' above it. The low is the high minus i, but not below 0, and the close is the mean of
         ' open, high and low. For example, bar 1 has open 0.5, high 0.7, low 0 and close 0.4, and
         ' bar 2 has open 1.5, high 1.9, low 0 and close about 1.133. Volume grows 20% per bar,
         ' from 1000 to 1200 at bar 0.
         If i < 150 Then
            fOpen += (0.5F * i)
            fHigh = fOpen + (0.2F * i)
            fLow = IIf(fHigh - i < 0, 0, fHigh - i)
            fClose = (fOpen + fHigh + fLow) / 3
            fVolume += (0.2F * fVolume)
         Else
            ' From bar 150 on, the open falls by 0.35 times i each bar and volume shrinks 20% per
            ' bar. Over 300 bars the open drops below zero, and the low stays clamped at 0.
            fOpen -= (0.35F * i)
            fHigh = fOpen + (0.2F * i)
            fLow = IIf(fHigh - i < 0, 0, fHigh - i)
            fClose = (fOpen + fHigh + fLow) / 3
            fVolume -= (0.2F * fVolume)
         End If


         ' The last argument is open interest, set to 0; dates and bar offsets follow the starting
         ' offset one bar at a time.
         oDP.SetPrice(i, fOpen, fHigh, fLow, fClose, fVolume, 0)
         oDP.SetDate(i, oTradePeriodPC.ConvertTBOToDate(nStartTBO + i))
         oDP.TBO(i) = nStartTBO + i
      Next i

   End Sub

   ''' <summary>
   ''' Creates a VBA system by ProgID, runs CreateSignals over the 300-bar synthetic data with
   ''' non-Boolean parameters at 1, and checks the signal count and the first and last signals.
   ''' </summary>
   Public Sub TestVBASystem(ByVal sProgID As String, ByVal bErrorOnFailure As Boolean, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByRef oDPMgr As ZenveLor.IOTDPMgr, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim sError As String = String.Empty

      Try
         Dim i As Integer
         Dim nStartSig As Integer
         Dim nEndSig As Integer
         Dim oDPTest As ZenveLor.IOTDP
         Dim oSystem As ZenveLor.IOTSystem
         Dim oPlottable As ZenveLor.IZalviRo
         Dim oSignals As ZenveLor.IOTSignals

         If goIndiLib Is Nothing Then
            goIndiLib = New CIndicatorLib
         End If

         ' Create VBA system
         oSystem = CVotingEngineLib.CreateSystemObject(sProgID)
         oPlottable = oSystem
         If oSystem Is Nothing Then Exit Sub
         oDPTest = New CDP
         CreateVBAStopDataSet(300, enuPeriodicity.enuPeriodDaily, 1, oDPTest, oTradePeriodPC, oDPMgr)

         ' Only this ProgID sets the signal range to the whole data set, 0 to 299; for any other
         ' ProgID both bounds stay 0.
         If StrComp(sProgID, "VBASystem.RisingPeriodSystem", CompareMethod.Text) = 0 Then
            nStartSig = 0
            nEndSig = oDPTest.NumRec - 1
         End If

         ' The stops must be unfixed in order to modify. Set FixedValue to the default value.
         For i = 0 To oPlottable.NumParameters - 1
            If oPlottable.ParameterType(i) <> enuParamType.enuParamTypeBoolean Then
               oPlottable.ParameterValue(i) = 1
            End If
         Next i

         ' Test VBA system signals
         lNumTests += 1

         ' A new CSignals object receives the signals, and the checks below read it through the
         ' CSignals type.
         oSignals = New CSignals
         oSystem.CreateSignals(nStartSig, nEndSig, oDPTest, oSignals, goIndiLib)

         ' Passes only when the last signal is short, the first is long and there are NumRec - 1
         ' signals, which is 299 for 300 bars.
         If CType(oSignals, CSignals).LastSignal <> enuSignals.enuSignalsShort OrElse CType(oSignals, CSignals).ArrSignals(0) <> enuSignals.enuSignalsLong OrElse CType(oSignals, CSignals).NumberOfSignals <> oDPTest.NumRec - 1 Then
            lNumFailed += 1
            Log("TestVBASystem ( " & sProgID & "): Last signal changed for VBA system!")
            If bErrorOnFailure Then
               Err.Raise(-1, "TestVBASystem", "Last signal changed for VBA system!")
            End If
         End If

         CType(oSystem, CPlottableBase).Dispose()

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Runs the standard stop suite for one ProgID in order: property checks, bad data, plot speed,
   ''' future-data changes and parameter calculation. Each step updates the counters itself.
   ''' </summary>
   Public Sub TestStop(ByVal sProgID As String, ByVal oTesting As ZenveLor.IOTTesting, ByVal oOTGraphsLib As VTGraphs110.COTGraphsLib, ByVal oIndiLib As VTIndi110.CIndicatorLib, ByVal oChart As ZenveLor.IOTGraphManager, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByRef sResults As String)

      Dim sError As String = String.Empty

      Try
         If goIndiLib Is Nothing Then
            goIndiLib = New CIndicatorLib
         End If

         ' TestPlottableProperties also appends its messages to sResults.
         TestPlottableProperties(sProgID, bErrorOnFailure, lNumTests, lNumFailed, sResults)
         TestStopBadData(sProgID, oTesting, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)
         TestStopPlotSpeed(sProgID, oTesting, oOTGraphsLib, oChart, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)
         TestStopAntiCheat2(sProgID, oTesting, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)
         TestStopCalculateParams(sProgID, oTradePeriodPC, bShortRun, bErrorOnFailure, lNumTests, lNumFailed)
         goProcess.ProcessMajor = "Done"

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Returns how many position sets GetPositions can build. The value 21 matches its cases 0 to
   ''' 20, and 1 limits a caller to case 0, a single long stock position.
   ''' </summary>
   Public Shared Function GetNumPositionTests(ByVal bAll As Boolean) As Integer

      Dim sError As String = String.Empty

      Try
         ' bAll comes from the stop's PositionBased flag in most callers, so only position-based
         ' stops see the option combinations.
         If bAll Then
            Return 21
         End If
         Return 1

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Function

   ''' <summary>
   ''' Builds test position set n at record nEntryRec. Stock positions use fStockEntryValue as their
   ''' price; option legs are found and priced by GetSinglePositionOption. A quantity of 1 is long
   ''' and -1 is short. Returns Nothing when any leg cannot be built, and an empty list for an n
   ''' outside 0 to 20.
   ''' </summary>
   Public Shared Function GetPositions(ByVal n As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal nEntryRec As Integer, ByVal fStockEntryValue As Single, ByVal bAllowActualContracts As Boolean) As List(Of ZenveLor.CPositionInfo)
      Dim sError As String = String.Empty

      Try
         Dim aoPos As New List(Of ZenveLor.CPositionInfo)
         Dim i As Integer

         ' Don't mix different types
         Select Case n
         ' Cases 0 to 5 hold a single position: long or short stock, then long call, short call,
         ' long put and short put, each one strike in the money.
         Case 0
            aoPos.Add(GetSinglePosition(1, fStockEntryValue, oDP.SymbolType))
         Case 1
            aoPos.Add(GetSinglePosition(-1, fStockEntryValue, oDP.SymbolType))
         Case 2
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 3
            aoPos.Add(GetSinglePositionOption(-1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 4
            aoPos.Add(GetSinglePositionOption(1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 5
            aoPos.Add(GetSinglePositionOption(-1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         ' Cases 6 to 13 pair a long or short stock with one option leg, and cases 14 to 17 pair a
         ' call with a put.
         Case 6
            aoPos.Add(GetSinglePosition(1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 7
            aoPos.Add(GetSinglePosition(1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 8
            aoPos.Add(GetSinglePosition(1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(-1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 9
            aoPos.Add(GetSinglePosition(1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(-1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 10
            aoPos.Add(GetSinglePosition(-1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 11
            aoPos.Add(GetSinglePosition(-1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 12
            aoPos.Add(GetSinglePosition(-1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(-1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 13
            aoPos.Add(GetSinglePosition(-1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(-1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))

         Case 14
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 15
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 16
            aoPos.Add(GetSinglePositionOption(-1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
         Case 17
            aoPos.Add(GetSinglePositionOption(-1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))

         ' Cases 18 to 20 add legs with in-the-money offsets of 2 and -1; a negative offset asks
         ' for out-of-the-money strikes.
         Case 18 ' Spread - same dates, different prices
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, 2, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))

         Case 19 ' Calendar - different expiration months
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, 2, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, -1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))

         Case 20 ' Spreads and stock
            aoPos.Add(GetSinglePosition(1, fStockEntryValue, oDP.SymbolType))
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(1, True, 1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, 2, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))
            aoPos.Add(GetSinglePositionOption(-1, False, -1, nEntryRec, fStockEntryValue, oDP, bAllowActualContracts))

         End Select

         ' A single missing leg discards the whole set, so callers skip combinations that cannot
         ' be priced.
         For i = 0 To aoPos.Count - 1
            If aoPos(i) Is Nothing Then
               Return Nothing
            End If
         Next

         Return aoPos

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try

   End Function

   ''' <summary>
   ''' Builds a stock-type position with no data attached; the entry price also serves as the stock
   ''' price at entry.
   ''' </summary>
   Private Shared Function GetSinglePosition(ByVal fQuantity As Single, ByVal fEntryPrice As Single, ByVal nSymbolType As ZenveLor.enuSymbolType) As ZenveLor.CPositionInfo
      Dim pos As ZenveLor.CPositionInfo
      ' The data argument is Nothing for plain stock positions.
      pos = New ZenveLor.CPositionInfo(Nothing, True)
      pos.EntryPrice = fEntryPrice
      pos.Quantity = fQuantity
      pos.SymbolType = nSymbolType

      pos.StockPriceAtEntry = fEntryPrice

      Return pos
   End Function

   ''' <summary>
   ''' Builds one option leg. It finds a contract a given number of strikes from the money that
   ''' expires at least 20 days and one month after entry, then prices the contract at entry with
   ''' the position's interest rate and implied volatility. Returns Nothing when no contract is
   ''' found, or when contracts near today are disallowed and the entry is too recent.
   ''' </summary>
   Private Shared Function GetSinglePositionOption(ByVal fQuantity As Single, ByVal bCall As Boolean, ByVal nITM As Integer, ByVal nEntryRec As Integer, ByVal fStockEntryValue As Single, ByVal oDP As ZenveLor.CNSDPBase, ByVal bAllowActualContracts As Boolean) As ZenveLor.CPositionInfo
      Dim pos As ZenveLor.CPositionInfo
      Dim oOptionContract As ZenveLor.IOptionContract
      Dim dtEntryDate As Date
      Dim fOptionPrice As Single

      pos = New ZenveLor.CPositionInfo(oDP, True)
      ' All dates below come from the entry record of oDP.
      dtEntryDate = oDP.Date(nEntryRec)

      ' The expiry search looks 20 days and one month past the entry date.
      Dim lExpirationDaysInFuture As Int32 = 20
      Dim lExpMonthsInFuture As Int32 = 1

      If bAllowActualContracts = False Then
         ' Without actual contracts, the entry plus 20 days plus two months must not be later than
         ' one month before today. This means the entry must lie roughly three months and three
         ' weeks in the past; later entries return Nothing.
         If dtEntryDate.AddDays(lExpirationDaysInFuture).AddMonths(lExpMonthsInFuture + 1) > Now.Date.AddMonths(-1) Then
            Return Nothing
         End If
      End If

      pos.Quantity = 1
      pos.SymbolType = enuSymbolType.enuSymbolTypeOption

      ' Math.Abs(nITM) gives the strike distance and the sign of nITM chooses in or out of the
      ' money. When no positive stock value is given, a fixed underlying value of 5 is used for
      ' the search.
      If fStockEntryValue > 0 Then
         oOptionContract = oDP.OptionData.GetContractsByInTheMoney(Math.Abs(nITM), (nITM > 0), IOptionable.enuMoneyOffset.enuStrike, lExpirationDaysInFuture, lExpMonthsInFuture, bCall, fStockEntryValue, dtEntryDate, oDP.Symbol, False, False)
      Else
         oOptionContract = oDP.OptionData.GetContractsByInTheMoney(Math.Abs(nITM), (nITM > 0), IOptionable.enuMoneyOffset.enuStrike, lExpirationDaysInFuture, lExpMonthsInFuture, bCall, 5, dtEntryDate, oDP.Symbol, False, False)
      End If

      ' No matching contract means no leg.
      If oOptionContract Is Nothing Then Return Nothing

      pos.Symbol = oOptionContract.Contract.Symbol
      pos.SymbolType = enuSymbolType.enuSymbolTypeOption
      pos.Contract = oOptionContract.Contract
      pos.StockPriceAtEntry = fStockEntryValue

      ' CalculateOptionValue returns the option price through fOptionPrice, which becomes the
      ' entry price; the position keeps the stock value at entry for later valuation.
      CalculateOptionValue(pos.Contract.Call, fStockEntryValue, pos.Contract.StrikePrice, pos.Interest(nEntryRec), pos.IV(nEntryRec), oDP.Date(nEntryRec), pos.Contract.ExpirationDate, fOptionPrice)
      pos.EntryPrice = fOptionPrice
      pos.StockPriceAtEntry = fStockEntryValue

      Return pos

   End Function

   ''' <summary>
   ''' Runs a stop against two 500-bar data sets with spare array slots. It covers both close-price
   ''' settings, every price unit, every position set and a grid of the first two parameter values.
   ''' It checks that an exit never comes before the entry, that a preset exit bar is never raised,
   ''' and that a lowered exit bar comes with a changed exit signal. The test has no Try of its own,
   ''' so a raised error travels to the caller's Catch.
   ''' </summary>
   Private Sub TestStopBadData(ByVal sProgID As String, ByVal oTesting As ZenveLor.IOTTesting, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim nPos As Integer
      Dim nPosTest As Integer
      Dim nRec As Integer
      Dim n As Integer
      Dim dTimer As Long
      Dim oDPTest As ZenveLor.CNSDPBase
      Dim aoZigZag() As Int16
      Dim nPriceInd As Integer
      Dim oPlottable As ZenveLor.IZalviRo
      Dim oStop As ZenveLor.CStopBase
      Dim oTypeExitInfo As ZenveLor.INSStops.TypeExitInfo
      Dim aoPos() As ZenveLor.CPositionInfo = Nothing
      Dim lstPos As List(Of ZenveLor.CPositionInfo)
      Dim sError As String = Nothing
      Dim i As Int32
      Dim oPriceUnit As enuPriceUnit
      Dim nUseClosePrice As Integer
      Dim sResultString As String

      ' The same stop object is reused for every combination, so parameter values set in one pass
      ' carry into the next until they are set again.
      oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
      oPlottable = oStop

      dTimer = Now.Ticks
      For nPos = 0 To 1

         ' A realistic stock with fairly lengthy history
         oDPTest = New CDP
         ' Data sets 0 and 1, 500 daily records each.
         oTesting.CreateDataSet(nPos, oDPTest, 500, enuPeriodicity.enuPeriodDaily, 1, True)

         ' Re-initializes the data as a stock and loads its option data, so option position sets
         ' can find contracts.
         CType(oDPTest, CDP).Initialize("DELL", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, 0, oDPTest.Period, CType(oDPTest, CDP).TradePeriodPC, CType(oDPTest, CDP).GetDPMgr(), Nothing, Nothing, True)
         oDPTest.OptionData = modUtilityMain.goOptionsDataManager.LoadOptionable(oDPTest.Symbol, oDPTest.Country, oDPTest.Exchange, oDPTest.SymbolType)

         ' Realistic data
         ResizeDPArrays(oDPTest, 4)

         ' ResizeDPArrays has already added five spare slots to every price array without raising
         ' NumRec.
         For nUseClosePrice = 0 To 1
            ' Step through all units of price
            For oPriceUnit = enuPriceUnit.enuPriceUnitATR To enuPriceUnit.enuPriceUnitPoints

               ' Loop through all position combinations
               For nPosTest = 0 To GetNumPositionTests(oStop.PositionBased) - 1

                  ' nPriceInd and n each step through -20, -10, 0 and on up to 50, eight values
                  ' each. -20 leaves the parameter as it is, and the outer guards run the -20 pass
                  ' alone when the stop lacks the parameters to vary.
                  For nPriceInd = -20 To 50 Step 10

                     ' Toggle doesn't need a parameter change
                     If oPlottable.NumParameters >= 1 Or nPriceInd = -20 Then

                        ' Skipped unless the stop has at least one parameter or this is the -20
                        ' pass.
                        For n = -20 To 50 Step 10

                           Select Case oPriceUnit
                           Case enuPriceUnit.enuPriceUnitPoints
                              goProcess.ProcessMajor = sProgID & " (" & nPos & ") - Points - " & IIf(oStop.UseClosePrice, "Close Price", "High/Low Price") & ", " & nUseClosePrice & ", " & nPosTest & ", " & nPriceInd & ", " & n
                           Case enuPriceUnit.enuPriceUnitPercent
                              goProcess.ProcessMajor = sProgID & " (" & nPos & ") - Percent - " & IIf(oStop.UseClosePrice, "Close Price", "High/Low Price") & ", " & nUseClosePrice & ", " & nPosTest & ", " & nPriceInd & ", " & n
                           Case enuPriceUnit.enuPriceUnitATR
                              goProcess.ProcessMajor = sProgID & " (" & nPos & ") - ATR - " & IIf(oStop.UseClosePrice, "Close Price", "High/Low Price") & ", " & nUseClosePrice & ", " & nPosTest & ", " & nPriceInd & ", " & n

                           End Select
                           goProcess.DoEvents(False)

                           ' Toggle doesn't need a parameter change (just set it once)
                           If oPlottable.NumParameters >= 2 Or n = -20 Then

                              ' Skipped unless the stop has at least two parameters or this is the
                              ' -20 pass of n.
                              oStop.Unit = oPriceUnit
                              oStop.UseClosePrice = (nUseClosePrice = 1)

                              ' Parameter 0 takes nPriceInd, for example 30, except on the -20
                              ' pass.
                              If oPlottable.NumParameters >= 1 And Not nPriceInd = -20 Then
                                 oPlottable.ParameterValue(0) = nPriceInd
                              End If
                              ' Parameter 1 takes n only when the stop has more than two
                              ' parameters and this is not the -20 pass.
                              If oPlottable.NumParameters > 2 And Not n = -20 Then
                                 oPlottable.ParameterValue(1) = n
                              End If

                              ' A fresh zig-zag array of 501 zeros per combination; random values
                              ' are planted only at the entry records below.
                              ReDim aoZigZag(500)

                              ' Test bad data to check to see if AddPrice works correctly
                              For nRec = 0 To 499 Step 100
                                 ' Entries are tried at records 0, 100, 200, 300 and 400. A
                                 ' Nothing list means the position set cannot be built for that
                                 ' record, and that entry is skipped.
                                 lstPos = GetPositions(nPosTest, oDPTest, nRec, oDPTest.Close(nRec), False)
                                 If lstPos Is Nothing Then aoPos = Nothing Else aoPos = lstPos.ToArray

                                 ' Make sure given data does not come out with an exit that is prior to the entry
                                 If Not aoPos Is Nothing Then

                                    ' A random value from 0 to 100 at the entry record.
                                    aoZigZag(nRec) = CShort(Rnd() * 100)

                                    ' Now test
                                    oTypeExitInfo.nExitBar = 499
                                    ' With the exit bar preset to 499, the stop may move the exit
                                    ' earlier but not before the entry record.
                                    oStop.CalculateExit(True, oDPTest, goIndiLib, nRec, oDPTest.Close(nRec), False, aoZigZag, aoZigZag, aoPos, oTypeExitInfo)
                                    ' Passes when the exit bar is at or after the entry record.
                                    If Not (oTypeExitInfo.nExitBar >= nRec Or nRec = 499) Then
                                       lNumFailed += 1
                                       If bErrorOnFailure Then
                                          Err.Raise(-1)
                                       End If
                                       sError = "Stop: %1; "
                                       sError = TL(sError, sProgID)
                                       sError = sError & TL("Error: A stop given a long signal has fired prior to or equal to the entry.")
                                    End If
                                    oTypeExitInfo.nExitBar = 499
                                    oStop.CalculateExit(False, oDPTest, goIndiLib, nRec, oDPTest.Close(nRec), False, aoZigZag, aoZigZag, aoPos, oTypeExitInfo)
                                    If Not (oTypeExitInfo.nExitBar >= nRec Or nRec = 499) Then
                                       lNumFailed += 1
                                       If bErrorOnFailure Then
                                          Err.Raise(-1)
                                       End If
                                       sError = "Stop: %1; "
                                       sError = TL(sError, sProgID)
                                       sError = sError & TL("Error: A stop given a short signal has fired prior to or equal to the entry.")
                                    End If
                                    If Len(sError) > 0 Then
                                       Log(sError)
                                       sError = ""
                                    End If
                                 End If
                              Next nRec

                              ' Now test for any changes in the past
                              For nRec = 0 To 499 Step 100
                                 ' For each entry record, the preset exit bar i runs from the
                                 ' entry to 25 bars later, capped at 499: entry 400 tries 400 to
                                 ' 425.
                                 For i = nRec To IIf(nRec + 25 < 499, nRec + 25, 499)
                                    lstPos = GetPositions(nPosTest, oDPTest, nRec, oDPTest.Close(nRec), False)
                                    If lstPos Is Nothing Then aoPos = Nothing Else aoPos = lstPos.ToArray

                                    ' Make sure given data does not come out with an exit that is prior to the entry
                                    If Not aoPos Is Nothing Then

                                       ' Now test
                                       oTypeExitInfo.nExitBar = i
                                       ' Each call starts from exit bar i and the end-of-data
                                       ' signal, so any change the stop makes shows up against
                                       ' these known values.
                                       oTypeExitInfo.nSigExit = ZenveLor.enuStops.enuStopEndOfData
                                       oStop.CalculateExit(True, oDPTest, goIndiLib, nRec, oDPTest.Close(nRec), False, aoZigZag, aoZigZag, aoPos, oTypeExitInfo)

                                       ' The exit bar may only stay the same or move earlier.
                                       If oTypeExitInfo.nExitBar > i Then
                                          lNumFailed += 1
                                          If bErrorOnFailure Then
                                             Err.Raise(-1, "TestStop", "Exit record increased. Should decrease only!")
                                          End If
                                          sError = "Stop: %1; "
                                          sError = TL(sError, sProgID)
                                          sError = sError & TL("Error: A stop given a long signal has increased the exit record it was given.  This value should only decrease.")
                                       ElseIf oTypeExitInfo.nExitBar < i AndAlso oTypeExitInfo.nSigExit = ZenveLor.enuStops.enuStopEndOfData Then
                                          lNumFailed += 1
                                          If bErrorOnFailure Then
                                             Err.Raise(-1, "TestStop", "Exitrecord set, but not the exit signal!")
                                          End If
                                          sError = "Stop: %1; "
                                          sError = TL(sError, sProgID)
                                          sError = sError & TL("Error: A stop given a long signal has set the exit record but not the exit signal.")
                                       End If

                                       ' Now test
                                       oTypeExitInfo.nExitBar = i
                                       oTypeExitInfo.nSigExit = ZenveLor.enuStops.enuStopEndOfData
                                       oStop.CalculateExit(False, oDPTest, goIndiLib, nRec, oDPTest.Close(nRec), False, aoZigZag, aoZigZag, aoPos, oTypeExitInfo)

                                       If oTypeExitInfo.nExitBar > i Then
                                          lNumFailed += 1
                                          If bErrorOnFailure Then
                                             Err.Raise(-1, "TestStop", "Exit record increased. Should decrease only!")
                                          End If
                                          sError = "Stop: %1; "
                                          sError = TL(sError, sProgID)
                                          sError = sError & TL("Error: A stop given a short signal has increased the exit record it was given.  This value should only decrease.")
                                       ElseIf oTypeExitInfo.nExitBar < i AndAlso oTypeExitInfo.nSigExit = ZenveLor.enuStops.enuStopEndOfData Then
                                          lNumFailed += 1
                                          If bErrorOnFailure Then
                                             Err.Raise(-1, "TestStop", "Exitrecord set, but not the exit signal!")
                                          End If
                                          sError = "Stop: %1; "
                                          sError = TL(sError, sProgID)
                                          sError = sError & TL("Error: A stop given a short signal has set the exit record but not the exit signal.")
                                       End If
                                    End If
                                 Next i
                              Next nRec
                           End If

                           ' A pending runtime error is logged as a failure with its number and
                           ' description and then cleared, so it does not carry over into the next
                           ' combination.
                           If Err.Number <> 0 Then
                              sError = "Stop: %1; "
                              sError = TL(sError, sProgID)
                              sError = sError & TL("Error: An error (%1) occurred while testing the indicator against bad data.  The description of this error is: '%2'", Err.Number, Err.Description)
                              lNumFailed += 1
                              Err.Clear()
                           End If

                           If Len(sError) > 0 Then
                              Log(sError)
                              sError = ""
                           End If

                        Next n
                     End If
                  Next nPriceInd
               Next nPosTest

            Next oPriceUnit
         Next nUseClosePrice
      Next nPos

      ' Pads the ProgID to 50 characters and appends the elapsed seconds: a 20-character ProgID
      ' gets 30 spaces. A ProgID longer than 50 characters makes Space throw.
      sResultString = sProgID & ": " & Space(50 - Len(sProgID)) & Format((Now.Ticks - dTimer) / 10000000, "0.00")
      Log(sResultString)
      CType(oStop, ZenveLor.IZalviRo).Dispose()

      lNumTests += 1

   End Sub

   ''' <summary>
   ''' Checks a plottable object's line widths, parameter metadata, optimization grid size and line
   ''' colors. Failures add to lNumFailed and, for the grid size and color checks, also to sResults.
   ''' The error is raised only when bErrorOnFailure is set.
   ''' </summary>
   Public Sub TestPlottableProperties(ByVal sProgID As String, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer, ByRef sResults As String)
      Dim sError As String = String.Empty

      Try
         Dim lNumTries As Long
         Dim i As Integer
         Dim oLineColor As System.Drawing.Color
         Dim oTestStop As ZenveLor.CStopBase
         Dim oPlottable As ZenveLor.CPlottableBase
         Dim sOptValue As String
         Dim sText As String

         oTestStop = CVotingEngineLib.CreatePlottableObject(sProgID)
         oPlottable = oTestStop

         lNumTests += 1


         ' Test line widths
         For i = 0 To oPlottable.NumLines - 1
            ' Every line must be at least 1 wide.
            If oPlottable.LineWidth(i) < 1 Then
               lNumFailed += 1
               If bErrorOnFailure Then
                  Err.Raise(-1, "CTesting.TestPlottableProperties", "Line width is too small: " & CInt(oPlottable.LineWidth(i)))
               End If
            End If
         Next i

         ' Test the optimization properties
         For i = 0 To oPlottable.NumParameters - 1
            ' Float parameters are set to 2 and every metadata getter is read once, which fails on
            ' any getter that throws.
            If oPlottable.ParameterType(i) = enuParamType.enuParamTypeFloat Then
               oPlottable.ParameterValue(i) = 2
               sOptValue = oPlottable.ParameterOptimized(i) & oPlottable.ParameterMinValue(i) & oPlottable.ParameterMaxValue(i) & _
               oPlottable.ParameterIncrementValue(i) & oPlottable.ParameterFixedValue(i) & oPlottable.ParameterName(i) & _
               oPlottable.ParameterDisplayMin(i) & oPlottable.ParameterDisplayMax(i) & oPlottable.ParameterValue(i)

            ElseIf oPlottable.ParameterType(i) = enuParamType.enuParamTypeBoolean Then
               ' Boolean parameters are cleared through the string setter and then restored from
               ' the saved text.
               sText = oPlottable.ParameterValueString(i)
               oPlottable.ParameterValueString(i) = ""
               oPlottable.ParameterValueString(i) = sText
               sText = oPlottable.ParameterValueString(i)
            End If
         Next i

         ' Increment check first
         lNumTries = 1

         ' Counts optimization runs as the product, over optimized non-Boolean parameters, of 1
         ' plus the whole number of steps. A range of 1 to 10 with step 1 gives 10; two such
         ' parameters give 100.
         For i = 0 To oPlottable.NumParameters - 1
            If oPlottable.ParameterType(i) <> enuParamType.enuParamTypeBoolean Then
               If oPlottable.ParameterOptimized(i) Then
                  ' Fix truncates, so a range of 1 to 10 with step 4 gives 1 plus 2, which is 3
                  ' values.
                  lNumTries = lNumTries * (1 + Fix((oPlottable.ParameterMaxValue(i) - oPlottable.ParameterMinValue(i)) / oPlottable.ParameterIncrementValue(i)))
               End If
            End If
         Next i

         ' More than 300 runs fails: three parameters with 10 values each give 1000.
         If lNumTries > 300 Then
            lNumFailed += 1
            sResults = sResults & "TestPlottableProperties: Too many optimization iterations: " & lNumTries & "!" & vbCrLf
            If bErrorOnFailure Then
               Err.Raise(-1, "CTesting.TestPlottableProperties", "Too many optimization iterations: " & lNumTries & "!")
            End If
         End If


         ' Test the color properties
         For i = 0 To oPlottable.NumLines - 1

            ' Every line is set to Brown and read back.
            oPlottable.LineColor(i) = Drawing.Color.Brown
            oLineColor = oPlottable.LineColor(i)

            ' Color equality compares the known-color identity as well as the ARGB value, so an
            ' object that stores only ARGB and returns a rebuilt Color fails this check.
            If oLineColor <> Drawing.Color.Brown Then
               If bErrorOnFailure Then
                  Err.Raise(-1, "CTesting.TestPlottableProperties", "Line color does not match what was set!")
               End If

               sError = "Indicator: %1; "
               sError = TL(sError, oPlottable.Name)
               sError = sError & TL("Error: The line color did not match what was set, make sure line colors are being saved properly.")

               Log(sError)
               sResults = sResults & vbCrLf & sError
               sError = ""
               lNumFailed += 1

            End If
         Next i


      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Times plotting a stop through a fresh system plot for data sets 0 and 1, every position set,
   ''' and data sizes from 0 to 50 records. Each plot gets alternating long and short signals
   ''' followed by an exit. Plot errors are read once at the end from the graphs library's
   ''' ErrorOccurred flag.
   ''' </summary>
   Public Sub TestStopPlotSpeed(ByVal sProgID As String, ByVal oTesting As ZenveLor.IOTTesting, ByVal oOTGraphsLib As VTGraphs110.COTGraphsLib, ByVal oChart As ZenveLor.IOTGraphManager, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim sError As String = String.Empty

      ' A zig zag low/high points array used for the long and short signal calculations
      Dim anZigZag() As Int16

      ' A structure used to define position information like entry date/time, price, name, etc.
      Dim aoPos() As ZenveLor.CPositionInfo
      Dim dTimer As Long
      ' Declared outside the loops, so its value carries from one data size to the next; it is
      ' both the signal loop counter and the entry record for the position set.
      Dim nPr4 As Integer   'price index

      Try

         Dim oDPTest As ZenveLor.CNSDPBase
         Dim i As Integer
         Dim n As Integer

         Dim oVoteLine As ZenveLor.IOTSystemPlotEx
         Dim nPr2 As Integer   'price index
         Dim oSignal As ZenveLor.CSignalsBase
         Dim oStop As ZenveLor.CStopBase
         Dim sResultString As String
         Dim sParam As String = ""

         oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
         oVoteLine = New VTGraphs110.CSystemPlot

         oStop.Unit = enuPriceUnit.enuPriceUnitATR

         ' Get parameters as a string
         If oStop.NumParameters > 0 Then
            ' Builds the parameter list used in the plot name: values 3 and 2.5 give "3, 2.5"
            ' after the trailing separator is cut.
            For nPr2 = 0 To oStop.NumParameters - 1
               sParam = sParam & oStop.ParameterValue(nPr2) & ", "
            Next nPr2

            ' Removes the final ", " left by the loop.
            sParam = Left(sParam, Len(sParam) - 2)
         Else
            sParam = ""
         End If

         ' The timing covers every plot.
         dTimer = Now.Ticks

         For i = 0 To 1

            goProcess.ProcessMajor = sProgID & " (" & i & ") - ATR - Plotting"

            ' Step through all position combinations
            For n = 0 To GetNumPositionTests(oStop.PositionBased) - 1
               ' nPr2 is the record count of the data set, from 0 to 50, so very short data sets
               ' are plotted too.
               For nPr2 = 0 To 50

                  ' Get set up to calculate
                  oDPTest = New CDP
                  ' Record counts of 0 and 1 are included.
                  oTesting.CreateDataSet(i, oDPTest, nPr2, enuPeriodicity.enuPeriodDaily, 1, True)

                  CType(oDPTest, CDP).Initialize("DELL", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, 0, oDPTest.Period, CType(oDPTest, CDP).TradePeriodPC, CType(oDPTest, CDP).GetDPMgr(), Nothing, Nothing, True)

                  oDPTest.OptionData = modUtilityMain.goOptionsDataManager.LoadOptionable(oDPTest.Symbol, oDPTest.Country, oDPTest.Exchange, oDPTest.SymbolType)

                  ' Get the buy and sell signals in order to draw annotations
                  ' For futures options, one year back may not yet have price data for an option
                  If nPr4 < oDPTest.NumRec Then
                     ' The entry record is the value nPr4 kept from the previous data size: after
                     ' a size of 9 it is 8, and after a size of 1 or less it is 0. When it is not
                     ' below NumRec, aoPos keeps its previous value.
                     aoPos = GetPositions(n, oDPTest, nPr4, oDPTest.Open(nPr4), False).ToArray
                  End If

                  oSignal = New CSignals

                  ' Signals alternate from record 0: a size of 4 gives long at 0, short at 1 and
                  ' long at 2, followed by the exit at 3.
                  For nPr4 = 0 To nPr2 - 2
                     oSignal.AddSignal(IIf(nPr4 Mod 2 = 0, ZenveLor.enuSignals.enuSignalsLong, ZenveLor.enuSignals.enuSignalsShort), nPr4, aoPos)
                  Next nPr4

                  ' The exit sits on the last record, and only when there is at least one record.
                  If nPr2 > 0 Then oSignal.AddSignal(ZenveLor.enuSignals.enuSignalsExit, nPr2 - 1)

                  ' Now plot
                  oVoteLine.Initialize(oChart, oDPTest, enuPeriodicity.enuPeriodDaily, 1, "", enuPlotType.enuPlotTypeSystem, enuPCDChartZone.enuChartZoneSystemPlot)
                  oVoteLine.Name = oStop.Name & " (" & sParam & ")"

                  ' The same zig-zag array is passed for both zig-zag arguments.
                  oStop.Plot(oDPTest, oSignal, goIndiLib, oVoteLine, anZigZag, anZigZag)

                  oVoteLine.Terminate(False)
               Next nPr2
            Next n
         Next i

         ' Check for errors
         If oOTGraphsLib.ErrorOccurred Then
            ' The error flag is read once, after all plots, so any plot error adds a single
            ' failure.
            sError = "Stop: %1; "
            sError = TL(sError, sProgID)
            sError = sError & TL("Error: An error occurred while plotting the stop against bad data.")
            Log(sError)
            sError = ""
            lNumFailed += 1
         End If

         sResultString = sProgID & " plot: " & Space(50 - Len(sProgID)) & Format((Now.Ticks - dTimer) / 10000000, "0.00")
         Log(sResultString)
         CType(oStop, CPlottableBase).Dispose()

         lNumTests += 1

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' For each entry record from 200 to 300, data set, price unit and side, computes the stop's
   ''' level at entry. It then rewrites that entry bar's high, low and close near the level, adds
   ''' 1500 to its volume and recomputes. An active stop must report the same level both times. All
   ''' problems add a single failure at the end. TestStop does not call this test.
   ''' </summary>
   Public Sub TestStopAntiCheat1(ByVal sProgID As String, ByVal oTesting As ZenveLor.IOTTesting, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
      Dim sError As String = Nothing
      Dim aoZigZag() As Int16
      Dim lNumFailedError As [Boolean] = Nothing
      Dim nCurLow As Single
      Dim nLastHigh As Single
      Dim nVolume As Single
      Dim nRec As Integer
      Dim n As Integer
      Dim nSide As Integer
      Dim nBuySell As Integer
      Dim bSelected As Boolean
      Dim oDP As ZenveLor.IOTDP
      Dim oPlottable As ZenveLor.IZalviRo
      Dim oStop As ZenveLor.INSStops
      Dim sBuySellText As String
      Dim sPriceIndText As String
      Dim oPriceUnit As enuPriceUnit

      Dim oTypeExitInfo As ZenveLor.INSStops.TypeExitInfo
      Dim oTypeExitInfo2 As ZenveLor.INSStops.TypeExitInfo
      Dim nCurrentStopValue1 As Single
      Dim nCurrentStopValue2 As Single
      Dim nNewCurrent1 As Single
      Dim nNewCurrent2 As Single

      Try
         sError = ""

         lNumTests += 1

         oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
         oPlottable = oStop

         ' 101 entry records, times two data sets, the price units and two sides.
         For nRec = 200 To 300
            For n = 0 To 1

               For oPriceUnit = enuPriceUnit.enuPriceUnitATR To enuPriceUnit.enuPriceUnitPoints
                  For nSide = 0 To 1
                     goProcess.DoEvents(False)

                     Select Case oPriceUnit
                     Case enuPriceUnit.enuPriceUnitATR
                        sBuySellText = "ATR"
                     Case enuPriceUnit.enuPriceUnitPercent
                        sBuySellText = "Percent"
                     Case enuPriceUnit.enuPriceUnitPoints
                        sBuySellText = "Points"
                     Case Else
                        sBuySellText = ""
                     End Select

                     Select Case nSide
                     Case 0
                        sPriceIndText = "Short"
                     Case Else
                        sPriceIndText = "Long"
                     End Select

                     goProcess.ProcessMajor = TL("Testing: %1 (%2, %3, %4, %5, %6); Anti-Cheat 1", sProgID, nRec, n, 500, sBuySellText, sPriceIndText)

                     ' Set up
                     oStop.Unit = oPriceUnit
                     oStop.UseClosePrice = False
                     bSelected = (nSide <> 0)
                     ' nBuySell is set to the end-of-data value here and then used to pick how the
                     ' prices are nudged below.
                     nBuySell = ZenveLor.enuStops.enuStopEndOfData
                     oDP = New CDP
                     oTesting.CreateDataSet(n, oDP, 500, enuPeriodicity.enuPeriodDaily, 1, True)

                     ' These calculate exit functions calculate the stop level
                     nCurLow = oDP.Close(nRec)
                     ' The exit bar is preset to the entry record.
                     oTypeExitInfo2.nExitBar = nRec
                     oStop.CalculateExit(bSelected, oDP, goIndiLib, nRec, nCurLow, False, aoZigZag, aoZigZag, oTypeExitInfo2)

                     ' The compared level is the loss level when it is positive, and otherwise the
                     ' profit level.
                     If oTypeExitInfo2.fCurrentLossLevel > 0 Then
                        nCurrentStopValue2 = oTypeExitInfo2.fCurrentLossLevel
                     Else
                        nCurrentStopValue2 = oTypeExitInfo2.fCurrentProfitLevel
                     End If


                     ' Figure out new values, but make the day planted less of an impact on level
                     nVolume = oDP.Volume(nRec) + 1500

                     ' The new high and low land within 0.2 of the stop level, on either side of
                     ' it; Rnd returns values from 0 up to but not including 1.
                     If nBuySell <> ZenveLor.enuStops.enuStopEndOfData Then
                        nNewCurrent2 = nCurrentStopValue2 + (0.2F * Rnd())
                        nNewCurrent1 = nCurrentStopValue2 - (0.2F * Rnd())
                     Else
                        nNewCurrent2 = nCurrentStopValue2 - (0.2F * Rnd())
                        nNewCurrent1 = nCurrentStopValue2 + (0.2F * Rnd())
                     End If

                     ' The close is written up to 0.2 below the stop level.
                     nLastHigh = nCurrentStopValue2 - (0.2F * Rnd())

                     ' Add a price
                     oDP.SetPrice(nRec, oDP.Open(nRec), _
                       nNewCurrent2, nNewCurrent1, nLastHigh, nVolume, oDP.OpenInt(nRec))

                     ' Check to make sure we get the same values
                     oTypeExitInfo.nExitBar = nRec
                     ' The same inputs, recomputed after the entry bar was rewritten.
                     oStop.CalculateExit(bSelected, oDP, goIndiLib, nRec, nCurLow, False, aoZigZag, aoZigZag, oTypeExitInfo)

                     ' The choice between loss and profit level follows the first result, so both
                     ' values are read from the same field.
                     If oTypeExitInfo2.fCurrentLossLevel > 0 Then
                        nCurrentStopValue1 = oTypeExitInfo.fCurrentLossLevel
                     Else
                        nCurrentStopValue1 = oTypeExitInfo.fCurrentProfitLevel
                     End If
                     ' Counted only when the first result was active.
                     If Not nCurrentStopValue2 = nCurrentStopValue1 And oTypeExitInfo2.bActive Then
                        lNumFailedError = True
                        If bErrorOnFailure Then
                           Err.Raise(-1, "CTesting.TestStopAntiCheat1", oPlottable.Name & " has changed STOP LEVEL (Price) when changing data on entry bar: " & nRec)
                        Else
                           sError = "Stop: %1; "
                           sError = TL(sError, sProgID)
                           sError = sError & TL("Error: A stop has changed STOP LEVEL (Price) when changing data on entry bar: %1", nRec)
                        End If
                     End If
                     If Len(sError) > 0 Then
                        Log(sError)
                        sError = ""
                     End If

                     ' New resets both structures to default values, so nothing carries into the
                     ' next iteration.
                     oTypeExitInfo2 = New ZenveLor.INSStops.TypeExitInfo
                     oTypeExitInfo = New ZenveLor.INSStops.TypeExitInfo
                  Next nSide
               Next oPriceUnit
            Next n
         Next nRec

         ' Clean up
         CType(oStop, CPlottableBase).Dispose()

         ' Any number of level changes adds exactly one failure.
         If lNumFailedError Then
            lNumFailed += 1
         End If

         ' Clean out the process line
         goProcess.ProcessMajor = ""

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' For each entry record from 200 to 300, data set, price unit, close-price setting and position
   ''' set, computes the exit from the entry to the end of the data. It then adds small random noise
   ''' to every bar after that exit and recomputes. The exit bar, loss level and profit level must
   ''' not change. It also fails if the stop is never active in any run. All problems add a single
   ''' failure at the end.
   ''' </summary>
   Public Sub TestStopAntiCheat2(ByVal sProgID As String, ByVal oTesting As ZenveLor.IOTTesting, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
      Dim sError As String = Nothing
      Dim anZigZag() As Int16
      Dim aoPos() As ZenveLor.CPositionInfo = Nothing
      Dim lNumFailedError As [Boolean] = Nothing
      Dim bEverActive As Boolean = Nothing
      Dim nCurHigh As Single
      Dim nCurLow As Single
      Dim nCurClos As Single
      Dim nVolume As Single
      Dim nRec As Integer
      Dim nRecs As Integer
      Dim i As Integer
      Dim nDataSet As Integer
      Dim nPriceInd As Integer
      Dim oPriceUnit As enuPriceUnit
      Dim oDP As ZenveLor.CNSDPBase
      Dim oPlottable As ZenveLor.IZalviRo
      Dim oStop As ZenveLor.CStopBase
      Dim sBuySellText As String
      Dim sPriceIndText As String
      Dim oTypeExitInfo As ZenveLor.INSStops.TypeExitInfo = Nothing
      Dim oTypeExitInfo2 As ZenveLor.INSStops.TypeExitInfo = Nothing

      Try

         sError = ""

         lNumTests += 1

         oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
         oPlottable = oStop

         ' 101 entry records times two data sets, the price units, two close-price settings and
         ' the position sets make this the longest stop test.
         For nRecs = 200 To 300

            For nDataSet = 0 To 1
               For oPriceUnit = enuPriceUnit.enuPriceUnitATR To enuPriceUnit.enuPriceUnitPoints
                  For i = 0 To 1

                     goProcess.DoEvents(False)

                     Select Case oPriceUnit
                     Case enuPriceUnit.enuPriceUnitATR
                        sBuySellText = "ATR"
                     Case enuPriceUnit.enuPriceUnitPercent
                        sBuySellText = "Percent"
                     Case enuPriceUnit.enuPriceUnitPoints
                        sBuySellText = "Points"
                     Case Else
                        sBuySellText = ""
                     End Select

                     Select Case i
                     Case 0
                        sPriceIndText = "Close"
                     Case Else
                        sPriceIndText = "High\Low"
                     End Select

                     goProcess.ProcessMajor = TL("Testing: %1 (%2, %3, %4, %5, %6); Anti-Cheat 2", sProgID, nRecs, nDataSet, 500, sBuySellText, sPriceIndText)

                     ' Set up
                     oStop.Unit = oPriceUnit
                     ' UseClosePrice is set when i is not 0.
                     oStop.UseClosePrice = (i <> 0)

                     ' Test for changes in the entire future
                     oDP = New CDP
                     oTesting.CreateDataSet(nDataSet, oDP, 500, enuPeriodicity.enuPeriodDaily, 1, True)

                     CType(oDP, CDP).Initialize("DELL", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, 0, oDP.Period, CType(oDP, CDP).TradePeriodPC, CType(oDP, CDP).GetDPMgr(), Nothing, Nothing, True)

                     ' Change all prices in the future
                     oDP.OptionData = modUtilityMain.goOptionsDataManager.LoadOptionable(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

                     ' The bug was found by moving past 200 days because nobody tests past that far in
                     For nPriceInd = 0 To GetNumPositionTests(oStop.PositionBased) - 1

                        ' GetPositions returns a list here, and ToArray turns it into the array
                        ' the stop expects.
                        aoPos = GetPositions(nPriceInd, oDP, nRecs, oDP.Close(nRecs), False).ToArray

                        ' Check to make sure we get the same values
                        oTypeExitInfo2.nExitBar = oDP.NumRec - 1
                        ' Both calculations may search up to the last record.
                        oTypeExitInfo.nExitBar = oDP.NumRec - 1

                        ' A fresh zero-filled array with one more slot than there are records, for
                        ' each position set.
                        ReDim anZigZag(oDP.NumRec)
                        ' This first pass fixes the exit bar and levels that the second pass must
                        ' reproduce.
                        oStop.CalculateExit(True, oDP, goIndiLib, nRecs, oDP.Close(nRecs), False, anZigZag, anZigZag, aoPos, oTypeExitInfo2)

                        ' Records whether the stop was active in any run.
                        bEverActive = bEverActive Or oTypeExitInfo2.bActive

                        ' Only bars after the first exit are changed, so a correct stop cannot see
                        ' the difference.
                        For nRec = oTypeExitInfo2.nExitBar + 1 To oDP.NumRec - 1
                           nVolume = oDP.Volume(nRec) + 1500
                           ' Rnd() - 0.5 lies in -0.5 to 0.5, so each price moves by at most 0.1
                           ' either way; volume gains 1500 and the zig-zag gets a random value
                           ' from 0 to 100.
                           nCurHigh = CType(oDP.High(nRec) + (0.2 * (Rnd() - 0.5)), Single)
                           nCurLow = CType(oDP.Low(nRec) - (0.2 * (Rnd() - 0.5)), Single)
                           nCurClos = CType(oDP.Close(nRec) + (0.2 * (Rnd() - 0.5)), Single)
                           anZigZag(nRec) = CType(Rnd() * 100, Int16)
                           CType(oDP, CDP).SetPrice(nRec, oDP.Open(nRec), nCurHigh, nCurLow, nCurClos, nVolume, oDP.OpenInt(nRec))
                        Next nRec

                        ' The second pass runs on the changed data.
                        oStop.CalculateExit(True, oDP, goIndiLib, nRecs, oDP.Close(nRecs), False, anZigZag, anZigZag, aoPos, oTypeExitInfo)
                        bEverActive = bEverActive Or oTypeExitInfo2.bActive

                        ' The exit bar is checked first, then the loss level, then the profit
                        ' level; only the first difference is reported.
                        If Not oTypeExitInfo2.nExitBar = oTypeExitInfo.nExitBar Then
                           lNumFailedError = True
                           If bErrorOnFailure Then
                              Err.Raise(-1, "CTesting.TestStopAntiCheat2", oPlottable.Name & " has changed EXIT RECORD (Bar) when changing future data on bar: " & nRecs)
                           Else
                              sError = "Stop: %1; "
                              sError = TL(sError, sProgID)
                              sError = sError & TL("Error: A stop has changed EXIT RECORD (Bar) when changing future data on bar: %1", nRecs)
                           End If
                        ElseIf Not oTypeExitInfo2.fCurrentLossLevel = oTypeExitInfo.fCurrentLossLevel Then
                           lNumFailedError = True
                           If bErrorOnFailure Then
                              Err.Raise(-1, "CTesting.TestStopAntiCheat2", oPlottable.Name & " has changed EXIT LEVEL (Price) when changing future data on bar: " & nRecs)
                           Else
                              sError = "Stop: %1; "
                              sError = TL(sError, sProgID)
                              sError = sError & TL("Error: A stop has changed EXIT LEVEL (Price) when changing future data on bar: %1", nRecs)
                           End If
                        ElseIf Not oTypeExitInfo2.fCurrentProfitLevel = oTypeExitInfo.fCurrentProfitLevel Then
                           lNumFailedError = True
                           If bErrorOnFailure Then
                              Err.Raise(-1, "CTesting.TestStopAntiCheat2", oPlottable.Name & " has changed EXIT LEVEL (Price) when changing future data on bar: " & nRecs)
                           Else
                              sError = "Stop: %1; "
                              sError = TL(sError, sProgID)
                              sError = sError & TL("Error: A stop has changed EXIT LEVEL (Price) when changing future data on bar: %1", nRecs)
                           End If
                        End If

                        If Len(sError) > 0 Then
                           Log(sError)
                           sError = ""
                        End If


                        ' Both structures are reset so the next position set starts from defaults.
                        oTypeExitInfo2 = New ZenveLor.INSStops.TypeExitInfo
                        oTypeExitInfo = New ZenveLor.INSStops.TypeExitInfo
                     Next nPriceInd
                  Next i
               Next oPriceUnit
            Next nDataSet
         Next nRecs

         ' Clean up
         CType(oStop, CPlottableBase).Dispose()

         ' A stop that never became active in any combination also counts as a failure.
         If Not bEverActive Then
            lNumFailedError = True
            sError = sError & vbCrLf & "Stop " & oPlottable.Name & " is never active!"
         End If

         If lNumFailedError Then
            lNumFailed += 1
         End If

         ' Clean out the process line
         goProcess.ProcessMajor = ""

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

   ''' <summary>
   ''' For each adjustable parameter, rebuilds a synthetic data set from 500 records down to 1. It
   ''' computes the stop level, asks CalculateParam for the parameter value that puts the level 0.1
   ''' higher (rounded to tick size), and recomputes the exit. When the parameter changed, the stop
   ''' must be active and hit that target within 0.02. A single flag collects all problems into at
   ''' most one failure.
   ''' </summary>
   Private Sub TestStopCalculateParams(ByVal sProgID As String, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim anZigZag() As Int16 = Nothing
      Dim aoPos() As ZenveLor.CPositionInfo = Nothing
      Dim lstPos As List(Of ZenveLor.CPositionInfo)
      Dim nRec As Integer
      Dim bPointTest As [Boolean] = Nothing
      Dim nJunkBuySell As Integer
      Dim i As Int32
      Dim n As Int32
      Dim j As Int32
      Dim nLongShort As Int32
      Dim nRepeat As Int32
      Dim nPriceInd As Integer
      Dim nRecEntry As Integer

      lNumTests += 1

      Dim oStop As ZenveLor.CStopBase
      Dim oTypeExitInfo As ZenveLor.INSStops.TypeExitInfo
      Dim oDP As ZenveLor.CNSDPBase
      Dim nOrgParamValue As Single
      Dim nStopVal1 As Single
      Dim nStopVal2 As Single
      Dim bError As Boolean
      Dim oPlottable As ZenveLor.IZalviRo
      Dim oPriceUnit As enuPriceUnit
      Dim sBuySellText As String
      Dim sPriceIndText As String
      Dim sError As String

      oStop = CVotingEngineLib.CreatePlottableObject(sProgID)
      oPlottable = oStop

      ' Only parameters reported as adjustable are tested.
      For n = 0 To oPlottable.NumParameters - 1
         If oStop.ParamAdjustable(n) Then

            ' Resize and update
            oDP = New CDP
            ' The original value is restored before each position set and after each data variant.
            nOrgParamValue = oPlottable.ParameterValue(n)

            ' These daily signals caught cases like encompassing where one of the input params is not used
            If Not oDP Is Nothing Then
               ' Check for cases where the param value has been dialed in
               For j = 0 To 1
                  ' bPointTest records whether any target level came out positive during this data
                  ' variant.
                  bPointTest = False
                  ' Walks from 500 records down to 1, shortening the same data set each step.
                  For nRec = 499 To 0 Step -1

                     ' Synthetic prices are generated only on the first step (nRec = 499); each
                     ' later step reuses the existing prices with one record fewer.
                     CreateStopsData(j, oDP, oTradePeriodPC, nRec + 1, enuPeriodicity.enuPeriodDaily, 1, (nRec = 499))
                     goProcess.ProcessMajor = TL("Testing: %1 (%2); CalculateParams", sProgID, nRec)

                     For nLongShort = 0 To 1
                        For oPriceUnit = enuPriceUnit.enuPriceUnitATR To enuPriceUnit.enuPriceUnitPoints
                           For nPriceInd = 0 To 1

                              For i = 0 To GetNumPositionTests(oStop.PositionBased) - 1
                                 goProcess.DoEvents(False)
                                 ' The reset happens once per position set, so the ten repeats
                                 ' below chain: each starts from the value the previous
                                 ' CalculateParam left.
                                 oPlottable.ParameterValue(n) = nOrgParamValue

                                 ' Ten repeats per position set; the entry is the last record and
                                 ' also the starting exit bar for CalculateParam.
                                 For nRepeat = 0 To 9
                                    nRecEntry = nRec
                                    nJunkBuySell = nRecEntry

                                    ' invalid buy/sell records
                                    lstPos = GetPositions(i, oDP, nRecEntry, oDP.Close(nRecEntry), False)
                                    If lstPos Is Nothing Then aoPos = Nothing Else aoPos = lstPos.ToArray

                                    ' See if we yield a value for the param
                                    If Not aoPos Is Nothing Then

                                       Select Case oPriceUnit
                                       Case enuPriceUnit.enuPriceUnitATR
                                          sBuySellText = "ATR"
                                       Case enuPriceUnit.enuPriceUnitPercent
                                          sBuySellText = "Percent"
                                       Case enuPriceUnit.enuPriceUnitPoints
                                          sBuySellText = "Points"
                                       End Select

                                       Select Case nPriceInd
                                       Case 0
                                          sPriceIndText = "High/Low"
                                       Case 1
                                          sPriceIndText = "Close"
                                       End Select

                                       oStop.Unit = oPriceUnit
                                       oStop.UseClosePrice = (nPriceInd <> 0)
                                       oTypeExitInfo.nExitBar = nRecEntry
                                       oStop.CalculateExit(nLongShort <> 0, oDP, goIndiLib, nRecEntry, oDP.Close(nRecEntry), False, anZigZag, anZigZag, aoPos, oTypeExitInfo)

                                       ' The parameter value before CalculateParam runs, used to
                                       ' detect whether the parameter changed.
                                       nStopVal2 = oPlottable.ParameterValue(n)
                                       ' The target is 0.1 above the current level, rounded to the
                                       ' tick size: a level of 50.00 with a 0.01 tick gives 50.10.
                                       ' The loss level is used when positive; otherwise the
                                       ' profit level.
                                       If oTypeExitInfo.fCurrentLossLevel > 0 Then
                                          nStopVal1 = CStopBase.RoundLevel(oTypeExitInfo.fCurrentLossLevel + 0.1F, oDP.TickSize)
                                       Else
                                          nStopVal1 = CStopBase.RoundLevel(oTypeExitInfo.fCurrentProfitLevel + 0.1F, oDP.TickSize)
                                       End If

                                       ' CalculateParam solves for the parameter that yields the
                                       ' target level and receives the exit bar through
                                       ' nJunkBuySell; the exit is then recalculated from that
                                       ' bar.
                                       oStop.CalculateParam(oDP.Close(nRecEntry), nStopVal1, oDP, goIndiLib, nRecEntry, nJunkBuySell, nLongShort <> 0, aoPos)
                                       oTypeExitInfo.nExitBar = nJunkBuySell
                                       oStop.CalculateExit(nLongShort <> 0, oDP, goIndiLib, nRecEntry, oDP.Close(nRecEntry), False, anZigZag, anZigZag, aoPos, oTypeExitInfo)

                                       ' Checks run only for a positive target.
                                       If nStopVal1 > 0 Then
                                          ' A changed parameter with neither level set counts as
                                          ' an error.
                                          If oTypeExitInfo.fCurrentLossLevel = 0 And oTypeExitInfo.fCurrentProfitLevel = 0 And Not nStopVal2 = oPlottable.ParameterValue(n) Then ' Stop never became active
                                             bError = True
                                          End If
                                          ' The recomputed positive level must be within 0.02 of
                                          ' the target after rounding to two places: 50.05 against
                                          ' 50.10 fails, and 50.11 passes. Math.Round uses
                                          ' banker's rounding here.
                                          If (Math.Round(Math.Abs(nStopVal1 - oTypeExitInfo.fCurrentLossLevel), 2) > 0.02 And oTypeExitInfo.fCurrentLossLevel > 0 _
                                          Or Math.Round(Math.Abs(nStopVal1 - oTypeExitInfo.fCurrentProfitLevel), 2) > 0.02 And oTypeExitInfo.fCurrentProfitLevel > 0) _
                                          And Not nStopVal2 = oPlottable.ParameterValue(n) Then  ' Value hit its limit and did not change
                                             bError = True
                                          End If
                                          bPointTest = True
                                       End If

                                       ' Reaching 1 record without ever producing a positive
                                       ' target counts as an error.
                                       If nRec = 0 And bPointTest = False Then
                                          bError = True
                                       End If

                                    End If
                                 Next nRepeat
                              Next i
                           Next nPriceInd
                        Next oPriceUnit
                     Next nLongShort
                  Next nRec

                  ' Put back parameters when done
                  oPlottable.ParameterValue(n) = nOrgParamValue
               Next j
            End If

         End If    ' Optimize
      Next n    ' Parameters

      CType(oStop, CPlottableBase).Dispose()

      ' A set error flag adds one failure and one log line.
      If bError Then
         sError = "Stop: %1; "
         sError = TL(sError, sProgID)
         sError = sError & TL("Error: Parameter Calculation failed")
         Log(sError)
         sError = ""
         lNumFailed += 1
      End If

      ' Clean out the process line
      goProcess.ProcessMajor = ""

   End Sub

   ''' <summary>
   ''' Prepares oDP as a daily stock with lNumRec records. When bInitial is set, it fills the
   ''' records with a repeating synthetic pattern; otherwise it reuses the prices oDP already holds,
   ''' passed back with the smaller count lNumRec. Option data is loaded in both cases.
   ''' </summary>
   Private Sub CreateStopsData(ByVal nIndex As Integer, ByVal oDP As ZenveLor.COTDPBase, ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByVal lNumRec As Integer, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByVal bInitial As Boolean)

      Dim fCurrentClose As Single
      Dim fCurrentVolume As Single
      Dim fNegPos As Single
      Dim nIndex1 As Integer
      Dim afOpen() As Single
      Dim atDate() As Date
      Dim afHigh() As Single
      Dim afLow() As Single
      Dim afClose() As Single
      Dim afVolume() As Single

      Dim afOpenInt() As Single

      ' Each array is sized to lNumRec elements.
      ReDim afOpen(lNumRec - 1)
      ReDim afHigh(lNumRec - 1)
      ReDim afLow(lNumRec - 1)
      ReDim afClose(lNumRec - 1)
      ReDim afVolume(lNumRec - 1)
      ReDim afOpenInt(lNumRec - 1)
      ReDim atDate(lNumRec - 1)

      ' The data manager and the two following arguments are Nothing; the trade period comes from
      ' the caller.
      oDP.Initialize("DELL", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, 0, New CPeriod(nPeriodicity, nCompression), oTradePeriodPC, Nothing, Nothing, Nothing, True)
      oDP.SetNumRec(lNumRec)
      CType(oDP, CNSDPBase).OptionData = modUtilityMain.goOptionsDataManager.LoadOptionable(CType(oDP, CNSDPBase).Symbol, CType(oDP, CNSDPBase).Country, CType(oDP, CNSDPBase).Exchange, CType(oDP, CNSDPBase).SymbolType)

      ' Data set 0 is centered on 56.2 and data set 1 on 55.8, with volume around 25000; the
      ' center stays fixed for every record.
      If bInitial Then
         If nIndex = 0 Then
            fCurrentClose = 56.2
         Else
            fCurrentClose = 55.8
         End If

         fCurrentVolume = 25000

         ' Set up realistic test data
         For nIndex1 = 0 To lNumRec - 1

            ' Even records get a sign of -1 and odd records +1, and (index + 1) Mod 9 cycles
            ' through 1 to 8 and then 0.
            fNegPos = IIf(nIndex1 Mod 2 = 0, -1, 1)
            ' Record 0 (factor 1, sign -1, center 56.2) gets open 56.05, high 56.4, low 55.95,
            ' close 56.35 and volume 24999. Record 1 (factor 2, sign +1) gets open 56.5, high
            ' 56.6, low 55.7, close 55.9 and volume 25002. Record 8 (factor 0) sits exactly at
            ' 56.2.
            afOpen(nIndex1) = fCurrentClose + ((((nIndex1 + 1) Mod 9) * fNegPos) * 0.15F)
            afHigh(nIndex1) = fCurrentClose + (((nIndex1 + 1) Mod 9) * 0.2F)
            afLow(nIndex1) = fCurrentClose - (((nIndex1 + 1) Mod 9) * 0.25F)
            afClose(nIndex1) = fCurrentClose - (((nIndex1 + 1) Mod 9) * fNegPos) * 0.15F
            afVolume(nIndex1) = fCurrentVolume + (((nIndex1 + 1) Mod 9) * fNegPos)
            ' Consecutive bar offsets from BASETBOOFFSET give consecutive trading dates, and the
            ' same offsets are written to TBO.
            atDate(nIndex1) = oDP.TradePeriodPC.ConvertTBOToDate(goTradePeriodMgr.BASETBOOFFSET + nIndex1)
            oDP.TBO(nIndex1) = goTradePeriodMgr.BASETBOOFFSET + nIndex1
         Next nIndex1
      Else
         ' Reads back the arrays oDP currently holds, so shorter runs reuse the same prices.
         afOpen = CType(oDP, CNSDPBase).ArrOpen()
         afHigh = CType(oDP, CNSDPBase).ArrHigh()
         afLow = CType(oDP, CNSDPBase).ArrLow()
         afClose = CType(oDP, CNSDPBase).ArrClose()
         afVolume = CType(oDP, CNSDPBase).ArrVolume()
         atDate = CType(oDP, CNSDPBase).ArrDate()
         afOpenInt = CType(oDP, CNSDPBase).ArrOpenInt
      End If

      ' Writes the arrays back with lNumRec as the record count.
      oDP.SetPriceArr(lNumRec, afOpen, afHigh, afLow, afClose, afVolume, atDate, afOpenInt)

   End Sub

   ''' <summary>
   ''' Grows each price and date array by nAmount + 1 slots while keeping NumRec unchanged. With 500
   ''' records and an nAmount of 4, the upper bound becomes 504, so 505 elements give 5 spare slots
   ''' past the data.
   ''' </summary>
   Private Sub ResizeDPArrays(ByVal oDP As ZenveLor.IOTDP, ByVal nAmount As Integer)

      ' Arrays used to hold the open, close, high, low, volume data and dates
      Dim tDate() As Date
      Dim afOpen() As Single
      Dim afClose() As Single
      Dim afHigh() As Single
      Dim afLow() As Single
      Dim afVolume() As Single

      afOpen = oDP.ArrOpen
      afClose = oDP.ArrClose
      afHigh = oDP.ArrHigh
      afLow = oDP.ArrLow
      afVolume = oDP.ArrVolume
      tDate = oDP.ArrDate

      ' ReDim Preserve keeps the existing values; the new slots hold zeros and empty dates.
      ReDim Preserve afOpen(oDP.NumRec + nAmount)
      ReDim Preserve afClose(oDP.NumRec + nAmount)
      ReDim Preserve afHigh(oDP.NumRec + nAmount)
      ReDim Preserve afLow(oDP.NumRec + nAmount)
      ReDim Preserve afVolume(oDP.NumRec + nAmount)
      ReDim Preserve tDate(oDP.NumRec + nAmount)

      ' The record count stays at NumRec, and open interest is passed back unchanged.
      oDP.SetPriceArr(oDP.NumRec, afOpen, afHigh, afLow, afClose, afVolume, tDate, oDP.ArrOpenInt)

   End Sub

   ''' <summary>
   ''' Builds every position set at record NumRec - 100 of a 500-record stock data set and requires
   ''' CTradeStats.Margin to return a positive margin for each. Each set counts as one test.
   ''' </summary>
   Public Sub TestMarginCalc(ByVal oTesting As ZenveLor.IOTTesting, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

      Dim sError As String = String.Empty
      Dim oDP As ZenveLor.CNSDPBase
      Dim dMargin As Double
      Dim i As Integer

      Try
         ' A realistic stock with fairly lengthy history
         oDP = New CDP
         oTesting.CreateDataSet(0, oDP, 500, enuPeriodicity.enuPeriodDaily, 1, True)

         CType(oDP, CDP).Initialize("DELL", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, 0, oDP.Period, CType(oDP, CDP).TradePeriodPC, CType(oDP, CDP).GetDPMgr(), Nothing, Nothing, True)
         oDP.OptionData = modUtilityMain.goOptionsDataManager.LoadOptionable(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

         ' Realistic data
         ResizeDPArrays(oDP, 4)

         ' All 21 position sets are tested, whatever the stop type.
         For i = 0 To GetNumPositionTests(True) - 1
            lNumTests += 1

            ' The entry is record 400 of 500 at its close; a margin of 0 or less counts as a
            ' failure.
            dMargin = CTradeStats.Margin(GetPositions(i, oDP, oDP.NumRec - 100, oDP.Close(oDP.NumRec - 100), False), 1)
            If dMargin <= 0 Then
               lNumFailed += 1
            End If
         Next i

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try

   End Sub


   ''' <summary>
   ''' Appends a result line for sTest to sResults: a runtime error line when Err is set, a failure
   ''' line with the running failure count when lNumFailed is not zero, or a pass line when neither
   ''' holds. It then clears Err.
   ''' </summary>
   Public Sub CheckForErrors(ByVal sTest As String, ByRef lNumFailed As Integer, ByRef sResults As String)

      Dim sError As String = String.Empty

      Try
         ' Both the runtime error and the failure line can be written for the same test.
         If Err.Number <> 0 Then
            sResults = sResults & "Runtime Error: " & sTest & " Error #: " & Err.Number & " Description: " & Err.Description & vbCrLf
         End If
         If lNumFailed <> 0 Then
            sResults = sResults & "Failed: " & sTest & " " & lNumFailed & vbCrLf
         End If
         ' A pass line is written only when there is no runtime error and the running failure
         ' count is zero.
         If Err.Number = 0 And lNumFailed = 0 Then
            sResults = sResults & "Passed: " & sTest & vbCrLf
         End If
         ' Clearing Err keeps a reported error from being reported again for the next test.
         Err.Clear()

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
      End Try
   End Sub

End Class
