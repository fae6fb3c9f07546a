' Sets up the shared global objects for error logging, licensing, chart templates and easy setup,
' and shows the splash, CD-key, close-confirmation and pattern example dialogs through a
' COM-visible class. InitError should run first because it creates goBaseLib, starts the error log
' and registers the exit handlers. InitCore then stores the engines in globals and creates the
' managers that DisplayPatternTutor reads. Every method wraps its body in a Try whose Catch filter
' calls FilterNativeException and logs through LogError. An exception the filter rejects is not
' caught here and goes on to the caller.
Option Strict Off
Option Explicit On
Imports ZenveLor.modOTError
Imports VTProcess110.modProcess
Imports VTPatternEngine110.modPattern
Imports VTVotingEngine110.modVotingEngine
Imports VTEditor110.modEditor
Imports VTExchangeMgr110.modExchangeMgr
Imports VTIndicators110.modIndicators
Imports VTVBA110.modVBA
Imports VTGraphs110.modGraphs
Imports ZenveLor
Imports VelnoMex.modUtilityMain
Imports ADODB
Imports System.Runtime.InteropServices
Imports VTUIControls110.modUIForms
Imports VelnoMex
Imports VTVotingEngine110
Imports VTProcess110
Imports VTPatternEngine110
Imports VTVBA110
Imports ZenveLor.modOTLogger

''' <summary>
''' The two GUID strings are the COM class ID and interface ID, so changing either breaks callers
''' registered against the old ones.
''' </summary>
<ComClass("EB5DAA3E-56A6-465A-A036-340B6DFBD6D4", "DEECD9E1-65C6-452D-AE0C-8A72BBC6CD76")> _
Public Class CCoreLib


    ''' <summary>
    ''' Holds the splash form from InitializeSplashScreen until TerminateSplashScreen; ShowSplash
    ''' does nothing while it is Nothing.
    ''' </summary>
    Private moSplash As frmSplash


    ''' <summary>
    ''' Both logging layers get the same path and file name. goBaseLib is created before modOTError
    ''' is started. The four handlers are added on every call, so calling this twice makes each exit
    ''' event log twice.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String, ByVal oMouse As INSMouse, ByVal oProcess As IOTProcessStatus)
        Dim sNativeInfo As String = String.Empty
        Try


            'core lib init
            goBaseLib = New CBaseLib
            goBaseLib.InitError(sPath, sLogFileName, oMouse, oProcess)


            modOTError.InitError(sPath, sLogFileName)

            goMouse = oMouse

            'Set global exit handlers
            AddHandler Application.ApplicationExit, AddressOf ApplicationExitEventHandler
            AddHandler Application.ThreadExit, AddressOf ThreadExitEventHandler
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf DomainUnloadEventHandler
            AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf ProcessExitEventHandler

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' oChartTemplateMgr is ByRef and is always overwritten with the new manager, so the caller,
    ''' goChartTemplateMgr and goChartTemplateManager all share one instance.
    ''' </summary>
    Public Sub InitCore(ByVal oVotingEngineLib As CVotingEngineLib, ByVal oPatternManager As CPatternManager, ByRef oChartTemplateMgr As CChartTemplateMgr)
        Dim sNativeInfo As String = String.Empty
        Try

            goVotingEngineLib = oVotingEngineLib
            goPatternMgr = oPatternManager
            ' The licence object (090's CSecurity), made here as the other parts make theirs.
            If goSecurity Is Nothing Then goSecurity = New CSecurity
            goSecurity.Initialize()

            ' Each call replaces the chart template manager and the easy setup manager with new
            ' instances.
            goChartTemplateMgr = New CChartTemplateMgr
            goChartTemplateManager = goChartTemplateMgr
            oChartTemplateMgr = goChartTemplateMgr

            goEasySetupManager = New CEasySetupManager

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try


    End Sub

    ''' <summary>
    ''' Reruns only the licence initialization; if InitCore has not yet created goSecurity, nothing
    ''' happens.
    ''' </summary>
    Public Sub ReInitialize()
        Dim sNativeInfo As String = String.Empty
        Try
            If goSecurity IsNot Nothing Then
                goSecurity.Initialize()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' If the filter catches an exception here, the return value is never assigned, so the function
    ''' returns False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            ErrorOccurred = modOTError.ErrorOccurred()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Sub ResetError()
        Dim sNativeInfo As String = String.Empty
        Try

            ZenveLor.modOTError.ResetError()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    ' Purpose : This sub is just for testing purposes
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            ' IIf picks the error number, so passing True raises -1 and False raises -2; the Catch
            ' below then logs it like any other failure.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CVotingEngineLib.TestErrorHandling", "Testing error handling")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#Region ": Error Handling Constructs at Main Level"

    ''' <summary>
    ''' The last LogError argument is True in this handler and in the exit handlers, and False in
    ''' the public methods.
    ''' </summary>
    Private Sub GlobalThreadExceptionHandler(sender As Object, t As Threading.ThreadExceptionEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try

            Log("GLOBAL THREAD EXCEPTION CAUGHT...")

            ' The trace is copied before the rethrow because throwing an existing exception object
            ' replaces its StackTrace with the rethrow site.
            Dim strStackTrace As String = t.Exception.StackTrace

            ' Rethrowing inside this inner Try fills the VB Err object, so Err.Number passed to
            ' LogError comes from t.Exception.
            Try
                'add exception object to log
                Throw t.Exception
            Catch ex As Exception

                ' LogError gets a non-zero error number because we need this to indicate
                ' that this call comes from the global error handler where we don't know if the error has been
                ' corrected or not (looks like it's always acted upon as being corrected whereas it is likely that
                ' it's not)
                LogError(t.Exception, Err.Number, t.Exception.Message, strStackTrace, True)

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' ExceptionObject is typed as Object and need not be an Exception, so a generic exception with
    ''' the trace "N/A" stands in for anything else.
    ''' </summary>
    Private Sub GlobalAppDomainExceptionHandler(sender As Object, t As UnhandledExceptionEventArgs)
        Dim sNativeInfo As String = String.Empty
        Try

            Log("GLOBAL APPDOMAIN EXCEPTION CAUGHT...")


            Dim strStackTrace As String
            Dim oEx As Exception
            If TypeOf t.ExceptionObject Is Exception Then
                oEx = t.ExceptionObject
                strStackTrace = oEx.StackTrace
            Else
                oEx = New Exception("Unknown Exception")
                strStackTrace = "N/A"
            End If

            ' As in the thread handler, the rethrow only fills Err for LogError; the trace logged
            ' is the one captured before it.
            Try
                'add exception object to log
                Throw oEx
            Catch ex As Exception
                LogError(oEx, Err.Number, oEx.Message, strStackTrace, True)
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' When goGlobals.gbExit is True the exit is expected and nothing is logged. Otherwise,
    ''' including when goGlobals is Nothing, the current call stack is logged to show what started
    ''' the exit.
    ''' </summary>
    Private Sub ApplicationExitEventHandler(sender As Object, t As EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try

            If goGlobals IsNot Nothing Then
                If goGlobals.gbExit = True Then Exit Sub
            End If

            'why the App is closing?
            Log("APPLICATION EXIT EVENT HANDLER:")
            Dim oStackTrace As StackTrace = New StackTrace
            Log(oStackTrace.ToString)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same rule as the application exit handler: skipped when gbExit is True, otherwise logs the
    ''' call stack of the exiting thread.
    ''' </summary>
    Private Sub ThreadExitEventHandler(sender As Object, t As EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try

            If goGlobals IsNot Nothing Then
                If goGlobals.gbExit = True Then Exit Sub
            End If

            'why the application is closing?
            Log("THREAD EXIT EVENT HANDLER:")
            Dim oStackTrace As StackTrace = New StackTrace
            Log(oStackTrace.ToString)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the two handlers above, this one and the process exit handler log on every call
    ''' without checking gbExit.
    ''' </summary>
    Private Sub DomainUnloadEventHandler(sender As Object, t As EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try

            Log("DOMAIN UNLOAD EVENT HANDLER:")
            Dim oStackTrace As StackTrace = New StackTrace
            Log(oStackTrace.ToString)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub ProcessExitEventHandler(sender As Object, t As EventArgs)
        Dim sNativeInfo As String = String.Empty
        Try

            Log("PROCESS EXIT EVENT HANDLER:")
            Dim oStackTrace As StackTrace = New StackTrace
            Log(oStackTrace.ToString)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

#End Region

#Region "Splash"
    'PURPOSE: Initializes the splash screen
    Public Sub InitializeSplashScreen(ByVal sEdition As String, ByVal sVersion As String)
        Dim sNativeInfo As String = String.Empty
        Try

            ' The form is created and initialized but not shown; ShowSplash(True) displays it.
            moSplash = New frmSplash
            moSplash.Initialize(sEdition, sVersion)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    'PURPOSE: Hides splash screen
    Public Sub TerminateSplashScreen()
        Dim sNativeInfo As String = String.Empty
        Try
            ' A second call finds moSplash Nothing and only assigns Nothing again.
            If moSplash IsNot Nothing Then
                moSplash.Dispose()
            End If
            moSplash = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    'PURPOSE: Shows or hides splash screen
    'RETURNS: N/A
    'INPUT:   bShow - should we show or hide splash screen ?
    Public Sub ShowSplash(ByVal bShow As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            If moSplash Is Nothing Then Exit Sub
            ' Refresh right after Show paints the form at once, before the caller continues.
            If bShow = True Then
                moSplash.Show()
                moSplash.Refresh()
            Else
                moSplash.Hide()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Shows the CD-key form modally. bEnterCDKeys is True only for a Yes result, so closing the
    ''' form any other way gives False. DoNotAskAgain is read before Dispose because the form cannot
    ''' be used afterward. If an exception is caught before the assignments, both ByRef values keep
    ''' what the caller passed in.
    ''' </summary>
    Public Sub InitializefrmCDKey(ByVal sName As String, ByRef bEnterCDKeys As Boolean, ByRef bDoNotAskAgain As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim DialogResult As System.Windows.Forms.DialogResult
            Dim wndCDKey As New frmCDKeys

            wndCDKey.Initialize(sName)
            DialogResult = wndCDKey.ShowDialog()
            bEnterCDKeys = (DialogResult = Windows.Forms.DialogResult.Yes)
            bDoNotAskAgain = wndCDKey.DoNotAskAgain
            wndCDKey.Dispose()
            wndCDKey = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region

#Region "Close Vertical Trader"
    'PURPOSE: Shows the close vertical trader confirmation dialog
    'RETURNS. N/A
    'INPUTS:
    '   bCloseVT            - Should we close ?
    '   bDoNotAskAgain      - should we show you the confirmation dialog again ?
    Public Sub InitCloseConfirm(ByRef bCloseVT As Boolean, ByRef bDoNotAskAgain As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim DialogResult As System.Windows.Forms.DialogResult
            Dim wndConfirmClose As New frmConfirmClose

            ' ShowDialog blocks until the form closes; only a Yes result sets bCloseVT to True.
            DialogResult = wndConfirmClose.ShowDialog()
            bCloseVT = (DialogResult = Windows.Forms.DialogResult.Yes)
            ' The checkbox value must be read before Dispose, for the same reason as in
            ' InitializefrmCDKey.
            bDoNotAskAgain = wndConfirmClose.DoNotAskAgain
            wndConfirmClose.Dispose()
            wndConfirmClose = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region


#Region "Pattern Tutor"

    ''' <summary>
    ''' Needs InitCore to have run, because goSecurity and goChartTemplateMgr are read here. A
    ''' Nothing value raises an exception that goes to the filter.
    ''' </summary>
    Public Sub DisplayPatternTutor()
        Dim sNativeInfo As String = String.Empty
        Try

            ' Or is not short-circuit, so both licence checks run. The tutor opens if either one
            ' grants access.
            If Not (goSecurity.AuthorizedPatterns Or goSecurity.AuthorizedCPRM3()) Then
                Exit Sub
            End If
            ' Returns unless the mode is DAILY_ANALYSIS or PATTERN_EDITOR. And also evaluates both
            ' comparisons.
            If Not (goGlobals.Mode = ZenveLor.enuMode.DAILY_ANALYSIS) And Not (goGlobals.Mode = enuMode.PATTERN_EDITOR) Then
                Exit Sub
            End If

            ' Prevents scanning of patterns recursively when
            ' constructing frmPatternExamples pattern.
            Static mbScanning As Boolean

            ' mbScanning stays True while the modal dialog below is open, so any call made during
            ' that time returns here.
            If mbScanning = True Then
                Exit Sub
            End If

            Try
                mbScanning = True

                ' With no form open, one is created, shown modally, and then disposed and cleared,
                ' so the next call starts fresh. The Else branch runs only if mfrmPatternExamples
                ' already holds a form when no call is in progress.
                If mfrmPatternExamples Is Nothing Then
                    mfrmPatternExamples = New frmPatternExamples

                    mfrmPatternExamples.Initialize(Nothing, Nothing, Nothing, -1, goGlobals.MainPeriodicity, goGlobals.MainCompression, 60, goChartTemplateMgr.DefaultTemplateObj, Nothing)

                    mfrmPatternExamples.ShowDialog()
                    mfrmPatternExamples.Dispose()
                    mfrmPatternExamples = Nothing
                Else
                    mfrmPatternExamples.Initialize(Nothing, Nothing, Nothing, -1, goGlobals.MainPeriodicity, goGlobals.MainCompression, 60, goChartTemplateMgr.DefaultTemplateObj, Nothing)
                    ' Reuses the existing form after initializing it again with the same
                    ' arguments, then displays the example at index 0.
                    mfrmPatternExamples.ShowCurrentExample(0)
                End If
            Finally
                ' Finally clears the flag even when the dialog or Initialize throws, so a failure
                ' cannot lock the tutor out for later calls.
                mbScanning = False
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End Region


End Class
