Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>The mouse on a chart window, as the window's events hand it to the launcher.</summary>
Public Class ChartMouseTests

    ''' <summary>A chart window of the example profile's symbol, opened as the start opens one.</summary>
    Friend Shared Function OpenChart(ByVal sSymbol As String) As Object
        Program.Main()
        Dim atSymbols() As tSymbol = Nothing
        VelnoMex.modUtilityMain.goWorld.GetAllSymbols(atSymbols)
        Dim tSymbol As tSymbol = atSymbols.First(Function(t) t.sSymbol = sSymbol)
        Dim oWindow As Object = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {tSymbol, enuPeriodicity.enuPeriodDaily, 1S})
        WaitFor(Function() Chart(oWindow).NumRec > 0)
        Return oWindow
    End Function

    Friend Shared Sub CloseChart(ByVal oWindow As Object)
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
    End Sub

    Friend Shared Function Member(ByVal oObject As Object, ByVal sName As String) As Object
        Dim oType As Type = oObject.GetType()
        Dim oField As FieldInfo = oType.GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If Not oField Is Nothing Then Return oField.GetValue(oObject)
        Return oType.GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(oObject)
    End Function

    Friend Shared Function Chart(ByVal oWindow As Object) As CyraLia.CChart
        Return CType(Member(oWindow, "Chart"), CyraLia.CChart)
    End Function

    Friend Shared Function Form(ByVal oWindow As Object) As Form
        Return CType(Member(oWindow, "Window"), Form)
    End Function

    ''' <summary>A click on a chart gives its window the focus, so the wheel and the keys go to that chart.</summary>
    <Fact>
    Public Sub AClickOnAChartGivesItsWindowTheFocus()
        Dim oWindow As Object = OpenChart("ACME")
        Program.Main().Focus()
        WaitFor(Function() Not Form(oWindow).ContainsFocus, 2)
        Dim nID As Short = CShort(Member(oWindow, "WindowID"))
        Converted().FormMouseDown(nID, 1S, 0S, 300.0F, 150.0F)
        Converted().FormMouseUp(nID, 1S, 0S, 300.0F, 150.0F)
        Assert.True(WaitFor(Function() Form(oWindow).ContainsFocus, 3))
        CloseChart(oWindow)
    End Sub

End Class
