' Handles the events of the wrapped color chart (moColorChart), recording every pane, area, zone,
' rule, priority, color or symbol change by setting mbDirty. Changes to rules, colors, priorities
' and symbols are also passed on as this template's own events, sending Me as the sender, and are
' then followed by Refresh(). Each handler uses the same Try/Catch with an exception filter. The
' filter gets the native exception pointers and sNativeStackTrace, and LogError reports the
' managed stack trace followed by that native trace. When the filter returns False, the Catch
' block is skipped and the exception goes on to whoever raised the chart event.
Option Strict On
Option Explicit On

Imports ZenveLor

Partial Public Class CChartTemplate
    Implements IOTVBAScriptNotify
    Implements IChartTemplate
    Implements System.IDisposable

#Region " Chart View Event Handlers "

    ''' <summary>
    ''' Structural changes such as this one only mark the template dirty. They raise no event and do
    ''' not call Refresh.
    ''' </summary>
    Private Sub moColorChart_AreaDeleted(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal sArea As String) Handles moColorChart.AreaDeleted

        ' Declared outside the Try so that both the When filter and the Catch body can use it. It
        ' starts empty, so if the filter supplies no native trace, the log gets only the heading
        ' text.
        Dim sNativeStackTrace As String = String.Empty

        Try

            mbDirty = True

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            ' The final True argument is passed in the same way by every handler in this region.
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' Like AreaDeleted, this only sets the dirty flag. Neither oColorChart nor nIndex is used.
    ''' </summary>
    Private Sub moColorChart_PaneAdded(ByVal oColorChart As CColorChart, ByVal nIndex As Integer) Handles moColorChart.PaneAdded

        Dim sNativeStackTrace As String = String.Empty

        Try

            mbDirty = True

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try
    End Sub

    ''' <summary>
    ''' The old chart zone is received but not used. Only the dirty flag changes.
    ''' </summary>
    Private Sub moColorChart_ChartZoneChanged(ByVal nPaneIndex As Integer, ByVal nOldChartZone As enuPCDChartZone) Handles moColorChart.ChartZoneChanged

        Dim sNativeStackTrace As String = String.Empty

        Try

            mbDirty = True

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' Only the dirty flag is set. The deleted pane's name and zone are not passed on.
    ''' </summary>
    Private Sub moColorChart_PaneDeleted(ByVal oColorChart As CColorChart, ByVal nIndex As Integer, ByVal sPane As String, ByVal nChartZone As enuPCDChartZone) Handles moColorChart.PaneDeleted

        Dim sNativeStackTrace As String = String.Empty

        Try

            mbDirty = True

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' Color changes are applied in this order: mark dirty, notify subscribers, then redraw. If a
    ''' subscriber throws, Refresh is skipped, but mbDirty is already True.
    ''' </summary>
    Private Sub moColorChart_ColorChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal tOldColor As System.Drawing.Color) Handles moColorChart.ColorChanged

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbDirty = True
            ' ToOle turns the old color into an OLE color integer for the event. For example, pure
            ' red (R=255, G=0, B=0) becomes 255, because red sits in the low byte.
            RaiseEvent ColorChartColorChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, System.Drawing.ColorTranslator.ToOle(tOldColor))
            ' Redraws only after subscribers have handled the event, so the new color is seen once
            ' their handlers return.
            Refresh()

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' A new rule is passed on with the pane, area and rule indexes, which together locate it.
    ''' </summary>
    Private Sub moColorChart_RuleAdded(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer) Handles moColorChart.RuleAdded

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbDirty = True
            RaiseEvent ColorChartRuleAdded(Me, nPaneIndex, nAreaIndex, nRuleIndex)
            Refresh()

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' sOldRule is forwarded unchanged, so subscribers can compare it with the rule now stored at
    ''' the same indexes.
    ''' </summary>
    Private Sub moColorChart_RuleChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldRule As String) Handles moColorChart.RuleChanged

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbDirty = True
            RaiseEvent ColorChartRuleChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, sOldRule)
            Refresh()

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' The handler receives the deleted rule's old priority, text, color and symbol.
    ''' </summary>
    Private Sub moColorChart_RuleDeleted(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nOldPriority As Integer, ByVal sOldRule As String, ByVal tOldColor As System.Drawing.Color, ByVal sOldSymbol As String) Handles moColorChart.RuleDeleted

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbDirty = True
            ' The raised event carries the old priority, rule text and color, with the color
            ' turned into an OLE integer in the same way as in ColorChanged.
            RaiseEvent ColorChartRuleDeleted(Me, nPaneIndex, nAreaIndex, nRuleIndex, nOldPriority, sOldRule, System.Drawing.ColorTranslator.ToOle(tOldColor))
            Refresh()

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' nRuleIndex is the rule's position before the priority change, and nNewRuleIndex is its
    ''' position after. Both are forwarded so subscribers can follow the move.
    ''' </summary>
    Private Sub moColorChart_PriorityChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal nNewRuleIndex As Integer) Handles moColorChart.PriorityChanged

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbDirty = True
            RaiseEvent ColorChartPriorityChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, nNewRuleIndex)
            Refresh()

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

    ''' <summary>
    ''' Symbol changes follow the same steps as rule changes. The old symbol text is forwarded and
    ''' the chart is redrawn.
    ''' </summary>
    Private Sub moColorChart_SymbolChanged(ByVal nPaneIndex As Integer, ByVal nAreaIndex As Integer, ByVal nRuleIndex As Integer, ByVal sOldSymbol As String) Handles moColorChart.SymbolChanged

        Dim sNativeStackTrace As String = String.Empty

        Try
            mbDirty = True
            RaiseEvent ColorChartSymbolChanged(Me, nPaneIndex, nAreaIndex, nRuleIndex, sOldSymbol)
            Refresh()

        Catch oEx As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStackTrace)
            modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)

        End Try

    End Sub

#End Region

End Class
