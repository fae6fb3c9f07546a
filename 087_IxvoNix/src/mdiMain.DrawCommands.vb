' Routes clicks on the chart drawing-tool, alert and profit-target toolbar items to the shared
' goConverted object, each time passing one enumeration value that names the tool or target mode.
' Most drop-down menu handlers first copy an image onto their parent drop-down button and only
' then issue the command, so the button reflects the last pick. Every handler guards its single
' call with a Try whose Catch is filtered by FilterNativeException, which gets the native
' exception pointers and sNative, whose text LogError then records after the managed stack trace.
' The handlers keep no state of their own beyond goConverted and the toolbar controls they touch.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Collections
Imports VB = Microsoft.VisualBasic
Imports ZenveLor


Partial Public Class mdiMain
    Inherits frmDirectX
    '   ----------------------------------------------------------------
    '	mdiMain [Partial Class #17]
    '		Responsible for drawing user interface components
    '	   ----------------------------------------------------------------
    Implements INSMouseForm
    Implements IVTMDIMainUI
    Implements IVTEXE
    Implements IWindowInfo

#Region " --------------- Event Procedures - ToolStrip ---------------- "

#Region " --------------- Event Procedures - ToolStrip - Draw Commands ---------------- "

    ''' <summary>
    ''' This button sits directly on the toolbar rather than inside a drop-down, so no parent button
    ''' image is changed before the command is sent.
    ''' </summary>
    Private Sub ToolStripButtonDrawRewardRisk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDrawRewardRisk.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDrawRewardRisk_Click"

        ' sNative starts as an empty string so that, when the filter adds no native text, the log
        ' message below still concatenates cleanly and ends with an empty native section.
        Dim sNative As String = String.Empty

        ' Only the goConverted call is inside the Try, so any failure while issuing the draw
        ' command is routed through the filtered Catch below.
        Try
            ' The enumeration value is the whole request: this handler passes no chart, price or
            ' mouse position, so goConverted alone decides how the reward/risk tool is placed.
            goConverted.DrawCommand(enuDrawCommand.enuDrawRewardRisk)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            ' The When clause runs FilterNativeException before the stack unwinds, which is why
            ' Marshal.GetExceptionPointers can still reach the native exception record at that
            ' point; if the filter returns False the exception is not caught here and keeps
            ' propagating. Inside the Catch, Visual Basic has already set Err from myException, so
            ' Err.Number and Err.Description describe this same failure. The final True is passed
            ' to LogError unchanged.
            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' Like the reward/risk button, the text tool is a plain toolbar button, so the handler only
    ''' forwards enuDrawText and leaves every image alone.
    ''' </summary>
    Private Sub ToolStripButtonDrawText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDrawText.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDrawText_Click"

        Dim sNative As String = String.Empty

        Try
            goConverted.DrawCommand(enuDrawCommand.enuDrawText)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            ' The logged text is laid out as the managed stack trace, a blank line, the header
            ' "NATIVE EXCEPTION INFO/STACK:", a line break and then sNative; with an empty sNative
            ' the message simply ends after the header line.
            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' The signal menu items change no button image, unlike the enhanced drop-down items further
    ''' down, so their parent control keeps whatever image it already had.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawLongSignal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawLongSignal.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawLongSignal_Click"

        Dim sNative As String = String.Empty

        Try
            ' enuDrawLongSignal is the only thing that separates this handler from its short
            ' counterpart below.
            goConverted.DrawCommand(enuDrawCommand.enuDrawLongSignal)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawShortSignal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawShortSignal.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawShortSignal_Click"

        Dim sNative As String = String.Empty

        Try
            ' Same path as the long signal handler, but with enuDrawShortSignal as the command
            ' value.
            goConverted.DrawCommand(enuDrawCommand.enuDrawShortSignal)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawReinforcingLongSignal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawReinforcingLongSignal.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawReinforcingLongSignal_Click"

        Dim sNative As String = String.Empty

        Try
            ' The reinforcing long signal has its own enumeration value, distinct from the plain
            ' long signal above.
            goConverted.DrawCommand(enuDrawCommand.enuDrawReinforcingLongSignal)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawReinforcedShortSignal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawReinforcedShortSignal.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawReinforcedShortSignal_Click"

        Dim sNative As String = String.Empty

        Try
            ' The handler name says Reinforced while the value passed is
            ' enuDrawReinforcingShortSignal, the short counterpart of the value sent by the
            ' reinforcing long handler.
            goConverted.DrawCommand(enuDrawCommand.enuDrawReinforcingShortSignal)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' First handler in the group under ToolStripDropDownButtonDrawEnhancedOne; the handlers of
    ''' this group write to that one shared button image.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawAndrewPitchfork_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawAndrewPitchfork.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawAndrewPitchfork_Click"

        Dim sNative As String = String.Empty

        Try
            ' The image is assigned before DrawCommand runs, so if the command throws, the
            ' drop-down button already shows the pitchfork image, because nothing in the Catch
            ' puts the old image back.
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawAndrewPitchfork.Image
            goConverted.DrawCommand(enuDrawCommand.enuPitchfork)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawCycleLines_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawCycleLines.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawCycleLines_Click"

        Dim sNative As String = String.Empty

        Try
            ' Copying the clicked item's image onto the parent button lets the last chosen tool
            ' stay visible after the drop-down closes.
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawCycleLines.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawCycleLines)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawFibonacciArc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawFibonacciArc.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawFibonacciArc_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawCycleLines.Image
            ' The Fibonacci arc uses its own value, enuFibonacciArc, even though it shares the
            ' drop-down and its image step with the cycle lines handler.
            goConverted.DrawCommand(enuDrawCommand.enuFibonacciArc)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawFibonacciExtensions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawFibonacciExtensions.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawFibonacciExtensions_Click"

        Dim sNative As String = String.Empty

        Try
            ' Image first, then command, the same order as the other handlers in this drop-down;
            ' the command value here is enuDrawFibonacciExt.
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawFibonacciExtensions.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawFibonacciExt)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawGannFan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawGannFan.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawGannFan_Click"

        Dim sNative As String = String.Empty

        Try
            ' Gann fan requests go out as enuGannFan; the drawing itself is done by goConverted
            ' once the command is set.
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawGannFan.Image
            goConverted.DrawCommand(enuDrawCommand.enuGannFan)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' The menu item is named for Raff regression, while the command sent is enuRegressionChannel,
    ''' so that enumeration value is what the receiving code sees.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawRaffRegression_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawRaffRegression.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawRaffRegression_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawRaffRegression.Image
            goConverted.DrawCommand(enuDrawCommand.enuRegressionChannel)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawTironeLevels_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawTironeLevels.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawTironeLevels_Click"

        Dim sNative As String = String.Empty

        Try
            ' Tirone levels are the last tool in the first enhanced drop-down to update
            ' ToolStripDropDownButtonDrawEnhancedOne.
            Me.ToolStripDropDownButtonDrawEnhancedOne.Image = Me.ToolStripMenuItemDrawTironeLevels.Image
            goConverted.DrawCommand(enuDrawCommand.enuTironeLevels)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' From here the handlers write to ToolStripDropDownButtonDrawEnhancedTwo, so the two groups
    ''' track their last pick separately; for example, choosing Gann fan and then Arc leaves the
    ''' first button showing the fan image and the second showing the arc image.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawArc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawArc.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawArc_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = Me.ToolStripMenuItemDrawArc.Image
            ' enuDrawArc is sent only after the second drop-down's image has been updated.
            goConverted.DrawCommand(enuDrawCommand.enuDrawArc)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawArrow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawArrow.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawArrow_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = Me.ToolStripMenuItemDrawArrow.Image
            ' Arrow follows the same order: the parent image is swapped, then enuDrawArrow is
            ' issued.
            goConverted.DrawCommand(enuDrawCommand.enuDrawArrow)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' The item name spells Elipse, while the command value is enuDrawEllipse; both names are used
    ''' exactly as they stand.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawElipse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawElipse.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawElipse_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = Me.ToolStripMenuItemDrawElipse.Image
            goConverted.DrawCommand(enuDrawCommand.enuDrawEllipse)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawParallelLines_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawParallelLines.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawParallelLines_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = Me.ToolStripMenuItemDrawParallelLines.Image
            ' Parallel lines send enuDrawParallelLines; like the rest of this drop-down, no extra
            ' arguments are passed.
            goConverted.DrawCommand(enuDrawCommand.enuDrawParallelLines)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawRectangle_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawRectangle.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawRectangle_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = Me.ToolStripMenuItemDrawRectangle.Image
            ' enuDrawRectangle is issued after the image copy, so a failure in DrawCommand still
            ' leaves the rectangle image on the parent button.
            goConverted.DrawCommand(enuDrawCommand.enuDrawRectangle)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawVLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawVLine.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawVLine_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonDrawEnhancedTwo.Image = Me.ToolStripMenuItemDrawVLine.Image
            ' The VLine item is the last entry in the second drop-down group and passes
            ' enuDrawVLine.
            goConverted.DrawCommand(enuDrawCommand.enuDrawVLine)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' The fulcrum button sits on the toolbar itself, so it changes no image; the separate fulcrum
    ''' display list handler further down opens the list instead of drawing.
    ''' </summary>
    Private Sub ToolStripButtonDrawFulcrum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDrawFulcrum.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDrawFulcrum_Click"

        Dim sNative As String = String.Empty

        Try
            goConverted.DrawCommand(enuDrawCommand.enuDrawFulcrum)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripButtonOptionFinderProfitTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonOptionFinderProfitTarget.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonOptionFinderProfitTarget_Click"

        Dim sNative As String = String.Empty

        Try
            ' The option finder profit target button maps to enuDrawTarget, a different value from
            ' the dynamic target modes handled at the end of this file.
            goConverted.DrawCommand(enuDrawCommand.enuDrawTarget)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripButtonOptionFinderInsideRange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonOptionFinderInsideRange.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonOptionFinderInsideRange_Click"

        Dim sNative As String = String.Empty

        Try
            ' The inside-range button sends enuDrawInRange.
            goConverted.DrawCommand(enuDrawCommand.enuDrawInRange)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripButtonDoubleRanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDoubleRanges.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDoubleRanges_Click"

        Dim sNative As String = String.Empty

        Try
            ' The double ranges button sends enuDrawOutRange, the counterpart of the inside-range
            ' value above.
            goConverted.DrawCommand(enuDrawCommand.enuDrawOutRange)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub

#End Region
#Region " --------------- Event Procedures - ToolStrip - Alerts ---------------- "

    ''' <summary>
    ''' The alert handlers form a third group that writes only to ToolStripDropDownButtonAlerts,
    ''' separate from both enhanced drawing drop-downs.
    ''' </summary>
    Private Sub ToolStripMenuItemDrawTrendlineAlert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawTrendlineAlert.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawTrendlineAlert_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonAlerts.Image = Me.ToolStripMenuItemDrawTrendlineAlert.Image
            ' Alerts are started through the same DrawCommand entry point as the drawing tools;
            ' only the enumeration value, enuDrawTrendlineAlert, marks this as an alert.
            goConverted.DrawCommand(enuDrawCommand.enuDrawTrendlineAlert)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawSupResAlert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawSupResAlert.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawSupResAlert_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonAlerts.Image = Me.ToolStripMenuItemDrawSupResAlert.Image
            ' Support/resistance alerts follow the same order, image first and then
            ' enuDrawSupResAlert.
            goConverted.DrawCommand(enuDrawCommand.enuDrawSupResAlert)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripMenuItemDrawEightsAlert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItemDrawEightsAlert.Click
        Const PROCEDURE_NAME As String = "ToolStripMenuItemDrawEightsAlert_Click"

        Dim sNative As String = String.Empty

        Try
            Me.ToolStripDropDownButtonAlerts.Image = Me.ToolStripMenuItemDrawEightsAlert.Image
            ' enuDrawEightsAlert is the last alert value; its image replaces whichever alert image
            ' the button showed before.
            goConverted.DrawCommand(enuDrawCommand.enuDrawEightsAlert)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub

#End Region
    ''' <summary>
    ''' Unlike the handlers above, this one issues no draw command but calls
    ''' goConverted.mnuViewFulcrumManagerClick directly, with the same error filtering around it.
    ''' </summary>
    Private Sub ToolStripFulcrumDisplayList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripFulcrumDisplayList.Click
        Const PROCEDURE_NAME As String = "ToolStripFulcrumDisplayList_Click"

        Dim sNative As String = String.Empty

        Try
            goConverted.mnuViewFulcrumManagerClick()

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' The dynamic profit target buttons call DrawDynamicTarget with an enuTargetMode value rather
    ''' than DrawCommand with an enuDrawCommand value.
    ''' </summary>
    Private Sub ToolStripButtonDynamicProfitLongTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDynamicProfitLongTarget.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDynamicProfitLongTarget_Click"

        Dim sNative As String = String.Empty

        Try
            ' enuLong selects the long mode; this toolbar button changes no image before the call.
            goConverted.DrawDynamicTarget(enuTargetMode.enuLong)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    Private Sub ToolStripButtonDynamicProfitShortTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDynamicProfitShortTarget.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDynamicProfitShortTarget_Click"

        Dim sNative As String = String.Empty

        Try
            ' Same call as the long button, with enuShort selecting the short mode.
            goConverted.DrawDynamicTarget(enuTargetMode.enuShort)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' This passes enuTargetMode.enuAuto through the same call as the long and short buttons.
    ''' </summary>
    Private Sub ToolStripButtonDynamicProfitAutoTarget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDynamicProfitAutoTarget.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDynamicProfitAutoTarget_Click"

        Dim sNative As String = String.Empty

        Try
            ' As with the long and short buttons, nothing on the toolbar is changed here; the mode
            ' value is the only input.
            goConverted.DrawDynamicTarget(enuTargetMode.enuAuto)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub
    ''' <summary>
    ''' This passes enuTargetMode.enuNone through the same DrawDynamicTarget call, so all four target
    ''' buttons share one entry point.
    ''' </summary>
    Private Sub ToolStripButtonDynamicProfitNone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripButtonDynamicProfitNone.Click
        Const PROCEDURE_NAME As String = "ToolStripButtonDynamicProfitNone_Click"

        Dim sNative As String = String.Empty

        Try
            ' Errors from this call take the same filtered Catch and LogError path as every other
            ' handler here.
            goConverted.DrawDynamicTarget(enuTargetMode.enuNone)

        Catch myException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)

            Call LogError(myException, VB.Err.Number, VB.Err.Description, myException.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)

        End Try

    End Sub

#End Region

End Class
