' Shows and edits the pattern display settings: which patterns and tags are shown, pivot term,
' Fibonacci terms, assistant text color, bars to analyze and the right-edge tolerance. The caller
' first calls Initialize with an ini path, its array of CPatternSettings and the current values.
' Initialize fills the controls and a grid bound to a DataTable built from that array. Grid edits
' are written straight back into the same array, and the term and strength sub-dialogs write into
' it as well. On closing, the right-edge text is checked and the grid layout and form position are
' saved to the ini file; the caller then reads the chosen values through GetDisplaySettings.
Imports System.ComponentModel
Imports VTStops110.frmStops
Imports VTPatternEngine110.CPatternPlotManager

Friend Class frmPatterns
    Inherits ZenveLor.frmBase

#Region "\\\\\\\\\ VelmeVik Form - Do Not Modify With Code! /////////"

    ''' <summary>
    ''' The icon is loaded from Bitmaps\VelmeVik.ico under the application path each time the form
    ''' is constructed, after the designer has created the controls.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

#End Region

#Region "Class Variables"

    ''' <summary>
    ''' Guard flag read by UpdatePatternsTab; while True, grid edits are not copied back into
    ''' matPatterns.
    ''' </summary>
    Private mbInit As Boolean

    ''' <summary>
    ''' Ini path kept from Initialize so that the Closing handler and the strength dialog use the
    ''' same settings file.
    ''' </summary>
    Private msSettingsPath As String
    ''' <summary>
    ''' Wrapper around tdbPatterns created in InitPatternsGrid; declared WithEvents so its
    ''' SelectionChanged event can keep the Edit button in step with the selection.
    ''' </summary>
    Private WithEvents moGridPatterns As VelnoMex.CGrid

    ''' <summary>
    ''' Table the grid is bound to, rebuilt from scratch by DisplayDataInGrid; its Index column
    ''' holds each row's position in matPatterns.
    ''' </summary>
    Private mdtPatterns As DataTable
    ''' <summary>
    ''' The array passed to Initialize is assigned here, not copied, so every element write in this
    ''' form lands in the caller's array.
    ''' </summary>
    Private matPatterns() As CPatternSettings

#End Region

#Region "Class Methods"

    ''' <summary>
    ''' The dialog is seeded with the label's current color, so opening and cancelling leaves the
    ''' setting as it was; the label's BackColor is where the chosen color is kept until
    ''' GetDisplaySettings reads it.
    ''' </summary>
    Private Sub cmdChangeTextColor_Click(sender As Object, e As EventArgs) Handles cmdChangeTextColor.Click

        Dim sNativeStack As String = String.Empty

        Try

            dlgColor.Color = lblAssistantTextColor.BackColor
            Dim nDialogResult As System.Windows.Forms.DialogResult = dlgColor.ShowDialog(Me)

            ' Change color only when user clicks on OK, and ignore when user clicked cancel.
            If nDialogResult = System.Windows.Forms.DialogResult.OK Then
                lblAssistantTextColor.BackColor = dlgColor.Color
            End If
        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' This branch runs only when FilterNativeException returns True; any other exception
            ' passes up to the caller. The logged text joins the managed stack trace with
            ' sNativeStack, which the filter was given. Every handler in this form uses the same
            ' pattern.
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' The three pivot boxes act as a group of at most one: checking one clears the other two, and
    ''' unchecking leaves all three clear, which GetDisplaySettings reports as no pivot term.
    ''' Clearing the others raises their CheckedChanged too, but their Checked is now False, so they
    ''' do nothing further.
    ''' </summary>
    Private Sub chkPivotsST_CheckedChanged(sender As Object, e As EventArgs) Handles chkPivotsST.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            If chkPivotsST.Checked Then
                chkPivotsMT.Checked = False
                chkPivotsLT.Checked = False
            End If

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same rule as the short-term box: a checked medium-term box clears the short and long boxes.
    ''' </summary>
    Private Sub chkPivotsMT_CheckedChanged(sender As Object, e As EventArgs) Handles chkPivotsMT.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            If chkPivotsMT.Checked Then
                chkPivotsST.Checked = False
                chkPivotsLT.Checked = False
            End If

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same rule as the short-term box: a checked long-term box clears the short and medium boxes.
    ''' </summary>
    Private Sub chkPivotsLT_CheckedChanged(sender As Object, e As EventArgs) Handles chkPivotsLT.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            If chkPivotsLT.Checked Then
                chkPivotsST.Checked = False
                chkPivotsMT.Checked = False
            End If

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Dim sNativeStack As String = String.Empty

        Try

            ' Close raises the Closing handler below, which can cancel it and keep the form open.
            Me.Close()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Validates the right-edge tolerance before the form is allowed to close. Setting e.Cancel
    ''' keeps the dialog open, so the layout and position are saved only when the text passes. For
    ''' example, "abc" fails the numeric check, "0" fails the positive check and "5" passes.
    ''' </summary>
    Private Sub frmPatterns_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing

        Dim sNativeStack As String = String.Empty

        Try

            If Not IsNumeric(txtRightEdge.Text) Then
                MsgBox(ZenveLor.modLocalize.TL("The right edge tolerance needs to be a numeric value!"), MsgBoxStyle.Exclamation,
                        ZenveLor.modLocalize.TL("Invalid right edge tolerance value"))
                e.Cancel = True
                Exit Sub
            ElseIf CInt(txtRightEdge.Text) < 1 Then
                MsgBox(ZenveLor.modLocalize.TL("The right edge tolerance needs to be a positive value!"), MsgBoxStyle.Exclamation,
                        ZenveLor.modLocalize.TL("Invalid right edge tolerance value"))
                e.Cancel = True
                Exit Sub
            End If

            ' Grid layout and form position go to the same ini file that InitPatternsGrid and
            ' Initialize read them from, so the next open restores them.
            Dim oIni As New VelnoMex.CIni(msSettingsPath, "Ini")
            VelnoMex.CGrid.SaveGrid(oIni, tdbPatterns)
            oIni.SaveFormPosition(Me)
            oIni.Dispose()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' After each committed cell edit, the whole table is copied back into matPatterns, not just
    ''' the changed row.
    ''' </summary>
    Private Sub tdbPatterns_AfterUpdate(sender As Object, e As EventArgs) Handles tdbPatterns.AfterUpdate

        Dim sNativeStack As String = String.Empty

        Try

            UpdatePatternsTab()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub moGridPatterns_SelectionChanged() Handles moGridPatterns.SelectionChanged

        Dim sNativeStack As String = String.Empty

        Try

            ' Editing acts on exactly one pattern, so the button is enabled only for a single
            ' selected row; EditPattern checks the same condition again.
            cmdEditPattern.Enabled = tdbPatterns.SelectedRows.Count = 1

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' All eight visibility option handlers call EnableRightEdge, so the tolerance box follows both
    ''' the pattern group and the tag group whichever option changes.
    ''' </summary>
    Private Sub optPatternVisibilityRightEdge_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optPatternVisibilityRightEdge.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub optPatternVisibilityAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optPatternVisibilityAll.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub optPatternVisibilityMostRecent_CheckedChanged(sender As Object, e As EventArgs) Handles optPatternVisibilityMostRecent.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub optPatternVisibilityNone_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optPatternVisibilityNone.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' The tag options reuse the same check, because the right-edge tolerance applies when either
    ''' group is set to Right Edge Only.
    ''' </summary>
    Private Sub optTagVisibilityAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTagVisibilityAll.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub optTagVisibilityRightEdge_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTagVisibilityRightEdge.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub optTagVisibilityMostRecent_CheckedChanged(sender As Object, e As EventArgs) Handles optTagVisibilityMostRecent.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub optTagVisibilityNone_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optTagVisibilityNone.CheckedChanged

        Dim sNativeStack As String = String.Empty

        Try

            EnableRightEdge()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

#End Region

#Region "Initialization and setting retrieval"

    ''' <summary>
    ''' Must be called before the form is shown. matPatterns has to be set before InitPatternsGrid,
    ''' because the grid is filled from it. Checking an option here raises its CheckedChanged, so
    ''' the tolerance box's enabled state is set as a side effect. A visibility value outside the
    ''' four cases leaves that option group as the designer set it.
    ''' </summary>
    Friend Sub Initialize(ByVal sSettingsPath As String, ByVal atPatterns() As CPatternSettings, ByVal nAssistantVisibility As enuPatternVisibility,
                          ByVal nPatternVisibility As enuPatternVisibility, ByVal nBarsToRun As Integer, ByVal nRightEdge As Integer,
                          ByVal nPivotTerm As ZenveLor.enuTerm, ByVal bDisplayForming As Boolean, ByVal nAssistantTextColor As Integer,
                          ByVal bFibonacciST As Boolean, ByVal bFibonacciMT As Boolean, ByVal bFibonacciLT As Boolean)

        Dim oIni As VelnoMex.CIni


        oIni = New VelnoMex.CIni(sSettingsPath, "Ini")

        'save in member variables
        matPatterns = atPatterns
        msSettingsPath = sSettingsPath

        'load position and size
        Dim oBounds As Rectangle = Screen.GetBounds(Me)
        ' The point and size passed are the top-left corner of the screen holding the form and the
        ' form's current size.
        oIni.RestoreFormPosition(Me, New Point(oBounds.X, oBounds.Y), Me.Size)

        ' Initialize patterns grid.
        InitPatternsGrid(oIni)

        oIni.Dispose()

        'init controls
        Select Case nAssistantVisibility
            Case enuPatternVisibility.enuPatternVisibilityAll
                Me.optTagVisibilityAll.Checked = True
            Case enuPatternVisibility.enuPatternVisibilityRightEdge
                Me.optTagVisibilityRightEdge.Checked = True
            Case enuPatternVisibility.enuPatternVisibilityMostRecent
                Me.optTagVisibilityMostRecent.Checked = True
            Case enuPatternVisibility.enuPatternVisibilityNone
                Me.optTagVisibilityNone.Checked = True
        End Select

        Select Case nPatternVisibility
            Case enuPatternVisibility.enuPatternVisibilityAll
                Me.optPatternVisibilityAll.Checked = True
            Case enuPatternVisibility.enuPatternVisibilityRightEdge
                Me.optPatternVisibilityRightEdge.Checked = True
            Case enuPatternVisibility.enuPatternVisibilityMostRecent
                optPatternVisibilityMostRecent.Checked = True
            Case enuPatternVisibility.enuPatternVisibilityNone
                Me.optPatternVisibilityNone.Checked = True
        End Select

        Select Case nPivotTerm
            Case ZenveLor.enuTerm.enuTermShort
                chkPivotsST.Checked = True
            Case ZenveLor.enuTerm.enuTermMedium
                chkPivotsMT.Checked = True
            Case ZenveLor.enuTerm.enuTermLong
                chkPivotsLT.Checked = True
            ' Any term other than the three named ones clears all the boxes; this includes the -1
            ' that GetDisplaySettings returns when none is checked.
            Case Else
                chkPivotsST.Checked = False
                chkPivotsMT.Checked = False
                chkPivotsLT.Checked = False
        End Select

        ' Both numbers are shown as plain text and parsed again in GetDisplaySettings; the
        ' right-edge text is also validated when the form closes.
        Me.txtBarsToRun.Text = nBarsToRun.ToString
        Me.txtRightEdge.Text = nRightEdge.ToString
        chkDisplayForming.Checked = bDisplayForming

        ' The integer is a Win32 COLORREF with red in the low byte, so 255 shows as pure red;
        ' GetDisplaySettings converts back with ToWin32, so the caller keeps the same integer
        ' format.
        lblAssistantTextColor.BackColor = System.Drawing.ColorTranslator.FromWin32(nAssistantTextColor)

        chkFibST.Checked = bFibonacciST
        chkFibMT.Checked = bFibonacciMT
        chkFibLT.Checked = bFibonacciLT

    End Sub

    ''' <summary>
    ''' Returns every setting through ByRef parameters and is meant to be called after the dialog
    ''' closes. Each Select Case True takes the first checked control in order. If nothing in a
    ''' group is checked, that group falls back to a fixed value: -1 for the pivot term and Right
    ''' Edge for both visibility groups.
    ''' </summary>
    Friend Sub GetDisplaySettings(ByRef nAssistantVisibility As enuPatternVisibility, ByRef nPatternVisibility As enuPatternVisibility,
                                  ByRef nBarsToRun As Integer, ByRef nRightEdge As Integer, ByRef nPivotTerm As ZenveLor.enuTerm,
                                  ByRef bDisplayForming As Boolean, ByRef nAssistantTextColor As Integer, ByRef bFibonacciST As Boolean,
                                  ByRef bFibonacciMT As Boolean, ByRef bFibonacciLT As Boolean)

        Select Case True
            Case chkPivotsST.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermShort
            Case chkPivotsMT.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermMedium
            Case chkPivotsLT.Checked
                nPivotTerm = ZenveLor.enuTerm.enuTermLong
            Case Else
                ' No pivot box is checked, so a value outside the three named terms is returned;
                ' Initialize clears all three boxes when it gets this back.
                nPivotTerm = CType(-1, ZenveLor.enuTerm)
        End Select

        Select Case True
            Case optTagVisibilityAll.Checked
                nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityAll
            Case optTagVisibilityRightEdge.Checked
                nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityRightEdge
            Case optTagVisibilityMostRecent.Checked()
                nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityMostRecent
            Case optTagVisibilityNone.Checked
                nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityNone
            Case Else
                nAssistantVisibility = enuPatternVisibility.enuPatternVisibilityRightEdge
        End Select

        Select Case True
            Case optPatternVisibilityAll.Checked
                nPatternVisibility = enuPatternVisibility.enuPatternVisibilityAll
            Case optPatternVisibilityRightEdge.Checked
                nPatternVisibility = enuPatternVisibility.enuPatternVisibilityRightEdge
            Case optPatternVisibilityMostRecent.Checked
                nPatternVisibility = enuPatternVisibility.enuPatternVisibilityMostRecent
            Case optPatternVisibilityNone.Checked
                nPatternVisibility = enuPatternVisibility.enuPatternVisibilityNone
            Case Else
                nPatternVisibility = enuPatternVisibility.enuPatternVisibilityRightEdge
        End Select

        ' Non-numeric text leaves the caller's value unchanged. Unlike the right edge there is no
        ' lower bound here, so "0" is returned as 0.
        If IsNumeric(txtBarsToRun.Text) Then
            nBarsToRun = CInt(txtBarsToRun.Text)
        End If

        ' AndAlso keeps CInt from running on non-numeric text. Anything below 1 leaves the
        ' caller's value unchanged, which matches the check in the Closing handler.
        If IsNumeric(txtRightEdge.Text) AndAlso CInt(txtRightEdge.Text) >= 1 Then
            nRightEdge = CInt(txtRightEdge.Text)
        End If

        bDisplayForming = chkDisplayForming.Checked

        nAssistantTextColor = System.Drawing.ColorTranslator.ToWin32(lblAssistantTextColor.BackColor)

        bFibonacciST = chkFibST.Checked
        bFibonacciMT = chkFibMT.Checked
        bFibonacciLT = chkFibLT.Checked

    End Sub

#End Region

#Region "TranslateForm"

    ''' <summary>
    ''' Fills in every caption and tooltip through the localization lookup, so each visible string
    ''' passes through TL. In captions a single ampersand marks the access key, and a doubled one
    ''' shows a literal ampersand.
    ''' </summary>
    Protected Overloads Overrides Sub TranslateForm()


        Me.Text = ZenveLor.modLocalize.TL("Edit Pattern Settings")
        cmdEditPattern.Text = ZenveLor.modLocalize.TL("&Edit")
        cmdClose.Text = ZenveLor.modLocalize.TL("&Close")

        fraPatterns.Text = ZenveLor.modLocalize.TL("Patterns to Display")
        optPatternVisibilityAll.Text = ZenveLor.modLocalize.TL("&All")
        optPatternVisibilityRightEdge.Text = ZenveLor.modLocalize.TL("&Right Edge Only")
        optPatternVisibilityMostRecent.Text = ZenveLor.modLocalize.TL("&Most Recent")
        optPatternVisibilityNone.Text = ZenveLor.modLocalize.TL("&None")

        fraTags.Text = ZenveLor.modLocalize.TL("Tags to Display")
        optTagVisibilityAll.Text = ZenveLor.modLocalize.TL("&All")
        optTagVisibilityRightEdge.Text = ZenveLor.modLocalize.TL("&Right Edge Only")
        optTagVisibilityMostRecent.Text = ZenveLor.modLocalize.TL("&Most Recent")
        optTagVisibilityNone.Text = ZenveLor.modLocalize.TL("&None")

        fraAssistantDisplay.Text = ZenveLor.modLocalize.TL("Assistant Display Settings")
        lblAssistantText.Text = ZenveLor.modLocalize.TL("Assistant Text Color:")
        cmdChangeTextColor.Text = ZenveLor.modLocalize.TL("&Change..")

        fraAnalyzeSettings.Text = ZenveLor.modLocalize.TL("Analyze Settings")
        lblNumBarsToAnalyze.Text = ZenveLor.modLocalize.TL("Number of Bars to Analyze:")
        lblAnalyzeBars.Text = ZenveLor.modLocalize.TL("bars")

        ' Here "&&" shows as a literal "&" in the frame caption rather than marking an access key.
        fraRightEdge.Text = ZenveLor.modLocalize.TL("Focus List && Charts Display Tolerance (Right Edge Only)")
        lblRightEdge.Text = ZenveLor.modLocalize.TL("Display Patterns&&Tags Found Within Last:")
        chkDisplayForming.Text = ZenveLor.modLocalize.TL("&Display Forming Patterns")
        lblDisplayBars.Text = ZenveLor.modLocalize.TL("bars")

        fraFibonacci.Text = ZenveLor.modLocalize.TL("Fibonacci Indicators to Display")
        chkFibST.Text = ZenveLor.modLocalize.TL("S&hort")
        chkFibMT.Text = ZenveLor.modLocalize.TL("M&edium")
        chkFibLT.Text = ZenveLor.modLocalize.TL("L&ong")

        ' Tool tip.
        Me.ToolTip1.SetToolTip(cmdEditPattern, ZenveLor.modLocalize.TL("Edit the line styles of the selected pattern"))
        Me.ToolTip1.SetToolTip(cmdClose, ZenveLor.modLocalize.TL("Close the form"))

        ' Pivots.
        Me.ToolTip1.SetToolTip(chkPivotsST, ZenveLor.modLocalize.TL("Display short term pivots in all charts."))
        Me.ToolTip1.SetToolTip(chkPivotsMT, ZenveLor.modLocalize.TL("Display medium term pivots in all charts."))
        Me.ToolTip1.SetToolTip(chkPivotsLT, ZenveLor.modLocalize.TL("Display long term pivots in all charts."))

        ' Patterns & Tags.
        Me.ToolTip1.SetToolTip(optPatternVisibilityAll, ZenveLor.modLocalize.TL("Display all enabled patterns in the chart"))
        Me.ToolTip1.SetToolTip(optPatternVisibilityRightEdge, ZenveLor.modLocalize.TL("Display all patterns within the right edge of the chart."))
        Me.ToolTip1.SetToolTip(optPatternVisibilityMostRecent, ZenveLor.modLocalize.TL("Display the most recent occurrence of the pattern."))
        Me.ToolTip1.SetToolTip(optPatternVisibilityNone, ZenveLor.modLocalize.TL("Display the pattern only, when the mouse hovers over an a tag."))
        Me.ToolTip1.SetToolTip(optTagVisibilityAll, ZenveLor.modLocalize.TL("Display all tags for the enabled patterns in the chart"))
        Me.ToolTip1.SetToolTip(optTagVisibilityRightEdge, ZenveLor.modLocalize.TL("Display all tags within the right edge of the chart."))
        Me.ToolTip1.SetToolTip(optTagVisibilityMostRecent, ZenveLor.modLocalize.TL("Display the tag of the most recent occurrence of the pattern."))
        Me.ToolTip1.SetToolTip(optTagVisibilityNone, ZenveLor.modLocalize.TL("Don't display tags"))

        ' Assistant display.
        Me.ToolTip1.SetToolTip(lblAssistantTextColor, ZenveLor.modLocalize.TL("Color of assistant text."))

        ' Focus list & chart display.
        Me.ToolTip1.SetToolTip(txtRightEdge, ZenveLor.modLocalize.TL("Enter the number of bars, which define the 'right edge'."))
        Me.ToolTip1.SetToolTip(chkDisplayForming, ZenveLor.modLocalize.TL("Check to display forming patterns."))

        ' Fibonacci.
        Me.ToolTip1.SetToolTip(chkFibST, ZenveLor.modLocalize.TL("Turn on\off Fibonacci short term indicator."))
        Me.ToolTip1.SetToolTip(chkFibMT, ZenveLor.modLocalize.TL("Turn on\off Fibonacci medium term indicator."))
        Me.ToolTip1.SetToolTip(chkFibLT, ZenveLor.modLocalize.TL("Turn on\off Fibonacci long term indicator."))

    End Sub

#End Region

#Region "Patterns tab"

    ''' <summary>
    ''' Initialize patterns grid
    ''' </summary>
    ''' <param name="oIni"></param>
    ''' <remarks></remarks>
    Private Sub InitPatternsGrid(ByVal oIni As VelnoMex.CIni)

        ' InitGrid runs before the CGrid wrapper is built. Pattern, Term, ProgID and Index are
        ' locked, so Term can be changed only through EditTerm, and Enabled and FL stay editable
        ' in place.
        VelnoMex.CGrid.InitGrid(tdbPatterns)
        moGridPatterns = New VelnoMex.CGrid(tdbPatterns, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, False)
        tdbPatterns.Splits(0).DisplayColumns("Pattern").Locked = True
        tdbPatterns.Splits(0).DisplayColumns("Term").Locked = True
        tdbPatterns.Splits(0).DisplayColumns("ProgID").Locked = True
        tdbPatterns.Splits(0).DisplayColumns("Index").Locked = True
        tdbPatterns.Splits(0).DisplayColumns("ProgID").Visible = False
        tdbPatterns.Splits(0).DisplayColumns("Index").Visible = False
        tdbPatterns.Splits(0).DisplayColumns("CPRM3").Visible = False

        ' Applies the column layout saved by SaveGrid in the Closing handler, with the integer
        ' array passed alongside for the column widths.
        VelnoMex.CGrid.LoadGrid(oIni, tdbPatterns, New Integer() {50, 200, 50, 50, 0, 0, 0})

        ' Row styles are fetched only when neither authorization flag is set; with Or on two False
        ' values the test inside Not is False, so the branch runs.
        If Not (modMain.goSecurity.AuthorizedPatterns Or modMain.goSecurity.AuthorizedCPRM3) Then
            tdbPatterns.FetchRowStyles = True
        End If

        'add data
        DisplayDataInGrid()

    End Sub

    ''' <summary>
    ''' Rebuilds the bound table from matPatterns, skipping elements whose Pattern.CPRM3 is True,
    ''' and keeps each row's array position in the hidden Index column. For example, if element 2 is
    ''' CPRM3, grid row 2 holds element 3 with Index 3, and later lookups use Index rather than the
    ''' row number.
    ''' </summary>
    Private Sub DisplayDataInGrid()

        Dim nRow As Integer
        Dim nCurrentRow As Integer
        Dim nTerm As CPatternPlotManager.enuPatternTerm
        Dim sTerm As String

        nCurrentRow = -1

        'Save current row index
        If Not mdtPatterns Is Nothing Then
            ' The current row is captured before the old table is disposed and the grid rebound,
            ' so the cursor can be put back afterwards. On the first call there is no table and it
            ' stays -1.
            nCurrentRow = tdbPatterns.Row

            mdtPatterns.Dispose()
        End If

        mdtPatterns = New System.Data.DataTable
        mdtPatterns.Columns.Add("Enabled", System.Type.GetType("System.Boolean"))
        mdtPatterns.Columns.Add("Pattern", System.Type.GetType("System.String"))
        mdtPatterns.Columns.Add("FL", System.Type.GetType("System.Boolean"))
        mdtPatterns.Columns.Add("Term", System.Type.GetType("System.String"))
        mdtPatterns.Columns.Add("ProgID", System.Type.GetType("System.String"))
        mdtPatterns.Columns.Add("Index", System.Type.GetType("System.Int32"))

        mdtPatterns.BeginLoadData()

        For nRow = 0 To matPatterns.Length - 1
            If matPatterns(nRow).Pattern.CPRM3 = False Then

                nTerm = matPatterns(nRow).nPatternTerm

                sTerm = TermToString(nTerm)

                ' The values are in the same order as the Columns.Add calls above: Enabled,
                ' Pattern name, FL, term letters, ProgID, array index.
                mdtPatterns.Rows.Add(matPatterns(nRow).bEnabled, matPatterns(nRow).oPlotInfo.Plottable.Name,
                                matPatterns(nRow).bDisplayInFL, sTerm, matPatterns(nRow).oPlotInfo.ProgID, nRow)
            End If
        Next

        mdtPatterns.EndLoadData()

        ' The third argument keeps the existing column setup, including the locks and hidden
        ' columns set in InitPatternsGrid, instead of generating fresh columns.
        tdbPatterns.SetDataBinding(mdtPatterns, "", True)

        'Set current row index
        If nCurrentRow >= 0 Then
            ' Restores the row index captured before rebinding. The row count is the same on every
            ' call, because it depends only on the CPRM3 flags.
            tdbPatterns.Row = nCurrentRow
        End If

        cmdEditPattern.Enabled = tdbPatterns.SelectedRows.Count = 1

    End Sub

    ''' <summary>
    ''' Copies Enabled, FL and Term from every table row into the matPatterns element named by that
    ''' row's Index column. Term is stored as letters in the table, so StringToTerm turns it back
    ''' into flags.
    ''' </summary>
    Private Sub UpdatePatternsTab()

        If mbInit Then Exit Sub

        ' Busy is paired with Done at the end, so the cursor shows busy only while the rows are
        ' copied.
        ZenveLor.modMain.goMouse.Busy()

        Dim nControlIndex As Integer
        Dim nPatternIndex As Integer

        For nControlIndex = 0 To mdtPatterns.Rows.Count - 1
            nPatternIndex = CInt(mdtPatterns.Rows(nControlIndex).Item("Index"))
            matPatterns(nPatternIndex).bEnabled = CBool(mdtPatterns.Rows(nControlIndex).Item("Enabled"))
            matPatterns(nPatternIndex).bDisplayInFL = CBool(mdtPatterns.Rows(nControlIndex).Item("FL"))
            matPatterns(nPatternIndex).nPatternTerm = StringToTerm(CStr(mdtPatterns.Rows(nControlIndex).Item("Term")))
        Next

        cmdEditPattern.Enabled = tdbPatterns.SelectedRows.Count = 1
        ZenveLor.modMain.goMouse.Done()

    End Sub

    ''' <summary>
    ''' Builds letters from the flag bits, always in the order S, M, L. For example, short together
    ''' with long gives "SL", all three give "SML", and a value with none of the three bits gives
    ''' "(none)".
    ''' </summary>
    Private Function TermToString(ByVal nTerm As CPatternPlotManager.enuPatternTerm) As String

        Dim sTerm As String

        sTerm = ""

        If (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) = CPatternPlotManager.enuPatternTerm.enuPatternTermShort Then
            sTerm = sTerm & "S"
        End If

        If (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium Then
            sTerm = sTerm & "M"
        End If

        If (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) = CPatternPlotManager.enuPatternTerm.enuPatternTermLong Then
            sTerm = sTerm & "L"
        End If

        If sTerm.Length = 0 Then
            sTerm = "(none)"
        End If

        TermToString = sTerm

    End Function

    ''' <summary>
    ''' Inverts TermToString by trying each value from enuPatternTermOff up through 7 and returning
    ''' the first one whose text matches, ignoring case. So "sl" returns the short-plus-long value,
    ''' and text that matches nothing returns enuPatternTermSML.
    ''' </summary>
    Private Function StringToTerm(ByVal sTerm As String) As CPatternPlotManager.enuPatternTerm

        Dim nTerm As CPatternPlotManager.enuPatternTerm

        nTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff

        Do
            If StrComp(TermToString(nTerm), sTerm, CompareMethod.Text) = 0 Then
                StringToTerm = nTerm
                Exit Function
            End If
            ' Step to the next candidate; with three flag bits, every combination falls within the
            ' values the loop tries.
            nTerm = CType(CInt(nTerm) + 1, CPatternPlotManager.enuPatternTerm)
        Loop While CInt(nTerm) <= 7

        StringToTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermSML

    End Function

    Private Sub cmdStrength_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdStrength.Click

        Dim sNativeStack As String = String.Empty

        Try

            ' The strength dialog works on the whole matPatterns array, not on the selected row.
            EditStrength()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdEditPattern_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditPattern.Click

        Dim sNativeStack As String = String.Empty

        Try

            EditPattern()

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Acts according to the column under the current cell. On Term it needs exactly one selected
    ''' row and edits that row; on Pattern it opens the pattern editor; double-clicks on other
    ''' columns do nothing.
    ''' </summary>
    Private Sub tdbPatterns_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbPatterns.DoubleClick

        Dim sNativeStack As String = String.Empty

        Try

            If tdbPatterns.Splits(0).DisplayColumns(tdbPatterns.Col).Name.CompareTo("Term") = 0 Then
                If tdbPatterns.SelectedRows.Count <> 1 Then Exit Sub
                EditTerm(tdbPatterns.SelectedRows(0))
            ElseIf tdbPatterns.Splits(0).DisplayColumns(tdbPatterns.Col).Name.CompareTo("Pattern") = 0 Then
                EditPattern()
            End If

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the double-click path, this edits the grid's current row, whatever rows are selected.
    ''' </summary>
    Private Sub tdbPatterns_ButtonClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbPatterns.ButtonClick

        Dim sNativeStack As String = String.Empty

        Try

            EditTerm(tdbPatterns.Row)

        Catch oExc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(oExc, Err.Number, Err.Description, oExc.StackTrace & vbCrLf & vbCrLf &
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    ''' <summary>
    ''' nRow is a grid row, so the Index cell is read to find the matching matPatterns element.
    ''' GetTerm is passed that element's term so the dialog can write the value back into it, and
    ''' DisplayDataInGrid then rebuilds the table so the Term letters reflect the change.
    ''' </summary>
    Private Sub EditTerm(ByVal nRow As Integer)

        Dim dt As frmEditTerm
        Dim nIndex As Integer

        nIndex = CInt(tdbPatterns.Columns("Index").CellValue(nRow))

        dt = New frmEditTerm
        dt.Initialize(matPatterns(nIndex).nPatternTerm)
        dt.ShowDialog()
        dt.GetTerm(matPatterns(nIndex).nPatternTerm)
        dt.Dispose()

        DisplayDataInGrid()

    End Sub

    ''' <summary>
    ''' The dialog is shown only if Initialize returns True. Values are copied back into matPatterns
    ''' only when it closes with OK, and the form is disposed in every case.
    ''' </summary>
    Private Sub EditStrength()

        Dim frmStrength As frmStrengthDefinition

        frmStrength = New frmStrengthDefinition()

        If frmStrength.Initialize(msSettingsPath, matPatterns, False) Then

            frmStrength.ShowDialog()

            If frmStrength.DialogResult = System.Windows.Forms.DialogResult.OK Then
                frmStrength.GetValues(matPatterns)
            End If

        End If

        frmStrength.Dispose()

    End Sub

    ''' <summary>
    ''' Opens the plottable editor for the pattern in the single selected row, mapping the row to
    ''' the array through its Index cell. Nothing is read back from the dialog after it closes.
    ''' </summary>
    Private Sub EditPattern()

        Dim oDialog As VelnoMex.frmPlottable
        Dim nIndex As Integer
        Dim nRow As Integer

        If tdbPatterns.SelectedRows.Count <> 1 Then Exit Sub
        nRow = tdbPatterns.SelectedRows(0)

        nIndex = CInt(tdbPatterns.Columns("Index").CellValue(nRow))

        oDialog = New VelnoMex.frmPlottable()
        oDialog.Initialize(matPatterns(nIndex).oPlotInfo.Plottable, False, False, True, Nothing)
        oDialog.ShowDialog()

        oDialog.Dispose()
        oDialog = Nothing

    End Sub

#End Region

#Region "Right Edge"

    ''' <summary>
    ''' The tolerance box is enabled when either group is on Right Edge Only. For example, patterns
    ''' All with tags Right Edge Only enables it, while both groups on Most Recent disables it. The
    ''' Closing handler still checks its text in either state.
    ''' </summary>
    Private Sub EnableRightEdge()

        txtRightEdge.Enabled = optPatternVisibilityRightEdge.Checked Or optTagVisibilityRightEdge.Checked

    End Sub

#End Region

End Class
