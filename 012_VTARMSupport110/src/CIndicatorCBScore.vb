' Checks that a strategy file holds a trained Consensus block, then runs that block over the chart
' data and plots its long and short scores on a fixed 0 to 100 band. ValidParameters tests the
' file, the ID, the block's saved settings and its matrix tables while holding that file's write
' lock from gcolLocks. GetEntryFilterData gets the block through InitCBBlock, which names it with
' BlockID, runs Analyze and widens the Short scores to Single arrays. Plot draws those two arrays.
Imports System.IO
Imports System.Threading
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

''' <summary>
''' Plots the long and short scores of a trained Consensus block kept in a strategy file (052's
''' CBS_Long and CBS_Short), as CIndicatorNNScore does for an NN Score block. The loaded block is
''' cached in StrategyBlock and StrategyName so later plots reuse it.
''' </summary>
Public Class CIndicatorCBScore
    Inherits CIndicatorBase

    ' Params:
    '  0 = ID (blank = primary)
    '  1 = Strategy name
    Private moCBBlock As CBlockConsensus

    Public Sub New()
        InitializeDescription("CB Score", "CB Score", "The long and short scores of a trained Consensus block of a strategy.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Both parameters default to 0: the numeric ID, and slot 1, which
        ' InitializeParametersString below turns into a string parameter that defaults to empty.
        InitializeParameters(2, New String() {"Consensus ID", "Strategy"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeString}, New Single() {0, 0})
        InitializeParametersString(1, New Integer() {1}, New String() {""})
        InitializeDisplaySettings(2, New String() {"Long", "Short"})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNSErrorDescription As String = String.Empty
        Try
            ' InitCBBlock builds the same path from the same parameter, so a name that passes here
            ' is the one that is later loaded.
            Dim sStrategyFilename As String = UserAppPath() & "\Strategies\" & ParameterValueString(1) & ".ots"
            If Not File.Exists(sStrategyFilename) Then
                sErrorDescription = "Invalid Strategy name."
                Return False
            End If
            ' Any ID of 0 or more passes here; whether a block with that ID exists is checked
            ' against the file below.
            If mafParamValue(0) < 0 Then
                sErrorDescription = "Invalid Consensus ID value."
                Return False
            End If
            ' The lock is keyed by the full file path, so every caller that goes through gcolLocks
            ' with the same strategy shares one lock, and the write lock keeps this check
            ' exclusive among them.
            Dim rwLock As ReaderWriterLockSlim = gcolLocks.GetOrAdd(sStrategyFilename, New ReaderWriterLockSlim(LockRecursionPolicy.NoRecursion))
            ' Waits up to 60000 ms. On a timeout the thrown exception goes to the Catch filter
            ' below.
            If Not rwLock.TryEnterWriteLock(60000) Then Throw New Exception("CBScore indicator - CB initialize lock timeout.")
            Try
                Dim oCCCache As New CIni(sStrategyFilename, BlockID())
                ' 1 Jan 1970 is the fallback when no SettingsDate is stored, so getting it back
                ' means no block of this ID was saved.
                Dim dSettingsDate As Date = oCCCache.LoadData("General", "SettingsDate", #1/1/1970#)
                oCCCache.Dispose()
                If dSettingsDate = #1/1/1970# Then
                    sErrorDescription = "Consensus ID not found in strategy."
                    Return False
                End If
                ' A trained block has saved its long or its short matrix.
                Dim oDB As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Mode=Share Deny None;Persist Security Info=False;Data Source=" & sStrategyFilename)
                Dim bTrained As Boolean
                Try
                    oDB.Open()
                    ' Table names are the block ID plus a suffix, e.g. Consensus2_Matrix-L for ID
                    ' 2.
                    bTrained = oDB.TableExists(BlockID() & "_Matrix-L") OrElse oDB.TableExists(BlockID() & "_Matrix-S")
                    oDB.Close()
                Finally
                    oDB.Dispose()
                End Try
                If Not bTrained Then
                    sErrorDescription = "Consensus block not trained."
                    Return False
                End If
            Finally
                ' Runs in Finally, so the not-found and untrained returns above also release the
                ' lock.
                rwLock.ExitWriteLock()
            End Try
            Return True
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            ' Only exceptions that the filter accepts reach this point; the function then ends
            ' without a Return and yields False.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNSErrorDescription, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNSErrorDescription As String = String.Empty
        Try
            Dim afLongIndicator() As Single = Nothing, afShortIndicator() As Single = Nothing, bSeperateArrays As Boolean
            If Not GetEntryFilterData(oDP, oIndicators, afLongIndicator, afShortIndicator, bSeperateArrays) Then Exit Sub
            ' afBottom stays all zeros and afTop is filled with 100, so both lines and the scale
            ' use a fixed 0 to 100 band rather than one taken from the data.
            Dim afBottom(oDP.NumRec - 1) As Single, afTop(oDP.NumRec - 1) As Single
            For i As Integer = 0 To oDP.NumRec - 1
                afTop(i) = 100
            Next i
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLongIndicator, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), afBottom, afTop)
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afShortIndicator, Me.ArrLineColor(1), Me.ArrLineStyle(1), Me.ArrLineWidth(1), afBottom, afTop)
            oPlot.PlotFullScaleAuto(afBottom, afTop)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNSErrorDescription, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNSErrorDescription As String = String.Empty
        Try
            Dim anLongScore() As Short = Nothing, anShortScore() As Short = Nothing
            bSeperateArrays = True
            ' Both arrays are sized to NumRec before anything can fail, so a caller gets
            ' zero-filled arrays even when False is returned.
            ReDim afLongIndicator(oDP.NumRec - 1)
            ReDim afShortIndicator(oDP.NumRec - 1)
            ' Analyze covers records 0 through NumRec; only the two score arrays are read back
            ' here.
            If InitCBBlock() Then moCBBlock.Analyze(oDP, oDP.Periodicity, oDP.Compression, 0, oDP.NumRec, False, Nothing, Nothing, Nothing, Nothing, anLongScore, anShortScore)
            ' If the strategy file is gone, InitCBBlock returns False, Analyze is skipped and the
            ' scores stay Nothing, so the method returns False.
            If anLongScore Is Nothing OrElse anShortScore Is Nothing Then Return False
            For i As Integer = 0 To oDP.NumRec - 1
                ' Scores are copied one to one; e.g. a score of 73 plots as 73.0.
                afLongIndicator(i) = anLongScore(i)
                afShortIndicator(i) = anShortScore(i)
            Next i
            Return True
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNSErrorDescription) = True
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNSErrorDescription, False)
        End Try
    End Function

    ''' <summary>"Consensus", and with a positive ID that ID appended ("Consensus2").</summary>
    Private Function BlockID() As String
        BlockID = "Consensus"
        ' CInt rounds a fractional ID, e.g. 2.6 gives "Consensus3"; an ID of 0 or below keeps the
        ' bare name.
        If ParameterValue(0) > 0 Then BlockID &= CInt(ParameterValue(0))
    End Function

    ''' <summary>Loads the block from the strategy file, or reuses the cached one of the same strategy and ID.</summary>
    Private Function InitCBBlock() As Boolean
        Dim sStrategy As String = ParameterValueString(1)
        Dim sStrategyFilename As String = UserAppPath() & "\Strategies\" & sStrategy & ".ots"
        If Not File.Exists(sStrategyFilename) Then Return False
        ' Reuse needs three matches: the cached block is a CBlockConsensus, its strategy name
        ' matches ignoring case, and its UniqueID equals BlockID ignoring case. For example, after
        ' ID 2 of a strategy is plotted, ID 3 is loaded fresh and replaces the cache.
        If TypeOf StrategyBlock Is CBlockConsensus AndAlso String.Compare(StrategyName, sStrategy, True) = 0 AndAlso String.Compare(StrategyBlock.UniqueID, BlockID(), True) = 0 Then
            moCBBlock = CType(StrategyBlock, CBlockConsensus)
        Else
            moCBBlock = New CBlockConsensus
            moCBBlock.UniqueID = BlockID()
            moCBBlock.LoadSettings(sStrategyFilename, "", "", "")
            ' The newly loaded block replaces whatever StrategyBlock held before, even a block of
            ' another type.
            StrategyBlock = moCBBlock
            StrategyName = sStrategy
        End If
        Return True
    End Function
End Class
