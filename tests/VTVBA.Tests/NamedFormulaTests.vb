Imports System.IO
Imports VTVBA110

''' <summary>
''' The criteria library's named formulas (CNamedFormulaMgr) and the Save As dialog that the scan
''' rule editor opens over their names. Run under Xvfb.
''' </summary>
<Collection(CProgramFolder.COLLECTION)>
Public Class NamedFormulaTests

    Private ReadOnly moFolder As CProgramFolder

    Public Sub New(ByVal oFolder As CProgramFolder)
        moFolder = oFolder
    End Sub

    <Fact>
    Public Sub CloneSkipsANameWhoseScriptFileWasNotLoaded()
        ' Spread2.txt has no Return line, so the library did not load it.
        Dim sFolder As String = Path.Combine(moFolder.Folder, "VBA", "NamedFormulas")
        Directory.CreateDirectory(sFolder)
        Dim sKept As String = Path.Combine(sFolder, "Spread2.txt")
        File.WriteAllText(sKept, "' kept")
        Try
            Dim oClone As CNamedFormula = CNamedFormulaMgr.GetInstance().CloneNamedFormula("Spread", "High - Low", "", "")
            Assert.Equal("Spread3", oClone.FormulaName)
            Assert.Equal("' kept", File.ReadAllText(sKept))
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SaveAsKeepsTheDefaultNameAndTellsAnOverwriteOfAnyUsedName()
        ' Opened as the scan rule editor opens it: no name length set, the used names as given.
        Using oForm As New frmSaveAs
            oForm.Initialize("NewCriteria", New ArrayList From {"Zeta", "Mid", "Alpha"})
            oForm.AddValidationSettings(CNamedFormulaMgr.GetInstance().ValidationPattern, "Invalid name")
            oForm.Show()
            Dim txtSaveAs As TextBox = CType(oForm.Controls.Find("txtSaveAs", True).Single(), TextBox)
            Assert.Equal("NewCriteria", txtSaveAs.Text)

            txtSaveAs.Text = "alpha"
            CType(oForm.Controls.Find("cmdSave", True).Single(), Button).PerformClick()
            Assert.Equal(DialogResult.OK, oForm.DialogResult)
            Assert.True(oForm.IsOverriding)
        End Using
    End Sub

End Class
