Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' Systems that compute through the indicator library, 090's CIndicatorLib, which the program
''' creates and hands to every system. Built only with WithIndicators (see the project file).
''' </summary>
Public Class IndicatorSystemsTests

    Private Shared Function CreateIndicators() As CIndicatorLibBase
        Dim sDll As String = Path.Combine(Path.GetDirectoryName(SystemsTests.msDll), "VTIndicators110.dll")
        Return CType(Activator.CreateInstanceFrom(sDll, "VTIndi110.CIndicatorLib").Unwrap(), CIndicatorLibBase)
    End Function

    ''' <summary>
    ''' Closes fall by 1 from 20 over bars 0-9, so the 2-bar exponential average stays below the
    ''' 4-bar one, then jump to 30 on bars 10 and 11. The fast average (about 23.8 on bar 10)
    ''' passes the slow one (about 19.5) on bar 10 only.
    ''' </summary>
    <Fact>
    Public Sub TheFastAverageCrossingAboveTheSlowOneIsLong()
        Dim oSystem As CSystemBase = SystemsTests.CreateSystem("MV2C")
        oSystem.ParameterValue(0) = 2
        oSystem.ParameterValue(1) = 4
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(20, 19, 18, 17, 16, 15, 14, 13, 12, 11, 30, 30)

        Assert.Equal(New String() {"Long 10"}, SystemsTests.RunSystem(oSystem, oDP, CreateIndicators()))
    End Sub

    ''' <summary>
    ''' The 1-bar rate of change of closes 100, 100, 100, 120, 120, 120, 132, 132 is 0, 0, 20, 0,
    ''' 0, 10, 0 from bar 1: peaks of 20 on bar 3 and 10 on bar 6, each known from the next bar,
    ''' where it has fallen back by more than 25 percent. On bar 7 the price at the newer peak (132)
    ''' is above that at the older (120) while the rate of change is below: a short divergence.
    ''' The valleys (prices 100, then 120) do not diverge.
    ''' </summary>
    <Fact>
    Public Sub AHigherPriceAtALowerRateOfChangePeakIsAShortDivergence()
        Dim oSystem As CSystemBase = SystemsTests.CreateSystem("ROCD")
        oSystem.ParameterValue(0) = 1
        Dim oDP As CMadeSeries = CMadeSeries.FromCloses(100, 100, 100, 120, 120, 120, 132, 132)

        Assert.Equal(New String() {"Short 7"}, SystemsTests.RunSystem(oSystem, oDP, CreateIndicators()))
    End Sub

End Class
