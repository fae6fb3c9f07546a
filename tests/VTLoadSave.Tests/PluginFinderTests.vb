Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' The plug-in loader's search of a library (VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET):
''' the concrete public classes that derive from a base class of the program.
''' </summary>
Public Class PluginFinderTests

    <Fact>
    Public Sub TheIndicatorsOfAPlugInAreFound()
        Dim sPlugIn As String = ProgramFolder.Shipped(Path.Combine("Plugins", "VTGMMA110.nsl.dll"))
        Dim asNames() As String = Nothing
        Dim nCount As Short

        Assert.True(VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPlugIn, GetType(CIndicatorBase), asNames, nCount))
        Assert.Equal(5S, nCount)
        Assert.Equal({"VTGMMA110.CGAMSOInd", "VTGMMA110.CGASepInd", "VTGMMA110.CGMMADInd", "VTGMMA110.CGMMAInd", "VTGMMA110.CGMMAOscilattor"}, asNames.OrderBy(Function(s) s, StringComparer.Ordinal))

        Assert.True(VelnoMex.modTypeLibUtils.GetObjectsByBaseTypeNET(sPlugIn, GetType(CLibraryBase), asNames, nCount))
        Assert.Equal(1S, nCount)
        Assert.Equal("VTGMMA110.CSystemsLib", asNames(0))
    End Sub

End Class
