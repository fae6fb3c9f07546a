Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Commands found failing when the menus were chosen one by one in the running program: the
''' focus list popup's alert and watch list (the profile keeps both, and gives them back when it
''' opens), its Add Group (the symbol keeps its data), and the data feeds the data settings offer.
''' </summary>
Public Class MenuTestsWalkthrough

    Private Shared Function Rows(ByVal sSQL As String) As Integer
        Dim oRS As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset(sSQL)
        Dim nRows As Integer
        Do Until oRS.EOF : nRows += 1 : oRS.MoveNext() : Loop
        oRS.Close()
        Return nRows
    End Function

    ''' <summary>The focus list's row of the symbol becomes the selected one.</summary>
    Private Shared Sub SelectRow(ByVal sSymbol As String)
        Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
        oGrid.CurrentCell = oGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = sSymbol).Cells("Symbol")
    End Sub

    <Fact>
    Public Sub FocusListPopupAddsAGroupAlertAndAWatchListSymbol()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        SelectRow("ACME")
        Dim sErrors As String = LoggedErrors()

        ' Add Alert... edits an alert on the selected symbol's group (Made): on new signals, kept on OK.
        Dim oAlert As Form = ChooseWithDialog(Of Form)(Item("mnuPopupFLAddAlert"),
            Sub(f)
                f.Controls.OfType(Of CheckBox)().First(Function(c) c.Text = TL("New")).Checked = True
                CType(f.AcceptButton, Button).PerformClick()
            End Sub)
        Assert.True(oAlert IsNot Nothing, LoggedErrors())
        Assert.Equal("VTBrokerageEngine110.frmEditAlert", oAlert.GetType().FullName)
        Assert.Equal(1, Rows("SELECT [AlertID] FROM [Alerts] WHERE [Symbol]='Made'"))

        Item("mnuPopupAddToWatchList").PerformClick()
        Assert.Equal(1, Rows("SELECT [Symbol] FROM [WatchList] WHERE [Symbol]='ACME' AND [Exchange]='NASDAQ'"))
        ' Both stay with the profile: opened again, the alert manager has them.
        Converted().mnuFileOpenProfileClick("Default")
        Assert.Contains("Made", CType(CObj(goAlertManager).Alerts.Values(), IEnumerable).Cast(Of Object)().Select(Function(a) CStr(a.Symbol)))
        Assert.Contains("ACME", CType(CObj(goAlertManager).WatchList.Values(), IEnumerable).Cast(Of Object)().Select(Function(w) CStr(w.SymbolInfo.sSymbol)))
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    ''' <summary>The input box the command asks with, answered with the text given once it shows.</summary>
    Private Shared Sub Answer(ByVal sText As String, ByVal oCommand As ToolStripItem)
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In OpenForms(Of Form)()
                                        If Not oForm.Visible OrElse Not oForm.Modal Then Continue For
                                        Dim aoControls As List(Of Control) = Descendants(oForm)
                                        Dim oBox As TextBox = aoControls.OfType(Of TextBox)().FirstOrDefault()
                                        If oBox Is Nothing Then Continue For
                                        oTimer.Stop()
                                        oBox.Text = sText
                                        aoControls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick()
                                        Exit Sub
                                    Next
                                End Sub
        oTimer.Start()
        oCommand.PerformClick()
        oTimer.Dispose()
    End Sub

    Private Shared Function Descendants(ByVal oParent As Control) As List(Of Control)
        Dim colControls As New List(Of Control)
        For Each oChild As Control In oParent.Controls
            colControls.Add(oChild)
            colControls.AddRange(Descendants(oChild))
        Next
        Return colControls
    End Function

    <Fact>
    Public Sub AddGroupMovesTheSymbolWithItsDataSource()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        SelectRow("ACME")
        Dim sErrors As String = LoggedErrors()

        Answer("Moved", Item("mnuPopupAddGroup"))
        Dim oRS As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset("SELECT [NVIndustry], [DataSource], [DataPath] FROM [FocusList] WHERE [Symbol]='ACME'")
        Dim asRow() As String = {CStr(oRS.Fields("NVIndustry").Value), CStr(oRS.Fields("DataSource").Value), CStr(oRS.Fields("DataPath").Value)}
        oRS.Close()
        Answer("Made", Item("mnuPopupRenameGroup"))
        Assert.Equal({"Moved", "CSV"}, asRow.Take(2))
        Assert.EndsWith("Data\ACME.csv", asRow(2))
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    <Fact>
    Public Sub DataSettingsOfferNoneAndTheOmniDataFeed()
        Program.Main()
        Dim asFeeds() As String = Nothing
        Dim oForm As Form = ChooseWithDialog(Of Form)(Item("mnuEditDataSettings"),
            Sub(f) asFeeds = CType(f.Controls.Find("cmbDataServices", True)(0), ComboBox).Items.Cast(Of Object)().Select(Function(o) CStr(o)).ToArray())
        Assert.Equal("CyraLia.frmDataSettings", oForm?.GetType().FullName)
        Assert.Equal({"None", "OmniData"}, asFeeds)
        ' The feed the OmniData service names is the real-time feed the data server creates.
        Assert.Equal("VTNaneXX50.RTNanexx", New CPlugins().ObjectRT("omniData"))
        Assert.DoesNotContain("Invalid datafeed", ErrorLog())
    End Sub

End Class
