' Copies the values of the ten sector tabs between the form's controls and a CIni store, and
' relabels the selection options of sectors 5 to 10. Every control is reached through
' GroupControl, which builds a control name from a pattern and a sector number, so the load and
' the save must use the same key names and the same control patterns. The form sector and the ini
' sector are passed separately. The whole-form load and save pair them one to one, while reset,
' copy and paste map the current tab onto sector 0 of their own section.
Imports VelnoMex
Imports ZenveLor.modOTError

''' <summary>
''' The sector tabs' settings and the labels of sectors 5 to 10. Sector n's controls are named
''' txtGroupn_..., optGroupn_..., cmdGroupn_Method and ctlThrottleSettingsGroupn; its keys in the
''' ini are "Groupn_..." in the form's section and its throttle settings the section "_Groupn".
''' </summary>
Partial Public Class frmSectorSelector

    Public Overrides Sub LoadCustomSettings(ByVal oIni As CIni, ByVal sSection As String)
        ' Sector n is filled from ini sector n. Each call catches its own handled exceptions, so a
        ' failure in one sector does not stop the later sectors from loading.
        For nGroup As Integer = 1 To 10
            LoadCustomSettingsInternal(oIni, sSection, nGroup, nGroup)
        Next
    End Sub

    Public Overrides Sub SaveCustomSettings(ByVal oIni As CIni, ByVal sSection As String)
        For nGroup As Integer = 1 To 10
            SaveCustomSettingsInternal(oIni, sSection, nGroup, nGroup)
        Next
    End Sub

    Private Function GroupControl(ByVal sName As String, ByVal nGroup As Integer) As Control
        ' The {0} in sName is replaced by the sector number, so "txtGroup{0}_MaxBP" with 7 looks
        ' for txtGroup7_MaxBP. Find with True also searches nested containers such as tab pages,
        ' and the first match is returned. A name with no match indexes an empty array and throws.
        Return Me.Controls.Find(String.Format(sName, nGroup), True)(0)
    End Function

    ''' <summary>
    ''' Fills sector nGroup from the ini's sector nIniGroup (reset and paste read sector 0 of
    ''' their own section); a missing key gives the designer's default.
    ''' </summary>
    Private Sub LoadCustomSettingsInternal(ByVal oIni As CIni, ByVal sSection As String, ByVal nGroup As Integer, ByVal nIniGroup As Integer)
        Dim sNativeStack As String = String.Empty
        Try
            ' With nIniGroup 3 the keys are Group3_MaxBP, Group3_Method and so on. Reset and paste
            ' pass 0, so they read the Group0_ keys.
            Dim sKey As String = "Group" & nIniGroup & "_"
            GroupControl("txtGroup{0}_MaxBP", nGroup).Text = oIni.LoadData(sSection, sKey & "MaxBP", 0.0F).ToString
            GroupControl("txtGroup{0}_HedgeAllocation", nGroup).Text = oIni.LoadData(sSection, sKey & "HedgeAllocation", 0.0F).ToString
            ' A stored True checks the MaxEquity option and False checks HedgeSector, because the
            ' save writes only the MaxEquity state.
            DirectCast(GroupControl(If(oIni.LoadData(sSection, sKey & "MaxEquity", True), "optGroup{0}_MaxEquity", "optGroup{0}_HedgeSector"), nGroup), RadioButton).Checked = True
            ' Setting SelectedIndex raises SelectedIndexChanged when the index changes, so the
            ' selection labels follow the loaded method. A stored index outside the combo's items
            ' throws, and the rest of this sector is not loaded.
            DirectCast(GroupControl("cmdGroup{0}_Method", nGroup), ComboBox).SelectedIndex = oIni.LoadData(sSection, sKey & "Method", 0)
            DirectCast(GroupControl(If(oIni.LoadData(sSection, sKey & "Ascending", False), "optGroup{0}_Ascending", "optGroup{0}_Descending"), nGroup), RadioButton).Checked = True
            ' The stored word becomes part of a control name, so it must be Simple, MultiPairs or
            ' MultiETFs, the words the save writes. For sector 2, MultiPairs checks
            ' optGroup2_MS_MultiPairs.
            DirectCast(GroupControl("optGroup{0}_MS_" & oIni.LoadData(sSection, sKey & "Selection", "Simple"), nGroup), RadioButton).Checked = True
            GroupControl("txtGroup{0}_MS_MultiPairs", nGroup).Text = oIni.LoadData(sSection, sKey & "MultiPairs", "")
            GroupControl("txtGroup{0}_MS_MultiETFs", nGroup).Text = oIni.LoadData(sSection, sKey & "MultiETFs", "")
            GroupControl("txtGroup{0}_MS_MaxETFs", nGroup).Text = oIni.LoadData(sSection, sKey & "MaxETFs", "1")
            GroupControl("txtGroup{0}_MS_ETFSelector", nGroup).Text = oIni.LoadData(sSection, sKey & "ETFSelector", "")
            ' Throttle settings use their own section, made of the form section, _Group and the
            ' ini sector. With reset's section this gives
            ' _DummyOmniFundResetToDefaultValues__Group0, the section ResetToDefaultValues writes
            ' its defaults into.
            DirectCast(GroupControl("ctlThrottleSettingsGroup{0}", nGroup), ctlThrottleSettings).LoadSettings(oIni, sSection & "_Group" & nIniGroup)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Private Sub SaveCustomSettingsInternal(ByVal oIni As CIni, ByVal sSection As String, ByVal nGroup As Integer, ByVal nIniGroup As Integer)
        Dim sNativeStack As String = String.Empty
        Try
            Dim sKey As String = "Group" & nIniGroup & "_"
            Dim sText As String = GroupControl("txtGroup{0}_MaxBP", nGroup).Text
            ' A non-numeric box leaves the stored MaxBP as it was. The same holds for
            ' HedgeAllocation below.
            If IsNumeric(sText) Then oIni.SaveData(sSection, sKey & "MaxBP", CSng(sText))
            sText = GroupControl("txtGroup{0}_HedgeAllocation", nGroup).Text
            If IsNumeric(sText) Then oIni.SaveData(sSection, sKey & "HedgeAllocation", CSng(sText))
            oIni.SaveData(sSection, sKey & "MaxEquity", DirectCast(GroupControl("optGroup{0}_MaxEquity", nGroup), RadioButton).Checked)
            oIni.SaveData(sSection, sKey & "Method", DirectCast(GroupControl("cmdGroup{0}_Method", nGroup), ComboBox).SelectedIndex)
            oIni.SaveData(sSection, sKey & "Ascending", DirectCast(GroupControl("optGroup{0}_Ascending", nGroup), RadioButton).Checked)
            ' MultiPairs is tested before MultiETFs, and anything else is saved as Simple. These
            ' words are the control-name suffixes the load appends.
            oIni.SaveData(sSection, sKey & "Selection", If(DirectCast(GroupControl("optGroup{0}_MS_MultiPairs", nGroup), RadioButton).Checked, "MultiPairs", If(DirectCast(GroupControl("optGroup{0}_MS_MultiETFs", nGroup), RadioButton).Checked, "MultiETFs", "Simple")))
            oIni.SaveData(sSection, sKey & "MultiPairs", GroupControl("txtGroup{0}_MS_MultiPairs", nGroup).Text)
            oIni.SaveData(sSection, sKey & "MultiETFs", GroupControl("txtGroup{0}_MS_MultiETFs", nGroup).Text)
            oIni.SaveData(sSection, sKey & "MaxETFs", GroupControl("txtGroup{0}_MS_MaxETFs", nGroup).Text)
            oIni.SaveData(sSection, sKey & "ETFSelector", GroupControl("txtGroup{0}_MS_ETFSelector", nGroup).Text)
            DirectCast(GroupControl("ctlThrottleSettingsGroup{0}", nGroup), ctlThrottleSettings).SaveSettings(oIni, sSection & "_Group" & nIniGroup)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' As the handlers of sectors 1 to 4 (frmSectorSelector.EventsAndClipboard): the "Symbol" method (index 2) names
    ''' the selections symbols, the others groups.
    ''' </summary>
    Private Sub cmdGroupN_Method_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged, cmdGroup5_Method.SelectedIndexChanged, cmdGroup6_Method.SelectedIndexChanged, cmdGroup7_Method.SelectedIndexChanged, cmdGroup8_Method.SelectedIndexChanged, cmdGroup9_Method.SelectedIndexChanged, cmdGroup10_Method.SelectedIndexChanged
        Dim sNativeStack As String = String.Empty
        Try
            For nGroup As Integer = 5 To 10
                ' Sectors 5 to 10 are all relabelled from their own combos on every call,
                ' whichever control raised the event. Index 2 gives "All Symbols:", and any other
                ' index, including -1, gives "All Groups:".
                Dim sWhat As String = If(DirectCast(GroupControl("cmdGroup{0}_Method", nGroup), ComboBox).SelectedIndex = 2, "Symbol", "Group")
                GroupControl("optGroup{0}_MS_Simple", nGroup).Text = "All " & sWhat & "s:"
                GroupControl("optGroup{0}_MS_MultiPairs", nGroup).Text = sWhat & " Pairs:"
                GroupControl("optGroup{0}_MS_MultiETFs", nGroup).Text = "Multiple " & sWhat & "s:"
                GroupControl("lblGroup{0}_MS_MaxETFs", nGroup).Text = "Max " & sWhat & "s Selected:"
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
End Class
