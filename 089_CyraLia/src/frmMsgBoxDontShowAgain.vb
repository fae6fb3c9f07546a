' Shows a modal question dialog with a "hide in future" check box. The caller first calls
' Initialize to set the texts, the check box state and a button style, then calls ShowMessage,
' which blocks in ShowDialog and returns the stored answer along with the check box state. The
' three designer buttons are reused for every style: Initialize relabels, hides and positions them
' and sets a default answer. Each click handler then overwrites that answer according to mnStyle
' and closes the form. Exceptions that pass the native-exception filter are logged instead of
' propagating.
Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("AC80893C-D6FE-48A0-8B19-4C1DDC065974", "531CBA20-C4E5-4DDA-9445-4953B8206653")> _
Public Class frmMsgBoxDontShowAgain
    Inherits ZenveLor.frmBase

    <System.Runtime.InteropServices.Guid("F32CF137-7D30-4628-A6A1-749615F67FC9")> _
    Public Enum enumQuestionStyle
        enuYesNo = 4
        enuYesNoCancel = 3
        enuOKCancel = 1
    End Enum

    <System.Runtime.InteropServices.Guid("027B04D8-2011-4C94-8BBF-76572F0B5408")> _
    Public Enum enumQuestionResult
        enuYes = 6
        enuNo = 7
        enuCancel = 2
        enuOK = 1
    End Enum

    ''' <summary>
    ''' Set by Initialize and read by the click handlers, which map the same button to different
    ''' answers per style.
    ''' </summary>
    Private mnStyle As enumQuestionStyle
    ''' <summary>
    ''' Holds the answer ShowMessage returns; Initialize seeds it so that closing the window without
    ''' a button still yields a defined answer.
    ''' </summary>
    Private mnResult As enumQuestionResult


    ''' <summary>
    ''' Must run before ShowMessage. For a style outside the enum it returns after setting the
    ''' texts, with mnResult still at its default of 0 and no button moved or hidden.
    ''' </summary>
    Public Sub Initialize(ByVal sTitle As String, ByVal sMessage As String, ByVal sHideInFuture As String, _
                          ByVal bHideInFuture As Boolean, ByVal nStyle As enumQuestionStyle)
        Dim sEx As String = String.Empty
        Try

            Me.Text = sTitle
            Me.lblMessage.Text = sMessage
            Me.chkBoxHideInFuture.Text = sHideInFuture
            Me.chkBoxHideInFuture.Checked = bHideInFuture

            mnStyle = nStyle

            Select Case nStyle
                Case enumQuestionStyle.enuYesNo
                    Me.cmdOK.Text = TL("&Yes")
                    Me.cmdNo.Text = TL("&No")
                    Me.cmdCancel.Visible = False
                    CenterButton(Me.cmdOK, 0, 2)
                    CenterButton(Me.cmdNo, 1, 2)
                    ' Closing a Yes/No dialog without clicking counts as No, since there is no
                    ' Cancel button.
                    mnResult = enumQuestionResult.enuNo

                Case enumQuestionStyle.enuYesNoCancel
                    Me.cmdOK.Text = TL("&Yes")
                    Me.cmdNo.Text = TL("&No")
                    Me.cmdCancel.Text = TL("&Cancel")
                    CenterButton(Me.cmdOK, 0, 3)
                    CenterButton(Me.cmdNo, 1, 3)
                    CenterButton(Me.cmdCancel, 2, 3)
                    mnResult = enumQuestionResult.enuCancel


                Case enumQuestionStyle.enuOKCancel
                    Me.cmdOK.Text = TL("&OK")
                    Me.cmdCancel.Text = TL("&Cancel")
                    Me.cmdNo.Visible = False
                    CenterButton(Me.cmdOK, 0, 2)
                    CenterButton(Me.cmdCancel, 1, 2)
                    mnResult = enumQuestionResult.enuCancel

 
                Case Else
                    Return
            End Select

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEx, False)
        Finally

        End Try
    End Sub

    Public Function ShowMessage(ByRef bHideInFuture As Boolean) As enumQuestionResult
        Dim sEx As String = String.Empty
        Try

            Me.ShowDialog()
            ' The check box is read after the dialog closes, so its final state is reported
            ' whichever button ended the dialog.
            bHideInFuture = Me.chkBoxHideInFuture.Checked
            Return mnResult

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEx, False)
        Finally

        End Try
    End Function

    Private Sub CenterButton(ByVal oButton As Button, ByVal nButton As Integer, ByVal nNumButtons As Integer)

        ' Free horizontal space is the form width minus all buttons and the 6-pixel gaps between
        ' them. For example, with a width of 300, buttons 75 wide and 2 buttons, this gives 300 -
        ' 150 - 6 = 144.
        Dim nTotalWidth As Integer = Me.Width - (nNumButtons * oButton.Width) - ((nNumButtons - 1) * 6)

        ' Half the free space is the left margin, and each later button sits one button width plus
        ' one gap further right. Continuing the example, button 0 gets 72 and button 1 gets 72 +
        ' 81 = 153. The Double from "/" is rounded into Left.
        oButton.Left = (nTotalWidth / 2) + (nButton * (oButton.Width + 6))

    End Sub

    ''' <summary>
    ''' Left empty; the captions are set per style in Initialize instead.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sEx As String = String.Empty
        Try

            ' The left button means Yes in both Yes styles and OK otherwise.
            Select Case mnStyle
                Case enumQuestionStyle.enuYesNo
                    mnResult = enumQuestionResult.enuYes

                Case enumQuestionStyle.enuYesNoCancel
                    mnResult = enumQuestionResult.enuYes

                Case enumQuestionStyle.enuOKCancel
                    mnResult = enumQuestionResult.enuOK

                Case Else
                    mnResult = enumQuestionResult.enuOK
            End Select


            ' Closing ends ShowDialog, so ShowMessage then reads the answer just stored.
            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEx, True)
        Finally

        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sEx As String = String.Empty
        Try

            ' In the Yes/No style this button is hidden, so its branch maps to No only as a guard.
            Select Case mnStyle
                Case enumQuestionStyle.enuYesNo
                    mnResult = enumQuestionResult.enuNo

                Case enumQuestionStyle.enuYesNoCancel
                    mnResult = enumQuestionResult.enuCancel

                Case enumQuestionStyle.enuOKCancel
                    mnResult = enumQuestionResult.enuCancel

                Case Else
                    mnResult = enumQuestionResult.enuCancel
            End Select


            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEx, True)
        Finally

        End Try
    End Sub

    Private Sub cmdNo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNo.Click
        Dim sEx As String = String.Empty
        Try

            ' In the OK/Cancel style this button is hidden, and any click would still map to
            ' Cancel.
            Select Case mnStyle
                Case enumQuestionStyle.enuYesNo
                    mnResult = enumQuestionResult.enuNo

                Case enumQuestionStyle.enuYesNoCancel
                    mnResult = enumQuestionResult.enuNo

                Case enumQuestionStyle.enuOKCancel
                    mnResult = enumQuestionResult.enuCancel

                Case Else
                    mnResult = enumQuestionResult.enuCancel
            End Select


            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sEx, True)
        Finally

        End Try
    End Sub

End Class
