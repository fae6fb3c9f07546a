' Reports which .NET Framework releases are installed, and their service pack levels, by reading
' each release's registry key under HKEY_LOCAL_MACHINE without write access. SetupKey maps each
' FrameworkVersion to its key and IsInstalled checks that key. GetAllInstalledFrameworkSPLevel
' passes every enum value through IsInstalled before it reads the SP value.
Option Strict Off
Option Explicit On

Imports Microsoft.Win32

''' <summary>
''' Which .NET Framework versions the machine has installed, and their service packs, as their
''' setups record them under HKLM\SOFTWARE\Microsoft\NET Framework Setup\NDP.
''' </summary>
Public Class CDotNetVersionInfo

    Public Enum FrameworkVersion
        Fx10
        Fx11
        Fx20
        Fx30
        Fx35
    End Enum

    Private Const NDP_KEY As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\"

    Private Shared Function SetupKey(ByVal nVersion As FrameworkVersion) As String
        Select Case nVersion
            Case FrameworkVersion.Fx10
                ' 1.0 has no NDP setup key here, so its Policy key serves as the sign that it is
                ' installed.
                Return "SOFTWARE\Microsoft\.NETFramework\Policy\v1.0"
            Case FrameworkVersion.Fx11
                Return NDP_KEY & "v1.1.4322"
            Case FrameworkVersion.Fx20
                Return NDP_KEY & "v2.0.50727"
            Case FrameworkVersion.Fx30
                Return NDP_KEY & "v3.0"
            ' Case Else covers Fx35 and also any value outside the enum, which maps to the 3.5
            ' key; GetFrameworkName below does the same with its name.
            Case Else
                Return NDP_KEY & "v3.5"
        End Select
    End Function

    Public Shared Function GetFrameworkName(ByVal nVersion As FrameworkVersion) As String
        Select Case nVersion
            Case FrameworkVersion.Fx10
                Return ".NET Framework 1.0"
            Case FrameworkVersion.Fx11
                Return ".NET Framework 1.1"
            Case FrameworkVersion.Fx20
                Return ".NET Framework 2.0"
            Case FrameworkVersion.Fx30
                Return ".NET Framework 3.0"
            Case Else
                Return ".NET Framework 3.5"
        End Select
    End Function

    Public Shared Function IsInstalled(ByVal nVersion As FrameworkVersion) As Boolean
        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(SetupKey(nVersion), False)
            ' OpenSubKey gives Nothing for a missing key, which is read as that version not being
            ' installed.
            If oKey Is Nothing Then Return False
            ' 1.0 records its policy key only; the others record Install = 1.
            Return nVersion = FrameworkVersion.Fx10 OrElse CInt(oKey.GetValue("Install", 0)) = 1
        End Using
    End Function

    ''' <summary>Fills spLevels with the service pack level of every installed version.</summary>
    Public Shared Sub GetAllInstalledFrameworkSPLevel(ByRef spLevels As SortedList)
        spLevels = New SortedList
        ' GetValues returns the values in order, and the SortedList is keyed by the enum, so the
        ' list runs from Fx10 to Fx35.
        For Each nVersion As FrameworkVersion In [Enum].GetValues(GetType(FrameworkVersion))
            If IsInstalled(nVersion) Then
                Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(SetupKey(nVersion), False)
                    ' The raw registry value is stored; a key with no SP value gives 0, e.g. a 2.0
                    ' install without a service pack maps Fx20 to 0.
                    spLevels(nVersion) = oKey.GetValue("SP", 0)
                End Using
            End If
        Next
    End Sub
End Class
