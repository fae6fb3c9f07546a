' A modal WinForms dialog that edits the color, width and style of three lines drawn by a graph
' object: the trading cushion, the fulcrum zone and the fulcrum line. Initialize must be called
' first; it stores the graph and its picture and copies the graph's numbered properties into the
' controls. OK and Apply push the control values back through SetGraphSettings, then compare the
' graph's settings bytes from before and after to decide whether the picture must redraw. Set As
' Default applies the same values to a fresh CDrawFulcrum and hands its settings to the picture as
' defaults, leaving the edited graph untouched.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor

Friend Class frmFulcrumLineSet
	Inherits ZenveLor.frmBase
	
	
	''' <summary>
	''' Graph being edited; set only by Initialize, and read and written by every settings path, so
	''' Initialize must come before any button is used.
	''' </summary>
	Private moGraph As IOTGraph
	''' <summary>
	''' Picture that owns the graph; it is told of changes through GraphChange and Refresh, and
	''' receives the defaults from Set As Default.
	''' </summary>
	Private moPicture As IOTPicture
	''' <summary>
	''' True when the last WriteSettings changed the graph's settings bytes. Initialize clears it,
	''' and Cancel does not reset it, so an Apply followed by Cancel still reports a change.
	''' </summary>
	Private mbSettingsChanged As Boolean
	
	Public Sub New()
		
		InitializeComponent()
		Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
		
		' Item order matters: the style properties 202, 205 and 208 are stored as this list index,
		' so Solid is 0 and Dash Dot Dot is 4.
		cmbTradingCushionLineStyle.Items.Add("Solid")
		cmbTradingCushionLineStyle.Items.Add("Dash")
		cmbTradingCushionLineStyle.Items.Add("Dot")
		cmbTradingCushionLineStyle.Items.Add("Dash Dot")
		cmbTradingCushionLineStyle.Items.Add("Dash Dot Dot")
		cmbTradingCushionLineStyle.SelectedIndex = 0
		
		cmbFulcrumCushionLineStyle.Items.Add("Solid")
		cmbFulcrumCushionLineStyle.Items.Add("Dash")
		cmbFulcrumCushionLineStyle.Items.Add("Dot")
		cmbFulcrumCushionLineStyle.Items.Add("Dash Dot")
		cmbFulcrumCushionLineStyle.Items.Add("Dash Dot Dot")
		cmbFulcrumCushionLineStyle.SelectedIndex = 0
		
		cmbFulcrumLineStyle.Items.Add("Solid")
		cmbFulcrumLineStyle.Items.Add("Dash")
		cmbFulcrumLineStyle.Items.Add("Dot")
		cmbFulcrumLineStyle.Items.Add("Dash Dot")
		cmbFulcrumLineStyle.Items.Add("Dash Dot Dot")
		cmbFulcrumLineStyle.SelectedIndex = 0
		
		' Blue is only a placeholder; Initialize's ReadSettings replaces all three swatch colors.
		' Each swatch's BackColor is the only place its color is kept.
		txtTradingCushionLineColor.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(0, 0, 255))
		txtFulcrumCushionLineColor.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(0, 0, 255))
		txtFulcrumLineColor.BackColor = System.Drawing.ColorTranslator.FromOle(RGB(0, 0, 255))
		
		mbSettingsChanged = False

        ' The style lists cannot be changed by the user, so SetGraphSettings writes back whatever
        ' index ReadSettings loaded.
        cmbTradingCushionLineStyle.Enabled = False
        cmbFulcrumCushionLineStyle.Enabled = False
        cmbFulcrumLineStyle.Enabled = False

	End Sub

    protected overrides Sub InitializeNSComponents()

    End Sub

    protected overrides Sub TranslateForm()
		' Each caption goes through TL; the three Change buttons use different ampersand positions
		' so each has its own access key.
		fraTradingCushionLineProps.Text = ZenveLor.modLocalize.TL("Trading Cushion Properties")
		lblTradingCushionLineColor.Text = ZenveLor.modLocalize.TL("Color:")
		cmdChangeTradingCushionLineColor.Text = ZenveLor.modLocalize.TL("&Change...")
		lblTradingCushionLineWidth.Text = ZenveLor.modLocalize.TL("Width:")
		lblTradingCushionLineStyle.Text = ZenveLor.modLocalize.TL("Style:")
		fraFulcrumCushionLineProps.Text = ZenveLor.modLocalize.TL("Fulcrum Zone Properties")
		lblFulcrumCushionLineColor.Text = ZenveLor.modLocalize.TL("Color:")
		cmdChangeFulcrumCushionLineColor.Text = ZenveLor.modLocalize.TL("C&hange...")
		lblFulcrumCushionLineWidth.Text = ZenveLor.modLocalize.TL("Width:")
		lblFulcrumCushionLineStyle.Text = ZenveLor.modLocalize.TL("Style:")
		fraFulcrumLineProps.Text = ZenveLor.modLocalize.TL("Fulcrum Line Properties")
		lblFulcrumLineColor.Text = ZenveLor.modLocalize.TL("Color:")
		cmdChangeFulcrumLineColor.Text = ZenveLor.modLocalize.TL("Ch&ange...")
		lblFulcrumLineWidth.Text = ZenveLor.modLocalize.TL("Width:")
		lblFulcrumLineStyle.Text = ZenveLor.modLocalize.TL("Style:")
		cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
		cmdCancel.Text = ZenveLor.modLocalize.TL("Cance&l")
		cmdApply.Text = ZenveLor.modLocalize.TL("&Apply")
		cmdSetAsDefault.Text = ZenveLor.modLocalize.TL("&Set As &Default")
	End Sub
	
	
	''' <summary>
	''' Callers read this after the dialog closes to learn whether OK or Apply changed anything.
	''' </summary>
	Public ReadOnly Property SettingsChanged() As Boolean
		Get
			SettingsChanged = mbSettingsChanged
		End Get
	End Property
	
	Public Sub Initialize(ByRef oGraph As IOTGraph, ByRef oPicture As IOTPicture)
		moGraph = oGraph
		moPicture = oPicture
        ReadSettings()
        ' Cleared after the read so that loading the controls never counts as a change.
        mbSettingsChanged = False
	End Sub
	
	Private Sub ReadSettings()
        ' Only the low 24 bits are kept as the color. For example, a stored &HFFFF0000 masks to
        ' &HFF0000, which FromOle reads as pure blue. A stored style above 4 would make the
        ' SelectedIndex assignment throw.
        txtTradingCushionLineColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(moGraph.GetProperties(201)) And &HFFFFFF)
        cmbTradingCushionLineStyle.SelectedIndex = CInt(moGraph.GetProperties(202))
        nudTradingCushionLineWidth.Value = CDec(moGraph.GetProperties(200))

        txtFulcrumCushionLineColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(moGraph.GetProperties(204)) And &HFFFFFF)
        cmbFulcrumCushionLineStyle.SelectedIndex = CInt(moGraph.GetProperties(205))
        nudFulcrumCushionLineWidth.Value = CDec(moGraph.GetProperties(203))

        txtFulcrumLineColor.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(moGraph.GetProperties(207)) And &HFFFFFF)
        cmbFulcrumLineStyle.SelectedIndex = CInt(moGraph.GetProperties(208))
        nudFulcrumLineWidth.Value = CDec(moGraph.GetProperties(206))
    End Sub
	
	''' <summary>
	''' The snapshot must be taken before SetGraphSettings; taking it afterwards would make the
	''' comparison always find no change.
	''' </summary>
	Private Sub WriteSettings()
		Dim baOrig() As Byte
		Dim baNew() As Byte
		Dim i As Integer
		
		Dim vOrig As Object = moGraph.GetSettings()
		
		SetGraphSettings(moGraph)
		
		Dim vNew As Object = moGraph.GetSettings()
		
		mbSettingsChanged = False
		baOrig = CType(vOrig, Byte())
		baNew = CType(vNew, Byte())
		' Arrays of different length count as a change outright; equal lengths are scanned, and
		' the loop stops at the first differing byte.
		If UBound(baNew) = UBound(baOrig) Then
			For i = 0 To UBound(baOrig)
				If baNew(i) <> baOrig(i) Then
					mbSettingsChanged = True
					Exit For
				End If
			Next 
		Else
			mbSettingsChanged = True
		End If
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sStackTrace As String = String.Empty
		Try 
			Dim oTmpPic As IOTPicture
			Dim oTmpGraph As IOTGraph
			oTmpPic = moPicture
			oTmpGraph = moGraph
			' The form closes first; the picture is redrawn only if the settings bytes actually
			' differ, which avoids needless redraws.
			WriteSettings()
			Me.Close()
			
			If mbSettingsChanged Then
				moPicture.GraphChange(moGraph)
				moPicture.Refresh()
			End If
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sStackTrace As String = String.Empty
		Try 
			Me.Close()
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
	End Sub
	
	''' <summary>
	''' Works like OK but keeps the dialog open, so the user can apply changes several times.
	''' </summary>
	Private Sub cmdApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdApply.Click
        Dim sStackTrace As String = String.Empty
		Try 
			WriteSettings()
			If mbSettingsChanged Then
				moPicture.GraphChange(moGraph)
				moPicture.Refresh()
			End If
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
	End Sub
	
	Private Sub cmdSetAsDefault_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSetAsDefault.Click
        Dim sStackTrace As String = String.Empty
		Try 
			Dim oTmpGraph As IOTGraph
			' A new graph object takes the form's values, so the edited graph and the change flag
			' are left alone; only its Type and settings bytes reach the picture.
			oTmpGraph = New CDrawFulcrum
			SetGraphSettings(oTmpGraph)
			
			moPicture.SetDefaultSettings(oTmpGraph.Type, oTmpGraph.GetSettings)
			oTmpGraph = Nothing
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
	End Sub
	
	''' <summary>
	''' One handler serves all three Change buttons; the sender is matched by reference to pick
	''' which swatch to use.
	''' </summary>
	Private Sub cmdChangeColor_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdChangeTradingCushionLineColor.Click, cmdChangeFulcrumCushionLineColor.Click, cmdChangeFulcrumLineColor.Click
        Dim sStackTrace As String = String.Empty
		Try 
			Dim oButton As Button
			oButton = CType(eventSender, Button)
			
			Select Case True
				Case oButton Is cmdChangeTradingCushionLineColor
					' The dialog starts from the swatch's current color, and cancelling it leaves
					' the swatch as it was.
					dlgColor.Color = txtTradingCushionLineColor.BackColor
				Case oButton Is cmdChangeFulcrumCushionLineColor
					dlgColor.Color = txtFulcrumCushionLineColor.BackColor
				Case oButton Is cmdChangeFulcrumLineColor
					dlgColor.Color = txtFulcrumLineColor.BackColor
			End Select
			
			If dlgColor.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
				Select Case True
					Case oButton Is cmdChangeTradingCushionLineColor
						txtTradingCushionLineColor.BackColor = dlgColor.Color
					Case oButton Is cmdChangeFulcrumCushionLineColor
						txtFulcrumCushionLineColor.BackColor = dlgColor.Color
					Case oButton Is cmdChangeFulcrumLineColor
						txtFulcrumLineColor.BackColor = dlgColor.Color
				End Select
			End If
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
	End Sub
	
	Private Sub SetGraphSettings(ByVal oGraph As IOTGraph)

        ' Each property id is paired with the same control that ReadSettings fills, so reading and
        ' writing round-trip.
        oGraph.SetProperties(202, cmbTradingCushionLineStyle.SelectedIndex)
        oGraph.SetProperties(200, CShort(nudTradingCushionLineWidth.Value))
        ' The high byte is forced on when storing. For example, blue gives ToOle &HFF0000, and the
        ' Or makes it &HFFFF0000 (a negative Integer), which ReadSettings masks back to &HFF0000.
        oGraph.SetProperties(201, System.Drawing.ColorTranslator.ToOle(txtTradingCushionLineColor.BackColor) Or &HFF000000)

        oGraph.SetProperties(205, cmbFulcrumCushionLineStyle.SelectedIndex)
        oGraph.SetProperties(203, CShort(nudFulcrumCushionLineWidth.Value))
        oGraph.SetProperties(204, System.Drawing.ColorTranslator.ToOle(txtFulcrumCushionLineColor.BackColor) Or &HFF000000)

        oGraph.SetProperties(208, cmbFulcrumLineStyle.SelectedIndex)
        oGraph.SetProperties(206, CShort(nudFulcrumLineWidth.Value))
        oGraph.SetProperties(207, System.Drawing.ColorTranslator.ToOle(txtFulcrumLineColor.BackColor) Or &HFF000000)

    End Sub
End Class
