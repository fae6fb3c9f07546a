Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

''' <summary>
''' Plots the long and short scores of a trained "NN Score" block kept in a strategy file. The
''' loaded block is cached in StrategyBlock and StrategyName so later plots reuse it.
''' </summary>
Public Class CIndicatorNNScore
    Inherits CIndicatorBase

    ' Params:
    '  0 = ID (blank = primary)
    '  1 = Strategy name

    Private moNNBlock As CBlockScoring

    ''' <summary>
    ''' ValidParameters reads the strategy name from string slot 1 and InitNNBlock from parameter
    ''' 1: the string slots stand one for each parameter.
    ''' </summary>
    Public Sub New()
        InitializeDescription("NN Score", "NN Score", "The long and short scores of a trained NN Score block of a strategy.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"NN Score ID", "Strategy"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeString}, New Single() {0, 0})
        InitializeParametersString(2, New Integer() {0, 1}, New String() {"", ""})
        InitializeDisplaySettings(2, New String() {"Long", "Short"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNSErrorDescription As String = String.Empty

        Try

            ' The strategy is found by name under UserAppPath()\Strategies with the .ots
            ' extension. A missing file fails validation before anything else is checked.
            Dim sStrategyFilename As String = UserAppPath() & "\Strategies\" & masParamValueString(1) & ".ots"
            If FileIO.FileSystem.FileExists(sStrategyFilename) = False Then
                sErrorDescription = String.Format("Invalid Strategy name.")
                Return False
            End If

            If mafParamValue(0) < 0 Then
                sErrorDescription = String.Format("Invalid NN Score ID value.")
                Return False
            End If

            Dim oTempBlock As CBlockScoring = New CBlockScoring()
            oTempBlock.UniqueID = "NN Score"
            ' ID 0 keeps the plain name "NN Score", and a positive ID is appended as an integer,
            ' so ID 2 gives "NN Score2". InitNNBlock builds the same name and the two must stay in
            ' step.
            If ParameterValue(0) > 0 Then oTempBlock.UniqueID &= CInt(ParameterValue(0))

            Dim sDataLoc As String = sStrategyFilename

            Dim sNNCCTrained As Boolean
            Dim dSettingsDate As DateTime

            Dim rwLock As ReaderWriterLockSlim
            ' One lock per strategy file path, shared through gcolLocks, so this check does not
            ' interleave with other holders of the same file's lock.
            rwLock = gcolLocks.GetOrAdd(sDataLoc, New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion))

            ' Waits up to 60000 ms for exclusive access. On timeout the exception goes to the
            ' Catch below and the function ends with its default False.
            If rwLock.TryEnterWriteLock(60000) = False Then
                Throw New Exception("CBScore indicator - CB initialize lock timeout.")
            End If
            Try
                Dim oCCCache As CIni = New CIni(sStrategyFilename, oTempBlock.UniqueID)
                ' 1/1/1970 is the fallback when the block's section has no SettingsDate, and it is
                ' taken to mean the ID is not in the strategy.
                dSettingsDate = oCCCache.LoadData("General", "SettingsDate", #1/1/1970#)
                oCCCache.Dispose()

                ' Returning inside the Try still runs the Finally, so the write lock is released
                ' on every path.
                If dSettingsDate = #1/1/1970# Then
                    sErrorDescription = String.Format("NN Score ID not found in strategy.")
                    Return False
                End If

                ' Share Deny None keeps other connections to the strategy database open while the
                ' table check runs.
                Dim oDB As CADOConnection = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sStrategyFilename)
                Try
                    oDB.Open()
                    ' Either the "-L" or the "-S" Whiddenoutput table is enough to count the block as
                    ' trained.
                    sNNCCTrained = (oDB.TableExists(oTempBlock.UniqueID & "_Whiddenoutput-L") OrElse oDB.TableExists(oTempBlock.UniqueID & "_Whiddenoutput-S"))
                    oDB.Close()
                Finally
                    oDB.Dispose()
                End Try

                If sNNCCTrained = False Then
                    sErrorDescription = String.Format("NN Score block not trained.")
                    Return False
                End If
            Finally
                rwLock.ExitWriteLock()
            End Try

            Return True

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Using NinjaTrader, a CTD-style NinjaScript error (access violation, stack overflow, etc) can occur and be reported directly into
            '  NinjaTrader.Log, but not to the NinjaScript Output window or through standard try/catches.

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNSErrorDescription, False)

            ' Then gracefully bomb out to prevent a NinjaTrader CTD.
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNSErrorDescription As String = String.Empty

        Try
            Dim afLongMean(oDP.NumRec - 1) As Single                   ' The localized mean, used for normalization.
            Dim afShortMean(oDP.NumRec - 1) As Single
            Dim afLongIndicator(oDP.NumRec - 1) As Single              ' The smoothed longs
            Dim afShortIndicator(oDP.NumRec - 1) As Single             ' The smoothed shorts
            Dim bSeperateArrays As Boolean

            ' On failure nothing is plotted.
            If GetEntryFilterData(oDP, oIndicators, afLongIndicator, afShortIndicator, bSeperateArrays) = False Then Exit Sub

            ' First set the top and bottom lines for the plot.
            For i As Integer = 0 To oDP.NumRec - 1
                afLongMean(i) = 0
                afShortMean(i) = 100
            Next i

            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLongIndicator, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), afLongMean, afShortMean)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShortIndicator, Me.ArrLineColor(1), Me.ArrLineStyle(1), Me.ArrLineWidth(1), afLongMean, afShortMean)

            ' Set a fixed scale for the indicator, used to align the intersept with the top line.
            oPlot.PlotFullScaleAuto(afLongMean, afShortMean)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Using NinjaTrader, a CTD-style NinjaScript error (access violation, stack overflow, etc) can occur and be reported directly into
            '  NinjaTrader.Log, but not to the NinjaScript Output window or through standard try/catches.

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNSErrorDescription, False)

            ' Then gracefully bomb out to prevent a NinjaTrader CTD.
        End Try
    End Sub

    ''' <summary>
    ''' Fills one value per bar from the block's Short scores. Returns False when the block cannot
    ''' be loaded or Analyze gives no arrays, and callers then skip plotting.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNSErrorDescription As String = String.Empty

        Try
            Dim asLongScore() As Short = Nothing
            Dim asShortScore() As Short = Nothing
            bSeperateArrays = True

            ' The ByRef arrays are replaced, so the outputs always hold NumRec entries whatever
            ' the caller passed in.
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)

            Dim i As Integer

            '
            ' Load and run block logic
            '
            If InitNNBlock() Then
                moNNBlock.Analyze(oDP, oDP.Periodicity, oDP.Compression, 0, oDP.NumRec, False, Nothing, Nothing, Nothing, Nothing, asLongScore, asShortScore)
            End If

            ' The scores stay Nothing when InitNNBlock fails or Analyze does not assign them.
            If asLongScore Is Nothing OrElse asShortScore Is Nothing Then
                Return False
            Else
                ' Both score arrays need at least NumRec entries. Shorter ones throw into the
                ' Catch, and the function returns False.
                For i = 0 To oDP.NumRec - 1 Step 1
                    afLongIndicator(i) = asLongScore(i)
                    afShortIndicator(i) = asShortScore(i)
                Next i
            End If

            Return True

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Using NinjaTrader, a CTD-style NinjaScript error (access violation, stack overflow, etc) can occur and be reported directly into
            '  NinjaTrader.Log, but not to the NinjaScript Output window or through standard try/catches.

            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNSErrorDescription, False)

            ' Then gracefully bomb out to prevent a NinjaTrader CTD.
        End Try
    End Function

    '
    ' Private block initialization
    '
    Private Function InitNNBlock() As Boolean

        ' Returns False only when the strategy file is missing.
        Dim sNNBlockID As String
        Dim sStrategy As String = ParameterValueString(1)

        Dim sStrategyFilename As String = UserAppPath() & "\Strategies\" & sStrategy & ".ots"
        If File.Exists(sStrategyFilename) = False Then Return False

        sNNBlockID = "NN Score"
        ' Same naming rule as ValidParameters, or the cached block will never match.
        If ParameterValue(0) > 0 Then sNNBlockID &= CInt(ParameterValue(0))

        ' Check to see if we need to load the settings
        If StrategyBlock IsNot Nothing AndAlso String.Compare(StrategyName, sStrategy, True) = 0 AndAlso String.Compare(StrategyBlock.UniqueID, sNNBlockID, True) = 0 Then
            ' The cached block is reused only when the strategy name and the block ID both match,
            ' compared case-insensitively. This avoids reloading settings on every plot.
            moNNBlock = StrategyBlock
        Else
            moNNBlock = New CBlockScoring
            moNNBlock.UniqueID = sNNBlockID
            moNNBlock.LoadSettings(sStrategyFilename, "", "", "")

            ' Remember the freshly loaded block so the next call with the same strategy and ID
            ' reuses it.
            StrategyBlock = moNNBlock
            StrategyName = sStrategy
        End If

        Return True
    End Function

End Class
