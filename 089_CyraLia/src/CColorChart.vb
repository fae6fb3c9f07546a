' Keeps a template's colour rules as a tree of panes, areas and rules, and turns them into one
' colour per bar. Panes are unique per chart zone and areas per case-insensitive name, while rules
' form an ordered list where list position decides priority. Callers name a rule by zone, area and
' a 1-based priority, which FindRule maps to list indexes. Each edit raises an event with 0-based
' indexes and the replaced values. GetColorArray builds each rule's script on first use and caches
' it on the rule, and Load reads back the INI key layout that Save writes.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110

''' <summary>
''' The colour chart of a template: per pane (a chart zone) its areas ("Bar", "Bar Edge",
''' "Volume", "Background"), and per area the rules in priority order. A rule is a true/false
''' formula (a colour chart script of the template) with a colour and the symbol it reads; the
''' first rule that holds at a bar gives the bar its colour.
''' </summary>
Public Class CColorChart

    ''' <summary>
    ''' Pane, area and rule indexes in these events are 0-based list positions, unlike the 1-based
    ''' priorities callers pass in. For deletions the item is already gone from its list when the
    ''' event fires.
    ''' </summary>
    Public Event PaneAdded(ByVal oColorChart As CColorChart, ByVal nIndex As Integer)
    Public Event PaneDeleted(ByVal oColorChart As CColorChart, ByVal nIndex As Integer, ByVal sPane As String, ByVal nChartZone As enuPCDChartZone)
    Public Event AreaDeleted(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal sArea As String)
    Public Event ChartZoneChanged(ByVal nPaneIndex As Integer, ByVal nOldChartZone As enuPCDChartZone)
    Public Event RuleAdded(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer)
    Public Event RuleChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String)
    Public Event RuleDeleted(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal tOldColor As Color, ByVal sOldSymbol As String)
    Public Event ColorChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal tOldColor As Color)
    Public Event PriorityChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nNewRuleIndex As Integer)
    Public Event SymbolChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String)

    ''' <summary>
    ''' The whole chart lives in this one INI section, and Save deletes and rewrites it, so other
    ''' keys placed in it do not survive a save.
    ''' </summary>
    Private Const SECTION As String = "ColorChart"
    ''' <summary>
    ''' AddPane keeps chart zones unique here, while Load adds each stored pane as it is read.
    ''' </summary>
    Private ReadOnly mcolPanes As New List(Of CColorPane)

    Default Public ReadOnly Property Pane(ByVal nIndex As Integer) As CColorPane
        Get
            Return mcolPanes(nIndex)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolPanes.Count
        End Get
    End Property

    ''' <summary>
    ''' Linear scan returning the first pane with the zone. AddPane, RemovePane, FindRule and
    ''' GetColorArray all read -1 as "no pane".
    ''' </summary>
    Public Function IndexOf(ByVal nChartZone As enuPCDChartZone) As Integer
        For nIndex As Integer = 0 To mcolPanes.Count - 1
            If mcolPanes(nIndex).ChartZone = nChartZone Then Return nIndex
        Next
        Return -1
    End Function

    ''' <summary>
    ''' An existing pane is returned unchanged with no PaneAdded event. Only a newly made pane
    ''' raises it, at index Count - 1.
    ''' </summary>
    Public Function AddPane(ByVal nChartZone As enuPCDChartZone) As CColorPane
        Dim nIndex As Integer = IndexOf(nChartZone)
        If nIndex >= 0 Then Return mcolPanes(nIndex)
        mcolPanes.Add(New CColorPane(nChartZone))
        RaiseEvent PaneAdded(Me, mcolPanes.Count - 1)
        Return mcolPanes(mcolPanes.Count - 1)
    End Function

    Public Sub RemovePane(ByVal nChartZone As enuPCDChartZone)
        Dim nIndex As Integer = IndexOf(nChartZone)
        If nIndex < 0 Then Exit Sub
        ' Keep the pane so its Name can still be reported after RemoveAt shifts the later panes
        ' down by one.
        Dim oPane As CColorPane = mcolPanes(nIndex)
        mcolPanes.RemoveAt(nIndex)
        RaiseEvent PaneDeleted(Me, nIndex, oPane.Name, nChartZone)
    End Sub

    ''' <summary>Adds a rule at the lowest priority of an area of a pane (both made when missing).</summary>
    Public Function AddColorChartRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal sRule As String, ByVal nColor As Integer, ByVal sSymbol As String) As Integer
        Dim oPane As CColorPane = AddPane(nChartZone)
        Dim oArea As CColorPaneArea = oPane.AddArea(sArea)
        oArea.Rules.Add(New CColorRule(sRule, nColor, sSymbol))
        ' List.IndexOf finds the pane by reference here, and the new rule's index is Count - 1.
        ' For example, a third rule gives index 2 in the event and a return value of 3.
        RaiseEvent RuleAdded(mcolPanes.IndexOf(oPane), oPane.IndexOf(sArea), oArea.Rules.Count - 1)
        Return oArea.Rules.Count
    End Function

    ''' <summary>Changes the formula, colour and symbol of the rule of a priority (1 is the first).</summary>
    Public Sub ChangeColorChartRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nPriority As Integer, ByVal sRule As String, ByVal nColor As Integer, ByVal sSymbol As String)
        Dim nPane, nArea As Integer
        Dim oRule As CColorRule = FindRule(nChartZone, sArea, nPriority, nPane, nArea)
        If oRule Is Nothing Then Exit Sub
        ' Capture the old values before overwriting. The stored colour is an OLE integer,
        ' converted with FromOle for the comparison and the events.
        Dim sOldRule As String = oRule.Rule, tOldColor As Color = ColorTranslator.FromOle(oRule.Color), sOldSymbol As String = oRule.Symbol
        oRule.Rule = sRule
        oRule.Color = nColor
        oRule.Symbol = sSymbol
        ' Both statements after Then belong to the single-line If. Only a formula change drops the
        ' cached script, so GetColorArray builds one from the new script file. Colour or symbol
        ' changes keep the cached script.
        If sOldRule <> sRule Then oRule.FunctionInstance = Nothing : RaiseEvent RuleChanged(nPane, nArea, nPriority - 1, sOldRule)
        ' Compared through FromOle and ToArgb, so two OLE values that convert to the same colour
        ' raise no ColorChanged.
        If tOldColor.ToArgb <> ColorTranslator.FromOle(nColor).ToArgb Then RaiseEvent ColorChanged(nPane, nArea, nPriority - 1, tOldColor)
        If sOldSymbol <> sSymbol Then RaiseEvent SymbolChanged(nPane, nArea, nPriority - 1, sOldSymbol)
    End Sub

    Public Sub DeleteColorChartRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nPriority As Integer)
        Dim nPane, nArea As Integer
        Dim oRule As CColorRule = FindRule(nChartZone, sArea, nPriority, nPane, nArea)
        If oRule Is Nothing Then Exit Sub
        ' Priority p sits at index p - 1. Deleting priority 2 of 3 moves the former priority 3 to
        ' index 1, and the event reports both index 1 and old priority 2.
        mcolPanes(nPane)(nArea).Rules.RemoveAt(nPriority - 1)
        ' oRule is no longer in the list but still holds the deleted rule's formula, colour and
        ' symbol for the event.
        RaiseEvent RuleDeleted(nPane, nArea, nPriority - 1, nPriority, oRule.Rule, ColorTranslator.FromOle(oRule.Color), oRule.Symbol)
    End Sub

    ''' <summary>Swaps the rule of a priority with the one above (-1) or below (+1) it.</summary>
    Public Sub MoveColorChartRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nPriority As Integer, ByVal nDirection As Integer)
        Dim nPane, nArea As Integer
        Dim oRule As CColorRule = FindRule(nChartZone, sArea, nPriority, nPane, nArea)
        If oRule Is Nothing Then Exit Sub
        Dim colRules As List(Of CColorRule) = mcolPanes(nPane)(nArea).Rules
        ' With priority 3 and direction -1, nNew is 1, so indexes 2 and 1 are swapped. Priority 1
        ' with -1 gives -1, which is ignored with no event. Any in-range offset swaps just those
        ' two rules.
        Dim nNew As Integer = nPriority - 1 + nDirection
        If nNew < 0 OrElse nNew >= colRules.Count Then Exit Sub
        colRules(nPriority - 1) = colRules(nNew)
        colRules(nNew) = oRule
        RaiseEvent PriorityChanged(nPane, nArea, nPriority - 1, nNew)
    End Sub

    ''' <summary>
    ''' nPane and nArea are set as far as the search got, so they may hold -1 or a valid index when
    ''' Nothing is returned. Callers exit on Nothing.
    ''' </summary>
    Private Function FindRule(ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nPriority As Integer, ByRef nPane As Integer, ByRef nArea As Integer) As CColorRule
        nPane = IndexOf(nChartZone)
        If nPane < 0 Then Return Nothing
        nArea = mcolPanes(nPane).IndexOf(sArea)
        If nArea < 0 Then Return Nothing
        Dim colRules As List(Of CColorRule) = mcolPanes(nPane)(nArea).Rules
        ' Priorities are 1-based. Zero, negative or past-the-end values return Nothing, and the
        ' edit methods then do nothing.
        If nPriority < 1 OrElse nPriority > colRules.Count Then Return Nothing
        Return colRules(nPriority - 1)
    End Function

    ''' <summary>
    ''' The colour of each bar of an area: the colour of the first rule whose formula holds at the
    ''' bar, 0 where none does. False when the area has no rule or no rule could be evaluated.
    ''' </summary>
    Public Function GetColorArray(ByVal sTemplate As String, ByVal oDP As COTDPBase, ByVal nChartZone As enuPCDChartZone, ByVal sArea As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anColor() As Integer) As Boolean
        Dim nPane As Integer = IndexOf(nChartZone)
        Dim bFound As Boolean
        ' A missing pane, no data object or an empty range returns False before anColor is
        ' touched.
        If nPane < 0 OrElse oDP Is Nothing OrElse nEndRec < nStartRec Then Return False
        Dim nArea As Integer = mcolPanes(nPane).IndexOf(sArea)
        If nArea < 0 Then Return False
        ' Both arrays are sized nEndRec + 1 and indexed by record number, so entries below
        ' nStartRec stay 0 or False. A 0 in anColor marks a bar that no rule coloured.
        ReDim anColor(nEndRec)
        ' abDone marks bars already claimed, so a later, lower-priority rule cannot overwrite
        ' them.
        Dim abDone(nEndRec) As Boolean
        For Each oRule As CColorRule In mcolPanes(nPane)(nArea).Rules
            Dim abResult() As Boolean = Nothing
            If oRule.FunctionInstance Is Nothing Then
                ' The script path is the application path, the VBA folder, the template's colour
                ' chart script directory and the formula text used as a file name. Once made, the
                ' script is reused until the formula changes or ResetFunctions runs.
                Dim sPath As String = VelnoMex.modAppUtils.AppPath & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuColorChartsFunc, sTemplate) & "\" & oRule.Rule
                oRule.FunctionInstance = New CVBAFuncBool(sPath)
            End If
            ' A rule whose evaluation fails is skipped, and the rules below it still get their
            ' turn.
            If Not oRule.FunctionInstance.GetBooleanData(oDP, nStartRec, nEndRec, Nothing, Nothing, Nothing, abResult) Then Continue For
            ' True once any rule evaluates, even if it matched no bar.
            bFound = True
            For nRec As Integer = nStartRec To nEndRec
                ' Example: rule 1 holds at bars 5 and 6, and rule 2 at bars 6 and 7. Bars 5 and 6
                ' take rule 1's colour, and bar 7 takes rule 2's.
                If Not abDone(nRec) AndAlso abResult(nRec) Then
                    anColor(nRec) = oRule.Color
                    abDone(nRec) = True
                End If
            Next
        Next
        Return bFound
    End Function

    ''' <summary>The rules' formulas are taken anew on their next use (after the scripts were compiled).</summary>
    Public Sub ResetFunctions()
        ' Walks every rule of every area of every pane, so each formula is rebuilt on its next
        ' GetColorArray call.
        For Each oPane As CColorPane In mcolPanes
            For nArea As Integer = 0 To oPane.Count - 1
                For Each oRule As CColorRule In oPane(nArea).Rules
                    oRule.FunctionInstance = Nothing
                Next
            Next
        Next
    End Sub

    ''' <summary>Copies the colour chart scripts of one template's project to another's.</summary>
    Public Sub SaveScripts(ByVal sFromTemplate As String, ByVal sToTemplate As String)
        ' Both folders are built the same way as in GetColorArray, so copied scripts are where the
        ' target template's rules will look.
        Dim sFrom As String = VelnoMex.modAppUtils.AppPath & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuColorChartsFunc, sFromTemplate)
        Dim sTo As String = VelnoMex.modAppUtils.AppPath & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuColorChartsFunc, sToTemplate)
        ' A case-insensitive match means the same folder, so nothing is copied. A missing source
        ' folder copies nothing and does not create the target.
        If String.Compare(sFrom, sTo, True) = 0 OrElse Not IO.Directory.Exists(sFrom) Then Exit Sub
        IO.Directory.CreateDirectory(sTo)
        For Each sFile As String In IO.Directory.GetFiles(sFrom)
            ' Same-named files are overwritten. Files only in the target stay, and only top-level
            ' files are copied, not subfolders.
            IO.File.Copy(sFile, IO.Path.Combine(sTo, IO.Path.GetFileName(sFile)), True)
        Next
    End Sub

    Public Sub Load(ByVal oIni As CIni)
        ' Clearing first makes loading replace the chart rather than merge into it.
        mcolPanes.Clear()
        ' Missing counts default to 0, so an absent section yields an empty chart.
        Dim nPanes As Integer = oIni.LoadData(SECTION, "Panes", 0)
        For nPane As Integer = 0 To nPanes - 1
            ' Keys nest by prefix. For example, the third rule of the second area of the first
            ' pane has its formula at "Pane0.Area1.Rule2.Formula".
            Dim sPane As String = "Pane" & nPane & "."
            Dim oPane As New CColorPane(CType(oIni.LoadData(SECTION, sPane & "Zone", 0), enuPCDChartZone))
            mcolPanes.Add(oPane)
            Dim nAreas As Integer = oIni.LoadData(SECTION, sPane & "Areas", 0)
            For nArea As Integer = 0 To nAreas - 1
                Dim sArea As String = sPane & "Area" & nArea & "."
                ' AddArea merges stored areas whose names differ only by case, so their rules end
                ' up in one list.
                Dim oArea As CColorPaneArea = oPane.AddArea(oIni.LoadData(SECTION, sArea & "Name", String.Empty))
                Dim nRules As Integer = oIni.LoadData(SECTION, sArea & "Rules", 0)
                For nRule As Integer = 0 To nRules - 1
                    Dim sRule As String = sArea & "Rule" & nRule & "."
                    ' Missing values default to an empty formula, colour 0 and the symbol
                    ' "Current".
                    oArea.Rules.Add(New CColorRule(oIni.LoadData(SECTION, sRule & "Formula", String.Empty), oIni.LoadData(SECTION, sRule & "Color", 0), oIni.LoadData(SECTION, sRule & "Symbol", "Current")))
                Next
            Next
        Next
    End Sub

    Public Sub Save(ByVal oIni As CIni)
        ' Deleting first means a chart with fewer panes, areas or rules than the last save leaves
        ' no old numbered keys behind.
        oIni.DeleteSection(SECTION)
        oIni.SaveData(SECTION, "Panes", mcolPanes.Count)
        For nPane As Integer = 0 To mcolPanes.Count - 1
            Dim sPane As String = "Pane" & nPane & "."
            ' The zone is stored as its integer value and cast back with CType in Load.
            oIni.SaveData(SECTION, sPane & "Zone", CInt(mcolPanes(nPane).ChartZone))
            oIni.SaveData(SECTION, sPane & "Areas", mcolPanes(nPane).Count)
            For nArea As Integer = 0 To mcolPanes(nPane).Count - 1
                Dim sArea As String = sPane & "Area" & nArea & "."
                Dim oArea As CColorPaneArea = mcolPanes(nPane)(nArea)
                oIni.SaveData(SECTION, sArea & "Name", oArea.Area)
                oIni.SaveData(SECTION, sArea & "Rules", oArea.Rules.Count)
                For nRule As Integer = 0 To oArea.Rules.Count - 1
                    Dim sRule As String = sArea & "Rule" & nRule & "."
                    oIni.SaveData(SECTION, sRule & "Formula", oArea.Rules(nRule).Rule)
                    oIni.SaveData(SECTION, sRule & "Color", oArea.Rules(nRule).Color)
                    oIni.SaveData(SECTION, sRule & "Symbol", oArea.Rules(nRule).Symbol)
                Next
            Next
        Next
    End Sub

End Class

''' <summary>A pane of a colour chart: the chart zone it colours and its areas.</summary>
Public Class CColorPane

    Private ReadOnly mnChartZone As enuPCDChartZone
    Private ReadOnly mcolAreas As New List(Of CColorPaneArea)

    Public Sub New(ByVal nChartZone As enuPCDChartZone)
        mnChartZone = nChartZone
    End Sub

    Public ReadOnly Property ChartZone() As enuPCDChartZone
        Get
            Return mnChartZone
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' Price and volume zones get fixed names. Other zones are numbered from
            ' enuChartZonePlot1, so that zone gives "Pane 1" and the value one above it gives
            ' "Pane 2".
            Select Case mnChartZone
                Case enuPCDChartZone.enuChartZonePricePlot : Return "Price"
                Case enuPCDChartZone.enuChartZoneVolumePlot : Return "Volume"
                Case Else : Return "Pane " & (mnChartZone - enuPCDChartZone.enuChartZonePlot1 + 1)
            End Select
        End Get
    End Property

    Default Public ReadOnly Property Area(ByVal nIndex As Integer) As CColorPaneArea
        Get
            Return mcolAreas(nIndex)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolAreas.Count
        End Get
    End Property

    Public Function IndexOf(ByVal sArea As String) As Integer
        For nIndex As Integer = 0 To mcolAreas.Count - 1
            ' Case-insensitive, so "bar" finds an area stored as "Bar".
            If String.Compare(mcolAreas(nIndex).Area, sArea, True) = 0 Then Return nIndex
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Like AddPane, this returns an existing area unchanged. A new area keeps the case of the name
    ''' it was first added with.
    ''' </summary>
    Public Function AddArea(ByVal sArea As String) As CColorPaneArea
        Dim nIndex As Integer = IndexOf(sArea)
        If nIndex >= 0 Then Return mcolAreas(nIndex)
        mcolAreas.Add(New CColorPaneArea(sArea))
        Return mcolAreas(mcolAreas.Count - 1)
    End Function

End Class

''' <summary>An area of a pane ("Bar", "Bar Edge", "Volume", "Background") and its rules in priority order.</summary>
Public Class CColorPaneArea

    Private ReadOnly msArea As String
    ''' <summary>
    ''' CColorChart edits this list directly, and its events are raised by its own methods, not by
    ''' changes to the list.
    ''' </summary>
    Friend ReadOnly Rules As New List(Of CColorRule)

    Public Sub New(ByVal sArea As String)
        msArea = sArea
    End Sub

    Public ReadOnly Property Area() As String
        Get
            Return msArea
        End Get
    End Property

    ''' <summary>The priority of the rule at an index (1 for the first).</summary>
    Default Public ReadOnly Property Priority(ByVal nRuleIndex As Integer) As Integer
        Get
            ' Plain arithmetic with no check against Rules, so index 0 gives priority 1 even for
            ' an empty area.
            Return nRuleIndex + 1
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return Rules.Count
        End Get
    End Property

    Public ReadOnly Property Rule(ByVal nRuleIndex As Integer) As String
        Get
            ' These accessors use the List indexer, so an index outside 0 to Count - 1 throws
            ' ArgumentOutOfRangeException.
            Return Rules(nRuleIndex).Rule
        End Get
    End Property

    Public ReadOnly Property Color(ByVal nRuleIndex As Integer) As Integer
        Get
            Return Rules(nRuleIndex).Color
        End Get
    End Property

    Public ReadOnly Property Symbol(ByVal nRuleIndex As Integer) As String
        Get
            Return Rules(nRuleIndex).Symbol
        End Get
    End Property

End Class

''' <summary>A rule of a colour chart area: its formula, colour and symbol, and the formula's script once made.</summary>
Friend Class CColorRule
    Friend Rule As String
    Friend Color As Integer
    Friend Symbol As String
    ''' <summary>
    ''' Nothing means the script is built on the next GetColorArray call. ChangeColorChartRule and
    ''' ResetFunctions set it back to Nothing.
    ''' </summary>
    Friend FunctionInstance As CVBAFuncBool

    Friend Sub New(ByVal sRule As String, ByVal nColor As Integer, ByVal sSymbol As String)
        Rule = sRule
        Color = nColor
        Symbol = sSymbol
    End Sub
End Class
