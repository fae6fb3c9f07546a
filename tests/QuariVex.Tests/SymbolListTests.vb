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

End Class
