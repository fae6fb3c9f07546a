Imports VTTradeThrottle110

Public Class SettingsTests

    ''' <summary>
    ''' The throttle's value dialog (Max Choke, Min Choke, Max Margin) keeps a value between the
    ''' bounds it is given: a value out of them is refused with a message and the dialog stays
    ''' open; one within them closes it with OK.
    ''' </summary>
    <Fact>
    Public Sub TheValueDialogTakesOnlyAValueWithinItsBounds()
        NewFolder()
        Dim bRefused As Boolean, bMessage As Boolean
        WhenShown("frmThrottleSetting", Sub(f)
                                            Ctl(Of TextBox)(f, "txtValue").Text = "120"
                                            WhenShown("MessageBox", Sub(m)
                                                                         bMessage = True
                                                                         m.Close()
                                                                     End Sub)
                                            Ctl(Of Button)(f, "cmdSave").PerformClick()
                                            bRefused = f.Visible AndAlso f.DialogResult = DialogResult.None
                                            Ctl(Of TextBox)(f, "txtValue").Text = "80"
                                            Ctl(Of Button)(f, "cmdSave").PerformClick()
                                        End Sub)
        Using oDialog As New frmThrottleSetting
            oDialog.Initialize("Max Choke", 50, 20, 100)
            Assert.Equal(DialogResult.OK, oDialog.ShowDialog())
            Assert.True(bMessage)
            Assert.True(bRefused)
            Assert.Equal(80.0F, oDialog.GetValue())
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' The throttle's settings dialog refuses an update interval that is not a positive number,
    ''' and hands back what was set: the interval, the share increments and the choke, whose
    ''' change (bar close to tick) is reported.
    ''' </summary>
    <Fact>
    Public Sub TheSettingsDialogRefusesABadIntervalAndReportsAChangedChoke()
        NewFolder()
        Dim bRefused As Boolean
        WhenShown("frmThrottleEquitySettings", Sub(f)
                                                   Ctl(Of TextBox)(f, "txtUpdateInterval").Text = "0"
                                                   WhenShown("MessageBox", Sub(m) m.Close())
                                                   Ctl(Of Button)(f, "cmdSave").PerformClick()
                                                   bRefused = f.Visible AndAlso f.DialogResult = DialogResult.None
                                                   Ctl(Of TextBox)(f, "txtUpdateInterval").Text = "30"
                                                   Ctl(Of TextBox)(f, "txtTradeInIncrements").Text = "100"
                                                   Ctl(Of RadioButton)(f, "optTick").Checked = True
                                                   Ctl(Of Button)(f, "cmdSave").PerformClick()
                                               End Sub)
        Using oDialog As New frmThrottleEquitySettings
            oDialog.Initialize(True, 5, False, 0, False, 0, False, False, 0, True, 10, False, False, False, False)
            Assert.Equal(DialogResult.OK, oDialog.ShowDialog())
            Assert.True(bRefused)
            Dim bUpdateSeconds, bMinShortPrice, bMaxBidAskSpread, bPercent, bMaxShares, bIncrements, bOddLots, bTrailing, bTick, bPoints, bChokeDirty As Boolean
            Dim nUpdateSeconds, nMaxShares, nIncrements As Integer, fMinShortPrice, fMaxBidAskSpread As Single
            oDialog.GetValues(bUpdateSeconds, nUpdateSeconds, bMinShortPrice, fMinShortPrice, bMaxBidAskSpread, fMaxBidAskSpread, bPercent, bMaxShares, nMaxShares, bIncrements, nIncrements, bOddLots, bTrailing, bTick, bPoints, bChokeDirty)
            Assert.True(bUpdateSeconds)
            Assert.Equal(30, nUpdateSeconds)
            Assert.True(bIncrements)
            Assert.Equal(100, nIncrements)
            Assert.True(bTick)
            Assert.True(bChokeDirty)
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
