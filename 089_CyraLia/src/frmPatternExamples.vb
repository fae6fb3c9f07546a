' Shows stored historical examples of one chart pattern, one example at a time, on a chart drawn
' into picChart, with a grid listing every example. Initialize fills the pattern dropdown and its
' two lookups, fetches the examples into parallel arrays, moves the caller's own example to slot 0
' and binds the arrays to the grid through InitGrid. Buttons, keys and the grid all just move the
' grid cursor; RowColChange reads the hidden array index of the new row and calls
' ShowCurrentExample, which calls ShowChart. ShowChart clears the old symbol and then loads the
' new one through SetupSymbol (Destruct, data and analysis references, StartPCD) before plotting
' the pattern, and all these steps share moChart, moGDI and moSymbol.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Data
Imports System.Runtime.InteropServices.Marshal
Imports C1.Win.C1TrueDBGrid

Imports ZenveLor
Imports VTGraphs110
Imports VTProcess110
Imports VelnoMex
Imports VTVotingEngine110
Imports VTPatternEngine110

Friend Class frmPatternExamples

    Inherits frmBase

    ''' <summary>
    ''' Number of bars past an example's end date used to place the chart's right edge, so bars
    ''' after the pattern are also visible.
    ''' </summary>
    Private Const BARSFUTURE As Short = 20
    ''' <summary>
    ''' Both objects are replaced with new instances in Initialize, Destruct and SetupSymbol;
    ''' because they are WithEvents, each new moGDI is wired to moGDI_DrawCrosshairs when it is
    ''' assigned.
    ''' </summary>
    Private WithEvents moChart As CChart
    Private WithEvents moGDI As CGDIPlus
    ''' <summary>
    ''' Reference taken from goDataServer in SetupSymbol and handed back with FreeReference in
    ''' Destruct or before the next GetReference.
    ''' </summary>
    Private moData As CRTData
    ''' <summary>
    ''' Data provider taken from moData for the current periodicity and compression and passed into
    ''' the chart by StartPCD.
    ''' </summary>
    Private moDP As IOTDP
    ''' <summary>
    ''' Reference taken from goAnalyzeServer, released the same way as moData.
    ''' </summary>
    Private moAnalysis As CAnalyze

    ''' <summary>
    ''' msPatternDesc selects which examples GetPatternExamples returns and names the help page;
    ''' msPatternID is what PlotSpecificPattern draws.
    ''' </summary>
    Private msPatternID As String, msPatternName As String, msPatternKey As String, msPatternDesc As String
    ''' <summary>
    ''' Start and end of the active pattern passed to Initialize; the end date is how the caller's
    ''' own example is found among the fetched examples.
    ''' </summary>
    Private mdStartDate As Date, mdEndDate As Date
    ''' <summary>
    ''' Symbol currently on the chart; Nothing means no chart data is loaded, and Destruct,
    ''' StartPCD, SetChartRightDate and picChart_Resize all test for it.
    ''' </summary>
    Private moSymbol As INSSymbol
    ''' <summary>
    ''' Symbol and timeframe settings from the last Initialize call, kept so a dropdown change can
    ''' call Initialize again with the same values.
    ''' </summary>
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    Private mnNumBars As Integer
    ''' <summary>
    ''' Map each dropdown entry's exact text to its sub-pattern settings or custom pattern;
    ''' SortedList.Add throws if the same text is added twice.
    ''' </summary>
    Private gcolLookup As New SortedList(Of String, CSubPatternSettings)
    Private gcolCustomLookup As New SortedList(Of String, CPatternBase)

    ''' <summary>
    ''' Index into the example arrays of the example on screen, taken from the grid's hidden
    ''' ExampleNr column.
    ''' </summary>
    Private mnCurrentExample As Integer
    Private mnNumExamples As Integer
    ''' <summary>
    ''' Parallel arrays filled by GetPatternExamples; the same index in every array describes one
    ''' example, and only indexes below mnNumExamples are read.
    ''' </summary>
    Private masKeys() As String
    Private masSymbol() As String
    Private masCountry() As String
    Private masExchange() As String
    Private manSymbolType() As enuSymbolType
    Private madStartDate() As Date
    Private madEndDate() As Date

#Region " Form Events "
    ''' <summary>
    ''' Sets the translated title and restores the saved window position, falling back to (100,
    ''' 100).
    ''' </summary>
    Private Sub frmPatternExamples_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sProcName As String = String.Empty
        Try
            Me.Text = TL("Pattern Examples")
            goGlobals.goIni.RestoreFormPosition(Me, New Point(100, 100), Me.Size)
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            ' Every handler logs this way: sProcName is handed to the FilterNativeException filter
            ' and then appended after the managed stack trace.
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the window position, stops the chart only if it holds a symbol, then
    ''' SetupSymbol(Nothing) runs Destruct, which returns the data and analysis references.
    ''' </summary>
    Private Sub frmPatternExamples_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim sProcName As String = String.Empty
        Dim oChart As IOTGraph
        Try
            goGlobals.goIni.SaveFormPosition(Me)

            oChart = moChart
            If Len(moChart.SymbolInfo.sSymbol) <> 0 Then
                oChart.Terminate()
            End If
            SetupSymbol(Nothing)
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    Private Sub frmPatternExamples_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Deactivate
        Dim sProcName As String = String.Empty
        Try
            ' Takes focus back when the form loses activation, as long as it is shown and enabled.
            If Me.Visible And Me.Enabled Then
                Me.Focus()
            End If
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub
#End Region

#Region " PictureBox Events "
    ''' <summary>
    ''' Lends the paint event's Graphics to moGDI only while it redraws, then clears it, because
    ''' that Graphics object is valid only during this event.
    ''' </summary>
    Private Sub picChart_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picChart.Paint
        Dim sProcName As String = String.Empty
        ' Static flag that drops a paint request arriving while an earlier one is still drawing;
        ' the Finally clears it even if Refresh throws.
        Static mbInPaint As Boolean
        Try
            If moGDI Is Nothing Then Exit Sub
            If mbInPaint Then Exit Sub
            Try
                mbInPaint = True

                moGDI.GraphicsObject = e.Graphics
                DirectCast(moGDI, IOTPicture).Refresh()
                moGDI.GraphicsObject = Nothing
            Finally
                mbInPaint = False
            End Try
            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Converts the WinForms button and the current modifier keys into the chart library's enums
    ''' and forwards the pixel position; the mouse handlers expect moGDI to exist, which Initialize
    ''' ensures.
    ''' </summary>
    Private Sub picChart_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChart.MouseDown
        Dim nShift As enuKeyMasks
        Dim nButton As enuMouseButtons
        Dim sProcName As String = String.Empty
        Try
            nShift = CUtility.GetModifierKeys()
            nButton = CUtility.GetMouseButton(e.Button)

            moGDI.MouseDown(nButton, nShift, e.X, e.Y)
            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    Private Sub picChart_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChart.MouseMove
        Dim nShift As enuKeyMasks
        Dim nButton As enuMouseButtons
        Dim sProcName As String = String.Empty
        Try
            nShift = CUtility.GetModifierKeys()
            nButton = CUtility.GetMouseButton(e.Button)

            moGDI.MouseMove(nButton, nShift, e.X, e.Y)
            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    Private Sub picChart_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picChart.MouseUp
        Dim nShift As enuKeyMasks
        Dim nButton As enuMouseButtons
        Dim sProcName As String = String.Empty
        Try
            nShift = CUtility.GetModifierKeys()
            nButton = CUtility.GetMouseButton(e.Button)

            moGDI.MouseUp(nButton, nShift, e.X, e.Y)
            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resizes the drawing surface and stretches the chart over the whole picture box; it renders
    ''' again only when a symbol is loaded, because before that there is nothing to draw.
    ''' </summary>
    Private Sub picChart_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles picChart.Resize
        Dim sProcName As String = String.Empty
        Try
            If moGDI Is Nothing Then Exit Sub
            moGDI.Resize()
            moChart.Move(0, 0, picChart.Width, picChart.Height)
            If Not moSymbol Is Nothing Then
                moGDI.Render()
            End If
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs outside a paint event, so it makes a temporary Graphics from picChart for the chart to
    ''' draw the crosshairs with and disposes it right after; bRT is filled by UpdateCrossHairs and
    ''' not read here.
    ''' </summary>
    Private Sub moGDI_DrawCrosshairs(ByVal bVisible As Boolean, ByVal lX As Integer, ByRef bRefresh As Boolean) Handles moGDI.DrawCrosshairs
        Dim sProcName As String = String.Empty
        Dim bRT As Boolean

        Try
            moGDI.GraphicsObject = picChart.CreateGraphics()

            moChart.UpdateCrossHairs(bRefresh, bRT)

            moGDI.GraphicsObject.Dispose()
            moGDI.GraphicsObject = Nothing

            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

#End Region

#Region " Dropdown List Events "
    ''' <summary>
    ''' Navigation keys are handled here with bounds taken from the example count, and
    ''' SuppressKeyPress plus Handled stop the grid from moving a second time.
    ''' </summary>
    Private Sub tdbExamples_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles tdbExamples.KeyDown
        Dim sProcName As String = String.Empty
        Dim nNumRows As Integer, nNumToMove As Integer
        Try
            Select Case e.KeyCode
                Case Keys.PageDown
                    nNumRows = tdbExamples.VisibleRows
                    ' With 50 examples, current index 10 and 15 visible rows, 49 > 25, so the grid
                    ' moves by 15 minus its current Row; with 20 examples, 19 > 25 fails and it
                    ' jumps to the last row.
                    If mnNumExamples - 1 > mnCurrentExample + nNumRows Then
                        nNumToMove = nNumRows - tdbExamples.Row
                        tdbExamples.MoveRelative(nNumToMove)
                    Else
                        tdbExamples.MoveLast()
                    End If
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.Down
                    If mnCurrentExample < mnNumExamples - 1 Then
                        tdbExamples.MoveNext()
                    End If
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.PageUp
                    nNumRows = tdbExamples.VisibleRows
                    ' At index 20 with 15 visible rows, 21 - 15 = 6 > 0, so it moves back 15 rows;
                    ' at index 10 the value is -4, so it goes to the first row.
                    If (mnCurrentExample + 1 - nNumRows) > 0 Then
                        tdbExamples.MoveRelative(-tdbExamples.VisibleRows)
                    Else
                        tdbExamples.MoveFirst()
                    End If
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Keys.Up
                    If mnCurrentExample > 0 Then
                        tdbExamples.MovePrevious()
                    End If
                    e.SuppressKeyPress = True
                    e.Handled = True
                Case Else
                    'Do nothing
            End Select
            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears and then sets the selection so exactly one row stays highlighted, then shows the
    ''' example whose array index sits in the hidden column 2 that InitGrid fills.
    ''' </summary>
    Private Sub tdbExamples_RowColChange(ByVal sender As Object, ByVal e As RowColChangeEventArgs) Handles tdbExamples.RowColChange
        Dim sProcName As String = String.Empty
        Try
            Do While tdbExamples.SelectedRows.Count > 0
                tdbExamples.SelectedRows.RemoveAt(0)
            Loop

            ' An empty grid leaves nothing selected and shows nothing.
            If tdbExamples.RowCount <= 0 Then
                Exit Sub
            End If

            tdbExamples.SelectedRows.Add(tdbExamples.Bookmark)
            ' Column 2 holds the array index and not the screen position, so the chart follows the
            ' data row; a non-numeric cell leaves the current chart in place.
            If IsNumeric(tdbExamples.Columns(2).CellValue(tdbExamples.RowBookmark(tdbExamples.Row))) Then
                mnCurrentExample = CInt(tdbExamples.Columns(2).CellValue(tdbExamples.RowBookmark(tdbExamples.Row)))
                ShowCurrentExample(mnCurrentExample)
            End If
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub


#End Region

#Region " Button Events "
    ''' <summary>
    ''' Moves the grid cursor only; the chart changes through tdbExamples_RowColChange, which the
    ''' move raises.
    ''' </summary>
    Private Sub cmdBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        Dim sProcName As String = String.Empty
        Try
            If mnCurrentExample > 0 Then
                tdbExamples.MovePrevious()
            End If
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    Private Sub cmdForward_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdForward.Click
        Dim sProcName As String = String.Empty
        Try
            If mnCurrentExample < mnNumExamples - 1 Then
                tdbExamples.MoveNext()
            End If
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the pattern's HTML help page with the shell's default handler, using a busy cursor
    ''' while it runs.
    ''' </summary>
    Private Sub cmdDefinition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDefinition.Click
        Dim sProcName As String = String.Empty
        Try
            Dim nStatus As Integer
            Dim sFilename As String
            Dim sFile As String, sShortName As String

            goMouse.Busy()

            ' With no examples loaded the pattern fields may be unset, so nothing is opened.
            If mnNumExamples > 0 Then
                sShortName = CPatternUtils.PatternShortName(msPatternID)
                ' Spaces in the description become underscores, so a description "Top Down" gives
                ' "Top_Down.htm" in the folder named after the pattern's short name.
                sFilename = Replace(msPatternDesc, " ", "_") & ".htm"

                ' Dir returns an empty string when the file does not exist (read-only files count
                ' as found), in which case the generic page named after the short name in the same
                ' folder is used.
                sFile = Dir(AppPath & "\HTML\Patterns\" & sShortName & "\" & sFilename, FileAttribute.ReadOnly)
                If Len(sFile) = 0 Then
                    sFilename = sShortName & ".htm"
                End If

                ' Window show code 1 opens the document in a normal window.
                nStatus = ShellExecute(0&, vbNullString, AppPath & "\HTML\Patterns\" & sShortName & "\" & sFilename, vbNullString, vbNullString, 1)
            End If

            goMouse.Done()
            Exit Sub
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Switches the form to the pattern chosen in the dropdown and reloads its examples, starting
    ''' at the first one.
    ''' </summary>
    Private Sub cmbPatterns_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbPatterns.SelectedValueChanged
        Dim sProcName As String = String.Empty
        Dim oSubPatDef As CSubPatternSettings
        Dim oPattern As CPatternBase

        Try
            ' No chart exists until the first Initialize has created one, so selection changes
            ' raised while that first call fills the list do nothing.
            If moChart Is Nothing Then Exit Sub

            ' Standard patterns store the sub-pattern's unique ID and name, while custom patterns
            ' use CustomName for the ID, name and description; text found in neither lookup is
            ' ignored.
            If gcolLookup.ContainsKey(cmbPatterns.Text) Then
                oSubPatDef = gcolLookup.Item(cmbPatterns.Text)

                msPatternID = oSubPatDef.UniqueID
                msPatternName = CPatternUtils.PatternName(msPatternID)
                msPatternDesc = oSubPatDef.Name
            ElseIf gcolCustomLookup.ContainsKey(cmbPatterns.Text) Then
                oPattern = gcolCustomLookup.Item(cmbPatterns.Text)

                msPatternID = oPattern.CustomName
                msPatternName = msPatternID
                msPatternDesc = msPatternID
            Else
                Exit Sub
            End If

            ' Called without an active pattern and with a non-empty list, Initialize keeps the
            ' dropdown and refetches examples for the new msPatternDesc; it resets
            ' mnCurrentExample to 0, so the first example is shown.
            Initialize(msSymbol, msCountry, msExchange, mnSymbolType, mnPeriodicity, mnCompression, mnNumBars, moChart.Template)
            ShowCurrentExample(mnCurrentExample)
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Disables the navigation and definition controls unconditionally.
    ''' </summary>
    Public Sub SyncMenuEnabled()
        cmdBack.Enabled() = False
        lblExampleNr.Enabled() = False
        cmdForward.Enabled() = False
        cmdDefinition.Enabled() = False
    End Sub

    ''' <summary>
    ''' Rebuilds the dropdown when needed, creates a new chart, stores the symbol settings, loads
    ''' the examples for the current pattern, reorders them and binds the grid; it does not draw a
    ''' chart itself.
    ''' </summary>
    Public Sub Initialize(ByVal sSymbol As String, _
                          ByVal sCountry As String, _
                          ByVal sExchange As String, _
                          ByVal nSymbolType As enuSymbolType, _
                          ByVal nPeriodicity As enuPeriodicity, _
                          ByVal nCompression As Short, _
                          ByVal nNumBars As Integer, _
                          ByVal oTemplate As CChartTemplate, _
                          Optional ByVal oActivePattern As CActivePattern = Nothing)
        Dim nPatternId As Integer
        Dim oPatternInfo As CPatternSettings() = Nothing
        Dim nPatternPower As enuPatternPower
        Dim oSubPatDef As CSubPatternSettings
        Dim sValue As String
        Dim nPID As Integer

        goMouse.Busy()

        ' The dropdown is filled and shown only when AuthorizedCPRM3 is granted.
        If goSecurity.AuthorizedCPRM3 Then

            oPatternInfo = goPatternMgr.GetPatternInfo()

            Me.cmbPatterns.Visible = True
            cmbPatterns.Sorted = True
            ' The list is rebuilt when an active pattern is passed in or when it is still empty;
            ' otherwise the existing items and the selected text are kept.
            If oActivePattern IsNot Nothing OrElse cmbPatterns.Items.Count = 0 Then
                cmbPatterns.Items.Clear()
                gcolLookup.Clear()
                gcolCustomLookup.Clear()
                cmbPatterns.BeginUpdate()
                For nPID = 0 To oPatternInfo.Length - 1
                    If Not goSecurity.AuthorizedCPRM3() Then
                        If Not goSecurity.AuthorizedPatterns() Then Continue For
                    End If
                    ' Patterns flagged CPRM3 never appear in the list.
                    If oPatternInfo(nPID).Pattern.CPRM3 Then Continue For
                    ' Custom patterns get one entry named by CustomName and are preselected when
                    ' the active pattern's name matches it, ignoring case.
                    If oPatternInfo(nPID).Pattern.Custom Then
                        cmbPatterns.Items.Add(oPatternInfo(nPID).Pattern.CustomName)
                        gcolCustomLookup.Add(oPatternInfo(nPID).Pattern.CustomName, oPatternInfo(nPID).Pattern)
                        If oActivePattern IsNot Nothing Then
                            If StrComp(oActivePattern.PatternName, oPatternInfo(nPID).Pattern.CustomName, vbTextCompare) = 0 Then
                                cmbPatterns.Text = oPatternInfo(nPID).Pattern.CustomName
                            End If
                        End If
                    Else
                        ' Other patterns get one "Name - SubName" entry per visible sub-pattern;
                        ' preselection needs both the unique ID and the sub-pattern name to match
                        ' the active pattern.
                        For Each oSubPatDef In oPatternInfo(nPID).colSubPatterns.Values
                            If oPatternInfo(nPID).Pattern.SubPatternVisible(oSubPatDef.PatternCode) Then
                                cmbPatterns.Items.Add(oPatternInfo(nPID).Pattern.Name & " - " & oSubPatDef.Name)
                                gcolLookup.Add(oPatternInfo(nPID).Pattern.Name & " - " & oSubPatDef.Name, oSubPatDef)
                                If oActivePattern IsNot Nothing Then
                                    If StrComp(oActivePattern.PatternName, oPatternInfo(nPID).Pattern.UniqueID, vbTextCompare) = 0 _
                                    AndAlso StrComp(oActivePattern.PatternDescription, oSubPatDef.Name, vbTextCompare) = 0 Then
                                        cmbPatterns.Text = oPatternInfo(nPID).Pattern.Name & " - " & oSubPatDef.Name
                                    End If
                                End If
                            End If
                        Next
                    End If

                Next

                cmbPatterns.EndUpdate()
            End If
        End If


        ' A new chart and drawing surface are created on every call; the default template set here
        ' is replaced by oTemplate further down.
        If Not moChart Is Nothing Then
            moChart.Dispose()
        End If
        moGDI = New CGDIPlus
        moChart = New CChart
        If Len(goChartTemplateMgr.DefaultTemplate) > 0 Then
            moChart.Template = goChartTemplateMgr.DefaultTemplateObj
        End If
        moGDI.Initialize(picChart)
        moChart.LeftMargin = 2
        moChart.RightMargin = 2
        moChart.LockTimeframeVisible = False
        moChart.LockSymbolVisible = False
        moChart.LockSynchronizationVisible = False
        moChart.TitlebarVisible = False


        ' Kept so cmbPatterns_SelectedValueChanged can call this method again with the same symbol
        ' and timeframe.
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        mnNumBars = nNumBars


        ' Without an active pattern the pattern fields and dates keep the values set earlier, for
        ' example by the dropdown handler.
        If Not oActivePattern Is Nothing Then
            msPatternID = oActivePattern.PatternName
            msPatternName = oActivePattern.PatternName
            msPatternKey = oActivePattern.PatternKey
            msPatternDesc = oActivePattern.PatternDescription

            mdStartDate = oActivePattern.StartDate
            mdEndDate = oActivePattern.EndDate
        End If

        nPatternPower = goUserInterface.PatternPower

        ' Fills the example arrays through its arguments and returns how many examples there are,
        ' filtered by description, pattern power, periodicity and compression.
        mnNumExamples = goPatternMgr.GetPatternExamples(msPatternDesc, nPatternPower, mnPeriodicity, mnCompression, _
                                                               masSymbol, masCountry, masExchange, manSymbolType, madStartDate, madEndDate, masKeys)

        moChart.Template = oTemplate
        mnCurrentExample = 0

        If mnNumExamples > 0 Then
            ' The label counts from 1, so the first of 12 examples reads "1 / 12".
            lblExampleNr.Text = CStr(1 + mnCurrentExample) & " / " & CStr(mnNumExamples)
        Else
            lblExampleNr.Text = "0 / 0"
        End If
        lblDescription.Text = msPatternName & " - " & msPatternDesc

        'Put this example at the top of the list of examples
        If mnNumExamples > 0 Then
            ' Moves the caller's own example to slot 0: the first row with the same symbol,
            ' country and exchange (ignoring case), the same symbol type and the same end date
            ' swaps places with slot 0. If row 3 matches, the old row 0 goes to slot 3 and slot 0
            ' takes the caller's values, including its start date and msPatternKey.
            For nPatternId = 0 To mnNumExamples - 1
                If StrComp(masSymbol(nPatternId), sSymbol, vbTextCompare) = 0 And _
                    StrComp(masCountry(nPatternId), sCountry, vbTextCompare) = 0 And _
                    StrComp(masExchange(nPatternId), sExchange, vbTextCompare) = 0 And _
                    manSymbolType(nPatternId) = nSymbolType And _
                    madEndDate(nPatternId) = mdEndDate Then
                    masSymbol(nPatternId) = masSymbol(0)
                    masCountry(nPatternId) = masCountry(0)
                    masExchange(nPatternId) = masExchange(0)
                    manSymbolType(nPatternId) = manSymbolType(0)
                    madStartDate(nPatternId) = madStartDate(0)
                    madEndDate(nPatternId) = madEndDate(0)
                    masKeys(nPatternId) = masKeys(0)
                    masSymbol(0) = sSymbol
                    masCountry(0) = sCountry
                    masExchange(0) = sExchange
                    manSymbolType(0) = nSymbolType
                    madStartDate(0) = mdStartDate
                    madEndDate(0) = mdEndDate
                    masKeys(0) = msPatternKey
                    Exit For
                End If
            Next
        End If

        ' With nothing selected the first item is chosen; assigning Text can raise
        ' cmbPatterns_SelectedValueChanged.
        If cmbPatterns.Text.Length = 0 AndAlso cmbPatterns.Items.Count > 0 Then
            sValue = cmbPatterns.Items.Item(0).ToString
        Else
            sValue = cmbPatterns.Text
        End If
        cmbPatterns.Text = sValue

        ' Runs after the reordering so grid row 0 is the caller's example.
        InitGrid()

        goMouse.Done()
    End Sub

    ''' <summary>
    ''' Builds a table of symbol, end date and array index for every example, binds it read-only to
    ''' the grid with single-row selection, and selects row 0.
    ''' </summary>
    Private Sub InitGrid()
        Dim oTable As DataTable
        Dim i As Integer
        Dim dDate As Date


        oTable = New DataTable
        oTable.Columns.Add("Symbol", GetType(String))
        oTable.Columns.Add("Date", GetType(Date))
        oTable.Columns.Add("ExampleNr", GetType(Integer))

        For i = 0 To mnNumExamples - 1
            dDate = madEndDate(i)

            ' The third value is the array index that tdbExamples_RowColChange reads back to
            ' choose the example.
            oTable.Rows.Add(New Object() {masSymbol(i), dDate, i})
        Next

        CGrid.InitGrid(tdbExamples)

        tdbExamples.DataSource = oTable
        tdbExamples.Rebind(False)

        tdbExamples.AllowUpdate = False
        tdbExamples.AllowAddNew = False
        tdbExamples.AllowArrows = False
        tdbExamples.AllowColMove = False
        tdbExamples.AllowColSelect = False
        tdbExamples.AllowDelete = False
        tdbExamples.AllowRowSelect = True
        tdbExamples.AllowRowSizing = RowSizingEnum.None
        tdbExamples.AllowUpdate = False
        tdbExamples.MarqueeStyle = MarqueeEnum.HighlightRow
        tdbExamples.MultiSelect = MultiSelectEnum.None
        tdbExamples.Splits(0).DisplayColumns(0).Width = 50
        ' Hides the index column from the user, though RowColChange still reads it.
        tdbExamples.Splits(0).DisplayColumns(2).Visible = False
        tdbExamples.Splits(0).ExtendRightColumn = True
        tdbExamples.Splits(0).RecordSelectors = False
        tdbExamples.TabIndex = 1

        ' Clears the selection left over from the previous binding before marking row 0.
        Do While tdbExamples.SelectedRows.Count > 0
            tdbExamples.SelectedRows.RemoveAt(0)
        Loop
        tdbExamples.Row = 0
        tdbExamples.SelectedRows.Add(tdbExamples.Bookmark)
    End Sub

    ''' <summary>
    ''' Sets the counts and labels to zero; the bounds checks in the navigation handlers then block
    ''' any move, while the arrays and chart are left as they are.
    ''' </summary>
    Public Sub Reset()
        mnCurrentExample = 0
        mnNumExamples = 0
        lblExampleNr.Text = "0 / 0"
        lblDescription.Text = "Example Patterns"
    End Sub
    ''' <summary>
    ''' Set while ShowCurrentExample runs so a nested call returns at once; the early exit happens
    ''' before the Try, so a nested call never clears the outer call's flag.
    ''' </summary>
    Private mbInShowCurrentExample As Boolean
    ''' <summary>
    ''' Updates the counter label and draws the example at the given array index, with its right
    ''' edge BARSFUTURE bars after the example's end.
    ''' </summary>
    Friend Sub ShowCurrentExample(ByVal lCurrentExample As Integer)
        Dim sProcName As String = String.Empty
        Dim oChart As IOTGraph
        Dim dRightDate As Date
        Dim oTP As INSTradePeriodPC

        If mbInShowCurrentExample Then Exit Sub
        Try
            mbInShowCurrentExample = True

            ' Out-of-range indexes, including any index when there are no examples, do nothing;
            ' the Finally still clears the flag.
            If lCurrentExample < 0 Or lCurrentExample >= mnNumExamples Then Exit Sub
            lblExampleNr.Text = CStr(1 + lCurrentExample) & " / " & CStr(mnNumExamples)
            lblExampleNr.Refresh()

            tdbExamples.Refresh()

            oTP = CProfile.GetDefaultTP(mnPeriodicity, mnCompression)
            ' The right edge is counted in bars of the default trade period for the current
            ' periodicity and compression, not in calendar days.
            dRightDate = oTP.DateBarsAfter(madEndDate(lCurrentExample), BARSFUTURE)

            oChart = moChart

            If Len(moChart.SymbolInfo.sSymbol) <> 0 Then
                oChart.Terminate()
            End If
            ShowChart(masSymbol(lCurrentExample), masCountry(lCurrentExample), masExchange(lCurrentExample), manSymbolType(lCurrentExample), _
                      dRightDate, madStartDate(lCurrentExample), madEndDate(lCurrentExample), masKeys(lCurrentExample))
        Catch exception As Exception When FilterNativeException(GetExceptionPointers, sProcName)
            LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, True)
        Finally
            mbInShowCurrentExample = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new symbol, clears the old one, sets the bar count and right date, loads the symbol
    ''' into the chart and then plots the chosen pattern between its start and break dates.
    ''' </summary>
    Private Sub ShowChart(ByVal sSymbol As String, _
                          ByVal sCountry As String, _
                          ByVal sExchange As String, _
                          ByVal nSymbolType As enuSymbolType, _
                          ByVal dRightDate As Date, _
                          ByVal dStartDate As Date, ByVal dBreakDate As Date, _
                          ByVal sKey As String)
        Dim oSymbol As INSSymbol

        oSymbol = New CSymbol

        goMouse.Busy()

        oSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType, "frmPatternExamples.ShowChart")
        lblSymbol.Text = sSymbol

        ' SetupSymbol(Nothing) runs Destruct, which sets moSymbol to Nothing, so after this block
        ' moSymbol is always Nothing; SetChartRightDate therefore takes its plain-date branch and
        ' the check below always loads oSymbol.
        If Not moSymbol Is Nothing Then
            SetupSymbol(Nothing)
        End If
        ' These settings go to the chart that Destruct left behind; the later SetupSymbol call
        ' keeps that chart because Destruct returns early once moSymbol is Nothing.
        If Not moChart.AutoScale Then
            moChart.ResetAdjustedScales(True, True)
        End If
        moChart.SignalsVisible = False
        moChart.NumRec = mnNumBars
        SetChartRightDate(dRightDate)
        moGDI.Render()
        If moSymbol Is Nothing Then
            SetupSymbol(oSymbol)
        End If

        moChart.LockTimeframeVisible = False
        moChart.LockSymbolVisible = False
        moChart.LockSynchronizationVisible = False

        ' Uses the pattern ID stored on the form and the example's key, so the pattern fields must
        ' match the examples already loaded.
        moChart.PlotSpecificPattern(dStartDate, dBreakDate, msPatternID, sKey)
        moChart.ApplyTemplate(True, True, CChartTemplate.enuTemplateUpdate.enuAll)

        goMouse.Done()
    End Sub

    ''' <summary>
    ''' For daily and longer periods the date is moved to 23:59, so an end time of 14:30 becomes
    ''' 23:59 on the same day and that day's bar is included.
    ''' </summary>
    Private Sub SetChartRightDate(ByVal dDate As Date)
        If Not CPeriod.IsIntradayPeriodicity(mnPeriodicity) Then
            dDate = dDate.Date.AddHours(23).AddMinutes(59)
        End If

        ' With a symbol loaded and a valid timeframe, the date one second later is rounded to a
        ' trade date of the default trade period; otherwise the date is used unchanged.
        If Not (moSymbol Is Nothing) And (mnPeriodicity <> enuPeriodicity.enuPeriodInvalid) And (mnCompression <> 0) Then
            moChart.RightDate = CProfile.GetDefaultTP(mnPeriodicity, mnCompression).MakeTradeDate(dDate.AddSeconds(1))
        Else
            moChart.RightDate = dDate
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no symbol is loaded; otherwise it removes the data from the chart,
    ''' disposes the symbol, stops the chart and drawing surface, and creates new ones that keep the
    ''' template, locks and sync index.
    ''' </summary>
    Public Sub Destruct()
        If moSymbol Is Nothing Then
            Exit Sub
        End If

        Dim bSymLock As Boolean
        Dim bTFLock As Boolean
        Dim nSyncIndex As Integer
        Dim oTemplate As CChartTemplate

        ' Passing Nothing for data, provider and analysis removes them from the chart before it is
        ' stopped.
        moChart.Initialize(Nothing, Nothing, Nothing, moChart.SymbolInfo, moChart.SymbolInfoPureSymbol, mnPeriodicity, mnCompression)

        oTemplate = moChart.Template
        nSyncIndex = moChart.SynchronizationIndex
        bSymLock = moChart.LockSymbol
        bTFLock = moChart.LockTimeFrame

        If Not (moSymbol Is Nothing) Then
            moSymbol.Dispose()
        End If

        moSymbol = Nothing

        moChart.Terminate()
        moChart = Nothing

        moGDI.Terminate()
        moGDI = New CGDIPlus
        ' The new chart is not yet on the drawing surface; StartPCD adds it because its Key is
        ' still empty.
        moChart = New CChart
        moChart.Template = oTemplate
        moChart.LockSymbol = bSymLock
        moChart.LockTimeFrame = bTFLock
        moChart.SynchronizationIndex = nSyncIndex
        moChart.LockTimeframeVisible = False
        moChart.LockSymbolVisible = False
        moChart.LockSynchronizationVisible = False
        moChart.GroupLockVisible = False


        ' Releases the analysis and data references last and clears the fields, so SetupSymbol's
        ' later release checks find nothing to free.
        If Not (moAnalysis Is Nothing) Then
            goAnalyzeServer.FreeReference(moAnalysis, Nothing)
            moAnalysis = Nothing
        End If

        If Not (moData Is Nothing) Then
            goDataServer.FreeReference(moData, Nothing)
            moData = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Connects the chart to the loaded symbol's data under the group "PatternExamples"; the chart
    ''' is hidden while it is set up and shown at the end.
    ''' </summary>
    Private Sub StartPCD(ByVal oData As CRTData)
        Dim oChart As IOTGraph
        Dim oGDI As IOTGraphManager
        Dim tPureSymbol As tSymbol

        If moSymbol Is Nothing Then
            Exit Sub
        End If

        tPureSymbol.sSymbol = moSymbol.Symbol
        tPureSymbol.sCountry = moSymbol.Country
        tPureSymbol.sExchange = moSymbol.Exchange
        tPureSymbol.nSymbolType = moSymbol.SymbolType
        tPureSymbol.sGroup = "PatternExamples"

        moChart.Visible = False

        oChart = moChart
        moChart.Move(0, 0, picChart.Width, picChart.Height)
        ' A new chart has no Key yet, so it is set up with the data and added to the drawing
        ' surface; a chart already added is stopped and set up again without the data object.
        If Len(moChart.Key) = 0 Then
            moChart.Initialize(oData, moDP, moAnalysis, tPureSymbol, tPureSymbol, mnPeriodicity, mnCompression)
            oGDI = moGDI
            oGDI.AddGraph(moChart, enuPCDChartZone.enuChartZoneNone)
        Else
            oChart.Terminate()
            moChart.Initialize(Nothing, moDP, moAnalysis, tPureSymbol, tPureSymbol, mnPeriodicity, mnCompression)
        End If

        moChart.TitlebarVisible = False
        moChart.GroupLockVisible = False

        moChart.ResetAdjustedScales(True, True)
        moChart.HistoryBarVisible = False
        moChart.HistoryBarDate = goGlobals.OT_Now
        ' Debug mode comes from the ini key Global/PCDDebug and defaults to False.
        moChart.DebugMode = goGlobals.goIni.LoadData("Global", "PCDDebug", False)
        moChart.Visible = True
    End Sub

    ''' <summary>
    ''' Always tears down the current chart and starts a new drawing surface on picChart; a Nothing
    ''' or empty symbol leaves the chart empty, otherwise the symbol's data and analysis are loaded
    ''' and attached.
    ''' </summary>
    Private Sub SetupSymbol(ByVal oSymbol As INSSymbol)
        Destruct()
        moGDI = New CGDIPlus
        moGDI.Initialize(Me.picChart)

        If oSymbol Is Nothing Then
            Exit Sub
        End If

        If Len(oSymbol.Symbol) = 0 Then
            Exit Sub
        End If

        If Not moSymbol Is Nothing Then
            moSymbol.Dispose()
        End If
        moSymbol = oSymbol

        moGDI.Render()

        If Not (moData Is Nothing) Then
            goDataServer.FreeReference(moData, Nothing)
        End If
        moData = goDataServer.GetReference(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, Nothing)
        ' The cast requires the symbol to be a CSymbol, which ShowChart always supplies.
        moData.LoadData(CType(oSymbol, CSymbol).PathName, CType(oSymbol, CSymbol).PathIndex)
        moDP = moData.DPObject(mnPeriodicity, mnCompression)

        If Not (moAnalysis Is Nothing) Then
            goAnalyzeServer.FreeReference(moAnalysis, Nothing)
        End If
        moAnalysis = goAnalyzeServer.GetReference(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, Nothing)

        StartPCD(moData)
        ' Applies every template part except the main graph, which StartPCD has already set up.
        moChart.ApplyTemplate(False, False, (CChartTemplate.enuTemplateUpdate.enuAll And Not CChartTemplate.enuTemplateUpdate.enuMainGraph))

        moGDI.Render()
    End Sub

    ''' <summary>
    ''' Sets the translated title, button text and tooltips for the current language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Pattern Examples")
        cmdDefinition.Text = TL("Definition")
        ToolTip1.SetToolTip(cmdBack, TL("Show the previous example."))
        ToolTip1.SetToolTip(cmdForward, TL("Show the next example."))
        ToolTip1.SetToolTip(cmdDefinition, TL("Show more information about this pattern."))
    End Sub

End Class
