' Hosts a throttle-orders control in a form and connects it to the rest of the application.
' Initialize must run first. It stores the data manager and utility objects and sizes the control
' from a designer label. It then initializes the control with the default broker and account,
' using settings read from the brokerage database, and loads the trades to close and the trades to
' enter. A chart request from the control goes to the utility with the global main periodicity and
' compression, and submitting orders closes the form.
Option Strict On
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports VelnoMex.modUtilityMain
Imports System.Runtime.InteropServices

Public Class frmThrottleOrders

    ''' <summary>
    ''' Created with the form and declared WithEvents, so the control's chart and submit events
    ''' reach the handlers below.
    ''' </summary>
    Private WithEvents ctlThrottleOrders1 As New VelnoMex.ctlThrottleOrders

    ''' <summary>
    ''' Declared with the same parameters as the control's chart event; no shown code raises it.
    ''' </summary>
    Friend Event OnChartSymbol(ByVal sSymbol As String, _
                                ByVal sCountry As String, _
                                ByVal sExchange As String, _
                                ByVal nSymbolType As enuSymbolType)

    Private moDataManager As IDataManager
    Private moOTUtility As IOTUtility

    ''' <summary>
    ''' Relies on Initialize having set moOTUtility; without it the call fails on a null reference.
    ''' </summary>
    Private Sub ctlThrottleOrders_OnChartSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Handles ctlThrottleOrders1.OnChartSymbol
        Const sPROC_NAME As String = "ctlThrottleOrders_OnChartSymbol"
        Dim sNativeInfo As String = String.Empty

        Try

            moOTUtility.ReplaceChart(sSymbol, sCountry, sExchange, nSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression, False)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Public Sub Initialize(ByVal oDataManager As IDataManager, ByVal colTradesToClose As SortedList(Of String, TypeThrottleTrade), ByVal colTradesToEnter As SortedList(Of String, TypeThrottleTrade), ByVal bBaseThrottle As Boolean, ByVal oOTUtility As IOTUtility)
        Const sPROC_NAME As String = "Initialize"
        Dim oIni As CIni = Nothing
        Dim sNativeInfo As String = String.Empty

        Try
            moDataManager = oDataManager
            moOTUtility = oOTUtility
            ' Passes the designer label lblctlThrottleOrders1 so the control can size itself from
            ' it before it is initialized.
            ctlThrottleOrders1.SetControlSize(lblctlThrottleOrders1)

            oIni = New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)
            ctlThrottleOrders1.Initialize(oIni, goBrokerManager.DefaultBroker.Broker, goBrokerManager.DefaultBroker.DefaultAccount.AccountName, moDataManager)
            ' Disposing and clearing oIni here lets the Finally block skip it on success; if the
            ' control's Initialize throws, oIni is still set and Finally disposes it.
            oIni.Dispose()
            oIni = Nothing

            ' Trades to close are added before trades to enter; the Boolean argument tells the
            ' control which list is which.
            ctlThrottleOrders1.AddOrders(colTradesToClose, False)
            ctlThrottleOrders1.AddOrders(colTradesToEnter, True)

            ' Replaces the designer title "PrivoTra Trades" only when this is the base throttle.
            If bBaseThrottle = True Then
                Me.Text = "Trade Throttle Trades"
            End If

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Unlike the other handlers in this form, this one passes False as the last logging
            ' argument.
            modOTError.LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            If oIni IsNot Nothing Then oIni.Dispose()
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sProcName As String = "cmdClose_click"
        Dim sNativeInfo As String = String.Empty

        Try

            Me.Close()
        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Raised when the control submits its orders; the form then closes.
    ''' </summary>
    Private Sub ctlThrottleOrders1_OnSubmitOrders() Handles ctlThrottleOrders1.OnSubmitOrders
        Const sPROC_NAME As String = "ctlThrottleOrders1_OnSubmitOrders"
        Dim sNativeInfo As String = String.Empty

        Try
            Me.Close()
        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(exc, VB.Err.Number, VB.Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
End Class
