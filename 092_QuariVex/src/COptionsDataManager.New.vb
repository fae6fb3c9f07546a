Option Strict Off
Option Explicit On

Imports System.Threading

''' <summary>
''' The options data manager's caches: the optionables loaded (by symbol), their lock, and the
''' queued download requests. Nothing made them, so unloading a chart's optionable (every chart
''' has one, also without the options module) failed on the missing cache.
''' </summary>
Partial Public Class COptionsDataManager

    Public Sub New()
        maoOptionData = New Dictionary(Of String, COptionable)
        moOptionDataLock = New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)
        moQueuedRequests = New Dictionary(Of String, OptionableRequestInfo)
    End Sub

End Class
