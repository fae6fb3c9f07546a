' Dialog for editing, duplicating and deleting chart templates held by a CChartTemplateMgr. The
' caller must call Initialize before use: it stores the manager, settings path and mode, and fills
' the tree view from the manager's template tree. Duplicate and Delete call Initialize again
' afterwards to rebuild the tree from the changed manager. The selection handlers stop directory
' nodes from being selected and turn the buttons on only for a file node. Each handler sends
' exceptions through the same native-exception filter and LogError call.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Imports VTChart
Imports VTIndicators110
Imports ZenveLor
Imports VTProcess110
Imports VTUIControls110
Imports VelnoMex

Imports VTGraphLib110
Imports VTExchangeMgr110
Imports VTIndicators110.CChartDef

Friend Class frmManageTemplates
    Inherits frmBase

    ''' <summary>
    ''' Settings path given to Initialize; it is passed on to EditTemplate and back into Initialize
    ''' when the tree is rebuilt.
    ''' </summary>
    Private msSettingsPath As String
    ''' <summary>
    ''' Mode given to Initialize; it is forwarded the same way as the settings path.
    ''' </summary>
    Private mnMode As enuMode
    ''' <summary>
    ''' Nothing until Initialize runs and again after the form starts closing; most handlers return
    ''' early while it is Nothing.
    ''' </summary>
    Private moTemplateMgr As CChartTemplateMgr

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(AppPath & "\Bitmaps\VelmeVik.ico")

    End Sub

    ''' <summary>
    ''' Can be called more than once: each call replaces the stored state, repopulates the tree and
    ''' recomputes the Delete button state.
    ''' </summary>
    Public Sub Initialize(ByVal oTemplateMgr As CChartTemplateMgr, ByVal sSettingsPath As String, ByVal nMode As enuMode)

        moTemplateMgr = oTemplateMgr
        Me.msSettingsPath = sSettingsPath
        Me.mnMode = nMode
        frmChartOptions.InitializeTemplatesTreeView(Me.tvwTemplates, oTemplateMgr.TemplateTree, oTemplateMgr.DefaultTemplate, Nothing)

        ' Delete is only enabled while more than one template file exists, so the button cannot
        ' remove the last one; for example, NumFiles = 1 gives 1 > 1 = False.
        Me.cmdDelete.Enabled = (oTemplateMgr.TemplateTree.NumFiles > 1)

    End Sub

    Private Sub frmManageTemplates_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing

        Dim sSourceCode As String = String.Empty

        ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
        ' describes the live exception there. The Catch body runs only when FilterNativeException
        ' returns True; otherwise the exception keeps propagating.
        Try

            ' Drops the form's reference to the manager so that later events on this form return
            ' early.
            moTemplateMgr = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            ' The log text is the managed stack trace, a native-exception header, and then
            ' sSourceCode, which starts out empty.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click

        Dim sSourceCode As String = String.Empty

        Try

            Me.Close()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    Private Sub cmdEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEdit.Click

        Dim sSourceCode As String = String.Empty

        Try

            If moTemplateMgr Is Nothing Then Exit Sub
            ' The Tag of each node is expected to be a CDirectoryTree; folder nodes cannot be
            ' edited, so they get the same prompt as having no selection.
            If Me.tvwTemplates.SelectedNode Is Nothing _
            OrElse DirectCast(Me.tvwTemplates.SelectedNode.Tag, CDirectoryTree).IsDirectory Then

                MessageBox.Show(Me, TL("Select a template to edit first."), GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Else

                ' The template is looked up by the node's name and opened with the default
                ' category, the stored settings path and the stored mode.
                moTemplateMgr.EditTemplate(moTemplateMgr.GetTemplate(DirectCast(Me.tvwTemplates.SelectedNode.Tag, CDirectoryTree).Name, False), Me.msSettingsPath, CChartTemplateMgr.enuTemplateCategory.enuDefault, Me.mnMode)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    ''' <summary>
    ''' This is also bound to tvwTemplates.DoubleClick, alongside tvwTemplates_DoubleClick. Its body
    ''' only returns, so double-click editing comes from the other handler.
    ''' </summary>
    Private Sub lstTemplates_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tvwTemplates.DoubleClick

        Dim sSourceCode As String = String.Empty

        Try

            If moTemplateMgr Is Nothing Then Exit Sub

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try


    End Sub

    Private Sub cmdDuplicate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDuplicate.Click

        Dim sSourceCode As String = String.Empty

        Try

            Dim oTemplate As CChartTemplate
            Dim sNewName As String
            Dim sError As String = ""

            If moTemplateMgr Is Nothing Then Exit Sub
            If Me.tvwTemplates.SelectedNode Is Nothing _
            OrElse DirectCast(Me.tvwTemplates.SelectedNode.Tag, CDirectoryTree).IsDirectory Then

                MessageBox.Show(Me, TL("Select a template to duplicate first."), GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Else

                ' InputBox returns an empty string when cancelled, so after Trim both a cancel and
                ' a blank entry end at the length check below.
                sNewName = InputBox("Enter the name for the template", "Duplicating template").Trim

                If sNewName.Length = 0 Then Exit Sub

                ' The reserved name is read from the global goChartTemplateMgr rather than
                ' moTemplateMgr. The third argument makes the comparison ignore case, so any
                ' casing of it is refused.
                If String.Compare(sNewName, goChartTemplateMgr.STRATEGY_TEMPLATE, True) = 0 Then
                    MessageBox.Show(Me, TL("Reserved file name", sNewName), "Reserved file name", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                ' ValidTemplateName fills sError with the message that is shown when the name is
                ' rejected.
                If moTemplateMgr.ValidTemplateName(sNewName, sError) = False Then
                    MessageBox.Show(Me, sError, "Invalid file name", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                Else

                    ' A non-Nothing result means a template with that name already exists, so the
                    ' copy would collide with it.
                    If moTemplateMgr.GetTemplate(sNewName, False) IsNot Nothing Then

                        MessageBox.Show(Me, TL("The template '%1' already exists!", sNewName), "Can't duplicate", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

                    Else

                        oTemplate = moTemplateMgr.GetTemplate(DirectCast(Me.tvwTemplates.SelectedNode.Tag, CDirectoryTree).Name, False)
                        moTemplateMgr.Duplicate(oTemplate, sNewName)
                        ' Rebuilds the tree so the new copy appears; the selection made before the
                        ' rebuild is not kept.
                        Me.Initialize(moTemplateMgr, Me.msSettingsPath, Me.mnMode)
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    Private Sub cmdDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelete.Click

        Dim sSourceCode As String = String.Empty

        Try

            If moTemplateMgr Is Nothing Then Exit Sub
            If Me.tvwTemplates.SelectedNode Is Nothing _
            OrElse DirectCast(Me.tvwTemplates.SelectedNode.Tag, CDirectoryTree).IsDirectory Then

                MessageBox.Show(Me, TL("Select a template to delete first."), GetProductName(), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Else

                Dim result As DialogResult
                Dim sTemplateName As String

                sTemplateName = DirectCast(Me.tvwTemplates.SelectedNode.Tag, CDirectoryTree).Name
                result = MessageBox.Show(Me, TL("Do you really want to delete the template '%1'?", sTemplateName), TL("Confirm Template Deletion"), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                ' Only an explicit Yes goes on; No, Cancel or closing the box leaves the template
                ' untouched.
                If result <> Windows.Forms.DialogResult.Yes Then Exit Sub

                moTemplateMgr.Delete(sTemplateName)
                ' Repopulating also re-evaluates NumFiles, so removing the second-to-last template
                ' disables Delete again.
                Me.Initialize(moTemplateMgr, Me.msSettingsPath, Me.mnMode)

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    ''' <summary>
    ''' Every caption and tooltip goes through TL; the ampersand marks the access-key letter of each
    ''' button.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Manage Templates")
        Me.cmdEdit.Text = TL("&Edit")
        Me.cmdDuplicate.Text = TL("&Duplicate")
        Me.cmdDelete.Text = TL("D&elete")
        Me.cmdClose.Text = TL("&Close")
        Me.ToolTip1.SetToolTip(Me.cmdEdit, TL("Edits the selected template."))
        Me.ToolTip1.SetToolTip(Me.cmdDuplicate, TL("Copies the selected template."))
        Me.ToolTip1.SetToolTip(Me.cmdDelete, TL("Deletes the selected template."))
        Me.ToolTip1.SetToolTip(Me.cmdClose, TL("Closes the form."))
    End Sub

    ''' <summary>
    ''' Nodes without a Tag are let through. Cancelling the event for folder nodes keeps
    ''' SelectedNode on a template file or on nothing.
    ''' </summary>
    Private Sub tvwTemplates_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwTemplates.BeforeSelect

        Dim sSourceCode As String = String.Empty

        Try

            If e.Node Is Nothing Then Exit Sub
            If e.Node.Tag Is Nothing Then Exit Sub
            If DirectCast(e.Node.Tag, CDirectoryTree).IsDirectory Then
                e.Cancel = True
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    ''' <summary>
    ''' Turns Edit and Duplicate on for any template file node. Delete also needs more than one
    ''' template file, which is the same rule Initialize uses.
    ''' </summary>
    Private Sub tvwTemplates_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvwTemplates.AfterSelect

        Dim sSourceCode As String = String.Empty

        Try

            Dim oNode As TreeNode = Me.tvwTemplates.SelectedNode

            If oNode Is Nothing OrElse oNode.Tag Is Nothing OrElse DirectCast(oNode.Tag, CDirectoryTree).IsDirectory Then

                Me.cmdEdit.Enabled = False
                Me.cmdDuplicate.Enabled = False
                Me.cmdDelete.Enabled = False
            Else
                Me.cmdEdit.Enabled = True
                Me.cmdDuplicate.Enabled = True
                Me.cmdDelete.Enabled = (moTemplateMgr.TemplateTree.NumFiles > 1)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the selected template for editing in the same way as the Edit button. Double-clicks on
    ''' folder nodes or on nodes without a Tag do nothing.
    ''' </summary>
    Private Sub tvwTemplates_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvwTemplates.DoubleClick

        Dim sSourceCode As String = String.Empty

        Try

            If Me.tvwTemplates.SelectedNode Is Nothing OrElse Me.tvwTemplates.SelectedNode.Tag Is Nothing Then Exit Sub
            Dim oDirTree As CDirectoryTree = Me.tvwTemplates.SelectedNode.Tag
            If Not oDirTree.IsDirectory Then
                moTemplateMgr.EditTemplate(moTemplateMgr.GetTemplate(oDirTree.Name, False), Me.msSettingsPath, CChartTemplateMgr.enuTemplateCategory.enuDefault, Me.mnMode)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sSourceCode)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSourceCode, True)
        End Try


    End Sub
End Class
