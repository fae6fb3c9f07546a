''' <summary>
''' A dialog that offers to download OmniData history, either a full-history selection of
''' stocks/indexes and options or everything, and shows the chosen download size. Initialize stores
''' the byte size of each choice in the matching control's Tag, sets the default selections, and
''' computes the first size. Every later change to the radio buttons or checkboxes re-runs
''' UpdateDownloadSize, which reads those Tags back.
''' </summary>
Friend Class frmDownloadInstallData
    Inherits ZenveLor.frmBase
    Public Sub Initialize(ByVal bUsingOmniDataFeed As Boolean, ByVal bOutdated As Boolean, ByVal nFullStocksInstallSize As Long, ByVal nFullStocksFundsInstallSize As Long, ByVal nOptionableInstallSize As Long)

        Me.Icon = New Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        If bOutdated = True Then
            Me.lblMessage.Text = ZenveLor.modLocalize.TL("We've detected that your OmniData history is outdated. Do you want to download and install the latest version now?")
        Else
            Me.lblMessage.Text = ZenveLor.modLocalize.TL("We've detected that you don't have OmniData history installed. Do you want to download and install it now?")
        End If

        ' The options checkbox can only be used, and starts checked, when the security object
        ' authorizes the options module.
        Me.chkOptionsFull.Enabled = modPrilaVikMain.goSecurity.AuthorizedOptionsModule()
        ' The Tags must be set before the Checked changes below, because those changes fire the
        ' handlers that read the Tags through UpdateDownloadSize.
        Me.optYesEverything.Tag = nFullStocksFundsInstallSize
        Me.chkStocksIndexesFull.Tag = nFullStocksInstallSize
        Me.chkOptionsFull.Tag = nOptionableInstallSize


        Me.optYesFull.Checked = True

        Me.chkStocksIndexesFull.Checked = True
        Me.chkOptionsFull.Checked = modPrilaVikMain.goSecurity.AuthorizedOptionsModule()

        Call Me.UpdateDownloadSize()

    End Sub

    Private Sub optBoxes_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optYesEverything.CheckedChanged, optYesFull.CheckedChanged
    Dim sNativeStack As String = String.Empty

        Try
            Call Me.UpdateDownloadSize()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub chkFullCheckBoxes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOptionsFull.CheckedChanged, chkStocksIndexesFull.CheckedChanged
    Dim sNativeStack As String = String.Empty

        Try
            ' Changing either checkbox selects the full-history option. That can also fire the
            ' radio-button handler.
            Me.optYesFull.Checked = True

            Call Me.UpdateDownloadSize()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub UpdateDownloadSize()
        Dim nSize As Long

        ' A Long starts at 0, so with full history chosen and both boxes unchecked the size stays
        ' 0.
        If Me.optNo.Checked Then
            nSize = 0
        ElseIf Me.optYesFull.Checked Then
            If Me.chkStocksIndexesFull.Checked Then
                nSize = CLng(Me.chkStocksIndexesFull.Tag)
            End If

            If Me.chkOptionsFull.Checked Then
                nSize += CLng(Me.chkOptionsFull.Tag)
            End If

        Else
            nSize = CLng(Me.optYesEverything.Tag)
        End If

        ' Integer division truncates to whole megabytes. For example, 157286400 bytes shows "150
        ' MB", and anything under 1048576 bytes shows "0 MB".
        Me.lblDownloadSize.Text = CStr(nSize \ (1024 * 1024)) & " MB"

    End Sub

    Protected Overloads Overrides Sub TranslateForm()

        Me.cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")
        Me.cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
        Me.optNo.Text = ZenveLor.modLocalize.TL("No, I'll Download it Manually/Install from CD")
        Me.optYesFull.Text = ZenveLor.modLocalize.TL("Yes, install Full History for:")
        ' "&&" displays a literal ampersand, while a single "&" in the captions above marks the
        ' access key.
        Me.chkStocksIndexesFull.Text = ZenveLor.modLocalize.TL("US Stocks && Indexes")
        Me.chkOptionsFull.Text = ZenveLor.modLocalize.TL("US Options Modeling Data")
        Me.optYesEverything.Text = ZenveLor.modLocalize.TL("Yes, lnstall Everything (Stocks, Funds, Options)")
    End Sub
End Class
