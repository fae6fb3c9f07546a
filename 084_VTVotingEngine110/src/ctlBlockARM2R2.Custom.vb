Imports ZenveLor
Imports VelnoMex

Partial Friend Class ctlBlockARM2R2

    ''' <summary>
    ''' Stores the four boxes as the custom minimums (entry 0 of the lookups) of tData. A blank
    ''' box stores "no minimum" (CARM2KB.KBLookupDisabled, shown blank again by SetKBValue); a box
    ''' that is not a number keeps the value stored before, and ValidateInput reports it on OK.
    ''' </summary>
    Private Sub UpdateCustomValues(ByRef tData As CBlockARM2R2.TypeCannedSettings, ByVal txtMinAdv As TextBox, ByVal txtMinHits As TextBox, ByVal txtMinDev As TextBox, ByVal txtMinRewRisk As TextBox)
        If tData.atKBLookup Is Nothing OrElse tData.atKBLookup.Length = 0 Then ReDim tData.atKBLookup(0)

        With tData.atKBLookup(0)
            .nMinAdvisor = CInt(BoxValue(txtMinAdv, .nMinAdvisor))
            .nMinHits = CInt(BoxValue(txtMinHits, .nMinHits))
            .fMinDeviation = CSng(BoxValue(txtMinDev, .fMinDeviation))
            .fMinRewardRisk = CSng(BoxValue(txtMinRewRisk, .fMinRewardRisk))
        End With
    End Sub

    Private Shared Function BoxValue(ByVal oText As TextBox, ByVal fCurrent As Double) As Double
        Dim sText As String = Trim(oText.Text)

        If sText.Length = 0 Then Return CARM2KB.KBLookupDisabled
        If IsNumeric(sText) Then Return CDbl(sText)
        Return fCurrent
    End Function

End Class
