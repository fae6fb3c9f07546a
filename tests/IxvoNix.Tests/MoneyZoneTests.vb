Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Tools > Money Zone on the focus list's selected symbol. The menu shows only under the Money
''' Zone licence, which is refused here: the command is chosen behind that check.
''' </summary>
Public Class MoneyZoneTests

    ''' <summary>The ranges (price levels) each of the window's three plots was given, by plot.</summary>
    Private Shared Function PlottedRanges(ByVal oForm As Form) As Single()()
        Dim oChart As Object = oForm.GetType().GetField("moMPDisplay", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(oForm)
        Dim colRange As Object = oChart.GetType().GetField("mcolRange", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(oChart)
        Return Enumerable.Range(0, 3).Select(Function(n) CType(CallByName(colRange, "Item", CallType.Get, n), Single())).ToArray()
    End Function

    ''' <summary>
    ''' A symbol of the focus list that no chart shows (BETA, a text file's bars) has its Money Zone
    ''' computed from its data source: each term's plot gets its price levels.
    ''' </summary>
    <Fact>
    Public Sub MoneyZoneOfASymbolWithoutAChartHasItsPriceLevels()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim sErrors As String = LoggedErrors()
        File.WriteAllLines(Path.Combine(msDir, "Data", "BETA.csv"), File.ReadAllLines(Path.Combine(msDir, "Data", "ACME.csv")))
        Dim bGroup, bExists As Boolean
        modUtilityMain.goWorld.AddSymbol("BETA", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Beta Made", "BETA", "Made", 0, "CSV", "Data\BETA.csv", bGroup, bExists, True)
        Converted().mnuFileOpenProfileClick("Default")
        Dim oList As DataGridView = CType(Ctl(oMain, "FocusList"), DataGridView)
        oList.CurrentCell = oList.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Symbol").Value) = "BETA").Cells("Symbol")
        Assert.DoesNotContain(OpenForms(Of IxvoNix.frmDirectX)(), Function(f) f.Text.StartsWith("BETA"))

        Item("mnuToolsMoneyZone").PerformClick()
        Dim oForm As Form = Nothing
        Assert.True(WaitFor(Function()
                                oForm = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "frmMoneyZone")
                                Return oForm IsNot Nothing
                            End Function), LoggedErrors())
        Try
            Assert.StartsWith("Money Zone: BETA", oForm.Text)
            Assert.All(PlottedRanges(oForm), Sub(afRange) Assert.True(afRange IsNot Nothing AndAlso afRange.Length > 1))
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            oForm.Close()
            modUtilityMain.goWorld.RemoveSymbol("BETA", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Made", True)
        End Try
    End Sub

End Class
