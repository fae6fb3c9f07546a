' Lets the user edit map colors, opacities and display options, or apply one of four preset skins,
' from one dialog. Each change is written straight into the shared goTransform and goUserInterface
' objects, and goWorld and goUserInterface redraw so the effect shows while the dialog is still
' open. Two form flags steer the lifecycle: every edit or preset sets mbDirty, and the OK button
' sets mbOK before SaveSettings and Close run. FormClosing uses both flags to decide whether to
' ask before discarding, and FormClosed uses mbOK to decide whether to load the preferences again
' over the live edits. Every handler wraps its body in the same Try with a native-exception filter
' and a LogError call.
#If TARGET_DB <> "ACCESS" Then
#Const TARGET_DB = "SQL_SERVER"
#End If

Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VTProcess110.modMain
Imports VelnoMex
Imports VelnoMex.CUtility
Partial Public Class frmEditMapProperties
	Inherits ZenveLor.frmBase

	''' <summary>
	''' WithEvents is what lets cmdLongSignalColor_Click attach through its Handles clause;
	''' lblLongSignalColor is the swatch whose BackColor shows the chosen long-signal color.
	''' </summary>
	Friend WithEvents cmdLongSignalColor As System.Windows.Forms.Button
	Friend WithEvents lblLongSignalColor As System.Windows.Forms.Label
	Friend WithEvents lblLongSignal As System.Windows.Forms.Label

#Region " Event Handlers "

	''' <summary>
	''' Fills the controls through Initialize; an exception the filter accepts is logged here and
	''' does not stop the form from opening.
	''' </summary>
	Private Sub frmEditMapProperties_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			Initialize()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			' The When clause runs FilterNativeException before the stack unwinds, which is why
			' Marshal.GetExceptionPointers still describes this exception. The filter fills
			' strNativeStackInfo, and only exceptions for which it returns True land here; the
			' rest propagate to the caller. The managed and native stacks are joined into one
			' message for LogError.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub frmEditMapProperties_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' The prompt appears only when something changed, OK was not pressed, and the close
			' reason is UserClosing; other CloseReason values such as WindowsShutDown or
			' ApplicationExitCall pass through without asking.
			If mbDirty Then
				If Not mbOK Then
					If e.CloseReason = CloseReason.UserClosing Then
						' Only Yes lets the close continue; No and Cancel both set e.Cancel, so
						' the form stays open with its edits intact.
						Select Case MsgBox(TL("Cancel your changes?"), MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, TL("Cancel?"))
							Case MsgBoxResult.Yes
							Case Else
								e.Cancel = True
								Exit Sub
						End Select
					End If
				End If

			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub frmEditMapProperties_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' Debug coloring is switched on by the up, median and down pickers and by the
			' saturation scroll bar, and it stays on until this line turns it off on every close.
			goUserInterface.DisplayDebugColors = False
			' After OK, SaveSettings has already run in cmdOK_Click, so nothing is undone.
			' Otherwise the preferences are loaded again over the live edits, the translated
			' colors are rebuilt, and the world is rebuilt and redrawn.
			If mbOK Then
			Else
				goTransform.LoadUserPreferences(goSecurity.AuthorizedRT)
				goUserInterface.LoadUserPreferences()

				' Runs after both reloads and before UpdateWorld, the same order the color
				' handlers use.
				UpdateTranslateColors()

				goWorld.UpdateWorld(True)
				goUserInterface.Render()
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

#End Region


	Private Sub cmdOK_Click(sender As Object, e As System.EventArgs) Handles cmdOK.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' When validation fails, mbOK stays False and the form stays open.
			If Not ValidateForm() Then Exit Sub

			' mbOK is set before SaveSettings and Close, so FormClosing skips the discard prompt
			' and FormClosed skips the reload. If SaveSettings throws into the filter, Close is
			' not reached but mbOK stays True.
			mbOK = True

			SaveSettings()
			Me.Close()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdCancel_Click(sender As Object, e As System.EventArgs) Handles cmdCancel.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' Me.Close raises FormClosing with CloseReason.UserClosing, so unsaved edits still get
			' the discard prompt and, if the user accepts, are reverted in FormClosed.
			Me.Close()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdReset_Click(sender As Object, e As System.EventArgs) Handles cmdReset.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' Drops the skins menu just below the button: an offset of 0 across and
			' cmdReset.Height down puts the menu's top-left corner at the button's bottom-left.
			mnuSkins.Show(cmdReset, 0, cmdReset.Height)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub mnuSkinDefault_Click(sender As Object, e As System.EventArgs) Handles mnuSkinDefault.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' The four translate colors and SetSaturation(500, 500) are identical in all four
			' presets. The presets differ only in the interface colors, ambient light, opacities,
			' background image, shapes and control look.
			goTransform.ColorUp = &HFF00FF00
			goTransform.ColorMedian = &HFFC0C0C0
			goTransform.ColorDown = &HFF0000FF
			goTransform.ColorHighLight = &HFFFF0000

			goTransform.SetSaturation(500, 500)

			goUserInterface.DisplayWorldGrid = False
			goUserInterface.D3DAmbientLight = RGB(64, 64, 64)
			goUserInterface.PlaneSetColor(255, 255, 255)
			goUserInterface.TextColor = &HFF000000
			goUserInterface.SectorTextColor = &HFFFFFFFF
			goUserInterface.BackgroundColor = &HFFFFFFFF
			goUserInterface.GridColor = &HFF303030
			goUserInterface.ControlColor = &HFFFFFFFF
			goUserInterface.ControlTextColor = &HFF000000
			goUserInterface.SectorTextColor = &HFFFFFFFF
			goUserInterface.LongSignalColor = &HFF00FF00
			goUserInterface.ShortSignalColor = &HFF0000FF

			' Opacities are given as fractions. Default leaves PlaneOpaqueness at 0, where
			' Classic, Stealth and Light use 0.8, 0.5 and 0.75.
			goUserInterface.Opaqueness = 0.8
			goUserInterface.PlaneOpaqueness = 0
			goUserInterface.GroupOpaqueness = 0.2
			goUserInterface.ChartBookOpaqueness = 0.8


			' These options are set on the form's controls, while DisplayWorldGrid and
			' BackgroundImageEnabled are written straight to goUserInterface alongside them.
			chkGroupNames.Checked = False
			chkDisplayTooltips.Checked = True
			chkDisplaySymbolInfo.Checked = True
			chkShowGrid.Checked = True
			goUserInterface.DisplayWorldGrid = True
			goUserInterface.BackgroundImageEnabled = True
			chkDisplayNewSignals.Checked = True
			chkDisplayReinforcedSignals.Checked = False
			chkDisplayInTradeSignals.Checked = False
			chkDisplayExitSignals.Checked = False

			txtNumBlinkSeconds.Text = "60"

			cmbCylinderShape.Text = "Cylinder"
			cmbGroupShape.Text = "Cylinder"
			cmbControlLook.Text = "Classic"

			' UpdateTranslateColors and Initialize run only after every preset value is assigned,
			' so both work against the finished skin. mbDirty is set after Initialize, so the
			' preset counts as an unsaved change whatever Initialize does to the flag.
			UpdateTranslateColors()

			Initialize()

			mbDirty = True

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)

		End Try

	End Sub

	''' <summary>
	''' Same steps as mnuSkinDefault_Click. It differs in TextColor, BackgroundColor and
	''' ControlColor, in Opaqueness 0.45 and PlaneOpaqueness 0.8, and in BackgroundImageEnabled
	''' False.
	''' </summary>
	Private Sub mnuSkinClassic_Click(sender As Object, e As System.EventArgs) Handles mnuSkinClassic.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			goTransform.ColorUp = &HFF00FF00
			goTransform.ColorMedian = &HFFC0C0C0
			goTransform.ColorDown = &HFF0000FF
			goTransform.ColorHighLight = &HFFFF0000

			goTransform.SetSaturation(500, 500)

			goUserInterface.D3DAmbientLight = RGB(64, 64, 64)
			goUserInterface.PlaneSetColor(255, 255, 255)
			goUserInterface.TextColor = &HFF800000
			goUserInterface.BackgroundColor = &HFFDCDCF0
			goUserInterface.GridColor = &HFF303030
			goUserInterface.ControlColor = &HFFA0A0A0
			goUserInterface.ControlTextColor = &HFF000000
			goUserInterface.SectorTextColor = &HFFFFFFFF
			goUserInterface.LongSignalColor = &HFF00FF00
			goUserInterface.ShortSignalColor = &HFF0000FF

			goUserInterface.Opaqueness = 0.45
			goUserInterface.PlaneOpaqueness = 0.8
			goUserInterface.GroupOpaqueness = 0.2
			goUserInterface.ChartBookOpaqueness = 0.8

			chkGroupNames.Checked = False
			chkDisplayTooltips.Checked = True
			chkDisplaySymbolInfo.Checked = True
			chkShowGrid.Checked = True
			goUserInterface.DisplayWorldGrid = True
			goUserInterface.BackgroundImageEnabled = False
			chkDisplayNewSignals.Checked = True
			chkDisplayReinforcedSignals.Checked = False
			chkDisplayInTradeSignals.Checked = False
			chkDisplayExitSignals.Checked = False

			txtNumBlinkSeconds.Text = "60"

			cmbCylinderShape.Text = "Cylinder"
			cmbGroupShape.Text = "Cylinder"
			cmbControlLook.Text = "Classic"

			UpdateTranslateColors()

			Initialize()

			mbDirty = True

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)

		End Try

	End Sub

	''' <summary>
	''' Same steps as the other presets. It uses ambient light RGB(96, 96, 96), a plane color of 0,
	''' 0, 0, opacities 0.25, 0.5, 0.3 and 0.5, Square cylinders, Hexagon groups and the Stealth
	''' control look, with the background image off.
	''' </summary>
	Private Sub mnuSkinStealth_Click(sender As Object, e As System.EventArgs) Handles mnuSkinStealth.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			goTransform.ColorUp = &HFF00FF00
			goTransform.ColorMedian = &HFFC0C0C0
			goTransform.ColorDown = &HFF0000FF
			goTransform.ColorHighLight = &HFFFF0000

			goTransform.SetSaturation(500, 500)

			goUserInterface.D3DAmbientLight = RGB(96, 96, 96)
			goUserInterface.PlaneSetColor(0, 0, 0)

			goUserInterface.TextColor = &HFF808080
			goUserInterface.BackgroundColor = &HFF000000
			goUserInterface.ControlColor = &HFF000000
			goUserInterface.ControlTextColor = &HFF808080
			goUserInterface.SectorTextColor = &HFFC0C0C0
			goUserInterface.GridColor = &HFF303030
			goUserInterface.LongSignalColor = &HFF00FF00
			goUserInterface.ShortSignalColor = &HFF0000FF

			goUserInterface.Opaqueness = 0.25
			goUserInterface.PlaneOpaqueness = 0.5
			goUserInterface.GroupOpaqueness = 0.3
			goUserInterface.ChartBookOpaqueness = 0.5

			chkGroupNames.Checked = False
			chkDisplayTooltips.Checked = True
			chkDisplaySymbolInfo.Checked = True
			chkShowGrid.Checked = True
			goUserInterface.DisplayWorldGrid = True
			goUserInterface.BackgroundImageEnabled = False
			chkDisplayNewSignals.Checked = True
			chkDisplayReinforcedSignals.Checked = False
			chkDisplayInTradeSignals.Checked = False
			chkDisplayExitSignals.Checked = False

			txtNumBlinkSeconds.Text = "60"

			cmbCylinderShape.Text = "Square"
			cmbGroupShape.Text = "Hexagon"
			cmbControlLook.Text = "Stealth"

			UpdateTranslateColors()

			Initialize()

			mbDirty = True

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)

		End Try

	End Sub

	''' <summary>
	''' Same steps as the other presets. It uses ambient light RGB(155, 155, 155), opacities 0.45,
	''' 0.75, 0.2 and 0.65, Square for both shapes and the Modern control look, with the background
	''' image on.
	''' </summary>
	Private Sub mnuSkinLight_Click(sender As Object, e As System.EventArgs) Handles mnuSkinLight.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			goTransform.ColorUp = &HFF00FF00
			goTransform.ColorMedian = &HFFC0C0C0
			goTransform.ColorDown = &HFF0000FF
			goTransform.ColorHighLight = &HFFFF0000

			goTransform.SetSaturation(500, 500)

			goUserInterface.DisplayWorldGrid = True
			goUserInterface.D3DAmbientLight = RGB(155, 155, 155)
			goUserInterface.PlaneSetColor(255, 255, 255)

			goUserInterface.TextColor = &HFF800000
			goUserInterface.BackgroundColor = &HFFFFFFFF
			goUserInterface.GridColor = &HFF303030
			goUserInterface.ControlColor = &HFFC0C0C0
			goUserInterface.ControlTextColor = &HFF000000
			goUserInterface.SectorTextColor = &HFFFFFFFF
			goUserInterface.LongSignalColor = &HFF00FF00
			goUserInterface.ShortSignalColor = &HFF0000FF

			goUserInterface.Opaqueness = 0.45
			goUserInterface.PlaneOpaqueness = 0.75
			goUserInterface.GroupOpaqueness = 0.2
			goUserInterface.ChartBookOpaqueness = 0.65

			chkGroupNames.Checked = False
			chkDisplayTooltips.Checked = True
			chkDisplaySymbolInfo.Checked = True
			chkShowGrid.Checked = True
			goUserInterface.DisplayWorldGrid = True
			goUserInterface.BackgroundImageEnabled = True
			chkDisplayNewSignals.Checked = True
			chkDisplayReinforcedSignals.Checked = False
			chkDisplayInTradeSignals.Checked = False
			chkDisplayExitSignals.Checked = False

			txtNumBlinkSeconds.Text = "60"

			cmbCylinderShape.Text = "Square"
			cmbGroupShape.Text = "Square"
			cmbControlLook.Text = "Modern"

			UpdateTranslateColors()

			Initialize()

			mbDirty = True

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)

		End Try

	End Sub

	Private Sub cmdLongSignalColor_Click(sender As System.Object, e As System.EventArgs) Handles cmdLongSignalColor.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' The stored value is cut to its low 24 bits before ReverseColor and FromArgb, so the
			' top byte is 0 going in. For example, the preset &HFF00FF00 And &HFFFFFF gives
			' &H0000FF00.
			Dim selColor As Drawing.Color = Drawing.Color.FromArgb(ReverseColor(goUserInterface.LongSignalColor And &HFFFFFF))

			' The handler reads the choice back from selColor, so the pick returns through that
			' argument. When PickColor returns False, no value, label or mbDirty changes.
			If PickColor(selColor) Then
				mbDirty = True
				lblLongSignalColor.BackColor = selColor
				' Or &HFF000000 forces the top byte of the stored value back to FF, as in the
				' presets. For example, &H0000FF00 Or &HFF000000 is &HFF00FF00. It is applied to
				' whatever ReverseColor returns.
				goUserInterface.LongSignalColor = ReverseColor(selColor.ToArgb) Or &HFF000000

				goWorld.UpdateWorld(True)
				goUserInterface.Render()

			End If


		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdShortSignalColor_Click(sender As System.Object, e As System.EventArgs) Handles cmdShortSignalColor.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' Same mask, pick and store round trip as the long-signal color, applied to
			' ShortSignalColor and lblShortSignalColor.
			Dim selColor As Drawing.Color = Drawing.Color.FromArgb(ReverseColor(goUserInterface.ShortSignalColor And &HFFFFFF))

			If PickColor(selColor) Then
				mbDirty = True
				lblShortSignalColor.BackColor = selColor
				goUserInterface.ShortSignalColor = ReverseColor(selColor.ToArgb) Or &HFF000000

				goWorld.UpdateWorld(True)
				goUserInterface.Render()

			End If


		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdUpColor_Click(sender As System.Object, e As System.EventArgs) Handles cmdUpColor.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' The translated colors are refreshed and the view is rendered in debug coloring
			' before the picker opens. The debug mode stays on if the pick is cancelled, until
			' FormClosed clears it.
			UpdateTranslateColors()
			goUserInterface.DisplayDebugColors = True
			goUserInterface.Render()

			' Unlike the signal colors, ColorUp goes through ReverseColor with no 24-bit mask and
			' is stored back without forcing the top byte.
			Dim selColor As Drawing.Color = Drawing.Color.FromArgb(ReverseColor(goTransform.ColorUp))
			If PickColor(selColor) Then
				mbDirty = True
				lblUpColor.BackColor = selColor
				goTransform.ColorUp = ReverseColor(selColor.ToArgb)
				' UpdateTranslateColors runs again after the new color is stored and before the
				' rebuild, so it sees the new value.
				UpdateTranslateColors()
				' goMouse.Busy and goMouse.Done bracket only the world rebuild and redraw, not the
				' picker dialog.
				goMouse.Busy()

				goWorld.UpdateWorld(True)
				goUserInterface.Render()

				goMouse.Done()
			End If


		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdMedianColor_Click(sender As System.Object, e As System.EventArgs) Handles cmdMedianColor.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' Same debug-render, pick and rebuild sequence as cmdUpColor_Click, applied to
			' ColorMedian and lblMedianColor.
			UpdateTranslateColors()
			goUserInterface.DisplayDebugColors = True
			goUserInterface.Render()

			Dim selColor As Drawing.Color = Drawing.Color.FromArgb(ReverseColor(goTransform.ColorMedian))
			If PickColor(selColor) Then
				mbDirty = True
				lblMedianColor.BackColor = selColor
				goTransform.ColorMedian = ReverseColor(selColor.ToArgb)
				UpdateTranslateColors()
				goMouse.Busy()

				goWorld.UpdateWorld(True)
				goUserInterface.Render()

				goMouse.Done()
			End If


		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdDownColor_Click(sender As System.Object, e As System.EventArgs) Handles cmdDownColor.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' Same debug-render, pick and rebuild sequence as cmdUpColor_Click, applied to
			' ColorDown and lblDownColor.
			UpdateTranslateColors()
			goUserInterface.DisplayDebugColors = True
			goUserInterface.Render()

			Dim selColor As Drawing.Color = Drawing.Color.FromArgb(ReverseColor(goTransform.ColorDown))
			If PickColor(selColor) Then
				mbDirty = True
				lblDownColor.BackColor = selColor
				goTransform.ColorDown = ReverseColor(selColor.ToArgb)
				UpdateTranslateColors()
				goMouse.Busy()

				goWorld.UpdateWorld(True)
				goUserInterface.Render()

				goMouse.Done()
			End If


		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub cmdHighlightColor_Click(sender As System.Object, e As System.EventArgs) Handles cmdHighlightColor.Click

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' The highlight color is stored without UpdateTranslateColors, UpdateWorld or Render.
			' The view keeps its previous look until a later redraw.
			Dim selColor As Drawing.Color = Drawing.Color.FromArgb(ReverseColor(goTransform.ColorHighLight))
			If PickColor(selColor) Then
				mbDirty = True
				lblHighLightColor.BackColor = selColor
				goTransform.ColorHighLight = ReverseColor(selColor.ToArgb)
			End If


		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub

	Private Sub hscBodyColorMultiplier_ValueChanged(sender As Object, e As System.EventArgs) Handles hscBodyColorMultiplier.ValueChanged

		Dim udtNativeException As ZenveLor.NATIVE_EXCEPTION_POINTERS = Nothing
		Dim strNativeStackInfo As String = String.Empty
		Dim blnWriteToLog As Boolean = True

		Try

			' While mbInitializing is set, value changes are ignored, so filling the scroll bar
			' from code neither marks the form dirty nor triggers a rebuild.
			If mbInitializing Then Exit Sub

			mbDirty = True

			UpdateTranslateColors()
			goUserInterface.DisplayDebugColors = True

			' Both scroll bars are passed, so the roof value is sent again unchanged whenever the
			' body value moves. The presets pass 500 for both.
			goTransform.SetSaturation(hscBodyColorMultiplier.Value, hscRoofColorMultiplier.Value)
			' Runs again after SetSaturation, so the translated colors are refreshed against the
			' new saturation before the world is rebuilt and rendered.
			UpdateTranslateColors()

			goWorld.UpdateWorld(True)
			goUserInterface.Render()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, strNativeStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, blnWriteToLog)
		End Try

	End Sub


End Class
