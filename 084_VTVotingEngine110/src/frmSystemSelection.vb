' A dialog that lets the user pick a system from the global system list and give it a description
' that is not already used. The caller calls Initialize first, which stores the existing-systems
' table and fills the combo box. OK closes with DialogResult.OK only after ValidateInput accepts
' the trimmed description, and the caller then reads the result through GetValues.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils

Partial Friend Class frmSystemSelection
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Stored by Initialize for ValidateInput, which looks descriptions up through
    ''' DataRowCollection.Contains, so a non-Nothing table must have a primary key.
    ''' </summary>
    Private mdtExistingSystems As DataTable

#Region "Form Construction/Destruction"
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub
#End Region

#Region "Form Initialization"
    Protected Overrides Sub TranslateForm()
        'Set form object language strings
        Me.lblSystem.Text = TL("System:")
        Me.cmdOK.Text = TL("&OK")
        Me.cmdCancel.Text = TL("&Cancel")

        Me.ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        Me.ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        Me.ToolTip1.SetToolTip(cmbSystems, TL("Select a system."))
    End Sub
#End Region

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                ' This is reached only when validation passes; a failed check leaves the dialog
                ' open with no result set.
                Me.Close()
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ' The When clause calls FilterNativeException before unwinding, so it can gather
            ' native details into sNativeExceptionInfo; exceptions it rejects propagate instead of
            ' being logged.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    Private Sub cmbSystems_SelectedValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSystems.SelectedValueChanged
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' Each selection overwrites the typed description with the system name, e.g. choosing
            ' "North" sets it to "North".
            Me.txtDescription.Text = Me.cmbSystems.Text
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before the dialog is shown, since it supplies the table that uniqueness is checked
    ''' against and fills the system list.
    ''' </summary>
    Public Sub Initialize(ByVal dtExistingSystems As DataTable, _
                          ByVal bIncludePriceSystems As Boolean, _
                          ByVal sTitle As String, _
                          ByVal sDescriptionCaption As String, _
                          ByVal sDescriptionToolTip As String)
        mdtExistingSystems = dtExistingSystems
        Me.lblDescription.Text = sDescriptionCaption
        Me.ToolTip1.SetToolTip(Me.txtDescription, sDescriptionToolTip)
        InitializeSystems(bIncludePriceSystems)
    End Sub

    Private Sub InitializeSystems(ByVal bIncludePriceSystems As Boolean)
        Me.cmbSystems.Items.Clear()

        For i As Integer = 0 To gcolAllSystems.Count - 1
            Me.cmbSystems.Items.Add(gcolAllSystems.GetKey(i))
        Next i

        If Me.cmbSystems.Items.Count > 0 Then
            ' Selecting the first entry raises SelectedValueChanged, so the description starts as
            ' the first system's name; with an empty collection the description stays blank.
            Me.cmbSystems.SelectedIndex = 0
        End If
    End Sub

    Public Sub GetValues(ByRef sSystem As String, _
                         ByRef sDescription As String)
        ' The name is returned trimmed, as validation checked it.
        sSystem = Me.cmbSystems.Text
        ' Trimmed as in ValidateInput, so the caller gets the same value that was checked.
        sDescription = Trim(Me.txtDescription.Text)
    End Sub

    Private Function ValidateInput() As Boolean
        Dim sDescription As String
        sDescription = Trim(Me.txtDescription.Text)

        If Len(Trim(sDescription)) = 0 Then
            Call MsgBox(TL("Enter a description for the selected system!"), MsgBoxStyle.Exclamation)
            Return False
        End If

        ' Example: " Main " becomes "Main" and is rejected if a row keyed "Main" exists; a Nothing
        ' table skips the check.
        If Not mdtExistingSystems Is Nothing AndAlso mdtExistingSystems.Rows.Contains(sDescription) Then
            Call MsgBox(TL("The system name '%1' already exists. Enter a unique name!", sDescription), MsgBoxStyle.Exclamation)
            Return False
        End If

        Return True
    End Function
End Class
