' Runs a modal dialog that picks an indicator from the voting engine's global lists, takes a
' column name and returns a settings string for a new indicator column. The calls must come in
' order. InitializeControls fills and preselects the combo, then ShowForm shows the dialog and
' returns mbOk, which only the Add button sets after ValidateData passes. GetNewIndicatorInfo is
' called last: it maps the chosen combo entry back to its shared indicator object in
' gcolAllIndicatorObjects, packs its parameters into the settings string and disposes the form.
' The Parameters button passes that same shared object to a settings dialog.
Imports VB = Microsoft.VisualBasic
Imports System.Collections
Imports VelnoMex.modAppUtils

<ComClass("B3D91CB3-2F82-4C8D-8F2B-FDA35943A11F", "07FAF1AD-9AB0-4B45-ACC4-D59797F0B261")> _
Public Class frmAddIndicatorColumn
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' ValidateData checks both lists with ContainsValue on the upper-cased name, so a stored name
    ''' matches only if it is held in upper case.
    ''' </summary>
    Private moColIndicatorNames As New SortedList
    ''' <summary>
    ''' Reset to False by InitializeControls and set True only by cmdAdd_Click after validation.
    ''' Closing through Cancel or the window leaves it False, and ShowForm returns it.
    ''' </summary>
    Private mbOk As Boolean
    Private moColAllNames As New SortedList

    ''' <summary>
    ''' The outputs are ByRef. The result is True only when every step succeeds. On an exception the
    ''' handler logs it and the function returns the default False, possibly after sName has already
    ''' been assigned. The form is disposed only on success.
    ''' </summary>
    Public Function GetNewIndicatorInfo(ByRef sName As String, ByRef sDescription As String, ByRef sSettings As String) As Boolean
        Const sPROC As String = "GetNewTAInfo"
        Dim sEH As String = String.Empty

        Try

            sName = Me.txtName.Text
            ' oData holds the class name. Everything up to and including the first dot is dropped,
            ' so "Space.ClassName" becomes "ClassName", and a name with no dot is kept whole.
            Dim sLibrary As String = CStr(DirectCast(Me.cmbLibrary.SelectedItem, VelnoMex.modAppUtils.ListItem).oData)
            Dim nDot As Integer = sLibrary.IndexOf("."c)
            If nDot >= 0 Then
                sLibrary = sLibrary.Substring(nDot + 1, sLibrary.Length - nDot - 1)
            End If
            ' The item's text is the lookup key into gcolAllIndicatorObjects. It may carry the "
            ' Upper" or " Lower" suffix that is handled below.
            Dim sIndName As String = Me.cmbLibrary.SelectedItem.ToString
            Dim oIndicator As ZenveLor.CPlottableBase
            Dim bLowerArray As Boolean = False
            ' An exact name is tried first. Otherwise the " Upper"/" Lower" suffix that
            ' InitializeControls appends is cut off. Only the Lower entry sets bLowerArray. If
            ' nothing matches, oIndicator stays Nothing and the next lines throw into the handler.
            If VTVotingEngine110.gcolAllIndicatorObjects.ContainsKey(sIndName) Then
                oIndicator = VTVotingEngine110.gcolAllIndicatorObjects.Item(sIndName)
            ElseIf sIndName.IndexOf(" Upper") > 0 AndAlso VTVotingEngine110.gcolAllIndicatorObjects.ContainsKey(sIndName.Substring(0, sIndName.IndexOf(" Upper"))) Then
                oIndicator = VTVotingEngine110.gcolAllIndicatorObjects.Item(sIndName.Substring(0, sIndName.IndexOf(" Upper")))
            ElseIf sIndName.IndexOf(" Lower") > 0 AndAlso VTVotingEngine110.gcolAllIndicatorObjects.ContainsKey(sIndName.Substring(0, sIndName.IndexOf(" Lower"))) Then
                oIndicator = VTVotingEngine110.gcolAllIndicatorObjects.Item(sIndName.Substring(0, sIndName.IndexOf(" Lower")))
                bLowerArray = True
            End If
            ' The description falls back from Description to ShortNameParam to Name and finally to
            ' "N/A", so it is never empty.
            sDescription = CStr(oIndicator.Description)
            If sDescription = "" Then sDescription = oIndicator.ShortNameParam
            If sDescription = "" Then sDescription = oIndicator.Name
            If sDescription = "" Then sDescription = "N/A"

            ' These four arrays are parallel and sized by NumParameters. With zero parameters they
            ' are empty and the loop does not run. A string-typed parameter fills only sParamStr
            ' and leaves its snParamValues slot at 0. Every other type fills only snParamValues
            ' and leaves its sParamStr slot at Nothing.
            Dim sParamNames(oIndicator.NumParameters - 1) As String
            Dim ptParamTypes(oIndicator.NumParameters - 1) As ZenveLor.enuParamType
            Dim snParamValues(oIndicator.NumParameters - 1) As Single
            Dim sParamStr(oIndicator.NumParameters - 1) As String
            For n As Integer = 0 To oIndicator.NumParameters - 1
                sParamNames(n) = CStr(oIndicator.ParameterName(n))
                ptParamTypes(n) = oIndicator.ParameterType(n)
                If ptParamTypes(n) = ZenveLor.enuParamType.enuParamTypeString Then
                    sParamStr(n) = CStr(oIndicator.ParameterValueString(n))
                Else
                    snParamValues(n) = CSng(oIndicator.ParameterValue(n))
                End If
            Next n

            ' Only the part of the class name after the first dot is passed, along with the
            ' symbol, the parameter arrays and the Lower flag.
            sSettings = VelnoMex.CProfile.BuildIndicatorColumnSettings(True, sLibrary, "", oIndicator.Symbol, _
                            oIndicator.NumParameters, sParamNames, ptParamTypes, snParamValues, sParamStr, bLowerArray)
            ' The form is disposed before returning True, so the caller cannot use it after a
            ' successful read.
            Me.Dispose()
            GetNewIndicatorInfo = True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try

    End Function

    ''' <summary>
    ''' sName both preselects the combo entry and fills in the default column name.
    ''' </summary>
    Public Sub InitializeControls(ByVal sName As String, ByVal bLibrary As Boolean, ByVal sFormula As String)
        Const sPROC As String = "InitializeControls"
        Dim sEH As String = String.Empty

        Try

            Dim n As Integer
            For n = 0 To VTVotingEngine110.gcolAllIndicators.Count - 1
                Dim sClassName As String = VTVotingEngine110.gcolAllIndicators.GetByIndex(n).ToString
                ' An indicator object is created for each class only to ask whether it has
                ' separate arrays.
                Dim oIndicator As ZenveLor.CIndicatorBase = VTVotingEngine110.CVotingEngineLib.CreateIndicatorObject(sClassName)
                Dim sFullName As String = CStr(VTVotingEngine110.gcolAllIndicators.GetKey(n))
                ' A full name such as "X" whose indicator has separate arrays produces two
                ' entries, "X Upper" and "X Lower", and both keep the same class name as data.
                If oIndicator.SeparateArrays Then
                    Me.cmbLibrary.Items.Add(New VelnoMex.modAppUtils.ListItem(sClassName, sFullName & " Upper"))
                    Me.cmbLibrary.Items.Add(New VelnoMex.modAppUtils.ListItem(sClassName, sFullName & " Lower"))
                Else
                    Me.cmbLibrary.Items.Add(New VelnoMex.modAppUtils.ListItem(sClassName, sFullName))
                End If
            Next n

            ' FindStringExact returns -1 when nothing matches, and the first entry is then
            ' selected. If the combo is empty, setting index 0 throws and the handler logs the
            ' error.
            Me.cmbLibrary.SelectedIndex = Me.cmbLibrary.FindStringExact(sName)
            If Me.cmbLibrary.SelectedIndex = -1 Then Me.cmbLibrary.SelectedIndex = 0
            Me.txtName.Text = sName

            ' Cleared so that an earlier Add on this form cannot make ShowForm report success.
            mbOk = False

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("Add Indicator Column")
        Me.cmdAdd.Text = ZenveLor.modLocalize.TL("Add")
        Me.cmdCancel.Text = ZenveLor.modLocalize.TL("Cancel")
        Me.lblName.Text = ZenveLor.modLocalize.TL("Name:")
        Me.lblLibrary.Text = ZenveLor.modLocalize.TL("Library:")
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until Close is called. An exception returns the default False.
    ''' </summary>
    Public Function ShowForm() As Boolean
        Const sPROC As String = "ShowForm"
        Dim sEH As String = String.Empty

        Try

            Me.ShowDialog()

            Return Me.mbOk
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Function
    ''' <summary>
    ''' The dialog closes only when validation passes. Otherwise it stays open so the user can
    ''' correct the name.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        Dim sEH As String = String.Empty

        Try

            If Me.ValidateData Then
                mbOk = True
                Me.Close()
            Else
                mbOk = False
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try
    End Sub

    ''' <summary>
    ''' The checks run on the trimmed text in a fixed order: empty, longer than 50 characters, not a
    ''' valid .NET name, reserved keyword, already used. The first failure shows a message and
    ''' returns False. GetNewIndicatorInfo reads txtName.Text without trimming.
    ''' </summary>
    Private Function ValidateData() As Boolean
        Dim sName As String = Me.txtName.Text.Trim
        If sName.Length = 0 Then
            MsgBox(ZenveLor.modLocalize.TL("Indicator name can't be empty"), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Name"))
            Return False
        End If
        If sName.Length > 50 Then
            MsgBox(ZenveLor.modLocalize.TL("Indicator name is too long, please make it no more than 50 characters"), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Name"))
            Return False
        End If
        If Not VTVBA110.CIDE.IsValidNETName(sName) Then
            MsgBox(ZenveLor.modLocalize.TL("Invalid Indicator Name"), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Invalid Name"))
            Return False
        End If

        If Editor.TextEditorControl.IsValidKeyWord(sName) Then
            MsgBox(ZenveLor.modLocalize.TL("This name is a reserved keyword, please give another name"), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Reserved Name"))
            Return False
        End If

        ' The candidate is upper-cased before the lookup, so the duplicate test ignores case only
        ' when the stored values are upper case.
        If Me.moColIndicatorNames.ContainsValue(sName.ToUpper) OrElse Me.moColAllNames.ContainsValue(sName.ToUpper) Then
            MsgBox(ZenveLor.modLocalize.TL("This is an existing column name, please give another name"), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Existed Name"))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The combo text is reduced to its base indicator name, as in GetNewIndicatorInfo, except that
    ''' an exact match is kept as it is. If no suffix form matches, the text is left unchanged.
    ''' </summary>
    Private Sub cmdParameters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdParameters.Click
        Const sPROC As String = "cmdParameters_Click"
        Dim sEH As String = String.Empty

        Try

            Dim frmSettings As New frmPlottableSettings
            Dim sIndName As String = Me.cmbLibrary.SelectedItem.ToString
            If Not VTVotingEngine110.gcolAllIndicatorObjects.ContainsKey(sIndName) Then
                If sIndName.IndexOf(" Upper") > 0 AndAlso VTVotingEngine110.gcolAllIndicatorObjects.ContainsKey(sIndName.Substring(0, sIndName.IndexOf(" Upper"))) Then
                    sIndName = sIndName.Substring(0, sIndName.IndexOf(" Upper"))
                ElseIf sIndName.IndexOf(" Lower") > 0 AndAlso VTVotingEngine110.gcolAllIndicatorObjects.ContainsKey(sIndName.Substring(0, sIndName.IndexOf(" Lower"))) Then
                    sIndName = sIndName.Substring(0, sIndName.IndexOf(" Lower"))
                End If
            End If
            Dim objInd As ZenveLor.CIndicatorBase = CType(VTVotingEngine110.gcolAllIndicatorObjects.Item(sIndName), ZenveLor.CIndicatorBase)
            ' gcolAllIndicators is keyed by full name, and InitializeControls treats each stored
            ' value as a class name. This line passes that stored value on as sFullName.
            Dim sFullName As String = CStr(VTVotingEngine110.gcolAllIndicators.Item(sIndName))
            frmSettings.Initialize(CType(objInd, ZenveLor.CPlottableBase), sFullName)
            frmSettings.ShowSettingsForm()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closing here leaves mbOk unchanged, so ShowForm returns False unless Add already succeeded.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const sPROC As String = "cmdCancel_Click"
        Dim sEH As String = String.Empty

        Try

            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEH)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)
        End Try
    End Sub
End Class
