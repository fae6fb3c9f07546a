Imports VTProcess110

''' <summary>Tools > Backup, Restore and Reset Group Location: the world's layout of the groups.</summary>
Public Class GroupsLocationTests

    ''' <summary>
    ''' A layout backed up comes back after Map Options changed it, and Reset gives the layout of a
    ''' new installation; the layout the world keeps is the one the map options show.
    ''' </summary>
    <Fact>
    Public Sub AGroupLayoutIsBackedUpRestoredAndReset()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim oUI As ZenveLor.IVTUserInterface = modMain.goUserInterface
        Dim sErrors As String = LoggedErrors()
        oUI.SectorPlacement = ZenveLor.enuSectorPlacement.enuMaxRows : oUI.SectorMaxRows = 2 : oUI.GroupSpacingX = 25
        oMain.mnuEditBackupGroupsLocation.PerformClick()
        oUI.SectorPlacement = ZenveLor.enuSectorPlacement.enuMaxCols : oUI.SectorMaxCols = 5 : oUI.GroupSpacingX = 40

        oMain.mnuEditRestoreGroupsLocation.PerformClick()
        Assert.Equal(ZenveLor.enuSectorPlacement.enuMaxRows, oUI.SectorPlacement)
        Assert.Equal(2, oUI.SectorMaxRows)
        Assert.Equal(25S, oUI.GroupSpacingX)
        oUI.LoadUserPreferences()
        Assert.Equal(25S, oUI.GroupSpacingX)

        oMain.mnuEditResetGroupsLocation.PerformClick()
        Assert.Equal(ZenveLor.enuSectorPlacement.enuAuto, oUI.SectorPlacement)
        Assert.Equal(10S, oUI.GroupSpacingX)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
