' Edits one quick indicator, which is a name and a script text. EditIndicator loads the script
' file that ScriptPath gives for the name and shows the form modally. OK runs SaveIndicator, which
' writes the script through CIDE under its fixed name and deletes the old script if the name
' changed. It then compiles the quick-indicator project and shows any compile errors before the
' form closes with OK. msOriginalName links the two steps: it remembers which script was opened so
' that a rename can remove it.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports VTVBA110

''' <summary>
''' A quick indicator: a VBA script of the QuickIndicators project (its name and its text). New
''' makes one, EditIndicator opens one by name; OK saves the script and compiles the quick
''' indicators so the chart can plot it.
''' </summary>
Public Class frmAddQuickIndicator
    Inherits ZenveLor.frmBase

    Friend WithEvents lblName As New Label
    Friend WithEvents txtName As New TextBox
    Friend WithEvents lblScript As New Label
    Friend WithEvents txtScript As New TextBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' The name the form was opened with, or empty for a new indicator; when it is empty, saving
    ''' deletes nothing.
    ''' </summary>
    Private msOriginalName As String = String.Empty

    Public Sub New()
        MyBase.New()
        Name = "frmAddQuickIndicator"
        ClientSize = New Size(520, 360)
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        lblName.SetBounds(8, 12, 60, 18)
        txtName.SetBounds(72, 10, 240, 20)
        lblScript.SetBounds(8, 40, 200, 18)
        txtScript.SetBounds(8, 60, 504, 256)
        ' Multiline with AcceptsReturn and AcceptsTab, so Enter and Tab go into the script instead
        ' of moving focus or pressing a button.
        txtScript.Multiline = True
        txtScript.ScrollBars = ScrollBars.Both
        txtScript.WordWrap = False
        txtScript.AcceptsReturn = True
        txtScript.AcceptsTab = True
        txtScript.Font = New Font(FontFamily.GenericMonospace, 9)
        txtScript.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        cmdOK.SetBounds(336, 326, 84, 26)
        cmdCancel.SetBounds(428, 326, 84, 26)
        cmdOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cmdCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' Cancel closes with DialogResult.Cancel and saves nothing. OK has no DialogResult of its
        ' own, so the form stays open until cmdOK_Click decides to close it.
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblName, txtName, lblScript, txtScript, cmdOK, cmdCancel})
        CancelButton = cmdCancel
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        ' The icon is optional; without the file, the form keeps its default icon.
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Quick Indicator")
        lblName.Text = TL("Name:")
        lblScript.Text = TL("Script:")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>The file of a quick indicator's script.</summary>
    Friend Shared Function ScriptPath(ByVal sName As String) As String
        ' The path is the user application folder, then the VBA directory, then the
        ' quick-indicator script folder, then the name and the VBA extension. The name is used as
        ' given, so pass the fixed name under which the script was saved.
        Return VelnoMex.modAppUtils.UserAppPath & CIDE.VBA_DIRECTORY & CIDE.GetScriptDirectory(enumVBAScriptType.enuQuickIndicator, String.Empty) & "\" & sName & CIDE.VBA_EXTENSION
    End Function

    ''' <summary>Opens the quick indicator sName for editing (an empty script when it has none yet).</summary>
    Public Sub EditIndicator(ByVal sName As String)
        Dim sNativeInfo As String = String.Empty
        Try
            msOriginalName = sName
            txtName.Text = sName
            Dim sPath As String = ScriptPath(sName)
            ' A name with no script file yet opens with an empty script instead of failing.
            txtScript.Text = If(IO.File.Exists(sPath), IO.File.ReadAllText(sPath), String.Empty)
            ShowDialog()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>Saves the script under its (fixed) name; a renamed indicator's old script goes.</summary>
    Friend Function SaveIndicator() As Boolean
        ' The name is trimmed and passed through ScriptNameFix, so the saved name can differ from
        ' what was typed.
        Dim sName As String = CIDE.ScriptNameFix(txtName.Text.Trim)
        ' An empty name or a blank script saves nothing and returns False; cmdOK_Click then asks
        ' for both.
        If sName.Length = 0 OrElse txtScript.Text.Trim.Length = 0 Then Return False
        CIDE.SaveScript(enumVBAScriptType.enuQuickIndicator, String.Empty, sName, txtScript.Text, True)
        ' The comparison ignores case, so changing only the case of a name keeps a single file.
        ' Any other rename deletes the old script, but only after the new one has been saved.
        If msOriginalName.Length > 0 AndAlso String.Compare(msOriginalName, sName, True) <> 0 Then
            CIDE.DeleteScript(msOriginalName, enumVBAScriptType.enuQuickIndicator, String.Empty)
        End If
        ' Later saves in the same session compare against the name just saved, so a second rename
        ' deletes the right file.
        msOriginalName = sName
        Return True
    End Function

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim sNativeInfo As String = String.Empty
        Try
            If Not SaveIndicator() Then
                MsgBox(TL("Enter a name and a script for the quick indicator."), MsgBoxStyle.Exclamation, Text)
                Exit Sub
            End If
            Dim sErrors As String = String.Empty
            ' Compiles the whole quick-indicator project, not only this script; the errors come
            ' back as text in sErrors.
            CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileQuickIndicators, String.Empty, False, False, False, True, Date.MinValue, sErrors)
            ' Compile errors are shown, but the form still closes with OK, because the script is
            ' already saved.
            If Not String.IsNullOrEmpty(sErrors) AndAlso sErrors.Trim.Length > 0 Then
                MsgBox(TL("The quick indicator doesn't compile:") & vbCrLf & sErrors, MsgBoxStyle.Exclamation, Text)
            End If
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

End Class
