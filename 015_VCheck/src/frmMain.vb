' On load, the form runs a diagnostic pass. It deletes any old vtclnlog.txt, writes a header and
' OS details, compares file versions for several named sections, then records registry values,
' .NET versions and running processes, and finally enables the View and Send buttons. Load also
' fills globals such as gsAppPath, gsWinDrive and gsTempDir, which later handlers depend on, so
' Load must finish before they are used. Every method except the constructor and Main wraps its
' work in a Try whose filter calls FilterNativeException to gather native stack text for LogError.
' Pressing Ctrl+Shift+S reveals the hidden Update INI button.
#Region "Namespace Imports"

Imports VCheck.modAppUtils
Imports VCheck.modGlobals
Imports VCheck.modMain
Imports VCheck.modOTError

#End Region

Public Class frmMain

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

	''' <summary>
	''' All the work is in SearchForDupes. The When clause runs as a filter before the stack
	''' unwinds, while Marshal.GetExceptionPointers still has the exception. The filter fills
	''' sErrNatStack, and the Catch runs only if FilterNativeException returns True; otherwise the
	''' exception propagates.
	''' </summary>
	Private Sub cmdDupes_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDupes.Click

        Const sFUNC_NAME As String = "cmdDupes_Click"

        Dim sErrNatStack As String = String.Empty

        Try
            SearchForDupes()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, True)
        End Try
	End Sub

	Private Sub cmdSend_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSend.Click

        Const sFUNC_NAME As String = "cmdSend_Click"

        Dim sErrNatStack As String = String.Empty

        Try
            Dim frmSend As New frmSendLog

            ' Send and Close stay disabled while the modal dialog is open. ShowDialog blocks until
            ' the dialog closes, and a form shown with ShowDialog is not disposed on close, hence
            ' the explicit Dispose.
            cmdSend.Enabled = False
            cmdClose.Enabled = False
            frmSend.ShowDialog()
            frmSend.Dispose()
            cmdSend.Enabled = True
            cmdClose.Enabled = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, True)
        End Try
	End Sub

	Private Sub cmdUpdateINI_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdUpdateINI.Click

        Const sFUNC_NAME As String = "cmdUpdateINI_Click"

        Dim vErrNatStack As String = String.Empty
        Dim vTempStatus As String

        Try
            ' WINSYSDIR is updated before VTDIR. The status label names each section before its
            ' update starts.
            lblstatus0.Text = "Updating WINSYSDIR section..."
            UpdateINIFile("WINSYSDIR", Me)
            lblstatus1.Text = vTempStatus
            lblstatus0.Text = "Updating Product Directory section..."
            UpdateINIFile("VTDIR", Me)
            lblstatus1.Text = vTempStatus
            lblstatus0.Text = "Update complete."
            lblstatus1.Text = ""
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, vErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vErrNatStack, True)
        End Try
	End Sub

	Private Sub cmdView_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdView.Click

        Const sFUNC_NAME As String = "cmdView_Click"

        Dim sErrNatStack As String = String.Empty

        Try
            ' The log path is wrapped in quotes, so a folder name with spaces reaches Notepad as
            ' one argument.
            Shell("notepad """ & AppPath & "\vtclnlog.txt""", AppWinStyle.NormalFocus)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, True)
        End Try
	End Sub

	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click

        Const sFUNC_NAME As String = "cmdClose_Click"

        Dim sErrNatStack As String = String.Empty

        Try
            ' Closing the form passed to Application.Run in Main ends the message loop, which ends
            ' the program.
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, True)
        End Try
    End Sub

    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Const sFUNC_NAME As String = "frmMain_Load"

        Dim sVersion, sProductName As String
        Dim sTempStr As String
        Dim sOS As String

        Dim sErrNatStack As String = String.Empty

        Try
            ' The database engine and the error log are set up first, before any step below whose
            ' failure would go to LogError.
            SetDBEngine(goDBEngine)
            InitError(AppPath, "Logs\VCheck.log")

            ' With any trailing backslash removed, e.g. "C:\Prog\" becomes "C:\Prog", so paths can be
            ' built as gsAppPath & "\..." (not lowercased: a file system may tell case apart).
            gsAppPath = AppPath
            ' If AppPath were empty, the start index would be -1 and Substring would throw.
            If gsAppPath.Substring(Len(gsAppPath) - 1, 1) = "\" Then
                gsAppPath = gsAppPath.Substring(0, Len(gsAppPath) - 1)
            End If

            ' sVersion and sProductName are unassigned before this call, and the code below uses
            ' them, so it depends on this call filling them.
            GetProductInfo(sVersion, sProductName, gsProductDir, gsProductINI)

            ' Any log left from an earlier run is deleted before the first eLog call of this run.
            If FileExists(AppPath & "\vtclnlog.txt") Then Kill(AppPath & "\vtclnlog.txt")

            eLog("Version Check Log for " & sProductName)
            eLog("Operating System: " & My.Computer.Info.OSFullName & " (" & My.Computer.Info.OSVersion & ")")

            ' sVersion is passed into BuildHeader's sProductExe parameter and shown there in
            ' parentheses.
            sTempStr = BuildHeader(sVersion, sProductName)
            sOS = My.Computer.Info.OSFullName & " (" & My.Computer.Info.OSVersion & ")"

            LogHeader(sTempStr)

            gsWinSysDir = System.Environment.SystemDirectory
            ' Keeps everything up to and including the last backslash. For example,
            ' "C:\Windows\System32" has its last backslash at position 11, giving "C:\Windows\",
            ' which keeps its trailing backslash, unlike gsAppPath.
            gsWinDir = Mid(gsWinSysDir, 1, InStrRev(gsWinSysDir, "\"))

            gsTempDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.InternetCache)

            ' Only the drive letter is kept, e.g. "C". SearchForDupes appends ":\" to search from
            ' that drive's root.
            gsWinDrive = Mid(gsWinSysDir, 1, 1)

            gsCommonDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonProgramFiles)

            ttMain.SetToolTip(cmdClose, TL("Close the application."))
            ttMain.SetToolTip(cmdDupes, TL("Search for Duplicate files."))
            ttMain.SetToolTip(cmdSend, TL("Send the log file to technical support."))
            ttMain.SetToolTip(cmdView, TL("View the log file generated."))

            Me.Text = sProductName & " Version Checker"
            lblstatus0.Text = ""
            lblstatus1.Text = ""
            ' Send and View stay disabled until every check below completes, and are enabled only
            ' at the end of the Try. If a step throws, they remain off.
            cmdSend.Enabled = False
            cmdView.Enabled = False

            ' Load runs before the form is first displayed, so Show is called here to make the
            ' window and its status labels visible during the long checks.
            Show()

            lblstatus0.Text = "comparing file versions..."
            ' The sections are compared in a fixed order, and PLUGINS is the only one passed True.
            CompareFileVersions("WINSYSDIR", False, Me)
            CompareFileVersions("VTDIR", False, Me)
            CompareFileVersions("VTDIRDlls", False, Me)
            CompareFileVersions("PLUGINS", True, Me)
            CompareFileVersions("MSADO", False, Me)
            CompareFileVersions("SYSADO", False, Me)
            CompareFileVersions("MSDAO", False, Me)

            ' The REG section is read twice, first with False and then with True.
            GetRegistryValues("REG", False)
            GetRegistryValues("REG", True)
            CheckDotNetVersions()

            lblstatus0.Text = "Gathering currently running processes..."

            eLog(" ")
            eLog("Currently running processes: " & Now)
            LogRunningProcesses()

            lblstatus0.Text = "copying log file to: " & gsTempDir

            lblstatus0.Text = "Finished."
            lblstatus1.Text = "Log File Generated Succesfully. " & vbCrLf & "Please select 'View Log' to see the contents. or 'Send Log' to submit the file to technical support.  " & vbCrLf & vbCrLf & "Note: This log file is used for troubleshooting purposes only. " & vbCrLf & "           If you choose to submit this file, no additional information will be sent."

            cmdDupes.Enabled = True
            cmdSend.Enabled = True
            cmdView.Enabled = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, True)
        End Try
	End Sub

    ''' <summary>
    ''' Builds three lines: a title, a customer line, and a product line, with fields separated by
    ''' tabs. If an exception is caught, BuildHeader is never assigned and the function returns
    ''' Nothing.
    ''' </summary>
    Function BuildHeader(ByVal sProductExe As String, ByVal sProductName As String) As String

        Const sFUNC_NAME As String = "BuildHeader"

        Dim sErrNatStack As String = String.Empty

        Try
            Dim sTempStr As String
            Dim sCustNum As String

            sTempStr = "Version Checker Log" & vbCrLf
            sCustNum = goSecurity.LoadLngKey(1)
            sTempStr = sTempStr & "Customer:" & vbTab & vbTab & goSecurity.CustName(2) & " (cust# " & sCustNum & ")" & vbCrLf
            sTempStr = sTempStr & "Product: " & vbTab & vbTab & sProductName & " (" & sProductExe & ")"

            BuildHeader = sTempStr
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, False)
        End Try

    End Function

    Sub SearchForDupes()

        Const sFUNC_NAME As String = "SearchForDupes"

        Dim sErrNatStack As String = String.Empty
        Dim sDupes() As String
        Dim iCtr As Integer
        Dim sCollection As IList

        Try
            Dim oSortedList As SortedList
            Dim sIniPath As String

            cmdView.Enabled = False
            cmdSend.Enabled = False

            lblstatus0.Text = "searching for duplicate files..."
            sIniPath = gsAppPath & "\Database\vtcln.ini"

            ' GetLists fills sCollection, which is unassigned before this call. Its items are
            ' copied into a String array for FindFiles. If the collection is empty, ReDim with -1
            ' gives an empty array and the loop does not run.
            oSortedList = GetLists("WINSYSDIR", True, sCollection)
            ReDim sDupes(sCollection.Count - 1)
            For iCtr = 0 To sCollection.Count - 1
                sDupes(iCtr) = CStr(sCollection(iCtr))
            Next
            ' The search starts at the root of the Windows drive taken in Load, e.g. "C:\".
            FindFiles(sDupes, gsWinDrive & ":\", Me)

            ' View and Send were disabled at the start of the search and are enabled again only on
            ' success. A failure leaves them disabled.
            lblstatus0.Text = TL("Finished.")
            lblstatus1.Text = TL("Log File Generated Succesfully. " & vbCrLf & "Please select 'View Log' to see the contents. or 'Send Log' to submit the file to technical support.  " & vbCrLf & vbCrLf & "Note: This log file is used for troubleshooting purposes only. " & vbCrLf & "           If you choose to submit this file, no additional information will be sent.")

            cmdSend.Enabled = True
            cmdView.Enabled = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Ctrl+Shift+S grows the form 50 pixels past the bottom of cmdUpdateINI and shows the button.
    ''' Shift+S without Ctrl hides it again. Because Ctrl+Shift+S always takes the first branch,
    ''' that combination never hides the button. The = comparison binds tighter than And, so the
    ''' test reads (KeyCode = S) And Shift And Ctrl.
    ''' </summary>
    Private Sub frmMain_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Const sFUNC_NAME As String = "frmMain_KeyDown"

        Dim sErrNatStack As String = String.Empty

        Try
            Dim iKeyCode As Integer
            Dim iShift As Boolean
            Dim iCtrl As Boolean

            With eventArgs
                iKeyCode = .KeyCode
                iShift = .Shift
                iCtrl = .Control
                '=== determine control characters
                If iKeyCode = Keys.S And iShift And iCtrl Then
                    Me.Height = cmdUpdateINI.Top + cmdUpdateINI.Height + 50
                    cmdUpdateINI.Visible = True
                Else
                    If iKeyCode = Keys.S And iShift Then cmdUpdateINI.Visible = False
                End If
            End With
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrNatStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrNatStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Windows Forms requires STAThread on the entry point. Application.Run shows the default
    ''' frmMain instance, which fires Load and starts the diagnostic pass.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(My.Forms.frmMain)
    End Sub

End Class
