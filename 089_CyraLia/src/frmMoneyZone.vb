' A symbol typed by the user is normalised and resolved through a data provider manager, then
' handed to the global money zone module for analysis. Results come back through UpdateInfo, which
' feeds a CMoneyZoneChart graph to a GDI+ renderer that draws into picMoneyZone. Both display
' objects are created lazily on the first DisplayChart call, and mbInitialized gates the paint and
' checkbox handlers until then. Initialize is expected before the form is used, since it sets the
' owner window and restores the saved checkbox state and form position.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Friend Class frmMoneyZone
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Renderer and graph manager in one object; the code casts it to CGDIPlus for drawing and to
    ''' IOTGraphManager for adding and deleting graphs. Stays Nothing until CreateDisplayObjects
    ''' runs.
    ''' </summary>
    Private moGDI As ZenveLor.IOTPicture
    ''' <summary>
    ''' The single chart graph, reused for every analysis: it is deleted from the manager,
    ''' reinitialised and added again on each DisplayChart call.
    ''' </summary>
    Private moMPDisplay As CMoneyZoneChart
    ''' <summary>
    ''' Becomes True only at the end of the first DisplayChart, after a graph has been added; until
    ''' then moMPDisplay may be Nothing, so handlers must check this flag first.
    ''' </summary>
    Private mbInitialized As Boolean

    ''' <summary>
    ''' Used with GWL_HWNDPARENT to make the given window this form's owner, so the form stays in
    ''' front of it without being a child control.
    ''' </summary>
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    Private Const GWL_HWNDPARENT As Short = -8
    ''' <summary>The money zone's levels: long term, short term and current.</summary>
    Private Const miMAX_LEVELS As Integer = 3

    ''' <summary>
    ''' Saves the form position, then removes the chart from the graph manager. Both objects are
    ''' Nothing if no analysis was ever displayed, hence the nested checks.
    ''' </summary>
    Private Sub frmMoneyZone_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "Form_Unload"
        Dim sEH As String = String.Empty

        Try

            goGlobals.goIni.SaveFormPosition(Me)

            If moGDI IsNot Nothing Then
                If moMPDisplay IsNot Nothing Then
                    DirectCast(moGDI, ZenveLor.IOTGraphManager).DeleteGraph(CObj(moMPDisplay))
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            ' Every handler follows this pattern: the When filter calls FilterNativeException with
            ' the native exception pointers, which fills sEH so the native details can be appended
            ' to the logged stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub
    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "cmdclose_Click"

        Dim sEH As String = String.Empty

        Try


            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub

    ''' <summary>
    ''' Analysis is rerun only when the settings dialog reports a confirmed change through ShowUI
    ''' returning True; a cancelled dialog leaves the current chart as it is.
    ''' </summary>
    Private Sub cmdSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSettings.Click
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "cmdSettings_Click"

        Dim sEH As String = String.Empty

        Try

            Dim oSetting As New frmMoneyZoneSettings

            If oSetting.ShowUI Then
                Analyze()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub
    Private Sub cmdAnalyze_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdAnalyze.Click
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "cmdAnalyze_Click"

        Dim sEH As String = String.Empty

        Try

            Analyze()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub

    Private Sub txtSymbol_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSymbol.Click
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "txtSymbol_Click"

        Dim sEH As String = String.Empty

        Try

            txtSymbol.SelectAll()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub


    ''' <summary>
    ''' Before the first chart exists, only the setting is saved; the chart picks up the checkbox
    ''' value later in DisplayChart. This also runs when Initialize loads a saved value that differs
    ''' from the current one.
    ''' </summary>
    Private Sub chkDisplayChart_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDisplayChart.CheckedChanged
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "chkDisplayChart_Click"

        Dim sEH As String = String.Empty

        Try

            If mbInitialized Then
                moMPDisplay.DisplayChart = chkDisplayChart.Checked

            End If

            ' Safe before initialisation because the paint handler returns early until a chart
            ' exists.
            picMoneyZone.Invalidate()

            goGlobals.goIni.SaveData("Money Zone", "DisplayChart", chkDisplayChart.Checked)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub
    Private Sub chkDisplayVAP_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkDisplayVAP.CheckedChanged
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "chkDisplayVAP_Click"

        Dim sEH As String = String.Empty

        Try

            If mbInitialized Then
                moMPDisplay.DisplayVAP = chkDisplayVAP.Checked

            End If

            picMoneyZone.Invalidate()

            goGlobals.goIni.SaveData("Money Zone", "DisplayVAP", chkDisplayVAP.Checked)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub

    ''' <summary>
    ''' Draws through the GDI+ wrapper using the Graphics supplied by this paint event. The static
    ''' flag blocks re-entry if Refresh causes another paint while one is in progress.
    ''' </summary>
    Private Sub picPaintHandler(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.PaintEventArgs)
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "picPaintHandler"
        Dim sEH As String = String.Empty
        Static sbInSub As Boolean

        Try

            If moGDI Is Nothing Then Exit Sub
            If Not mbInitialized Then Exit Sub

            If sbInSub Then Exit Sub

            Try
                sbInSub = True
                ' The Graphics is only valid during this event, so it is handed over just for the
                ' Refresh and cleared afterwards to avoid keeping a stale reference.
                DirectCast(moGDI, VelnoMex.CGDIPlus).GraphicsObject = eventArgs.Graphics
                moGDI.Refresh()
                DirectCast(moGDI, VelnoMex.CGDIPlus).GraphicsObject = Nothing
            Finally
                ' Reset in Finally so an exception in Refresh cannot leave painting permanently
                ' disabled.
                sbInSub = False
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub
    ''' <summary>
    ''' Keeps the chart matching the picture box, one pixel smaller in each dimension; for example a
    ''' 400 by 300 box gives Move(0, 0, 399, 299). Then forces a repaint at the new size.
    ''' </summary>
    Private Sub picResizeHandler(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "picResizeHandler"
        Dim sEH As String = String.Empty

        Try

            If moMPDisplay Is Nothing Then Exit Sub

            Dim picTemp As System.Windows.Forms.PictureBox
            picTemp = DirectCast(eventSender, System.Windows.Forms.PictureBox)

            moMPDisplay.Move(0, 0, picTemp.Width - 1, picTemp.Height - 1)
            picTemp.Invalidate()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try

    End Sub


    ''' <summary>
    ''' Must be called with the owner's window handle before the form is used. It reads the checkbox
    ''' states from the same "Money Zone" section the checkbox handlers write to, then restores the
    ''' saved position and size.
    ''' </summary>
    Public Sub Initialize(ByVal nParentHandle As Integer)
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "Initialize"

        SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, nParentHandle)

        chkDisplayChart.Checked = goGlobals.goIni.LoadData("Money Zone", "DisplayChart", True)
        chkDisplayVAP.Checked = goGlobals.goIni.LoadData("Money Zone", "DisplayVAP", False)

        goGlobals.goIni.RestoreFormPosition(Me, Me.Location, Me.Size)

    End Sub

    ''' <summary>
    ''' Trims and upper-cases the typed text, so " msft " becomes "MSFT", then lets the data
    ''' provider manager resolve it into a full symbol. When ResolveSymbol returns False, nothing is
    ''' analysed and no message is shown.
    ''' </summary>
    Private Sub Analyze()
        Const sFILE As String = "frmMoneyZone.frm"
        Const sPROC As String = "Analyze"

        Dim oDPMgr As ZenveLor.IOTDPMgr
        Dim tSymbolIn, tSymbolOut As ZenveLor.tSymbol
        Dim bResolve As Boolean

        oDPMgr = New VTProcess110.CDPMgr

        'allow for user shortcuts
        tSymbolIn = New ZenveLor.tSymbol
        tSymbolIn.sSymbol = txtSymbol.Text.Trim.ToUpper

        'convert shortcuts to real symbol
        Dim tSymbolOrg As ZenveLor.tSymbol
        tSymbolOrg = New ZenveLor.tSymbol
        bResolve = oDPMgr.ResolveSymbol(tSymbolIn, tSymbolOrg, tSymbolOut)

        If bResolve Then
            goGlobals.goMoneyZoneModule.Analyze(tSymbolOut.sSymbol, tSymbolOut.sCountry, tSymbolOut.sExchange, tSymbolOut.nSymbolType, False)
        End If

    End Sub

    ''' <summary>
    ''' Sets the caption and symbol box from the data provider, then redraws the chart. With oDP
    ''' Nothing, sSymbol stays Nothing, the caption is just the translated title and the symbol box
    ''' ends up empty.
    ''' </summary>
    Friend Sub UpdateInfo(ByVal oDP As ZenveLor.COTDPBase, ByVal sName As String, ByVal oMoneyZone As CMoneyZone, ByVal asTitle() As String, ByVal colScale As System.Collections.Generic.SortedList(Of Integer, Single()), ByVal colTicks As System.Collections.Generic.SortedList(Of Integer, Single()), ByVal colVAPTicks As System.Collections.Generic.SortedList(Of Integer, Single()), ByVal anValueRangeLow() As Integer, ByVal anValueLine() As Integer, ByVal anValueRangeHigh() As Integer, ByVal anStartRec() As Integer, ByVal anEndRec() As Integer)
        Dim sSymbol As String

        Me.Text = TL("Money Zone")

        If oDP IsNot Nothing Then
            sSymbol = oDP.Symbol
            Me.Text &= TL(": %1 - %2", sSymbol, sName)
        End If

        txtSymbol.Text = sSymbol
        txtSymbol.SelectAll()

        DisplayChart(oDP, oMoneyZone, asTitle, colScale, colTicks, colVAPTicks, anValueRangeLow, anValueLine, anValueRangeHigh, anStartRec, anEndRec)

    End Sub

    ''' <summary>
    ''' First call creates the renderer and chart. Later calls delete the existing graph before
    ''' reinitialising it, so the manager never holds the same chart twice. Each array needs at
    ''' least miMAX_LEVELS elements, and colTicks and colVAPTicks must contain every key that
    ''' colScale contains.
    ''' </summary>
    Private Sub DisplayChart(ByVal oDP As ZenveLor.COTDPBase, ByVal oMoneyZone As CMoneyZone, ByVal asTitle() As String, ByVal colScale As System.Collections.Generic.SortedList(Of Integer, Single()), ByVal colTicks As System.Collections.Generic.SortedList(Of Integer, Single()), ByVal colVAPTicks As System.Collections.Generic.SortedList(Of Integer, Single()), ByVal anValueRangeLow() As Integer, ByVal anValueLine() As Integer, ByVal anValueRangeHigh() As Integer, ByVal anStartRec() As Integer, ByVal anEndRec() As Integer)
        Dim nPtr As Integer

        If Not mbInitialized Then
            CreateDisplayObjects()
        Else
            DirectCast(moGDI, ZenveLor.IOTGraphManager).DeleteGraph(CObj(moMPDisplay))
        End If

        For nPtr = 0 To miMAX_LEVELS - 1
            ' A level missing from colScale is still initialised, with Nothing for its three
            ' collections; for example keys {0, 2} leave level 1 without scale or ticks.
            If colScale.ContainsKey(nPtr) Then
                moMPDisplay.Initialize(oDP, nPtr, asTitle(nPtr), colScale.Item(nPtr), colTicks.Item(nPtr), colVAPTicks.Item(nPtr), anValueRangeLow(nPtr), anValueLine(nPtr), anValueRangeHigh(nPtr), anStartRec(nPtr), anEndRec(nPtr))
            Else
                moMPDisplay.Initialize(oDP, nPtr, asTitle(nPtr), Nothing, Nothing, Nothing, anValueRangeLow(nPtr), anValueLine(nPtr), anValueRangeHigh(nPtr), anStartRec(nPtr), anEndRec(nPtr))
            End If
        Next nPtr

        ' Applied here because the checkbox handlers skip the chart until mbInitialized is set.
        moMPDisplay.DisplayChart = chkDisplayChart.Checked
        moMPDisplay.DisplayVAP = chkDisplayVAP.Checked

        ' Colours are copied from oMoneyZone on every display, so changed settings show on the
        ' next analysis.
        moMPDisplay.ColorValueLine = oMoneyZone.ColorValueLine
        moMPDisplay.ColorValueArea = oMoneyZone.ColorValueArea

        moMPDisplay.ColorNormal = oMoneyZone.ColorNormal
        moMPDisplay.ColorBackground = oMoneyZone.ColorBackGround

        moMPDisplay.ColorTitle = oMoneyZone.ColorTitle
        moMPDisplay.ColorDivider = oMoneyZone.ColorDivider
        moMPDisplay.ColorLabel = oMoneyZone.ColorLabel
        moMPDisplay.ColorLabelBackground = oMoneyZone.ColorLabelBackground

        moMPDisplay.ColorPriceBarEdgeUp = oMoneyZone.ColorPriceBarEdgeUp
        moMPDisplay.ColorPriceBarEdgeDown = oMoneyZone.ColorPriceBarEdgeDown
        moMPDisplay.ColorVAPOutline = oMoneyZone.ColorVAPOutline

        DirectCast(moGDI, ZenveLor.IOTGraphManager).AddGraph(CType(moMPDisplay, ZenveLor.IOTGraph), -1)

        moGDI.Refresh()
        ' Set last so the paint and checkbox handlers act only once a chart has been added to the
        ' manager.
        mbInitialized = True
    End Sub

    ''' <summary>
    ''' Called only while mbInitialized is False, which keeps the Paint and Resize handlers from
    ''' being attached more than once. Handlers are attached after both objects exist, so neither
    ''' handler sees them as Nothing.
    ''' </summary>
    Private Sub CreateDisplayObjects()

        moGDI = New VelnoMex.CGDIPlus
        moMPDisplay = New CMoneyZoneChart

        DirectCast(moGDI, VelnoMex.CGDIPlus).Initialize(Me.picMoneyZone)
        ' Same one-pixel-smaller sizing as picResizeHandler, since no Resize event has fired yet.
        moMPDisplay.Move(0, 0, Me.picMoneyZone.Width - 1, Me.picMoneyZone.Height - 1)

        AddHandler Me.picMoneyZone.Paint, AddressOf picPaintHandler
        AddHandler Me.picMoneyZone.Resize, AddressOf picResizeHandler

    End Sub

    ''' <summary>
    ''' Captions are rebuilt through TL; UpdateInfo later replaces the form caption with one that
    ''' also carries the symbol and name.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Money Zone")

        cmdSettings.Text = TL("&Edit Settings")

        lblSymbol.Text = TL("Symbol:")
        cmdAnalyze.Text = TL("&Analyze")
        cmdClose.Text = TL("&Close")

        ToolTip1.SetToolTip(cmdSettings, TL("Edit Money Zone settings."))
        ToolTip1.SetToolTip(txtSymbol, TL("Enter a symbol to analyze."))
        ToolTip1.SetToolTip(cmdAnalyze, TL("(Re-) Analyze the specified symbol."))
        ToolTip1.SetToolTip(cmdClose, TL("Close the form."))

    End Sub

End Class
