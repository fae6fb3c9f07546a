' Edits a vendor's list of data folders, stored in the settings as a count, NumDirectories, plus
' the numbered keys Dir_0, Dir_1 and so on. Initialize must run first: it sets the vendor section
' that SavePaths later writes to, and it fills the list box from that section. Add and Remove
' change only the list box. Nothing reaches the settings until OK calls SavePaths, so Cancel
' leaves the stored list as it was. The Remove button follows the selection, enabled only while a
' row is selected.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The folders of a directory-based data vendor, where the symbol list finds its lists: kept in
''' the settings under the vendor's section as NumDirectories and Dir_0, Dir_1, ... Add picks a
''' folder, Remove drops the selected one, OK saves the list.
''' </summary>
Public Class frmEditPaths
    Inherits ZenveLor.frmBase

    Friend WithEvents lblPaths As New Label
    Friend WithEvents lstPaths As New ListBox
    Friend WithEvents cmdAdd As New Button
    Friend WithEvents cmdRemove As New Button
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button
    Friend WithEvents dlgFolder As New FolderBrowserDialog

    ''' <summary>
    ''' Settings section read by Initialize and written by SavePaths; it stays empty until
    ''' Initialize runs.
    ''' </summary>
    Private msVendor As String = String.Empty

    Public Sub New()
        MyBase.New()
        Name = "frmEditPaths"
        ClientSize = New Size(460, 260)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        lblPaths.SetBounds(8, 8, 340, 18)
        lstPaths.SetBounds(8, 28, 350, 186)
        lstPaths.HorizontalScrollbar = True
        cmdAdd.SetBounds(366, 28, 86, 26)
        cmdRemove.SetBounds(366, 60, 86, 26)
        cmdOK.SetBounds(274, 226, 86, 26)
        cmdCancel.SetBounds(366, 226, 86, 26)
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblPaths, lstPaths, cmdAdd, cmdRemove, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Edit Paths")
        lblPaths.Text = TL("Folders of the data:")
        cmdAdd.Text = TL("&Add...")
        cmdRemove.Text = TL("&Remove")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>
    ''' Shows the folders of vendor sVendor with sCurrent selected; returns sCurrent when it is one
    ''' of them (the list to select again afterwards), else an empty string.
    ''' </summary>
    Public Function Initialize(ByVal sVendor As String, ByVal sCurrent As String) As String
        ' A Nothing vendor becomes an empty section name, so the settings calls never receive
        ' Nothing.
        msVendor = If(sVendor, String.Empty)
        lstPaths.Items.Clear()
        Dim nCount As Integer = goGlobals.goIni.LoadData(msVendor, "NumDirectories", 0)
        For nIndex As Integer = 0 To nCount - 1
            Dim sDir As String = goGlobals.goIni.LoadData(msVendor, "Dir_" & CStr(nIndex), "")
            ' Blank entries and repeats are skipped, and FindStringExact ignores case: with
            ' NumDirectories=3, Dir_0=C:\A, Dir_1 blank and Dir_2=c:\a, only C:\A is shown.
            If sDir.Length > 0 AndAlso lstPaths.FindStringExact(sDir) < 0 Then lstPaths.Items.Add(sDir)
        Next
        ' An empty sCurrent, or one not in the list, leaves nothing selected and makes the
        ' function return an empty string.
        Dim nSelected As Integer = If(String.IsNullOrEmpty(sCurrent), -1, lstPaths.FindStringExact(sCurrent))
        If nSelected >= 0 Then lstPaths.SelectedIndex = nSelected
        cmdRemove.Enabled = lstPaths.SelectedIndex >= 0
        Return If(nSelected >= 0, sCurrent, String.Empty)
    End Function

    ''' <summary>The folders shown.</summary>
    Friend ReadOnly Property Paths() As String()
        Get
            ' With no items the upper bound is -1, which gives an empty array rather than Nothing.
            Dim asPaths(lstPaths.Items.Count - 1) As String
            lstPaths.Items.CopyTo(asPaths, 0)
            Return asPaths
        End Get
    End Property

    Friend Sub AddPath(ByVal sPath As String)
        If String.IsNullOrEmpty(sPath) OrElse lstPaths.FindStringExact(sPath) >= 0 Then Exit Sub
        ' Items.Add returns the new row's index; selecting that row raises SelectedIndexChanged,
        ' which enables Remove.
        lstPaths.SelectedIndex = lstPaths.Items.Add(sPath)
    End Sub

    ''' <summary>Writes the folders into the vendor's section.</summary>
    Friend Sub SavePaths()
        Dim nOld As Integer = goGlobals.goIni.LoadData(msVendor, "NumDirectories", 0)
        For nIndex As Integer = 0 To lstPaths.Items.Count - 1
            goGlobals.goIni.SaveData(msVendor, "Dir_" & CStr(nIndex), CStr(lstPaths.Items(nIndex)))
        Next
        ' Entries past the new count are blanked, so shrinking from 5 folders to 3 clears Dir_3
        ' and Dir_4; Initialize skips blank entries in any case.
        For nIndex As Integer = lstPaths.Items.Count To nOld - 1
            goGlobals.goIni.SaveData(msVendor, "Dir_" & CStr(nIndex), "")
        Next
        ' The count is written last, after all the Dir_n keys it covers.
        goGlobals.goIni.SaveData(msVendor, "NumDirectories", lstPaths.Items.Count)
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        If dlgFolder.ShowDialog(Me) = DialogResult.OK Then AddPath(dlgFolder.SelectedPath)
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        If lstPaths.SelectedIndex >= 0 Then lstPaths.Items.RemoveAt(lstPaths.SelectedIndex)
        ' The button follows whatever selection the list has after the removal.
        cmdRemove.Enabled = lstPaths.SelectedIndex >= 0
    End Sub

    Private Sub lstPaths_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstPaths.SelectedIndexChanged
        cmdRemove.Enabled = lstPaths.SelectedIndex >= 0
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' Saving comes before the result is set, so a caller that sees OK can reread the settings
        ' at once.
        SavePaths()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
