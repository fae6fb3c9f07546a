Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The program's user interface (goUserInterface, the world as the launcher makes it), as the
''' windows that read it reach it: Edit > Map Options and the Trade Throttle's ENTER Trades.
''' </summary>
Public Class UserInterfaceTests

    Private Shared Function Find(Of T As Control)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.Controls.Find(sName, True).First(), T)
    End Function

    <Fact>
    Public Sub EditMapOptionsShowsAndKeepsTheMapSettings()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim oUI As IVTUserInterface = VTProcess110.modMain.goUserInterface
        Assert.Same(modUtilityMain.goWorld, oUI)
        Dim nRadius As Short = oUI.MaxRadius

        Dim oForm As CyraLia.frmEditMapProperties = ChooseWithDialog(Of CyraLia.frmEditMapProperties)(oMain.mnuEditMapOptions,
            Sub(f)
                Assert.Equal(oUI.DisplayWorldGrid, Find(Of CheckBox)(f, "chkShowGrid").Checked)
                Assert.Equal(CStr(oUI.NumBlinkSeconds), Find(Of TextBox)(f, "txtNumBlinkSeconds").Text)
                ' The layout reaches the map at once; OK keeps it in the user's preferences.
                Find(Of HScrollBar)(f, "hscMaxRadius").Value = nRadius + 5
                Find(Of Button)(f, "cmdOK").PerformClick()
            End Sub)

        Assert.True(oForm IsNot Nothing, LoggedErrors())
        Assert.Equal(nRadius + 5, CInt(oUI.MaxRadius))
        Assert.Equal(nRadius + 5, CInt(modUtilityMain.goGlobals.goIni.LoadData("MapView", "MaxRadius", 0S)))
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    ''' <summary>
    ''' ENTER Trades checks the focus lists the user interface shows: shorts need the second list
    ''' (View > List 2): while it is hidden the trade is refused ("Invalid settings"), once shown it goes on.
    ''' </summary>
    <Fact>
    Public Sub TheThrottlesEnterTradesAsksTheUserInterfaceForTheLists()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim nLog As Integer = ErrorLog().Length
        Converted().mnuViewTradeThrottleClick()
        Dim oThrottle As frmThrottleBase = Nothing
        Assert.True(WaitFor(Function()
                                oThrottle = OpenForms(Of frmThrottleBase)().FirstOrDefault(Function(f) f.GetType().Name = "frmTradeThrottle")
                                Return oThrottle IsNot Nothing
                            End Function), LoggedErrors())
        Try
            Dim oLSRatio As TrackBar = Find(Of TrackBar)(oThrottle, "trkLSRatio")
            oLSRatio.Value = oLSRatio.Minimum
            VTProcess110.modMain.goUserInterface.FocusList2Visible = False

            Dim sMessage As String = ""
            Dim oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        For Each oForm As Form In OpenForms(Of Form)()
                                            If oForm.Visible AndAlso oForm.Modal Then
                                                sMessage &= oForm.Text
                                                oForm.Close()
                                            End If
                                        Next
                                    End Sub
            oTimer.Start()
            oThrottle.cmdTrade.PerformClick()
            WaitFor(Function() sMessage.Length > 0, 3)
            Assert.Equal("Invalid settings", sMessage)

            sMessage = ""
            oMain.mnuViewList2.PerformClick()
            Assert.True(VTProcess110.modMain.goUserInterface.FocusList2Visible)
            oThrottle.cmdTrade.PerformClick()
            WaitFor(Function() False, 1)
            oTimer.Dispose()
            Assert.DoesNotContain("Invalid settings", sMessage)
            ' (What the throttle does with the trades after its checks is the brokerage's.)
            Assert.DoesNotContain("frmTradeThrottle", ErrorLog().Substring(nLog))
        Finally
            CloseWindow(oThrottle)
        End Try
    End Sub

End Class
