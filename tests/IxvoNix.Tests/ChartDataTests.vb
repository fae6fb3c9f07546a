Imports System.Reflection
Imports ZenveLor

''' <summary>A chart window opened for the example profile's made symbol shows its bars.</summary>
Public Class ChartDataTests

    ''' <summary>
    ''' The chart's data object holds the 260 daily bars of Data\ACME.csv (2023), each at its
    ''' session's open in UTC (14:30 in winter, 13:30 in summer), first and last as the file has them.
    ''' </summary>
    <Fact>
    Public Sub TheChartsDataObjectHoldsTheBarsOfTheMadeSymbol()
        Program.Main()
        ' A chart window for the profile's symbol, opened as the start opens it (CVTMain.OpenChart).
        Dim atSymbols() As tSymbol = Nothing
        VelnoMex.modUtilityMain.goWorld.GetAllSymbols(atSymbols)
        Dim tAcme As tSymbol = atSymbols.First(Function(t) t.sSymbol = "ACME")
        Dim oOpenChart As MethodInfo = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim oWindow As Object = oOpenChart.Invoke(Converted(), New Object() {tAcme, enuPeriodicity.enuPeriodDaily, 1S})
        Dim oChart As IGalmeLia = CType(oWindow.GetType().GetProperty("Chart", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oWindow), IGalmeLia)
        WaitFor(Function() oChart.DP IsNot Nothing AndAlso oChart.DP.NumRec > 0)

        Dim oDP As IOTDP = oChart.DP
        Assert.True(oDP IsNot Nothing, LoggedErrors())
        Assert.Equal(enuPeriodicity.enuPeriodDaily, oDP.Periodicity)
        Assert.Equal(260, oDP.NumRec)
        Assert.Equal(#1/2/2023 14:30#, oDP.Date(0))
        Assert.Equal(20.0F, oDP.Open(0))
        Assert.Equal(#6/15/2023 13:30#, oDP.Date(oDP.FindRecordByDate(#6/15/2023 13:30#)))
        Assert.Equal(#12/29/2023 14:30#, oDP.Date(259))
        Assert.Equal(29.75F, oDP.Close(259))
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
    End Sub

End Class
