Imports System.IO
Imports VTVBA110

''' <summary>
''' The IDE window (Edit > OmniLanguage) as a user without the Pro licence gets it: only the
''' measurement scripts are offered. Run under Xvfb.
''' </summary>
<Collection(CProgramFolder.COLLECTION)>
Public Class IDETests

    Private ReadOnly moFolder As CProgramFolder

    Public Sub New(ByVal oFolder As CProgramFolder)
        moFolder = oFolder
    End Sub

    Private Shared Function Find(Of T As Control)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.Controls.Find(sName, True).Single(), T)
    End Function

    <Fact>
    Public Sub IDEOpensBehindTheLicenceGateAndCompilesTheEditedScript()
        Dim sPath As String = moFolder.WriteScript("Measurements", "Range", "Return High - Low")
        goIDE.ShowIDE(False)
        Try
            Dim oForm As Form = Application.OpenForms.OfType(Of frmIDE).Single()
            Dim tvwFiles As TreeView = Find(Of TreeView)(oForm, "TreeView1")
            ' Measurements and the user's own project; no indicator, system or stop folder.
            Assert.Equal({"Measurements", "Errors"}, tvwFiles.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))

            ' Selecting the script opens it in the editor; the edit is saved and compiled.
            Dim oEditor As Editor.TextEditorControl = Find(Of Editor.TextEditorControl)(oForm, "TextEditorControl")
            tvwFiles.SelectedNode = tvwFiles.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(n) n.Text = "Range.txt")
            Assert.Equal("Return High - Low" & vbCrLf, oEditor.Text)
            oEditor.Text = "Return (High - Low) / 2"
            Find(Of Button)(oForm, "cmdCompile").PerformClick()

            Assert.Contains("Build (Global): succeeded.", Find(Of TextBox)(oForm, "txtBuild").Text)
            Assert.Equal("Return (High - Low) / 2", File.ReadAllText(sPath))
            Assert.True(New CVBAMeasurement(sPath).Compiled)
        Finally
            goIDE.HideIDE()
        End Try
    End Sub

    <Fact>
    Public Sub RuntimeErrorIsShownWithItsScriptLine()
        Dim sPath As String = moFolder.WriteScript("Indicators", "Fails", "#Indicator", "Dim x As Single", "Dim y As Single", "y = 0", "x = Close \ y", "", "", "x = x + Close", "Return x")
        Try
            Dim sErrors As String = Nothing
            Assert.True(goIDE.Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Date.MinValue, sErrors), sErrors)
            goIDE.ShowIDE(False)
            Dim oForm As Form = Application.OpenForms.OfType(Of frmIDE).Single()

            ' The whole division throws in the script's line 5 (the next lines of the compiled code
            ' stand for line 8); the run gives no values.
            Dim afLong() As Single = Nothing, afShort() As Single = Nothing
            Assert.False(New CVBAIndicator(sPath, False).GetEntryFilterData(CMadeSeries.FromCloses(1, 2, 3), Nothing, afLong, afShort, False))
            Assert.Equal(vbCrLf & "FileName: Fails.txt; Line: 5;  Symbol :MADE;  Attempted to divide by zero." & vbCrLf, Find(Of TextBox)(oForm, "txtRuntimeErrors").Text)
        Finally
            goIDE.HideIDE()
            File.Delete(sPath)
        End Try
    End Sub

End Class
