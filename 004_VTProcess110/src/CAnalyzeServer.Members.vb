Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The analysis server's collections: one CAnalyze per symbol key and the subscribers to its
''' notifications; its queue of votes and the locks over them.
''' </summary>
Partial Public Class CAnalyzeServer

    Private mcolAnalysis As New SortedList(Of String, CAnalyze)(StringComparer.CurrentCultureIgnoreCase)
    Private moSymbolObject As CSymbol

    Public Sub New()
        mcolNotify = New SortedList(Of String, INSAnalyzeNotify)
        moBusyLock = New System.Threading.ReaderWriterLock
        moVoteInfo = New SortedList(Of String, TypeVoteInformation)
        moSignalEvent = New System.Threading.ManualResetEvent(False)
    End Sub

End Class
