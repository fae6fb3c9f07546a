' Keeps a list of setups, the columns of the selected setup and three default controls in step
' with a CEasySetupManager held in moSetups. FillLists rebuilds every list from moSetups with
' mbInit raised, so the change handlers neither write back nor redraw while it runs. It then hands
' off to ShowColumns, which lists the selected setup's columns and enables the buttons. The
' Rename, Duplicate and Delete buttons run through RunAction, change moSetups and call FillLists
' again with the name to reselect. The combos and checkbox write into moSetups as soon as they
' change.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The EasySetups editor: the setups of a copy of the setup manager (each with its columns'
''' timeframes), the default setup, the global default and whether the default shows when no
''' signal fires. Rename, Duplicate and Delete act on the copy; OK hands it back to
''' CEasySetupManager.Edit, which saves what differs from the live setups.
''' </summary>
Public Class frmEasySetupsEditor
    Inherits ZenveLor.frmBase

    Friend WithEvents lstSetups As New ListBox
    Friend WithEvents lstColumns As New ListBox
    Friend WithEvents lblSetups As New Label
    Friend WithEvents lblColumns As New Label
    Friend WithEvents lblDefault As New Label
    Friend WithEvents cmbDefault As New ComboBox
    Friend WithEvents lblGlobalDefault As New Label
    Friend WithEvents cmbGlobalDefault As New ComboBox
    Friend WithEvents chkUseDefault As New CheckBox
    Friend WithEvents cmdRename As New Button
    Friend WithEvents cmdDuplicate As New Button
    Friend WithEvents cmdDelete As New Button
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    Private moSetups As CEasySetupManager
    Private moOriginal As CEasySetupManager
    ''' <summary>
    ''' True only while FillLists fills the controls. lstSetups_SelectedIndexChanged and
    ''' Defaults_Changed ignore their events during that time.
    ''' </summary>
    Private mbInit As Boolean

    Public Sub New()
        MyBase.New()
        Name = "frmEasySetupsEditor"
        ClientSize = New Size(480, 340)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        lblSetups.SetBounds(8, 8, 180, 18)
        lstSetups.SetBounds(8, 28, 180, 180)
        lblColumns.SetBounds(196, 8, 180, 18)
        lstColumns.SetBounds(196, 28, 180, 180)
        cmdRename.SetBounds(384, 28, 88, 26)
        cmdDuplicate.SetBounds(384, 60, 88, 26)
        cmdDelete.SetBounds(384, 92, 88, 26)
        lblDefault.SetBounds(8, 220, 120, 18)
        cmbDefault.SetBounds(132, 218, 180, 21)
        cmbDefault.DropDownStyle = ComboBoxStyle.DropDownList
        lblGlobalDefault.SetBounds(8, 248, 120, 18)
        cmbGlobalDefault.SetBounds(132, 246, 180, 21)
        cmbGlobalDefault.DropDownStyle = ComboBoxStyle.DropDownList
        chkUseDefault.SetBounds(8, 274, 360, 20)
        cmdOK.SetBounds(296, 306, 84, 26)
        cmdCancel.SetBounds(388, 306, 84, 26)
        ' Cancel closes the form through this DialogResult. cmdOK has none, so cmdOK_Click sets
        ' the result itself.
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblSetups, lstSetups, lblColumns, lstColumns, cmdRename, cmdDuplicate, cmdDelete, lblDefault, cmbDefault, lblGlobalDefault, cmbGlobalDefault, chkUseDefault, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        ' A missing icon file leaves the default form icon instead of throwing.
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("EasySetups")
        lblSetups.Text = TL("Setups:")
        lblColumns.Text = TL("Columns (timeframes):")
        lblDefault.Text = TL("Default setup:")
        lblGlobalDefault.Text = TL("Global default:")
        chkUseDefault.Text = TL("Show the default setup when no signal is triggered")
        cmdRename.Text = TL("&Rename...")
        cmdDuplicate.Text = TL("D&uplicate...")
        cmdDelete.Text = TL("&Delete")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>oSetups is the copy edited; oOriginal the live manager (its names are what the copy started with).</summary>
    Public Sub Initialize(ByVal oSetups As CEasySetupManager, ByVal oOriginal As CEasySetupManager)
        moSetups = oSetups
        moOriginal = oOriginal
        FillLists(Nothing)
    End Sub

    ''' <summary>
    ''' sSelect names the setup to select after the rebuild. Nothing, or a name not in the list,
    ''' selects the first setup.
    ''' </summary>
    Private Sub FillLists(ByVal sSelect As String)
        mbInit = True
        Try
            lstSetups.Items.Clear()
            cmbDefault.Items.Clear()
            cmbGlobalDefault.Items.Clear()
            ' The empty first entry of each combo stands for no default.
            cmbDefault.Items.Add(String.Empty)
            cmbGlobalDefault.Items.Add(String.Empty)
            ' Exit Sub inside Try still runs Finally, so mbInit is reset, but ShowColumns is
            ' skipped.
            If moSetups Is Nothing Then Exit Sub
            For Each oSetup As IEasySetup In moSetups.Setups
                lstSetups.Items.Add(oSetup.Name)
                cmbDefault.Items.Add(oSetup.Name)
                cmbGlobalDefault.Items.Add(oSetup.Name)
            Next
            ' FindStringExact gives -1 when the stored name is not listed, for example a deleted
            ' setup. Math.Max turns that into 0, the empty entry. mbInit stops Defaults_Changed,
            ' so the stored name is kept until the user picks a value.
            cmbDefault.SelectedIndex = Math.Max(0, cmbDefault.FindStringExact(moSetups.DefaultSetup))
            cmbGlobalDefault.SelectedIndex = Math.Max(0, cmbGlobalDefault.FindStringExact(moSetups.GlobalDefaultSetup))
            chkUseDefault.Checked = moSetups.UseDefaultSetupWhenNoSignal
            If lstSetups.Items.Count > 0 Then lstSetups.SelectedIndex = Math.Max(0, If(sSelect Is Nothing, 0, lstSetups.FindStringExact(sSelect)))
        Finally
            mbInit = False
        End Try
        ' Called directly because the SelectedIndexChanged event raised during the fill was
        ' ignored.
        ShowColumns()
    End Sub

    Private ReadOnly Property SelectedSetup() As CEasySetup
        Get
            If moSetups Is Nothing OrElse lstSetups.SelectedIndex < 0 Then Return Nothing
            Dim oSetup As IEasySetup = Nothing
            ' The lookup uses the list text. The CType cast throws if the setup found is an
            ' IEasySetup that is not a CEasySetup.
            If moSetups.TryGetSetup(CStr(lstSetups.SelectedItem), oSetup) Then Return CType(oSetup, CEasySetup)
            Return Nothing
        End Get
    End Property

    Private Sub ShowColumns()
        lstColumns.Items.Clear()
        Dim oSetup As CEasySetup = SelectedSetup
        Dim bSelected As Boolean = Not oSetup Is Nothing
        ' Read-only setups can still be duplicated, but they cannot be renamed or deleted.
        cmdRename.Enabled = bSelected AndAlso Not oSetup.SetupReadOnly
        cmdDelete.Enabled = bSelected AndAlso Not oSetup.SetupReadOnly
        cmdDuplicate.Enabled = bSelected
        If Not bSelected Then Exit Sub
        Dim aoPeriods() As VelnoMex.CPeriod = Nothing
        goGlobals.Utility.LoadPCs(aoPeriods)
        For Each oColumn As IEasySetupColumn In oSetup.Columns
            ' A column's timeframe is one of the profile's timeframes (its index), or one relative to the chart's (CURRENT_TIMEFRAME and below).
            Dim sTimeframe As String = CStr(oColumn.Timeframe)
            ' Negative values are shown relative to the chart, with a signed offset from the
            ' "+0;-0" format. For example, CURRENT_TIMEFRAME - 2 shows as "Current timeframe -2",
            ' and CURRENT_TIMEFRAME itself has no suffix.
            If oColumn.Timeframe < 0 Then
                sTimeframe = TL("Current timeframe") & If(oColumn.Timeframe = CEasySetupManager.CURRENT_TIMEFRAME, "", " " & (oColumn.Timeframe - CEasySetupManager.CURRENT_TIMEFRAME).ToString("+0;-0"))
            ElseIf oColumn.Timeframe < aoPeriods.Length Then
                sTimeframe = aoPeriods(oColumn.Timeframe).DescriptionTL
            End If
            ' Ordinal is zero-based, so the first column is shown as "Column 1".
            lstColumns.Items.Add(TL("Column %1", CStr(oColumn.Ordinal + 1)) & ": " & sTimeframe)
        Next
    End Sub

    Private Sub lstSetups_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstSetups.SelectedIndexChanged
        If Not mbInit Then ShowColumns()
    End Sub

    ''' <summary>A new name for a setup: not empty and not another setup's.</summary>
    Private Function AskName(ByVal sTitle As String, ByVal sDefault As String) As String
        ' InputBox returns an empty string on Cancel, so Cancel and a blank entry both give
        ' String.Empty. RenameSetup and DuplicateSetup treat that as no action. Surrounding spaces
        ' are trimmed.
        Dim sName As String = InputBox(TL("Enter the name of the setup"), sTitle, sDefault).Trim
        If sName.Length = 0 Then Return String.Empty
        If moSetups.Contains(sName) Then
            MsgBox(TL("The setup '%1' already exists!", sName), MsgBoxStyle.Exclamation, sTitle)
            Return String.Empty
        End If
        Return sName
    End Function

    Friend Sub RenameSetup(ByVal sNewName As String)
        Dim oSetup As CEasySetup = SelectedSetup
        ' The checks are repeated here because this Friend method can be called without going
        ' through AskName.
        If oSetup Is Nothing OrElse String.IsNullOrEmpty(sNewName) OrElse moSetups.Contains(sNewName) Then Exit Sub
        moSetups.Rename(oSetup.Name, sNewName)
        ' Rebuilds with the new name so the renamed setup stays selected.
        FillLists(sNewName)
    End Sub

    Friend Sub DuplicateSetup(ByVal sNewName As String)
        Dim oSetup As CEasySetup = SelectedSetup
        If oSetup Is Nothing OrElse String.IsNullOrEmpty(sNewName) OrElse moSetups.Contains(sNewName) Then Exit Sub
        Dim oNew As New CEasySetup
        oNew.Rename(sNewName)
        oSetup.CopyTo(oNew)
        ' Only the copy in moSetups gains the setup. moOriginal is not touched here.
        moSetups.Add(oNew)
        FillLists(sNewName)
    End Sub

    Friend Sub DeleteSetup()
        Dim oSetup As CEasySetup = SelectedSetup
        ' There is no read-only check here. ShowColumns disables the Delete button for read-only
        ' setups.
        If oSetup Is Nothing Then Exit Sub
        moSetups.Remove(oSetup.Name)
        ' After a delete the first remaining setup is selected.
        FillLists(Nothing)
    End Sub

    Private Sub cmdRename_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRename.Click
        RunAction(Sub()
                      Dim oSetup As CEasySetup = SelectedSetup
                      If oSetup Is Nothing Then Exit Sub
                      RenameSetup(AskName(TL("Rename Setup"), oSetup.Name))
                  End Sub)
    End Sub

    Private Sub cmdDuplicate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDuplicate.Click
        RunAction(Sub()
                      Dim oSetup As CEasySetup = SelectedSetup
                      If oSetup Is Nothing Then Exit Sub
                      DuplicateSetup(AskName(TL("Duplicate Setup"), oSetup.Name & " 2"))
                  End Sub)
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdDelete.Click
        RunAction(Sub()
                      Dim oSetup As CEasySetup = SelectedSetup
                      If oSetup Is Nothing Then Exit Sub
                      ' The setup is deleted only when the user answers Yes.
                      If MsgBox(TL("Delete the setup '%1'?", oSetup.Name), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Text) = MsgBoxResult.Yes Then DeleteSetup()
                  End Sub)
    End Sub

    Private Sub Defaults_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cmbDefault.SelectedIndexChanged, cmbGlobalDefault.SelectedIndexChanged, chkUseDefault.CheckedChanged
        ' Every change writes all three values, so changing one combo also stores the current
        ' state of the other two controls.
        If mbInit OrElse moSetups Is Nothing Then Exit Sub
        ' Choosing the empty first entry stores an empty name, meaning no default.
        moSetups.DefaultSetup = CStr(cmbDefault.SelectedItem)
        moSetups.GlobalDefaultSetup = CStr(cmbGlobalDefault.SelectedItem)
        moSetups.UseDefaultSetupWhenNoSignal = chkUseDefault.Checked
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub RunAction(ByVal oAction As Action)
        Dim sNativeInfo As String = String.Empty
        Try
            oAction()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

End Class
