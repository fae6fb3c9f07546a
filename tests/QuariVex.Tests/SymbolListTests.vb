Imports QuariVex
Imports ZenveLor

''' <summary>
''' The symbol lists: a "My Symbols" list created in its folder, a symbol added to it and the list
''' saved (its group file under the program's My Symbols folder), then the lists loaded again by a
''' new list manager, as at the program's next start.
''' </summary>
<Collection(COmniDataFolder.COLLECTION)>
Public Class SymbolListTests

    Private ReadOnly moFolder As COmniDataFolder

    Public Sub New(ByVal oFolder As COmniDataFolder)
        moFolder = oFolder
    End Sub

    <Fact>
    Public Sub ListWithAnAddedSymbolIsSavedAndReloaded()
        moFolder.InitializeOmniScans()
        Dim oManager As CSymbolListManager = modPrilaVikMain.goSymbolListManager
        Dim oFolder As CSymbolListFolder = oManager.GetMySymbolsFolder(Nothing)
        Assert.NotNull(oFolder)

        Dim oList As CSymbolList = oManager.AddSymbolList(oFolder, IOmniScansList.enuListType.enuStaticSymbolList, "")
        Assert.NotNull(oList)
        Dim sListName As String = oList.ListName
        Dim atSymbols(0) As tSymbol
        atSymbols(0).sSymbol = "ACME"
        atSymbols(0).sCountry = "US"
        atSymbols(0).sExchange = "NYSE"
        atSymbols(0).nSymbolType = enuSymbolType.enuSymbolTypeStock
        atSymbols(0).sSubGroup = "Watch"
        oList.UpdateSymbols(atSymbols, 1)

        ' A new manager: the list comes back from its folder, with its symbol and count.
        moFolder.InitializeOmniScans()
        Assert.NotSame(oManager, modPrilaVikMain.goSymbolListManager)
        Dim oReloaded As CSymbolList = modPrilaVikMain.goSymbolListManager.FindListByName(sListName)
        Assert.NotNull(oReloaded)
        Assert.NotSame(oList, oReloaded)
        Assert.True(oReloaded.IsStatic)
        Assert.Equal(1, oReloaded.Count)

        Dim atReloaded() As TypeSymbol = Nothing
        Dim nNumSymbols As Integer
        Assert.True(oReloaded.GetSymbols(atReloaded, nNumSymbols, False))
        Assert.Equal(1, nNumSymbols)
        Assert.Equal("ACME", atReloaded(0).sSymbol)
        Assert.Equal("NYSE", atReloaded(0).sExchange)
        Assert.Equal("Watch", atReloaded(0).sSubGroup)
    End Sub

    ''' <summary>A custom group loaded from its file, as at the program's start, renamed: its file takes the new name.</summary>
    <Fact>
    Public Sub CustomGroupLoadedFromItsFileIsRenamed()
        Dim sPath As String = IO.Path.Combine(moFolder.Folder, "Groups")
        IO.Directory.CreateDirectory(sPath)
        IO.File.WriteAllText(IO.Path.Combine(sPath, "Tech.TXT"), "ACME" & vbCrLf)
        Dim oManager As New CCustomGroupManager
        oManager.Initialize(sPath)

        oManager.RenameGroup("Tech", "Chips")

        Assert.True(IO.File.Exists(IO.Path.Combine(sPath, "Chips.TXT")))
        Assert.False(IO.File.Exists(IO.Path.Combine(sPath, "Tech.TXT")))
    End Sub

    ''' <summary>A scan with a daily rule is an end-of-day scan, and an intraday scan once a 5-minute rule joins it.</summary>
    <Fact>
    Public Sub TimeframeFilterTellsDailyRulesFromIntradayOnes()
        Dim oList As New CSymbolList("Breakouts")
        oList.CriteriaRules.Add(New CCriteriaRule("Close > Open"))
        Assert.True(oList.ContainsTimeframe(enuTimeframeFilter.enuAllEndOfDay, Nothing, False))
        Assert.False(oList.ContainsTimeframe(enuTimeframeFilter.enuAllIntraday, Nothing, False))
        oList.CriteriaRules.Add(New CCriteriaRule("Close > High") With {.Timeframe = New VelnoMex.CPeriod(enuPeriodicity.enuPeriodMinutes, 5)})
        Assert.True(oList.ContainsTimeframe(enuTimeframeFilter.enuAllIntraday, Nothing, False))
        Assert.False(oList.ContainsTimeframe(enuTimeframeFilter.enuAllEndOfDay, Nothing, True))
    End Sub

    ''' <summary>Deleting the custom folders deletes their scan lists without asking, then the folders.</summary>
    <Fact>
    Public Sub CustomFoldersAreDeletedWithTheirListsWithoutAsking()
        moFolder.InitializeOmniScans()
        Dim oManager As CSymbolListManager = modPrilaVikMain.goSymbolListManager
        Dim oFolder As New CSymbolListFolder("Made") With {.FolderID = "-7"}
        Assert.True(oManager.AddFolderToDB(oFolder))
        oManager.Folders.AddFolder(oFolder)
        Assert.NotNull(oManager.AddSymbolList(oFolder, IOmniScansList.enuListType.enuCustomList, ""))
        Assert.NotNull(oManager.AddSymbolList(oFolder, IOmniScansList.enuListType.enuCustomList, ""))

        ' A question that opens is counted and closed.
        Dim nAsked As Integer
        Using oTimer As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        For Each oForm As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToArray()
                                            nAsked += 1
                                            oForm.Close()
                                        Next
                                    End Sub
            oTimer.Start()
            Assert.True(oManager.DeleteCustomFolders())
        End Using

        Assert.Equal(0, nAsked)
        Assert.Equal(0, oFolder.Lists.Count)
        Assert.Equal(0, CInt(oManager.DAOSystemLists.OpenRecordset("SELECT COUNT(*) AS [N] FROM [Lists] WHERE [FolderID] = -7").Fields("N").Value))
    End Sub

End Class
