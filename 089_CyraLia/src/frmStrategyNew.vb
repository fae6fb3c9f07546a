' Runs a modal dialog that asks for a new strategy's name and the template it is based on.
' GetNewStrategy clears the two result fields, fills the template list from the .ots files in
' Strategies\Template, and shows the form. OK, or Enter in the name box, runs CreateStrategy,
' which checks the name and stores the template path and name only when every check passes, then
' closes the form. After the dialog returns, GetNewStrategy copies those fields to its ByRef
' arguments and returns True only if a name was stored, so Cancel or closing the window gives
' False with empty strings.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modWinAPI
Imports VTVotingEngine110.modSDK
Imports VelnoMex.modCollectionUtils
Imports VelnoMex.modGeneralUtils
Imports VelnoMex.modOSUtils
Imports VelnoMex.modAppUtils
Imports ZenveLor.modVolatilePrefs
Imports VelnoMex.modWindowUtils
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modTimeUtils
Imports VelnoMex.modDBUtils
Imports ZenveLor.modOTSecurity

<ComClass("295EF92E-3C9C-4F85-953B-4FFF920066EF", "81670302-8E71-4463-9D84-9C3FA4BB2F6B")> Public Class frmStrategyNew
    Inherits ZenveLor.frmBase
	
	''' <summary>
	''' Both fields stay empty unless CreateStrategy accepts the name, which is how GetNewStrategy
	''' tells a confirmed dialog from a cancelled one.
	''' </summary>
	Private msTemplatePath As String
	Private msStrategyName As String
	
	Public Function GetNewStrategy(ByRef sTemplatePath As String, ByRef sStrategyName As String) As Boolean

        Dim sExceptionInfo As String = String.Empty

        Try


            'Initialize
            msTemplatePath = ""
            ' The fields are reset on every call so a reused form instance cannot return values
            ' left over from an earlier run.
            msStrategyName = ""
            txtStrategyName.MaxLength = 34

            'Initialize the combo box  - check for previous strategy existence
            Call InitializeComboBox()

            'Display the form
            Me.ShowDialog()

            'Return
            sTemplatePath = msTemplatePath
            sStrategyName = msStrategyName
            ' A non-empty name is the success signal; if an exception is caught and logged,
            ' execution leaves the Try and the function returns the default False.
            Return Len(sStrategyName) > 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
	End Function
	
	''' <summary>
	''' Adds each .ots template's base name to the list and selects "Classic OT" when it is present,
	''' otherwise the first entry; with no templates nothing is selected.
	''' </summary>
	Private Sub InitializeComboBox()

        Dim sStrategyName As String
        Dim sTemplateInstalled As String

        'Clear the combo box
        Me.cmbStrategyBase.Items.Clear()

        'Loop for each template
        sTemplateInstalled = Dir(AppPath() & "\Strategies\Template\*.ots")
        ' Dir returns an empty string once no further match remains, which ends the loop; Dir()
        ' with no argument continues the same search.
        Do While Len(sTemplateInstalled) > 0

            'Get the name
            sStrategyName = System.IO.Path.GetFileNameWithoutExtension(sTemplateInstalled)

            ' The extension is checked again so that only files whose extension is exactly .ots,
            ' ignoring case, are listed.
            If StrComp(System.IO.Path.GetExtension(sTemplateInstalled), ".ots", CompareMethod.Text) = 0 Then
                'output this to the combo box
                Me.cmbStrategyBase.Items.Add(CObj(sStrategyName))

                'Classic OT is the default strategy
                If StrComp(sStrategyName, "Classic OT", CompareMethod.Text) = 0 Then
                    ' Count - 1 is the index of the item just added, so the default is selected
                    ' wherever it falls in the listing order.
                    cmbStrategyBase.SelectedIndex = Me.cmbStrategyBase.Items.Count - 1
                End If

            End If

            'Get the next template
            sTemplateInstalled = Dir()

        Loop

        'If a strategy is not selected, select the first one
        If cmbStrategyBase.Items.Count > 0 And cmbStrategyBase.SelectedIndex = -1 Then
            'select the first item
            Me.cmbStrategyBase.SelectedIndex = 0
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Dim sExceptionInfo As String = String.Empty

        Try

            Call Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Dim sExceptionInfo As String = String.Empty

        Try

            Call CreateStrategy()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try

    End Sub
	
	Protected Overrides Sub TranslateForm()

        'Form and button Text
        Text = TL("New Strategy")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        lblBaseStrategy.Text = TL("Base the strategy on:")
        lblStrategyName.Text = TL("Strategy Name:")

    End Sub

    Private Sub txtStrategyName_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles txtStrategyName.KeyDown

        Dim sExceptionInfo As String = String.Empty

        Try

            With eventArgs
                ' Enter in the name box behaves like OK, and setting Handled stops any further
                ' handling of that key.
                If .KeyValue = System.Windows.Forms.Keys.Enter Then
                    Call CreateStrategy()
                    .Handled = True
                End If
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try

    End Sub
	
	''' <summary>
	''' Checks run in a fixed order: non-empty, filename-safe, table-name-safe, not already on disk,
	''' not reserved. The first failure shows a message and returns, leaving the form open and the
	''' result fields untouched. Only a name that passes every check sets the template path from the
	''' combo's current text.
	''' </summary>
	Private Sub CreateStrategy()

        Dim sStrategyName As String
        Dim sTestFileName As String
        Dim sTestSafeTableName As String
        Dim sTemplateName As String

        'Get the new strategy name
        sStrategyName = Trim(txtStrategyName.Text)

        'Must have a strategy name
        If Len(sStrategyName) = 0 Then
            MsgBox("Enter a name for the new strategy.")
            Exit Sub
        End If

        'Validate the file name
        'Make sure the filename has no invalid chars
        sTestFileName = modAppUtils.FileNameFixup(sStrategyName)

        ' The name is rejected if FileNameFixup changes it in any way, so no altered version of
        ' the name is ever accepted silently.
        If sTestFileName <> sStrategyName Then
            ' TL fills %1 in the message with the rejected name passed as its second argument.
            MsgBox(TL("'%1' is an invalid filename! Filenames cannot include the characters \/:?*""<>|", sStrategyName), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
            TL("Invalid filename"))
            Exit Sub
        End If

        'Validate the table name
        'Make sure the table name has no invalid chars
        sTestSafeTableName = modDBUtils.SafeTableName(sStrategyName)

        ' The same approach is used with SafeTableName, so in every later step sTestSafeTableName
        ' is identical to the trimmed name.
        If sTestSafeTableName <> sStrategyName Then

            MsgBox(TL("'%1' is an invalid name! Strategies cannot include the characters '""[]|`.!;", sStrategyName), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
            TL("Invalid filename"))
            Exit Sub

        End If

        'Make sure the file does not already exist
        sTemplateName = AppPath() & "\Strategies\" & sTestSafeTableName & ".ots"
        ' Saved strategies sit one folder above the templates, at Strategies\<name>.ots, so an
        ' existing file there means the name is already taken.
        If modAppUtils.FileExists(sTemplateName) Then
            MsgBox(TL("The strategy '%1' already exists!", sTestSafeTableName), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
            TL("Duplicate strategy name"))
            Exit Sub
        End If

        'Make sure that the strategy name is not reserved.
        If StrComp(sTestSafeTableName, "All Strategies", CompareMethod.Text) = 0 Then
            ' The check above compares text without regard to case, so "all strategies" is
            ' rejected as well.
            MsgBox(TL("The name '%1' is reserved and cannot be used as a strategy name!", "All Strategies"), _
            MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, _
            TL("Invalid strategy name"))
            Exit Sub
        End If

        'Return the template path and strategy names
        msTemplatePath = AppPath() & "\Strategies\Template\" & cmbStrategyBase.Text & ".ots"

        'Set the strategy name
        msStrategyName = Trim(txtStrategyName.Text)

        'Unload the form
        Call Me.Close()

    End Sub
End Class
