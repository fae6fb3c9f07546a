' Opens the scan windows on a real WinForms message loop and reads them back through their control
' trees. Two recursive walks flatten a form's controls and a tree's nodes, so a test can find a
' control by type or name without knowing how deeply it is nested. Each test first calls
' InitializeOmniScans on the shared folder fixture. It writes its symbols into the symbols
' database before the lookup is initialized, and reads the window either in the Shown handler or
' after Application.DoEvents.
Imports System.Windows.Forms
Imports QuariVex
Imports ZenveLor

''' <summary>
''' The scans' windows as the user opens them (run under Xvfb): the OmniScan editor with its tree
''' of scan lists, and the symbol lookup over the symbols database.
''' </summary>
<Collection(COmniDataFolder.COLLECTION)>
Public Class WindowTests

    Private ReadOnly moFolder As COmniDataFolder

    Public Sub New(ByVal oFolder As COmniDataFolder)
        moFolder = oFolder
    End Sub

    ''' <summary>
    ''' Pre-order and depth first: each child comes before its own descendants, and oParent itself
    ''' is never yielded. For a form holding a panel that holds a tree, the order is panel, then
    ''' tree.
    ''' </summary>
    Private Shared Iterator Function AllControls(ByVal oParent As Control) As IEnumerable(Of Control)
        For Each oChild As Control In oParent.Controls
            Yield oChild
            For Each oGrandChild As Control In AllControls(oChild)
                Yield oGrandChild
            Next
        Next
    End Function

    ''' <summary>
    ''' The same pre-order walk over nodes. Children are yielded whether or not their parent is
    ''' expanded, so texts under collapsed folders are still found.
    ''' </summary>
    Private Shared Iterator Function AllNodes(ByVal colNodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each oNode As TreeNode In colNodes
            Yield oNode
            For Each oChild As TreeNode In AllNodes(oNode.Nodes)
                Yield oChild
            Next
        Next
    End Function

    <Fact>
    Public Sub ScanEditorOpensWithTheScanLists()
        moFolder.InitializeOmniScans()
        Dim oForm As New frmOmniScan
        Dim asNodes() As String = Nothing
        Dim bVisible As Boolean
        ' The editor is a dialog: it is read once shown, then closed (Cancel).
        AddHandler oForm.Shown, Sub()
                                    ' ShowForm does not return until the form closes, so
                                    ' everything is read inside this handler. Closing the form
                                    ' here is what ends ShowForm, which then returns False.
                                    bVisible = oForm.Visible
                                    ' Single throws unless exactly one ctlNSTreeview sits anywhere
                                    ' in the form, so a second tree in the editor would fail the
                                    ' test here.
                                    Dim oTree As ctlNSTreeview = AllControls(oForm).OfType(Of ctlNSTreeview)().Single()
                                    asNodes = AllNodes(oTree.Nodes).Select(Function(n) n.Text).ToArray()
                                    oForm.Close()
                                End Sub
        Assert.False(oForm.ShowForm(New String() {}, ""))
        Assert.True(bVisible)
        ' The user's folders: the scans, and the symbols of every profile with its "My Symbols" list.
        Assert.Contains("My Scans", asNodes)
        Assert.Contains(CSymbolListManager.MYSYMBOLS_FOLDER_NAME, asNodes)
        Assert.Contains(CSymbolListManager.MYSYMBOLS_LIST_NAME, asNodes)
        oForm.Dispose()
    End Sub

    <Fact>
    Public Sub SymbolLookupFindsTheTypedSymbol()
        moFolder.InitializeOmniScans()
        Dim oSymbols As CClientDatabase = modDataGlobal.goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeStock)
        ' The symbols are added before the lookup is initialized, so they exist when it reads the
        ' database.
        For Each sSymbol As String In {"ACME", "BOLT", "CRUX"}
            oSymbols.CheckAddSymbol(New TypeSymbol(sSymbol, "US", "NYSE", enuSymbolType.enuSymbolTypeStock), True, sSymbol & " Corp")
        Next

        Using oForm As New Form
            Dim oLookup As New ctlNSSymbolLookup With {.Dock = DockStyle.Fill}
            oForm.Controls.Add(oLookup)
            oLookup.Initialize()
            oForm.Show()
            Application.DoEvents()

            ' Find with True also searches nested containers, and Single requires exactly one
            ' control of that name.
            Dim lvSymbols As ListView = CType(oLookup.Controls.Find("lvSymbols", True).Single(), ListView)
            ' The list holds ACME, BOLT, CRUX in that order, so item 1 is BOLT. Its second column
            ' holds the name given to CheckAddSymbol.
            Assert.Equal({"ACME", "BOLT", "CRUX"}, lvSymbols.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
            Assert.Equal("BOLT Corp", lvSymbols.Items(1).SubItems(1).Text)

            ' Typing selects the first symbol the text begins.
            oLookup.Controls.Find("txtSearchText", True).Single().Text = "BO"
            ' Pumps the text change through before the selection is read. "BO" begins only BOLT
            ' among the three symbols.
            Application.DoEvents()
            Assert.Equal({"BOLT"}, oLookup.SelectedItems.Select(Function(i) i.Text))
        End Using
    End Sub

    ''' <summary>"All Symbols" holds the indexes and the stocks in one order, so a stock is found after an index.</summary>
    <Fact>
    Public Sub SymbolLookupFindsAStockBesideAnIndex()
        moFolder.InitializeOmniScans()
        modDataGlobal.goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeStock).CheckAddSymbol(New TypeSymbol("ACME", "US", "NYSE", enuSymbolType.enuSymbolTypeStock), True, "ACME Corp")
        Dim tIndex As New TypeSymbol("SPX", "US", "INDEX", enuSymbolType.enuSymbolTypeIndex)
        ' The index goes into its own symbols database, keyed by the index type. It is deleted in
        ' Finally so that later tests in the collection do not list it.
        Dim oIndexes As CClientDatabase = modDataGlobal.goDBCD.GetSymbolsDatabase("US", enuSymbolType.enuSymbolTypeIndex)
        oIndexes.CheckAddSymbol(tIndex, True, "S&P 500")
        Try
            Using oForm As New Form
                Dim oLookup As New ctlNSSymbolLookup With {.Dock = DockStyle.Fill}
                oForm.Controls.Add(oLookup)
                oLookup.Initialize()
                oForm.Show()
                oLookup.Controls.Find("txtSearchText", True).Single().Text = "AC"
                Application.DoEvents()
                Assert.Equal({"ACME"}, oLookup.SelectedItems.Select(Function(i) i.Text))
            End Using
        Finally
            oIndexes.DeleteSymbol(tIndex)
        End Try
    End Sub

End Class
