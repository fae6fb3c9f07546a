' Shows a localized warning that trades are being sent to the TradeView server, with OK and Cancel
' buttons that set DialogResult and close the form. The caller calls Initialize before showing the
' dialog; it stores the paper flag and offers the "do not show again" box and Cancel only in paper
' mode. After the dialog closes, GetValues reads the box's state back into the caller's variable.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError


Public Class frmTradeViewWarning
    Inherits ZenveLor.frmBase


    ''' <summary>
    ''' Set only by Initialize; it decides whether the opt-out checkbox and the Cancel button
    ''' appear.
    ''' </summary>
    Private mbPaper As Boolean
    Private mnActiveChartHandle As Integer


    Protected Overrides Sub TranslateForm()
        Text = TL("TrdeView Warning")
        chkDoNotShow.Text = TL("Do not show this warning again.")
        cmdCancel.Text = TL("Cancel")
        cmdOK.Text = TL("OK")
    End Sub



    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sStack As String = String.Empty

        Try

            DialogResult = Windows.Forms.DialogResult.Cancel
            Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sStack As String = String.Empty

        Try

            DialogResult = Windows.Forms.DialogResult.OK
            Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)

        End Try
    End Sub

    Public Sub Initialize(ByVal bPaper As Boolean, ByVal nActiveChartHandle As Integer)
        Dim sStack As String = String.Empty

        Try

            mbPaper = bPaper
            mnActiveChartHandle = nActiveChartHandle

            lblOverview.Text = TL("WARNING: All trades you are making are being sent to the TradeView server.")

            ' When not in paper mode, both controls are hidden, so OK is the only way to
            ' acknowledge the warning.
            chkDoNotShow.Visible = mbPaper
            cmdCancel.Visible = mbPaper

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub GetValues(ByRef bNoTradeViewWarning As Boolean)
        Dim sStack As String = String.Empty

        Try

            ' The ByRef argument receives the checkbox state, so the caller reads it after the
            ' dialog has closed.
            bNoTradeViewWarning = chkDoNotShow.Checked

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub
End Class
