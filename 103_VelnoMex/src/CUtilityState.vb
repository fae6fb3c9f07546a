Option Strict Off
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' An entry of CUtility's cache of GA Signals blocks: the loaded block and the write time of the
''' strategy file it was loaded from.
''' </summary>
Friend Class CGASignals
    Public Block As CStrategyBlockBase
    Public StrategyDate As Date
End Class

Partial Public Class CUtility

    Private Shared Function GASignalsKey(ByVal sGAName As String, ByVal sStrategyName As String) As String
        Return sStrategyName & "|" & sGAName
    End Function

    ''' <summary>
    ''' The GA Signals block cached for this strategy, with the write time of the strategy file it
    ''' was loaded from; Nothing when none is cached.
    ''' </summary>
    Public Function GASignals(ByVal sGAName As String, ByVal sStrategyName As String, ByRef dtStrategyDate As Date) As CStrategyBlockBase
        Dim oEntry As CGASignals = Nothing
        SyncLock mcolGASignalsCache
            If Not mcolGASignalsCache.TryGetValue(GASignalsKey(sGAName, sStrategyName), oEntry) Then Return Nothing
        End SyncLock
        dtStrategyDate = oEntry.StrategyDate
        Return oEntry.Block
    End Function

    Public Sub AddGASignalsToCache(ByVal sGAName As String, ByVal sStrategyName As String, ByVal dtStrategyDate As Date, ByVal oBlock As CStrategyBlockBase)
        SyncLock mcolGASignalsCache
            mcolGASignalsCache(GASignalsKey(sGAName, sStrategyName)) = New CGASignals With {.Block = oBlock, .StrategyDate = dtStrategyDate}
        End SyncLock
    End Sub
End Class

''' <summary>What CUtility.DelayCall hands its timer: the callback and the number to call it with.</summary>
Friend Class CCallbackData
    Public moFunction As INSGenericCallback
    Public mnID As Integer
End Class

''' <summary>The operating system's name and version, when the framework can't tell them.</summary>
Friend Class CWindowsOSInfo
    Public ReadOnly Property Description() As String
        Get
            Return Environment.OSVersion.VersionString
        End Get
    End Property
End Class
