' Exposes a COM-visible entry point that loads the host's paths, managers and callbacks into
' shared module-level globals, starts the worker pool and vendor utilities, and tears these down
' again. Initialize is the full start-up and InitializeEx a reduced one that sets only the app
' path, INI paths, pool and vendor utilities. Terminate stops the pool before the globals are
' released. Every public member uses the same guard: the Catch block runs only when
' FilterNativeException accepts the exception, and the details collected in sNativeExceptionInfo
' are appended to the logged stack trace. Exceptions the filter rejects propagate to the COM
' caller.
Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports QuariVex.modGeneral
Imports QuariVex.modPrilaVikMain
Imports VelnoMex

<ComClass("96081DA8-52C6-4959-9D34-CD34FD27DDD4", "3FAC127C-4C5C-45C0-9488-EEB8D3396620")>
Public Class CNSDataLib
    ''' <summary>
    ''' Stores the host-supplied paths and objects in globals shared by the rest of the library,
    ''' then runs the dependent start-up steps. goSecurity is created only once, but its Initialize
    ''' runs on every call.
    ''' </summary>
    Public Sub Initialize(ByVal sAppPath As String, ByVal sDataRootPath As String, ByVal oDPMgr As IOTDPMgr, ByVal oIndiLib As CIndicatorLibBase, ByVal oSignalWatch As IOTSignalWatch)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            gsPath = sAppPath
            gsRootPath = sDataRootPath
            goDPMgr = oDPMgr
            goIndiLib = oIndiLib
            goSignalWatch = oSignalWatch
            If goSecurity Is Nothing Then
                goSecurity = New CSecurity
            End If
            goSecurity.Initialize()
            gsDalrizaINI = GetDalrizaIniFile()
            gsOmniDataINI = sAppPath & "\OmniData.INI"
            Call CThreadPool.Initialize("", 30000)
            InitializeVendorUtils()
            SetComputerId()
            'USE THIS OBJECT TO GET ITS SINGLETON PROPERTY AMONG THE CODE: goOptionsDataManager
            Dim oOptionsDataManager As New COptionsDataManager
            ' The global is assigned only after Initialize returns, so if Initialize throws,
            ' goOptionsDataManager keeps its previous value rather than pointing at a half-built
            ' manager.
            Call oOptionsDataManager.Initialize(sDataRootPath)
            goOptionsDataManager = oOptionsDataManager
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Initialize, this leaves the data root, managers, security object, computer id and
    ''' options manager untouched, so members that read those globals see whatever was there before.
    ''' </summary>
    Public Sub InitializeEx(ByVal sAppPath As String)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            gsPath = sAppPath
            gsDalrizaINI = GetDalrizaIniFile()
            gsOmniDataINI = sAppPath & "\OmniData.INI"
            Call CThreadPool.Initialize("", 30000)
            InitializeVendorUtils()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing until goSecurity has been created by Initialize.
    ''' </summary>
    Public Sub ReInitialize()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If goSecurity IsNot Nothing Then goSecurity.Initialize()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The pool is terminated before TerminateGlobals runs.
    ''' </summary>
    Public Sub Terminate()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Call CThreadPool.Terminate()
            Call TerminateGlobals()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' SilentReport is set before InitError so the setting is already in place while error handling
    ''' is being set up.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String, ByVal bSilentReport As Boolean)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            modOTError.SilentReport = bSilentReport
            Call modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' If an exception is caught here, the function returns the Boolean default False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Function

    Public Sub ResetError()
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            modOTError.ResetError()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The raised error is caught by this method's own handler when the filter accepts it, so it is
    ''' logged rather than thrown to the caller; for example, True raises number -1 and False raises
    ''' -2.
    ''' </summary>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Const sSOURCE = "CLoadSaveLib.TestErrorHandling"
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), sSOURCE, "Testing error handling")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the getters are wrapped in the logging guard; setters write the global directly.
    ''' </summary>
    Public Property ServerScans() As Boolean
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                ServerScans = gbServerScans
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
            End Try
        End Get

        Set(ByVal Value As Boolean)
            gbServerScans = Value
        End Set
    End Property

    ''' <summary>
    ''' Window handle stored as IntPtr in a global shared across the library.
    ''' </summary>
    Public Property AppWindow() As IntPtr
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                AppWindow = gnAppWindow
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
            End Try
        End Get

        Set(ByVal Value As IntPtr)
            gnAppWindow = Value
        End Set
    End Property

    Public Property FLAppWindow() As IntPtr
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                FLAppWindow = gnFLAppWindow
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
            End Try
        End Get

        Set(ByVal Value As IntPtr)
            gnFLAppWindow = Value
        End Set
    End Property

    Public Property GroupsManager() As CCustomGroupManager
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                GroupsManager = goGroupsManager
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeExceptionInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
            End Try
        End Get
        Set(ByVal Value As CCustomGroupManager)
            goGroupsManager = Value
        End Set
    End Property
End Class
