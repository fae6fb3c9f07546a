' A settings dialog shows two instances of the group trader settings control on tab pages, and the
' second one is used only when goSecurity.AuthorizedGroupTrader3 is true. InitializeNSComponents
' puts each control in place of a placeholder label. Initialize restores the form position, fills
' the controls from the caller's structures and reselects the last saved tab. GetSettings copies
' the edited values back out. Closing saves the position and the active tab name for the next
' Initialize.
#Region "Imports"

Imports ZenveLor
Imports VelnoMex
Imports ZenveLor.modVTBase
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modAppUtils
Imports ZenveLor.modLocalize

#End Region

Public Class frmGroupTraderSettings
    Inherits ZenveLor.frmBase

    Friend ctlGroupSettings1 As QuariVex.ctlGroupTraderSettings
    ''' <summary>
    ''' Positioned, initialized and read only when AuthorizedGroupTrader3 is true. Otherwise its tab
    ''' page is removed in Initialize.
    ''' </summary>
    Friend ctlETFSettings1 As QuariVex.ctlGroupTraderSettings

    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Group Trader Settings")

        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

    End Sub

    Protected Overrides Sub InitializeNSComponents()

        ' Parent is set first so that the copied Location is relative to the same container as the
        ' label's.
        ctlGroupSettings1.Parent = lblctlGroupSettings.Parent
        ctlGroupSettings1.Size = lblctlGroupSettings.Size
        ctlGroupSettings1.Location = lblctlGroupSettings.Location
        ctlGroupSettings1.Anchor = lblctlGroupSettings.Anchor
        ctlGroupSettings1.Dock = lblctlGroupSettings.Dock

        If goSecurity.AuthorizedGroupTrader3 Then
            ctlETFSettings1.Parent = lblctlETFSettings.Parent
            ctlETFSettings1.Size = lblctlETFSettings.Size
            ctlETFSettings1.Location = lblctlETFSettings.Location
            ctlETFSettings1.Anchor = lblctlETFSettings.Anchor
            ctlETFSettings1.Dock = lblctlETFSettings.Dock
        End If

    End Sub

    Public Sub Initialize(
                    ByVal asField() As String, _
                    ByVal asCaption() As String, _
                    ByVal nNumFields As Integer, _
                    ByVal tGroupSettings As TypeGroupTraderSettings, _
                    ByVal tETFSettings As TypeGroupTraderSettings _
                    )

        Dim sEH As String = String.Empty

        Try

            Dim oiniLayout As CIni = New CIni(AppPath() & "\" & "VT.otd", "INI")
            ' This value is what Me.Location passes into RestoreFormPosition on the next line.
            Me.Location = New System.Drawing.Point(200, 100)
            oiniLayout.RestoreFormPosition(Me, Me.Name, Me.Location, Me.Size)
            oiniLayout.Dispose()

            ' Both controls get the same field list and captions. Only the settings structure and
            ' the final flag differ: False here, True for the second control.
            ctlGroupSettings1.Initialize(asField, asCaption, nNumFields, tGroupSettings, False)

            If goSecurity.AuthorizedGroupTrader3 Then
                ctlETFSettings1.Initialize(asField, asCaption, nNumFields, tETFSettings, True)
            Else
                ' Removes the second tab page, so only one tab remains when not authorized.
                tabSettings.TabPages.RemoveAt(1)
            End If

            ' An empty default means no tab was saved. A saved name that is no longer present,
            ' such as the removed second tab, fails ContainsKey and is ignored.
            Dim sTab As String = goGlobals.goIni.LoadData(Me.Name, "ActiveTab", String.Empty)
            If sTab <> String.Empty Then
                If tabSettings.TabPages.ContainsKey(sTab) Then
                    tabSettings.SelectedTab = tabSettings.TabPages(sTab)
                End If
            End If

            ' The height becomes the control height plus four button heights. For example, 300 + 4
            ' × 23 = 392, and the width is kept.
            If goSecurity.AuthorizedDalrizaInternal Then Me.Size = New System.Drawing.Size(Me.Size.Width, _
                                                    ctlGroupSettings1.Size.Height + 4 * cmdOK.Size.Height)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)


        End Try

    End Sub

    ''' <summary>
    ''' The controls write into the caller's ByRef structures. tETFSettings is left untouched when
    ''' not authorized.
    ''' </summary>
    Public Sub GetSettings(ByRef tGroupSettings As TypeGroupTraderSettings, ByRef tETFSettings As TypeGroupTraderSettings)

        Dim sEH As String = String.Empty

        Try

            ctlGroupSettings1.GetSettings(tGroupSettings)

            If goSecurity.AuthorizedGroupTrader3 Then
                ctlETFSettings1.GetSettings(tETFSettings)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)

        End Try

    End Sub

    Private Sub frmGroupTraderSettings_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Dim sEH As String = String.Empty

        Try

            'Save some form level INI info:
            Dim oIni As CIni = New CIni(AppPath() & "\" & "VT.otd", "INI")
            oIni.SaveFormPosition(Me, Me.Name)
            oIni.Dispose()

            ' The tab name saved here is the key Initialize looks up to reselect the tab.
            goGlobals.goIni.SaveData(Me.Name, "ActiveTab", tabSettings.SelectedTab.Name)

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)

        End Try

    End Sub

End Class
