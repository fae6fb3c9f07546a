' Hosts the script editor window: a tree of project folders and script files, a text editor
' control in the top fill panel, a building-blocks toolbox, and Build, Debug and Runtime tabs for
' messages. Changing the tree selection first saves the current buffer through SaveCode, then
' DisplaySelection and LoadCode bind msFileName and msCode to the newly selected file. A save,
' delete or new file sets mbDirty, and SaveAndCompile raises the Compile event only when mbDirty
' is set or a compile is forced; the compiling itself happens in whoever handles that event.
' InitializeEditorControl must run before any handler touches moTextEditorControl; Initialize and
' SetFiles then restore the layout and fill the tree. Pane sizes, toolbox options and the expanded
' and selected tree nodes are kept in a settings file under AppPath through CIni objects.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTLanguage110
Imports VelnoMex
Imports Editor
Imports NorraVel
Imports System.ComponentModel
Imports VTIndicators110

Public Class frmIDE
    Inherits frmBase
#Region " Constants"
    ''' <summary>
    ''' Caps the appended messages ShowDebugMessage accepts. The append that reaches the cap writes
    ''' a notice instead, and later appends are dropped until a non-append call resets the count.
    ''' </summary>
    Const MAXLINESDEBUG As Integer = 100 'Maximum number of lines to display in the debugging window
    ''' <summary>
    ''' Same cap for ShowRuntimeMessage: the append that reaches it writes a notice, and later
    ''' appends are ignored until a non-append call starts the count again.
    ''' </summary>
    Const MAXLINESRUNTIME As Integer = 100 'Maximum number of lines to display in the runtime error window
#End Region

#Region " Defined Types "
    ''' <summary>
    ''' Selects which of the three message tabs SwitchToTab brings to the front, so callers do not
    ''' need the tab page controls themselves.
    ''' </summary>
    Friend Enum enuSwitchToTab
        enuBuild
        enuDebug
        enuRuntime
    End Enum
#End Region

#Region " Custom Events "
    ''' <summary>
    ''' Raised by SaveAndCompile and mnuBuildCompile_Click; this form does no compiling of its own.
    ''' sProject is empty when all global user-defined projects are requested, and bForce carries
    ''' whether the user asked for the compile explicitly.
    ''' </summary>
    Public Event Compile(ByVal sender As Object, ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bForce As Boolean)
    ''' <summary>
    ''' Raised by DeleteVBAFile with the full path after the file's tree node and table entry are
    ''' gone; this form itself does not touch the file on disk.
    ''' </summary>
    Public Event Delete(ByVal sFileName As String)
#End Region

#Region " Global Variables "
    ''' <summary>
    ''' Created by InitializeEditorControl. Nearly every handler dereferences it, so that method has
    ''' to run before the form is used.
    ''' </summary>
    Friend moTextEditorControl As TextEditorControl 'Object to display code editor
    ''' <summary>
    ''' Passed as the first constructor argument of the editor control in InitializeEditorControl.
    ''' </summary>
    Private mbADVANCDEDMODE As Boolean
    ''' <summary>
    ''' Maps a bare file name, without folder, to its full path. Because the folder is not part of
    ''' the key, CreateNewFile refuses a name already used in any project, and ProcessErrorLine can
    ''' turn the file name printed in an error line back into a path.
    ''' </summary>
    Private moFilePathTable As SortedList  'Contains the path to each of the files that were loaded 
    ''' <summary>
    ''' Text of the last node shown, not its path. It is saved with the tree state and later matched
    ''' by text alone on the top two tree levels.
    ''' </summary>
    Private msSelectedNode As String ' Currently selected node
    ''' <summary>
    ''' Set by SaveCode, DeleteVBAFile and Save As; cleared by SetFiles and after SaveAndCompile
    ''' raises Compile. OK and window close compile only while it is set.
    ''' </summary>
    Private mbDirty As Boolean ' Flag to indicate whether there have been any changes to the list of modules loaded
    ''' <summary>
    ''' Full path of the file in the editor, or empty while a folder is shown. Its length is what
    ''' enables or disables the file-bound menu items and shortcuts.
    ''' </summary>
    Private msFileName As String
    ''' <summary>
    ''' Editor text as last loaded or saved; SaveCode compares the current editor text with it to
    ''' decide whether anything needs writing.
    ''' </summary>
    Private msCode As String
    ''' <summary>
    ''' Accumulates the debug tab's text; a non-append ShowDebugMessage replaces it with a new
    ''' builder holding just that message.
    ''' </summary>
    Private msDebugMsg As System.Text.StringBuilder
    ''' <summary>
    ''' Makes Initialize restore the layout and set up menus only on its first call, while building
    ''' blocks reload on every call.
    ''' </summary>
    Private mbInit As Boolean
#End Region

    ''' <summary>
    ''' Creates the editor and places it inside pnlTopFill with a 4-pixel margin, anchored on all
    ''' four edges so it resizes with the panel. Layout is suspended while the properties are set,
    ''' so the control is laid out once when ResumeLayout runs.
    ''' </summary>
    Public Sub InitializeEditorControl()
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl = New Editor.TextEditorControl(mbADVANCDEDMODE, AppPath, msLanguageDll, True, True)
            moTextEditorControl.SuspendLayout()
            moTextEditorControl.Name = "TextEditorControl"
            pnlTopFill.Controls.Add(moTextEditorControl)
            moTextEditorControl.Location = New System.Drawing.Point(4, 4)
            ' Subtracting 8 leaves 4 pixels on each side to match the location (4, 4); a 600 by
            ' 400 panel gives a 592 by 392 editor.
            moTextEditorControl.Size = New System.Drawing.Size(pnlTopFill.Width - 8, pnlTopFill.Height - 8)
            moTextEditorControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
            moTextEditorControl.IsIconBarVisible = False
            moTextEditorControl.ShowVRuler = True
            moTextEditorControl.TabStop = False
            moTextEditorControl.TextEditorProperties.VerticalRulerRow = 599
            moTextEditorControl.ShowLineNumbers = True
            moTextEditorControl.ResumeLayout()
            moTextEditorControl.Show()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub
    ''' <summary>
    ''' Gives other code access to the editor instance; it returns Nothing until
    ''' InitializeEditorControl has run.
    ''' </summary>
    Public ReadOnly Property GetEditor() As Editor.TextEditorControl
        Get
            Dim sStackTrace As String = String.Empty

            Try
                GetEditor = moTextEditorControl

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
    End Property

#Region " System Event Handlers "

    ''' <summary>
    ''' Stores layout, hides the window, then saves and compiles without forcing, so pressing OK
    ''' raises Compile only if mbDirty was set by a save, delete or new file.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveUI()
            ' Hiding before SaveAndCompile means the window is already gone when the Compile event
            ' handler runs.
            Me.Hide()
            SaveAndCompile(False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Closing the window follows the same save, hide and compile-if-dirty sequence as the OK
    ''' button.
    ''' </summary>
    Private Sub frmIDE_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Dim sStackTrace As String = String.Empty

        Try
            ' Cancelling the close keeps this instance alive, so the window is only hidden and the
            ' same tree and editor state come back the next time it is shown.
            e.Cancel = True
            SaveUI()
            Me.Hide()
            SaveAndCompile(False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the shortcut of each menu item; OnKeyDown compares key presses with these same values,
    ''' so changing a shortcut here also changes the keyboard route. The pro flag controls only the
    ''' indicator, system and stop creation items; measurement and project creation stay visible
    ''' either way.
    ''' </summary>
    Private Sub InitShortcutMenus(ByVal bAuthorizedPro As Boolean)

        Me.mnuFilePrint.Shortcut = Shortcut.CtrlP
        Me.mnuFileSave.Shortcut = Shortcut.CtrlS

        Me.mnuEditCut.Shortcut = Shortcut.CtrlX
        Me.mnuEditCopy.Shortcut = Shortcut.CtrlC
        Me.mnuEditPaste.Shortcut = Shortcut.CtrlV
        Me.mnuEditDelete.Shortcut = Shortcut.Del

        Me.mnuEditGoTo.Shortcut = Shortcut.CtrlG
        Me.mnuEditSelectAll.Shortcut = Shortcut.CtrlA

        Me.mnuEditUndo.Shortcut = Shortcut.CtrlZ
        Me.mnuEditRedo.Shortcut = Shortcut.CtrlY


        Me.mnuBuildCompileAll.Shortcut = Shortcut.CtrlB
        Me.mnuBuildCompile.Shortcut = Shortcut.CtrlShiftB

        Me.mnuHelpContents.Shortcut = Shortcut.CtrlShiftF1
        Me.mnuHelpIndex.Shortcut = Shortcut.CtrlShiftF2
        Me.mnuHelpSearch.Shortcut = Shortcut.CtrlShiftF3


        ' Both the main File menu and the tree's popup menu hide or show these items together, so
        ' the two menus offer the same creation choices.
        Me.mnuFileNewIndicator.Visible = bAuthorizedPro
        Me.mnuFileNewStop.Visible = bAuthorizedPro
        Me.mnuFileNewSystem.Visible = bAuthorizedPro
        Me.mnuPopupNewIndicator.Visible = bAuthorizedPro
        Me.mnuPopupNewStop.Visible = bAuthorizedPro
        Me.mnuPopupNewSystem.Visible = bAuthorizedPro
    End Sub
    ''' <summary>
    ''' Tab moves focus to the next control only when the editor is not active, so Tab typed in the
    ''' editor stays there. Every other key is matched against the menu shortcuts: file-bound
    ''' commands run only while a file is loaded, while compile and help commands run regardless.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim sStackTrace As String = String.Empty

        Try
            If e.KeyData = Keys.Tab And Not Me.ActiveControl Is moTextEditorControl Then
                Me.SelectNextControl(Me.ActiveControl, True, True, False, True)
            Else
                Dim bHasFile As Boolean = msFileName.Length > 0

                ' Shortcut values are built from Keys values, so KeyCode Or Modifiers for Ctrl+S
                ' equals Shortcut.CtrlS and the Select Case can compare against the menu items'
                ' shortcuts directly.
                Select Case CType(e.KeyCode Or e.Modifiers, Shortcut)
                    Case mnuFileSave.Shortcut
                        ' Handlers are called directly here, so the menu items' Enabled state
                        ' plays no part; the bHasFile test does that gating instead.
                        If bHasFile Then mnuFileSave_Click(mnuFileSave, New System.EventArgs())

                    Case mnuFilePrint.Shortcut
                        If bHasFile Then mnuFilePrint_Click(mnuFilePrint, New System.EventArgs())

                    Case mnuEditGoTo.Shortcut
                        If bHasFile Then mnuEditGoTo_Click(mnuEditGoTo, New System.EventArgs())

                    Case mnuEditSelectAll.Shortcut
                        If bHasFile Then mnuEditSelectAll_Click(mnuEditSelectAll, New System.EventArgs())

                    Case mnuBuildCompile.Shortcut
                        mnuBuildCompile_Click(mnuBuildCompile, New System.EventArgs())

                    Case mnuBuildCompileAll.Shortcut
                        mnuBuildCompileAll_Click(mnuBuildCompileAll, New System.EventArgs())

                    Case mnuHelpContents.Shortcut
                        mnuHelpContents_Click(mnuHelpContents, New System.EventArgs())

                    Case mnuHelpIndex.Shortcut
                        mnuHelpIndex_Click(mnuHelpIndex, New System.EventArgs())

                    Case mnuHelpSearch.Shortcut
                        mnuHelpSearch_Click(mnuHelpSearch, New System.EventArgs())

                End Select
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Re-evaluated each time the File menu opens: Delete, Print, Save and Save As are enabled only
    ''' while msFileName is non-empty. New and Close are left as they are.
    ''' </summary>
    Private Sub mnuFile_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFile.Popup
        Dim sStackTrace As String = String.Empty

        Try
            Dim bHasFile As Boolean = msFileName.Length > 0

            mnuFileDelete.Enabled = bHasFile
            mnuFilePrint.Enabled = bHasFile
            mnuFileSave.Enabled = bHasFile
            mnuFileSaveAs.Enabled = bHasFile

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same gating for the tree's right-click menu, evaluated each time it opens.
    ''' </summary>
    Private Sub mnuPopup_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopup.Popup
        Dim sStackTrace As String = String.Empty

        Try
            Dim bHasFile As Boolean = msFileName.Length > 0

            mnuPopupDelete.Enabled = bHasFile
            mnuPopupPrint.Enabled = bHasFile
            mnuPopupSave.Enabled = bHasFile
            mnuPopupSaveAs.Enabled = bHasFile

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike OK and window close, this saves and compiles before storing layout and hiding, so the
    ''' window stays visible while the Compile handler runs.
    ''' </summary>
    Private Sub mnuFileClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileClose.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveAndCompile(False)
            SaveUI()
            Me.Hide()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by the File menu and the popup menu. SaveCode(False) writes only when the editor text
    ''' differs from msCode, so saving an unchanged buffer does not touch the file.
    ''' </summary>
    Private Sub mnuFileSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSave.Click, mnuPopupSave.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveCode(False)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Forces a compile of all global user-defined projects even when nothing was saved since the
    ''' last compile.
    ''' </summary>
    Private Sub cmdCompile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCompile.Click, mnuPopupCompile.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveAndCompile(True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the current edits into a new file while leaving the original file's saved content
    ''' alone. The edited text is held aside and the last saved text is put back into the editor
    ''' first. CreateNewFile then moves the tree selection, and the save that selection triggers
    ''' finds no difference and writes nothing to the old file. Finally the held text is written
    ''' into the new file.
    ''' </summary>
    Private Sub mnuFileSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileSaveAs.Click, mnuPopupSaveAs.Click
        Dim sStackTrace As String = String.Empty

        Try
            Dim nScriptType As enumVBAScriptType
            Dim sCurrentText As String

            sCurrentText = moTextEditorControl.GetCurrentText
            moTextEditorControl.Text = msCode ' Place the original code back in the current file
            ' The new file gets the same script type as the one being copied, which decides its
            ' folder and starting header inside CreateNewFile.
            nScriptType = CIDE.DetermineScriptType(msFileName)

            If CreateNewFile(nScriptType) Then
                moTextEditorControl.Text = sCurrentText ' Place the current code in the new file
                ' Forced save, because msCode was already set to the template text by
                ' CreateNewFile, so a plain comparison might find nothing to write.
                SaveCode(True)
                mbDirty = True
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the current buffer before CreateNewFile moves the editor to the new file; the popup
    ''' menu's item shares this handler.
    ''' </summary>
    Private Sub mnuFileNewIndicator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewIndicator.Click, mnuPopupNewIndicator.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveCode(False)
            CreateNewFile(enumVBAScriptType.enuIndicator)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence for a system script: save the current buffer, then prompt for and create the
    ''' new file.
    ''' </summary>
    Private Sub mnuFileNewSystem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewSystem.Click, mnuPopupNewSystem.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveCode(False)
            CreateNewFile(enumVBAScriptType.enuSystem)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence for a stop script.
    ''' </summary>
    Private Sub mnuFileNewStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewStop.Click, mnuPopupNewStop.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveCode(False)
            CreateNewFile(enumVBAScriptType.enuStop)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same sequence for a measurement script; these items are not hidden by the pro flag in
    ''' InitShortcutMenus.
    ''' </summary>
    Private Sub mnuFileNewMeasurement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewMeasurement.Click, mnuPopupNewMeasurement.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveCode(False)
            CreateNewFile(enumVBAScriptType.enuMeasurement)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' A project is a folder under AppPath\VBA shown as a root node; its files become child nodes.
    ''' An empty reply, which InputBox also returns on Cancel, ends the command without change.
    ''' </summary>
    Private Sub mnuFileNewProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileNewProject.Click, mnuPopupNewProject.Click
        Dim sStackTrace As String = String.Empty

        Try
            Dim sFile As String
            Dim oNode As TreeNode
            Dim sFileFixed As String

            SaveCode(False)
            sFile = InputBox(TL("Enter the name for the project."), TL("New Project")).Trim
            If Len(sFile) = 0 Then Exit Sub

            ' A name is accepted only if FileNameFixup leaves it unchanged, so a name it would
            ' alter is rejected with a message instead of being silently changed.
            sFileFixed = FileNameFixup(sFile)
            If sFileFixed <> sFile Then
                MsgBox(TL("'%1' is an invalid project name! Projects cannot include the characters \/:?*""<>|", sFile), MsgBoxStyle.Exclamation, TL("Invalid project name"))
                Exit Sub
            End If

            ' An existing folder of the same name is refused, so an existing project is never
            ' merged into.
            If Directory.Exists((AppPath & "\VBA\" & sFileFixed)) Then
                MsgBox(TL("A project with this name already exists! Please enter a unique name."), 48, TL("Not unique file name: %1", (AppPath & "\VBA\" & sFileFixed)))
                Exit Sub
            End If

            Directory.CreateDirectory((AppPath & "\VBA\" & sFileFixed))
            ' Selecting the new root fires AfterSelect, and DisplaySelection treats a root as a
            ' folder, so the editor is emptied and disabled.
            oNode = TreeView1.Nodes.Add(sFileFixed)
            TreeView1.SelectedNode = oNode
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Only a child node can be deleted: a root node has no Parent and is rejected, so project
    ''' folders cannot be removed here. The path is rebuilt from the parent's and the node's text,
    ''' not looked up in moFilePathTable, and the user must confirm with OK.
    ''' </summary>
    Private Sub mnuFileDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileDelete.Click, mnuPopupDelete.Click

        Dim sStackTrace As String = String.Empty

        Try
            Dim sFile As String
            Dim sPath As String
            Dim sDirectory As String
            Dim nResult As DialogResult

            SaveCode(False)

            If TreeView1.SelectedNode Is Nothing Then
                MessageBox.Show(TL("Select a file to delete"), TL("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            If TreeView1.SelectedNode.Parent Is Nothing Then
                MessageBox.Show(TL("Select a valid file to be deleted"), TL("Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            sFile = TreeView1.SelectedNode.Text
            sDirectory = TreeView1.SelectedNode.Parent.Text
            sPath = AppPath & "\VBA\" & sDirectory & "\" & sFile

            nResult = MessageBox.Show(TL("Are you sure you want to delete '%1'?", sFile), TL("File Delete"), MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

            If nResult <> DialogResult.OK Then Exit Sub

            DeleteVBAFile(sPath)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Titles the printout with the file's folder and name, so ...\VBA\Trend\Cross.txt prints as
    ''' Trend\Cross.txt, and prints the editor's current text, saved or not.
    ''' </summary>
    Private Sub mnuFilePrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilePrint.Click, mnuPopupPrint.Click
        Dim sStackTrace As String = String.Empty

        Try
            Dim PrintText As New VelnoMex.CPrintText
            Dim sName As String

            sName = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(msFileName)) & "\" & System.IO.Path.GetFileName(msFileName)

            PrintText.Print(sName, "", moTextEditorControl.Text)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

#Region " Code Editing and Formatting Related Event Handlers "

    ''' <summary>
    ''' Every Edit item is first enabled or disabled by whether a file is loaded. Undo, redo, cut,
    ''' copy, delete and paste are then narrowed further by the editor's undo stack, its selection
    ''' and the clipboard. Comment, indent, select all and go to stay enabled whenever a file is
    ''' loaded.
    ''' </summary>
    Private Sub mnuEdit_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEdit.Popup
        Dim sStackTrace As String = String.Empty

        Try
            Dim bHasFile As Boolean = msFileName.Length > 0
            Dim bHasSelection As Boolean = Me.moTextEditorControl.ActiveTextAreaControl.SelectionManager.HasSomethingSelected
            Dim oClipboard As IDataObject = Clipboard.GetDataObject()
            ' Paste is enabled only when the clipboard holds text; the Nothing check keeps an
            ' empty clipboard from being queried.
            Dim bCanPaste As Boolean = (Not oClipboard Is Nothing) AndAlso oClipboard.GetDataPresent(DataFormats.Text)
            Dim oMenuItem As MenuItem

            For Each oMenuItem In mnuEdit.MenuItems
                oMenuItem.Enabled = bHasFile
            Next oMenuItem

            mnuEditUndo.Enabled = bHasFile AndAlso moTextEditorControl.Document.UndoStack.CanUndo
            mnuEditRedo.Enabled = bHasFile AndAlso moTextEditorControl.Document.UndoStack.CanRedo

            mnuEditCut.Enabled = bHasFile AndAlso bHasSelection
            mnuEditCopy.Enabled = bHasFile AndAlso bHasSelection
            mnuEditPaste.Enabled = bHasFile AndAlso bCanPaste
            mnuEditDelete.Enabled = bHasFile AndAlso bHasSelection

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Each Edit command below only forwards to the matching editor method; enablement is decided
    ''' when the menu opens.
    ''' </summary>
    Private Sub mnuEditUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditUndo.Click

        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.Undo()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditRedo.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.Redo()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCut.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.CutText()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditCopy.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.CopyText()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditPaste.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.PasteText()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditDelete.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.Delete()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Comment, uncomment and the indent commands likewise delegate entirely to the editor control.
    ''' </summary>
    Private Sub mnuEditComment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditComment.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.AddCommentBlock()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditUncomment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditUncomment.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.RemoveCommentBlock()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditIncreaseIndent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditIncreaseIndent.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.IncreaseLineIndent()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditDecreaseIndent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditDecreaseIndent.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.DecreaseLineIndent()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuEditSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditSelectAll.Click
        Dim sStackTrace As String = String.Empty

        Try
            moTextEditorControl.SelectAll()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Prompts for a 1-based line with the caret's current line as the default, converts the answer
    ''' to the editor's 0-based line and clamps it to the document. Nothing happens while the editor
    ''' is disabled, that is while a folder or a read-only script is shown.
    ''' </summary>
    Private Sub mnuEditGoTo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditGoTo.Click
        Dim sStackTrace As String = String.Empty

        Try
            Dim nLinesMax As Integer
            Dim nLine As Integer
            Dim sLine As String

            If Not moTextEditorControl.Enabled Then Exit Sub
            nLinesMax = moTextEditorControl.Document.TotalNumberOfLines
            ' Caret.Line counts from 0, so 1 is added for display; the caret on the first line
            ' shows as 1.
            nLine = CInt(moTextEditorControl.ActiveTextAreaControl.Caret.Line) + 1

            ' An empty reply, which InputBox also returns on Cancel, leaves the caret where it is.
            sLine = InputBox(TL("Line number (1 - %1)", nLinesMax), TL("Go To Line"), nLine.ToString)
            If sLine.Length > 0 Then
                If Not IsNumeric(sLine) Then
                    MsgBox("You must enter a numeric value!", MsgBoxStyle.Exclamation)
                Else
                    ' With a 50-line document, entering 10 moves to index 9, entering 80 exceeds
                    ' 49 and is clamped to 49, the last line, and entering -5 is clamped to 0.
                    nLine = CInt(sLine) - 1
                    If CSng(sLine) < 0 Then
                        nLine = 0
                    ElseIf CSng(sLine) > (nLinesMax - 1) Then
                        nLine = nLinesMax - 1
                    End If
                    moTextEditorControl.Focus()
                    moTextEditorControl.ActiveTextAreaControl.SelectionManager.ClearSelection()
                    moTextEditorControl.ActiveTextAreaControl.Caret.Line = nLine
                    moTextEditorControl.ActiveTextAreaControl.ScrollToCaret()
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Finds the project from the selection: a root node is the project itself, and a file node
    ''' uses its parent. A project recognised by CIDE.IsGlobalDirectory compiles all global
    ''' user-defined projects instead of only that one. Both branches force the compile.
    ''' </summary>
    Private Sub mnuBuildCompile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildCompile.Click
        Dim sStackTrace As String = String.Empty

        Try
            Dim sProject As String
            If TreeView1.SelectedNode.Parent Is Nothing Then
                sProject = TreeView1.SelectedNode.Text
            Else
                sProject = TreeView1.SelectedNode.Parent.Text
            End If

            goMouse.Busy()
            ' The buffer is saved first, so the compile sees the current editor text.
            SaveCode(False)
            If CIDE.IsGlobalDirectory((AppPath & "\VBA\" & sProject)) Then
                RaiseEvent Compile(Me, enuVBACompileProject.enuCompileAllUserDefinedGlobal, "", True)
            Else
                RaiseEvent Compile(Me, enuVBACompileProject.enuCompileUserDefined, sProject, True)
            End If
            goMouse.Done()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same forced compile of all global user-defined projects as the Compile button.
    ''' </summary>
    Private Sub mnuBuildCompileAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuBuildCompileAll.Click
        Dim sStackTrace As String = String.Empty

        Try
            SaveAndCompile(True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Contents, Index and Search all open the same help file under AppPath\Manuals, each at a
    ''' different view.
    ''' </summary>
    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click
        Dim sStackTrace As String = String.Empty

        Try
            CHTMLHelp.DisplayContents(Me, AppPath & "\Manuals\OmniLanguage.chm")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuHelpIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpIndex.Click
        Dim sStackTrace As String = String.Empty

        Try
            CHTMLHelp.DisplayIndex(Me, AppPath & "\Manuals\OmniLanguage.chm")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub mnuHelpSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSearch.Click
        Dim sStackTrace As String = String.Empty

        Try
            CHTMLHelp.DisplaySearch(Me, AppPath & "\Manuals\OmniLanguage.chm")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' SelectedNode has already changed, but msFileName still names the previous file, so SaveCode
    ''' writes the outgoing edits to the right path before DisplaySelection loads the new node.
    ''' </summary>
    Private Sub TreeView1_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView1.AfterSelect
        Dim sStackTrace As String = String.Empty

        Try
            SaveCode(False)
            DisplaySelection(e.Node)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Right-click first selects the node under the pointer, which loads it through AfterSelect, so
    ''' the popup commands act on the clicked node. A click on empty space finds no node and clears
    ''' the selection.
    ''' </summary>
    Private Sub TreeView1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseUp
        Dim sStackTrace As String = String.Empty

        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                TreeView1.SelectedNode = TreeView1.GetNodeAt(e.X, e.Y)
                mnuPopup.Show(TreeView1, New System.Drawing.Point(e.X, e.Y))
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try

    End Sub
    ''' <summary>
    ''' A missing node, a root node or any node with children counts as a folder, and the editor is
    ''' emptied and disabled. For a file, the node's parent folder is tried first, then the folders
    ''' CIDE.GetScriptDirectory gives for three other script types, and files found there are shown
    ''' with the editor disabled. If no file exists anywhere, the plain path is bound with an empty
    ''' buffer.
    ''' </summary>
    Private Sub DisplaySelection(ByVal oNode As TreeNode)

        msSelectedNode = ""
        If oNode Is Nothing OrElse oNode.Parent Is Nothing OrElse oNode.GetNodeCount(False) > 0 Then
            ' User selected a directory
            moTextEditorControl.Enabled = False
            ' NewFile clears the editor so a folder never shows the text of the previously
            ' selected file.
            moTextEditorControl.NewFile()
            moTextEditorControl.ShowLineNumbers = False
            msCode = ""
            msFileName = ""
        Else
            moTextEditorControl.Enabled = True
            moTextEditorControl.ShowLineNumbers = True
            Dim sPath As String
            Dim sFile As String

            sPath = AppPath & "\VBA\"
            If File.Exists(sPath & oNode.Parent.Text & "\" & oNode.Text) Then
                sFile = sPath & oNode.Parent.Text & "\" & oNode.Text
                LoadCode(sFile)
            ElseIf File.Exists(sPath & CIDE.GetScriptDirectory(enumVBAScriptType.enuBoolFunc, oNode.Parent.Text) & "\" & oNode.Text) Then
                sFile = sPath & CIDE.GetScriptDirectory(enumVBAScriptType.enuBoolFunc, oNode.Parent.Text) & "\" & oNode.Text
                LoadCode(sFile)
                moTextEditorControl.Enabled = False
                msSelectedNode = oNode.Text
            ElseIf File.Exists(sPath & CIDE.GetScriptDirectory(enumVBAScriptType.enuFloatFunc, oNode.Parent.Text) & "\" & oNode.Text) Then
                sFile = sPath & CIDE.GetScriptDirectory(enumVBAScriptType.enuFloatFunc, oNode.Parent.Text) & "\" & oNode.Text
                LoadCode(sFile)
                moTextEditorControl.Enabled = False
            ElseIf File.Exists(sPath & CIDE.GetScriptDirectory(enumVBAScriptType.enuTechFormula, oNode.Parent.Text) & "\" & oNode.Text) Then
                sFile = sPath & CIDE.GetScriptDirectory(enumVBAScriptType.enuTechFormula, oNode.Parent.Text) & "\" & oNode.Text
                LoadCode(sFile)
                moTextEditorControl.Enabled = False
            Else
                ' Reached when no file exists under any candidate folder; LoadCode binds
                ' msFileName to this path and starts an empty buffer, and the first changed
                ' SaveCode targets it.
                sFile = sPath & oNode.Parent.Text & "\" & oNode.Text
                LoadCode(sFile)
            End If
        End If
        ' Recorded for every non-null node, folders included, so a selected folder can be restored
        ' by SetSelectNode on the next start.
        If Not oNode Is Nothing Then msSelectedNode = oNode.Text
    End Sub
    ''' <summary>
    ''' Double-clicking a build message opens the file and line named in the clicked line.
    ''' </summary>
    Private Sub txtBuild_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBuild.DoubleClick
        Dim sStackTrace As String = String.Empty

        Try
            ProcessErrorLine(txtBuild)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' Same jump for the runtime error box.
    ''' </summary>
    Private Sub txtRuntimeErrors_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRuntimeErrors.DoubleClick
        Dim sStackTrace As String = String.Empty

        Try
            ProcessErrorLine(txtRuntimeErrors)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' The Insert button and the toolbox's own insert request both take the toolbox's current
    ''' InsertText.
    ''' </summary>
    Private Sub cmdInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInsert.Click
        Dim sStackTrace As String = String.Empty

        Try
            InsertBuildingBlock(Me.ctlFormulaBuildingBlocks1.InsertText)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub ctlFormulaBuildingBlocks1_InsertSelectedBlock(ByVal sender As Object, ByVal e As System.EventArgs) Handles ctlFormulaBuildingBlocks1.InsertSelectedBlock
        Dim sStackTrace As String = String.Empty

        Try
            InsertBuildingBlock(ctlFormulaBuildingBlocks1.InsertText)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' "Insert Code Only" is usable only for All or the "Criteria Library" category; "Insert Long
    ''' Names" is usable for All and every category except the two excluded on the next lines. All
    ''' comparisons ignore case.
    ''' </summary>
    Private Sub ctlFormulaBuildingBlocks1_CategoryChanged(ByVal sNewCategory As String) Handles ctlFormulaBuildingBlocks1.CategoryChanged
        Dim sStackTrace As String = String.Empty

        Try
            Dim bAllSelected As Boolean = StrComp(ctlFormulaBuildingBlocks1.Category, "All", CompareMethod.Text) = 0

            Me.chkInsertCodeOnly.Enabled = (bAllSelected OrElse StrComp(ctlFormulaBuildingBlocks1.Category, "Criteria Library", CompareMethod.Text) = 0)
            Me.chkInsertLongNames.Enabled = (bAllSelected OrElse (StrComp(ctlFormulaBuildingBlocks1.Category, "OmniLanguage", CompareMethod.Text) <> 0 AndAlso _
            StrComp(ctlFormulaBuildingBlocks1.Category, "Plotting", CompareMethod.Text) <> 0))
            ctlFormulaBuildingBlocks1.CheckColumnSettings()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    ''' <summary>
    ''' The three checkboxes pass their state straight to the toolbox, which uses it on the next
    ''' insertion.
    ''' </summary>
    Private Sub chkInsertParams_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInsertParams.CheckedChanged
        Dim sStackTrace As String = String.Empty

        Try
            ctlFormulaBuildingBlocks1.InsertParameters = chkInsertParams.Checked

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub chkInsertLongNames_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInsertLongNames.CheckedChanged
        Dim sStackTrace As String = String.Empty

        Try
            ctlFormulaBuildingBlocks1.InsertLongNames = chkInsertLongNames.Checked

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub
    Private Sub chkInsertCodeOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkInsertCodeOnly.CheckedChanged
        Dim sStackTrace As String = String.Empty

        Try
            Me.ctlFormulaBuildingBlocks1.InsertCodeOnly = Me.chkInsertCodeOnly.Checked

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, True)
        End Try
    End Sub

#End Region

#Region " Public methods """

    ''' <summary>
    ''' Building blocks reload on every call, but layout restore and shortcut setup run only on the
    ''' first, so a later call with a different bAuthorizedPro does not change which menu items are
    ''' shown.
    ''' </summary>
    Friend Sub Initialize(ByVal bAuthorizedPro As Boolean)
        InitializeBuildingBlocks()

        If mbInit Then Exit Sub
        LoadUI()
        InitShortcutMenus(bAuthorizedPro)
        mbInit = True
    End Sub
    ''' <summary>
    ''' Reinitialises the toolbox with its current category and the long-name and parameter checkbox
    ''' states, pointing it at the settings file under AppPath, then adds the language's own entries
    ''' to it.
    ''' </summary>
    Friend Sub InitializeBuildingBlocks()

        Me.ctlFormulaBuildingBlocks1.Initialize(ctlFormulaBuildingBlocks1.Category(), chkInsertLongNames.Checked, chkInsertParams.Checked, AppPath & "\VelmeVik.otd", True, True, True, True, Editor.Enums.UserType.eNothing)
        Call CFormulaBuildingBlockOmniLanguage.AddOmniLanguage(ctlFormulaBuildingBlocks1)
    End Sub
    ''' <summary>
    ''' Rebuilds the tree from nothing: fixed roots for the script-type folders (measurement always,
    ''' indicator, system and stop only for pro), then every other subfolder of AppPath\VBA, then
    ''' one child per path in asPaths. Each path is registered in moFilePathTable by bare name; the
    ''' first path with a given name wins. Finally mbDirty is cleared and the saved expansion and
    ''' selection are restored.
    ''' </summary>
    Friend Sub SetFiles(ByVal asPaths() As String, ByVal bAuthorizedPro As Boolean)
        Dim nCounter As Integer
        Dim sSkipDirs() As String
        Dim bSkip As Boolean
        Dim nScriptType As enumVBAScriptType

        TreeView1.Nodes.Clear()
        ' The root's text has to equal the folder's last path segment, because AddFileToTree files
        ' a path under the root whose text matches its parent folder name.
        TreeView1.Nodes.Add(CIDE.GetScriptDirectory(enumVBAScriptType.enuMeasurement, "").Substring(1)) ' Strip the "\"

        If bAuthorizedPro Then
            TreeView1.Nodes.Add(CIDE.GetScriptDirectory(enumVBAScriptType.enuIndicator, "").Substring(1)) ' Strip the "\"
            TreeView1.Nodes.Add(CIDE.GetScriptDirectory(enumVBAScriptType.enuSystem, "").Substring(1)) ' Strip the "\"
            TreeView1.Nodes.Add(CIDE.GetScriptDirectory(enumVBAScriptType.enuStop, "").Substring(1)) ' Strip the "\"
        End If

        'Populate user custom subdirectories (if any)
        Dim sAppTemp As String = AppPath & "\VBA"
        ' Lists every subfolder of AppPath\VBA; each one becomes a root unless the inner loop
        ' flags it to be skipped.
        sSkipDirs = Directory.GetDirectories(sAppTemp)
        For nCounter = 0 To sSkipDirs.Length - 1
            bSkip = False
            ' A folder is skipped when it is a script-type folder, the Temp folder, or an ancestor
            ' of a script-type folder. If a type's folder were \Lib\Funcs, the folder Lib would be
            ' skipped because ...\Lib\Funcs starts with ...\Lib plus a separator; the appended
            ' separator stops a sibling such as Library from matching Lib.
            For nScriptType = enumVBAScriptType.enuIndicator To enumVBAScriptType.enuEndEnum
                bSkip = bSkip OrElse CIDE.IsSamePath(sSkipDirs(nCounter), sAppTemp & CIDE.GetScriptDirectory(nScriptType, "")) OrElse _
                     CIDE.IsSamePath(sSkipDirs(nCounter), sAppTemp & "\Temp") OrElse _
                   Path.GetFullPath(sAppTemp & CIDE.GetScriptDirectory(nScriptType, "")).StartsWith(Path.GetFullPath(sSkipDirs(nCounter)) & Path.DirectorySeparatorChar)
            Next nScriptType

            If Not bSkip Then
                TreeView1.Nodes.Add(System.IO.Path.GetFileName(sSkipDirs(nCounter)))
            End If
        Next

        ' AddFileToTree is called with bAdd True, which always appends a child, so a path passed
        ' twice gives two nodes but only one table entry. A path whose folder has no root gets a
        ' node only in debug mode.
        For nCounter = 0 To asPaths.Length - 1
            AddFileToTree(asPaths(nCounter), True, False)
            If Not moFilePathTable.ContainsKey(System.IO.Path.GetFileName(asPaths(nCounter))) Then
                moFilePathTable.Add(System.IO.Path.GetFileName(asPaths(nCounter)), asPaths(nCounter))
            End If
        Next nCounter

        ' Filling the tree is not an edit, so the next OK does not compile unless something is
        ' saved or deleted first.
        mbDirty = False
        SetTreeViewNodesExpandedAndSelected()
    End Sub
    ''' <summary>
    ''' Unknown values leave the current tab selected.
    ''' </summary>
    Friend Sub SwitchToTab(ByVal nTab As enuSwitchToTab)
        Select Case nTab
            Case enuSwitchToTab.enuBuild
                tabControl.SelectedTab = tabBuild

            Case enuSwitchToTab.enuDebug
                tabControl.SelectedTab = tabDebug

            Case enuSwitchToTab.enuRuntime
                tabControl.SelectedTab = tabRuntime
        End Select
    End Sub
    ''' <summary>
    ''' nCount is Static, so it survives between calls. A non-append call replaces the text and
    ''' counts as the first line; each append adds a line break and the message. With the cap of
    ''' 100, one reset and 99 appends give 100 lines, the 100th append adds the notice, and later
    ''' appends are ignored.
    ''' </summary>
    Friend Sub ShowRuntimeMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        Static nCount As Integer

        If bAppend Then
            If nCount < MAXLINESRUNTIME Then
                nCount += 1
                txtRuntimeErrors.Text = txtRuntimeErrors.Text & vbCrLf & sMessage
            ElseIf nCount = MAXLINESRUNTIME Then
                nCount += 1
                txtRuntimeErrors.Text = txtRuntimeErrors.Text & vbCrLf & "Too many runtime errors. Runtime error logging disabled. Re-compile to re-enable."
            End If
        Else
            nCount = 1
            txtRuntimeErrors.Text = sMessage
        End If
    End Sub
    ''' <summary>
    ''' Counts like ShowRuntimeMessage, but appends add no line break, so callers supply their own
    ''' line ends. The whole builder is copied into txtDebug on every call, even when an append was
    ''' dropped.
    ''' </summary>
    Friend Sub ShowDebugMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        Static nCount As Integer

        If bAppend Then
            If nCount < MAXLINESDEBUG Then
                nCount += 1
                msDebugMsg.Append(sMessage)
            ElseIf nCount = MAXLINESDEBUG Then
                nCount += 1
                msDebugMsg.Append("Too many debug messages. DebugMessages disabled. Re-compile to re-enable debug messages.")
            End If
        Else
            nCount = 1
            msDebugMsg = New System.Text.StringBuilder(sMessage)
        End If
        txtDebug.Text = msDebugMsg.ToString
    End Sub
    ''' <summary>
    ''' Build messages have no line cap and no separator. Refresh repaints the box immediately
    ''' instead of waiting for the next paint message, so text appended during a long operation
    ''' becomes visible.
    ''' </summary>
    Friend Sub ShowBuildMessage(ByVal sMessage As String, ByVal bAppend As Boolean)
        If bAppend Then
            txtBuild.Text = txtBuild.Text & sMessage
        Else
            txtBuild.Text = sMessage
        End If
        txtBuild.Refresh()
    End Sub
    ''' <summary>
    ''' Forces an immediate repaint of the debug box, which ShowDebugMessage itself does not do.
    ''' </summary>
    Friend Sub FlushDebugWindow()
        Me.txtDebug.Refresh()
    End Sub
    ''' <summary>
    ''' Clearing msFileName and msCode first makes any SaveCode in the steps that follow skip its
    ''' write, since it needs a non-empty file name, so the editor buffer is not written back to the
    ''' deleted path. The tree node and table entry go first, then Delete is raised, mbDirty is set
    ''' so the next OK compiles, and the editor shows whatever node is now selected.
    ''' </summary>
    Friend Sub DeleteVBAFile(ByVal sPath As String)

        msFileName = ""
        msCode = ""

        goMouse.Busy()
        Me.RemoveFileFromTree(sPath)
        moTextEditorControl.NewFile()
        RaiseEvent Delete(sPath)
        mbDirty = True
        Me.DisplaySelection(TreeView1.SelectedNode)
        goMouse.Done()
    End Sub

#End Region

#Region " TreeView Related Methods "

    ''' <summary>
    ''' Writes the text of each expanded root as one tab-separated value, e.g. roots A and C
    ''' expanded give "A", tab, "C", along with msSelectedNode. Only root-level expansion is
    ''' recorded.
    ''' </summary>
    Private Sub SaveTreeViewNodesExpandedAndSelected()
        Dim oIni As CIni
        Dim sPath As String
        Dim oTreeNode As TreeNode

        sPath = AppPath & "\\VelmeVik.otd"
        oTreeNode = Nothing

        oIni = New CIni(sPath)
        Dim sExpandedNodes As String = ""
        For Each oTreeNode In TreeView1.Nodes
            If oTreeNode.IsExpanded Then
                If sExpandedNodes.Length > 0 Then
                    sExpandedNodes &= vbTab & oTreeNode.Text
                Else
                    sExpandedNodes = oTreeNode.Text
                End If
            End If
        Next
        oIni.SaveData("frmIDE", "ExpandedNodes", sExpandedNodes)
        oIni.SaveData("frmIDE", "SelectedNode", msSelectedNode)
        oIni.Dispose()
    End Sub
    ''' <summary>
    ''' With no saved expansion it selects the first file under the first root that has children.
    ''' Otherwise it expands each root whose text matches a saved entry, ignoring case, and
    ''' reselects the saved node by text. A saved selection is therefore used only when at least one
    ''' root was stored as expanded.
    ''' </summary>
    Public Sub SetTreeViewNodesExpandedAndSelected()
        Dim sStackTrace As String = String.Empty

        Try
            Dim sPath As String
            Dim oTreeNode As TreeNode
            Dim sExpandedNodes As String
            Dim asSplit() As String
            Dim oIni As CIni
            Dim nCounter As Integer

            sPath = AppPath & "\\VelmeVik.otd"
            oTreeNode = Nothing
            sExpandedNodes = ""
            Dim asSplitSeparator() As String = {vbTab}

            oIni = New CIni(sPath)
            sExpandedNodes = oIni.LoadData("frmIDE", "ExpandedNodes", sExpandedNodes)
            If sExpandedNodes.Length = 0 Then
                SelectFirstAvailableScript()
            Else
                ' RemoveEmptyEntries drops blanks produced by adjacent or trailing tabs, so they
                ' never match a root.
                asSplit = sExpandedNodes.Split(asSplitSeparator, StringSplitOptions.RemoveEmptyEntries)
                For Each oTreeNode In TreeView1.Nodes
                    For nCounter = 0 To asSplit.Length - 1
                        If StrComp(oTreeNode.Text, asSplit(nCounter), CompareMethod.Text) = 0 Then
                            oTreeNode.Expand()
                        End If
                    Next nCounter
                Next oTreeNode
                msSelectedNode = oIni.LoadData("frmIDE", "SelectedNode", "")
                SetSelectNode(msSelectedNode)
            End If
            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub
    ''' <summary>
    ''' Files a path under the root whose text equals the file's immediate folder name, ignoring
    ''' case: ...\VBA\Trend\Cross.txt goes under root Trend as Cross.txt. With bAdd a new child is
    ''' appended; without it the existing children are searched by name, and bSelectNode selects the
    ''' result, which loads it through AfterSelect. When no root matches, nodes are created only
    ''' while gbDebug is set.
    ''' </summary>
    Friend Sub AddFileToTree(ByVal sPath As String, ByVal bAdd As Boolean, ByVal bSelectNode As Boolean)
        Dim nScriptType As enumVBAScriptType
        Dim oNode As TreeNode = Nothing
        Dim oDirNode As TreeNode
        Dim sFile As String
        Dim sDirectory As String


        sFile = System.IO.Path.GetFileName(sPath)
        sDirectory = System.IO.Path.GetDirectoryName(sPath)
        sDirectory = System.IO.Path.GetFileName(sDirectory)

        For Each oDirNode In TreeView1.Nodes
            If StrComp(oDirNode.Text, sDirectory, CompareMethod.Text) = 0 Then
                If bAdd Then
                    oNode = oDirNode.Nodes.Add(sFile)
                Else
                    For Each oNode In oDirNode.Nodes
                        If StrComp(oNode.Text, sFile, CompareMethod.Text) = 0 Then
                            Exit For
                        End If
                    Next oNode
                End If
                If bSelectNode And oNode IsNot Nothing Then
                    TreeView1.SelectedNode = oNode
                End If
                Exit Sub
            End If
        Next oDirNode

        ' In debug mode an unknown folder is placed by script type: tech formulas under a Lists
        ' root, boolean and float functions under a Strategies root in a child named after the
        ' file's grandparent folder, and anything else as a new root. Any root created here is
        ' added on demand.
        If gbDebug Then
            nScriptType = CIDE.DetermineScriptType(sPath)
            If nScriptType = enumVBAScriptType.enuTechFormula Then
                oNode = FindNode(TreeView1.Nodes, "Lists")
                If oNode Is Nothing Then
                    oNode = TreeView1.Nodes.Add("Lists")
                End If
                oNode = oNode.Nodes.Add(sDirectory)
            ElseIf nScriptType = enumVBAScriptType.enuBoolFunc Or nScriptType = enumVBAScriptType.enuFloatFunc Then
                oDirNode = FindNode(TreeView1.Nodes, "Strategies")
                If oDirNode Is Nothing Then
                    oDirNode = TreeView1.Nodes.Add("Strategies")
                End If
                Dim sDir As String
                ' Two GetDirectoryName calls then GetFileName give the grandparent folder's name:
                ' ...\X\Y\f.txt yields X.
                sDir = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(System.IO.Path.GetDirectoryName(sPath)))
                oNode = FindNode(oDirNode.Nodes, sDir)
                If oNode Is Nothing Then
                    oNode = oDirNode.Nodes.Add(sDir)
                End If
            Else
                oNode = TreeView1.Nodes.Add(sDirectory)
            End If
            If bAdd Then
                oNode = oNode.Nodes.Add(sFile)
            End If
            If bSelectNode Then
                TreeView1.SelectedNode = oNode
            End If
        End If
    End Sub
    ''' <summary>
    ''' Looks only at the given collection, not at deeper levels; the first case-insensitive text
    ''' match is returned, or Nothing when none matches.
    ''' </summary>
    Private Shared Function FindNode(ByVal oNodes As System.Windows.Forms.TreeNodeCollection, ByVal sNode As String) As TreeNode
        Dim oNode As TreeNode

        For Each oNode In oNodes
            If StrComp(oNode.Text, sNode, CompareMethod.Text) = 0 Then
                Return oNode
            End If
        Next oNode
        Return Nothing
    End Function
    ''' <summary>
    ''' The table entry is dropped by bare file name before the tree is searched, so it goes even
    ''' when no node matches. Only the first matching child under the matching root is removed.
    ''' </summary>
    Private Sub RemoveFileFromTree(ByVal sPath As String)
        Dim oDirNode As TreeNode
        Dim oFileNode As TreeNode
        Dim sFile As String
        Dim sDirectory As String

        sFile = System.IO.Path.GetFileName(sPath)
        sDirectory = System.IO.Path.GetDirectoryName(sPath)
        sDirectory = System.IO.Path.GetFileName(sDirectory)

        moFilePathTable.Remove(sFile)

        For Each oDirNode In TreeView1.Nodes
            If StrComp(oDirNode.Text, sDirectory, CompareMethod.Text) = 0 Then
                For Each oFileNode In oDirNode.Nodes
                    If StrComp(oFileNode.Text, sFile, CompareMethod.Text) = 0 Then
                        TreeView1.Nodes.Remove(oFileNode)
                        Exit Sub
                    End If
                Next oFileNode
            End If
        Next oDirNode
    End Sub
    ''' <summary>
    ''' Selects the first child of the first root that has any, which loads it through AfterSelect;
    ''' with no files anywhere nothing is selected and the editor keeps its state.
    ''' </summary>
    Private Sub SelectFirstAvailableScript()
        Dim oFirstNode As TreeNode
        Dim oTreeNode As TreeNode

        For Each oTreeNode In TreeView1.Nodes
            oFirstNode = oTreeNode.FirstNode
            If Not oFirstNode Is Nothing Then
                TreeView1.SelectedNode = oFirstNode
                Exit Sub
            End If
        Next oTreeNode
    End Sub
    ''' <summary>
    ''' Checks each root, then that root's direct children, in tree order, and selects the first
    ''' case-insensitive text match. Only text is compared, so two files with the same name in
    ''' different projects resolve to the one under the earlier root.
    ''' </summary>
    Private Sub SetSelectNode(ByVal sNodeText As String)
        Dim oTreeNode As TreeNode
        Dim oNode As TreeNode

        For Each oTreeNode In TreeView1.Nodes
            If StrComp(oTreeNode.Text, sNodeText, CompareMethod.Text) = 0 Then
                TreeView1.SelectedNode = oTreeNode
                Exit Sub
            Else
                For Each oNode In oTreeNode.Nodes
                    If Not oNode Is Nothing Then
                        If StrComp(oNode.Text, sNodeText, CompareMethod.Text) = 0 Then
                            TreeView1.SelectedNode = oNode
                            Exit Sub
                        End If
                    End If
                Next oNode
            End If
        Next oTreeNode
    End Sub

#End Region

#Region " Private Methods "
    Private Sub ProcessErrorLine(ByVal oControl As TextBox)
        Dim sAllData As String
        Dim asLines() As String
        Dim nCounter As Integer
        Dim nLine As Integer
        Dim nPos As Integer
        Dim sLine As String
        Dim asSplit() As String
        Dim sFileName As String
        Dim sLineNumber As String
        Dim sFile As String

        sAllData = oControl.Text
        asLines = VB.Split(sAllData, vbCrLf)
        'Find the line that we should process, at present we locate the first line that has the word "FileName"
        For nCounter = 0 To asLines.Length - 1
            sLine = asLines(nCounter).Trim
            If InStr(sLine, "FileName", CompareMethod.Text) > 0 Then
                nPos = GetStartPosInSelection(sAllData, sLine, oControl.SelectionStart)
                If nPos <> -1 Then
                    oControl.Select(nPos, sLine.Length)
                    asSplit = VB.Split(sLine, ";")
                    ' The name is whatever follows the first colon in the part before the first
                    ' semicolon, trimmed of spaces.
                    sFileName = VB.Split(asSplit(0), ":")(1).Trim
                    ' Resolved by bare name through moFilePathTable, so only files registered by
                    ' SetFiles or CreateNewFile can be reached this way.
                    sFile = CStr(moFilePathTable.Item(sFileName))
                    ' The editor is enabled here because DisplaySelection disables it for folders
                    ' and some script types.
                    moTextEditorControl.Enabled = True
                    SaveCode(False)
                    ' With bAdd False an existing node is selected, which fires AfterSelect and
                    ' loads it; LoadCode then loads sFile directly, so the file opens even when no
                    ' tree node matched.
                    AddFileToTree(sFile, False, True)
                    LoadCode(sFile)
                    ' Only a colon after the first semicolon moves the caret and ends the search;
                    ' otherwise the file is open but the loop goes on with later lines.
                    If asSplit(1).IndexOf(":") <> -1 Then
                        sLineNumber = VB.Split(asSplit(1), ":")(1).Trim
                        nLine = Integer.Parse(sLineNumber) - 1
                        moTextEditorControl.Focus()
                        moTextEditorControl.ActiveTextAreaControl.SelectionManager.ClearSelection()
                        moTextEditorControl.ActiveTextAreaControl.Caret.Line = nLine
                        moTextEditorControl.ActiveTextAreaControl.ScrollToCaret()
                        Exit Sub
                    End If
                End If
            End If
        Next nCounter
    End Sub
    ''' <summary>
    ''' Tests only the first occurrence of sLine in sTxt. It returns that index when nSelStart lies
    ''' in [index, index + length), otherwise -1. For a line at index 40 of length 20, a caret at 45
    ''' returns 40 and a caret at 60 returns -1.
    ''' </summary>
    Private Function GetStartPosInSelection(ByVal sTxt As String, ByVal sLine As String, ByVal nSelStart As Integer) As Integer
        Dim nIndex As Integer

        nIndex = sTxt.IndexOf(sLine)
        If nSelStart < (nIndex + sLine.Length) AndAlso nSelStart >= nIndex Then
            Return nIndex
        End If
        Return -1
    End Function
    ''' <summary>
    ''' Always saves the buffer first. Compile is raised for all global user-defined projects only
    ''' when mbDirty was set since the last compile or bForce is set. mbDirty is cleared after
    ''' RaiseEvent returns, once every handler has finished.
    ''' </summary>
    Private Sub SaveAndCompile(ByVal bForce As Boolean)

        goMouse.Busy()
        SaveCode(False)

        If mbDirty Or bForce Then
            RaiseEvent Compile(Me, enuVBACompileProject.enuCompileAllUserDefinedGlobal, "", bForce)
            mbDirty = False
        End If

        goMouse.Done()
    End Sub
    ''' <summary>
    ''' Writes when a file is bound and the editor text differs from msCode, or unconditionally with
    ''' bForceSave. msCode is updated before the write, so the next comparison is against what was
    ''' saved. bForceSave skips every check, including the file-name check, so a forced call needs
    ''' msFileName bound first.
    ''' </summary>
    Friend Sub SaveCode(ByVal bForceSave As Boolean)
        If (msFileName.Length > 0 AndAlso moTextEditorControl.GetCurrentText <> msCode) OrElse bForceSave Then
            msCode = moTextEditorControl.GetCurrentText
            moTextEditorControl.SaveFile(msFileName)
            mbDirty = True
        End If
    End Sub
    ''' <summary>
    ''' Nothing is treated as an empty name. A path that does not exist still becomes msFileName
    ''' with an empty buffer, so the next changed SaveCode targets that path.
    ''' </summary>
    Private Sub LoadCode(ByVal sFileName As String)

        If sFileName Is Nothing Then sFileName = ""
        If msFileName <> sFileName Then msFileName = sFileName

        If File.Exists(msFileName) Then
            msCode = moTextEditorControl.LoadFile(sFileName)
        Else
            msCode = ""
            moTextEditorControl.NewFile()
        End If
    End Sub
    ''' <summary>
    ''' Restores form bounds, pane sizes (150 pixels each by default) and toolbox options. The
    ''' section and key names must match those SaveUI writes; renaming one side alone loses the
    ''' stored value.
    ''' </summary>
    Private Sub LoadUI()
        Dim oIni As CIni

        oIni = New CIni(AppPath & "\\VelmeVik.otd")
        oIni.RestoreFormPosition(Me, Me.Location, Me.Size)

        pnlTopLeft.Width = oIni.LoadData("frmIDE", "LeftPane", 150)
        pnlTopRight.Width = oIni.LoadData("frmIDE", "RightPane", 150)
        pnlBottom.Height = oIni.LoadData("frmIDE", "BottomPane", 150)


        chkInsertCodeOnly.Checked = oIni.LoadData("FormulaBuilder", "InsertCodeOnly", False)
        chkInsertLongNames.Checked = oIni.LoadData("FormulaBuilder", "InsertLongNames", False)
        chkInsertParams.Checked = oIni.LoadData("FormulaBuilder", "InsertParams", True)
        Dim sCategory As String = oIni.LoadData("FormulaBuilder", "ToolboxCategory", "All")
        ctlFormulaBuildingBlocks1.SetCategory(sCategory)
        oIni.Dispose()
    End Sub
    ''' <summary>
    ''' Writes the same keys LoadUI reads, lets the toolbox store its own settings in the same file,
    ''' then records tree expansion and selection, which opens its own CIni on that file while this
    ''' one is still open.
    ''' </summary>
    Private Sub SaveUI()
        Dim oIni As CIni
        Dim sPath As String
        Dim oTreeNode As TreeNode

        sPath = AppPath & "\\VelmeVik.otd"
        oTreeNode = Nothing

        oIni = New CIni(sPath)
        oIni.SaveFormPosition(Me)
        oIni.SaveData("frmIDE", "LeftPane", pnlTopLeft.Width)
        oIni.SaveData("frmIDE", "RightPane", pnlTopRight.Width)
        oIni.SaveData("frmIDE", "BottomPane", pnlBottom.Height)


        oIni.SaveData("FormulaBuilder", "InsertLongNames", chkInsertLongNames.Checked)
        oIni.SaveData("FormulaBuilder", "InsertParams", chkInsertParams.Checked)
        oIni.SaveData("FormulaBuilder", "InsertCodeOnly", chkInsertCodeOnly.Checked)

        oIni.SaveData("FormulaBuilder", "ToolboxCategory", ctlFormulaBuildingBlocks1.Category)
        ctlFormulaBuildingBlocks1.SaveSettings(sPath)

        SaveTreeViewNodesExpandedAndSelected()
        oIni.Dispose()

    End Sub
    ''' <summary>
    ''' Asks for a name, validates it and places the file under the selected project, or under the
    ''' first root when nothing is selected. A project recognised as a global directory sends the
    ''' file to the folder for its script type instead. Returns False, with nothing created, when
    ''' the name is empty, fails CIDE.SafeVBAName or is already in moFilePathTable under any
    ''' project.
    ''' </summary>
    Private Function CreateNewFile(ByVal nScriptType As enumVBAScriptType) As Boolean
        Dim oParent As TreeNode
        Dim sFileName As String
        Dim sQualifiedFileName As String
        Dim sRelativePath As String

        sFileName = InputBox(TL("Enter the name for the function"), TL("Function Name")).Trim
        If Len(sFileName) = 0 Then Return False

        ' The fixed-up name is what gets stored, while CIDE.SafeVBAName checks the name as typed.
        sQualifiedFileName = FileNameFixup(sFileName)
        If Not CIDE.SafeVBAName(sFileName) Then Return False

        ' .txt is appended unless the name already ends in .txt or .vb, ignoring case: Cross
        ' becomes Cross.txt, while Cross.vb is kept.
        If StrComp(Path.GetExtension(sQualifiedFileName), ".txt", CompareMethod.Text) <> 0 AndAlso StrComp(Path.GetExtension(sQualifiedFileName), ".vb", CompareMethod.Text) <> 0 Then
            sQualifiedFileName &= ".txt"
        End If

        If moFilePathTable.ContainsKey(sQualifiedFileName) Then
            sRelativePath = Path.GetFileName(Path.GetDirectoryName(CStr(moFilePathTable.Item(sQualifiedFileName)))) & "\" & Path.GetFileName(sQualifiedFileName)
            MsgBox(TL("A file with this name already exists! Please enter a unique name."), 48, TL("Not unique file name: %1", sRelativePath))
            Return False
        End If

        ' With no selection the first root folder is used. A file node is replaced by its parent,
        ' the project.
        oParent = TreeView1.SelectedNode
        If oParent Is Nothing Then
            oParent = TreeView1.Nodes(0)
        ElseIf Not (oParent.Parent Is Nothing) Then
            oParent = oParent.Parent
        End If

        sRelativePath = oParent.Text

        ' For a global directory the relative path is replaced by the script type's folder, which
        ' comes back with a leading backslash, and the folder is created if missing.
        If CIDE.IsGlobalDirectory(AppPath & "\VBA\" & sRelativePath) Then
            sRelativePath = CIDE.GetScriptDirectory(nScriptType, "")
        End If

        If Not Directory.Exists((AppPath & "\VBA\" & sRelativePath)) Then
            Directory.CreateDirectory((AppPath & "\VBA\" & sRelativePath))
        End If

        ' Registering the name and adding the selected node fires AfterSelect, which saves the
        ' previous file and binds the editor to the new path; DisplaySelection is then called
        ' again on the new selection.
        moFilePathTable.Add(sQualifiedFileName, (AppPath & "\VBA\" & sRelativePath & "\" & sQualifiedFileName))
        AddFileToTree((AppPath & "\VBA\" & sRelativePath & "\" & sQualifiedFileName), True, True)
        DisplaySelection(TreeView1.SelectedNode)


        ' A header from CIDE.GetScriptDirective and a blank line are written unless this is a
        ' measurement script placed in the measurement folder, which starts empty. A measurement
        ' script created in a non-global project still gets the header.
        If nScriptType <> enumVBAScriptType.enuMeasurement OrElse StrComp(sRelativePath, CIDE.GetScriptDirectory(enumVBAScriptType.enuMeasurement, ""), CompareMethod.Text) <> 0 Then
            moTextEditorControl.Text = CIDE.GetScriptDirective(nScriptType) & vbNewLine & vbNewLine
        Else
            moTextEditorControl.Text = ""
        End If

        ' Indicator scripts also get a starting return statement, so a new indicator has a body
        ' from the first save.
        If nScriptType = enumVBAScriptType.enuIndicator Then
            moTextEditorControl.Text &= "Return 0     ' Return the value calculated by the indicator" & vbCrLf
        End If

        ' Forced save, so the template is written to the new path at once even though msCode was
        ' just set from it.
        SaveCode(True)
        moTextEditorControl.Refresh()
        moTextEditorControl.Focus()
        Return True
    End Function
    ''' <summary>
    ''' Hands the toolbox text to the editor and returns focus to it, so typing continues in the
    ''' code.
    ''' </summary>
    Private Sub InsertBuildingBlock(ByVal sInsertText As String)
        Me.moTextEditorControl.InsertText(sInsertText)
        Me.moTextEditorControl.Focus()
    End Sub
#End Region

#Region " Translation Code "
    ''' <summary>
    ''' Sets captions, menu texts, tab labels and tooltips by passing each English string through
    ''' TL; the &amp; in a caption marks the access key letter.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("OmniLanguage IDE")
        Me.tabBuild.Text = TL("Build")
        Me.tabRuntime.Text = TL("Runtime Errors")
        Me.tabDebug.Text = TL("Debug")
        Me.cmdOK.Text = TL("&OK")
        Me.cmdCompile.Text = TL("&Compile")
        Me.cmdInsert.Text = TL("&Insert")
        Me.chkInsertParams.Text = TL("Insert &Parameters")
        Me.chkInsertLongNames.Text = TL("Insert &Long Names")
        Me.chkInsertCodeOnly.Text = TL("Insert &Code Only")

        Me.mnuFile.Text = TL("&File")
        Me.mnuFileNew.Text = TL("&New...")
        Me.mnuFileNewIndicator.Text = TL("&Indicator...")
        Me.mnuFileNewSystem.Text = TL("&System...")
        Me.mnuFileNewStop.Text = TL("S&top...")
        Me.mnuFileNewProject.Text = TL("&Project...")
        Me.mnuFileSave.Text = TL("&Save")
        Me.mnuFileSaveAs.Text = TL("&Save As...")
        Me.mnuFileDelete.Text = TL("&Delete...")
        Me.mnuFilePrint.Text = TL("&Print...")
        Me.mnuFileClose.Text = TL("&Close")

        Me.mnuPopupNew.Text = TL("&New...")
        Me.mnuPopupNewIndicator.Text = TL("&Indicator...")
        Me.mnuPopupNewSystem.Text = TL("&System...")
        Me.mnuPopupNewStop.Text = TL("S&top...")
        Me.mnuPopupNewProject.Text = TL("&Project...")
        Me.mnuPopupSave.Text = TL("&Save")
        Me.mnuPopupSaveAs.Text = TL("&Save As...")
        Me.mnuPopupDelete.Text = TL("&Delete...")
        Me.mnuPopupPrint.Text = TL("&Print...")
        Me.mnuPopupCompile.Text = TL("&Compile")

        Me.mnuEdit.Text = TL("&Edit")
        Me.mnuEditUndo.Text = TL("&Undo")
        Me.mnuEditRedo.Text = TL("&Redo")
        Me.mnuEditCut.Text = TL("Cu&t")
        Me.mnuEditCopy.Text = TL("&Copy")
        Me.mnuEditPaste.Text = TL("&Paste")
        Me.mnuEditDelete.Text = TL("&Delete")
        Me.mnuEditSelectAll.Text = TL("Select &All")
        Me.mnuEditGoTo.Text = TL("&Go To...")
        Me.mnuEditComment.Text = TL("Co&mment Selection")
        Me.mnuEditUncomment.Text = TL("Unc&omment Selection")
        Me.mnuEditIncreaseIndent.Text = TL("&Increase Line Indent")
        Me.mnuEditDecreaseIndent.Text = TL("Decrea&se Line Indent")

        Me.mnuBuild.Text = TL("&Build")
        Me.mnuBuildCompileAll.Text = TL("&Compile All Projects")
        Me.mnuBuildCompile.Text = TL("Compile Current &Project")

        Me.mnuHelp.Text = TL("&Help")
        Me.mnuHelpContents.Text = TL("&Contents")
        Me.mnuHelpIndex.Text = TL("&Index")
        Me.mnuHelpSearch.Text = TL("&Search")

        Me.ToolTip1.SetToolTip(TreeView1, TL("List of projects and files."))
        Me.ToolTip1.SetToolTip(cmdCompile, TL("Compile all projects."))
        Me.ToolTip1.SetToolTip(cmdOK, TL("Close, and Compile if necessary."))
        Me.ToolTip1.SetToolTip(cmdInsert, TL("Insert the selected code"))
        Me.ToolTip1.SetToolTip(chkInsertParams, TL("When inserting code, also insert parameters."))
        Me.ToolTip1.SetToolTip(chkInsertLongNames, TL("Insert long name, or short name."))
        Me.ToolTip1.SetToolTip(chkInsertCodeOnly, TL("Insert code contained inside the formula, or the formula name."))

        Me.tabBuild.ToolTipText = TL("Displays build errors.")
        Me.tabDebug.ToolTipText = TL("Displays debugging information.")
        Me.tabRuntime.ToolTipText = TL("Displays runtime errors.")

    End Sub
#End Region

End Class
