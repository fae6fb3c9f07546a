Imports System.Collections.Generic
Imports System.IO
Imports Xunit
Imports ZenveLor

''' <summary>
''' The Selretia CCI library, loaded from the program folder's Plugins\VTSelretiaCCI110.nsl.dll and
''' created the way the voting engine's loader does it, run on made series with the CCI of 090's
''' indicator library. A CCI of 2 bars on bars whose high, low and close are equal is 66.7 after a
''' rise, -66.7 after a fall and 0 when the close repeats.
''' </summary>
Public Class SelretiaCCITests

    Private Const FILE As String = "VTSelretiaCCI110.nsl.dll"
    Private Shared ReadOnly msDll As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(SelretiaCCITests).Assembly.Location), "..", "..", "..", "..", "out", "Plugins", FILE))

    ' As the loader finds plug-ins: public concrete classes with tBase in their base chain, by
    ' Namespace.Name.
    Private Shared Function ProgIDs(ByVal tBase As Type) As List(Of String)
        Dim asNames As New List(Of String)
        For Each ty As Type In Reflection.Assembly.LoadFrom(msDll).GetTypes()
            Dim bDerived As Boolean = False
            Dim tyBase As Type = ty.BaseType
            Do While tyBase IsNot Nothing
                bDerived = bDerived Or tyBase Is tBase
                tyBase = tyBase.BaseType
            Loop
            If bDerived AndAlso ty.IsPublic AndAlso Not ty.IsAbstract Then asNames.Add(ty.Namespace & "." & ty.Name)
        Next
        Return asNames
    End Function

    ' Each plug-in made from the file, after the error log and progress object are handed in as
    ' the program's launcher does.
    Private Shared Function Create(ByVal sProgID As String) As Object
        Static bStarted As Boolean
        If Not bStarted Then
            Dim oBusy As New VelnoMex.CBusy
            Call New CBaseLib().InitError(Path.GetTempPath(), "VTSelretiaCCI.Tests.log", oBusy, oBusy)
            bStarted = True
        End If
        Return Activator.CreateInstanceFrom(msDll, sProgID).Unwrap()
    End Function

    ' Bars whose open, high, low and close are all the given close.
    Private Shared Function Closes(ParamArray afClose() As Single) As CMadeDP
        Return New CMadeDP(afClose.Select(Function(f) New Single() {f, f, f, f}).ToArray())
    End Function

    <Fact>
    Public Sub TheLoaderRegistersTheLibraryItsSystemsAndItsStops()
        Dim asLibrary As List(Of String) = ProgIDs(GetType(CLibraryBase))
        Assert.Equal({"VTSelretiaCCI110.CSystemsLib"}, asLibrary.ToArray())
        Dim oLibrary As CLibraryBase = CType(Create(asLibrary(0)), CLibraryBase)
        Assert.Equal(212, oLibrary.LibraryID)

        ' Systems are listed by ShortName and stops by Name; none may repeat.
        Dim asSystems As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each sProgID As String In ProgIDs(GetType(CSystemBase))
            Dim oSystem As CSystemBase = CType(Create(sProgID), CSystemBase)
            oSystem.Library = oLibrary
            Assert.True(asSystems.Add(oSystem.ShortName))
        Next
        Assert.Equal("WCIGHOST WCIHFE WCIHTLB WCIZLC", String.Join(" ", asSystems))
        Dim asStops As New SortedSet(Of String)(StringComparer.Ordinal)
        For Each sProgID As String In ProgIDs(GetType(CStopBase))
            Assert.True(asStops.Add(CType(Create(sProgID), CStopBase).Name))
        Next
        Assert.Equal(6, asStops.Count)
    End Sub

    ''' <summary>
    ''' CCI of 2 bars from bar 4 (the first 2 x 2 bars are warm-up): bars 4 and 5 rise (+), 6 and
    ''' 7 fall (-), 8 rises, 9 repeats (0), 10 rises and 11 falls. Short where + turns -, at 6;
    ''' long where - turns +, at 8; the + at 10 comes from 0 and is no cross; short again at 11.
    ''' </summary>
    <Fact>
    Public Sub TheZeroLineSystemSignalsWhereTheCCICrossesZero()
        Dim oDP As CMadeDP = Closes(10, 11, 12, 13, 14, 15, 14, 13, 14, 14, 15, 14)
        Dim oSystem As CSystemBase = CType(Create("VTSelretiaCCI110.CSystemCCIZLC"), CSystemBase)
        oSystem.ParameterValue(0) = 2
        Dim oSignals As New VelnoMex.CSignals
        oSystem.CreateSignals(0, oDP.NumRec - 1, oDP, oSignals, New VTIndi110.CIndicatorLib)

        Assert.Equal({6, 8, 11}, oSignals.ArrRecordNumbers)
        Assert.Equal({enuSignals.enuSignalsShort, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort}, oSignals.ArrSignals)
    End Sub

    ''' <summary>
    ''' A long from bar 4 on the same closes, held to the last bar (11): the CCI is + at 5 and - at
    ''' 6, so the zero-line stop exits at 6.
    ''' </summary>
    <Fact>
    Public Sub TheZeroLineStopExitsALongWhereTheCCIFallsThroughZero()
        Dim oDP As CMadeDP = Closes(10, 11, 12, 13, 14, 15, 14, 13, 14, 14, 15, 14)
        Dim oStop As CStopBase = CType(Create("VTSelretiaCCI110.CStops_WCIZLCross"), CStopBase)
        oStop.ParameterValue(0) = 2
        Dim tExit As INSStops.TypeExitInfo
        tExit.nExitBar = 11
        oStop.CalculateExit(True, oDP, New VTIndi110.CIndicatorLib, 4, 14, False, Nothing, Nothing, tExit)

        Assert.True(tExit.bActive)
        Assert.Equal(6, tExit.nExitBar)
        Assert.Equal(enuStops.enuStopUserDefined, tExit.nSigExit)
    End Sub

End Class
