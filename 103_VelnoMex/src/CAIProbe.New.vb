''' <summary>
''' A probe starts with an empty result list: UploadData adds one CAIResult per input to
''' AIResults, which nothing created before (084's probes of the Scoring, Consensus and GA Signals
''' blocks read it).
''' </summary>
Partial Public Class CAIProbe

    Public Sub New()
        moAIResults = New CAIResults
    End Sub

End Class
