Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110

''' <summary>
''' View > PrivoTra: the method chosen on the PrivoTra toolbar opens its window. The loader lists a
''' PrivoTra method only where the licence allows it, which it never does here: the test begins
''' behind that check, listing the methods of Dlls\VTTradeThrottle110.dll as the loader lists a
''' licensed user's, and handing their names to the main window as the loader does.
''' </summary>
Public Class PrivoTraMethodsTests

    ''' <summary>The methods as the licensed loader lists them (name: class).</summary>
    Private Shared Function ListedBehindTheLicence() As String()
        Dim sPath As String = Path.Combine(msDir, "Dlls", "VTTradeThrottle110.dll")
        Dim asTypes() As String = Nothing, nCount As Short
        Assert.True(modTypeLibUtils.GetObjectsByBaseTypeNET(sPath, GetType(CPrivoTraMethodBase), asTypes, nCount))
        Dim colPaths As SortedList = CType(GetType(modSDK).GetField("gcolAllPrivoTraMethodsPath", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing), SortedList)
        For Each sType As String In asTypes.Take(nCount)
            Dim sName As String = CType(Activator.CreateInstanceFrom(sPath, sType).Unwrap(), CPrivoTraMethodBase).Name
            If Not modSDK.gcolAllPrivoTraMethods.Contains(sName) Then modSDK.gcolAllPrivoTraMethods.Add(sName, sType) : colPaths(sType) = sPath
        Next
        Dim asNames() As String = modSDK.gcolAllPrivoTraMethods.Keys.Cast(Of String)().ToArray()
        modUtilityMain.goOTProcessCallback.UpdatePrivoTraUI(asNames)
        Return asNames
    End Function

    ''' <summary>The method windows open (at most one: the throttle's place is shared).</summary>
    Private Shared Function MethodWindows() As String()
        Return OpenForms(Of frmThrottleBase)().Where(Function(f) f.Visible).Select(Function(f) f.GetType().Name).ToArray()
    End Function

    <Fact>
    Public Sub EachMethodChosenOnTheToolbarOpensItsWindow()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        ' Unlicensed, the loader lists the throttle alone, and the main window has it (no other method to choose).
        Dim oChoice As ToolStripDropDownItem = CType(Item("ToolStripDropDownSwitchPrivoTra"), ToolStripDropDownItem)
        Assert.Equal({"Throttle"}, modSDK.gcolAllPrivoTraMethods.Keys.Cast(Of String)().ToArray())
        Assert.Equal(0, oChoice.DropDownItems.Count)
        ' View > PrivoTra on a method the loader did not list shows nothing and leaves the throttle open.
        Converted().mnuViewTradeThrottleClick()
        modUtilityMain.goProfileIni.SaveData("PrivoTra", "CurrentMethod", "Sector")
        Item("mnuViewPrivoTra").PerformClick()
        Assert.Equal({"frmTradeThrottle"}, MethodWindows())

        Dim asNames() As String = ListedBehindTheLicence()
        Try
            Assert.Equal({"Multi Group Balancing", "Mean Strength", "Sector", "StrongETFs", "Timing and Safety", "Trade Equalizer"}.OrderBy(Function(s) s), oChoice.DropDownItems.Cast(Of ToolStripItem)().Select(Function(i) i.Text).OrderBy(Function(s) s))
            Dim colShown As New List(Of String)
            For Each oMethod As ToolStripItem In oChoice.DropDownItems.Cast(Of ToolStripItem)().ToList()
                oMethod.PerformClick()
                WaitFor(Function() MethodWindows().Length > 0 AndAlso Not colShown.Contains(MethodWindows()(0)))
                Assert.Equal(oMethod.Text, modUtilityMain.goProfileIni.LoadData("PrivoTra", "CurrentMethod", ""))
                colShown.Add(String.Join(",", MethodWindows()))
            Next
            Assert.Equal({"frmMultiGroupBalancing", "frmMeanStrength", "frmSectorSelector", "frmStrongETFs", "frmTimingAndSafety", "frmTradeThrottle"}.OrderBy(Function(s) s), colShown.OrderBy(Function(s) s))

            ' The Sector Selector's sectors pick groups or, with the Symbol method, symbols.
            oChoice.DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Sector").PerformClick()
            Dim oSectors As Form = OpenForms(Of frmThrottleBase)().Single(Function(f) f.Visible AndAlso f.GetType().Name = "frmSectorSelector")
            For Each nGroup As Integer In {1, 5, 10}
                Dim oMethodBox As ComboBox = CType(Ctl(oSectors, "cmdGroup" & nGroup & "_Method"), ComboBox)
                oMethodBox.SelectedIndex = 2
                Assert.Equal("All Symbols:", Ctl(oSectors, "optGroup" & nGroup & "_MS_Simple").Text)
                Assert.Equal("Max Symbols Selected:", Ctl(oSectors, "lblGroup" & nGroup & "_MS_MaxETFs").Text)
                oMethodBox.SelectedIndex = 0
                Assert.Equal("Multiple Groups:", Ctl(oSectors, "optGroup" & nGroup & "_MS_MultiETFs").Text)
            Next
            ' View > Trade Throttle puts the base throttle back in the method's place.
            Converted().mnuViewTradeThrottleClick()
            Assert.Equal({"frmTradeThrottle"}, MethodWindows())
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            goBrokerManager.GlobalTradePlanManager.CloseTradeThrottle(False)
            For Each sName As String In asNames.Where(Function(s) s <> "Throttle")
                modSDK.gcolAllPrivoTraMethods.Remove(sName)
            Next
            modUtilityMain.goOTProcessCallback.UpdatePrivoTraUI({"Throttle"})
        End Try
    End Sub

End Class
