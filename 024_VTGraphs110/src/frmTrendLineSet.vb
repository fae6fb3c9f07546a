' A dialog that edits one drawn chart object's line color, style and width, plus options that
' depend on the object's type: divide-by or reward/risk ratio, line extension, price labels, scale
' type and alert. Initialize must run first; it stores the graph and its picture and copies the
' graph's numbered properties into the controls through ReadSettings. OK and Apply validate with
' CheckInput, write the controls back through SetGraphSettings, and compare the graph's settings
' blob before and after. Only when the blob differs do they ask the picture to redraw. Set As
' Default writes the controls into a new graph of the same type and hands its blob to the picture
' as that type's default.
Option Strict Off
Option Explicit On
Friend Class frmTrendLineSet
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' The graph being edited, assigned by Initialize; every read and write of properties in
    ''' ReadSettings, WriteSettings and CheckInput goes through it.
    ''' </summary>
    Private moGraph As ZenveLor.IOTGraph
    ''' <summary>
    ''' Receives GraphChange and Refresh after a real change, and SetDefaultSettings from Set As
    ''' Default.
    ''' </summary>
    Private moPicture As ZenveLor.IOTPicture
    ''' <summary>
    ''' True only when the last successful WriteSettings produced a settings blob different from the
    ''' one before it; the constructor and Initialize clear it.
    ''' </summary>
    Private mbSettingsChanged As Boolean

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        'load the icon
        Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        ' The style property is stored as this combo's SelectedIndex and read back the same way,
        ' so these five entries must stay in this order for indexes 0 to 4 to keep their meaning.
        cboStyle.Items.Add("Solid")
        cboStyle.Items.Add("Dash")
        cboStyle.Items.Add("Dot")
        cboStyle.Items.Add("Dash Dot")
        cboStyle.Items.Add("Dash Dot Dot")
        cboStyle.SelectedIndex = 0

        ' RGB packs red + green*256 + blue*65536, so RGB(0, 0, 255) = 255*65536 = &HFF0000, which
        ' FromOle reads as pure blue; ReadSettings normally overwrites it.
        txtColor.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(0, 0, 255))
        mbSettingsChanged = False
        ' The style row starts hidden and no member here shows it, so the combo only carries the
        ' index that ReadSettings selects through to SetGraphSettings.
        lblStyle.Visible = False
        cboStyle.Visible = False

    End Sub

    ''' <summary>
    ''' Nothing extra to set up for this form.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()

    End Sub

    ''' <summary>
    ''' Reads moGraph.Type to choose between the reward/risk and the eights captions, so moGraph has
    ''' to be assigned when this runs.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        '** non-standard form translation
        fraLine.Text = ZenveLor.modLocalize.TL("Line Properties")
        lblColor.Text = ZenveLor.modLocalize.TL("Color:")
        cmdChangeColor.Text = ZenveLor.modLocalize.TL("&Change...")
        lblWidth.Text = ZenveLor.modLocalize.TL("&Width:")
        chkAlert.Text = ZenveLor.modLocalize.TL("A&lert Line")
        lblStyle.Text = ZenveLor.modLocalize.TL("&Style:")
        If moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk Then
            fraEights.Text = ZenveLor.modLocalize.TL("Reward Risk Properties")
            lblDivideBy.Text = ZenveLor.modLocalize.TL("&Reward Risk Ratio:")
        Else
            fraEights.Text = ZenveLor.modLocalize.TL("Eights Properties")
            lblDivideBy.Text = ZenveLor.modLocalize.TL("&Divide By:")
        End If
        chkPriceLabels.Text = ZenveLor.modLocalize.TL("Show &Price Labels")
        optExtendLinesToLastBar.Text = ZenveLor.modLocalize.TL("&Extend Lines to Last Bar")
        optExtendLinesBy.Text = ZenveLor.modLocalize.TL("E&xtend Lines By")
        lblBars.Text = ZenveLor.modLocalize.TL("bars")
        cmdOK.Text = ZenveLor.modLocalize.TL("OK")
        cmdCancel.Text = ZenveLor.modLocalize.TL("Cancel")
        cmdApply.Text = ZenveLor.modLocalize.TL("Appl&y")
        cmdSetAsDefault.Text = ZenveLor.modLocalize.TL("Set As &Default")

    End Sub

    ''' <summary>
    ''' Exposes mbSettingsChanged, which reflects the outcome of the most recent WriteSettings
    ''' comparison.
    ''' </summary>
    Public ReadOnly Property SettingsChanged() As Boolean
        Get
            SettingsChanged = mbSettingsChanged
        End Get
    End Property

    ''' <summary>
    ''' Only the references are kept. The flag is cleared after ReadSettings so that loading the
    ''' controls never counts as a change.
    ''' </summary>
    Public Sub Initialize(ByRef oGraph As ZenveLor.IOTGraph, ByRef oPicture As ZenveLor.IOTPicture)

        moGraph = oGraph
        moPicture = oPicture
        ReadSettings()

        mbSettingsChanged = False

    End Sub

    ''' <summary>
    ''' Copies properties into the controls. The line color, style and width live at different
    ''' indexes depending on the type, and SetGraphSettings writes the same indexes, so the two
    ''' methods must be changed together.
    ''' </summary>
    Private Sub ReadSettings()

        ' Pitchfork and Fibonacci extension keep width at 0, color at 1 and style at 2. Outside
        ' range keeps style at 0, width at 1 and color at 2. Every other type uses 100 for style,
        ' 101 for width and 102 for color.
        If moGraph.Type = ZenveLor.enuGraphType.enuGraphTypePitchfork OrElse moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeFibonacciExt Then

            ' SetGraphSettings stores colors with the top byte set. Masking with &HFFFFFF leaves
            ' the 24-bit OLE color; for example stored &HFF0000FF becomes &HFF, which FromOle
            ' reads as red.
            txtColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(moGraph.GetProperties(1)) And &HFFFFFF)
            cboStyle.SelectedIndex = moGraph.GetProperties(2)
            UdLineWidth.Value = moGraph.GetProperties(0)
            lblSlash.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
            lblDivisor.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)

        ElseIf moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeOutsideRange Then
            txtColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(moGraph.GetProperties(2)) And &HFFFFFF)
            cboStyle.SelectedIndex = moGraph.GetProperties(0)
            UdLineWidth.Value = moGraph.GetProperties(1)
            lblSlash.Visible = False
            lblDivisor.Visible = False
        Else
            txtColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(moGraph.GetProperties(102)) And &HFFFFFF)
            cboStyle.SelectedIndex = moGraph.GetProperties(100)
            UdLineWidth.Value = moGraph.GetProperties(101)
            ' For reward/risk the slash and divisor labels appear beside the ratio box, and the
            ' divisor is later set to "1", so the ratio reads as "value / 1".
            lblSlash.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
            lblDivisor.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
        End If

        ' Index -9992 holds the across-timeframes flag that SetGraphSettings writes last. IIf
        ' turns a true value into 1 (Checked) and false into 0 (Unchecked).
        chkShowAccrossTimeframes.CheckState = IIf(moGraph.GetProperties(-9992), 1, 0)
        Select Case moGraph.Type
            ' Eights and Fibonacci retracement share the extension and price-label frame. The
            ' divide-by row is enabled and shown only for eights and is left hidden for
            ' retracement.
            Case ZenveLor.enuGraphType.enuGraphTypeEights, ZenveLor.enuGraphType.enuGraphTypeFibonacciRetracement
                'set visibility
                chkAlert.Visible = False
                lblDivideBy.Enabled = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights)
                txtDivideBy.Enabled = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights)
                ' Index 53 is the bar count for "Extend Lines By" and 51 is the "to last bar"
                ' flag. The two option buttons are set as opposites so that exactly one is
                ' checked.
                txtNumExtendBars.Text = CStr(moGraph.GetProperties(53))
                optExtendLinesToLastBar.Checked = moGraph.GetProperties(51)
                optExtendLinesBy.Checked = Not optExtendLinesToLastBar.Checked
                chkPriceLabels.CheckState = IIf(moGraph.GetProperties(52), 1, 0)
                fraEights.Visible = True
                lblDivideBy.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights)
                txtDivideBy.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights)
                optAbsValues.Visible = True
                optPercentage.Visible = True
                ' Each scale option is checked only when the graph returns a value equal to its
                ' own index (11 or 12). If neither matches, both stay unchecked and
                ' SetGraphSettings then writes neither.
                optAbsValues.Checked = (CInt(moGraph.GetProperties(11)) = 11)
                optPercentage.Checked = (CInt(moGraph.GetProperties(12)) = 12)
                ' The scale choices only matter when price labels are shown;
                ' chkPriceLabels_CheckStateChanged keeps this enablement in step after loading.
                optAbsValues.Enabled = (chkPriceLabels.CheckState = CheckState.Checked)
                optPercentage.Enabled = (chkPriceLabels.CheckState = CheckState.Checked)

                ' This sizes the extension frame so that it ends just above the hidden divide-by
                ' row for retracement, or just below that row for eights. For example, with the
                ' label at Top 60 and Height 20, the frame is 70 high for retracement and 90 high
                ' for eights; the outer frame and the form then grow from it.
                If moGraph.Type <> ZenveLor.enuGraphType.enuGraphTypeEights Then
                    fraExtn.Height = lblDivideBy.Top + 10
                Else
                    fraExtn.Height = lblDivideBy.Top + lblDivideBy.Height + 10
                End If
                fraEights.Height = fraExtn.Top + fraExtn.Height + 10
                Me.Height = Me.Top + fraEights.Top + fraEights.Height + 20

            ' Rectangle, ellipse and segment drop the eights frame, shorten the form to end near
            ' the frame's top, and offer the alert checkbox, which is loaded from index 108.
            Case ZenveLor.enuGraphType.enuGraphTypeRectangle, ZenveLor.enuGraphType.enuGraphTypeEllipse, ZenveLor.enuGraphType.enuGraphTypeSegment
                'set visibility
                lblDivideBy.Visible = False
                txtDivideBy.Visible = False
                fraEights.Visible = False
                Me.Height = Me.Top + fraEights.Top + 10
                chkAlert.Visible = True
                chkAlert.Enabled = True
                chkAlert.CheckState = IIf(moGraph.GetProperties(108), 1, 0)
            ' These types edit only the line properties, so the eights frame and the alert box are
            ' both hidden.
            Case ZenveLor.enuGraphType.enuGraphTypePitchfork, ZenveLor.enuGraphType.enuGraphTypeCycleLines, ZenveLor.enuGraphType.enuGraphTypeOther, ZenveLor.enuGraphType.enuGraphTypeGannFan, ZenveLor.enuGraphType.enuGraphTypeFibonacciExt, ZenveLor.enuGraphType.enuGraphTypeFibonacciArc, ZenveLor.enuGraphType.enuGraphTypeOutsideRange
                lblDivideBy.Visible = False
                txtDivideBy.Visible = False
                fraEights.Visible = False
                Me.Height = Me.Top + fraEights.Top + 10
                chkAlert.Visible = False
            Case ZenveLor.enuGraphType.enuGraphTypeSupport, ZenveLor.enuGraphType.enuGraphTypeAlert, ZenveLor.enuGraphType.enuGraphTypeOther
                lblDivideBy.Visible = False
                txtDivideBy.Visible = False
                fraEights.Visible = False
                Me.Height = Me.Top + fraEights.Top + 10
                chkAlert.Visible = False
                cmdSetAsDefault.Visible = Not (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeOther)
            ' Reward/risk reuses the eights frame with ratio captions. The ratio comes from index
            ' 1, which does not clash with this type's line properties because those use indexes
            ' 100 to 102.
            Case ZenveLor.enuGraphType.enuGraphTypeRewardRisk
                chkAlert.Visible = False
                lblDivideBy.Enabled = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
                txtDivideBy.Enabled = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
                lblSlash.Enabled = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
                lblDivisor.Enabled = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)

                'set visibility
                lblDivideBy.Text = ZenveLor.modLocalize.TL("Reward Risk Ratio")
                txtNumExtendBars.Text = CStr(moGraph.GetProperties(53))
                optExtendLinesToLastBar.Checked = moGraph.GetProperties(51)
                optExtendLinesBy.Checked = Not optExtendLinesToLastBar.Checked
                chkPriceLabels.CheckState = IIf(moGraph.GetProperties(52), 1, 0)
                optAbsValues.Visible = True
                optPercentage.Visible = True
                optAbsValues.Checked = (CInt(moGraph.GetProperties(11)) = 11)
                optPercentage.Checked = (CInt(moGraph.GetProperties(12)) = 12)
                optAbsValues.Enabled = (chkPriceLabels.CheckState = CheckState.Checked)
                optPercentage.Enabled = (chkPriceLabels.CheckState = CheckState.Checked)
                fraEights.Visible = True
                fraEights.Text = ZenveLor.modLocalize.TL("Reward Risk Properties")
                lblDivideBy.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
                txtDivideBy.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
                txtDivideBy.Visible = (moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk)
                txtDivideBy.Text = CStr(moGraph.GetProperties(1))
                lblDivisor.Text = "1"

                ' Unlike retracement, this frame always includes the ratio row, so its height is
                ' measured to the row's bottom edge.
                fraExtn.Height = lblDivideBy.Top + lblDivideBy.Height + 10
                fraEights.Height = fraExtn.Top + fraExtn.Height + 10
                Me.Height = Me.Top + fraEights.Top + fraEights.Height + 20

        End Select

    End Sub

    ''' <summary>
    ''' Detects changes by content: it snapshots the settings blob, writes the controls into the
    ''' graph, reads the blob again and compares the two.
    ''' </summary>
    Private Sub WriteSettings()

        Dim sbytSettings() As Byte
        Dim sbytSettings2() As Byte
        Dim lNdx As Integer
        Dim vSettings As Object
        Dim oSettings2 As Object

        ' When validation fails nothing is written, and mbSettingsChanged keeps whatever value it
        ' had before.
        If CheckInput() Then
            '** get the current grid settings
            vSettings = moGraph.GetSettings
            '** save the grid settings
            SetGraphSettings(moGraph)

            '** get grid settings back to see if settings were changed
            '-- i was having trouble determining settings were changed based
            '-- on control._settingschanged because routing in the control
            '-- was off, so i decided to see if the settings blob changed
            '-- if they did, than settings are changed.
            oSettings2 = moGraph.GetSettings
            mbSettingsChanged = False
            ' Under Option Strict Off the Object results are converted to Byte arrays at run time,
            ' which depends on GetSettings returning a byte array.
            sbytSettings = vSettings
            sbytSettings2 = oSettings2
            ' Blobs of equal length are compared byte by byte and the loop stops at the first
            ' difference. For example, 40-byte blobs that differ only at byte 7 exit at index 7
            ' with the flag set. A change in length counts as a change without any comparison.
            If UBound(sbytSettings) = UBound(sbytSettings2) Then
                For lNdx = 0 To UBound(sbytSettings2)
                    If sbytSettings(lNdx) <> sbytSettings2(lNdx) Then
                        mbSettingsChanged = True
                        Exit For
                    End If
                Next
            Else
                '** if the setting size chnaged then, the settings must have changed.
                '-- i wouldn't expect them to change by size unless you added properties
                '-- within a version.
                mbSettingsChanged = True
            End If

        End If
    End Sub


    ''' <summary>
    ''' WriteSettings runs CheckInput again, but checking here first keeps an invalid entry from
    ''' closing the dialog. The redraw after Close uses only the stored fields and not the controls.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sMsg As String = ""

        Try
            If Not CheckInput() Then Exit Sub
            WriteSettings()
            Me.Close()
            If mbSettingsChanged Then
                moPicture.GraphChange(moGraph)
                moPicture.Refresh()
            End If

        Catch oExcep As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sMsg As String = ""

        Try
            ' Closes without writing anything, so the graph keeps the values it had after the last
            ' Apply.
            Me.Close()

        Catch oExcep As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same path as OK, but the dialog stays open. Validation happens inside WriteSettings, and on
    ''' failure the previous flag value decides whether the picture is notified again.
    ''' </summary>
    Private Sub cmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click
        Dim sMsg As String = ""

        Try
            WriteSettings()
            If mbSettingsChanged Then
                moPicture.GraphChange(moGraph)
                moPicture.Refresh()
            End If

        Catch oExcep As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the current controls as defaults for the graph's type without touching moGraph.
    ''' </summary>
    Private Sub cmdSetAsDefault_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetAsDefault.Click
        Dim oGraph As ZenveLor.IOTGraph
        Dim sMsg As String = ""

        Try
            If Not CheckInput() Then Exit Sub

            '-- create a graph of same type to hold settings
            Select Case moGraph.Type
                Case ZenveLor.enuGraphType.enuGraphTypeRectangle, ZenveLor.enuGraphType.enuGraphTypeSupport, ZenveLor.enuGraphType.enuGraphTypeEllipse, ZenveLor.enuGraphType.enuGraphTypeSegment
                    oGraph = New CDrawTrendline
                    oGraph.SetProperties(-9996, moGraph.Type)
                Case ZenveLor.enuGraphType.enuGraphTypeAlert
                    oGraph = New CDrawAlert()
                Case ZenveLor.enuGraphType.enuGraphTypeEights, ZenveLor.enuGraphType.enuGraphTypeFibonacciRetracement
                    oGraph = New CDrawEights
                    oGraph.SetProperties(57, moGraph.Type)
                Case ZenveLor.enuGraphType.enuGraphTypeRewardRisk
                    oGraph = New CDrawRewardRisk
                Case ZenveLor.enuGraphType.enuGraphTypeText, ZenveLor.enuGraphType.enuGraphTypeOther, ZenveLor.enuGraphType.enuGraphTypeVLine, ZenveLor.enuGraphType.enuGraphTypeArrow
                    Exit Sub
                Case Else
                    'do nothing...can't handle
                    Exit Sub
            End Select

            ' store the basic drawing type settings
            SetGraphSettings(oGraph)
            ' The picture receives the type and the new graph's settings blob; the temporary graph
            ' is dropped afterwards.
            moPicture.SetDefaultSettings(oGraph.Type, oGraph.GetSettings)
            oGraph = Nothing
        Catch oExcep As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' The color dialog opens on the current color; cancelling leaves the swatch unchanged, and
    ''' nothing reaches the graph until OK, Apply or Set As Default.
    ''' </summary>
    Private Sub cmdChangeColor_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdChangeColor.Click
        Dim sMsg As String = ""

        Try

            dlgColor.Color = txtColor.BackColor
            If dlgColor.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                txtColor.BackColor = dlgColor.Color
            End If

        Catch oExcep As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the controls into any graph passed in. It serves both the edited graph in
    ''' WriteSettings and the temporary graph in Set As Default, using the same index layout that
    ''' ReadSettings reads.
    ''' </summary>
    Private Sub SetGraphSettings(ByVal oGraph As ZenveLor.IOTGraph)

        If oGraph.Type = ZenveLor.enuGraphType.enuGraphTypePitchfork OrElse oGraph.Type = ZenveLor.enuGraphType.enuGraphTypeFibonacciExt Then
            oGraph.SetProperties(2, cboStyle.SelectedIndex)
            oGraph.SetProperties(0, System.Convert.ToInt16(UdLineWidth.Value))
            ' ToOle gives a 24-bit BGR value, and the Or sets the top byte. For example, blue
            ' gives &HFF0000, which is stored as &HFFFF0000; ReadSettings masks the top byte off
            ' again.
            oGraph.SetProperties(1, System.Drawing.ColorTranslator.ToOle(txtColor.BackColor) Or &HFF000000)
        ElseIf oGraph.Type = ZenveLor.enuGraphType.enuGraphTypeOutsideRange Then
            oGraph.SetProperties(0, cboStyle.SelectedIndex)
            oGraph.SetProperties(1, System.Convert.ToInt16(UdLineWidth.Value))
            oGraph.SetProperties(2, System.Drawing.ColorTranslator.ToOle(txtColor.BackColor) Or &HFF000000)
        Else
            oGraph.SetProperties(100, cboStyle.SelectedIndex)
            oGraph.SetProperties(101, System.Convert.ToInt16(UdLineWidth.Value))
            oGraph.SetProperties(102, System.Drawing.ColorTranslator.ToOle(txtColor.BackColor) Or &HFF000000)
        End If
        Select Case oGraph.Type
            Case ZenveLor.enuGraphType.enuGraphTypeEights, ZenveLor.enuGraphType.enuGraphTypeFibonacciRetracement, ZenveLor.enuGraphType.enuGraphTypeRewardRisk
                ' Eights stores its divide-by as a Short at 50 and the alert state at 108.
                ' Reward/risk stores its ratio as a Single at index 1, the index that ReadSettings
                ' loads into txtDivideBy.
                If oGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights Then
                    'reward/risk tool now uses an abstracted divide by that changes with price changes
                    oGraph.SetProperties(50, CShort(txtDivideBy.Text))
                    oGraph.SetProperties(108, CBool(chkAlert.CheckState))
                ElseIf oGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk Then
                    oGraph.SetProperties(1, CSng(txtDivideBy.Text))
                End If
                ' Only the checked scale option is written, each at its own index; when neither is
                ' checked, no scale property is written.
                If optAbsValues.Checked Then
                    oGraph.SetProperties(11, VTGraphs110.CDrawEights.enuScaleType.enuScaleTypeAbsValue)
                ElseIf optPercentage.Checked Then
                    oGraph.SetProperties(12, VTGraphs110.CDrawEights.enuScaleType.enuScaleTypePercentage)
                End If

                oGraph.SetProperties(51, optExtendLinesToLastBar.Checked)
                oGraph.SetProperties(52, CBool(chkPriceLabels.CheckState))
                ' Both callers run CheckInput first, which for these types limits this field to 1
                ' to 32000, so CShort cannot overflow here.
                oGraph.SetProperties(53, CShort(txtNumExtendBars.Text))
            Case ZenveLor.enuGraphType.enuGraphTypeRectangle, ZenveLor.enuGraphType.enuGraphTypeEllipse, ZenveLor.enuGraphType.enuGraphTypeSegment
                oGraph.SetProperties(108, CBool(chkAlert.CheckState))
        End Select

        'now write the draw it in the other timeframe setting to the graph...this is used when you save blobs or
        'stuff in the database
        oGraph.SetProperties(-9992, CBool(chkShowAccrossTimeframes.CheckState))

    End Sub

    ''' <summary>
    ''' Only eights, Fibonacci retracement and reward/risk have fields to validate; every other type
    ''' passes. The first failing check has already shown its message and focused the field before
    ''' control jumps to the exit with False.
    ''' </summary>
    Private Function CheckInput() As Boolean

        CheckInput = False
        '** need to enter correct size if 8's
        If moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights Or moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeFibonacciRetracement Or moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk Then
            ' The extension bar count must be a whole number from 1 to 32000 inclusive.
            If Not (CheckInteger(txtNumExtendBars, 1, 32000)) Then
                GoTo CheckInputExit
            End If
            ' EightsTool checks the divide-by field as a whole number, RewardRiskTool as its ratio.
            ' For other types that field is hidden or disabled.
            If moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeEights Then
                ' For eights the divide-by must be a whole number from 1 to 16; "0" or "17" fails
                ' with a message naming 1 and 16.
                If Not (CheckInteger(txtDivideBy, 1, 16)) Then
                    GoTo CheckInputExit
                End If
            ElseIf moGraph.Type = ZenveLor.enuGraphType.enuGraphTypeRewardRisk Then
                ' For reward/risk the only requirement is that the text converts to a Single; the
                ' range covers every finite Single value.
                If Not (CheckSingle(txtDivideBy, Single.MinValue, Single.MaxValue)) Then
                    GoTo CheckInputExit
                End If
            End If
        End If

        CheckInput = True
CheckInputExit:
        Exit Function

    End Function

    ''' <summary>
    ''' Returns True when CShort accepts the text. Empty or non-numeric text, or values outside
    ''' -32768 to 32767 such as "40000", raise an error that the handler turns into False. Text with
    ''' a decimal such as "12.6" passes, because CShort rounds it to 13.
    ''' </summary>
    Private Function IsInteger(ByVal sNumber As String) As Boolean
        Dim nTest As Short

        On Error GoTo IsIntegerErr
        nTest = CShort(sNumber)
        IsInteger = True


IsIntegerExit:
        Exit Function

IsIntegerErr:
        IsInteger = False
        Resume IsIntegerExit

    End Function

    ''' <summary>
    ''' Works like IsInteger, but with CSng, so decimals are kept and only text that cannot be
    ''' converted, or is too large for a Single, fails.
    ''' </summary>
    Private Function IsSingle(ByVal sNumber As String) As Boolean
        Dim fTest As Single

        On Error GoTo IsSingleErr
        fTest = CSng(sNumber)
        IsSingle = True


IsSingleExit:
        Exit Function

IsSingleErr:
        IsSingle = False
        Resume IsSingleExit

    End Function

    ''' <summary>
    ''' The text is converted twice, once to test it and once to compare it. Any failure shows a
    ''' range message and moves focus back to the field so the user can correct it.
    ''' </summary>
    Public Function CheckInteger(ByRef txtEdit As System.Windows.Forms.Control, ByVal nMin As Short, ByVal nMax As Short) As Boolean

        '-- check input integer and return message box if outside range

        CheckInteger = False
        If IsInteger(txtEdit.Text.ToString) Then
            CheckInteger = CShort(txtEdit.Text) >= nMin And CShort(txtEdit.Text) <= nMax
        Else
            CheckInteger = False
        End If

        If Not (CheckInteger) Then
            MsgBox("Please enter a valid number between " & nMin & " and " & nMax & ".", MsgBoxStyle.Exclamation)
            txtEdit.Focus()
        End If


    End Function

    ''' <summary>
    ''' Works like CheckInteger, but for Single values, and shows the same message and focus
    ''' behavior on failure.
    ''' </summary>
    Public Function CheckSingle(ByRef txtEdit As System.Windows.Forms.Control, ByVal fMin As Single, ByVal fMax As Single) As Boolean

        '** check input single and return message box if outside range
        CheckSingle = False
        If IsSingle(txtEdit.Text.ToString) Then
            CheckSingle = CSng(txtEdit.Text) >= fMin And CSng(txtEdit.Text) <= fMax
        Else
            CheckSingle = False
        End If

        If Not (CheckSingle) Then
            MsgBox("Please enter a valid number between " & fMin & " and " & fMax & ".", MsgBoxStyle.Exclamation)
            txtEdit.Focus()
        End If


    End Function

    ''' <summary>
    ''' Keeps the scale options in step with the price-label checkbox while the dialog is open,
    ''' matching the state that ReadSettings set when it loaded.
    ''' </summary>
    Private Sub chkPriceLabels_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPriceLabels.CheckStateChanged
        Dim sMsg As String = ""

        Try
            optAbsValues.Enabled = (chkPriceLabels.CheckState = CheckState.Checked)
            optPercentage.Enabled = (chkPriceLabels.CheckState = CheckState.Checked)

        Catch oExcep As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            ZenveLor.modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try

    End Sub

End Class
