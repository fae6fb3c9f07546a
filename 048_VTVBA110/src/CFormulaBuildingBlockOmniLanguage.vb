''' <summary>
''' The building blocks of the language itself, which no library function stands for: its
''' statements (category "OmniLanguage") and its plot calls ("Plotting"). Each inserts its text as
''' it stands.
''' </summary>
Friend NotInheritable Class CFormulaBuildingBlockOmniLanguage

    ''' <summary>
    ''' Each row is one block: column 0 is its name, used as long name, short name and list key, and
    ''' column 1 is the text it inserts as both formulas. The blank after If, Do While and Select
    ''' Case leaves room for the condition.
    ''' </summary>
    Private Shared ReadOnly masOmniLanguage(,) As String = {
        {"If...Then", "If  Then" & vbCrLf & vbCrLf & "End If"},
        {"If...Then...Else", "If  Then" & vbCrLf & vbCrLf & "Else" & vbCrLf & vbCrLf & "End If"},
        {"For...Next", "For n = 0 To 10" & vbCrLf & vbCrLf & "Next n"},
        {"Do While...Loop", "Do While " & vbCrLf & vbCrLf & "Loop"},
        {"Select Case", "Select Case " & vbCrLf & "    Case " & vbCrLf & vbCrLf & "    Case Else" & vbCrLf & vbCrLf & "End Select"},
        {"Dim", "Dim Value As Single"},
        {"Return", "Return "},
        {"#PARAM", "#PARAM ""Periods"", 14, 1, 100"}}

    ''' <summary>
    ''' Plot calls in the same two-column form, each with example arguments.
    ''' </summary>
    Private Shared ReadOnly masPlotting(,) As String = {
        {"Plot", "Plot(""Line"", Close)"},
        {"PlotPrice", "PlotPrice(""Line"", Close)"},
        {"PlotVolume", "PlotVolume(""Line"", Volume)"},
        {"PlotHist", "PlotHist(""Histogram"", Close, Open)"},
        {"PlotTrendLine", "PlotTrendLine(""Trend"", 0, 0, 1, 1)"},
        {"PlotPriceTrendLine", "PlotPriceTrendLine(""Trend"", 0, 0, 1, 1)"},
        {"PlotVolumeTrendLine", "PlotVolumeTrendLine(""Trend"", 0, 0, 1, 1)"}}

    Friend Shared Sub AddOmniLanguage(ByVal ctlBlocks As ctlFormulaBuildingBlocks)
        ' Both categories share one SortedList keyed by block name, so the control gets them in
        ' name order across categories. SortedList.Add throws on a name used twice.
        Dim colBlocks As New SortedList
        AddBlocks(colBlocks, "OmniLanguage", masOmniLanguage)
        AddBlocks(colBlocks, "Plotting", masPlotting)
        ctlBlocks.AddBuildingBlocks(colBlocks)
    End Sub

    Private Shared Sub AddBlocks(ByVal colBlocks As SortedList, ByVal sCategory As String, ByVal asBlocks(,) As String)
        For n As Integer = 0 To asBlocks.GetUpperBound(0)
            ' Every block is marked for both longs and shorts, with no default or data parameters,
            ' short-formula-only insertion, no code behind and member type Field.
            colBlocks.Add(asBlocks(n, 0), New CFormulaBuildingBlock(sCategory, asBlocks(n, 0), asBlocks(n, 0), asBlocks(n, 1), asBlocks(n, 1),
                                                                    Editor.CProperty.enuLongsShorts.eBoth, "", "", True, "", Reflection.MemberTypes.Field))
        Next
    End Sub

End Class
