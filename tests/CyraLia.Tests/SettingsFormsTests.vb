Imports System.IO
Imports CyraLia

''' <summary>
''' The settings dialogs the main menu opens (Options, Data Settings, Import Settings) and the
''' seasonality window: each opens as its caller opens it and its buttons act.
''' </summary>
Public Class SettingsFormsTests

    ''' <summary>Options: OK validates and saves the options, and closes.</summary>
    <Fact>
    Public Sub OptionsOkSavesAndCloses()
        NewFolder()
        Dim bClosed As Boolean
        WhenShown(Of frmOptions)(Sub(f)
                                     f.cmdOK.PerformClick()
                                     bClosed = Not f.Visible OrElse f.DialogResult = DialogResult.OK
                                 End Sub)
        Using oForm As New frmOptions
            oForm.ShowVB6()
        End Using
        Assert.True(bClosed, LoggedErrors())
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Data Settings: the data services the plug-ins list; Cancel leaves them.</summary>
    <Fact>
    Public Sub DataSettingsListTheServices()
        NewFolder()
        Dim nServices As Integer = -1
        WhenShown(Of frmDataSettings)(Sub(f)
                                          nServices = f.cmbDataServices.Items.Count
                                          f.cmdCancel.PerformClick()
                                      End Sub)
        Using oForm As New frmDataSettings
            oForm.Initialize("", "", "", "None", False)
            oForm.ShowDialog()
        End Using
        Assert.True(nServices >= 0, LoggedErrors())
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Import Settings: with no earlier version installed nothing can be imported; Cancel imports nothing.</summary>
    <Fact>
    Public Sub ImportSettingsWithNoEarlierVersion()
        NewFolder()
        Using oForm As New frmImportSettings
            Assert.False(oForm.Initialize(True, True))
            WhenShown(Of frmImportSettings)(Sub(f) f.cmdCancel.PerformClick())
            Dim bData, bProfiles, bStrategies, bPortfolio, bTemplates, bPlans, bScripts, bNotes As Boolean
            oForm.DisplayForm(bData, bProfiles, bStrategies, bPortfolio, bTemplates, bPlans, bScripts, bNotes)
            Assert.False(bProfiles Or bStrategies Or bPortfolio Or bTemplates)
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The seasonality module's window opens on a symbol and closes (saving the module's settings).</summary>
    <Fact>
    Public Sub SeasonalityWindowOpensAndCloses()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        Dim oModule As New CSeasonalityModule
        goGlobals.goSeasonalityModule = oModule
        oModule.LoadSettings()
        oModule.Initialize(0)
        oModule.ShowUI("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
        Application.DoEvents()
        Dim oForm As frmSeasonality = Application.OpenForms.OfType(Of frmSeasonality)().FirstOrDefault()
        Assert.True(oForm IsNot Nothing, LoggedErrors())
        Assert.Equal("Seasonality", oForm.Text)
        oForm.cmdClose.PerformClick()
        Application.DoEvents()
        Assert.Empty(Application.OpenForms.OfType(Of frmSeasonality)())
    End Sub

End Class
