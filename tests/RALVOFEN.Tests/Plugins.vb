Imports System.Collections.Generic
Imports System.IO
Imports ZenveLor

''' <summary>
''' The plug-ins as the voting engine's loader reaches them: the program folder's Plugins\*.nsl.dll,
''' their public concrete classes of a base type by Namespace.Name, each created from the file; the
''' error log and the progress object handed in as the program's launcher does.
''' </summary>
Friend Module Plugins

    Friend Function PluginPath(ByVal sFile As String) As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Plugins).Assembly.Location), "..", "..", "..", "..", "out", "Plugins", sFile))
    End Function

    Friend Function ProgIDs(ByVal sFile As String, ByVal tBase As Type) As List(Of String)
        Dim asNames As New List(Of String)
        For Each ty As Type In Reflection.Assembly.LoadFrom(PluginPath(sFile)).GetTypes()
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

    Friend Function Create(ByVal sFile As String, ByVal sProgID As String) As Object
        Static bStarted As Boolean
        If Not bStarted Then
            Dim oBusy As New VelnoMex.CBusy
            Call New CBaseLib().InitError(Path.GetTempPath(), "RALVOFEN.Tests.log", oBusy, oBusy)
            bStarted = True
        End If
        Return Activator.CreateInstanceFrom(PluginPath(sFile), sProgID).Unwrap()
    End Function

    ''' <summary>
    ''' An indicator line that rises to a high at bar 7, then swings: lows at bars 10, 16 and 22 on
    ''' the rising line -9.5 + 0.5x (-4.5, -1.5, 1.5), highs 6 above it at 7, 13 and 19; bars 23 and
    ''' 24 stay above the line and bar 25 plunges to -9, 12 under it (3). On center 0.
    ''' </summary>
    Friend ReadOnly TrendLine() As Single = {-7, -6, -5, -4, -3, -2, -1, 0, -1.5, -3, -4.5, -2, 0.5, 3, 1.5, 0, -1.5, 1, 3.5, 6, 4.5, 3, 1.5, 2.5, 3.5, -9}

    ''' <summary>Bars whose close is 100 plus the given values.</summary>
    Friend Function Closes(ByVal afValue() As Single) As CMadeDP
        Return New CMadeDP(afValue.Select(Function(f) New Single() {100 + f, 100 + f, 100 + f, 100 + f}).ToArray())
    End Function

    ''' <summary>Runs a system over all bars and returns its signals as (signal, bar) pairs.</summary>
    Friend Function Signals(ByVal oSystem As CSystemBase, ByVal oDP As CNSDPBase) As List(Of Tuple(Of enuSignals, Integer))
        Dim oSignals As New VelnoMex.CSignals
        oSystem.CreateSignals(0, oDP.NumRec - 1, oDP, oSignals, New VTIndi110.CIndicatorLib)
        Dim aList As New List(Of Tuple(Of enuSignals, Integer))
        For i As Integer = 0 To oSignals.NumberOfSignals - 1
            aList.Add(Tuple.Create(oSignals.ArrSignals(i), oSignals.ArrRecordNumbers(i)))
        Next
        Return aList
    End Function

End Module
