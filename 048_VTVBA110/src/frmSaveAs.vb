' Lets the user choose a name to save under. Initialize fills the list of existing names and puts
' in the default name; AddValidationSettings may add a regex and the message shown when it fails.
' MaxNameLength limits the text through the KeyPress and TextChanged handlers. Clicking a listed
' name copies it into the text box. On Save the name is checked, IsOverriding records whether it
' matches an existing name, SaveButtonClick is raised with both values and DialogResult becomes
' OK, while a failed check leaves the dialog open.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions.Regex
Imports ZenveLor
Imports VTLanguage110

Public Class frmSaveAs
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Raised only from cmdSave_Click, after the name has passed validation and before DialogResult
    ''' is set, so handlers run while the form is still open.
    ''' </summary>
    Public Event SaveButtonClick(ByVal sSelectedName As String, ByVal bIsOverRiding As Boolean)

    Private moNamedFormulaMgr As CNamedFormulaMgr
    ''' <summary>
    ''' Read by both the KeyPress and TextChanged handlers, so setting it after text is entered only
    ''' trims the text on its next change.
    ''' </summary>
    Private mnMaxNameLength As Integer
    ''' <summary>
    ''' When Nothing or empty, IsValidName accepts every name without running any of its checks.
    ''' </summary>
    Private msValidationPattern As String
    Private msValidationMessage As String
    ''' <summary>
    ''' The same list shown in lvCurrentNames. It is kept so cmdSave_Click can test for an
    ''' overwrite, and Initialize is its only setter.
    ''' </summary>
    Private masUsedNames As ArrayList
    ''' <summary>
    ''' Written only by cmdSave_Click, so it reads False until Save has succeeded once.
    ''' </summary>
    Private mbIsOverriding As Boolean


    ''' <summary>
    ''' If the filtered exception handler runs, the getter ends without a Return and so yields 0.
    ''' </summary>
    Public Property MaxNameLength() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnMaxNameLength
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnMaxNameLength = Value
        End Set
    End Property
    
    Private Property ValidationPattern() As String
        Get
            Return msValidationPattern
        End Get
        Set(ByVal Value As String)
            msValidationPattern = Value
        End Set
    End Property

    Private Property ValidationMessage() As String
        Get
            Return msValidationMessage
        End Get
        Set(ByVal Value As String)
            msValidationMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the text box at call time rather than a stored copy, so it reflects any later edits.
    ''' </summary>
    Public ReadOnly Property SelectedName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return txtSaveAs.Text
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property IsOverriding() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mbIsOverriding
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsOverriding = Value
        End Set
    End Property

    ''' <summary>
    ''' Loads the list before assigning the default name. Assigning the text raises TextChanged,
    ''' which trims the text and sets whether Save is enabled.
    ''' </summary>
    Public Sub Initialize(ByVal sDefaultName As String, ByVal asUsedNames As ArrayList)
        Dim sNativeInfo As String = String.Empty
        Try
            LoadUsedNames(asUsedNames)
            masUsedNames = asUsedNames
            txtSaveAs.Text = sDefaultName
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passing an empty pattern turns validation off entirely, including the blank and keyword
    ''' checks.
    ''' </summary>
    Public Sub AddValidationSettings(ByVal sValidationPattern As String, ByVal sValidationMessage As String)
        Dim sNativeInfo As String = String.Empty
        Try
            ValidationPattern = sValidationPattern
            ValidationMessage = sValidationMessage
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every activation, so the whole name is selected each time and the user's first
    ''' keystroke replaces it.
    ''' </summary>
    Private Sub frmSaveToLibrary_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Dim sNativeInfo As String = String.Empty
        Try
            txtSaveAs.SelectionStart = 0
            txtSaveAs.SelectionLength = txtSaveAs.Text.Length
            txtSaveAs.Focus()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub LoadUsedNames(ByVal colUsedNames As ArrayList)
        Dim lvItem As ListViewItem
        Dim sUsedName As String

        For Each sUsedName In colUsedNames
            lvItem = lvCurrentNames.Items.Add(sUsedName)
        Next sUsedName    
    End Sub

    ''' <summary>
    ''' The checks run in order and the first one that fails sets sErrorMsg, which is left untouched
    ''' when True is returned. Whitespace-only names pass when the pattern is empty, but Save is
    ''' disabled for them anyway.
    ''' </summary>
    Private Function IsValidName(ByVal sNewName As String, ByRef sErrorMsg As String) As Boolean
        'Return true immediately if validation is off
        If String.IsNullOrEmpty(ValidationPattern) Then
            Return True
        End If

        If sNewName.Trim.Length = 0 Then
            sErrorMsg = "The new name must contain one or more alphanumeric characters."
            Return False
        End If

        If CIDE.IsDalrizaKeyword(sNewName) Then
            sErrorMsg = "This name is a reserved keyword in OmniLanguage"
            Return False
        End If

        ' The match ignores case. For example, the pattern "^[a-z]+$" accepts "Total" even though
        ' it starts with a capital letter.
        If Not IsMatch(sNewName, ValidationPattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            sErrorMsg = ValidationMessage
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' On failure it selects the whole name so the user can retype it, shows the message, and
    ''' returns False so the caller keeps the dialog open.
    ''' </summary>
    Private Function PassesValidation() As Boolean
        Dim sErrorMsg As String
        If Not IsValidName(txtSaveAs.Text, sErrorMsg) Then
            txtSaveAs.Select(0, txtSaveAs.Text.Length)
            MessageBox.Show(sErrorMsg, "Error Validating Name", Windows.Forms.MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' List views raise this event when an item is deselected too, so the box is cleared first.
    ''' When nothing is selected, or more than one item is, the box stays empty and TextChanged
    ''' disables Save.
    ''' </summary>
    Private Sub lvCurrentNames_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCurrentNames.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty
        Try
            txtSaveAs.Text = ""

            If (lvCurrentNames.SelectedIndices.Count = 1) Then
                txtSaveAs.Text = lvCurrentNames.SelectedItems(0).Text
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim sNativeInfo As String = String.Empty
        Try
            If PassesValidation() Then
                ' The used names may come in any order. Any match, whatever its case, counts as an
                ' overwrite.
                IsOverriding = Me.masUsedNames.Cast(Of String).Any(Function(sName) String.Compare(sName, txtSaveAs.Text, True) = 0)
                ' As an example, if the used names hold "Sales" and the box holds "SALES", the
                ' event is raised with IsOverriding True.
                RaiseEvent SaveButtonClick(Me.SelectedName, Me.IsOverriding)
                ' Setting DialogResult closes a form shown with ShowDialog. It is not reached when
                ' validation fails, so the dialog stays open then.
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeInfo As String = String.Empty
        Try
            ' Closes a form shown with ShowDialog without raising SaveButtonClick, so IsOverriding
            ' keeps its previous value.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub lvCurrentNames_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvCurrentNames.Resize
        Dim sNativeInfo As String = String.Empty
        Try
            ' Makes the first column as wide as the list, so each name uses the full width. The
            ' list must have at least one column.
            lvCurrentNames.Columns(0).Width = lvCurrentNames.Width
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub txtSaveAs_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSaveAs.TextChanged
        Dim sNativeInfo As String = String.Empty
        Try
            ' This truncates pasted or assigned text, which KeyPress can't block. Initialize
            ' assigns the default name, so MaxNameLength must be set first or the default name is
            ' cut. A MaxNameLength left at 0, as the callers leave it, sets no limit.
            If mnMaxNameLength > 0 AndAlso txtSaveAs.Text.Length > mnMaxNameLength Then
                txtSaveAs.Text = txtSaveAs.Text.Substring(0, mnMaxNameLength)
            End If

            ' Save is enabled only when a non-blank character is present. For example, "   "
            ' disables it while " a " enables it.
            cmdSave.Enabled = (txtSaveAs.Text.Trim.Length > 0)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub txtSaveAs_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSaveAs.KeyPress
        Dim sNativeInfo As String = String.Empty
        Try
            ' Typed characters are refused once the limit is reached. For example, with a limit of
            ' 30 and 30 characters already entered, further characters beep unless text is selected;
            ' control keys such as Backspace still work.
            If mnMaxNameLength > 0 AndAlso txtSaveAs.Text.Length >= mnMaxNameLength AndAlso txtSaveAs.SelectionLength = 0 AndAlso Not Char.IsControl(e.KeyChar) Then
                e.Handled = True
                Beep()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the captions through TL each time the base form calls this override. The &amp; in each
    ''' string is kept as the keyboard shortcut marker.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Save To Criteria Library")
        cmdSave.Text = TL("&Save")
        cmdCancel.Text = TL("&Cancel")
        lblSaveAs.Text = TL("Save As")
    End Sub
End Class
