Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

Public Class FormsTests

    ''' <summary>
    ''' The engine started as the program starts it (its log and licence, the loader's lists of
    ''' the built-ins of Dlls\, the script compiler) on a made profile Made with its results
    ''' database, and the strategy Votes (the filter block Filter over the voting block Voter,
    ''' tolerance 3) saved as the strategy editor saves it.
    ''' </summary>
    Friend Shared Function MadeProfile() As CStrategyManager
        NewFolder()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        Dim colPaths As New SortedList
        modSDK.InitializeIndicators(msDir, colPaths)
        modSDK.InitializeStops(msDir, colPaths)
        modSDK.InitializeSystems(msDir, colPaths)
        modSDK.InitializeFilters(msDir, colPaths)
        modSDK.InitializeStrategyBlocks(msDir, colPaths)
        modSDK.InitializeMeasurements(msDir, colPaths)
        If VTVBA110.CIDE.GetInstance() Is Nothing Then
            Dim oIDE As New VTVBA110.CIDE()
            oIDE.InitCompileGlobals()
        End If
        ' The chart library, whose setups and chart templates the editor lists.
        Dim oTemplates As CyraLia.CChartTemplateMgr = Nothing
        Call New CyraLia.CCoreLib().InitCore(oLib, Nothing, oTemplates)
        modUtilityMain.goEasySetupManager.Load(msDir & "\EasySetups")
        ' The profile opened as the program opens it.
        Directory.CreateDirectory(Path.Combine(msDir, "PROFILES"))
        File.Copy(Shipped("out", "Database", "Profile_Install.vtp"), Path.Combine(msDir, "PROFILES", "Made.vtp"))
        modUtilityMain.goProfile = New CProfile
        modUtilityMain.goProfile.Name = "Made"
        modUtilityMain.goProfileIni = New CIni(modUtilityMain.goProfile.ProfileDatabase, "Ini")
        modUtilityMain.goGlobals.gdbProfile = modUtility.goDBEngine().OpenDatabase(modUtilityMain.goProfile.ProfileDatabase)
        modUtilityMain.goGlobals.Utility.InitializeResults("Made")

        Dim sStrategy As String = Path.Combine(msDir, "Strategies", "Votes.ots")
        Dim oVoter As New CBlockVoting
        Dim oTree As New CVotingTree(New CBlockFilter, "Filter", 1)
        oTree.maoTree(0) = New CVotingTree(oVoter, "Voter", 0)
        Dim oIni As New CIni(sStrategy, "Voter")
        oIni.SaveData("General", "VotingTolerance", 3)
        oIni.Dispose()
        ' As the editor adds each block (its settings loaded) and saves it on OK.
        For Each oBlock As CStrategyBlockBase In oTree.GetStrategies().Values
            oBlock.LoadSettings(sStrategy, "", "", "")
            oBlock.SaveSettings(sStrategy, False)
        Next
        oTree.Save(sStrategy, "_VotingTree")

        Dim oManager As New CStrategyManager
        oManager.EnableStrategy("Votes")
        oManager.LoadStrategies(modUtilityMain.goProfile.ProfileDatabase, enuProfileMode.enuEOD, Nothing, False)
        Return oManager
    End Function

    ''' <summary>
    ''' Edit > Strategies: the manager's window shows its voting settings; a tolerance changed
    ''' there and accepted is kept in the profile, and the window shows it the next time.
    ''' </summary>
    <Fact>
    Public Sub StrategyManagerKeepsItsVotingSettings()
        Dim oManager As CStrategyManager = MadeProfile()

        WhenShown("frmStrategyManager", Sub(oForm)
                                             Dim oTolerance As TextBox = CType(oForm.Controls.Find("txtVotingTolerance", True)(0), TextBox)
                                             oTolerance.Text = "7"
                                             CType(oForm.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                         End Sub)
        Assert.True(oManager.EditSettings("Made", String.Empty, Nothing), ErrorLog())
        Assert.Null(moShownError)

        Dim sShown As String = Nothing
        Dim oReloaded As New CStrategyManager
        oReloaded.LoadStrategies(modUtilityMain.goProfile.ProfileDatabase, enuProfileMode.enuEOD, Nothing, False)
        WhenShown("frmStrategyManager", Sub(oForm)
                                             sShown = CType(oForm.Controls.Find("txtVotingTolerance", True)(0), TextBox).Text
                                             CType(oForm.Controls.Find("cmdCancel", True)(0), Button).PerformClick()
                                         End Sub)
        Assert.False(oReloaded.EditSettings("Made", String.Empty, Nothing))
        Assert.Null(moShownError)
        Assert.Equal("7", sShown)
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' The manager loads the saved strategy back from its .ots, and the strategy editor opens it
    ''' with its flowchart of the two blocks (Filter over Voter).
    ''' </summary>
    <Fact>
    Public Sub StrategyEditorOpensTheSavedStrategy()
        Dim oManager As CStrategyManager = MadeProfile()
        ' The strategy's path as the manager lists it.
        Dim sStrategy As String = msDir & "\Strategies\Votes.ots"

        Dim oStrategy As CStrategyBlockBase = oManager.GetStrategyByUniqueId("Votes")
        Assert.NotNull(oStrategy)

        Dim oShown As CVotingTree = Nothing
        WhenShown("frmStrategyMain", Sub(oForm)
                                          CType(oForm, Object).GetValues(oShown, "")
                                          CType(oForm.Controls.Find("cmdCancel", True)(0), Button).PerformClick()
                                      End Sub)
        oManager.EditSettings("Made", sStrategy, Nothing)
        Assert.Null(moShownError)
        Assert.NotNull(oShown)
        Assert.Equal("Filter", oShown.moBlock.UniqueID)
        Assert.Equal("Voter", oShown.maoTree(0).moBlock.UniqueID)
        Assert.IsType(Of CBlockVoting)(oShown.maoTree(0).moBlock)
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>As the user double-clicks a control (its DoubleClick event).</summary>
    Private Shared Sub DoubleClick(ByVal oControl As Control)
        GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' In the editor a double click on a block opens its settings dialog: the voting block's
    ''' shows the tolerance saved in the strategy; the filter block's opens too.
    ''' </summary>
    <Fact>
    Public Sub EditorOpensTheBlocksDialogs()
        Dim oManager As CStrategyManager = MadeProfile()
        Dim sTolerance As String = Nothing
        Dim bFilterShown As Boolean

        WhenShown("frmBlockVoting", Sub(oForm)
                                         sTolerance = CType(oForm.Controls.Find("txtVotingTolerance", True)(0), TextBox).Text
                                         CType(oForm.Controls.Find("cmdCancel", True)(0), Button).PerformClick()
                                     End Sub)
        WhenShown("frmBlockFilter", Sub(oForm)
                                         bFilterShown = True
                                         CType(oForm.Controls.Find("cmdCancel", True)(0), Button).PerformClick()
                                     End Sub)
        ' The clicks come from the editor's own message loop, as the user's do.
        WhenShown("frmStrategyMain", Sub(oEditor) oEditor.BeginInvoke(New Action(Sub()
                                                                                      Try
                                                                                          DoubleClick(oEditor.Controls.Find("Voter", True)(0).Controls.Find("lblDescription", True)(0))
                                                                                          DoubleClick(oEditor.Controls.Find("Filter", True)(0).Controls.Find("lblDescription", True)(0))
                                                                                      Catch ex As Exception
                                                                                          moShownError = ex
                                                                                      End Try
                                                                                      CType(oEditor.Controls.Find("cmdCancel", True)(0), Button).PerformClick()
                                                                                  End Sub)))
        oManager.EditSettings("Made", msDir & "\Strategies\Votes.ots", Nothing)
        Assert.Null(moShownError)
        Assert.Equal("3", sTolerance)
        Assert.True(bFilterShown)
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' Every strategy block the loader lists opens its settings dialog from the editor (its
    ''' EditSettingsEx on the strategy) and closes again without an error; a block the user is
    ''' not licensed for says so instead. The trade-plan blocks (Fulcrum, TradePlans, TradeScope)
    ''' need the brokerage engine's trade plan manager.
    ''' </summary>
    <Fact>
    Public Sub EachBlocksDialogOpens()
        Call MadeProfile()
        Dim sStrategy As String = msDir & "\Strategies\Votes.ots"
        ' Every window shown modally (a dialog, a message box) is closed once seen, and noted.
        Dim asShown As New List(Of String)
        Dim oTimer As New Timer() With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.Visible AndAlso oForm.Modal Then
                                            asShown.Add(oForm.Name & ": " & oForm.Text)
                                            oForm.Close()
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        Dim asNotShown As New List(Of String)
        Dim nBlock As Integer
        For Each sProgID As String In modSDK.gcolAllStrategyBlocks.Values
            If sProgID.EndsWith("CStrategyMain") OrElse sProgID.EndsWith("CStrategyManager") OrElse sProgID.EndsWith("CBlockFulcrum") OrElse sProgID.EndsWith("CBlockTradePlans") OrElse sProgID.EndsWith("CBlockTradeScope") Then Continue For
            Dim oBlock As CStrategyBlockBase = CVotingEngineLib.CreateStrategyBlock(sProgID)
            nBlock += 1
            oBlock.UniqueID = "Block" & nBlock
            oBlock.LoadSettings(sStrategy, modUtilityMain.goProfile.ProfileDatabase, msDir & "\Results\Made.otr", "")
            Dim nShown As Integer = asShown.Count
            oBlock.EditSettingsEx("Made", sStrategy, Nothing, Nothing)
            If asShown.Count = nShown Then asNotShown.Add(sProgID)
        Next
        oTimer.Stop()
        Assert.True(asNotShown.Count = 0, String.Join(", ", asNotShown))
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

    ''' <summary>
    ''' A signal with stops placed on a chart of MADE opens its settings window (the stops and
    ''' exits panel) from its Settings command, and closes again without an error.
    ''' </summary>
    <Fact>
    Public Sub SignalWithStopsOpensItsSettings()
        NewFolder()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "VotingEngine.log")
        oLib.Initialize()
        modSDK.InitializeStops(msDir, New SortedList)
        Dim oSignal As New CSignalWithStops
        oSignal.Initialize(MadeObject(Of IOTPicture).Make(), Nothing, StrategyTests.MadeStock())

        Dim bShown As Boolean
        WhenShown("frmSignalWithStopsSettings", Sub(oForm)
                                                     bShown = True
                                                     oForm.Close()
                                                 End Sub)
        oSignal.DoSettings(Nothing)
        Assert.True(bShown, ErrorLog())
        Assert.DoesNotContain("Error", ErrorLog())
    End Sub

End Class
