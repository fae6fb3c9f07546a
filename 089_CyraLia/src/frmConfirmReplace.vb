' Shows a yes/no/all/cancel prompt for overwriting a file during an import and hands the user's
' choice back to the caller. The caller stores the title, question and extra text through
' Initialize, shows the form, and then reads three flags through GetValues. TranslateForm fills
' the button captions and tooltips through TL and copies the stored strings into the caption and
' labels, so Initialize has to be called before that override runs. Each button sets the flags and
' hides the form instead of closing it, which keeps the instance and its flags readable
' afterwards.
#Region " Option Statements "

Option Strict On
Option Explicit On

#End Region

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Friend Class frmConfirmReplace
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' True means the caller should keep prompting for later files. False means the current choice
    ''' applies to all remaining files.
    ''' </summary>
    Private mbAsk As Boolean
    ''' <summary>
    ''' Whether the current file should be overwritten. It only means something when mbCancel is
    ''' False.
    ''' </summary>
    Private mbOverWrite As Boolean
    ''' <summary>
    ''' Set only by the Cancel button. Cancel leaves mbAsk and mbOverWrite at whatever values they
    ''' already hold.
    ''' </summary>
    Private mbCancel As Boolean
    Private msTitle As String
    Private msQuestion As String
    ''' <summary>
    ''' Shown as-is in lblInfo by TranslateForm and not passed through TL, unlike the button texts.
    ''' </summary>
    Private msInfo As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The icon is loaded from a file under the application folder at construction time, so
        ' that file has to exist when the dialog is created.
        Me.Icon = New Icon(modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        'Add any initialization after the InitializeComponent() call(s)

    End Sub

    ''' <summary>
    ''' Only stores the strings. They reach the form's caption and labels when TranslateForm runs.
    ''' </summary>
    Friend Sub Initialize(ByVal sTitle As String, _
                          ByVal sQuestion As String, _
                          ByVal sAdditionalInfo As String)

        msTitle = sTitle
        msQuestion = sQuestion
        msInfo = sAdditionalInfo

    End Sub

    ''' <summary>
    ''' Copies the flags into the caller's variables. Call it after the dialog has been hidden by
    ''' one of the buttons.
    ''' </summary>
    Friend Sub GetValues(ByRef bAsk As Boolean, _
                         ByRef bOverWrite As Boolean, _
                         ByRef bCancel As Boolean)

        bAsk = mbAsk
        bOverWrite = mbOverWrite
        bCancel = mbCancel

    End Sub

    Private Sub cmdYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYes.Click
        Const sPROC_NAME As String = "cmdYes_Click"
        Dim bCancel As Boolean

        Dim errSource As String = String.Empty

        Try
            ' Yes means overwrite this file but keep asking, so the flags are Ask=True and
            ' OverWrite=True.
            mbAsk = True
            mbOverWrite = True

            ' Hide rather than Close keeps the form object alive for the later GetValues call.
            Me.Hide()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), errSource)
            ' errSource, after passing through the filter, is appended under a native-exception
            ' heading after the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & _
                     ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errSource, True)

        End Try
    End Sub

    Private Sub cmdYestoAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdYestoAll.Click
        Const sPROC_NAME As String = "cmdYestoAll_Click"
        Dim bCancel As Boolean

        Dim errSource As String = String.Empty

        Try
            ' Yes to All stops further prompts, so Ask=False with OverWrite=True applies the
            ' overwrite to every remaining file.
            mbAsk = False
            mbOverWrite = True

            Me.Hide()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), errSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & _
                ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errSource, True)

        End Try
    End Sub

    Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNo.Click
        Const sPROC_NAME As String = "cmdNo_Click"
        Dim bCancel As Boolean

        Dim errSource As String = String.Empty

        Try

            mbAsk = True
            mbOverWrite = False

            Me.Hide()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), errSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & _
                ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errSource, True)

        End Try
    End Sub

    Private Sub cmdNotAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNotAll.Click
        Const sPROC_NAME As String = "cmdNodAll_Click"
        Dim bCancel As Boolean

        Dim errSource As String = String.Empty

        Try
            ' No to All gives Ask=False and OverWrite=False, so the remaining files are skipped
            ' without asking.
            mbAsk = False
            mbOverWrite = False

            Me.Hide()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), errSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & _
                ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errSource, True)

        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const sPROC_NAME As String = "cmdCancel_Click"
        Dim bCancel As Boolean

        Dim errSource As String = String.Empty

        Try
            ' Only the cancel flag changes here. The caller should check bCancel before it looks
            ' at the other two flags.
            mbCancel = True
            Me.Hide()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), errSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & _
                ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & errSource, True)

        End Try
    End Sub

    Protected Overrides Sub TranslateForm()


        cmdYes.Text = TL("&Yes")
        cmdYestoAll.Text = TL("Yes to &All")
        cmdNo.Text = TL("&No")
        cmdCancel.Text = TL("&Cancel")
        cmdNotAll.Text = TL("No to A&ll")

        ' The title, question and info come from Initialize and are not translated here.
        Me.Text = msTitle
        lblMain.Text = msQuestion
        lblInfo.Text = msInfo
        Me.ToolTip1.SetToolTip(Me.cmdYes, _
                               TL("Overwrite this file."))
        Me.ToolTip1.SetToolTip(Me.cmdYestoAll, _
                               TL("Overwrite this file, and any other file."))
        Me.ToolTip1.SetToolTip(Me.cmdNo, _
                               TL("Do not overwrite this file."))
        Me.ToolTip1.SetToolTip(Me.cmdCancel, _
                               TL("Cancel the importing."))
        Me.ToolTip1.SetToolTip(Me.cmdNotAll, _
                               TL("Do not overwrite this file, and any other file"))

    End Sub


End Class
