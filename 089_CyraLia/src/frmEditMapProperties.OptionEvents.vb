' Applies the form's display options: scroll bars, check boxes, a text box and two color buttons
' each write one setting on goUserInterface (or goTransform), set mbDirty to record an unsaved
' change, and redraw with goUserInterface.Render. The scroll-bar and text-box handlers return at
' once while mbInitializing is True, so values put into the controls by code leave mbDirty and the
' renderer alone; the check-box and color-button handlers have no such guard. Handlers that change
' colors or group and chart opaqueness call goWorld.UpdateWorld(True) before Render. Every
' handler's Catch runs only when FilterNativeException returns True; any other exception is not
' caught here.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modConstants
Imports VTVotingEngine110.modVotingConstants
Imports VelnoMex.CUtility
Imports ZenveLor.modGlobalClass
Imports ZenveLor.modEnumerations
Imports ZenveLor.modAPI
Imports VelnoMex.modUtility
Imports ZenveLor.modOTError
Imports VTProcess110.modMain
Imports VelnoMex.modUtilityMain

Partial Public Class frmEditMapProperties
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Each call reads both multiplier bars, so this handler and the two roof handlers pass the
    ''' same pair to SetSaturation, whichever bar moved. UpdateTranslateColors runs once before and
    ''' once after SetSaturation; only the second call comes after the new saturation values are
    ''' set.
    ''' </summary>
    Private Sub hscBodyColorMultiplier_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscBodyColorMultiplier.Scroll
        Dim sProc As String = String.Empty
        Try
            ' While mbInitializing is True the handler returns before touching mbDirty,
            ' goTransform or the renderer.
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            UpdateTranslateColors()
            ' Any move of either multiplier bar turns DisplayDebugColors on; nothing in this file
            ' turns it off again.
            goUserInterface.DisplayDebugColors = True

            goTransform.SetSaturation(hscBodyColorMultiplier.Value, hscRoofColorMultiplier.Value)

            'Update the colors.
            UpdateTranslateColors()

            ' The world is updated before Render in each handler that calls UpdateWorld, so the
            ' redraw comes after the update.
            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            ' The log text is the stack trace, a blank line, a fixed header and then sProc, the
            ' string handed to FilterNativeException.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' The bar's integer value is scaled to a fraction, e.g. 40 becomes 0.4F; the same steps run
    ''' from the Scroll handler below.
    ''' </summary>
    Private Sub hscGroupOpaqueness_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscGroupOpaqueness.ValueChanged
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            ' Dividing by 100.0F makes a Single result, so values such as 37 give 0.37 rather than
            ' a rounded whole number.
            goUserInterface.GroupOpaqueness = (hscGroupOpaqueness.Value / 100.0F)
            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the ValueChanged handler; a drag that raises both events runs the update and
    ''' redraw twice.
    ''' </summary>
    Private Sub hscGroupOpaqueness_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscGroupOpaqueness.Scroll
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            goUserInterface.GroupOpaqueness = (hscGroupOpaqueness.Value / 100.0F)
            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Chart opaqueness follows the group pattern: value / 100, world update, then redraw; e.g. 100
    ''' gives 1.0F.
    ''' </summary>
    Private Sub hscChartOpaqueness_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscChartOpaqueness.ValueChanged
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            goUserInterface.ChartBookOpaqueness = (hscChartOpaqueness.Value / 100.0F)
            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the chart ValueChanged handler above.
    ''' </summary>
    Private Sub hscChartOpaqueness_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscChartOpaqueness.Scroll
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            goUserInterface.ChartBookOpaqueness = (hscChartOpaqueness.Value / 100.0F)
            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' The check-box Click handlers have no mbInitializing check; each copies Checked straight into
    ''' one goUserInterface flag and redraws without a world update.
    ''' </summary>
    Private Sub chkShowGrid_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowGrid.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.DisplayWorldGrid = chkShowGrid.Checked

            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checked is written to TextVisible, then the view is redrawn.
    ''' </summary>
    Private Sub chkGroupNames_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkGroupNames.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.TextVisible = chkGroupNames.Checked

            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checked is written to MouseInfoEnabled, then the view is redrawn.
    ''' </summary>
    Private Sub chkDisplaySymbolInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisplaySymbolInfo.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.MouseInfoEnabled = chkDisplaySymbolInfo.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' The box disables auto-sort, so the property takes its opposite; every click marks the
    ''' settings changed and redraws.
    ''' </summary>
    Private Sub chkAutoSortPlateCylinders_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoSortPlateCylinders.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.AutoSortPlateCylinders = Not chkAutoSortPlateCylinders.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checked is written to DisplayTooltips, then the view is redrawn.
    ''' </summary>
    Private Sub chkDisplayTooltips_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisplayTooltips.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.DisplayTooltips = chkDisplayTooltips.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' The four signal check boxes that follow each drive their own display flag the same way.
    ''' </summary>
    Private Sub chkDisplayExitSignals_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisplayExitSignals.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.DisplayExitSignals = chkDisplayExitSignals.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub chkDisplayInTradeSignals_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisplayInTradeSignals.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.DisplayInTradeSignals = chkDisplayInTradeSignals.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub chkDisplayNewSignals_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisplayNewSignals.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.DisplayNewSignals = chkDisplayNewSignals.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub chkDisplayReinforcedSignals_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisplayReinforcedSignals.Click
        Dim sProc As String = String.Empty
        Try
            mbDirty = True
            goUserInterface.DisplayReinforcedSignals = chkDisplayReinforcedSignals.Checked
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every keystroke; text that fails a check is ignored without a message, and the
    ''' previous NumBlinkSeconds stays in effect.
    ''' </summary>
    Private Sub txtNumBlinkSeconds_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNumBlinkSeconds.TextChanged
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            ' IsNumeric rejects empty text and partial entries such as "-" or ".", so typing is
            ' not interrupted by conversion errors.
            If Not IsNumeric(txtNumBlinkSeconds.Text) Then Exit Sub

            ' The sign test uses CSng so fractional text such as "-0.5" is also caught before
            ' conversion.
            If CSng(txtNumBlinkSeconds.Text) < 0 Then Exit Sub

            mbDirty = True
            ' CInt rounds half to even, so "2.5" stores 2 and "3.5" stores 4.
            goUserInterface.NumBlinkSeconds = CInt(txtNumBlinkSeconds.Text)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as the body multiplier handler; both bar values go to SetSaturation even when
    ''' only the roof bar moved.
    ''' </summary>
    Private Sub hscRoofColorMultiplier_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscRoofColorMultiplier.ValueChanged
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            UpdateTranslateColors()
            goUserInterface.DisplayDebugColors = True

            goTransform.SetSaturation(hscBodyColorMultiplier.Value, hscRoofColorMultiplier.Value)

            'Update the colors.
            UpdateTranslateColors()

            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the roof ValueChanged handler; a drag that raises both events repeats them.
    ''' </summary>
    Private Sub hscRoofColorMultiplier_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscRoofColorMultiplier.Scroll
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            UpdateTranslateColors()
            goUserInterface.DisplayDebugColors = True

            goTransform.SetSaturation(hscBodyColorMultiplier.Value, hscRoofColorMultiplier.Value)

            'Update the colors.
            UpdateTranslateColors()

            goWorld.UpdateWorld(True)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Control and floor opaqueness only redraw; unlike the group and chart handlers they do not
    ''' call UpdateWorld.
    ''' </summary>
    Private Sub hscControlOpaqueness_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscControlOpaqueness.ValueChanged
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            ' e.g. a value of 65 sets Opaqueness to 0.65F.
            goUserInterface.Opaqueness = (hscControlOpaqueness.Value / 100.0F)

            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    Private Sub hscControlOpaqueness_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscControlOpaqueness.Scroll
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            goUserInterface.Opaqueness = (hscControlOpaqueness.Value / 100.0F)

            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Floor opaqueness is written to PlaneOpaqueness as value / 100, then redrawn.
    ''' </summary>
    Private Sub hscFloorOpaqueness_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscFloorOpaqueness.ValueChanged
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            goUserInterface.PlaneOpaqueness = (hscFloorOpaqueness.Value / 100.0F)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as the floor ValueChanged handler above.
    ''' </summary>
    Private Sub hscFloorOpaqueness_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscFloorOpaqueness.Scroll
        Dim sProc As String = String.Empty
        Try
            If mbInitializing = True Then Exit Sub

            mbDirty = True
            goUserInterface.PlaneOpaqueness = (hscFloorOpaqueness.Value / 100.0F)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' The bar value becomes a gray level: the same byte is repeated in all three color positions
    ''' and converted to an Integer.
    ''' </summary>
    Private Sub hscAmbientLight_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hscAmbientLight.ValueChanged
        Dim sProc As String = String.Empty
        Try
            Dim sTemp As String
            If mbInitializing = True Then Exit Sub

            ' Hex gives no leading zero, so a one-digit result is padded; e.g. 10 gives "A", which
            ' becomes "0A", while 200 gives "C8" unchanged.
            sTemp = TIIf(Len(Hex(hscAmbientLight.Value)) = 2, "", "0") & Hex(hscAmbientLight.Value)
            ' For 10 this builds "&H000A0A0A"; CInt reads the &H prefix as hexadecimal, giving
            ' 658954, with the top byte zero.
            sTemp = "&H00" & sTemp & sTemp & sTemp

            mbDirty = True
            goUserInterface.D3DAmbientLight = CInt(sTemp)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same conversion as the ValueChanged handler above; both events can run it for one drag.
    ''' </summary>
    Private Sub hscAmbientLight_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscAmbientLight.Scroll
        Dim sProc As String = String.Empty
        Try
            Dim sTemp As String
            If mbInitializing = True Then Exit Sub

            sTemp = TIIf(Len(Hex(hscAmbientLight.Value)) = 2, "", "0") & Hex(hscAmbientLight.Value)
            sTemp = "&H00" & sTemp & sTemp & sTemp

            mbDirty = True
            goUserInterface.D3DAmbientLight = CInt(sTemp)
            goUserInterface.Render()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the floor plane color into three bytes, packs them into one Integer for the color
    ''' picker, and on confirmation splits the chosen color back into bytes for PlaneSetColor.
    ''' </summary>
    Private Sub cmdFloorColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFloorColor.Click
        Dim sProc As String = String.Empty
        Dim bRed, bGreen, bBlue As Byte
        Dim lColor As Integer
        Try
            Dim tColor As Color
            Dim sTemp As String

            ' PlaneGetColor takes its arguments in blue, green, red order; PlaneSetColor below
            ' uses the same order.
            goUserInterface.PlaneGetColor(bBlue, bGreen, bRed)

            ' Each byte is padded to two hex digits so the string is always "&H00" plus six
            ' digits; e.g. red 18, green 52, blue 86 gives "&H00123456", which CInt reads as
            ' 1193046.
            sTemp = "&H00" & TIIf(Len(Hex(bRed)) = 2, "", "0") & Hex(bRed) & TIIf(Len(Hex(bGreen)) = 2, "", "0") & Hex(bGreen) & TIIf(Len(Hex(bBlue)) = 2, "", "0") & Hex(bBlue)
            lColor = CInt(sTemp)
            tColor = System.Drawing.Color.FromArgb(ReverseColor(lColor))

            ' When PickColor returns anything but True, mbDirty, the label and the plane color are
            ' all left unchanged.
            If PickColor(tColor) = True Then
                mbDirty = True
                lblFloorColor.BackColor = tColor
                ' The mask 16777215 keeps only the low 24 bits, so lColor is never negative and
                ' each Mod 256 below gives 0 to 255, which fits the Byte variables.
                lColor = ReverseColor(tColor.ToArgb) And 16777215
                ' Splitting 1193046 (&H123456) gives red 1193046 \ 65536 = 18, green 4660 Mod 256
                ' = 52 and blue 86.
                bRed = (lColor \ 65536) Mod 256
                bGreen = (lColor \ 256) Mod 256
                bBlue = (lColor \ 1) Mod 256
                ' This handler never calls Render, unlike the text-color handler.
                Call goUserInterface.PlaneSetColor(bBlue, bGreen, bRed)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub

    ''' <summary>
    ''' The text color keeps an alpha byte in goUserInterface; it is removed before the picker sees
    ''' the color and put back afterwards.
    ''' </summary>
    Private Sub cmdTextColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTextColor.Click
        Dim sProc As String = String.Empty
        Try
            ' And 16777215 clears the top byte, so only the three color bytes reach ReverseColor
            ' and the picker.
            Dim tColor As Color = Color.FromArgb(ReverseColor(goUserInterface.TextColor And 16777215))
            If PickColor(tColor) = True Then
                mbDirty = True
                lblTextColor.BackColor = tColor
                ' Or &HFF000000 sets the top byte to FF whatever ReverseColor returns there, so
                ' the stored color always has that byte set.
                goUserInterface.TextColor = ReverseColor(tColor.ToArgb) Or &HFF000000
                goUserInterface.Render()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProc)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProc, True)
        End Try
    End Sub
End Class
