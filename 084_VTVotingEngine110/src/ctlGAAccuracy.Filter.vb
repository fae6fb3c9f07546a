Partial Friend Class ctlGAAccuracy

    ''' <summary>
    ''' The lookup the boxes describe now: a threshold is on when its box holds a number. With
    ''' bKeepValues a box that is blank or not a number turns its threshold off but keeps the value
    ''' tLookup held (a preset keeps its numbers while switched off); otherwise that value is 0.
    ''' The automatic adjustment, its metric and the desired signals come along.
    ''' </summary>
    Friend Sub GetFilterValues(ByRef tLookup As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.TypeGALookup, ByVal bKeepValues As Boolean)
        With tLookup
            ReadBox(txtProfitPerTrade, .EnableMinPPT, .MinPPT, bKeepValues)
            ReadBox(txtHitRate, .EnableMinHitRate, .MinHitRate, bKeepValues)
            ReadBox(txtAPR, .EnableMinAPR, .MinAPR, bKeepValues)
            ReadBox(txtHits, .EnableMinHits, .MinHits, bKeepValues)
            ReadBox(txtStdDeviation, .EnableMaxDeviation, .MaxDeviation, bKeepValues)
            ReadBox(txtUniqueness, .EnableMinUniqueness, .MinUniqueness, bKeepValues)
            ReadBox(txtSNR, .EnableMinSNR, .MinSNR, bKeepValues)
            ReadBox(txtExcursion, .EnableMinExcursion, .MinExcursion, bKeepValues)
            ReadBox(txtWildersRisk, .EnableMinWildersRisk, .MinWildersRisk, bKeepValues)
            ReadBox(txtMinActiveGenes, .EnableMinNumActiveGenes, .MinNumActiveGenes, bKeepValues)
            ReadBox(txtMaxActiveGenes, .EnableMaxNumActiveGenes, .MaxNumActiveGenes, bKeepValues)
            ReadBox(txtMinBarsInTrade, .EnableMinBarsInTrade, .MinBarsInTrade, bKeepValues)
            ReadBox(txtMaxBarsInTrade, .EnableMaxBarsInTrade, .MaxBarsInTrade, bKeepValues)

            .AutomaticAdjustment = chkAutomaticAdjustment.Checked
            .AutomaticMetric = Math.Max(0, lstAutoMetric.SelectedIndex)
            If IsNumeric(txtDesiredSignals.Text.Trim) Then
                .DesiredSignals = CSng(txtDesiredSignals.Text.Trim)
            ElseIf Not bKeepValues Then
                .DesiredSignals = 0
            End If
        End With
    End Sub

    Private Shared Sub ReadBox(ByVal oBox As TextBox, ByRef bEnabled As Boolean, ByRef fValue As Single, ByVal bKeepValues As Boolean)
        Dim sText As String = oBox.Text.Trim
        bEnabled = sText.Length > 0 AndAlso IsNumeric(sText)
        If bEnabled Then
            fValue = CSng(sText)
        ElseIf Not bKeepValues Then
            fValue = 0
        End If
    End Sub

    Private Shared Sub ReadBox(ByVal oBox As TextBox, ByRef bEnabled As Boolean, ByRef nValue As Integer, ByVal bKeepValues As Boolean)
        Dim fValue As Single = nValue
        ReadBox(oBox, bEnabled, fValue, bKeepValues)
        nValue = CInt(fValue)
    End Sub

End Class
