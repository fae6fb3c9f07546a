Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>The program's start: the main window's Load makes the launcher, which starts everything.</summary>
Public Class StartTests

    <Fact>
    Public Sub TheStartMakesTheGlobalsAndShowsTheMainWindow()
        Dim oMain As IxvoNix.mdiMain = Program.Main()

        Assert.True(oMain.Visible, LoggedErrors())
        Assert.NotNull(Converted())
        Assert.NotNull(modUtilityMain.goWorld)
        Assert.NotNull(modUtilityMain.goBrokerManager)
        Assert.NotNull(modUtilityMain.goVote)
        Assert.NotNull(VTProcess110.modMain.goDataServer)
        ' The example profile (PROFILES\Default.vtp) is open, with its made symbol.
        Assert.Equal("Default", modUtilityMain.goProfile.Name)
        Dim atSymbols() As tSymbol = Nothing
        Assert.Equal(1, modUtilityMain.goWorld.GetAllSymbols(atSymbols))
        Assert.Equal("ACME", atSymbols(0).sSymbol)
    End Sub

    <Fact>
    Public Sub TheProfilesSymbolIsChartedInAWindowOfItsOwn()
        Program.Main()

        Dim oChart As IxvoNix.frmDirectX = OpenForms(Of IxvoNix.frmDirectX)().FirstOrDefault(Function(f) Not TypeOf f Is IxvoNix.mdiMain)
        Assert.True(oChart IsNot Nothing, LoggedErrors())
        Assert.StartsWith("ACME - Acme Made Industries", oChart.Text)
        Assert.True(oChart.Visible)
    End Sub

End Class
