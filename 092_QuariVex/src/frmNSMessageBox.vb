' Shows a modal message box with a system icon, localized Yes/No captions and a "don't ask again"
' check box, then reports both the clicked result and the check box state. Show builds the form,
' picks the icon through GetMsgIcon and sizes the picture to fit it.
Option Explicit On

Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize

Public Class frmNSMessageBox
   Inherits ZenveLor.frmBase

   Public Shared Function Show(ByVal sMessage As String, ByVal nButtons As MessageBoxButtons, ByVal nIcon As MessageBoxIcon, ByVal sTitle As String, ByRef bDontAskAgain As Boolean) As DialogResult
      Dim nResult As DialogResult
      Dim NativeExceptionInfo As String = String.Empty

      Try
         Dim frmBox As frmNSMessageBox = New frmNSMessageBox
         frmBox.StartPosition = FormStartPosition.CenterScreen
         frmBox.Text = sTitle
         frmBox.lblMessage.Text = sMessage

         'Show the correct image.  Note: If pic box size changes need to fix size of image as per below.
         Dim oMsgIcon As System.Drawing.Icon = GetMsgIcon(nIcon)
         ' The picture box and image list are sized from the icon itself, so the icon is never
         ' scaled.
         frmBox.picMsgIcon.Width = oMsgIcon.Width
         frmBox.picMsgIcon.Height = oMsgIcon.Height
         frmBox.imgMsgIcons.ImageSize = New System.Drawing.Size(oMsgIcon.Width, oMsgIcon.Height)
         frmBox.imgMsgIcons.Images.Add("!", oMsgIcon)
         frmBox.picMsgIcon.Image = frmBox.imgMsgIcons.Images("!")
         nResult = frmBox.ShowDialog
         ' Read only after ShowDialog returns, so it holds the user's final choice.
         bDontAskAgain = frmBox.chkDontAskAgain.Checked
         frmBox.Dispose()
         Return nResult
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeExceptionInfo)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeExceptionInfo, False)
      End Try
   End Function

   Private Shared Function GetMsgIcon(ByVal nIcon As MessageBoxIcon) As System.Drawing.Icon
      Select Case nIcon
         Case MessageBoxIcon.Information : Return System.Drawing.SystemIcons.Information
         Case MessageBoxIcon.Error : Return System.Drawing.SystemIcons.Error
         Case MessageBoxIcon.Question : Return System.Drawing.SystemIcons.Question
         ' None and Warning both land here.
         Case Else : Return System.Drawing.SystemIcons.Exclamation
      End Select
   End Function

   Protected Overrides Sub TranslateForm()
      ' TL supplies the localized caption for each key.
      btnYes.Text = TL("Yes") : btnNo.Text = TL("No") : chkDontAskAgain.Text = TL("Don't Ask Me Again")
   End Sub 'TranslateForm

End Class
