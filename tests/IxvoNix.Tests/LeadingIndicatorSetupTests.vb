Imports System.Reflection
Imports System.Windows.Forms
Imports VelnoMex

''' <summary>Edit > Add Leading Indicator: the shipped setup is chosen as the leading indicator's setup.</summary>
Public Class LeadingIndicatorSetupTests

    ''' <summary>The editor's control of that field (its controls carry no names).</summary>
    Private Shared Function Field(Of T)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.GetType().GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oForm), T)
    End Function

    <Fact>
    Public Sub TheShippedSetupIsChosenAsTheLeadingIndicator()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim asSetups() As String = Nothing
        ChooseWithDialog(Of Form)(Item("mnuEditNewLeadingIndicator"),
            Sub(oEditor)
                asSetups = Field(Of ListBox)(oEditor, "lstSetups").Items.Cast(Of String)().ToArray()
                Dim oDefault As ComboBox = Field(Of ComboBox)(oEditor, "cmbDefault")
                oDefault.SelectedIndex = oDefault.FindStringExact("EZ")
                Field(Of Button)(oEditor, "cmdOK").PerformClick()
            End Sub)

        Assert.Equal({"EZ"}, asSetups)
        ' The program's setup manager, reloaded from the folder and the profile, has it.
        Assert.Equal("EZ", modUtilityMain.goEasySetupManager.DefaultSetup)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
