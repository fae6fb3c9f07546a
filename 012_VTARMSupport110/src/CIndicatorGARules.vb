' Exposes a trained GA Signals block stored in a strategy file as a two-line oscillator, one line
' for long signals and one for short. ValidParameters checks three things: the strategy file
' exists, the block's section has a saved settings date, and at least one of its rule tables is
' present. GetEntryFilterData first calls InitGABlock, which reuses a cached block or loads one
' from the file. It then runs Analyze and copies the Int16 signals into Single arrays, which Plot
' draws. InitGABlock and the Analyze step take the strategy file's write lock from gcolLocks one
' after the other and never hold it together.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

Public Class CIndicatorGARules
   Inherits CIndicatorBase

   ''' <summary>
   ''' Block used by GetEntryFilterData. InitGABlock sets it either to a new block or to one taken
   ''' from the shared cache, so other indicators may hold the same instance.
   ''' </summary>
   Private moGABlock As CBlockGASignals

   Public Sub New()
      InitializeDescription("GA Rules", "GA Rules", "The long and short signals of a trained GA Signals block of a strategy.")
      InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
      ' Two parameters: an integer GA Signals ID at index 0 and the strategy name at index 1.
      ' InitGABlock and GetEntryFilterData read the name through ParameterValueString(1).
      InitializeParameters(2, New String() {"GA Signals ID", "Strategy"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeString}, New Single() {0, 0})
      InitializeParametersString(1, New Integer() {1}, New String() {""})
      InitializeDisplaySettings(2, New String() {"Long", "Short"})
   End Sub

   ''' <summary>
   ''' Returns True only when every check passes; each failure sets sErrorDescription and returns
   ''' False. If the filter catches an exception, it is logged and the function ends without a
   ''' Return, so it yields the Boolean default False. Exceptions the filter declines propagate to
   ''' the caller.
   ''' </summary>
   Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
      Const FUNC_NAME As String = "ValidParameters"

      Dim sStack As String = String.Empty

      Try
         Dim sStrategyFile As String
         Dim dtSaveDate As Date
         Dim oDBConnection As CADOConnection
         Dim oGACheck As CBlockGASignals
         Dim bDataExists As Boolean
         Dim oIni As CIni

         sStrategyFile = UserAppPath & "\Strategies\" & masParamValueString(0) & ".ots"
         If Not FileIO.FileSystem.FileExists(sStrategyFile) Then
            sErrorDescription = String.Format("Invalid Strategy name.")
            Return False
         End If

         If mafParamValue(0) < 0 Then
            sErrorDescription = String.Format("Invalid GA Signals ID value.")
            Return False
         End If

         ' The block name follows the same rule as InitGABlock: ID 0 gives "GA Signals" and ID 3
         ' gives "GA Signals3". CInt rounds a fractional ID first.
         oGACheck = New CBlockGASignals
         oGACheck.UniqueID = "GA Signals"
         If Me.ParameterValue(0) > 0 Then oGACheck.UniqueID &= CInt(Me.ParameterValue(0))

         oIni = New CIni(sStrategyFile, oGACheck.UniqueID)
         ' #1/1/1970# is the default passed to LoadData, and getting it back is treated as the
         ' sign that the block's section holds no saved settings date.
         dtSaveDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
         oIni.Dispose()

         If dtSaveDate = #1/1/1970# Then
            sErrorDescription = String.Format("GA Signals ID not found in strategy.")
            Return False
         End If

         ' The strategy file is opened as a Jet database to look for the rule tables whose absence
         ' is reported as an untrained block.
         oDBConnection = New CADOConnection(
            "Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5" &
            ";Jet OLEDB:Compact Without Replica Repair=False" &
            ";Jet OLEDB:Create System Database=False" &
            ";Jet OLEDB:Database Locking Mode=1" &
            ";Jet OLEDB:Don't Copy Locale on Compact=False" &
            ";Jet OLEDB:Encrypt Database=False" &
            ";Jet OLEDB:Global Bulk Transactions=1" &
            ";Jet OLEDB:Global Partial Bulk Ops=2" &
            ";Jet OLEDB:Registry Path=" &
            ";Jet OLEDB:SFP=False" &
            ";Jet OLEDB:System database=" &
            ";Extended Properties=" &
            ";Mode=Share Deny None" &
            ";Persist Security Info=False" &
            ";Data Source=" & sStrategyFile)
         Try
            oDBConnection.Open()

            ' Either table is enough: for ID 3, a table named "GA Signals3_Rules-L" or "GA
            ' Signals3_Rules-S" makes the block count as trained.
            bDataExists = oDBConnection.TableExists(oGACheck.UniqueID & "_Rules-L") OrElse
                          oDBConnection.TableExists(oGACheck.UniqueID & "_Rules-S")

            oDBConnection.Close()
         Finally
            ' Dispose runs even when Open or TableExists throws, and the exception then reaches
            ' the outer filter.
            oDBConnection.Dispose()
         End Try

         If Not bDataExists Then
            sErrorDescription = String.Format("GA Signals block not trained.")
            Return False
         End If

         Return True

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
      End Try

   End Function

   ''' <summary>
   ''' Nothing is drawn when GetEntryFilterData fails.
   ''' </summary>
   Public Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
      Const FUNC_NAME As String = "Plot"

      Dim sStack As String = String.Empty

      Try
         Dim afLongFilter() As Single
         Dim afShortFilter() As Single

         Dim afLongEntryFilter() As Single
         Dim afShortEntryFilter() As Single
         Dim bSepData As Boolean

         Dim i As Integer

         ReDim afLongFilter(0 To oDP.NumRec - 1)
         ReDim afShortFilter(0 To oDP.NumRec - 1)

         ReDim afLongEntryFilter(0 To oDP.NumRec - 1)
         ReDim afShortEntryFilter(0 To oDP.NumRec - 1)
         If Not GetEntryFilterData(oDP, oIndicators, afLongFilter, afShortFilter, bSepData) Then Exit Sub

         ' Per bar, the first bound array is 0 and the second is the larger of the two signals:
         ' long 1 and short 0 give 0 and 1. The same pair is passed to both line plots and to the
         ' auto-scale call.
         For i = 0 To oDP.NumRec - 1
            afLongEntryFilter(i) = 0
            afShortEntryFilter(i) = Math.Max(afLongFilter(i), afShortFilter(i))
         Next

         oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLongFilter, ArrLineColor(0), ArrLineStyle(0), ArrLineWidth(0), afLongEntryFilter, afShortEntryFilter)
         oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShortFilter, ArrLineColor(1), ArrLineStyle(1), ArrLineWidth(1), afLongEntryFilter, afShortEntryFilter)

         oPlot.PlotFullScaleAuto(afLongEntryFilter, afShortEntryFilter)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
      End Try

   End Sub

  ''' <summary>
  ''' Sets bSeperateArrays True to tell the caller the long and short values come back in separate
  ''' arrays. Returns False when the block could not be set up or Analyze gave no arrays. The final
  ''' Return Nothing, reached after a logged exception, is also False.
  ''' </summary>
  Public Overrides Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
      Const FUNC_NAME As String = "GetEntryFilterData"

      Dim sStack As String = String.Empty

      Try
         Dim aiGASignalsLong() As Int16
         Dim aiGASignalsShort() As Int16

         bSeperateArrays = True

         ReDim afLongIndicator(0 To oDP.NumRec - 1)
         ReDim afShortIndicator(0 To oDP.NumRec - 1)

         ' InitGABlock takes and releases the same lock before this point. With NoRecursion the
         ' two must not be nested, because re-entering a held write lock would throw.
         If InitGABlock() Then
            ' The lock is keyed by the strategy file path, so every indicator on the same strategy
            ' waits here for the others, whichever class it is. A 60-second timeout raises an
            ' exception instead of blocking indefinitely.
            Dim oLock As ReaderWriterLockSlim = gcolLocks.GetOrAdd(UserAppPath & "\Strategies\" & Me.ParameterValueString(1) & ".ots", New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion))
            If Not oLock.TryEnterWriteLock(60000) Then Throw New Exception("GARules indicator - GA analyze lock timeout.")
            Try
               ' The block can come from the cache shared with indicators that set their own
               ' Statistic. Resetting it under the lock immediately before each Analyze keeps
               ' another indicator's value out of this run.
               moGABlock.Statistic = -1
               moGABlock.Analyze(oDP, oDP.Periodicity, oDP.Compression, 0, oDP.NumRec, False, Nothing, Nothing, Nothing, Nothing, aiGASignalsLong, aiGASignalsShort)
            Finally
               oLock.ExitWriteLock()
            End Try
         End If
         ' If InitGABlock returned False, Analyze never ran and both arrays are still Nothing, so
         ' this check covers that case too.
         If aiGASignalsLong Is Nothing OrElse aiGASignalsShort Is Nothing Then Return False

         ' Each Int16 signal is copied unchanged into Single, so -1 becomes -1.0.
         For i As Integer = 0 To oDP.NumRec - 1
            afLongIndicator(i) = aiGASignalsLong(i)
            afShortIndicator(i) = aiGASignalsShort(i)
         Next

         Return True

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
      End Try

      Return Nothing
   End Function

   ''' <summary>
   ''' Points moGABlock at a block for the configured strategy and GA Signals ID and returns True;
   ''' it returns False only when the strategy file is missing. A cached block is reused only when
   ''' its stored date equals the file's current last-write time. Otherwise a fresh block is loaded
   ''' and replaces the cache entry.
   ''' </summary>
   Private Function InitGABlock() As Boolean
      Const FUNC_NAME As String = "InitGABlock"

      Dim sStrategyName As String
      Dim sStrategyPath As String
      Dim dtLastWrite As Date
      Dim dtStrategyDate As Date
      Dim sGAName As String
      Dim oBlock As CStrategyBlockBase

      Dim oLock As ReaderWriterLockSlim

      sStrategyName = Me.ParameterValueString(1)
      sStrategyPath = UserAppPath & "\Strategies\" & sStrategyName & ".ots"
      If Not File.Exists(sStrategyPath) Then Return False

      sGAName = "GA Signals"
      If Me.ParameterValue(0) > 0 Then sGAName &= CInt(Me.ParameterValue(0))

      oLock = gcolLocks.GetOrAdd(sStrategyPath, New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion))

      If Not oLock.TryEnterWriteLock(60000) Then Throw New Exception("GARules indicator - GA initialize lock timeout.")
      Try
         dtLastWrite = File.GetLastWriteTime(sStrategyPath)
         ' The lookup is keyed by block name and strategy name, and dtStrategyDate is compared
         ' with the file time below.
         oBlock = goGlobals.Utility.GASignals(sGAName, sStrategyName, dtStrategyDate)

         If oBlock Is Nothing OrElse dtLastWrite <> dtStrategyDate Then
            ' The previous block may still be held by other indicators through the cache, so it
            ' is not disposed here.
            moGABlock = New CBlockGASignals
            moGABlock.UniqueID = sGAName
            moGABlock.LoadSettings(sStrategyPath, "", "", "")
            ' Read again after LoadSettings so the cache entry holds the file time as it stands
            ' once loading is done. The next call compares against this value.
            dtLastWrite = File.GetLastWriteTime(sStrategyPath)
            goGlobals.Utility.AddGASignalsToCache(sGAName, sStrategyName, dtLastWrite, moGABlock)
         Else
            moGABlock = oBlock
         End If
         ' Set here as well as before Analyze, since a reused cached block may carry another
         ' indicator's value.
         moGABlock.Statistic = -1
      Finally
         oLock.ExitWriteLock()
      End Try

      Return True

   End Function

End Class
