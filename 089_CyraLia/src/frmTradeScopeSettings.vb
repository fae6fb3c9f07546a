' Hosts a TradeScope settings control, loads it from a chart template and writes each change the
' control reports straight back into that template. Initialize must run first, because the change
' handler does nothing until a template is stored in moTemplate. Edits reach the stored template
' while the dialog is open, and it is refreshed when Dirty is set. GetValues copies the control's
' current values into whatever template the caller passes, and OK closes the dialog with
' DialogResult.OK.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Public Class frmTradeScopeSettings
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' WithEvents lets UpdateTradeScopeTab handle the control's change event.
    ''' </summary>
    Private WithEvents ctlTradeScopeSettings1 As New ctlTradeScopeSettings
    Private WithEvents moTemplate As CChartTemplate


    Protected Overrides Sub TranslateForm()

        Me.Text = TL("TradeScope Settings")
        cmdOK.Text = TL("&OK")

    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ' Sizes the embedded control using lblctlTradeScopeSettings.
        ctlTradeScopeSettings1.SetControlSize(lblctlTradeScopeSettings)
    End Sub


    Public Sub Initialize(ByVal oTemplate As CChartTemplate)
        Dim sST As String = String.Empty
        Try
            ' Stored before the control is loaded, so any change event raised during loading
            ' already has a template to write to.
            moTemplate = oTemplate
            ctlTradeScopeSettings1.Initialize(oTemplate.TradeScope, oTemplate.SymbolTradeScope, oTemplate.TradeScopeLowColor, oTemplate.TradeScopeMiddleColor, oTemplate.TradeScopeHighColor, oTemplate.TradeScopeLowColorValue, oTemplate.TradeScopeMiddleColorValue, oTemplate.TradeScopeHighColorValue, oTemplate.HorizontalMargin, oTemplate.AdjustVerticalScale, oTemplate.TradeScopePlotHistorical)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sST)
            ' The filter runs before the stack unwinds and fills sST, which is appended after the
            ' managed trace; exceptions the filter rejects propagate to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sST, False)
        End Try

    End Sub

    Public Sub GetValues(ByRef oTemplate As CChartTemplate)
        Dim sST As String = String.Empty
        Try
            ' The target template comes from the caller and need not be the one held in
            ' moTemplate.
            ctlTradeScopeSettings1.GetValues(oTemplate)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sST)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sST, False)
        End Try

    End Sub

    Private Sub UpdateTradeScopeTab(ByVal sTradeScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nHorizontalMargin As Integer, ByVal bAdjustVerticalScale As Boolean, ByVal bPlotHistorical As Boolean) Handles ctlTradeScopeSettings1.UpdateTradeScopeTab
        Dim sST As String = String.Empty
        Try

            ' Change events that arrive before Initialize are ignored.
            If moTemplate Is Nothing Then Return
            goMouse.Busy()
            moTemplate.TradeScope = sTradeScope
            moTemplate.SymbolTradeScope = bSymbol
            moTemplate.TradeScopeLowColor = nLowColor
            moTemplate.TradeScopeMiddleColor = nMiddleColor
            moTemplate.TradeScopeHighColor = nHighColor
            moTemplate.TradeScopeLowColorValue = fLowColorValue
            moTemplate.TradeScopeMiddleColorValue = fMiddleColorValue
            moTemplate.TradeScopeHighColorValue = fHighColorValue
            moTemplate.HorizontalMargin = nHorizontalMargin
            moTemplate.AdjustVerticalScale = bAdjustVerticalScale
            moTemplate.TradeScopePlotHistorical = bPlotHistorical

            ' Refresh runs only when Dirty reports a pending change after the assignments above.
            If moTemplate.Dirty Then
                moTemplate.Refresh()
            End If
            goMouse.Done()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sST)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sST, True)
        End Try

    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sST As String = String.Empty
        Try

            ' DialogResult is set before Close, so a caller of ShowDialog sees OK and can then
            ' read the settings through GetValues.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sST)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sST, True)
        End Try

    End Sub

End Class
