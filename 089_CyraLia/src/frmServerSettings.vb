' Dialog for editing the server-scan username and password, which also answers IOTUIDataServer
' callbacks for login prompts. GetLoginInfo fills the server and port lists from
' Database\VTWeb.INI through ReadWEBIniSettings, then reads the port, username and password from
' the application INI. If the saved port is not in the list, it is replaced by the first listed
' port. RetryRTLogin asks whether to retry and can open this dialog modally, with mbRetry and mbOK
' carrying state between it and the OK and Cancel handlers.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The three GUIDs are the class, interface and event identifiers that expose this form to COM.
''' </summary>
<ComClass("1530D27E-3D7D-4047-942D-F52D1684E0C8", "BA79E3DB-6553-49AA-B936-496961445CC2", "9F33C770-72B8-48FE-B183-643CCC146DD5")> _
Public Class frmServerSettings
    Implements IOTUIDataServer

#Region "Constants"
    ''' <summary>
    ''' Section of the application INI holding the user's Port, Username and Password, as opposed to
    ''' the shared VTWeb.INI lists.
    ''' </summary>
    Const INI_SECT_SERVERSCANS As String = "ServerScan Settings"

#End Region

#Region "Local Variables"
    ''' <summary>
    ''' True only while RetryRTLogin has the dialog open, so that OK skips restarting server scans
    ''' because the caller is about to retry the login itself.
    ''' </summary>
    Private mbRetry As Boolean
    ''' <summary>
    ''' Set by OK (True) or Cancel (False) and ANDed into the RetryRTLogin result.
    ''' </summary>
    Private mbOK As Boolean

    ' array of server IP addressess/host names
    Private masServers() As String
    ' number of server IPs
    Private mnNumServers As Integer

    ' array of ports that can be used to connect
    Private malPorts() As Long
    ' number of ports
    Private mnNumPorts As Integer

#End Region

#Region "Implementation Events"
    Private Sub EnableAnimation(ByVal bEnabled As Boolean) Implements IOTUIDataServer.EnableAnimation
        'Do nothing
    End Sub

    Private Sub Log(ByVal sMessage As String) Implements ZenveLor.IOTUIDataServer.Log
        Call modOTError.Log(sMessage)
    End Sub

    Private Function RetryRTLogin(ByVal sMessage As String, ByVal sTitle As String, _
                    ByVal bModifySettings As Boolean) As Boolean Implements ZenveLor.IOTUIDataServer.RetryRTLogin

        Me.Initialize()

        ' Only a Retry answer from the message box counts as wanting another attempt.
        RetryRTLogin = ((MsgBoxResult.Retry = MsgBox(sMessage, MsgBoxStyle.OkCancel Or _
                                              MsgBoxStyle.Critical Or _
                                              MsgBoxStyle.RetryCancel Or _
                                              MsgBoxStyle.YesNo Or _
                                              MsgBoxStyle.Question, sTitle)))

        ' The settings dialog opens only when the caller allows edits and the user chose Retry.
        If (bModifySettings And RetryRTLogin = True) Then
            ' Sets the default pointer while the user edits, then calls goMouse.Done once the
            ' dialog is dismissed or brought forward.
            goMouse.Pointer = enuMousePointers.enuDefault
            mbRetry = True
            ' A form that is already visible cannot be shown modally again, so it is only brought
            ' forward, and only when it accepts input.
            If Me.Visible = True Then
                If Me.Enabled Then Me.BringToFront()
            Else
                Me.ShowDialog()
            End If
            goMouse.Done()
            mbRetry = False
        End If

        ' If the dialog was not shown, this depends on whatever mbOK holds from an earlier OK or
        ' Cancel.
        RetryRTLogin = RetryRTLogin And mbOK

    End Function

    Private Function ShowMsgBox(ByVal sPrompt As String, ByVal nButtons As Integer, ByVal sTitle As String) As Integer Implements ZenveLor.IOTUIDataServer.ShowMsgBox
        ShowMsgBox = MsgBox(sPrompt, nButtons, sTitle)
    End Function


#End Region

#Region "Events Form"

    '************************************************************************************
    'frmServerSettings_FormClosed
    '
    '
    '************************************************************************************
    Private Sub frmServerSettings_FormClosed(ByVal sender As System.Object, _
            ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        Dim sNative As String
        sNative = String.Empty

        ' The filter catches and logs only the exceptions that FilterNativeException accepts, with
        ' the native details it writes into sNative; any other exception propagates to the caller.
        Try
            goOTProcessCallback.PreventShadows(True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the stored credentials into the text boxes before display, so the dialog shows what is
    ''' saved. The server list, port and timeout from GetLoginInfo are not displayed.
    ''' </summary>
    Public Sub Initialize()
        Dim sNative As String
        sNative = String.Empty

        Dim lPort As Long
        Dim nTimeOut As Integer
        Dim sPassword As String
        Dim sUserName As String

        Try
            Call GetLoginInfo(masServers, lPort, sUserName, sPassword, nTimeOut)
            Me.txtUserName.Text = sUserName
            Me.txtPassword.Text = sPassword
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
    End Sub

    Public Sub Display()
        Dim sNative As String

        sNative = String.Empty
        Try
            Me.ShowDialog()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
    End Sub

    ''' <summary>
    ''' Outputs are assigned only on success. If no server or port is configured, the thrown error
    ''' leaves every ByRef argument untouched.
    ''' </summary>
    Public Sub GetLoginInfo(ByRef asServers() As String, ByRef lPort As Long, _
            ByRef sUserName As String, ByRef sPassword As String, ByRef nTimeout As Integer)
        Dim sNative As String

        Dim bFound As Boolean
        Dim lLoop As Integer

        sNative = String.Empty

        Try
            ' read the settings from Database\VTWeb.ini file
            Call ReadWEBIniSettings()

            If mnNumServers = 0 Or mnNumPorts = 0 Then
                ' must have something for geometry scans to work
                Throw New Exception("Invalid Geometry Scan settings.")
            Else
                asServers = masServers

                ' Defaults to 0 when the key is absent. That falls through to the forced first
                ' port unless 0 is itself listed.
                lPort = goGlobals.goIni.LoadData(INI_SECT_SERVERSCANS, "Port", 0)

                ' check if port is in the list of server scan ports
                bFound = False
                ' Example: a saved port of 8080 with listed ports 80 and 443 finds no match, so
                ' the port is logged, replaced by 80 and written back.
                For lLoop = 0 To mnNumPorts - 1
                    If malPorts(lLoop) = lPort Then
                        bFound = True
                        Exit For
                    End If
                Next lLoop

                If bFound = False Then
                    ' force a port
                    Call modOTError.Log("ServerScan User Settings: Invalid port detected (" & Format$(lPort) & "). Port set to " & Format$(malPorts(0)) & ".")
                    lPort = malPorts(0)
                    Call goGlobals.goIni.SaveData(INI_SECT_SERVERSCANS, "Port", lPort)
                End If

                sUserName = goGlobals.goIni.LoadData(INI_SECT_SERVERSCANS, "Username", "")
                sPassword = goGlobals.goIni.LoadData(INI_SECT_SERVERSCANS, "Password", "")
                ' The timeout is fixed at 15 rather than read from either INI file.
                nTimeout = 15
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
    End Sub


    ''' <summary>
    ''' Values are saved before closing. Outside a retry, server scans are restarted immediately
    ''' with the new credentials, and mbOK is still set before a modal ShowDialog returns.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Call goGlobals.goIni.SaveData(INI_SECT_SERVERSCANS, "Username", Me.txtUserName.Text)
        Call goGlobals.goIni.SaveData(INI_SECT_SERVERSCANS, "Password", Me.txtPassword.Text)
        Me.Close()
        If mbRetry = False Then
            Call goOTProcessCallback.InitializeServerScans()
        End If
        mbOK = True
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        mbOK = False
        Me.Close()
    End Sub

    '************************************************************************************
    'ReadWEBIniSettings
    '
    '
    '************************************************************************************
    Private Sub ReadWEBIniSettings()
        Dim sTemp As String

        ' Counts restart from zero each call, so the lists always reflect the current file
        ' contents.
        mnNumServers = 0
        mnNumPorts = 0

        ' get server names
        Do
            ' Keys are read as SRV1, SRV2 and so on until the first empty or whitespace-only
            ' value. Example: SRV1 and SRV2 set with SRV3 blank gives two servers, even if SRV4
            ' exists.
            sTemp = Trim$(CIni.LoadStringFromIni(AppPath() & "\Database\VTWeb.INI", "ServerScans", "SRV" & (mnNumServers + 1), ""))
            If Len(sTemp) Then
                ReDim Preserve masServers(mnNumServers)
                masServers(mnNumServers) = sTemp
                mnNumServers = mnNumServers + 1
            End If
        Loop While Len(sTemp)

        ' get the ports that can be used to connect to servers
        Do
            ' PORT1, PORT2 and so on are read the same way. CLng throws on any value that is not
            ' numeric.
            sTemp = Trim$(CIni.LoadStringFromIni(AppPath() & "\Database\VTWeb.INI", "ServerScans", "PORT" & (mnNumPorts + 1), ""))
            If Len(sTemp) Then
                ReDim Preserve malPorts(mnNumPorts)
                malPorts(mnNumPorts) = CLng(sTemp)
                mnNumPorts = mnNumPorts + 1
            End If
        Loop While Len(sTemp)
    End Sub
#End Region

#Region "Initialization"
    '************************************************************************************
    'TranslateForm
    '
    '
    '************************************************************************************
    Protected Overrides Sub TranslateForm()
        ' TL translates each caption, and "&" marks the access-key letter on the buttons.
        Me.Text = TL("Server Settings")
        Me.cmdOK.Text = TL("&OK")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.lblUserName.Text = TL("Username:")
        Me.lblPassword.Text = TL("Password:")
    End Sub

#End Region
End Class
