' Asks the user whether to download and install market history, offering either full history for
' chosen asset groups or data only for Focus List symbols, and shows the estimated download size.
' Initialize must run first: it stores each install size in bytes in the Tag of the matching
' control and sets the default choices from the security flags. Every later check change goes
' through UpdateDownloadSize, which reads those Tags back.
Imports ZenveLor

Friend Class frmDownloadInstallDataV2
  Inherits ZenveLor.frmBase

  Public Sub Initialize(ByVal bUsingOmniDataFeed As Boolean, _
                        ByVal bOutdated As Boolean, _
                        ByVal nFullStocksInstallSize As Long, _
                        ByVal nSmallStocksInstallSize As Long, _
                        ByVal nFundsInstallSize As Long, _
                        ByVal nFullStocksFundsInstallSize As Long, _
                        ByVal nOptionableInstallSize As Long)

    Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath() & "\Bitmaps\VelmeVik.ico")

    If bOutdated Then
      Me.lblMessage.Text = TL("We've detected that your OmniData history is outdated. Do you want to download and install the latest version now?")
    Else
      Me.lblMessage.Text = TL("We've detected that you don't have OmniData history installed. Do you want to download and install it now?")
    End If

    Me.chkOptionsFull.Enabled = (goSecurity.AuthorizedOptionsModule OrElse goSecurity.AuthorizedOptionsModule2)

    ' The combined stocks-and-funds size is kept on the radio button, because UpdateDownloadSize
    ' uses it only when both groups are checked.
    Me.optYesFull.Tag = nFullStocksFundsInstallSize
    Me.chkStocksIndexesFull.Tag = nFullStocksInstallSize
    Me.chkMutualFundsFull.Tag = nFundsInstallSize
    Me.chkOptionsFull.Tag = nOptionableInstallSize

    ' Users with recurring authorization start on the Focus List option, and this branch checks no
    ' full-history boxes for them.
    If goSecurity.AuthorizedRecurring Then
      'turn off Recurring data stuff
      Me.optDownloadDataFL.Checked = True
    Else
      Me.optYesFull.Checked = True
      Me.chkStocksIndexesFull.Checked = True
      Me.chkOptionsFull.Checked = (goSecurity.AuthorizedOptionsModule OrElse goSecurity.AuthorizedOptionsModule2)
    End If

    ' Called explicitly because assigning Checked raises no CheckedChanged event when the value is
    ' already set.
    UpdateDownloadSize()

  End Sub

#Region "Event Handlers"

  Private Sub optBoxes_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optYesFull.CheckedChanged, optDownloadDataFL.CheckedChanged
    Dim sNativeInfo As String = String.Empty

    ' Only exceptions for which FilterNativeException returns True are caught and logged, with
    ' sNativeInfo added after the stack trace.
    Try
      UpdateDownloadSize()
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
    End Try
  End Sub

  Private Sub chkFullCheckBoxes_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkStocksIndexesFull.CheckedChanged, chkMutualFundsFull.CheckedChanged, chkOptionsFull.CheckedChanged
    Dim sNativeInfo As String = String.Empty

    Try
      ' Ticking any full-history box also selects the full-history option, so the shown size
      ' includes that box.
      Me.optYesFull.Checked = True
      UpdateDownloadSize()
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
    End Try
  End Sub

  Private Sub chkSmallCheckBoxes_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Dim sNativeInfo As String = String.Empty

    Try
      Me.optDownloadDataFL.Checked = True
      UpdateDownloadSize()
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
    End Try

  End Sub
  Private Sub UpdateDownloadSize()
    Dim nSize As Long

    If Me.optDownloadDataFL.Checked Then
      nSize = 0
    ElseIf Me.optYesFull.Checked Then
      ' When both groups are checked, the combined Tag is used instead of summing the two. If
      ' neither is checked, nSize stays 0.
      If Me.chkStocksIndexesFull.Checked And Me.chkMutualFundsFull.Checked Then
        nSize = CLng(Me.optYesFull.Tag)
      ElseIf Me.chkStocksIndexesFull.Checked Then
        nSize = CLng(chkStocksIndexesFull.Tag)
      ElseIf Me.chkMutualFundsFull.Checked Then
        nSize = CLng(chkMutualFundsFull.Tag)
      End If

      'option add-on

      If Me.chkOptionsFull.Checked Then
        nSize += CLng(chkOptionsFull.Tag)
      End If


    End If

    ' Integer division by 1048576 truncates, so 157286400 bytes shows as 150 MB and anything under
    ' 1048576 bytes shows as 0 MB.
    Me.lblDownloadSize.Text = CStr(nSize \ 1048576) & " MB"
  End Sub


#End Region

  Protected Overrides Sub TranslateForm()
    Me.cmdCancel.Text = TL("&Cancel")
    Me.cmdOK.Text = TL("&OK")
    Me.optDownloadDataFL.Text = TL("Download data for the symbols in my Focus List")
    Me.optYesFull.Text = TL("Yes, install Full History for:")
    ' The doubled ampersand displays one literal &, where a single & would mark an access key as
    ' in &Cancel.
    Me.chkStocksIndexesFull.Text = TL("US Stocks && Indexes")
    Me.chkMutualFundsFull.Text = TL("US Mutual Funds")
    Me.chkOptionsFull.Text = TL("US Options Modeling Data")


  End Sub

End Class
