' Shows how the advisor cutoff applies to one record of a voting signal series. A label describes
' the cutoff in use and the record's actual score, and an icon shows the signal direction.
Imports ZenveLor
Imports VelnoMex
Imports System.Reflection

Friend Class ctlBlockAdvisorFilteringProbe
    Inherits ctlBase
    Protected Overrides Sub TranslateForm()
        fraAdvisorCutoff.Text = TL("Advisor Cutoff")
    End Sub

    Friend Sub SetupVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer, ByVal nOptMethod As enuCalculationType, ByVal nMinAdvisor As Integer, ByVal fMinOptAdvisor As Single, ByVal nCutoffType As CBlockAdvisorFiltering.enuCutoffType)
        ' Integer.MinValue marks no score; every branch below overwrites it, so the Actual suffix
        ' is dropped only if the series returns that value.
        Dim nSignalScore As Integer = Integer.MinValue
        Dim nCurPeriod As New CPeriod(oDP.Periodicity, oDP.Compression)
        Dim nSign As enuSigSign = enuSigSign.enuNone
        With New CVotingSignals.TypeTrack(oSignals, nCurPeriod)
            nSign = .Signal(nRec)
            If nSign = enuSigSign.enuLong Then
                nSignalScore = .Long(nRec)
            ElseIf nSign = enuSigSign.enuShort Then
                nSignalScore = .Short(nRec)
            Else
                nSignalScore = .Long(nRec)
                If nSignalScore = 0 Then
                    nSignalScore = .Short(nRec)
                End If
            End If
        End With
        If nCutoffType = CBlockAdvisorFiltering.enuCutoffType.enuFixed Then
            lblAdvisorCutoff.Text = TL("Fixed advisor cutoff") & " : " & nMinAdvisor
        ElseIf nCutoffType = CBlockAdvisorFiltering.enuCutoffType.enuAIScore Then
            lblAdvisorCutoff.Text = TL("AI Score cutoff")
        Else
            lblAdvisorCutoff.Text = TL("Optimize advisor cutoff using") & " "
            If nOptMethod = enuCalculationType.enuCalculationTypeAPR Then
                lblAdvisorCutoff.Text &= TL("APR")
            ElseIf nOptMethod = enuCalculationType.enuCalculationTypeHitRate Then
                lblAdvisorCutoff.Text &= TL("Hit Rate")
            ElseIf nOptMethod = enuCalculationType.enuCalculationTypeNetProfit Then
                lblAdvisorCutoff.Text &= TL("Net Profit")
            ElseIf nOptMethod = enuCalculationType.enuCalculationTypeAvgPerTrade Then
                lblAdvisorCutoff.Text &= TL("Profit per Trade")
            End If
            ' An unlisted method adds no name, only the value, rounded to two places: 57.456 shows
            ' as 57.46.
            lblAdvisorCutoff.Text &= ": " & Math.Round(fMinOptAdvisor, 2)
        End If
        If Not nSignalScore = Integer.MinValue Then lblAdvisorCutoff.Text &= " (" & nSignalScore & " " & TL("Actual") & ")"
        'Load picture
        If nSign = enuSigSign.enuLong Then
            With New VTVotingEngineResource110.VotingEngineResource
                Dim str As IO.Stream = .GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
                picAdvisorCutoff.Image = Image.FromStream(str)
            End With
        ElseIf nSign = enuSigSign.enuShort Then
            With New VTVotingEngineResource110.VotingEngineResource
                Dim str As IO.Stream = .GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
                picAdvisorCutoff.Image = Image.FromStream(str)
            End With
        End If
    End Sub
End Class
