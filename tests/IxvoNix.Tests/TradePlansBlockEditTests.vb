Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The example's strategy Plans (Strategies\Plans.ots: a Trade Plans block over the voting and
''' systems blocks) in the strategy editor from Edit > Strategies: its Trade Plans block edits its
''' template in the trade plan editor, the strategy saved keeps it, and opened again shows it.
''' </summary>
Public Class TradePlansBlockEditTests
    Implements IDisposable

    Private ReadOnly msPlans As String = Path.Combine(msDir, "Strategies", "Plans.ots")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(msPlans)
        StrategiesToDoListTests.BackToDefault()
    End Sub

    ''' <summary>Edit Strategy of Plans from the To Do list; the Trade Plans block double-clicked, then oEditor's own action.</summary>
    Private Shared Sub EditPlansBlock(ByVal oTemplate As Action(Of Form), ByVal sEditorButton As String)
        StrategiesToDoListTests.WithWindows(New Dictionary(Of String, Action(Of Form)) From {
            {"frmToDoList", Sub(oForm)
                                CType(Ctl(oForm, "lstStrategies"), ListBox).SelectedItem = "Plans"
                                CType(Ctl(oForm, "cmdEditStrategy"), Button).PerformClick()
                                oForm.Close()
                            End Sub},
            {"frmStrategyMain", Sub(oEditor)
                                    Dim oLabel As Control = oEditor.Controls.Find("Trade Plans", True)(0).Controls.Find("lblDescription", True)(0)
                                    GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oLabel, {EventArgs.Empty})
                                    CType(Ctl(oEditor, sEditorButton), Button).PerformClick()
                                End Sub},
            {"frmTradePlanEditor", oTemplate}},
            Sub() Item("mnuEditToDoList").PerformClick())
    End Sub

    <Fact>
    Public Sub TheTradePlansBlockEditsItsTemplateAndTheStrategyKeepsIt()
        StrategiesToDoListTests.OpenExample()
        File.Copy(Path.Combine(msDir, "ExamplePlans.ots"), msPlans, True)
        Converted().mnuFileOpenProfileClick(modUtilityMain.goProfile.Name)
        Dim sErrors As String = LoggedErrors()
        ' Longs only, and a second step (it sells at market); the editor's OK saves the strategy.
        EditPlansBlock(Sub(oForm)
                           CType(Ctl(oForm, "cboEntry"), ComboBox).SelectedIndex = 0
                           CType(Ctl(oForm, "cmdAddStep"), Button).PerformClick()
                           CType(Ctl(oForm, "cmdOK"), Button).PerformClick()
                       End Sub, "cmdOK")
        Dim asSteps() As String = Nothing, sEntry As String = Nothing
        EditPlansBlock(Sub(oForm)
                           asSteps = CType(Ctl(oForm, "lstSteps"), ListBox).Items.Cast(Of String).ToArray
                           sEntry = Ctl(oForm, "cboEntry").Text
                           CType(Ctl(oForm, "cmdCancel"), Button).PerformClick()
                       End Sub, "cmdCancel")
        Assert.Equal({"Step 1: Orders", "Step 2: Orders"}, asSteps)
        Assert.Equal("Longs", sEntry)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub
End Class
