' Holds one proxy configuration (enable flag, host, port, type, login and password) and moves it
' between an INI section, a settings dialog and display text. Load reads the six values from a
' CIni section, and Save writes them under the same keys. EditSettings opens frmProxySettings
' filled with the current fields, and only on OK takes the edited values back and calls Save. The
' shared ProxyTypeToString and ProxyTypeFromString convert between the enum and its display text,
' and the reverse lookup matches against the forward text.
Imports ZenveLor.modLocalize
Imports VelnoMex
Friend Class CProxySettings

    ''' <summary>
    ''' Members run from 0 (None) to 8 (MaxEnum). MaxEnum only serves as the end of the loop in
    ''' ProxyTypeFromString. Saved files store these integers, so reordering the members changes
    ''' what existing settings mean.
    ''' </summary>
    Enum enuProxyType
        None
        Socks4
        Socks4a
        Socks5
        HttpConnect
        FtpSite
        FtpUser
        FtpOpen
        MaxEnum
    End Enum
    Dim mbProxyEnabled As Boolean = False
    Dim msProxyHost As String = ""
    Dim mnProxyPort As Integer = 0
    Dim mnProxyType As enuProxyType = enuProxyType.None
    Dim msProxyLogin As String = ""
    Dim msProxyPassword As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal bProxyEnabled As Boolean, ByVal sProxyHost As String, ByVal nProxyPort As Integer, ByVal nProxyType As enuProxyType, ByVal sProxyLogin As String, ByVal sProxyPassword As String)
        mbProxyEnabled = bProxyEnabled
        msProxyHost = sProxyHost
        mnProxyPort = nProxyPort
        mnProxyType = nProxyType
        msProxyLogin = sProxyLogin
        msProxyPassword = sProxyPassword
    End Sub

    Public Shared Function ProxyTypeToString(ByVal nProxyType As enuProxyType) As String
        Select Case nProxyType
            Case CProxySettings.enuProxyType.None : Return TL("None")
            Case CProxySettings.enuProxyType.Socks4 : Return TL("Socks 4")
            Case CProxySettings.enuProxyType.Socks4a : Return TL("Socks 4A")
            Case CProxySettings.enuProxyType.Socks5 : Return TL("Socks 5")
            Case CProxySettings.enuProxyType.HttpConnect : Return TL("HTTP Connect")
            Case CProxySettings.enuProxyType.FtpSite : Return TL("FTP Site")
            Case CProxySettings.enuProxyType.FtpUser : Return TL("FTP User")
            Case CProxySettings.enuProxyType.FtpOpen : Return TL("FTP Open")
            Case Else
                ' MaxEnum and any out-of-range cast value land here, for example "Unknown
                ' proxytype(8)".
                Return "Unknown proxytype(" & CInt(nProxyType) & ")"
        End Select
    End Function

    ''' <summary>
    ''' An input that matches no name, such as "socks 6", falls through to None rather than raising
    ''' an error.
    ''' </summary>
    Public Shared Function ProxyTypeFromString(ByVal sProxyType As String) As CProxySettings.enuProxyType
        For i As CProxySettings.enuProxyType = enuProxyType.None To enuProxyType.MaxEnum
            ' Each candidate's display text is compared case-insensitively against the trimmed
            ' input, so " socks 5 " yields Socks5. The result depends on ProxyTypeToString
            ' producing the same text for the same input each time.
            If StrComp(ProxyTypeToString(i), sProxyType.Trim, CompareMethod.Text) = 0 Then
                Return i
            End If
        Next
        Return CProxySettings.enuProxyType.None
    End Function

    ReadOnly Property ProxyEnabled() As Boolean
        Get
            Return mbProxyEnabled
        End Get
    End Property

    ReadOnly Property ProxyHost() As String
        Get
            Return msProxyHost
        End Get
    End Property

    ReadOnly Property ProxyPort() As Integer
        Get
            Return mnProxyPort
        End Get
    End Property

    ReadOnly Property ProxyType() As CProxySettings.enuProxyType
        Get
            Return mnProxyType
        End Get
    End Property

    ReadOnly Property ProxyLogin() As String
        Get
            Return msProxyLogin
        End Get
    End Property

    ReadOnly Property ProxyPassword() As String
        Get
            Return msProxyPassword
        End Get
    End Property

    Public Sub Load(ByVal oIni As CIni, ByVal sSection As String)
        mbProxyEnabled = oIni.LoadData(sSection, "ProxyEnabled", False)
        msProxyHost = oIni.LoadData(sSection, "ProxyHost", "")
        mnProxyPort = oIni.LoadData(sSection, "ProxyPort", 0)
        ' The type is read as an Integer and cast back to the enum, matching the CInt written by
        ' Save.
        mnProxyType = CType(oIni.LoadData(sSection, "ProxyType", CInt(enuProxyType.None)), enuProxyType)
        msProxyLogin = oIni.LoadData(sSection, "ProxyLogin", "")
        ' The key is spelled "ProxyPassWord" here and in Save, and both spellings must stay
        ' identical.
        msProxyPassword = oIni.LoadData(sSection, "ProxyPassWord", "")
    End Sub

    Public Sub Save(ByVal oIni As CIni, ByVal sSection As String)
        oIni.SaveData(sSection, "ProxyEnabled", mbProxyEnabled)
        oIni.SaveData(sSection, "ProxyHost", msProxyHost)
        oIni.SaveData(sSection, "ProxyPort", mnProxyPort)
        oIni.SaveData(sSection, "ProxyType", CInt(mnProxyType))
        oIni.SaveData(sSection, "ProxyLogin", msProxyLogin)
        oIni.SaveData(sSection, "ProxyPassWord", msProxyPassword)
    End Sub

    Public Sub EditSettings(ByVal oIni As CIni, ByVal sSection As String)
        Using oSettings As New frmProxySettings

        oSettings.Initialize(mbProxyEnabled, msProxyHost, mnProxyPort, mnProxyType, msProxyLogin, msProxyPassword)
        ' If the dialog is cancelled, the fields and the INI section are left unchanged.
        If oSettings.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Save then writes whatever the fields hold after GetValues.
            oSettings.GetValues(mbProxyEnabled, msProxyHost, mnProxyPort, mnProxyType, msProxyLogin, msProxyPassword)
            Save(oIni, sSection)
        End If
        End Using
    End Sub

End Class
