' A dialog that collects a custom group's symbol and name and validates them against a
' CCustomGroupManager. The caller must pass the manager to Initialize before the user clicks OK,
' because the OK handler queries it for duplicate symbols. Load and Activated put "." in the
' symbol box with the caret after it. The key filter blocks some characters as they are typed.
' After the dialog returns OK, the caller reads GroupSymbol and GroupName.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils

Partial Public Class frmCustomGroupSettings
  Inherits ZenveLor.frmBase

  ''' <summary>
  ''' Set only by Initialize. If Initialize was never called, the duplicate check in cmdOK_Click has
  ''' no manager to query.
  ''' </summary>
  Private moGroupsManager As CCustomGroupManager

  Protected Overrides Sub TranslateForm()
    lblSymbol.Text = TL("Enter the group symbol:")
    lblName.Text = TL("Enter the group name:")
  End Sub

  Private Sub frmCustomGroupSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim sMsg As String = String.Empty

    Try
      ' Starts the symbol with the leading dot that cmdOK_Click requires.
      txtSymbol.Text = "."
      txtSymbol.SelectionLength = 0

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
    End Try

  End Sub

  Public Sub Initialize(ByVal oGroupsManager As CCustomGroupManager)
    Dim sMsg As String = String.Empty

    Try
      moGroupsManager = oGroupsManager

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
    End Try

  End Sub

  ''' <summary>
  ''' Adds a leading dot if the text lacks one, so "abc" becomes ".abc" and ".abc" stays as it is.
  ''' An empty box gives an empty string.
  ''' </summary>
  Public ReadOnly Property GroupSymbol() As String
    Get
      Dim sMsg As String = String.Empty

      Try
        Dim sSymbol As String

        sSymbol = txtSymbol.Text

        If sSymbol.Length <> 0 Then
          If sSymbol.Substring(0, 1) <> "." Then
            sSymbol = "." & sSymbol
          End If
        End If

        GroupSymbol = sSymbol

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
      End Try

    End Get
  End Property

  Public ReadOnly Property GroupName() As String
    Get
      Dim sMsg As String = String.Empty

      Try
        GroupName = txtName.Text

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
      End Try

    End Get
  End Property

  Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
    Dim sMsg As String = String.Empty

    Try
      ' Resets the result first so that each early Exit Sub keeps the dialog open for correction.
      ' Only the final assignment of OK closes it.
      Me.DialogResult = Windows.Forms.DialogResult.None

      'Perform validity checking on the entered Symbol
      If (Me.txtSymbol.Text.Trim.Length = 0) OrElse (Me.txtSymbol.Text.Trim = ".") Then
        MsgBox(TL("Please enter a group symbol."), MsgBoxStyle.Exclamation, TL("Invalid Group Symbol"))
        Me.txtSymbol.Focus()
        Exit Sub
      End If

      ' The apostrophe is tested separately because the file-name check alone does not cover it,
      ' as the message below also states.
      If Not _
        ValidFileName(Me.txtSymbol.Text.Trim, "", Nothing) _
        OrElse (txtSymbol.Text.IndexOf("'"c) >= 0) Then
        MsgBox(TL("Please enter a valid group symbol. Group symbols cannot contain the following characters: \/:?*""<>|'"), _
        MsgBoxStyle.Exclamation, TL("Invalid Group Symbol"))
        Me.txtSymbol.Focus()
        Exit Sub
      End If

      'make sure that value starts with dot
      If txtSymbol.Text(0) <> "."c Then
        MsgBox(TL("The group symbol must start with a dot (.) character."), _
          MsgBoxStyle.Exclamation, TL("Invalid Group Symbol"))
        Me.txtSymbol.Focus()
        Exit Sub
      End If

      ' Duplicates are checked only after the format checks pass, so the manager receives only
      ' well-formed symbols.
      If moGroupsManager.GroupExists(Me.txtSymbol.Text.Trim) Then
        MsgBox(TL("Group symbol already exists. Please enter a different symbol."), MsgBoxStyle.Exclamation, TL("Group Symbol Exists"))
        Me.txtSymbol.Focus()
        Exit Sub
      End If

      If (Me.txtName.Text.Trim.Length = 0) Then
        MsgBox(TL("Please enter a group name"), MsgBoxStyle.Exclamation, TL("Invalid Group Name"))
        Me.txtName.Focus()
        Exit Sub
      End If

      If Not modAppUtils.ValidFileName(Me.txtName.Text.Trim, "", Nothing) Then
        MsgBox(TL("Please enter a valid group name. Group names cannot contain the following characters: \/:?*""<>|"), _
        MsgBoxStyle.Exclamation, TL("Invalid Group Name"))
        Me.txtName.Focus()
        Exit Sub
      End If

      ' Every check passed. Setting DialogResult on a modal form closes it.
      Me.DialogResult = Windows.Forms.DialogResult.OK

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
    End Try

  End Sub

  Private Sub frmCustomGroupSettings_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
    Dim sMsg As String = String.Empty

    Try
      Me.txtSymbol.SelectionLength = 0
      ' Puts the caret after the existing text. For the prefilled ".", whose length is 1,
      ' SelectionStart becomes 1 and typing continues after the dot.
      Me.txtSymbol.SelectionStart = Me.txtSymbol.Text.Length

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
    End Try

  End Sub

  Private Sub txtSymbol_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSymbol.KeyPress
    Dim sMsg As String = String.Empty

    Try
      ' Setting Handled to True discards the keystroke before it reaches the text box. Pasted text
      ' bypasses this filter, so cmdOK_Click still validates.
      e.Handled = Not IsKeyPressValid(e.KeyChar)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
    End Try

  End Sub

  Private Function IsKeyPressValid(ByVal chrKeyPressed As Char) As Boolean
    ' This is the set of character codes that are rejected while typing. A match beeps and returns
    ' False.
    Dim aInvalidChars() As Char = {Chr(92), Chr(47), Chr(58), Chr(63), Chr(42), Chr(34), Chr(60), Chr(62), Chr(124), Chr(39)}

    If Array.IndexOf(aInvalidChars, chrKeyPressed) >= 0 Then
      Beep()
      Return False
    Else
      Return True
    End If

  End Function

End Class
