' Shows one record's ARM2 rule text and a long, short or X icon. SetupVoteProbe scans the signal
' track for that record's sign and picks the label text. It then loads an embedded icon through
' ShowIcon, which holds the icon's stream in moIconStream until the next icon replaces it.
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngineResource110
Imports ZenveLor.modLocalize
Imports ZenveLor.modINIFile
Imports VelnoMex.modUtility
Imports VelnoMex.modSignals

Friend Class ctlBlockARM2R3Probe
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Stream behind the image now in picARM2R3; it is disposed only when a new icon replaces it.
    ''' </summary>
    Private moIconStream As IO.Stream

    Protected Overrides Sub TranslateForm()

        fraArm2R3.Text = TL("Arm2 R3")

    End Sub

    Friend Sub SetupVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer, ByVal tARM2Output As CARM2KB.ARM2_KBOutput, ByVal nVotedSignal As modSignals.enuSigSign)

        Dim oPeriod As New VelnoMex.CPeriod(oDP.Periodicity, oDP.Compression)
        Dim nSignal As modSignals.enuSigSign = modSignals.enuSigSign.enuNone
        Dim oRM As New VotingEngineResource
        Dim oStream As IO.Stream
        Dim oTT As New CVotingSignals.TypeTrack(oSignals, oPeriod, Nothing, Nothing)

        Dim i As Integer

        ' The last nonzero sign on record nRec wins; the loop ends at the first entry past nRec.
        ' Example: entries for records 5 (sign 0), 5 (long) and 6 give enuLong and stop at record
        ' 6.
        For i = 0 To oTT.nNumSignals - 1
            If oTT.anRec(i) = nRec And SigSign(oTT.anSig(i)) <> 0 Then
                nSignal = SigSign(oTT.anSig(i))
            ElseIf oTT.anRec(i) > nRec Then
                Exit For
            End If
        Next


        ' The rule's output text takes precedence. When it is Nothing and this bar has a sign, the
        ' no-match text is shown.
        If Not tARM2Output Is Nothing Then
            lblArm2R3.Text = tARM2Output.skbInfo
        ElseIf nVotedSignal = modSignals.enuSigSign.enuNone And nSignal = modSignals.enuSigSign.enuNone Then
            lblArm2R3.Text = "No signal."
        Else
            lblArm2R3.Text = "Unable to find a knowledgebase match."
        End If


        ' With no long or short sign and no voted signal, ShowIcon is not called, so any earlier
        ' icon stays shown.
        If nSignal = modSignals.enuSigSign.enuLong Then
            oStream = oRM.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
            ShowIcon(oStream)
        ElseIf nSignal = modSignals.enuSigSign.enuShort Then
            oStream = oRM.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
            ShowIcon(oStream)
        ElseIf Not (nVotedSignal = modSignals.enuSigSign.enuNone) Then
            oStream = oRM.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
            ShowIcon(oStream)
        End If

    End Sub

    ' Shows the icon read from oStream, releasing the previous icon and its stream. The stream is
    ' kept, because Image.FromStream needs it open while the image is in use.
    Private Sub ShowIcon(ByVal oStream As IO.Stream)
        Dim oOld As Image = picARM2R3.Image
        ' Cleared before the old image is disposed, so the picture box never holds a disposed
        ' image.
        picARM2R3.Image = Nothing
        If oOld IsNot Nothing Then oOld.Dispose()
        If moIconStream IsNot Nothing Then moIconStream.Dispose()
        moIconStream = oStream
        picARM2R3.Image = Image.FromStream(oStream)
    End Sub


End Class
