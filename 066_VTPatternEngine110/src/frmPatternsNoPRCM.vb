' A settings dialog that shows four chart pattern entries and several display options, and writes
' the user's pattern choices straight back into the caller's array as they are made. Initialize
' must run before the form is shown. It finds the candle, Fibonacci, support/resistance and
' trendline entries by UniqueID, keeps their indexes, and fills the controls while mbInit holds
' back UpdateData. It then raises an error if any of the four entries is missing. After that,
' every pattern control change runs UpdateData, which rewrites term bit masks and enabled flags in
' place. Settings that are not held in the array go back to the caller through GetDisplaySettings,
' and the Closing handler keeps the form open until the right-edge text is numeric and at least 1.
Imports ZenveLor

Friend Class frmPatternsNoPRCM
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' True only while Initialize is setting controls. Each of those assignments raises
    ''' CheckedChanged, and without this flag UpdateData would overwrite the array from a form that
    ''' is only partly filled.
    ''' </summary>
    Private mbInit As Boolean
    Private msSettingsPath As String
    ''' <summary>
    ''' This refers to the caller's own array, since arrays are reference types. UpdateData's writes
    ''' are therefore seen by the caller without any copy back.
    ''' </summary>
    Private matPatterns() As CPatternSettings
    ''' <summary>
    ''' Each of these four fields holds the index into matPatterns of its pattern entry. The value
    ''' -1 means the entry was not found, and Initialize raises an error if any of them is still -1
    ''' once its scan is done.
    ''' </summary>
    Private mnCandles As Integer = -1
    Private mnTrendLines As Integer = -1
    Private mnSupportResistance As Integer = -1
    Private mnFibonacci As Integer = -1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

    End Sub
    Private Sub cmdChangeTextColor_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdChangeTextColor.Click
        Dim sMsg As String = String.Empty

        Try

            Dim dlgResult As System.Windows.Forms.DialogResult

            ' The dialog is seeded with the current color so that Cancel leaves it as it was. The
            ' label's BackColor is the only place the chosen color is kept, and GetDisplaySettings
            ' reads it from there.
            dlgColor.Color = lblAssistantTextColor.BackColor
            dlgResult = dlgColor.ShowDialog(Me)

            If dlgResult = DialogResult.OK Then
                lblAssistantTextColor.BackColor = dlgColor.Color
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' The three pivot boxes act like radio buttons that can also all be off. Checking one clears
    ''' the other two, which raises their handlers with Checked False. Those handlers then do
    ''' nothing, so the events do not keep calling each other.
    ''' </summary>
    Private Sub chkPivotsST_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPivotsST.CheckedChanged
        Dim sMsg As String = String.Empty

        Try
            If chkPivotsST.Checked Then
                chkPivotsMT.Checked = False
                chkPivotsLT.Checked = False
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try

    End Sub
    ''' <summary>
    ''' Same exclusive rule as the short-term handler: medium clears short and long.
    ''' </summary>
    Private Sub chkPivotsMT_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPivotsMT.CheckedChanged
        Dim sMsg As String = String.Empty

        Try
            If chkPivotsMT.Checked Then
                chkPivotsST.Checked = False
                chkPivotsLT.Checked = False
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same exclusive rule: long clears short and medium.
    ''' </summary>
    Private Sub chkPivotsLT_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkPivotsLT.CheckedChanged
        Dim sMsg As String = String.Empty

        Try
            If chkPivotsLT.Checked Then
                chkPivotsST.Checked = False
                chkPivotsMT.Checked = False
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try

    End Sub

    Friend Overloads Sub Initialize(ByVal sSettingsPath As String, ByVal atPatterns() As CPatternSettings, _
                           ByVal nAssistantVisibility As CPatternPlotManager.enuPatternVisibility, ByVal nPatternVisibility As CPatternPlotManager.enuPatternVisibility, _
                           ByVal nRightEdge As Integer, ByVal nPivotTerm As ZenveLor.enuTerm, ByVal bDisplayForming As Boolean, _
                           ByVal nAssistantTextColor As Integer, _
                           ByVal bFibonacciST As Boolean, ByVal bFibonacciMT As Boolean, ByVal bFibonacciLT As Boolean)

        matPatterns = atPatterns
        msSettingsPath = sSettingsPath

        Dim i As Integer

        ' This is set before any control is touched, so the events raised by the assignments below
        ' skip UpdateData.
        mbInit = True

        'Check out existing patterns
        For i = 0 To atPatterns.Length - 1
            'Candles
            If StrComp(atPatterns(i).Pattern.UniqueID, "CPatternCandle", vbTextCompare) = 0 Then
                ' UniqueID is compared without regard to case. If the same ID appears twice, the
                ' later index wins. Candles map only to the All/None option pair; their term is
                ' not shown, because UpdateData always writes SML for them.
                mnCandles = i
                If atPatterns(i).bEnabled Then
                    optCandlesAll.Checked = True
                Else
                    optCandlesNone.Checked = True
                End If
                'Fibonacci
            ElseIf StrComp(atPatterns(i).Pattern.UniqueID, "CPatternFibonacci", vbTextCompare) = 0 Then
                mnFibonacci = i
                If atPatterns(i).bEnabled Then
                    ' Each term box reflects one bit of the mask. For example, a mask with the
                    ' Short and Long bits set checks Short and Long and leaves Medium unchecked.
                    ' For a disabled entry the boxes are not touched at all.
                    chkFibonacciShort.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) <> 0
                    chkFibonacciMedium.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) <> 0
                    chkFibonacciLong.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) <> 0
                End If
                'Support/Resistance
            ElseIf StrComp(atPatterns(i).Pattern.UniqueID, "CPatternSupportResistance", vbTextCompare) = 0 Then
                mnSupportResistance = i
                If atPatterns(i).bEnabled Then
                    chkSupportShort.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) <> 0
                    chkSupportMedium.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) <> 0
                    chkSupportLong.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) <> 0
                End If
                'Trendlines
            ElseIf StrComp(atPatterns(i).Pattern.UniqueID, "CPatternTrendlines", vbTextCompare) = 0 Then
                mnTrendLines = i
                If atPatterns(i).bEnabled Then
                    chkTrendLineShort.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) <> 0
                    chkTrendLineMedium.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) <> 0
                    chkTrendLineLong.Checked = (atPatterns(i).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) <> 0
                End If
            End If
        Next i

        'Pivot Points
        Select Case nPivotTerm
            ' Checking one box here also clears the other two through the exclusive handlers. Any
            ' other term, including none, leaves all three cleared.
            Case ZenveLor.enuTerm.enuTermShort
                chkPivotsST.Checked = True
            Case ZenveLor.enuTerm.enuTermMedium
                chkPivotsMT.Checked = True
            Case ZenveLor.enuTerm.enuTermLong
                chkPivotsLT.Checked = True
            Case Else
                chkPivotsST.Checked = False
                chkPivotsMT.Checked = False
                chkPivotsLT.Checked = False
        End Select

        'Assistant & pattern display
        chkShowTags.Checked = nAssistantVisibility <> CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone

        ' The count is shown as plain text. It is checked only when the form closes, and
        ' GetDisplaySettings parses it again.
        txtRightEdge.Text = nRightEdge.ToString
        chkDisplayForming.Checked = bDisplayForming

        ' FromWin32 reads the integer as a Win32 COLORREF, laid out as 0x00BBGGRR. For example,
        ' 255 becomes pure red. GetDisplaySettings uses ToWin32 to turn the color back into the
        ' same format.
        lblAssistantTextColor.BackColor = System.Drawing.ColorTranslator.FromWin32(nAssistantTextColor)

        'FIBONACCI INDI
        chkFibST.Checked = bFibonacciST
        chkFibMT.Checked = bFibonacciMT
        chkFibLT.Checked = bFibonacciLT


        ' It is cleared only after every control is set. From here on, user edits reach
        ' UpdateData. The array itself stays unchanged until the first edit.
        mbInit = False

        ' This check runs after the controls are filled, so the entries that were found are
        ' already shown when the error is raised to the caller.
        If mnCandles < 0 Or mnFibonacci < 0 Or mnSupportResistance < 0 Or mnTrendLines < 0 Then
            Err.Raise(-1, "frmPatternsNoPRCM.Initialize", "Not all assistants were found!")
        End If
    End Sub

    ''' <summary>
    ''' Reads the display options back from the controls into the caller's variables, normally after
    ''' the form has closed. Any visibility other than None checks Show Tags in Initialize, but a
    ''' checked box always comes back as RightEdge, so other values do not survive a round trip.
    ''' </summary>
    Friend Sub GetDisplaySettings(ByRef nAssistantVisibility As CPatternPlotManager.enuPatternVisibility, ByRef nRightEdge As Integer, ByRef nPivotTerm As ZenveLor.enuTerm, ByRef bDisplayForming As Boolean, ByRef nAssistantTextColor As Integer, _
                                  ByRef bFibonacciST As Boolean, ByRef bFibonacciMT As Boolean, ByRef bFibonacciLT As Boolean)


        'Assistant & pattern display
        nAssistantVisibility = IIf(chkShowTags.Checked, CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge, CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityNone)

        'Pivots
        Select Case True
            ' The first checked box wins, in the order short, medium, long. The exclusive handlers
            ' normally leave at most one checked, and none checked gives enuTermNone.
            Case chkPivotsST.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermShort
            Case chkPivotsMT.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermMedium
            Case chkPivotsLT.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermLong
            Case Else
                nPivotTerm = ZenveLor.enuTerm.enuTermNone
        End Select

        'Right edge
        If IsNumeric(txtRightEdge.Text) Then
            ' If the text is not numeric or is below 1, nRightEdge keeps whatever value the caller
            ' passed in. CInt rounds halves to even, so "2.5" gives 2 and "5" gives 5.
            If CInt(txtRightEdge.Text) >= 1 Then
                nRightEdge = CInt(txtRightEdge.Text)
            End If
        End If

        'Display forming
        bDisplayForming = chkDisplayForming.Checked

        'Assistant Text Color
        nAssistantTextColor = System.Drawing.ColorTranslator.ToWin32(lblAssistantTextColor.BackColor)

        'Fibonacci Indicators
        bFibonacciST = chkFibST.Checked
        bFibonacciMT = chkFibMT.Checked
        bFibonacciLT = chkFibLT.Checked


    End Sub

    ''' <summary>
    ''' Rebuilds all four pattern entries from the current controls, whichever control changed. It
    ''' relies on Initialize having set every index first. The whole rewrite is skipped while mbInit
    ''' is set.
    ''' </summary>
    Private Sub UpdateData()

        If mbInit Then Exit Sub

        'Candles
        matPatterns(mnCandles).nPatternTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermSML
        ' Candles always get the full short, medium and long mask. Only the All option decides
        ' whether they are enabled.
        matPatterns(mnCandles).bEnabled = optCandlesAll.Checked

        'Fibonacci
        matPatterns(mnFibonacci).nPatternTerm = IIf(chkFibonacciShort.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermShort, 0) _
          Or IIf(chkFibonacciMedium.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermMedium, 0) _
          Or IIf(chkFibonacciLong.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermLong, 0)
        ' The entry is enabled only if at least one term bit is set. For example, with Short and
        ' Long checked the mask is Short Or Long, which ANDed with SML is non-zero, so the entry
        ' is enabled. With nothing checked the mask is 0 and the entry is disabled.
        matPatterns(mnFibonacci).bEnabled = (matPatterns(mnFibonacci).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermSML) <> 0

        'Support/Resistance
        matPatterns(mnSupportResistance).nPatternTerm = IIf(chkSupportShort.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermShort, 0) _
          Or IIf(chkSupportMedium.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermMedium, 0) _
          Or IIf(chkSupportLong.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermLong, 0)
        ' Same rule as Fibonacci: the entry is enabled only when some term box is checked.
        matPatterns(mnSupportResistance).bEnabled = (matPatterns(mnSupportResistance).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermSML) <> 0

        'TrendLines
        matPatterns(mnTrendLines).nPatternTerm = IIf(chkTrendLineShort.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermShort, 0) _
          Or IIf(chkTrendLineMedium.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermMedium, 0) _
          Or IIf(chkTrendLineLong.Checked, CPatternPlotManager.enuPatternTerm.enuPatternTermLong, 0)
        ' Same rule for trendlines. This step runs last, but all four entries are already
        ' consistent with the controls by then.
        matPatterns(mnTrendLines).bEnabled = (matPatterns(mnTrendLines).nPatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermSML) <> 0

    End Sub

    ''' <summary>
    ''' One handler serves every pattern control. Switching the candle options raises two events,
    ''' one for the box being unchecked and one for the box being checked, and both run the same
    ''' full rewrite with the same result.
    ''' </summary>
    Private Sub Control_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCandlesAll.CheckedChanged, optCandlesNone.CheckedChanged, chkTrendLineShort.CheckedChanged, chkTrendLineMedium.CheckedChanged, chkTrendLineLong.CheckedChanged, chkSupportLong.CheckedChanged, chkSupportMedium.CheckedChanged, chkSupportShort.CheckedChanged, chkFibonacciLong.CheckedChanged, chkFibonacciMedium.CheckedChanged, chkFibonacciShort.CheckedChanged
        Dim sMsg As String = String.Empty

        Try

            UpdateData()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Dim sMsg As String = String.Empty

        Try

            ' Close raises the Closing event, whose handler may cancel it if the right-edge text
            ' is invalid.
            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try


    End Sub


    ''' <summary>
    ''' Runs however the form is closed. Setting e.Cancel keeps the form open until the right-edge
    ''' text is numeric and converts to at least 1. This matches the range GetDisplaySettings
    ''' accepts.
    ''' </summary>
    Private Sub frmPatternsNoPRCM_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim sMsg As String = String.Empty

        Try

            If Not IsNumeric(txtRightEdge.Text) Then
                MsgBox(TL("The right edge tolerance needs to be a numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid right edge tolerance value"))
                e.Cancel = True
                Exit Sub
            Else
                ' A numeric but fractional value is rounded by CInt first. For example, "0.4"
                ' gives 0 and is rejected, while "0.6" gives 1 and is accepted.
                If CInt(txtRightEdge.Text) < 1 Then
                    MsgBox(TL("The right edge tolerance needs to be a positive value!"), MsgBoxStyle.Exclamation, TL("Invalid right edge tolerance value"))
                    e.Cancel = True
                    Exit Sub
                End If
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Overrides the base form's translation hook so every caption and tooltip goes through TL. An
    ''' ampersand marks an access key, and a doubled ampersand shows a single literal one.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Edit Pattern Settings")

        cmdClose.Text = TL("&Close")

        fraTrendLines.Text = TL("Trend Lines")
        chkTrendLineShort.Text = TL("Short")
        chkTrendLineMedium.Text = TL("Medium")
        chkTrendLineLong.Text = TL("Long")

        fraSupport.Text = TL("Support/Resistance Lines")
        chkSupportShort.Text = TL("Short")
        chkSupportMedium.Text = TL("Medium")
        chkSupportLong.Text = TL("Long")

        fraFibonacci.Text = TL("Fibonacci Retracements")
        chkFibonacciShort.Text = TL("Short")
        chkFibonacciMedium.Text = TL("Medium")
        chkFibonacciLong.Text = TL("Long")

        fraCandles.Text = TL("Candles")
        optCandlesNone.Text = TL("&None")
        optCandlesAll.Text = TL("&All")

        fraPivots.Text = TL("Pivot Points")

        fraAssistantDisplay.Text = TL("Assistant Display Settings")
        chkShowTags.Text = TL("&Show Assistant Tags")
        lblAssistantText.Text = TL("Assistant Text Color:")
        cmdChangeTextColor.Text = TL("&Change..")

        fraFibonacciIndi.Text = TL("Fibonacci Indicators")
        ' The three Fibonacci indicator captions are set on one line using colon separators. Their
        ' access keys differ from the Short, Medium and Long boxes above.
        chkFibST.Text = TL("S&hort") : chkFibMT.Text = TL("M&edium") : chkFibLT.Text = TL("L&ong")

        fraRightEdge.Text = TL("Focus List && Charts Display Tolerance")
        lblRightEdge.Text = TL("Display Patterns Found Within Last:")
        lblDisplayBars.Text = TL("bars")
        chkDisplayForming.Text = TL("&Display Forming Patterns")

        ToolTip1.SetToolTip(cmdClose, TL("Close the form"))
        ToolTip1.SetToolTip(chkTrendLineShort, TL("Display short term trendlines."))
        ToolTip1.SetToolTip(chkTrendLineMedium, TL("Display medium term trendlines."))
        ToolTip1.SetToolTip(chkTrendLineLong, TL("Display long term trendlines."))
        ToolTip1.SetToolTip(chkSupportShort, TL("Display short term support/resistance lines."))
        ToolTip1.SetToolTip(chkSupportMedium, TL("Display medium term support/resistance lines."))
        ToolTip1.SetToolTip(chkSupportLong, TL("Display long term support/resistance lines."))
        ToolTip1.SetToolTip(chkFibonacciShort, TL("Display short term Fibonacci retracements."))
        ToolTip1.SetToolTip(chkFibonacciMedium, TL("Display medium term Fibonacci retracements."))
        ToolTip1.SetToolTip(chkFibonacciLong, TL("Display long term Fibonacci retracements."))
        ToolTip1.SetToolTip(optCandlesNone, TL("Don't display candles."))
        ToolTip1.SetToolTip(optCandlesAll, TL("Display all candles."))
        ToolTip1.SetToolTip(chkShowTags, TL("Show Assistant Tags."))
        ToolTip1.SetToolTip(lblAssistantTextColor, TL("Color of assistant text."))
        ToolTip1.SetToolTip(chkPivotsST, TL("Display short term pivots in all charts."))
        ToolTip1.SetToolTip(chkPivotsMT, TL("Display medium term pivots in all charts."))
        ToolTip1.SetToolTip(chkPivotsLT, TL("Display long term pivots in all charts."))
        ToolTip1.SetToolTip(chkFibST, TL("Turn on\off Fibonacci short term indicator."))
        ToolTip1.SetToolTip(chkFibMT, TL("Turn on\off Fibonacci medium term indicator."))
        ToolTip1.SetToolTip(chkFibLT, TL("Turn on\off Fibonacci long term indicator."))

    End Sub


End Class
