Imports System.IO
Imports ZenveLor
Imports QuariVex

''' <summary>The OmniData history database the build ships, where the program and the data maintenance look for it.</summary>
Public Class OmniDataInstallTests

    <Fact>
    Public Sub TheProgramsOmniDataStoreIsTheInstallBesideTheProgramFolder()
        Program.Main()
        ' DALRIZA.INI names no [OmniData] Path: the folder beside the program folder, as 044 finds it.
        Dim sOmniData As String = Path.Combine(Path.GetDirectoryName(msDir), "OmniData")

        Assert.True(CFileDatabase.IsDatabaseInstalled(sOmniData, "US", enuSymbolType.enuSymbolTypeStock, True))
        ' The program's own store is that install: the download's install check passes, and the
        ' example symbol's shipped history reads back (ACME.csv's 2023 bars).
        Assert.True(goDBCD.IsDatabaseInstalled("US", enuSymbolType.enuSymbolTypeStock, True))
        Dim atBars() As TypeBar = Nothing, nBars As Integer
        Assert.True(goDBCD.LoadHistory(New TypeSymbol("ACME", "US", "", enuSymbolType.enuSymbolTypeStock), atBars, nBars))
        Assert.Equal(260, nBars)
        Assert.Equal(New Date(2023, 12, 29), atBars(nBars - 1).dDate)
        Assert.Equal(29.75F, atBars(nBars - 1).tQuote.fClose)
    End Sub

End Class
