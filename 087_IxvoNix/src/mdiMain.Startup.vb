' Startup for the main MDI form. Load refuses to run beside another instance, then restores the
' window position and toolbar settings from an ini file or from the shared globals. It starts
' error logging, creates the launch object late-bound, opens a local HTTP remoting channel and
' fills the timeframe menu arrays. It then hands the form to LaunchVT. If that fails, the close is
' left to tmrExit, whose tick closes the form once Load has returned.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports System.Threading
Imports CyraLia
Imports VTProcess110
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Http
Imports System.Runtime.Serialization.Formatters
Imports Microsoft.Win32

Partial Public Class mdiMain
    Inherits frmDirectX
    Implements INSMouseForm
    Implements IVTMDIMainUI
    Implements IVTEXE
    Implements IWindowInfo

    Public WithEvents txtSymbol As System.Windows.Forms.TextBox

    Private Sub mdiMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim lcProjectName As String = String.Empty
        Try

            Dim oBaseLib As New CBaseLib
            Dim oLaunch As IVTLaunch
            Dim oUtility2 As New CUtility

            ' A running copy ends startup here, before logging, remoting or launch are set up.
            ' Exit Sub keeps every later step from running.
            If (New CUtility()).PrevInstance() = True Then
                MsgBox(TL("Another instance of %1 is still running! Please wait for it to exit, and then try again.", Application.ProductName), MsgBoxStyle.Critical, TL("Another copy of %1 is still running.", Application.ProductName))
                Me.Hide()
                Application.Exit()
                Exit Sub
            End If

            ' Without a loaded global ini, the paths fall back to the startup folder with a
            ' trailing backslash. The file-based ini is disposed as soon as the position and
            ' toolbars are restored.
            If goGlobals Is Nothing OrElse goGlobals.goIni Is Nothing Then
                oUtility2.SetDBEngine(New DAO.DBEngine)
                AppPath = Application.StartupPath & "\"
                UserAppPath = Application.StartupPath & "\"
                Using oIni As New CIni(AppPath & "\VelmeVik.otd", "Ini")
                    oIni.RestoreFormPosition(Me, Me.Location, Me.Size)
                    LoadToolbarSettings(True, oIni)
                End Using
            Else
                LoadToolbarSettings(True, goGlobals.goIni)
            End If

            Me.Hide()

            oBaseLib.InitError(My.Application.Info.DirectoryPath, "VelmeVik.Log", Nothing, Nothing)

            ' The thread is named only while it has no name, because a thread name can be set only
            ' once.
            If System.Threading.Thread.CurrentThread.Name Is Nothing OrElse _
            System.Threading.Thread.CurrentThread.Name.Length = 0 Then
                System.Threading.Thread.CurrentThread.Name = "Main Thread"
            End If

            ' The object is created from its ProgID at run time; Option Strict Off lets the Object
            ' result be assigned to IVTLaunch.
            oLaunch = CreateObject("VTVelmeVikDLL110.CVTLaunch")

            oLaunch.PreInit(My.Application.Info.DirectoryPath, Command)

            mnuEditSetups.Visible = True
            mnuViewTradeThrottle.Visible = False

            AddHandler SystemEvents.DisplaySettingsChanged, AddressOf DisplaySettingsChanged

            ' Any "/AutoBuild" substring in the command line, matched case-sensitively, also
            ' exposes the walk-forward service.
            RegisterChannel(Command().Contains("/AutoBuild"))

            AddTimeframeMenuItemToCollection()


            ' If launch fails, goConverted is cleared and the exit flag is raised. The timer then
            ' closes the form instead of Load closing it directly.
            If oLaunch.LaunchVT(Me) = False Then
                goConverted = Nothing


                If Not goGlobals Is Nothing Then goGlobals.gbExit = True
                tmrExit.Enabled = True
            Else
                If Not goBrokerManager Is Nothing Then
                    ' The item is shown only when the manager reports an API broker or GXTrader.
                    ' Without a manager, its visibility is left as it was.
                    mnuEditBrokerSettings.Visible = (goBrokerManager.HasAPIBroker() OrElse goBrokerManager.HasGXTrader())
                End If

                mnuPopupColumnSTS.Visible = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lcProjectName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lcProjectName, True)
        End Try
    End Sub

    Private Sub AddTimeframeMenuItemToCollection()
        ' ReDim (6) makes seven slots, 0 to 6, one per timeframe item, and drops any earlier
        ' contents.
        ReDim moColumnLControls(6)
        ReDim moColumnSControls(6)

        moColumnLControls(0) = mnuPopupColumnsLTime1
        moColumnLControls(1) = mnuPopupColumnsLTime2
        moColumnLControls(2) = mnuPopupColumnsLTime3
        moColumnLControls(3) = mnuPopupColumnsLTime4
        moColumnLControls(4) = mnuPopupColumnsLTime5
        moColumnLControls(5) = mnuPopupColumnsLTime6
        moColumnLControls(6) = mnuPopupColumnsLTime7

        moColumnSControls(0) = mnuPopupColumnsSTime1
        moColumnSControls(1) = mnuPopupColumnsSTime2
        moColumnSControls(2) = mnuPopupColumnsSTime3
        moColumnSControls(3) = mnuPopupColumnsSTime4
        moColumnSControls(4) = mnuPopupColumnsSTime5
        moColumnSControls(5) = mnuPopupColumnsSTime6
        moColumnSControls(6) = mnuPopupColumnsSTime7
    End Sub

    Private Sub tmrExit_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrExit.Tick
        Dim lcProjectName As String = String.Empty
        Try
            ' The timer is disabled first so the close is attempted once, even if Close throws or
            ' is cancelled.
            tmrExit.Enabled = False

            Me.Close()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lcProjectName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lcProjectName, True)
        End Try
    End Sub

#Region "IPC Functions"
    ''' <summary>
    ''' The channel listens on port 2001 on the loopback address only. Services are registered as
    ''' singletons, so one instance answers every remote call.
    ''' </summary>
    Public Shared Sub RegisterChannel(ByVal bAutoBuild As Boolean)
        Dim lcProjectName As String = String.Empty
        Try
            Dim sp As New BinaryServerFormatterSinkProvider()
            Dim psp As New BinaryClientFormatterSinkProvider()
            Dim properties As IDictionary = New Hashtable

            ' A channel failure is only logged, so service registration below still runs.
            Try
                sp.TypeFilterLevel = TypeFilterLevel.Full
                properties("name") = "VT110-Channel"
                properties("port") = 2001
                properties("bindTo") = "127.0.0.1"
                goRemoteChannel = New HttpServerChannel(properties, Nothing)
                ChannelServices.RegisterChannel(goRemoteChannel, False)
            Catch ex As Exception
                Log("RegisterChannel error: " & ex.Message)
            End Try

            Try
                ' The walk-forward service is registered only in auto-build mode; signal watch is
                ' always registered.
                If bAutoBuild Then RemotingConfiguration.RegisterWellKnownServiceType(GetType(CCtrlWalkForward), "CCtrlWalkForward", WellKnownObjectMode.Singleton)
                RemotingConfiguration.RegisterWellKnownServiceType(GetType(CCtrlSignalWatch), "CCtrlSignalWatch", WellKnownObjectMode.Singleton)
            Catch ex As Exception
                LogError(ex, Err.Number, Err.Description, True)
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lcProjectName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lcProjectName, False)
        End Try
    End Sub
#End Region
End Class
