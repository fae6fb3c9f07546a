Imports ZenveLor

''' <summary>
''' Shows the knowledge-base explanation for one voted signal, with a long, short or X icon beside
''' it.
''' </summary>
Friend Class ctlBlockARM2R2Probe
    Inherits ctlBase

    Private m_oIconStream As System.IO.Stream

    'Public sections for sending input / receiving output from ARM2 Knowledgebase, by setting local variables

    Friend Sub SetupVoteProbe(ByVal oDP As CNSDPBase, _
                              ByVal oSignals As CVotingSignalsBase, _
                              ByVal nRec As Integer, _
                              ByVal tARM2Output As CARM2KB.ARM2_KBOutput, _
                              ByVal nVotedSignal As VelnoMex.modSignals.enuSigSign)
        Dim tP As New VelnoMex.CPeriod(oDP.Periodicity, oDP.Compression)
        Dim anRecs() As Integer      'Unused Parameter
        Dim anNeedRSI() As Integer      'Unused Parameter
        Dim nSigNeededMotive As VelnoMex.modSignals.enuSigSign = VelnoMex.modSignals.enuSigSign.enuNone    'Could be unbenoticed, inferred + / -
        Dim psCurColor As String
        With New VTVotingEngineResource110.VotingEngineResource()
            Dim nVotingTrack As New CVotingSignals.TypeTrack(oSignals, tP, anRecs, anNeedRSI)

            ' Every signal at record nRec with a non-zero sign overwrites the result, so the last
            ' one wins; zero means none was found.
            For nVotingTrackIndex As Integer = 0 To nVotingTrack.nNumSignals - 1
                'If we're at the right record, and the sign is not NOTHING, then we found our signal
                If ((nVotingTrack.anRec(nVotingTrackIndex) = nRec) And (VelnoMex.modSignals.SigSign(nVotingTrack.anSig(nVotingTrackIndex)) <> 0)) Then
                    nSigNeededMotive = VelnoMex.modSignals.SigSign(nVotingTrack.anSig(nVotingTrackIndex))
                ElseIf (nVotingTrack.anRec(nVotingTrackIndex) > nRec) Then
                    'Since it's sorted by record, if we're past it, we won't find another.
                    Exit For

                End If
            Next
            'Display Information about the signals
            If (Not tARM2Output Is Nothing) Then
                ' Knowledge-base text comes first. If a sign was found but no output came back,
                ' the no-match text is shown.
                lblArm2R2.Text = tARM2Output.skbInfo
            ElseIf ((nVotedSignal = VelnoMex.modSignals.enuSigSign.enuNone) And (nSigNeededMotive = VelnoMex.modSignals.enuSigSign.enuNone)) Then
                lblArm2R2.Text = "No signal."
            Else
                lblArm2R2.Text = "Unable to find a knowledgebase match."
            End If
            ' Sign 1 shows Long and -1 shows Short; with no sign and no vote the picture keeps its
            ' current image.
            If nSigNeededMotive = VelnoMex.modSignals.enuSigSign.enuLong Then
                Dim cResGraph As New VTVotingEngineResource110.VotingEngineResource()
                ' The name must match the embedded resource name exactly, or the stream is Nothing
                ' and FromStream fails.
                Dim istream As System.IO.Stream = cResGraph.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
                ShowIcon(istream)
            ElseIf nSigNeededMotive = VelnoMex.modSignals.enuSigSign.enuShort Then
                Dim cResGraph As New VTVotingEngineResource110.VotingEngineResource()
                Dim istream As System.IO.Stream = cResGraph.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
                ShowIcon(istream)
            ElseIf nVotedSignal <> VelnoMex.modSignals.enuSigSign.enuNone Then
                'Two Cases, Now, if it voted for a signal and there just wasn' a K-B Entry, Use and X (Note, this shouldn't happen as
                'ListboxItemsToTag should now be throwing out too low of probabilities)
                'Or a true property 'Show arrow when no active, but voted' Trigger should be setup

                Dim cResGraph As New VTVotingEngineResource110.VotingEngineResource()
                Dim istream As System.IO.Stream = cResGraph.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
                ShowIcon(istream)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Shows the icon read from oStream, releasing the previous icon and its stream. The stream is
    ''' kept, because Image.FromStream needs it open while the image is in use.
    ''' </summary>
    Private Sub ShowIcon(ByVal oStream As System.IO.Stream)
        Dim oOld As Image = picArm2R2.Image
        picArm2R2.Image = Nothing
        If oOld IsNot Nothing Then oOld.Dispose()
        If m_oIconStream IsNot Nothing Then m_oIconStream.Dispose()
        m_oIconStream = oStream
        picArm2R2.Image = Image.FromStream(oStream)
    End Sub

    ''' <summary>
    ''' Form Translation method
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraArm2R2.Text = modLocalize.TL("Arm2 R2")
    End Sub
End Class
