' Shows a quick-start window that links to an online help page, launches tutorial programs and
' remembers whether the user wants the window shown. Load reads the help URL from an INI file into
' msURL and restores the checkbox from the global settings object. Display shows the form and pins
' it on top, and the tmrFront tick later releases it. Checkbox changes are saved only when mbInit
' is False, and Load sets it around its own assignment. Each handler sends exceptions through
' FilterNativeException to LogError.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass("C5A207F9-025E-4FFA-8391-8AD116D77A93", "B367A54F-1EB4-426B-86A6-8FA8A7E5B53B")> _
Public Class frmQuickStart

  'our strings
  Private Const QUICKSTARTINIITEM As String = "DisplayQuickStart"

  ''' <summary>
  ''' Set in Load and read by the link click handler. The handler opens this field's value, not the
  ''' URL stored as the link's data.
  ''' </summary>
  Private msURL As String
  ''' <summary>
  ''' True only while Load assigns the restored checkbox value, so that
  ''' chkShowQuickstart_CheckedChanged does not write the value straight back.
  ''' </summary>
  Private mbInit As Boolean

  Private Sub frmQuickStart_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    ' Each handler passes sProcName to FilterNativeException in its When clause. Whatever the
    ' string holds after that call is appended to the logged stack text.
    ' Marshal.GetExceptionPointers is called inside the filter, before the stack unwinds.
    Dim sProcName As String = String.Empty
    Try

      msURL = CIni.LoadStringFromIni("\Database\VTWeb.INI", "URLs", "VTHelpCenter", "http://help.example/GetStarted")
      ' The link covers only the 33 characters of "Getting Started with VelmeVik", so the
      ' trailing period in the label text (34 characters) is not clickable. The URL travels as the
      ' link data.
      Me.linkHelpCenter.Links(0) = New LinkLabel.Link(0, "Getting Started with VelmeVik".Length, msURL)

      ' Assigning Checked raises CheckedChanged when the value differs from the current one. The
      ' flag must be raised before that assignment and cleared after it.
      mbInit = True
      ' Reads the same "General" key that chkShowQuickstart_CheckedChanged writes.
      chkShowQuickstart.Checked = goGlobals.goIni.LoadData("General", QUICKSTARTINIITEM, True)
      mbInit = False

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub tmrFront_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrFront.Tick

    Dim sProcName As String = String.Empty
    Try

      ' The timer is switched off first so the tick runs once per Display call. Then the topmost
      ' state set by Display is cleared, so the window no longer stays above other windows.
      tmrFront.Enabled = False
      CUtility.MakeWindowStayOnTop(Me.Handle, False)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Public Sub Display()

    Dim sProcName As String = String.Empty
    Try

      ' The form is shown and repainted before it is made topmost. Starting tmrFront schedules the
      ' one tick that removes the topmost state again.
      Me.Show()
      Me.Refresh()
      CUtility.MakeWindowStayOnTop(Me.Handle, True)
      Me.tmrFront.Enabled = True

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      ' Unlike the other handlers, this one passes False as LogError's last argument.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
    End Try

  End Sub

  Private Sub cmdVideoOverview_Click(sender As System.Object, e As System.EventArgs) Handles cmdVideoOverview.Click

    Dim sProcName As String = String.Empty
    Try

      ' The tutorial path is fixed relative to the application folder. When the file is absent,
      ' only a message box appears and nothing is launched. Shell starts the program without
      ' waiting for it to exit.
      Dim sTutorialPath As String = CStr(VelnoMex.modAppUtils.AppPath() & "\Tutorials\Videos\Introduction\Introduction.exe")
      If System.IO.File.Exists(sTutorialPath) = True Then
        Shell(sTutorialPath, vbMinimizedFocus)
      Else
        MsgBox("Tutorial does not exist. Please contact support, or re-install the product.", vbOKOnly, "Missing Tutorial")
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub cmdVideoTrade_Click(sender As System.Object, e As System.EventArgs) Handles cmdVideoTrade.Click

    Dim sProcName As String = String.Empty
    Try

      ' Uses the same check-then-launch pattern as the overview button, only with the
      ' order-placing tutorial folder.
      Dim sTutorialPath As String = CStr(VelnoMex.modAppUtils.AppPath() & "\Tutorials\Videos\PlacingOrders\PlacingOrders.exe")
      If System.IO.File.Exists(sTutorialPath) = True Then
        Shell(sTutorialPath, vbMinimizedFocus)
      Else
        MsgBox("Tutorial does not exist. Please contact support, or re-install the product.", vbOKOnly, "Missing Tutorial")
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub cmdVideoCharting_Click(sender As System.Object, e As System.EventArgs) Handles cmdVideoCharting.Click

    Dim sProcName As String = String.Empty
    Try

      ' Uses the same pattern with the charting tutorial folder.
      Dim sTutorialPath As String = CStr(VelnoMex.modAppUtils.AppPath() & "\Tutorials\Videos\ChartingFeatures\ChartingFeatures.exe")
      If System.IO.File.Exists(sTutorialPath) = True Then
        Shell(sTutorialPath, vbMinimizedFocus)
      Else
        MsgBox("Tutorial does not exist. Please contact support, or re-install the product.", vbOKOnly, "Missing Tutorial")
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub cmdVideoMap_Click(sender As System.Object, e As System.EventArgs) Handles cmdVideoMap.Click

    Dim sProcName As String = String.Empty
    Try

      ' Uses the same pattern. Here the folder name contains spaces and the executable name
      ' differs from the folder name.
      Dim sTutorialPath As String = CStr(VelnoMex.modAppUtils.AppPath() & "\Tutorials\Videos\Navigating The Map\Navigating.exe")
      If System.IO.File.Exists(sTutorialPath) = True Then
        Shell(sTutorialPath, vbMinimizedFocus)
      Else
        MsgBox("Tutorial does not exist. Please contact support, or re-install the product.", vbOKOnly, "Missing Tutorial")
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub cmdVideoSymbolList_Click(sender As System.Object, e As System.EventArgs) Handles cmdVideoSymbolList.Click

    Dim sProcName As String = String.Empty
    Try

      ' Uses the same pattern with the list-exploring tutorial folder.
      Dim sTutorialPath As String = CStr(VelnoMex.modAppUtils.AppPath() & "\Tutorials\Videos\ExploringList\ExploringList.exe")
      If System.IO.File.Exists(sTutorialPath) = True Then
        Shell(sTutorialPath, vbMinimizedFocus)
      Else
        MsgBox("Tutorial does not exist. Please contact support, or re-install the product.", vbOKOnly, "Missing Tutorial")
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub chkShowQuickstart_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowQuickstart.CheckedChanged

    Dim sProcName As String = String.Empty
    Try

      ' While mbInit is True (only during Load), the change comes from restoring the saved value,
      ' so nothing is written.
      If Not mbInit Then
        goGlobals.goIni.SaveData("General", QUICKSTARTINIITEM, chkShowQuickstart.Checked)
      End If

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

  Private Sub linkHelpCenter_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkHelpCenter.LinkClicked

    Dim sProcName As String = String.Empty
    Try

      ' Double quotes are removed from the URL before it is wrapped in quotes, so a quote inside
      ' the value cannot end the quoted argument to explorer.exe early. For example, a"b becomes
      ' "ab".
      Shell("explorer.exe """ & Replace(Me.msURL, """", "") & """", AppWinStyle.MinimizedFocus)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
    End Try

  End Sub

End Class
