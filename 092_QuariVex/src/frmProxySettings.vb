' A dialog for editing proxy settings. The caller fills it with Initialize, shows it, and after an
' OK result reads the edited values back with GetValues. Initialize loads six values into the
' controls, fills the type list from CProxySettings names and translates the captions. OK sets the
' OK result and closes only after ValidateInput passes, while Cancel only closes. The enable
' checkbox switches the other input controls on or off and also decides which checks ValidateInput
' applies.
Imports VelnoMex.modAppUtils
Friend Class frmProxySettings
    Inherits System.Windows.Forms.Form

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The icon is read from the Bitmaps folder under AppPath when the form is built, so a
        ' missing or unreadable file makes the constructor throw.
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    ''' <summary>
    ''' Call this before showing the dialog. The checkbox, text fields and port text take the passed
    ''' values directly, and the port is shown in its plain integer form.
    ''' </summary>
    Public Sub Initialize(ByVal bProxyEnabled As Boolean, ByVal sProxyHost As String, ByVal nProxyPort As Integer, ByVal nProxyType As CProxySettings.enuProxyType, ByVal sProxyLogin As String, ByVal sProxyPassword As String)

        Me.chkEnabled.Checked = bProxyEnabled
        Me.txtProxyHost.Text = sProxyHost
        Me.txtProxyPort.Text = nProxyPort.ToString()
        Me.txtProxyUserID.Text = sProxyLogin
        Me.txtProxyPassword.Text = sProxyPassword

        'Fill the proxy types
        Me.cmbProxyType.Items.Clear()
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.None))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.FtpOpen))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.FtpSite))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.FtpUser))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.HttpConnect))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.Socks4))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.Socks4a))
        Me.cmbProxyType.Items.Add(CProxySettings.ProxyTypeToString(CProxySettings.enuProxyType.Socks5))
        ' The type is selected by its display text, which matches a list entry because both come
        ' from the same ProxyTypeToString conversion.
        Me.cmbProxyType.Text = CProxySettings.ProxyTypeToString(nProxyType)

        ' Captions are translated after the controls are filled, and translation leaves their
        ' values unchanged.
        TranslateForm()
    End Sub

    ''' <summary>
    ''' Meant to be read after the dialog closed with OK. ValidateInput has then accepted the port
    ''' text, so CInt here gets a value it can convert. For example, a port entry of " 8080 " is
    ''' trimmed to "8080" and returned as 8080.
    ''' </summary>
    Public Sub GetValues(ByRef bProxyEnabled As Boolean, ByRef sProxyHost As String, ByRef nProxyPort As Integer, ByRef nProxyType As CProxySettings.enuProxyType, ByRef sProxyLogin As String, ByRef sProxyPassword As String)
        Dim sPortText As String = Me.txtProxyPort.Text.Trim()

        bProxyEnabled = Me.chkEnabled.Checked
        sProxyHost = Me.txtProxyHost.Text.Trim()
        nProxyPort = CInt(sPortText)
        ' The selected name is turned back into an enum value with ProxyTypeFromString, the
        ' reverse of the conversion used in Initialize.
        nProxyType = CProxySettings.ProxyTypeFromString(Me.cmbProxyType.Text)
        sProxyLogin = Me.txtProxyUserID.Text.Trim()
        ' The password is not trimmed like the other fields, so leading and trailing spaces are kept.
        sProxyPassword = Me.txtProxyPassword.Text
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sNativeStack As String = String.Empty
        Try
            ' On a failed check the dialog stays open and DialogResult is left as it was, so the
            ' user can correct the input.
            If Not ValidateInput() Then Exit Sub

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' The When filter runs FilterNativeException before the stack unwinds, so it can read
            ' GetExceptionPointers and fill sNativeStack. This block runs only when the filter
            ' returns True, and the log joins the managed and native stacks.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeStack As String = String.Empty
        Try
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' All five input controls follow the checkbox, so a disabled proxy leaves only the checkbox
    ''' editable.
    ''' </summary>
    Private Sub chkEnabled_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkEnabled.CheckedChanged
        Dim sNativeStack As String = String.Empty
        Try
            Me.txtProxyHost.Enabled = Me.chkEnabled.Checked
            Me.txtProxyPort.Enabled = Me.chkEnabled.Checked
            Me.cmbProxyType.Enabled = Me.chkEnabled.Checked
            Me.txtProxyUserID.Enabled = Me.chkEnabled.Checked
            Me.txtProxyPassword.Enabled = Me.chkEnabled.Checked
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only at the single Return. Each failing check shows one message, and Exit
    ''' Function or falling off the end returns False.
    ''' </summary>
    Private Function ValidateInput() As Boolean
        Dim nPort As Integer

        ' IsNumeric also accepts decimals, which CInt rounds. For example, "80.5" passes and
        ' becomes 80 under banker's rounding.
        If Not IsNumeric(Me.txtProxyPort.Text) Then
            MsgBox(ZenveLor.modLocalize.TL("The proxy port needs to be a numeric value!"), MsgBoxStyle.Exclamation)
        Else
            nPort = CInt(Me.txtProxyPort.Text)
            ' Negative values, values above 65535 and, while the proxy is enabled, zero are rejected.
            If nPort < 0 OrElse nPort > 65535 OrElse (nPort = 0 AndAlso Me.chkEnabled.Checked) Then
                MsgBox(ZenveLor.modLocalize.TL("The proxy port needs to be a positive number!"), MsgBoxStyle.Exclamation)
            Else
                'If we are enabled, then validate the other inputs
                If Me.chkEnabled.Checked Then
                    ' A host made only of spaces counts as empty.
                    If Me.txtProxyHost.Text.Trim().Length <= 0 Then
                        MsgBox(ZenveLor.modLocalize.TL("The proxy host needs to be specified!"), MsgBoxStyle.Exclamation)
                        Exit Function
                    End If
                    ' The "None" entry is not accepted as a type while the proxy is enabled.
                    If CProxySettings.ProxyTypeFromString(Me.cmbProxyType.Text) = CProxySettings.enuProxyType.None Then
                        MsgBox(ZenveLor.modLocalize.TL("A valid proxy type needs to be specified!"), MsgBoxStyle.Exclamation)
                        Exit Function
                    End If
                End If

                ' With the proxy disabled, the host and type checks are skipped. In that case any
                ' port from 0 to 65535 is enough.
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Each caption and tooltip passes its English text through TL, so the shown text follows the
    ''' current language.
    ''' </summary>
    Private Sub TranslateForm()

        Me.Text = ZenveLor.modLocalize.TL("Proxy Settings")
        Me.cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
        Me.cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")
        Me.chkEnabled.Text = ZenveLor.modLocalize.TL("&Enable Proxy")
        Me.lblProxyHost.Text = ZenveLor.modLocalize.TL("Proxy Host:")
        Me.lblProxyPort.Text = ZenveLor.modLocalize.TL("Proxy Port:")
        Me.lblProxyType.Text = ZenveLor.modLocalize.TL("Proxy Type:")
        Me.lblProxyUserID.Text = ZenveLor.modLocalize.TL("Proxy User ID:")
        Me.lblProxyPassword.Text = ZenveLor.modLocalize.TL("Proxy Password:")

        ToolTip1.SetToolTip(Me.cmdOK, ZenveLor.modLocalize.TL("Accept the changes."))
        ToolTip1.SetToolTip(Me.cmdCancel, ZenveLor.modLocalize.TL("Cancel any changes made."))
        ToolTip1.SetToolTip(Me.chkEnabled, ZenveLor.modLocalize.TL("Enable the usage of a proxy."))
        ToolTip1.SetToolTip(Me.txtProxyHost, ZenveLor.modLocalize.TL("Enter the proxy host to use."))
        ToolTip1.SetToolTip(Me.txtProxyPort, ZenveLor.modLocalize.TL("Enter the proxy port to use."))
        ToolTip1.SetToolTip(Me.cmbProxyType, ZenveLor.modLocalize.TL("Select the proxy type to use."))
        ToolTip1.SetToolTip(Me.txtProxyUserID, ZenveLor.modLocalize.TL("Enter the User ID to connect to the proxy."))
        ToolTip1.SetToolTip(Me.txtProxyPassword, ZenveLor.modLocalize.TL("Enter the Password to connect to the proxy."))

    End Sub
End Class
