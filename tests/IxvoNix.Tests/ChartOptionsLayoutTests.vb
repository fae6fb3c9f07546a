Imports System.Windows.Forms

''' <summary>Edit > Chart Options lays its plot tabs out as the designer means: the grid, and its buttons beside it.</summary>
Public Class ChartOptionsLayoutTests

    <Fact>
    Public Sub TheIndicatorsTabsButtonsStandBesideTheGrid()
        Dim tGrid As Drawing.Rectangle, atButtons() As Drawing.Rectangle = Nothing, tPage As Drawing.Rectangle
        ChooseWithDialog(Of Form)(Item("mnuEditChartOptions"),
            Sub(oForm As Form)
                Dim oPage As Control = Ctl(oForm, "tabIndicators")
                CType(Ctl(oForm, "tabsMain"), TabControl).SelectedTab = CType(oPage, TabPage)
                Application.DoEvents()
                tPage = oPage.ClientRectangle
                tGrid = Ctl(oForm, "tdbIndicators").Bounds
                atButtons = {"cmdEditIndicator", "cmdDuplicateIndicator", "cmdAllIndicatorsOff"}.Select(Function(s) Ctl(oForm, s).Bounds).ToArray()
            End Sub)
        Assert.NotNull(atButtons)
        For Each tButton As Drawing.Rectangle In atButtons
            Assert.True(tPage.Contains(tButton), tButton.ToString() & " in " & tPage.ToString())
            Assert.False(tButton.IntersectsWith(tGrid), tButton.ToString() & " under " & tGrid.ToString())
        Next
    End Sub

End Class
