Imports CyraLia
Imports VTProcess110

''' <summary>
''' The map view's properties (frmEditMapProperties): the form shows the map's settings, changes
''' made on it are taken live by the map, and OK keeps them in the user's preferences (the map's
''' and the transform's saturation), from where a new session reads them back.
''' </summary>
Public Class MapPropertiesTests

    Private Shared Sub StartMap()
        NewFolder()
        Dim oMap As New CMadeUserInterface
        oMap.LoadUserPreferences()
        moGlobals.goUserInterface = oMap
        moGlobals.goTransform = New CTransform
        VTProcess110.modMain.goTransform.LoadUserPreferences(False)
        goWorld = MadeObject(Of IWorld).Make()
    End Sub

    <Fact>
    Public Sub SettingsChangedOnTheFormAreSavedAndReadBack()
        StartMap()
        Dim oMap As CMadeUserInterface = CType(VTProcess110.modMain.goUserInterface, CMadeUserInterface)
        Using oForm As New frmEditMapProperties
            oForm.Show()
            Application.DoEvents()
            ' The form shows the map's settings.
            Assert.True(Ctl(Of CheckBox)(oForm, "chkShowGrid").Checked)
            Assert.Equal("5", Ctl(Of TextBox)(oForm, "txtNumBlinkSeconds").Text)
            Assert.Equal(40, Ctl(Of HScrollBar)(oForm, "hscMaxRadius").Value)
            Assert.True(Ctl(Of RadioButton)(oForm, "optSectorPlacementAuto").Checked)

            ' Changes as the user makes them; the layout ones reach the map at once.
            Ctl(Of CheckBox)(oForm, "chkShowGrid").Checked = False
            Ctl(Of TextBox)(oForm, "txtNumBlinkSeconds").Text = "7"
            Ctl(Of HScrollBar)(oForm, "hscMaxRadius").Value = 60
            Assert.Equal(60S, oMap.MaxRadius)
            Ctl(Of RadioButton)(oForm, "optSectorPlacementMaxRows").Checked = True
            Assert.True(Ctl(Of TextBox)(oForm, "txtMaxRows").Enabled)
            Ctl(Of TextBox)(oForm, "txtMaxRows").Text = "4"
            Assert.Equal(4, oMap.SectorMaxRows)
            Ctl(Of ComboBox)(oForm, "cmbCylinderShape").SelectedIndex = 3
            Assert.Equal(3S, oMap.CylinderShape)
            Ctl(Of HScrollBar)(oForm, "hscBodyColorMultiplier").Value = 250
            Assert.True(oMap.Renders > 0)
            Ctl(Of Button)(oForm, "cmdOK").PerformClick()
            Application.DoEvents()
        End Using

        ' A new session reads them from the preferences.
        Dim oMap2 As New CMadeUserInterface
        oMap2.LoadUserPreferences()
        Assert.False(oMap2.DisplayWorldGrid)
        Assert.Equal(7, oMap2.NumBlinkSeconds)
        Assert.Equal(60S, oMap2.MaxRadius)
        Assert.Equal(enuSectorPlacement.enuMaxRows, oMap2.SectorPlacement)
        Assert.Equal(4, oMap2.SectorMaxRows)
        Assert.Equal(3S, oMap2.CylinderShape)
        Assert.Equal(250, goGlobals.goIni.LoadData("Transform", "BodySaturation", 0))

        ' And the form opened on them shows them.
        moGlobals.goUserInterface = oMap2
        Using oForm As New frmEditMapProperties
            oForm.Show()
            Application.DoEvents()
            Assert.False(Ctl(Of CheckBox)(oForm, "chkShowGrid").Checked)
            Assert.Equal("7", Ctl(Of TextBox)(oForm, "txtNumBlinkSeconds").Text)
            Assert.Equal(60, Ctl(Of HScrollBar)(oForm, "hscMaxRadius").Value)
            Assert.True(Ctl(Of RadioButton)(oForm, "optSectorPlacementMaxRows").Checked)
            Assert.Equal("4", Ctl(Of TextBox)(oForm, "txtMaxRows").Text)
            Assert.Equal("Hexagon", Ctl(Of ComboBox)(oForm, "cmbCylinderShape").Text)
            Assert.Equal(250, Ctl(Of HScrollBar)(oForm, "hscBodyColorMultiplier").Value)
            Ctl(Of Button)(oForm, "cmdCancel").PerformClick()
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
