Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' What the classes of this library share: one lock per strategy file (.ots) path, taken by the
''' indicators that read a strategy's blocks (GA rules, GA value, NN score).
''' </summary>
Module modMain
    Public gcolLocks As New ConcurrentDictionary(Of String, ReaderWriterLockSlim)
End Module
