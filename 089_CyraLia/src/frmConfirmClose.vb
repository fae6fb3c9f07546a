' Backs a close-confirmation dialog built on frmBase that asks whether to close the application,
' with Yes and No buttons and a check box to stop future prompts. Clicking the check box copies
' its state into a private flag. The caller reads that flag through the read-only DoNotAskAgain
' property once the dialog has been used.
Option Strict On
Option Explicit On

Imports VelnoMex.modUtilityMain
Imports ZenveLor.modOTMain
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Public Class frmConfirmClose
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Starts False and changes only in chkAsk_Click, so it stays False if the box is never
    ''' clicked.
    ''' </summary>
    Private mbDoNotAskAgain As Boolean

    Private Sub chkAsk_Click(sender As System.Object, e As System.EventArgs) Handles chkAsk.Click
        Const sPROCEDURE As String = "chkAsk_Click"

        Dim sNative As String = String.Empty

        Try

            ' Click is raised after the box toggles, so this stores the box's new state.
            mbDoNotAskAgain = chkAsk.Checked

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            'Log the error. Logerror will take care of displaying it to the user if appropriate
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                  & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                  & vbCrLf & sNative, True)

        End Try
    End Sub

    Public ReadOnly Property DoNotAskAgain As Boolean
        Get
            Const sPROCEDURE As String = "DoNotAskAgain"

            Dim sNative As String = String.Empty

            Try

                ' Hands back the last state recorded by the check box click, not a fresh read of
                ' chkAsk.
                DoNotAskAgain = mbDoNotAskAgain

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                'Log the error. Logerror will take care of displaying it to the user if appropriate
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf _
                      & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                      & vbCrLf & sNative, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Overrides the frmBase translation hook so every caption and tooltip passes through TL; the
    ''' ampersands mark the button access keys.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        lblClose.Text = TL("Are you sure you want to close VelmeVik?")
        chkAsk.Text = TL("Do not prompt anymore.")
        cmdNo.Text = TL("&No")
        cmdYes.Text = TL("&Yes")

        ToolTip1.SetToolTip(chkAsk, TL("Don't prompt to ask confirmation again"))

    End Sub
End Class
